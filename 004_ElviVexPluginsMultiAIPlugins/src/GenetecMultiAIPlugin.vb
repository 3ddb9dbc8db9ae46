Imports System.Globalization
Imports System.Threading
Imports Genetec.Sdk.Entities
Imports Genetec.Sdk.EventsArgs
Imports Genetec.Sdk.Plugin
''' <summary>
''' Links this plugin class to its descriptor, which supplies the GUID, name and description.
''' </summary>
<PluginProperty(GetType(GenetecPluginDescriptor))>
Public Class GenetecMultiAIPlugin
    Inherits Genetec.Sdk.Plugin.Plugin

#Region "Variables"


#End Region

#Region "Constructor"

    Public Sub New()
        MyBase.New()
        ' Later threads and this thread's UI text both follow the current thread culture.
        CultureInfo.DefaultThreadCurrentCulture = Thread.CurrentThread.CurrentCulture
        CultureInfo.CurrentUICulture = Thread.CurrentThread.CurrentCulture
    End Sub

#End Region

#Region "Destructor"

    ''' <summary>
    ''' Disposes managed resources held by the plugin.
    ''' </summary>
    Protected Overrides Sub Dispose(disposing As Boolean)
        MyBase.Dispose(disposing)
    End Sub

#End Region

#Region "Functions"

    ''' <summary>
    ''' Triggered each time the SDK engine receive a report from the Directory.
    ''' </summary>
    ''' <param name="args">Event argument containing the SDK report.</param>
    Protected Overrides Sub OnQueryReceived(args As ReportQueryReceivedEventArgs)
    End Sub
    ''' <summary>
    ''' Triggered when the plugin is started.
    ''' </summary>
    ''' <remarks>Performing blocking calls in this event is not recommended, 
    ''' since it will affect plugin initialization within the Directory and might prevent it from starting. </remarks>
    Protected Overrides Sub OnPluginStart()
    End Sub
    ''' <summary>
    ''' Triggered when connection to the Directory is established.
    ''' Subsequent ModifyPluginState should be placed at this point since Plugin State requires to be connected to the Directory
    ''' </summary>
    Protected Overrides Sub OnPluginLoaded()
        ' Status is set to starting before Start and to started after it returns, so if Start
        ' throws the status stays at starting.
        MyBase.ModifyPluginState(New PluginStateEntry(My.Resources.PluginStatus, My.Resources.PluginStatusStarting))
        ' Initialize and open the communication channel between your plugin and the device.
        Start()

        ' IMPORTANT: Do not put any intensive loops or blocking calls here since this function runs on the 
        ' Directory thread and might block your plugin as well as the Directory.
        MyBase.ModifyPluginState(New PluginStateEntry(My.Resources.PluginStatus, My.Resources.PluginStatusStarted))
    End Sub
    ''' <summary>
    ''' Create communication channel with the device and start listening to device event.
    ''' </summary>
    Private Sub Start()
        ' IMPORTANT: Do not put any intensive loops or blocking calls here since this function runs on the 
        ' Directory thread and might block your plugin and the Directory.
        Dim config As SystemConfiguration = DirectCast(Engine.GetEntity(SystemConfiguration.SystemConfigurationGuid), SystemConfiguration)
    End Sub
#End Region
End Class
