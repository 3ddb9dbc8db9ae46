''' <summary>
''' Turns a list of command names into per-feature permission flags, alongside the user's name and
''' admin flag. With no list, AvailableCommands stays Nothing and every flag stays False.
''' </summary>
Public Class ASM300UserInfo

    Public Sub New(Optional userCommands As Collections.ObjectModel.Collection(Of String) = Nothing)
        If (userCommands IsNot Nothing) Then
            Me.AvailableCommands = userCommands

            ' Matching is exact and case-sensitive, so "AlarmReset" would leave AllowActionAlarm
            ' False.
            Me.AllowActionAlarm = userCommands.Any(Function(c) c.Equals("alarmReset"))
            Me.AllowSnapshot = userCommands.Any(Function(c) c.Equals("print"))
            Me.AllowExport = userCommands.Any(Function(c) c.Equals("download"))
            Me.AllowEventMonitor = userCommands.Any(Function(c) c.Equals("alarmLog"))
            Me.AllowRecorderControl = userCommands.Any(Function(c) c.Equals("play"))
        End If
    End Sub

    Public Property UserName As String

    Public Property IsAdmin As Boolean

    Public Property AvailableCommands As Collections.ObjectModel.Collection(Of String)

    Public Property AllowActionAlarm As Boolean

    Public Property AllowSnapshot As Boolean

    Public Property AllowExport As Boolean

    Public Property AllowEventMonitor As Boolean

    Public Property AllowRecorderControl As Boolean

End Class
