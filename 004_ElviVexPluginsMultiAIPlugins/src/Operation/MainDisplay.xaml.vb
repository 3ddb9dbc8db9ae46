' Builds the plug-in's main display. On the first construction it schedules registration with the
' AI server on the UI dispatcher. Only if that succeeds does it read the host's command list, set
' permissions and add one control to PluginGrid, chosen by Plugin.PluginName. The filled view
' model becomes the DataContext, so the bound message and permission flag reach the XAML. The
' recording-search control's window-handle request is passed out through OnHandleGetProgramHandle.
' Shared fields on Plugin, which Plugin.Run prepares, decide whether loading happens and which
' role is shown.
Imports System.Net.NetworkInformation
Imports System.Resources
Imports ASM300PluginSDK
Imports ElviVex.Plugins.MultiAIPlugins.Core.Operation
Namespace Operation
Partial Public Class MainDisplay
    ''' <summary>
    ''' ByRef lets a subscriber write the handle back to the code that raised the event.
    ''' </summary>
    Delegate Sub OnHandleGetProgramHandleEventHandler(ByRef hwnd As IntPtr)
    Public Event OnHandleGetProgramHandle As OnHandleGetProgramHandleEventHandler
    Private _ViewModel As PluginViewModel

    ''' <summary>
    ''' Opens the registry key for one COM class ID, using the WOW6432Node view on 64-bit Windows.
    ''' It returns True only when the key exists and has at least one subkey, and closes the key
    ''' after counting.
    ''' </summary>
    Private Function IsCodecInstalled() As Boolean
        Dim codecRegistryKey As Microsoft.Win32.RegistryKey
        Dim result As Boolean
        If Environment.Is64BitOperatingSystem = True Then
            ' 64-bit operating system
            codecRegistryKey = Microsoft.Win32.Registry.ClassesRoot.OpenSubKey("WOW6432Node\CLSID\{9041359C-0701-4697-A076-B9E9F5CC333D}")
        Else
            ' 32-bit operating system
            codecRegistryKey = Microsoft.Win32.Registry.ClassesRoot.OpenSubKey("CLSID\{9041359C-0701-4697-A076-B9E9F5CC333D}")
        End If
        If codecRegistryKey IsNot Nothing Then
            result = codecRegistryKey.GetSubKeyNames.Count > 0
            codecRegistryKey.Close()
        Else
            result = False
        End If
        Return result
    End Function

    ''' <summary>
    ''' Reports whether any active TCP listener on this machine already uses the alarm receive port.
    ''' That port is the AlarmReceivePort registry value if one is set, otherwise 1819. A value that
    ''' does not parse as an integer throws and is logged, and the method returns False, as it does
    ''' for any other failure.
    ''' </summary>
    Private Function IsPortReceiveAlarmUsed() As Boolean
        Try
            Dim port As Integer = 1819
            Dim strPort = Utilities.VIGetRegistryValue("AlarmReceivePort")
            If Not String.IsNullOrEmpty(strPort) Then
                port = Integer.Parse(strPort)
            End If
            For Each p As Net.IPEndPoint In IPGlobalProperties.GetIPGlobalProperties.GetActiveTcpListeners()
                If p.Port.Equals(port) Then
                    Return True
                End If
            Next
        Catch ex As Exception
            Logger.WriteException(ex, Reflection.MethodBase.GetCurrentMethod().Name)
        End Try
        Return False
    End Function

    Private Sub LoadMultiAIPlugin()
        Try
            Dim AvailableEquipments As New Collections.ObjectModel.Collection(Of PluginSDKEquipmentModel)
            Plugin.PluginSDK.GetEquipmentList(AvailableEquipments)

            _ViewModel = New PluginViewModel()

            ' The host's granted command names decide permissions: "alarmLog" enables event
            ' monitoring and "play" enables recording search. If the list is Nothing, both flags
            ' keep the view model's starting values.
            Dim availableCommands = ASM300Service.GetAvailableCommands
            If availableCommands IsNot Nothing Then
                _ViewModel.HasEventMonitorPermission = availableCommands.Any(Function(x) String.Equals(x, "alarmLog"))
                _ViewModel.HasRecodingSearchPermission = availableCommands.Any(Function(x) String.Equals(x, "play"))
            End If

            ' These are the defaults for every role; the Event Monitor branches below may
            ' overwrite them.
            _ViewModel.HasPluginPermision = IIf(Plugin.PluginName = "EventMonitorPlugin", _ViewModel.HasEventMonitorPermission, _ViewModel.HasRecodingSearchPermission)
            _ViewModel.MessageDisplay = IIf(Plugin.PluginName = "EventMonitorPlugin", My.Resources.DoNotHavePermisionUseEventMonitor, My.Resources.DoNotHavePermisionUseRecordingSearch)

            ' Event Monitor needs both permissions. With neither, the second event-monitor message
            ' is shown. With only "play" missing, the recording-search message is shown. With only
            ' "alarmLog" missing, the event-monitor message is shown. With both granted, the
            ' control is added and told whether the alarm port is already in use.
            If Plugin.PluginName = "EventMonitorPlugin" AndAlso _ViewModel.HasEventMonitorPermission = False And _ViewModel.HasRecodingSearchPermission = False Then
                _ViewModel.HasPluginPermision = False
                _ViewModel.MessageDisplay = My.Resources.DoNotHavePermisionUseEventMonitor2
            Else
                If Plugin.PluginName = "EventMonitorPlugin" AndAlso _ViewModel.HasEventMonitorPermission = False Then
                    _ViewModel.HasPluginPermision = False
                    _ViewModel.MessageDisplay = My.Resources.DoNotHavePermisionUseEventMonitor
                ElseIf Plugin.PluginName = "EventMonitorPlugin" AndAlso _ViewModel.HasRecodingSearchPermission = False Then
                    _ViewModel.HasPluginPermision = False
                    _ViewModel.MessageDisplay = My.Resources.DoNotHavePermisionUseRecordingSearch
                Else
                    If Plugin.PluginName = "EventMonitorPlugin" Then
                        Dim IsPortReceiveAlarm As Boolean = IsPortReceiveAlarmUsed()
                        Dim eventMonitor = New EventMonitorControl(IsPortReceiveAlarm)
                        PluginGrid.Children.Add(eventMonitor)
                    End If
                End If
            End If

            ' This role relies on the flag from the defaults above, because the Event Monitor
            ' branches never change it here.
            If Plugin.PluginName = "RecordingSearchPlugin" AndAlso _ViewModel.HasPluginPermision = True Then
                Dim recordingSearchPlugin = New RecordingSearchControl()
                AddHandler recordingSearchPlugin.OnHandleGetIntPtr, AddressOf GetIntPtr
                PluginGrid.Children.Add(recordingSearchPlugin)
            End If
            ' The launcher role shows the tile that runs either sub-plug-in through the host.
            If Plugin.PluginName = AppConstant.PluginMultiAI Then
                PluginGrid.Children.Add(New MultiAIPlugin())
            End If
            ' The DataContext is set last, so it stays unassigned if any earlier step throws.
            DataContext = _ViewModel
        Catch ex As Exception
            Logger.WriteException(ex, Reflection.MethodBase.GetCurrentMethod().Name)
        End Try
    End Sub
    ''' <summary>
    ''' Relays the control's handle request; hwnd ends up holding whatever the last handler wrote,
    ''' and ByRef passes that value back to the control.
    ''' </summary>
    Private Sub GetIntPtr(ByRef hwnd As IntPtr)
        RaiseEvent OnHandleGetProgramHandle(hwnd)
    End Sub

    Private Function Terminating() As Boolean
        Return True
    End Function

    Public Sub New()
        Try
            InitializeComponent()
            ' IsFirstLoad is cleared right after scheduling, not after loading finishes, so later
            ' constructions never retry even if registration fails.
            If Plugin.IsFirstLoad Then
                System.Windows.Application.Current.Dispatcher.BeginInvoke(Async Sub()
                                                                              ' If registration does not succeed, nothing is
                                                                              ' loaded and PluginGrid stays empty.
                                                                              Dim IsRegisteredSuccessfully As Boolean = Await ResponseWrapper.InitAIServerConnection(Nothing)
                                                                              If IsRegisteredSuccessfully = True Then
                                                                                  LoadMultiAIPlugin()
                                                                              End If
                                                                          End Sub)
                Plugin.IsFirstLoad = False
            End If
        Catch ex As Exception
            Logger.WriteException(ex, Reflection.MethodBase.GetCurrentMethod().Name)
        End Try
    End Sub
End Class
End Namespace
