Option Infer On
Option Strict On

Imports System.Windows
Imports System.Windows.Media

Namespace Core.Setting
Public Partial Class MainWindow
    Implements IDisposable

#Region "Dispose"
    ''' <summary>
    ''' Dispose boolean to trigger Dispose method only once.
    ''' </summary>
    Private _Dispose As Boolean = False

    ''' <summary>
    ''' Frees resources on window close.
    ''' </summary>
    Public Overloads Sub Dispose() Implements IDisposable.Dispose
        Me.Dispose(True)
    End Sub

    ''' <summary>
    ''' Overrideable Dispose procedure for inheritance.
    ''' </summary>
    ''' <param name="disposing">Boolean indicating disposal condition.</param>
    Protected Overridable Overloads Sub Dispose(ByVal disposing As Boolean)
        If Not _Dispose Then
            If disposing Then
                ' No bridge process here; the window only forces a collection and trims the
                ' working set.
                GC.Collect()
                GC.WaitForPendingFinalizers()
                SetProcessWorkingSetSize(Process.GetCurrentProcess().Handle, New IntPtr(-1), New IntPtr(-1))

            End If
            ' Set even when disposing is False, so a later Dispose(True) does nothing.
            _Dispose = True
        End If
    End Sub

    Private Declare Function SetProcessWorkingSetSize Lib "kernel32.dll" (ByVal hProcess As IntPtr, ByVal dwMinimumWorkingSetSize As IntPtr, ByVal dwMaximumWorkingSetSize As IntPtr) As Integer
#End Region

    ''' <summary>
    ''' Instance Constructors.
    ''' </summary>
    Public Sub New()
        Try
            ' Shares Plugin.PluginSDK with the operation window. It is created only if none
            ' exists, here with a trailing "*" and no vendor argument.
            If Plugin.PluginSDK Is Nothing Then
                Dim obj As New Plugin
                Plugin.PluginSDK = New ASM300PluginSDK.PluginSDKAPI($"{obj.VendorName}_{obj.Name}*")
            End If

            ' The window built last receives these callbacks.
            Plugin.PluginSDK.Display = New ASM300PluginSDK.NotifyClientMsgDisplay(AddressOf [Display])
            Plugin.PluginSDK.ScalingChange = New ASM300PluginSDK.NotifyClientMsgScalingChange(AddressOf ScalingChange)
            Plugin.PluginSDK.TerminateProcess = New ASM300PluginSDK.NotifyClientMsgTerminateProcess(AddressOf TerminateProcess)

            ' Same hosting setup as the operation window: explicit shutdown, with resources from
            ' this assembly.
            If Application.Current Is Nothing Then
                Dim temp As String = IO.Path.GetFileNameWithoutExtension(Reflection.Assembly.GetExecutingAssembly().Location)
                Dim app As New AppSetting With {
                    .ShutdownMode = ShutdownMode.OnExplicitShutdown
                }
                Dim resourceUri = New Uri($"/{temp};component/AppSetting.xaml", UriKind.Relative)
                Application.LoadComponent(app, resourceUri)
                Application.Current.MainWindow = Me
            End If

            ' This call is required by the designer.
            InitializeComponent()
            ' The setup page's close button closes this window.
            AddHandler MainDisplay.OnHandleCloseWindow, AddressOf Me.Close

            ' With no managed entry assembly, the window is collapsed to zero size with no frame.
            If Reflection.Assembly.GetEntryAssembly() Is Nothing Then
                Me.Height = 0
                Me.Width = 0
                Me.Top = 0
                Me.Left = 0
                Me.WindowStyle = WindowStyle.None
            End If
        Catch ex As Exception
            Logger.WriteException(ex, Reflection.MethodBase.GetCurrentMethod().Name)
            Throw
        End Try
    End Sub

    ''' <summary>
    ''' Display handler (called 1 time; first thing done after create and before constructor).
    ''' </summary>
    Private Sub [Display]()
        ' Only MainDisplay is scaled; unlike the operation window, nothing is written to the
        ' cache.
        Me.Dispatcher.BeginInvoke(Sub()
                                      Dim magnification = 1.0
                                      Plugin.PluginSDK.GetDisplayMagnification(magnification)
                                      MainDisplay.LayoutTransform = New ScaleTransform(magnification, magnification)
                                  End Sub)
    End Sub

    Private Sub ScalingChange(scale As Double)
        ' Other open windows keep their size and transform here.
        Me.Dispatcher.Invoke(Sub()
                                 MainDisplay.LayoutTransform = New ScaleTransform(scale, scale)
                             End Sub)
    End Sub

    ''' <summary>
    ''' TerminateProcess handler.
    ''' 
    ''' NOTE: This handler MUST be implemented otherwise the plugin will not be able to terminate
    ''' when the main ASM300 process quits...MUST implement this function so the plugin will 
    ''' terminate properly.
    ''' </summary>
    Private Sub TerminateProcess()
        Try
            Application.Current.Dispatcher.Invoke(Sub()
                                                      ' Close and Dispose run before Kill ends the process
                                                      ' at once.
                                                      Me.Close()
                                                      Dispose(True)

                                                      Process.GetCurrentProcess().Kill()
                                                      Environment.Exit(Environment.ExitCode)
                                                      Application.Current.Shutdown()
                                                  End Sub)

        Catch ex As Exception
            Logger.WriteException(ex, Reflection.MethodBase.GetCurrentMethod().Name)
        End Try
    End Sub

End Class
End Namespace
