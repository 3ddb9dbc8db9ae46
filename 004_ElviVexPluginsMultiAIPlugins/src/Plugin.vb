' Serves as the host's plug-in entry object. A shared constructor fixes one of three roles from
' the install folder, and the identity properties return values for that role. Run, called by the
' host, creates the SDK client, applies the host's language to the current thread and opens the
' operation or settings window modally. The shared fields hold process-wide state that the
' operation display reads, so Run must assign PluginSDK before that display loads.
Imports System.Globalization
Imports System.Reflection

Imports ASM300PluginSDK

Imports ElviVex.Plugins.MultiAIPlugins.Core.Operation
Imports ElviVex.Plugins.MultiAIPlugins.Core.Setting

Public Class Plugin

    Inherits MarshalByRefObject

    Implements ASM300PluginSDK.IASM300Plugin2

    ''' <summary>
    ''' The role follows the folder the plug-in's DLL is installed in, read once when the host first
    ''' touches the entry: "...\SubPlugins\RecordingSearchPlugin" gives RecordingSearchPlugin,
    ''' "...\SubPlugins\EventMonitorPlugin" gives EventMonitorPlugin, any other folder MultiAIPlugin
    ''' (the launcher, whose SubPlugins lists the two). The separator is read as "\" on any system.
    ''' </summary>
    Private Shared ReadOnly InstallFolder As String = IO.Path.GetDirectoryName(GetType(Plugin).Assembly.Location).Replace(IO.Path.DirectorySeparatorChar, "\"c)
    ''' <summary>
    ''' Set once by the shared constructor; the properties below compare it with literal role
    ''' strings.
    ''' </summary>
    Public Shared PluginName As String

    ''' <summary>
    ''' The shared constructor runs before any shared member is first used, so the role is fixed
    ''' before any property or Run reads it. The recording-search suffix is tested first, and
    ''' EndsWith here is case-sensitive.
    ''' </summary>
    Shared Sub New()
        If InstallFolder.EndsWith(AppConstant.PluginRecordingSearchPath) Then
            PluginName = AppConstant.PluginRecordingSearch
        ElseIf InstallFolder.EndsWith(AppConstant.PluginEventMonitorPath) Then
            PluginName = AppConstant.PluginEventMonitor
        Else
            PluginName = AppConstant.PluginMultiAI
        End If
    End Sub

    ''' <summary>
    ''' Holds the language name the host reported in the last Run call.
    ''' </summary>
    Public Shared Property CultureLanguge As String
    Public Shared Property PluginSDK As PluginSDKAPI
    Public Shared IsPluginAlreadyLoaded As Boolean = False
    ''' <summary>
    ''' MainDisplay reads this flag and clears it, so only the first display created in the process
    ''' starts the server connection.
    ''' </summary>
    Public Shared IsFirstLoad As Boolean = True

    Public Shared IsReadyReceivedAlarm As Boolean = True

#Region " ASM300PluginSDK implementation "
    ''' <summary>
    ''' IASM300Plugin Implementation
    ''' </summary>
    Public ReadOnly Property Name As String Implements ASM300PluginSDK.IASM300Plugin2.Name
        Get
            If PluginName = "RecordingSearchPlugin" Then
                Return "RecordingSearchPlugin"
            ElseIf PluginName = "EventMonitorPlugin" Then
                Return "EventMonitorPlugin"
            End If

            Return "ActiveGuard"
        End Get
    End Property

    ''' <summary>
    ''' Resource strings are looked up under the current UI culture, which Run sets from the host's
    ''' language.
    ''' </summary>
    Public ReadOnly Property DisplayName As String Implements ASM300PluginSDK.IASM300Plugin2.DisplayName
        Get
            If PluginName = "RecordingSearchPlugin" Then
                Return String.Format("{0}", My.Resources.MultiAIRecordingSearch)
            ElseIf PluginName = "EventMonitorPlugin" Then
                Return String.Format("{0}", My.Resources.MultiAIEventMonitor)
            End If
            Return String.Format("{0}", My.Resources.MultiAISoftware)
        End Get
    End Property

    ''' <summary>
    ''' Every role returns the same vector icon, as one path-markup string.
    ''' </summary>
    Public ReadOnly Property IconPathData As String Implements IASM300Plugin2.IconPathData
        Get
            Return "M27.544 16.720 C26.092 16.122 24.422 16.706 23.660 18.079 L21.004 16.985 C21.504 15.555 21.501 13.997 20.995 12.569 L23.646 11.465 C24.447 12.897 26.226 13.457 27.702 12.741 C29.179 12.024 29.841 10.281 29.212 8.766 C28.583 7.250 26.881 6.488 25.331 7.028 C23.781 7.568 22.922 9.223 23.371 10.801 L20.718 11.906 C20.058 10.543 18.955 9.445 17.590 8.790 L18.684 6.133 C20.195 6.559 21.786 5.785 22.384 4.333 C23.017 2.796 22.323 1.033 20.811 0.341 C19.300 -0.352 17.512 0.274 16.761 1.757 C16.011 3.241 16.566 5.052 18.020 5.859 L16.926 8.516 C15.496 8.016 13.938 8.019 12.510 8.525 L11.405 5.873 C12.840 5.069 13.399 3.286 12.680 1.808 C11.961 0.329 10.213 -0.333 8.695 0.299 C7.177 0.932 6.416 2.638 6.959 4.190 C7.502 5.742 9.161 6.601 10.742 6.149 L11.847 8.802 C10.484 9.462 9.386 10.565 8.731 11.930 L6.074 10.836 C6.396 9.694 6.036 8.468 5.148 7.682 C4.260 6.894 3.001 6.684 1.906 7.141 C0.653 7.662 -0.114 8.938 0.014 10.288 C0.141 11.639 1.133 12.749 2.461 13.027 C3.788 13.305 5.142 12.686 5.801 11.500 L8.457 12.594 C7.956 14.024 7.960 15.582 8.466 17.010 L5.814 18.115 C5.012 16.685 3.234 16.128 1.760 16.846 C0.287 17.563 -0.372 19.305 0.258 20.818 C0.888 22.331 2.589 23.090 4.137 22.549 C5.684 22.008 6.540 20.354 6.090 18.778 L8.743 17.673 C9.403 19.036 10.505 20.134 11.871 20.789 L10.777 23.446 C9.176 22.996 7.507 23.890 6.995 25.472 C6.483 27.053 7.312 28.756 8.872 29.329 C10.433 29.902 12.167 29.140 12.800 27.603 C13.396 26.151 12.812 24.483 11.441 23.720 L12.535 21.063 C13.965 21.563 15.523 21.560 16.950 21.054 L18.055 23.706 C16.626 24.508 16.069 26.285 16.786 27.760 C17.503 29.234 19.245 29.893 20.758 29.263 C22.271 28.633 23.031 26.932 22.490 25.384 C21.949 23.837 20.295 22.980 18.719 23.430 L17.614 20.777 C18.976 20.117 20.075 19.014 20.730 17.649 L23.386 18.743 C22.936 20.343 23.831 22.014 25.412 22.526 C26.994 23.037 28.697 22.209 29.271 20.648 C29.843 19.087 29.081 17.353 27.544 16.720 V16.720 ZM15.319 17.047 C15.197 17.047 15.097 17.004 15.061 16.889 L14.766 15.869 H12.991 L12.697 16.889 C12.661 17.004 12.560 17.047 12.431 17.047 C12.223 17.047 11.957 16.918 11.957 16.731 C11.956 16.710 11.958 16.688 11.964 16.667 L13.394 12.011 C13.451 11.838 13.660 11.752 13.875 11.752 C14.091 11.752 14.306 11.838 14.364 12.011 L15.787 16.667 C15.795 16.687 15.800 16.709 15.801 16.731 C15.801 16.911 15.535 17.047 15.319 17.047 V17.047 ZM17.130 16.796 C17.130 16.961 16.943 17.047 16.750 17.047 C16.563 17.047 16.369 16.961 16.369 16.796 V12.039 C16.369 11.867 16.563 11.795 16.750 11.795 C16.943 11.795 17.130 11.867 17.130 12.039 V16.796 Zm0 0"
        End Get

    End Property

    ''' <summary>
    ''' For AG 2022 version
    ''' </summary>
    ''' <returns></returns>
    Public ReadOnly Property ExternalCGIs As String() Implements ASM300PluginSDK.IASM300Plugin2.ExternalCGIs
        Get
            ' This returns a one-element array holding an empty string, not an empty array.
            Return {String.Empty}
        End Get
    End Property

    ''' <summary>
    ''' For AG 2022 version 
    ''' </summary>
    ''' <returns></returns>
    Public ReadOnly Property SubPlugins As String() Implements ASM300PluginSDK.IASM300Plugin2.SubPlugins
        Get
            ' Only the launcher role lists the two sub-plug-ins; every other role returns a single
            ' empty string.
            If PluginName = "MultiAIPlugin" Then
                Return {"EventMonitorPlugin", "RecordingSearchPlugin"}
            End If
            Return {String.Empty}
        End Get
    End Property

    Public ReadOnly Property ProductName As String Implements IASM300Plugin2.ProductName
        Get
            If PluginName = "RecordingSearchPlugin" Then
                Return "RecordingSearchPlugin"
            ElseIf PluginName = "EventMonitorPlugin" Then
                Return "EventMonitorPlugin"
            End If
            Return "i-PRO Active Guard plug-in"
        End Get
    End Property

    ''' <summary>
    ''' This code is the same for all roles.
    ''' </summary>
    Public ReadOnly Property ProductCode As String Implements IASM300Plugin2.ProductCode
        Get
            Return "0x936"
        End Get
    End Property

    Public ReadOnly Property VendorName As String Implements IASM300Plugin2.VendorName
        Get
            Return "PIPS"
        End Get
    End Property

    Public ReadOnly Property NoSettings As Boolean Implements ASM300PluginSDK.IASM300Plugin2.NoSettings
        Get
            '' return true if the Settings context-menu item is disabled
            '' return false if the Settings context-menu item is enabled
            Return True
        End Get
    End Property

    ''' <summary>
    ''' Launch plugin. This can be called by users through Plugin context-menu item or dll loading procedure on ActiveGuard Application.
    ''' </summary>
    ''' <param name="mode"></param>
    Public Sub Run(ByVal mode As PluginMode) Implements ASM300PluginSDK.IASM300Plugin2.Run
        ' Any exception from SDK setup, culture creation or the window is logged, and Run returns
        ' normally.
        Try

            Select Case mode
                Case PluginMode.LaunchPlugin
                    ' A new SDK client is created on each launch and stored in the shared
                    ' PluginSDK property, where the operation display later reads the equipment
                    ' list.
                    PluginSDK = New PluginSDKAPI(String.Format("{0}_{1}", VendorName, Name), VendorName)

                    Dim lang As String = String.Empty
                    ' If lang stays empty, CreateSpecificCulture returns the invariant culture. An
                    ' unrecognized name throws, so the window is never shown.
                    PluginSDK.GetLanguage(lang)
                    CultureLanguge = lang
                    Dim myCultureInfo As CultureInfo = CultureInfo.CreateSpecificCulture(lang)
                    ' Setting both cultures on the calling thread makes formatting and resource
                    ' lookups, including DisplayName, follow the host's language.
                    System.Threading.Thread.CurrentThread.CurrentCulture = myCultureInfo
                    System.Threading.Thread.CurrentThread.CurrentUICulture = myCultureInfo

                    Dim objOperationWindow As New ElviVex.Plugins.MultiAIPlugins.Core.Operation.MainWindow
                    ' ShowDialog blocks Run until the operation window is closed.
                    objOperationWindow.ShowDialog()

                Case PluginMode.LaunchSettings
                    ' The settings client is built with a trailing "*" on its name and uses the
                    ' constructor that takes no vendor argument.
                    PluginSDK = New ASM300PluginSDK.PluginSDKAPI(String.Format("{0}_{1}*", VendorName, Name))
                    Dim lang As String = String.Empty
                    PluginSDK.GetLanguage(lang)
                    CultureLanguge = lang
                    Dim myCultureInfo As CultureInfo = CultureInfo.CreateSpecificCulture(lang)
                    System.Threading.Thread.CurrentThread.CurrentCulture = myCultureInfo
                    System.Threading.Thread.CurrentThread.CurrentUICulture = myCultureInfo
                    ' Using disposes the settings window once its dialog closes; the operation
                    ' window is not disposed this way.
                    Using objSettingWindow As New ElviVex.Plugins.MultiAIPlugins.Core.Setting.MainWindow
                        objSettingWindow.ShowDialog()
                    End Using
            End Select
        Catch ex As Exception
            Logger.WriteException(ex, Reflection.MethodBase.GetCurrentMethod().Name)
        End Try
    End Sub

#End Region

End Class
