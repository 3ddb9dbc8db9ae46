' Stand-in for the ASM300 host SDK: the API through which the host serves a plug-in. It answers from the
' data held by PluginSDKHost (which a run or a test sets) and records there what the plug-in asks the host to do.
Imports System.Collections.ObjectModel
Imports System.Drawing

Namespace ASM300PluginSDK

    Public Delegate Sub NotifyClientMsgDisplay()
    Public Delegate Sub NotifyClientMsgScalingChange(scale As Double)
    Public Delegate Sub NotifyClientMsgTerminateProcess()

    Public Class PluginSDKAPI

        ''' <summary>Called by the host when the plug-in is to show itself, when the display scale changes, and when the host quits.</summary>
        Public Display As NotifyClientMsgDisplay
        Public ScalingChange As NotifyClientMsgScalingChange
        Public TerminateProcess As NotifyClientMsgTerminateProcess

        Public ReadOnly Property Name As String
        Public ReadOnly Property Vendor As String

        Public Sub New(name As String, vendor As String)
            Me.Name = name
            Me.Vendor = vendor
            PluginSDKHost.Clients.Add(Me)
        End Sub

        Public Sub New(name As String)
            Me.New(name, Nothing)
        End Sub

        ''' <summary>The out-parameters below keep the caller's value when the host holds none.</summary>
        Public Sub GetLanguage(ByRef lang As String)
            If PluginSDKHost.Language IsNot Nothing Then lang = PluginSDKHost.Language
        End Sub

        Public Sub GetDisplayMagnification(ByRef magnification As Double)
            If PluginSDKHost.DisplayMagnification.HasValue Then magnification = PluginSDKHost.DisplayMagnification.Value
        End Sub

        Public Sub GetEquipmentList(ByRef list As Collection(Of PluginSDKEquipmentModel))
            list = Fill(list, PluginSDKHost.Equipments)
        End Sub

        ''' <summary>The cameras the logged-in user may use (the stand-in keeps one list, whatever the flag).</summary>
        Public Sub GetAvailableCameras(flag As Boolean, ByRef cameraIds As Collection(Of Integer))
            cameraIds = Fill(cameraIds, PluginSDKHost.AvailableCameras)
        End Sub

        ''' <summary>The commands the logged-in user may run, e.g. "alarmLog", "play", "print".</summary>
        Public Sub GetAvailableCommands(ByRef commands As Collection(Of String))
            commands = Fill(commands, PluginSDKHost.Commands)
        End Sub

        Public Function GetUserList() As Collection(Of PluginSDKUserModel)
            Return Fill(Nothing, PluginSDKHost.Users)
        End Function

        Public Function GetMapList() As Collection(Of PluginSDKMapModel)
            Return Fill(Nothing, PluginSDKHost.Maps)
        End Function

        ''' <summary>The map IDs the user may open; Nothing for a user the host has no maps for.</summary>
        Public Function GetAvailableMapList(userName As String) As Collection(Of Integer)
            Dim maps As Collection(Of Integer) = Nothing
            If userName IsNot Nothing AndAlso PluginSDKHost.AvailableMaps.TryGetValue(userName, maps) Then
                Return Fill(Nothing, maps)
            End If
            Return Nothing
        End Function

        ''' <summary>The camera's current picture, as a copy the caller may dispose.</summary>
        Public Sub GetImage(cameraId As Integer, ByRef image As Image)
            Dim current As Image = Nothing
            If PluginSDKHost.CameraImages.TryGetValue(cameraId, current) Then
                image = CType(current.Clone(), Image)
            End If
        End Sub

        ''' <summary>Asks the host to play the camera's recording from the given time.</summary>
        Public Sub Play(cameraId As Integer, time As Date)
            PluginSDKHost.PlayRequests.Add(New KeyValuePair(Of Integer, Date)(cameraId, time))
        End Sub

        ''' <summary>Asks the host to show the camera live on the given monitor.</summary>
        Public Sub Live(cameraId As Integer, monitor As Integer)
            PluginSDKHost.LiveRequests.Add(New KeyValuePair(Of Integer, Integer)(cameraId, monitor))
        End Sub

        Public Sub PopupAlarm(data As AlarmDataModel)
            PluginSDKHost.Popups.Add(data)
        End Sub

        Public Sub RunSubPlugin(name As String)
            PluginSDKHost.SubPluginRuns.Add(name)
        End Sub

        Private Shared Function Fill(Of T)(target As Collection(Of T), items As IEnumerable(Of T)) As Collection(Of T)
            If target Is Nothing Then target = New Collection(Of T)
            For Each item In items
                target.Add(item)
            Next
            Return target
        End Function

    End Class

End Namespace
