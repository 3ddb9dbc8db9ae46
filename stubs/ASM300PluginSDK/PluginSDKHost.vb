' Stand-in for the ASM300 host program itself: what the host knows (set by a run or a test), what the
' plug-in asked of it, and the host's notices to the plug-in.
Imports System.Collections.ObjectModel
Imports System.Drawing

Namespace ASM300PluginSDK

    Public NotInheritable Class PluginSDKHost

        Private Sub New()
        End Sub

        ''' <summary>Culture name of the host's language, e.g. "en-US".</summary>
        Public Shared Property Language As String
        Public Shared Property DisplayMagnification As Double?
        Public Shared ReadOnly Property Equipments As New Collection(Of PluginSDKEquipmentModel)
        Public Shared ReadOnly Property AvailableCameras As New Collection(Of Integer)
        Public Shared ReadOnly Property Commands As New Collection(Of String)
        Public Shared ReadOnly Property Users As New Collection(Of PluginSDKUserModel)
        Public Shared ReadOnly Property Maps As New Collection(Of PluginSDKMapModel)
        ''' <summary>Map IDs each user may open, by user name.</summary>
        Public Shared ReadOnly Property AvailableMaps As New Dictionary(Of String, Collection(Of Integer))
        Public Shared ReadOnly Property CameraImages As New Dictionary(Of Integer, Image)

        Public Shared ReadOnly Property PlayRequests As New List(Of KeyValuePair(Of Integer, Date))
        Public Shared ReadOnly Property LiveRequests As New List(Of KeyValuePair(Of Integer, Integer))
        Public Shared ReadOnly Property Popups As New List(Of AlarmDataModel)
        Public Shared ReadOnly Property SubPluginRuns As New List(Of String)

        ''' <summary>Every API instance a plug-in created, in order.</summary>
        Public Shared ReadOnly Property Clients As New List(Of PluginSDKAPI)

        Public Shared Sub NotifyDisplay()
            For Each client In Clients.ToArray()
                If client.Display IsNot Nothing Then client.Display.Invoke()
            Next
        End Sub

        Public Shared Sub NotifyScalingChange(scale As Double)
            DisplayMagnification = scale
            For Each client In Clients.ToArray()
                If client.ScalingChange IsNot Nothing Then client.ScalingChange.Invoke(scale)
            Next
        End Sub

        Public Shared Sub NotifyTerminateProcess()
            For Each client In Clients.ToArray()
                If client.TerminateProcess IsNot Nothing Then client.TerminateProcess.Invoke()
            Next
        End Sub

    End Class

End Namespace
