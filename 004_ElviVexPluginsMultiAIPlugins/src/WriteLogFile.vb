' Appends text entries to a daily log file in a fixed folder. The four public Log methods prefix a
' tag and a line break, then WriteLog checks the level from Utilities.GetLogTypeLevelConfig before
' passing the text to SaveToLog.
Imports System.IO

Public Class WriteLogFile

    ''' <summary>
    ''' Opens the file in append mode, creating it if absent, and writes one line. Any exception,
    ''' such as a missing folder or a locked file, is caught and dropped, so logging failures never
    ''' reach the caller.
    ''' </summary>
    Public Shared Sub SaveToLog(ByVal read As String, ByVal filename As String)
        Try
            Dim writeStream As New FileStream(filename, FileMode.Append)
            Dim writer As StreamWriter = New StreamWriter(writeStream)
            writer.WriteLine(read)
            writer.Close()
            writeStream.Close()
        Catch ex As Exception

        End Try
    End Sub

    Private Shared Sub WriteLog(logText As String, logType As Constants.LogType)
        Dim isWrite As Boolean = False
        ' Level 1 writes every type, 2 writes Info, Warning and ErrorLog, 3 writes Warning and
        ' ErrorLog, and 4 writes only ErrorLog; any other value writes nothing.
        Select Case Utilities.GetLogTypeLevelConfig()
            Case 1
                isWrite = True
            Case 2
                If logType.Equals(Constants.LogType.Info) OrElse logType.Equals(Constants.LogType.Warning) OrElse logType.Equals(Constants.LogType.ErrorLog) Then
                    isWrite = True
                End If
            Case 3
                If logType.Equals(Constants.LogType.Warning) OrElse logType.Equals(Constants.LogType.ErrorLog) Then
                    isWrite = True
                End If
            Case 4
                If logType.Equals(Constants.LogType.ErrorLog) Then
                    isWrite = True
                End If
        End Select

        If (isWrite) Then
            ' One file per day, named logs_ plus the date in MM-dd-yyyy form.
            Dim logFullPath = String.Format("{0}\{1}{2}{3}", "C:\Temp\Logs\AIPlugins", "logs_", DateTime.Today.ToString("MM-dd-yyyy"), ".log")
            SaveToLog(logText, logFullPath)
        End If
    End Sub


    Public Shared Sub LogDebug(logMessage As String)
        WriteLog("DEBUG:" & Environment.NewLine & logMessage, Constants.LogType.Debug)
    End Sub

    Public Shared Sub LogInfo(logMessage As String)
        WriteLog("INFO:" & Environment.NewLine & logMessage, Constants.LogType.Info)
    End Sub

    Public Shared Sub LogWarning(logMessage As String)
        WriteLog("WARNING:" & Environment.NewLine & logMessage, Constants.LogType.Warning)
    End Sub

    Public Shared Sub LogError(logMessage As String)
        WriteLog("ERROR:" & Environment.NewLine & logMessage, Constants.LogType.ErrorLog)
    End Sub
End Class
