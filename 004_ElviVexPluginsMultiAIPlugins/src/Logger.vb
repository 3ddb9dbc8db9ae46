''' <summary>
''' The plug-in's exception and trace log. Each entry goes through WriteLogFile, so the level
''' filter (Utilities.GetLogTypeLevelConfig) and the daily file in the log folder apply.
''' </summary>
Public Module Logger

    ''' <summary>
    ''' Writes an error entry: the calling method's name, then the exception with its stack trace.
    ''' </summary>
    Public Sub WriteException(ex As Exception, methodName As String)
        WriteLogFile.LogError($"{methodName}: {ex}")
    End Sub

    ''' <summary>
    ''' Writes an info entry, such as an API request or response trace.
    ''' </summary>
    Public Sub WriteInfo(message As String)
        WriteLogFile.LogInfo(message)
    End Sub

End Module
