' Backs a plugin setup screen that edits a list of AI server connections plus one separate
' recorder entry, checks them, tests them over HTTP(S) and turns them into a stored setting
' record. LoadConfig fills ServerConnection objects from saved settings. Selecting an item copies
' its fields into flat bound properties, and each property setter copies edits back into the item
' through ServerConnectionItemChanged. The shared flag _IsLoadedServerItem tells those two
' directions apart, so values copied in by the code are not treated as user edits.
' HasMultiAIServerChanged and HasRecorderServerChanged are kept mutually exclusive and decide
' which item receives write-backs. Saving first runs the field checks and then the network tests,
' and CreateSettings then serializes every non-recorder item to JSON.
Imports System.Collections.ObjectModel
Imports System.ComponentModel
Imports System.Globalization
Imports System.IO
Imports System.Net
Imports System.Net.Security
Imports System.Reflection
Imports System.Security.Cryptography.X509Certificates
Imports System.Text
Imports System.Text.RegularExpressions
Imports Newtonsoft.Json
Imports System.Net.Cache
''' <summary>
''' Raises PropertyChanged from nearly every public setter through OnPropertyChanged. The setters of
''' Salt, RecorderSalt and AITestStatus store their value without notifying.
''' </summary>
Public Class PluginSetupViewModel
    Implements INotifyPropertyChanged
    Implements IDisposable

    ''' <summary>
    ''' Asks the view to focus the input for the given SetupType after a check fails.
    ''' CheckServerConnectionSetting raises it only for non-recorder items, and ValidateServerInfo
    ''' raises it only when an existing item is checked.
    ''' </summary>
    Public Event OnHandleFocusControl(controlName As Constants.SetupType)
    ''' <summary>
    ''' These three strings are the only WebAPIVersion values UpdateServerConnectionData accepts.
    ''' The highest one the server reports chooses the path prefix, so a server reporting 1.0 and
    ''' 3.0 is queried at 'v3.0/servers/info'.
    ''' </summary>
    Private ReadOnly Version1 As String = "1.0"
    Private ReadOnly Version2 As String = "2.0"
    Private ReadOnly Version3 As String = "3.0"
    ''' <summary>
    ''' True while edits come from the user. The code sets it to False while it copies an item into
    ''' the bound properties, so those copies neither clear the item's IsTestConnected flag nor
    ''' reveal Save. While it is False, the HasMultiAIServerChanged setter also skips its
    ''' auto-selection, which stops that setter from re-entering itself.
    ''' </summary>
    Private _IsLoadedServerItem As Boolean = True
    ''' <summary>
    ''' Holds a visibility name as text, either 'Collapsed' or 'Visible', for the view to bind to
    ''' directly.
    ''' </summary>
    Private _EnableSave As String


#Region "AI Server Connection"
    Private _AIIPAddress As String

    Public Property EnableSave() As String
        Get
            Return _EnableSave
        End Get
        Set
            _EnableSave = Value
            OnPropertyChanged("EnableSave")
        End Set
    End Property
    ''' <summary>
    ''' The AI connection setters all follow one pattern. Each stores the value, notifies the view,
    ''' and then pushes the value into the edited item through ServerConnectionItemChanged. When the
    ''' AI item is the target, ServerItemSelected must not be Nothing.
    ''' </summary>
    Public Property AIIPAddress() As String
        Get
            Return _AIIPAddress
        End Get
        Set
            _AIIPAddress = Value
            OnPropertyChanged("AIIPAddress")
            ServerConnectionItemChanged(Constants.SetupType.AIIPAddress)
        End Set
    End Property
    Private _AIPortHttp As String
    Public Property AIPortHttp() As String
        Get
            ' Falls back to the default only when the field is Nothing, and an empty string is
            ' returned unchanged. ServerConnectionItemChanged reads the field rather than this
            ' getter, so the item receives Nothing instead of the default.
            Return If(_AIPortHttp, AppConstant.DefaultPortHttp)
        End Get
        Set
            _AIPortHttp = Value
            OnPropertyChanged("AIPortHttp")
            ServerConnectionItemChanged(Constants.SetupType.AIPortHttp)
        End Set
    End Property
    Private _AIPortHttps As String
    Public Property AIPortHttps() As String
        Get
            ' Works the same way as AIPortHttp: only a Nothing field falls back to the HTTPS
            ' default.
            Return If(_AIPortHttps, AppConstant.DefaultPortHttps)
        End Get
        Set
            _AIPortHttps = Value
            OnPropertyChanged("AIPortHttps")
            ServerConnectionItemChanged(Constants.SetupType.AIPortHttps)
        End Set
    End Property
    Private _IsEnableValidateCertificate As Boolean
    ''' <summary>
    ''' The HTTPS check turns this on. The HTTP check turns it off together with
    ''' IsValidateCertificate. Neither flag is written back to a ServerConnection.
    ''' </summary>
    Public Property IsEnableValidateCertificate() As Boolean
        Get
            Return _IsEnableValidateCertificate
        End Get
        Set
            _IsEnableValidateCertificate = Value
            OnPropertyChanged("IsEnableValidateCertificate")
        End Set
    End Property
    Private _IsValidateCertificate As Boolean
    Public Property IsValidateCertificate() As Boolean
        Get
            Return _IsValidateCertificate
        End Get
        Set
            _IsValidateCertificate = Value
            OnPropertyChanged("IsValidateCertificate")
        End Set
    End Property
    Private _UserName As String
    Public Property UserName() As String
        Get
            Return _UserName
        End Get
        Set
            _UserName = Value
            OnPropertyChanged("UserName")
            ' In recorder mode the AIUserName code routes to RecoderServerItemSelected. That mode
            ' is never active while this AI property is bound, so in practice it writes to the
            ' selected AI item.
            ServerConnectionItemChanged(Constants.SetupType.AIUserName)
        End Set
    End Property
    Private _Salt As String
    ''' <summary>
    ''' Stored without notification or write-back. Its only source is the selected item in
    ''' OnServerConnectionChanged.
    ''' </summary>
    Public Property Salt() As String
        Get
            Return _Salt
        End Get
        Set
            _Salt = Value
        End Set
    End Property
    Private _Password As String
    ''' <summary>
    ''' The plain text is copied into the selected item. The password is encrypted with a fresh salt
    ''' only when CreateSettings builds the saved record.
    ''' </summary>
    Public Property Password() As String
        Get
            Return _Password
        End Get
        Set
            _Password = Value
            OnPropertyChanged("Password")
            ServerConnectionItemChanged(Constants.SetupType.AIPassword)
        End Set
    End Property

    Private _AIStatus As String
    ''' <summary>
    ''' The connection status text is written back like the other fields. In recorder mode the same
    ''' SetupType code goes to the recorder entry instead.
    ''' </summary>
    Public Property AIStatus() As String
        Get
            Return _AIStatus
        End Get
        Set
            _AIStatus = Value
            OnPropertyChanged("AIStatus")
            ServerConnectionItemChanged(Constants.SetupType.AIStatus)
        End Set
    End Property
    Private _AIVersion As String
    Public Property AIVersion() As String
        Get
            Return _AIVersion
        End Get
        Set
            _AIVersion = Value
            OnPropertyChanged("AIVersion")
            ' The version is written back only outside recorder mode, because
            ' ServerConnectionItemChanged has no recorder branch for it.
            ServerConnectionItemChanged(Constants.SetupType.AIVersion)
        End Set
    End Property

    Private _MultiAISoftVersion As String
    ''' <summary>
    ''' The value must not be Nothing, since the setter splits it at once. Callers that have no
    ''' value pass '-'.
    ''' </summary>
    Public Property MultiAISoftVersion() As String
        Get
            Return _MultiAISoftVersion
        End Get
        Set
            _MultiAISoftVersion = Value
            Dim vs As String() = _MultiAISoftVersion.Split("."c)

            If (vs.Length > 3) Then
                MultiAISoftVersionDisplay = String.Join(".", vs.Take(vs.Length - 1).ToArray())
            End If

            OnPropertyChanged("MultiAISoftVersion")
            ServerConnectionItemChanged(Constants.SetupType.AISoftVersion)
        End Set
    End Property

    Private _MultiAISoftVersionDisplay As String
    Public Property MultiAISoftVersionDisplay() As String
        Get
            Return _MultiAISoftVersionDisplay
        End Get
        Set
            _MultiAISoftVersionDisplay = Value
            OnPropertyChanged("MultiAISoftVersionDisplay")
        End Set
    End Property

    Private _HasWebAccesLink As Boolean = False
    Public Property HasWebAccessLink() As Boolean
        Get
            Return _HasWebAccesLink
        End Get
        Set
            _HasWebAccesLink = Value
            OnPropertyChanged("HasWebAccessLink")
        End Set
    End Property
    Private _AIWebAccess As String
    ''' <summary>
    ''' Raises the change before updating HasWebAccessLink, so HasWebAccessLink already holds its
    ''' new value when the item is updated.
    ''' </summary>
    Public Property AIWebAccess() As String
        Get
            Return _AIWebAccess
        End Get
        Set
            _AIWebAccess = Value
            OnPropertyChanged("AIWebAccess")
            ServerConnectionItemChanged(Constants.SetupType.AIWebAccess)
            ' The link is shown only when a successful test, or a loaded item, has produced a
            ' non-empty address.
            If (Not String.IsNullOrEmpty(_AIWebAccess)) Then
                HasWebAccessLink = True
            Else
                HasWebAccessLink = False
            End If
        End Set
    End Property
    ''' <summary>
    ''' Defaults to True because HTTP is the starting protocol, the same as for new items and the
    ''' recorder entry.
    ''' </summary>
    Private _AIHttpCheck As Boolean = True
    Public Property AIHttpCheck() As Boolean
        Get
            Return _AIHttpCheck
        End Get
        Set
            _AIHttpCheck = Value
            OnPropertyChanged("AIHttpCheck")
            ServerConnectionItemChanged(Constants.SetupType.AIHttpCheck)
            ' Selecting HTTP clears both certificate flags. Clearing the HTTP check does not
            ' change them; only selecting HTTPS turns IsEnableValidateCertificate back on, and
            ' IsValidateCertificate stays as it was.
            If (value) Then
                '  Flag Http
                IsValidateCertificate = False
                IsEnableValidateCertificate = False
            End If

        End Set
    End Property
    Private _AIHttpsCheck As Boolean
    Public Property AIHttpsCheck() As Boolean
        Get
            Return _AIHttpsCheck
        End Get
        Set
            _AIHttpsCheck = Value
            OnPropertyChanged("AIHttpsCheck")
            ServerConnectionItemChanged(Constants.SetupType.AIHttpsCheck)
            ' Only enables the certificate option. Whether validation is actually on stays in
            ' IsValidateCertificate.
            If (_AIHttpsCheck) Then
                '  Flag Https
                IsEnableValidateCertificate = True
            End If

        End Set
    End Property
    Private _IsVisibleText As String
    Public Property IsVisibleText() As String
        Get
            Return _IsVisibleText
        End Get
        Set
            _IsVisibleText = Value
            OnPropertyChanged("IsVisibleText")
        End Set
    End Property
    Private _AITestStatus As String
    ''' <summary>
    ''' Stored without notification or write-back.
    ''' </summary>
    Public Property AITestStatus() As String
        Get
            Return _AITestStatus
        End Get
        Set
            _AITestStatus = Value
        End Set
    End Property
    '  Recorder connection

    Private _RecorderIPAddress As String
    ''' <summary>
    ''' The recorder setters reuse the AI SetupType codes. ServerConnectionItemChanged sends them to
    ''' RecoderServerItemSelected because HasRecorderServerChanged is True while the recorder layout
    ''' is shown. These properties should therefore be set only in recorder mode.
    ''' </summary>
    Public Property RecorderIPAddress() As String
        Get
            Return _RecorderIPAddress
        End Get
        Set
            _RecorderIPAddress = Value
            OnPropertyChanged("RecorderIPAddress")
            ServerConnectionItemChanged(Constants.SetupType.AIIPAddress)
        End Set
    End Property
    ''' <summary>
    ''' Starts from the recorder default port, the same value the constructor gives the recorder
    ''' entry.
    ''' </summary>
    Private _RecorderPortHttp As String = AppConstant.DefaultRecorderPortHttp
    Public Property RecorderPortHttp() As String
        Get
            Return _RecorderPortHttp
        End Get
        Set
            _RecorderPortHttp = Value
            OnPropertyChanged("RecorderPortHttp")
            ServerConnectionItemChanged(Constants.SetupType.AIPortHttp)
        End Set
    End Property
    Private _RecorderPortHttps As String = AppConstant.DefaultRecorderPortHttps
    Public Property RecorderPortHttps() As String
        Get
            Return _RecorderPortHttps
        End Get
        Set
            _RecorderPortHttps = Value
            OnPropertyChanged("RecorderPortHttps")
            ServerConnectionItemChanged(Constants.SetupType.AIPortHttps)
        End Set
    End Property
    Private _RecorderUserName As String
    Public Property RecorderUserName() As String
        Get
            Return _RecorderUserName
        End Get
        Set
            _RecorderUserName = Value
            OnPropertyChanged("RecorderUserName")
            ServerConnectionItemChanged(Constants.SetupType.AIUserName)
        End Set
    End Property
    Private _RecorderSalt As String
    Public Property RecorderSalt() As String
        Get
            Return _RecorderSalt
        End Get
        Set
            ' Loaded from the recorder entry but never written back to it.
            _RecorderSalt = Value
        End Set
    End Property
    Private _RecorderPassword As String
    Public Property RecorderPassword() As String
        Get
            Return _RecorderPassword
        End Get
        Set
            _RecorderPassword = Value
            OnPropertyChanged("RecorderPassword")
            ServerConnectionItemChanged(Constants.SetupType.AIPassword)
        End Set
    End Property

    Private _RecorderStatus As String

    Public Property RecorderStatus() As String
        Get
            Return _RecorderStatus
        End Get
        Set
            _RecorderStatus = Value
            OnPropertyChanged("RecorderStatus")
            ServerConnectionItemChanged(Constants.SetupType.AIStatus)


        End Set
    End Property
    ''' <summary>
    ''' Defaults to HTTP, the same as the recorder entry the constructor creates.
    ''' </summary>
    Private _RecorderHttpCheck As Boolean = True
    Public Property RecorderHttpCheck() As Boolean
        Get
            Return _RecorderHttpCheck
        End Get
        Set
            _RecorderHttpCheck = Value
            OnPropertyChanged("RecorderHttpCheck")
            ServerConnectionItemChanged(Constants.SetupType.AIHttpCheck)
        End Set
    End Property
    Private _RecorderHttpsCheck As Boolean
    Public Property RecorderHttpsCheck() As Boolean
        Get
            Return _RecorderHttpsCheck
        End Get
        Set
            _RecorderHttpsCheck = Value
            OnPropertyChanged("RecorderHttpsCheck")
            ServerConnectionItemChanged(Constants.SetupType.AIHttpsCheck)
        End Set
    End Property
#End Region

#Region "System Info"
    Private _isProductArea As Boolean = False
    ''' <summary>
    ''' Set only by CheckProductArea from the server's Destination value.
    ''' </summary>
    Public Property IsProductArea() As Boolean
        Get
            Return _isProductArea
        End Get
        Set
            _isProductArea = Value
            OnPropertyChanged("IsProductArea")
        End Set
    End Property
#End Region
    ''' <summary>
    ''' Starts as a literal mask string and changes only when GetWebAccessLink returns a result
    ''' during UpdateServerConnectionData.
    ''' </summary>
    Private _AIServerID As String = "***"
    Public Property AIServerID() As String
        Get
            Return _AIServerID
        End Get
        Set
            _AIServerID = Value
            OnPropertyChanged("AIServerID")
        End Set
    End Property
    Private _IsSavingData As Boolean
    Public Property IsSavingData() As Boolean
        Get
            Return _IsSavingData
        End Get
        Set
            _IsSavingData = Value
            OnPropertyChanged("IsSavingData")
        End Set
    End Property
    Private _IsConnectionDataChanged As Boolean
    Public Property IsConnectionDataChanged() As Boolean
        Get
            Return _IsConnectionDataChanged
        End Get
        Set
            _IsConnectionDataChanged = Value
            OnPropertyChanged("IsConnectionDataChanged")
        End Set
    End Property
    Private _AIServerName As String
    ''' <summary>
    ''' The name is always written to ServerItemSelected, whichever mode is active, so an AI item
    ''' must be selected whenever this is set.
    ''' </summary>
    Public Property AIServerName() As String
        Get
            Return _AIServerName
        End Get
        Set
            _AIServerName = Value
            OnPropertyChanged("AIServerName")
            ServerConnectionItemChanged(Constants.SetupType.AIServerName)
        End Set
    End Property
    Private _IsLayoutAIServer As Boolean = False
    Public Property IsLayoutAIServer() As Boolean
        Get
            Return _IsLayoutAIServer
        End Get
        Set
            _IsLayoutAIServer = Value
            OnPropertyChanged("IsLayoutAIServer")
        End Set
    End Property
    Private _IsLayoutRecorderServer As Boolean = False
    Public Property IsLayoutRecorderServer() As Boolean
        Get
            Return _IsLayoutRecorderServer
        End Get
        Set
            _IsLayoutRecorderServer = Value
            OnPropertyChanged("IsLayoutRecorderServer")
        End Set
    End Property
    Private _HasMultiAIServerChanged As Boolean
    ''' <summary>
    ''' Modes are mutually exclusive: turning AI mode on first clears recorder mode, whose setter
    ''' does nothing on False. For a user action (_IsLoadedServerItem True) it then selects the
    ''' first list item. That selection calls OnServerConnectionChanged, which sets this property to
    ''' True again with the flag False, so the recursion stops after one level.
    ''' </summary>
    Public Property HasMultiAIServerChanged() As Boolean
        Get
            Return _HasMultiAIServerChanged
        End Get
        Set
            _HasMultiAIServerChanged = Value
            OnPropertyChanged("HasMultiAIServerChanged")
            If (_HasMultiAIServerChanged) Then
                HasRecorderServerChanged = False
                If (_IsLoadedServerItem) Then
                    ' Selecting index 0 loads that item into the form through the
                    ' ServerItemSelected setter.
                    If (ServerConnections IsNot Nothing AndAlso ServerConnections.Count > 0) Then
                        ServerItemSelected = ServerConnections(0)
                    End If
                    ' With an empty list and nothing selected, both layouts are hidden rather than
                    ' showing an empty AI form.
                    If (ServerItemSelected Is Nothing) Then
                        IsLayoutAIServer = False
                        IsLayoutRecorderServer = False
                    End If
                End If
            End If


        End Set
    End Property

    Private _HasRecorderServerChanged As Boolean
    ''' <summary>
    ''' Switching to recorder mode clears AI mode and the list selection, then loads the recorder
    ''' entry. OnServerConnectionChanged returns early on Nothing, so clearing the selection leaves
    ''' the AI fields as they were.
    ''' </summary>
    Public Property HasRecorderServerChanged() As Boolean
        Get
            Return _HasRecorderServerChanged
        End Get
        Set
            _HasRecorderServerChanged = Value
            OnPropertyChanged("HasRecorderServerChanged")
            If (_HasRecorderServerChanged) Then
                HasMultiAIServerChanged = False
                ServerItemSelected = Nothing
                OnRecorderServerConectionChanged()

            End If

        End Set
    End Property
    Private _ServerConnections As ObservableCollection(Of ServerConnection)
    Public Property ServerConnections() As ObservableCollection(Of ServerConnection)
        Get
            Return _ServerConnections
        End Get
        Set
            _ServerConnections = Value
            OnPropertyChanged("ServerConnections")
        End Set
    End Property

    ''' <summary>
    ''' Returns the same collection instance as ServerConnections, not a snapshot taken earlier.
    ''' </summary>
    Public ReadOnly Property ServerConnectionsOld() As ObservableCollection(Of ServerConnection)
        Get
            Return ServerConnections
        End Get
    End Property

    Private _ServerItemSelected As ServerConnection
    ''' <summary>
    ''' Every assignment, including the same item again, reloads the bound AI fields through
    ''' OnServerConnectionChanged. Assigning Nothing leaves them unchanged.
    ''' </summary>
    Public Property ServerItemSelected() As ServerConnection
        Get
            Return _ServerItemSelected
        End Get
        Set
            _ServerItemSelected = Value
            OnPropertyChanged("ServerItemSelected")
            OnServerConnectionChanged()

        End Set
    End Property
    Private _IsEnableAddNewAIServer As Boolean = True
    ''' <summary>
    ''' PluginSetupChangedData turns this off, and this class never sets it back to True, so adding
    ''' stays disabled once edits exist.
    ''' </summary>
    Public Property IsEnableAddNewAIServer() As Boolean
        Get
            Return _IsEnableAddNewAIServer
        End Get
        Set
            _IsEnableAddNewAIServer = Value
            OnPropertyChanged("IsEnableAddNewAIServer")

        End Set
    End Property


#Region "Setup recoder server information"

    ''' <summary>
    ''' Creates an empty list and a separate recorder entry kept outside ServerConnections, so
    ''' CreateSettings never serializes the recorder. _AIVersion is written to its field because the
    ''' AIVersion setter would write into ServerItemSelected, which is still Nothing at this point.
    ''' </summary>
    Public Sub New()
        ServerConnections = New ObservableCollection(Of ServerConnection)()
        RecoderServerItemSelected = New ServerConnection()
        With RecoderServerItemSelected
            .ServerName = "Recorder server"
            .IPAddress = String.Empty
            .HttpPort = AppConstant.DefaultRecorderPortHttp
            .HttpsPort = AppConstant.DefaultRecorderPortHttps
            .IsRecorderServer = True
            .HttpCheck = True
            .HttpsCheck = False
        End With
        _AIVersion = "-"
        _IsEnableValidateCertificate = False
        IsValidateCertificate = False
        ' Save stays hidden until the first edit, add or delete calls PluginSetupChangedData.
        EnableSave = "Collapsed"
    End Sub
    ''' <summary>
    ''' The single place that marks unsaved changes: it shows Save and disables adding new servers.
    ''' </summary>
    Public Sub PluginSetupChangedData()
        EnableSave = "Visible"
        IsEnableAddNewAIServer = False
    End Sub
    ''' <summary>
    ''' Rebuilds the list from stored settings. Each password is decrypted with its own stored salt,
    ''' the items are sorted by name, and a new collection instance replaces the old one so bindings
    ''' refresh. A Nothing argument only empties the list. Otherwise ResetDefaultConfig then hides
    ''' both layouts and clears both mode flags.
    ''' </summary>
    Public Sub LoadConfig(connectionSetting As PluginConnectionSetting)
        If (ServerConnections.Count > 0) Then
            ServerConnections.Clear()
        End If
        If (connectionSetting IsNot Nothing) Then
            If (connectionSetting.AIConnectionSettings IsNot Nothing) Then
                Dim servers As List(Of ServerConnection) = New List(Of ServerConnection)()
                For Each aiS As AIConnectionSetting In connectionSetting.AIConnectionSettings
                    Dim server As ServerConnection = New ServerConnection()
                    server.ServerName = aiS.ServerName
                    server.IPAddress = aiS.IPAddress
                    server.HttpPort = aiS.HttpPort
                    server.HttpsPort = aiS.HttpsPort
                    server.Username = aiS.Username
                    ' Decryption uses the salt saved next to the password, because CreateSettings
                    ' generates a new salt on every save.
                    server.Password = Utilities.AES256Decrypt(aiS.Password, aiS.Salt)
                    server.Salt = aiS.Salt
                    server.ConnectionStatus = aiS.StatusConnection
                    server.WebAccess = aiS.WebAccess
                    server.Version = aiS.Version
                    server.MultiAISoftVersion = aiS.MultiAISoftVersion
                    server.HttpCheck = aiS.HttpCheck
                    server.HttpsCheck = aiS.HttpsCheck
                    server.IsRecorderServer = False
                    Dim vs As String() = aiS.MultiAISoftVersion.Split("."c)
                    If (vs.Length > 3) Then
                        server.MultiAISoftVersionDisplay = String.Join(".", vs.Take(vs.Length - 1).ToArray())
                    Else
                        server.MultiAISoftVersionDisplay = aiS.MultiAISoftVersion
                    End If
                    servers.Add(server)
                Next
                ' Sorting trims the name and lower-cases it, so every stored name must be
                ' non-null. For example, ' beta' sorts after 'Alpha'.
                servers = servers.OrderBy(Function(a) a.ServerName.Trim().ToLower()).ToList()
                ServerConnections = New ObservableCollection(Of ServerConnection)(servers)
            End If
            ResetDefaultConfig()
        End If
    End Sub

    ''' <summary>
    ''' Serializes every non-recorder item into one SettingInfo under the plugin id and a constant
    ''' setting id. A new random salt is generated for each item on every save, and the password is
    ''' encrypted with it. Version is lower-cased, so it must not be Nothing.
    ''' </summary>
    Public Function CreateSettings() As List(Of SettingInfo)
        Dim settingInfoList As List(Of SettingInfo) = New List(Of SettingInfo)()
        Dim pluginConnectionSetting As PluginConnectionSetting = New PluginConnectionSetting()
        With pluginConnectionSetting
            If (ServerConnections IsNot Nothing) Then
                For Each allSItem In ServerConnections
                    If (Not allSItem.IsRecorderServer) Then
                        Dim aiS As AIConnectionSetting = New AIConnectionSetting()
                        With aiS
                            ' TrimStart followed by TrimEnd trims both ends. Empty or Nothing
                            ' names pass through unchanged.
                            .ServerName = If(Not String.IsNullOrEmpty(allSItem.ServerName), allSItem.ServerName.TrimStart().TrimEnd(), allSItem.ServerName)
                            .IPAddress = allSItem.IPAddress
                            .HttpPort = allSItem.HttpPort
                            .HttpsPort = allSItem.HttpsPort
                            .Username = allSItem.Username
                            .Salt = Utilities.AES256PackUK(Utilities.RandomString())
                            .Password = Utilities.AES256Encrypt(allSItem.Password, .Salt)
                            .StatusConnection = allSItem.ConnectionStatus
                            .WebAccess = allSItem.WebAccess
                            .Version = allSItem.Version.ToLower()
                            .MultiAISoftVersion = allSItem.MultiAISoftVersion
                            .HttpCheck = allSItem.HttpCheck
                            .HttpsCheck = allSItem.HttpsCheck
                        End With
                        .AIConnectionSettings.Add(aiS)
                    End If

                Next

            End If
        End With

        ' All servers are stored as one JSON document of PluginConnectionSetting in CharData. The
        ' same constant SettingID is used every time.
        settingInfoList.Add(New SettingInfo() With {.PluginID = PluginDefinitions.PluginID, .SettingID = New Guid("9dbf5693-a21d-4a67-bd88-69cd3f579a01"), .CharData = JsonConvert.SerializeObject(pluginConnectionSetting)})
        Return settingInfoList
    End Function

#End Region


#Region "Helper"

    ''' <summary>
    ''' Only restricts ServicePointManager.SecurityProtocol to TLS 1.2. The setting is process-wide,
    ''' so it also applies to every later request in the process.
    ''' </summary>
    Private Sub IgnoreSSL()
        ServicePointManager.SecurityProtocol = SecurityProtocolType.[Tls12]
    End Sub


    ''' <summary>
    ''' Sends a blocking GET to the servers/info URL that UpdateServerConnectionData builds, and
    ''' returns the first SrvIdList entry of the first system type named exactly 'multi-AI'. Any
    ''' failure, including an empty SrvIdList, is logged and returns Nothing, which the caller
    ''' treats as no web access.
    ''' </summary>
    Private Function GetWebAccessLink(url As String, serverItem As ServerConnection) As ServerItemResult
        Try
            Dim httpReq = DirectCast(WebRequest.Create(url), System.Net.HttpWebRequest)
            httpReq.AutomaticDecompression = DecompressionMethods.GZip Or DecompressionMethods.Deflate
            httpReq.KeepAlive = False
            ' Clearing the default proxy is global, so every later WebRequest in the process also
            ' connects directly.
            WebRequest.DefaultWebProxy = Nothing
            httpReq.Proxy = WebRequest.DefaultWebProxy
            ' ServicePointManager values apply to service points created later. The per-request
            ' ServicePoint lines below cover the one already created for this URL.
            ServicePointManager.UseNagleAlgorithm = False
            ServicePointManager.Expect100Continue = False
            ServicePointManager.SetTcpKeepAlive(False, 0, 0)
            ServicePointManager.DefaultConnectionLimit = 1000
            httpReq.ServicePoint.UseNagleAlgorithm = False
            httpReq.ServicePoint.Expect100Continue = False
            httpReq.ServicePoint.SetTcpKeepAlive(False, 0, 0)
            httpReq.ServicePoint.ConnectionLimit = 1000
            httpReq.CachePolicy = New RequestCachePolicy(RequestCacheLevel.BypassCache)
            httpReq.Method = "GET"
            httpReq.ContentType = "application/json;charset=UTF-8"
            ' 7000 milliseconds, so an unreachable host blocks this call for up to seven seconds.
            httpReq.Timeout = 7000
            If (serverItem.HttpsCheck) Then
                IgnoreSSL()
            End If
            ' Explicit credentials are sent only when both user name and password are non-empty.
            ' Otherwise the process's own DefaultCredentials are offered.
            If (Not String.IsNullOrEmpty(serverItem.Username) AndAlso Not String.IsNullOrEmpty(serverItem.Password)) Then
                httpReq.Credentials = New NetworkCredential(serverItem.Username, serverItem.Password)
            Else
                httpReq.Credentials = CredentialCache.DefaultCredentials
            End If
            Dim webAccessString As String
            Using httpResponse = httpReq.GetResponse()
                Dim responseStream = httpResponse.GetResponseStream()
                Using reader As StreamReader = New StreamReader(responseStream)
                    webAccessString = reader.ReadToEnd()
                End Using
            End Using
            Dim srvInfoResponse As ServerInfoResponse = JsonConvert.DeserializeObject(Of ServerInfoResponse)(webAccessString)
            ' Status must be exactly the lowercase string 'true'; a value of 'True' fails this
            ' check.
            If (srvInfoResponse IsNot Nothing AndAlso srvInfoResponse.StatusBody IsNot Nothing AndAlso "true".Equals(srvInfoResponse.StatusBody.Status) AndAlso srvInfoResponse.ResultBody IsNot Nothing AndAlso srvInfoResponse.ResultBody.SystemTypeList IsNot Nothing) Then
                For Each systemTypeInfo In srvInfoResponse.ResultBody.SystemTypeList
                    If ("multi-AI".Equals(systemTypeInfo.SystemType)) Then
                        Return systemTypeInfo.SrvIdList(0)
                    End If
                Next
            End If
        Catch ex As Exception
            Logger.WriteException(ex, MethodBase.GetCurrentMethod().Name)
            ' Closes any error response so its connection is released before the method returns
            ' Nothing.
            TryCast(ex, WebException)?.Response?.Close()
        End Try
        Return Nothing
    End Function

    ''' <summary>
    ''' IPAddress.TryParse also accepts IPv6 text and short IPv4 forms such as '10.1', so more than
    ''' dotted quads pass.
    ''' </summary>
    Private Function IsValidIPv4(ipv4 As String) As Boolean
        Dim hostServer As IPAddress = Nothing
        Return IPAddress.TryParse(ipv4, hostServer)
    End Function


    Private Function IsValidDomainAddress(domainNameInput As String) As Boolean
        If (String.IsNullOrEmpty(domainNameInput) OrElse String.IsNullOrEmpty(domainNameInput)) Then
            Return False
        ElseIf ("localhost".Equals(domainNameInput.ToLower()) OrElse "127.0.0.1".Equals(domainNameInput.ToLower())) Then
            Return False
        End If
        Return True
    End Function

    ''' <summary>
    ''' The text is lower-cased before matching. The pattern allows a total length of 1 to 253 and
    ''' accepts either one label or dotted labels ending in 2 to 63 letters. A label has 1 to 63
    ''' letters, digits or hyphens and cannot start or end with a hyphen. 'ai-server' and
    ''' 'srv.local' pass; 'host.123' and 'a_b' fail.
    ''' </summary>
    Private Function IsValidDomainName(domainNameInput As String) As Boolean
        If (String.IsNullOrEmpty(domainNameInput) OrElse String.IsNullOrWhiteSpace(domainNameInput)) Then
            Return False
        End If
        Return Regex.IsMatch(domainNameInput.ToLower(), "(?=^.{1,253}$)(^(((?!-)[a-zA-Z0-9-]{1,63}(?<!-))|((?!-)[a-zA-Z0-9-]{1,63}(?<!-)\.)+[a-zA-Z]{2,63})$)")
    End Function

    ''' <summary>
    ''' Checks every item in the list and names all items with a blank address in one message,
    ''' returning False if there are any.
    ''' </summary>
    Private Function ValidateIPAdress() As Boolean
        Dim serverNames As List(Of String) = New List(Of String)()
        For Each item As ServerConnection In ServerConnections
            If (String.IsNullOrEmpty(item.IPAddress) OrElse String.IsNullOrWhiteSpace(item.IPAddress)) Then
                serverNames.Add(item.ServerName)
            End If
        Next
        If (serverNames.Count > 0) Then
            Dim info As String = String.Join(",", serverNames)
            Dim errStr = String.Format("{0} {1}", My.Resources.IPAddress, My.Resources.IsEmpty)
            Utilities.ShowMessageBox(New MessageBoxUI(info, String.Empty, Constants.MessageLayoutType.OKLayout, errStr, True), True, True, 1.0)
            Return False
        End If
        Return True
    End Function

    ''' <summary>
    ''' Uses the same batch pattern as ValidateIPAdress, applied to the user name.
    ''' </summary>
    Private Function ValidateUserName() As Boolean
        Dim serverNames As List(Of String) = New List(Of String)()
        For Each item As ServerConnection In ServerConnections
            If (String.IsNullOrEmpty(item.Username) OrElse String.IsNullOrWhiteSpace(item.Username)) Then
                serverNames.Add(item.ServerName)
            End If
        Next
        If (serverNames.Count > 0) Then
            Dim info As String = String.Join(",", serverNames)
            Dim errStr = String.Format("{0} {1}", My.Resources.Username, My.Resources.IsEmpty)
            Utilities.ShowMessageBox(New MessageBoxUI(info, String.Empty, Constants.MessageLayoutType.OKLayout, errStr, True), True, True, 1.0)
            Return False
        End If
        Return True
    End Function

    ''' <summary>
    ''' Uses the same batch pattern, applied to the password. This runs on the plain-text password
    ''' held in the item.
    ''' </summary>
    Private Function ValidatePassword() As Boolean
        Dim serverNames As List(Of String) = New List(Of String)()
        For Each item As ServerConnection In ServerConnections
            If (String.IsNullOrEmpty(item.Password) OrElse String.IsNullOrWhiteSpace(item.Password)) Then
                serverNames.Add(item.ServerName)
            End If
        Next
        If (serverNames.Count > 0) Then
            Dim info As String = String.Join(",", serverNames)
            Dim errStr = String.Format("{0} {1}", My.Resources.Password, My.Resources.IsEmpty)
            Utilities.ShowMessageBox(New MessageBoxUI(info, String.Empty, Constants.MessageLayoutType.OKLayout, errStr, True), True, True, 1.0)
            Return False
        End If
        Return True
    End Function

    Private Function ValidateIPV4Domain() As Boolean
        Dim serverNames As List(Of String) = New List(Of String)()
        For Each item As ServerConnection In ServerConnections
            If (Not IsValidDomainAddress(item.IPAddress) OrElse Utilities.IsContainNonAscii(item.IPAddress)) Then
                serverNames.Add(item.ServerName)
            End If
            If (Not IsValidIPv4(item.IPAddress) AndAlso Not IsValidDomainName(item.IPAddress)) Then
                serverNames.Add(item.ServerName)
            End If
        Next
        If (serverNames.Count > 0) Then
            Dim info As String = String.Join(",", serverNames)
            Dim errStr = String.Format("{0} {1}", My.Resources.IPAddress, My.Resources.IsInvalid)
            Utilities.ShowMessageBox(New MessageBoxUI(info, String.Empty, Constants.MessageLayoutType.OKLayout, errStr, True), True, True, 1.0)
            Return False
        End If
        Return True
    End Function

    ''' <summary>
    ''' Only items with HTTP selected are checked. The first pass looks for a blank port and reports
    ''' it on its own. The second pass reuses serverNames, which is still empty at that point, and
    ''' looks for ports outside 0 to 65535.
    ''' </summary>
    Private Function ValidateHttpPort() As Boolean
        Dim serverNames As List(Of String) = New List(Of String)()
        For Each item As ServerConnection In ServerConnections
            If (item.HttpCheck AndAlso String.IsNullOrWhiteSpace(item.HttpPort)) Then
                serverNames.Add(item.ServerName)
            End If
        Next
        If (serverNames.Count > 0) Then
            Dim info As String = String.Join(",", serverNames)
            Dim errStr = String.Format("{0} {1}", My.Resources.HTTPPort, My.Resources.IsEmpty)
            Utilities.ShowMessageBox(New MessageBoxUI(info, String.Empty, Constants.MessageLayoutType.OKLayout, errStr, True), True, True, 1.0)
            Return False
        End If
        For Each item As ServerConnection In ServerConnections
            If (item.HttpCheck AndAlso Not IsValidPort(item.HttpPort)) Then
                serverNames.Add(item.ServerName)
            End If
        Next
        If (serverNames.Count > 0) Then
            Dim info As String = String.Join(",", serverNames)
            Dim errStr = String.Format("{0} {1}", My.Resources.HTTPPort, My.Resources.IsInvalid)
            Utilities.ShowMessageBox(New MessageBoxUI(info, String.Empty, Constants.MessageLayoutType.OKLayout, errStr, True), True, True, 1.0)
            Return False
        End If
        Return True
    End Function

    ''' <summary>
    ''' Follows the same two-pass logic as ValidateHttpPort, applied to items with HTTPS selected
    ''' and their HTTPS port.
    ''' </summary>
    Private Function ValidateHttpsPort() As Boolean
        Dim serverNames As List(Of String) = New List(Of String)()
        For Each item As ServerConnection In ServerConnections
            If (item.HttpsCheck AndAlso String.IsNullOrWhiteSpace(item.HttpsPort)) Then
                serverNames.Add(item.ServerName)
            End If
        Next
        If (serverNames.Count > 0) Then
            Dim info As String = String.Join(",", serverNames)
            Dim errStr = String.Format("{0} {1}", My.Resources.HTTPSPort, My.Resources.IsEmpty)
            Utilities.ShowMessageBox(New MessageBoxUI(info, String.Empty, Constants.MessageLayoutType.OKLayout, errStr, True), True, True, 1.0)
            Return False
        End If
        For Each item As ServerConnection In ServerConnections
            If (item.HttpsCheck AndAlso Not IsValidPort(item.HttpsPort)) Then
                serverNames.Add(item.ServerName)
            End If
        Next
        If (serverNames.Count > 0) Then
            Dim info As String = String.Join(",", serverNames)
            Dim errStr = String.Format("{0} {1}", My.Resources.HTTPSPort, My.Resources.IsInvalid)
            Utilities.ShowMessageBox(New MessageBoxUI(info, String.Empty, Constants.MessageLayoutType.OKLayout, errStr, True), True, True, 1.0)
            Return False
        End If
        Return True
    End Function
    ''' <summary>
    ''' Checks a single item and stops at the first problem, showing one message. The order is name,
    ''' blank address, loopback, address format, HTTP port, HTTPS port, user name, then password.
    ''' Unlike ValidateIPV4Domain, this check does not look for non-ASCII text. The focus event is
    ''' raised only for non-recorder items.
    ''' </summary>
    Private Function CheckServerConnectionSetting(serverItem As ServerConnection) As Boolean
        Dim typeConnect As String = My.Resources.AI
        Dim details As String = String.Empty
        If (String.IsNullOrEmpty(serverItem.ServerName) OrElse String.IsNullOrWhiteSpace(serverItem.ServerName)) Then
            Utilities.ShowMessageBox(New MessageBoxUI($"{typeConnect} {My.Resources.ServerName} {My.Resources.IsEmpty}", String.Empty, Constants.MessageLayoutType.OKLayout, Nothing, True), True, True, 1.0)
            If (Not serverItem.IsRecorderServer) Then
                RaiseEvent OnHandleFocusControl(Constants.SetupType.AIServerName)

            End If
            Return False
        End If
        ' The name has already passed the previous check, so in practice this branch fires when
        ' the IP address is blank.
        If (String.IsNullOrEmpty(serverItem.ServerName) OrElse String.IsNullOrWhiteSpace(serverItem.IPAddress)) Then
            Utilities.ShowMessageBox(New MessageBoxUI(serverItem.ServerName, String.Empty, Constants.MessageLayoutType.OKLayout, $"{My.Resources.IPAddress} {My.Resources.IsEmpty}", True), True, True, 1.0)
            Return False
        End If
        If (Not IsValidDomainAddress(serverItem.IPAddress)) Then
            Utilities.ShowMessageBox(New MessageBoxUI(serverItem.ServerName, String.Empty, Constants.MessageLayoutType.OKLayout, $"{My.Resources.IPAddress} {My.Resources.IsInvalid}", True), True, True, 1.0)
            Return False
        End If
        If (Not IsValidIPv4(serverItem.IPAddress) AndAlso Not IsValidDomainName(serverItem.IPAddress)) Then
            Utilities.ShowMessageBox(New MessageBoxUI(serverItem.ServerName, String.Empty, Constants.MessageLayoutType.OKLayout, $"{My.Resources.IPAddress} {My.Resources.IsInvalid}", True), True, True, 1.0)
            Return False
        End If
        If (serverItem.HttpCheck AndAlso String.IsNullOrWhiteSpace(serverItem.HttpPort)) Then
            Utilities.ShowMessageBox(New MessageBoxUI(serverItem.ServerName, String.Empty, Constants.MessageLayoutType.OKLayout, $"{My.Resources.Port} {My.Resources.IsEmpty}", True), True, True, 1.0)
            Return False
        End If
        If (serverItem.HttpCheck AndAlso Not IsValidPort(serverItem.HttpPort)) Then
            Utilities.ShowMessageBox(New MessageBoxUI(serverItem.ServerName, String.Empty, Constants.MessageLayoutType.OKLayout, $"{My.Resources.Port} {My.Resources.IsEmpty}", True), True, True, 1.0)
            Return False
        End If
        If (serverItem.HttpsCheck AndAlso String.IsNullOrWhiteSpace(serverItem.HttpsPort)) Then
            Utilities.ShowMessageBox(New MessageBoxUI(serverItem.ServerName, String.Empty, Constants.MessageLayoutType.OKLayout, $"{My.Resources.Port} {My.Resources.IsEmpty}", True), True, True, 1.0)
            Return False
        End If
        If (serverItem.HttpsCheck AndAlso Not IsValidPort(serverItem.HttpsPort)) Then
            Utilities.ShowMessageBox(New MessageBoxUI(serverItem.ServerName, String.Empty, Constants.MessageLayoutType.OKLayout, $"{My.Resources.Port} {My.Resources.IsEmpty}", True), True, True, 1.0)
            Return False
        End If
        If (String.IsNullOrEmpty(serverItem.Username) OrElse String.IsNullOrWhiteSpace(serverItem.Username)) Then
            Utilities.ShowMessageBox(New MessageBoxUI(serverItem.ServerName, String.Empty, Constants.MessageLayoutType.OKLayout, $"{My.Resources.Username} {My.Resources.IsEmpty}", True), True, True, 1.0)
            If (Not serverItem.IsRecorderServer) Then
                RaiseEvent OnHandleFocusControl(Constants.SetupType.AIUserName)
            End If
            Return False
        End If
        If (String.IsNullOrEmpty(serverItem.Password) OrElse String.IsNullOrWhiteSpace(serverItem.Password)) Then
            Utilities.ShowMessageBox(New MessageBoxUI(serverItem.ServerName, String.Empty, Constants.MessageLayoutType.OKLayout, $"{My.Resources.Password} {My.Resources.IsEmpty}", True), True, True, 1.0)
            If (Not serverItem.IsRecorderServer) Then
                RaiseEvent OnHandleFocusControl(Constants.SetupType.AIPassword)
            End If
            Return False
        End If

        Return True
    End Function
    ''' <summary>
    ''' Accepts integer text from 0 to 65535. Int32.TryParse also allows surrounding spaces and a
    ''' leading sign, so ' +80 ' and '0' pass, while '-1', '65536', '80a' and blank text fail.
    ''' </summary>
    Private Function IsValidPort(port As String) As Boolean
        Dim portNumber As Int32
        If (Not Int32.TryParse(port, portNumber)) Then
            Return False
        End If
        If (portNumber >= 0 AndAlso portNumber <= 65535) Then
            Return True
        End If
        Return False
    End Function
    ''' <summary>
    ''' The single recorder entry created in the constructor. It is not part of ServerConnections,
    ''' and in recorder mode the recorder setters write into it.
    ''' </summary>
    Public Property RecoderServerItemSelected() As ServerConnection

    ''' <summary>
    ''' Runs after a successful system/info test. It picks the highest supported API version, builds
    ''' the software version text, and then queries servers/info through GetWebAccessLink for the
    ''' server id and HTTPS tool port. Success is judged only by whether a web-access URL was built.
    ''' The results go to the bound properties for a button test, or directly into the item for a
    ''' batch test.
    ''' </summary>
    Private Sub UpdateServerConnectionData(ByRef serverItem As ServerConnection, systemResponse As SystemInfoResponse, url As StringBuilder, isTestButtonClicked As Boolean)
        Dim arrVersions As String() = {Version1, Version2, Version3}
        Dim aiVersion As String = "-"
        Dim currentVersion As Double = 0
        Dim MultiAISoftVersion As String = String.Empty
        Dim MultiAISoftVersionDisplay As String = String.Empty
        Dim protocolAI = String.Empty
        Dim portAI = String.Empty
        Dim AIWebAccess As String = String.Empty
        If (systemResponse IsNot Nothing AndAlso systemResponse.StatusBody IsNot Nothing AndAlso "true".Equals(systemResponse.StatusBody.Status) AndAlso systemResponse.ResultBody IsNot Nothing) Then
            If (systemResponse.ResultBody.WebAPIVersion IsNot Nothing) Then
                For Each item In systemResponse.ResultBody.WebAPIVersion
                    ' Only the listed version strings are parsed, and InvariantCulture makes '3.0'
                    ' read as 3 in every locale. If none match, aiVersion stays '-' and the query
                    ' path becomes 'v-/servers/info'.
                    If (arrVersions.Contains(item) AndAlso Double.Parse(item, CultureInfo.InvariantCulture) > currentVersion) Then
                        aiVersion = item
                        currentVersion = Double.Parse(item, CultureInfo.InvariantCulture)
                    End If
                Next
            End If
            If (Not String.IsNullOrEmpty(systemResponse.ResultBody.MultiAISoftVersion)) Then
                MultiAISoftVersion = systemResponse.ResultBody.MultiAISoftVersion
            End If
            ' An empty string splits into one part, so a server that reports no version gets an
            ' empty display value.
            Dim vs As String() = MultiAISoftVersion.Split("."c)
            MultiAISoftVersionDisplay = If(vs.Length > 3, String.Join(".", vs.Take(vs.Length - 1).ToArray()), MultiAISoftVersion)


            protocolAI = If(serverItem.HttpCheck, "http", "https")
            portAI = If(serverItem.HttpCheck, If(serverItem.HttpPort, AppConstant.DefaultPortHttp), If(serverItem.HttpsPort, AppConstant.DefaultPortHttps))

            url.Append($"V{aiVersion}".ToLower() & "/servers/info")
            Dim result As ServerItemResult = GetWebAccessLink(url.ToString(), serverItem)

            If (result IsNot Nothing) Then
                AIServerID = result.ServerId
                AIWebAccess = $"https://{Utilities.GetUrlHost(serverItem.IPAddress)}{If(String.IsNullOrEmpty(result.HttpsPortTool), String.Empty, ":" & result.HttpsPortTool)}"
            End If
        End If

        ' Each setter below writes back into ServerItemSelected, which is the tested item in
        ' button mode. Because _IsLoadedServerItem is True, each one also clears that item's
        ' IsTestConnected flag and shows Save.
        If (isTestButtonClicked) Then
            ' Update UI
            Me.MultiAISoftVersion = MultiAISoftVersion
            Me.AIWebAccess = AIWebAccess
            Me.AIStatus = If(Not String.IsNullOrEmpty(AIWebAccess), My.Resources.StatusConnected, My.Resources.StatusFailured)
            ' The 'V' prefix is added only on success, so a failed lookup shows '-' or a bare
            ' number such as '3.0'.
            Me.AIVersion = If(Not String.IsNullOrEmpty(AIWebAccess), "V" & aiVersion, aiVersion)
            EnableSave = "Visible"
        Else
            ' Update model
            serverItem.MultiAISoftVersion = MultiAISoftVersion
            serverItem.MultiAISoftVersionDisplay = MultiAISoftVersionDisplay
            serverItem.WebAccess = AIWebAccess
            serverItem.ConnectionStatus = If(Not String.IsNullOrEmpty(AIWebAccess), My.Resources.StatusConnected, My.Resources.StatusFailured)
            serverItem.Version = If(Not String.IsNullOrEmpty(AIWebAccess), "V" & aiVersion, aiVersion)
            ' Refreshes the form only if the updated item is the one currently selected, matched
            ' by IP address.
            OnServerConnectionChanged(serverItem.IPAddress)
        End If

    End Sub

    ''' <summary>
    ''' Asks RequestAPI for system info and sets IsProductArea to whether Destination equals 'j',
    ''' ignoring case. If the response is missing, unsuccessful or has no Destination, or if an
    ''' exception occurs, the previous value is kept and returned.
    ''' </summary>
    Public Function CheckProductArea() As Boolean
        Try
            Dim gDemoText As String = String.Empty
            Dim aiResponse As SystemInfoResponse = RequestAPI.GetInstance().GetSystemInfo()
            If (aiResponse IsNot Nothing AndAlso aiResponse.StatusBody IsNot Nothing AndAlso "true".Equals(aiResponse.StatusBody.Status) AndAlso aiResponse.ResultBody IsNot Nothing) Then
                If (Not String.IsNullOrEmpty(aiResponse.ResultBody.Destination)) Then
                    IsProductArea = "j".Equals(aiResponse.ResultBody.Destination.ToLower())
                End If
            End If
        Catch ex As Exception
            Logger.WriteException(ex, MethodBase.GetCurrentMethod().Name)
        End Try
        Return IsProductArea
    End Function
    ''' <summary>
    ''' Works only in AI mode; in recorder mode it returns True without checking anything. It checks
    ''' every item whose IP matches the selection, or every item when nothing is selected, and stops
    ''' at the first failure, which has already shown its message.
    ''' </summary>
    Public Function IsValidConnectionSetting() As Boolean
        Dim isValid As Boolean = True
        If (HasMultiAIServerChanged) Then
            If (ServerConnections IsNot Nothing) Then
                For Each item As ServerConnection In ServerConnections
                    If (ServerItemSelected Is Nothing OrElse item.IPAddress = ServerItemSelected.IPAddress) Then
                        isValid = CheckServerConnectionSetting(item)
                        If (Not isValid) Then
                            Exit For
                        End If
                    End If
                Next
            End If
        End If
        Return isValid
    End Function
    ''' <summary>
    ''' Returns True when duplicates exist, which is the opposite sense to ValidateServerInfo. Names
    ''' are checked first, then addresses. isAddNewServer is False, so an item must match more than
    ''' itself to count. Exceptions are logged and return False.
    ''' </summary>
    Public Function ValidateDuplicateAIServer() As Boolean
        Try
            Dim isDuplicate = False
            If (ValidateServerInfoAll(Constants.SetupType.AIServerName, False)) Then
                Return True
            End If
            If (ValidateServerInfoAll(Constants.SetupType.AIIPAddress, False)) Then
                Return True
            End If
            Return isDuplicate
        Catch ex As Exception
            Logger.WriteException(ex, MethodBase.GetCurrentMethod().Name)

        End Try
        Return False
    End Function
    ''' <summary>
    ''' Returns True when any item has a blank name. With two or more such items, the message lists
    ''' their blank names joined and with repeats removed. With exactly one, it shows the general
    ''' 'server name is empty' text.
    ''' </summary>
    Public Function ValidateAIServerEmpty() As Boolean
        Try
            Dim isInvalid = False
            Dim errorStr = String.Empty
            Dim items As List(Of String) = New List(Of String)()
            ' Reads Count directly, so ServerConnections must not be Nothing; LoadConfig and the
            ' constructor always leave it set.
            If (ServerConnections.Count > 0) Then
                For Each item As ServerConnection In ServerConnections
                    If (String.IsNullOrEmpty(item.ServerName) OrElse String.IsNullOrWhiteSpace(item.ServerName)) Then
                        items.Add(item.ServerName)
                        errorStr = My.Resources.IsEmpty
                    End If
                Next
                If (items.Count > 0) Then
                    isInvalid = True
                End If
            End If
            If (isInvalid AndAlso Not String.IsNullOrEmpty(errorStr)) Then
                If (items.Count > 1) Then
                    Utilities.ShowMessageBox(New MessageBoxUI(String.Join(", ", items.Distinct().ToList()), String.Empty, Constants.MessageLayoutType.OKLayout, errorStr, True), True, True, 1.0)
                Else
                    Utilities.ShowMessageBox(New MessageBoxUI($"{My.Resources.ServerName} {My.Resources.IsEmpty}", String.Empty, Constants.MessageLayoutType.OKLayout, Nothing, True), True, True, 1.0)
                End If
            End If
            Return isInvalid
        Catch ex As Exception
            Logger.WriteException(ex, MethodBase.GetCurrentMethod().Name)
        End Try
        Return False
    End Function

    ''' <summary>
    ''' Central write-back for the bound setters. Most SetupType codes go to the recorder entry in
    ''' recorder mode and to ServerItemSelected otherwise. Name, version, web access and software
    ''' version go only to the AI item. Values come from the backing fields, so getter defaults such
    ''' as AIPortHttp's are not applied.
    ''' </summary>
    Private Sub ServerConnectionItemChanged(TypeUI As Constants.SetupType)
        Select Case TypeUI
            Case Constants.SetupType.AIServerName
                ' There is no mode check here, so ServerItemSelected must be set whenever
                ' AIServerName changes.
                ServerItemSelected.ServerName = _AIServerName
            Case Constants.SetupType.AIIPAddress
                ' The mode is read at the moment of writing, so the same setter reaches whichever
                ' item the active mode points to.
                If (HasRecorderServerChanged) Then
                    RecoderServerItemSelected.IPAddress = _RecorderIPAddress
                Else
                    ServerItemSelected.IPAddress = _AIIPAddress
                End If
            Case Constants.SetupType.AIPortHttp
                If (HasRecorderServerChanged) Then
                    RecoderServerItemSelected.HttpPort = _RecorderPortHttp
                Else
                    ServerItemSelected.HttpPort = _AIPortHttp
                End If
            Case Constants.SetupType.AIPortHttps
                If (HasRecorderServerChanged) Then
                    RecoderServerItemSelected.HttpsPort = _RecorderPortHttps
                Else
                    ServerItemSelected.HttpsPort = _AIPortHttps
                End If
            Case Constants.SetupType.AIHttpCheck
                If (HasRecorderServerChanged) Then
                    RecoderServerItemSelected.HttpCheck = _RecorderHttpCheck
                Else
                    ServerItemSelected.HttpCheck = _AIHttpCheck
                End If
            Case Constants.SetupType.AIHttpsCheck
                If (HasRecorderServerChanged) Then
                    RecoderServerItemSelected.HttpsCheck = _RecorderHttpsCheck
                Else
                    ServerItemSelected.HttpsCheck = _AIHttpsCheck
                End If
            Case Constants.SetupType.AIStatus
                If (HasRecorderServerChanged) Then
                    RecoderServerItemSelected.ConnectionStatus = _RecorderStatus
                Else
                    ServerItemSelected.ConnectionStatus = _AIStatus
                End If
            Case Constants.SetupType.AIVersion
                If (Not HasRecorderServerChanged) Then
                    ServerItemSelected.Version = _AIVersion
                End If
            Case Constants.SetupType.AIUserName
                If (HasRecorderServerChanged) Then
                    RecoderServerItemSelected.Username = _RecorderUserName
                Else
                    ServerItemSelected.Username = _UserName
                End If
            Case Constants.SetupType.AIPassword
                If (HasRecorderServerChanged) Then
                    RecoderServerItemSelected.Password = _RecorderPassword
                Else
                    ServerItemSelected.Password = _Password
                End If
            Case Constants.SetupType.AIWebAccess
                ' In recorder mode, and after a reset when neither mode is active, the web-access
                ' value stays only in the form.
                If (HasMultiAIServerChanged) Then
                    ServerItemSelected.WebAccess = _AIWebAccess
                End If
            Case Constants.SetupType.AISoftVersion
                If (HasMultiAIServerChanged) Then
                    ServerItemSelected.MultiAISoftVersion = _MultiAISoftVersion
                    Dim vs As String() = _MultiAISoftVersion.Split("."c)

                    If (vs.Length > 3) Then
                        ' Written to the field directly; the change notification for the display
                        ' value is raised once below.
                        _MultiAISoftVersionDisplay = String.Join(".", vs.Take(vs.Length - 1).ToArray())
                    Else
                        _MultiAISoftVersionDisplay = _MultiAISoftVersion
                    End If
                    ServerItemSelected.MultiAISoftVersionDisplay = _MultiAISoftVersionDisplay
                    OnPropertyChanged("MultiAISoftVersionDisplay")
                End If

        End Select
        ' Only user edits mark the target as untested, which lets the next batch
        ' TestConnectionToServer test it again, and reveal Save. Loading an item leaves both
        ' unchanged.
        If (_IsLoadedServerItem) Then
            If (HasRecorderServerChanged) Then
                RecoderServerItemSelected.IsTestConnected = False
            Else
                ServerItemSelected.IsTestConnected = False
            End If
            PluginSetupChangedData()
        End If
    End Sub
    ''' <summary>
    ''' Copies an item into the bound AI properties. With no argument it reloads from
    ''' ServerItemSelected unconditionally. With an IP address it reloads only when the selected
    ''' item has that address, so background updates to other items leave the form as it is.
    ''' _IsLoadedServerItem is False during the copy, so the write-backs do not count as edits.
    ''' </summary>
    Private Sub OnServerConnectionChanged(Optional serverItemUpdate As String = Nothing)
        If (ServerItemSelected Is Nothing) Then
            Return
        End If
        ' When an address is passed, the selected item's IPAddress must not be Nothing, because
        ' Equals is called on it.
        If (String.IsNullOrEmpty(serverItemUpdate) OrElse ServerItemSelected.IPAddress.Equals(serverItemUpdate)) Then
            _IsLoadedServerItem = False
            If (Not ServerItemSelected.IsRecorderServer) Then
                ' This also clears recorder mode, so the assignments that follow write back to the
                ' AI item. The auto-selection in that setter is skipped because
                ' _IsLoadedServerItem is False.
                HasMultiAIServerChanged = True
                IsLayoutRecorderServer = False
                IsLayoutAIServer = True
                ' AI server
                AIServerName = If(Not String.IsNullOrEmpty(ServerItemSelected.ServerName) AndAlso Not String.IsNullOrWhiteSpace(ServerItemSelected.ServerName), ServerItemSelected.ServerName.TrimStart().TrimEnd(), ServerItemSelected.ServerName)
                AIIPAddress = ServerItemSelected.IPAddress
                AIPortHttp = ServerItemSelected.HttpPort
                AIPortHttps = ServerItemSelected.HttpsPort
                UserName = If(Not String.IsNullOrEmpty(ServerItemSelected.Username) AndAlso Not String.IsNullOrWhiteSpace(ServerItemSelected.Username), ServerItemSelected.Username.TrimStart().TrimEnd(), ServerItemSelected.Username)
                Salt = ServerItemSelected.Salt
                Dim encryptPwd As String = Utilities.AES256Encrypt(ServerItemSelected.Password, ServerItemSelected.Salt)
                ' When both the password and the salt are non-empty, the password is passed
                ' through AES256Encrypt and then AES256Decrypt with the item's salt. Otherwise the
                ' raw value is used.
                Password = If(Not String.IsNullOrEmpty(ServerItemSelected.Password) AndAlso Not String.IsNullOrEmpty(ServerItemSelected.Salt), Utilities.AES256Decrypt(encryptPwd, ServerItemSelected.Salt), ServerItemSelected.Password)
                AIStatus = ServerItemSelected.ConnectionStatus
                AIWebAccess = ServerItemSelected.WebAccess
                ' The version is shown upper-cased and CreateSettings stores it lower-cased, so
                ' 'v3.0' on disk appears as 'V3.0'. An empty version shows as '-'.
                AIVersion = If(String.IsNullOrEmpty(ServerItemSelected.Version), "-", ServerItemSelected.Version.ToUpper())
                ' '-' replaces an empty value so the MultiAISoftVersion setter never splits
                ' Nothing.
                MultiAISoftVersion = If(String.IsNullOrEmpty(ServerItemSelected.MultiAISoftVersion), "-", ServerItemSelected.MultiAISoftVersion)
                AIHttpCheck = ServerItemSelected.HttpCheck
                AIHttpsCheck = ServerItemSelected.HttpsCheck
            End If
            _IsLoadedServerItem = True
        End If

    End Sub


    ''' <summary>
    ''' Shows the recorder layout and copies the recorder entry into the recorder properties while
    ''' _IsLoadedServerItem is False. HasRecorderServerChanged is already True when this runs, so
    ''' the write-backs go back to the recorder entry without marking it as changed. A Nothing entry
    ''' is replaced by a new one first.
    ''' </summary>
    Private Sub OnRecorderServerConectionChanged()
        IsLayoutAIServer = False
        IsLayoutRecorderServer = True
        _IsLoadedServerItem = False
        If (RecoderServerItemSelected Is Nothing) Then
            RecoderServerItemSelected = New ServerConnection()
        End If
        RecorderIPAddress = RecoderServerItemSelected.IPAddress
        RecorderUserName = RecoderServerItemSelected.Username
        RecorderSalt = RecoderServerItemSelected.Salt
        ' Uses the same encrypt-then-decrypt step as the AI password. An empty password or salt
        ' leaves the raw value.
        Dim recEncryptPwd As String = Utilities.AES256Encrypt(RecoderServerItemSelected.Password, RecoderServerItemSelected.Salt)
        RecorderPassword = If(Not String.IsNullOrEmpty(RecoderServerItemSelected.Password) AndAlso Not String.IsNullOrEmpty(RecoderServerItemSelected.Salt), Utilities.AES256Decrypt(recEncryptPwd, RecoderServerItemSelected.Salt), RecoderServerItemSelected.Password)
        RecorderStatus = RecoderServerItemSelected.ConnectionStatus
        RecorderPortHttp = RecoderServerItemSelected.HttpPort
        RecorderPortHttps = RecoderServerItemSelected.HttpsPort
        RecorderHttpCheck = RecoderServerItemSelected.HttpCheck
        RecorderHttpsCheck = RecoderServerItemSelected.HttpsCheck
        _IsLoadedServerItem = True
    End Sub
    ''' <summary>
    ''' Hides both layouts and clears both mode flags. Assigning False runs none of the selection
    ''' logic in those setters, and ServerItemSelected is left unchanged.
    ''' </summary>
    Public Sub ResetDefaultConfig()
        IsLayoutAIServer = False
        HasMultiAIServerChanged = False
        IsLayoutRecorderServer = False
        HasRecorderServerChanged = False
    End Sub
    ''' <summary>
    ''' Returns True when the item is not a duplicate. A new item, not yet in the list, fails on any
    ''' match. An existing item fails only on more than one match, because it always matches itself.
    ''' Names and addresses are compared trimmed and case-insensitively, and empty addresses never
    ''' count. Every listed name and address must be non-null.
    ''' </summary>
    Public Function ValidateServerInfo(item As ServerConnection, setupType As Constants.SetupType, Optional isAddNewServer As Boolean = True) As Boolean
        Dim isDuplicate As Boolean = False
        Dim errString As String = String.Empty
        If (ServerConnections.Count > 0) Then
            Select Case setupType
                Case Constants.SetupType.AIServerName
                    ' For example, adding 'Server 1' fails when ' server 1 ' already exists.
                    If (isAddNewServer AndAlso ServerConnections.Where(Function(a) a.ServerName.Trim().ToLower().Equals(item.ServerName.Trim().ToLower())).Any()) Then
                        isDuplicate = True
                        errString = String.Format("{0}: {1}", item.ServerName, My.Resources.ServerNameExisted)
                    ElseIf (Not isAddNewServer AndAlso ServerConnections.Where(Function(a) a.ServerName.Trim().ToLower().Equals(item.ServerName.Trim().ToLower())).Count() > 1) Then
                        isDuplicate = True
                        errString = String.Format("{0}: {1}", item.ServerName, My.Resources.ServerNameExisted)
                    End If
                Case Constants.SetupType.AIIPAddress
                    If (isAddNewServer AndAlso Not String.IsNullOrEmpty(item.IPAddress) AndAlso ServerConnections.Where(Function(a) a.IPAddress.Trim().ToLower().Equals(item.IPAddress.Trim().ToLower())).Any()) Then
                        isDuplicate = True
                        errString = String.Format("{0}: {1}", item.ServerName, My.Resources.IPAddressExisted)
                    ElseIf (Not isAddNewServer AndAlso Not String.IsNullOrEmpty(item.IPAddress) AndAlso ServerConnections.Where(Function(a) a.IPAddress.Trim().ToLower().Equals(item.IPAddress.Trim().ToLower())).Count() > 1) Then
                        isDuplicate = True
                        errString = String.Format("{0}: {1}", item.ServerName, My.Resources.IPAddressExisted)
                    End If
            End Select

        End If

        If (isDuplicate AndAlso Not String.IsNullOrEmpty(errString)) Then
            Utilities.ShowMessageBox(New MessageBoxUI(errString, String.Empty, Constants.MessageLayoutType.OKLayout, Nothing, True), True, True, 1.0)
            ' The view is asked to focus only when an existing item is checked.
            If (Not isAddNewServer) Then
                RaiseEvent OnHandleFocusControl(Constants.SetupType.AIServerName)
            End If
        End If
        Return Not isDuplicate
    End Function
    ''' <summary>
    ''' Returns True when duplicates exist. For each item, it records the item's name when its
    ''' trimmed, lower-cased value appears more than once, and then shows all those names in one
    ''' message. With isAddNewServer True every item also matches itself, so every item with a value
    ''' is listed; ValidateDuplicateAIServer passes False.
    ''' </summary>
    Public Function ValidateServerInfoAll(setupType As Constants.SetupType, Optional isAddNewServer As Boolean = True) As Boolean
        Dim isDuplicate As Boolean = False
        Dim errString As String = String.Empty
        Dim duplicateServerNames As List(Of String) = New List(Of String)()
        If (ServerConnections.Count > 0) Then
            For Each itemA As ServerConnection In ServerConnections
                Select Case setupType
                    Case Constants.SetupType.AIServerName
                        If (isAddNewServer AndAlso ServerConnections.Where(Function(a) a.ServerName.Trim().ToLower().Equals(itemA.ServerName.Trim().ToLower())).Any()) Then
                            duplicateServerNames.Add(itemA.ServerName)
                            errString = My.Resources.ServerNameExisted
                        ElseIf (Not isAddNewServer AndAlso ServerConnections.Where(Function(a) a.ServerName.Trim().ToLower().Equals(itemA.ServerName.Trim().ToLower())).Count() > 1) Then
                            duplicateServerNames.Add(itemA.ServerName)
                            errString = My.Resources.ServerNameExisted
                        End If
                    Case Constants.SetupType.AIIPAddress
                        If (isAddNewServer AndAlso Not String.IsNullOrEmpty(itemA.IPAddress) AndAlso ServerConnections.Where(Function(a) a.IPAddress.Trim().ToLower().Equals(itemA.IPAddress.Trim().ToLower())).Any()) Then
                            duplicateServerNames.Add(itemA.ServerName)
                            errString = My.Resources.IPAddressExisted
                        ElseIf (Not isAddNewServer AndAlso Not String.IsNullOrEmpty(itemA.IPAddress) AndAlso ServerConnections.Where(Function(a) a.IPAddress.Trim().ToLower().Equals(itemA.IPAddress.Trim().ToLower())).Count() > 1) Then
                            duplicateServerNames.Add(itemA.ServerName)
                            errString = My.Resources.IPAddressExisted
                        End If
                End Select
                ' The flag is set once any name has been collected. errString keeps the text from
                ' the last match, which is the same for every match within one SetupType.
                If (duplicateServerNames.Count > 0) Then
                    isDuplicate = True
                End If

            Next
        End If
        If (isDuplicate AndAlso Not String.IsNullOrEmpty(errString)) Then
            Utilities.ShowMessageBox(New MessageBoxUI(String.Join(", ", duplicateServerNames.Distinct().ToList()), String.Empty, Constants.MessageLayoutType.OKLayout, errString, True), True, True, 1.0)
        End If
        Return isDuplicate
    End Function

    ''' <summary>
    ''' Compares exactly and case-sensitively, unlike the trimmed, lower-cased comparison in
    ''' ValidateServerInfo.
    ''' </summary>
    Private Function IsServerNameExist(serverName As String) As Boolean
        If (ServerConnections IsNot Nothing) Then
            For Each item As ServerConnection In ServerConnections
                If (item.ServerName.Equals(serverName)) Then
                    Return True
                End If
            Next
        End If
        Return False
    End Function


#End Region

#Region "Add"
    ''' <summary>
    ''' Picks the first name of the form '&lt;prefix&gt; n' that is not already taken exactly. It
    ''' then checks the name again without regard to case through ValidateServerInfo. If that check
    ''' fails, a message is shown and nothing is added.
    ''' </summary>
    Public Sub AddNewAIServerConnection()
        Dim newServerName As String = String.Empty
        If (ServerConnections.Count = 0) Then
            newServerName = $"{My.Resources.AddNewServerName} {1}"
        Else
            Dim isLoop As Boolean = True
            Dim i As Integer = 1
            ' For example, with '<prefix> 1' and '<prefix> 2' in the list, i takes the values 1, 2
            ' and 3, and the loop stops at '<prefix> 3'.
            Do While isLoop
                newServerName = $"{My.Resources.AddNewServerName} {i}"
                isLoop = IsServerNameExist(newServerName)
                i += 1
            Loop
        End If

        Dim serverAddNew As ServerConnection = New ServerConnection() With {.ServerName = newServerName}
        If (ValidateServerInfo(serverAddNew, Constants.SetupType.AIServerName, True)) Then
            Dim server = New ServerConnection()
            server.ServerName = newServerName
            server.IPAddress = String.Empty
            server.IsRecorderServer = False
            server.HttpPort = AppConstant.DefaultPortHttp
            server.HttpsPort = AppConstant.DefaultPortHttps
            server.HttpCheck = True
            server.HttpsCheck = False
            server.Username = String.Empty
            server.Password = String.Empty
            server.WebAccess = String.Empty
            server.Version = String.Empty
            ' The new item is inserted at the top and selected while _IsLoadedServerItem is False.
            ' Loading its blank fields therefore does not mark it as changed, and Save is shown
            ' explicitly afterwards.
            ServerConnections.Insert(0, server)
            _IsLoadedServerItem = False
            ServerItemSelected = server
            _IsLoadedServerItem = True
            PluginSetupChangedData()

        End If
    End Sub
    ''' <summary>
    ''' Removes the first item with exactly that name. The new first item is then loaded without
    ''' counting as an edit. If the list becomes empty, both layouts are hidden and
    ''' ServerItemSelected still refers to the removed item. A name that matches nothing changes
    ''' nothing and does not show Save.
    ''' </summary>
    Public Sub DeleteServerConnection(serverName As String)
        If (ServerConnections IsNot Nothing) Then
            Dim serverConnection As ServerConnection = ServerConnections.FirstOrDefault(Function(a) a.ServerName.Equals(serverName))
            If (serverConnection IsNot Nothing) Then
                ServerConnections.Remove(serverConnection)
                If (ServerConnections.Count > 0) Then
                    _IsLoadedServerItem = False
                    ServerItemSelected = ServerConnections(0)
                    _IsLoadedServerItem = True
                Else
                    ResetDefaultConfig()
                End If
                PluginSetupChangedData()
            End If
        End If
    End Sub
#End Region

#Region "Test Connection and server check"

    ''' <summary>
    ''' Builds '&lt;protocol&gt;://&lt;host&gt;:&lt;port&gt;/ai/' into testResult.Url, which
    ''' UpdateServerConnectionData extends later, and GETs 'system/info'. On success, Result holds
    ''' the response body. On a WebException, Result holds the text of a WebExceptionStatus number,
    ''' separating HTTP error statuses from every other failure. Any other exception reaches the
    ''' caller.
    ''' </summary>
    Private Async Function RequestTestServerConnection(serverItem As ServerConnection) As Task(Of TestServerResult)
        Dim testResult As TestServerResult = New TestServerResult()
        Try
            Dim protocolAI = If(serverItem.HttpCheck, "http", "https")
            Dim portAI = If(serverItem.HttpCheck, If(serverItem.HttpPort, AppConstant.DefaultPortHttp), If(serverItem.HttpsPort, AppConstant.DefaultPortHttps))
            Dim hostText As String = Utilities.GetUrlHost(serverItem.IPAddress)
            testResult.Url = (New StringBuilder()).Append(protocolAI).Append(":").Append("//").Append(hostText).Append(":").Append(portAI)
            testResult.Url.Append("/ai/")
            Dim httpReq = DirectCast(WebRequest.Create(testResult.Url.ToString() & "system/info"), System.Net.HttpWebRequest)
            httpReq.AutomaticDecompression = DecompressionMethods.GZip Or DecompressionMethods.Deflate
            httpReq.KeepAlive = False
            WebRequest.DefaultWebProxy = Nothing
            httpReq.Proxy = WebRequest.DefaultWebProxy
            ServicePointManager.UseNagleAlgorithm = False
            ServicePointManager.Expect100Continue = False
            ServicePointManager.SetTcpKeepAlive(False, 0, 0)
            ServicePointManager.DefaultConnectionLimit = 1000
            httpReq.ServicePoint.UseNagleAlgorithm = False
            httpReq.ServicePoint.Expect100Continue = False
            httpReq.ServicePoint.SetTcpKeepAlive(False, 0, 0)
            httpReq.CachePolicy = New RequestCachePolicy(RequestCacheLevel.BypassCache)
            httpReq.Method = "GET"
            httpReq.ContentType = "application/json;charset=UTF-8"
            httpReq.Timeout = 7000
            If (serverItem.HttpsCheck) Then
                IgnoreSSL()
            End If
            If (Not String.IsNullOrEmpty(serverItem.Username) AndAlso Not String.IsNullOrEmpty(serverItem.Password)) Then
                httpReq.Credentials = New NetworkCredential(serverItem.Username, serverItem.Password)
            Else
                httpReq.Credentials = CredentialCache.DefaultCredentials
            End If
            Dim httpResponse = Await httpReq.GetResponseAsync()

            Using responseStream = httpResponse.GetResponseStream()
                Using reader As StreamReader = New StreamReader(responseStream)
                    testResult.Result = reader.ReadToEnd()
                End Using
            End Using
            ' On success the response is closed here explicitly, because it is not wrapped in a
            ' Using block.
            httpReq.Abort()
            httpResponse.Close()

        Catch e As WebException
            Logger.WriteException(e, MethodBase.GetCurrentMethod().Name)
            If (e.Response IsNot Nothing) Then
                e.Response.Close()
            End If
            ' ProtocolError covers any HTTP error status, such as 401. Refused connections,
            ' timeouts and name failures all become UnknownError.
            If (e.Status = WebExceptionStatus.ProtocolError) Then
                testResult.Result = CInt(WebExceptionStatus.ProtocolError)
            Else
                testResult.Result = CInt(WebExceptionStatus.UnknownError)
            End If
        End Try
        Return testResult

    End Function

    ''' <summary>
    ''' Returns True only when the body parses, Destination equals 'g' ignoring case, and
    ''' VMSOperation is present and not 'true'; UpdateServerConnectionData then stores the details.
    ''' A Destination or VMSOperation rejection shows its own message and leaves the item's stored
    ''' status unchanged. Transport failures mark either the item or the form as failed and show an
    ''' error.
    ''' </summary>
    Private Async Function TestAndUpdateServerConnection(serverItem As ServerConnection, isTestButtonClicked As Boolean) As Task(Of Boolean)
        Try

            Dim testResult As TestServerResult = Await RequestTestServerConnection(serverItem)
            If (testResult IsNot Nothing AndAlso Not String.IsNullOrEmpty(testResult.Result)) Then
                If (Not testResult.Result.Equals(CInt(WebExceptionStatus.ProtocolError).ToString())) Then
                    If (Not testResult.Result.Equals(CInt(WebExceptionStatus.UnknownError).ToString())) Then
                        Dim systemResponse As SystemInfoResponse = JsonConvert.DeserializeObject(Of SystemInfoResponse)(testResult.Result)
                        ' A response without ResultBody throws here. The Catch block then marks
                        ' the failure but shows no message.
                        Dim isProductVersion As Boolean = If(systemResponse.ResultBody.Destination Is Nothing, False, "g".Equals(systemResponse.ResultBody.Destination.ToLower()))
                        If (Not isProductVersion) Then
                            If (ServerItemSelected IsNot Nothing AndAlso serverItem.IPAddress = ServerItemSelected.IPAddress) Then
                                AIStatus = My.Resources.StatusFailured
                                AIWebAccess = String.Empty
                                MultiAISoftVersion = "-"
                            End If
                            Utilities.ShowMessageBox(New MessageBoxUI(serverItem.ServerName, String.Empty, Constants.MessageLayoutType.OKLayout, My.Resources.AIServerDestinationError, True), True, True, 1.0)
                            Return False
                        ElseIf ((systemResponse.ResultBody.VMSOperation Is Nothing) Or (systemResponse.ResultBody.VMSOperation IsNot Nothing AndAlso "true".Equals(systemResponse.ResultBody.VMSOperation))) Then
                            If (ServerItemSelected IsNot Nothing AndAlso serverItem.IPAddress = ServerItemSelected.IPAddress) Then
                                AIStatus = My.Resources.StatusFailured
                                AIWebAccess = String.Empty
                                MultiAISoftVersion = "-"
                            End If
                            Utilities.ShowMessageBox(New MessageBoxUI(serverItem.ServerName, String.Empty, Constants.MessageLayoutType.OKLayout, My.Resources.AIServerVMSTypeError, True), True, True, 1.0)
                            Return False
                        Else
                            UpdateServerConnectionData(serverItem, systemResponse, testResult.Url, isTestButtonClicked)
                            Return True
                        End If
                    End If
                End If
            End If

            ' failure -> update status
            If (isTestButtonClicked) Then
                AIStatus = My.Resources.StatusFailured
                AIWebAccess = String.Empty
                MultiAISoftVersion = "-"
                ' In button mode the setters above have already written into the selected item.
                ' This reload refreshes the form only when that item has the tested address.
                OnServerConnectionChanged(serverItem.IPAddress)
            Else
                ' In batch mode the item itself is marked, and the form is also updated only if
                ' this item is the one on screen.
                serverItem.ConnectionStatus = My.Resources.StatusFailured
                serverItem.WebAccess = String.Empty
                serverItem.MultiAISoftVersion = "-"
                serverItem.Version = "-"
                If (ServerItemSelected IsNot Nothing AndAlso serverItem.IPAddress = ServerItemSelected.IPAddress) Then
                    AIStatus = My.Resources.StatusFailured
                    AIWebAccess = String.Empty
                    MultiAISoftVersion = "-"
                End If
            End If
            If (testResult IsNot Nothing) Then
                ' The ProtocolError code text selects the unauthorized message. Any other failure,
                ' including an empty body, selects the communication error. IIf returns Object,
                ' hence the CStr.
                Dim errStr = IIf(testResult.Result.Equals(CInt(WebExceptionStatus.ProtocolError).ToString()), My.Resources.AIServerUnauthorized, My.Resources.AIServerCommunicationError)
                Utilities.ShowMessageBox(New MessageBoxUI(serverItem.ServerName, String.Empty, Constants.MessageLayoutType.OKLayout, CStr(errStr), True), True, True, 1.0)
            End If

            Return False
        Catch ex As Exception
            Logger.WriteException(ex, MethodBase.GetCurrentMethod().Name)

            ' failure -> update status
            If (isTestButtonClicked) Then
                AIStatus = My.Resources.StatusFailured
                AIWebAccess = String.Empty
                MultiAISoftVersion = "-"
                OnServerConnectionChanged(serverItem.IPAddress)

            Else
                serverItem.ConnectionStatus = My.Resources.StatusFailured
                serverItem.WebAccess = String.Empty
                serverItem.MultiAISoftVersion = "-"
                serverItem.Version = "-"
                If (ServerItemSelected IsNot Nothing AndAlso serverItem.IPAddress = ServerItemSelected.IPAddress) Then
                    AIStatus = My.Resources.StatusFailured
                    AIWebAccess = String.Empty
                    MultiAISoftVersion = "-"
                End If
            End If
        End Try
        Return False
    End Function

    ''' <summary>
    ''' A lighter check that only reports whether system/info answered with status 'true'. It does
    ''' not check Destination or VMSOperation, and it stores nothing.
    ''' </summary>
    Private Async Function CheckServerConnection(serverItem As ServerConnection) As Task(Of Boolean)
        Dim testResult As TestServerResult = Await RequestTestServerConnection(serverItem)
        If (testResult IsNot Nothing) Then
            Dim systemResponse As SystemInfoResponse = JsonConvert.DeserializeObject(Of SystemInfoResponse)(testResult.Result)
            If (systemResponse IsNot Nothing AndAlso systemResponse.StatusBody IsNot Nothing) Then
                Return "true".Equals(systemResponse.StatusBody.Status)
            End If
        End If
        Return False
    End Function
    ''' <summary>
    ''' In button mode it tests only the selected item and only in AI mode; otherwise it returns
    ''' True without sending a request. In batch mode it tests each item whose IsTestConnected is
    ''' not set, in list order, and stops at the first failure. Exceptions are logged and return
    ''' False.
    ''' </summary>
    Public Async Function TestConnectionToServer(Optional isTestbuttonClicked As Boolean = False) As Task(Of Boolean)
        Try

            If (isTestbuttonClicked) Then
                If (ServerItemSelected IsNot Nothing AndAlso HasMultiAIServerChanged) Then
                    Return Await TestAndUpdateServerConnection(ServerItemSelected, True)
                End If
            ElseIf (ServerConnections IsNot Nothing) Then
                For Each item As ServerConnection In ServerConnections
                    If (item.IsTestConnected OrElse (isTestbuttonClicked AndAlso ServerItemSelected IsNot Nothing AndAlso Not item.IPAddress = ServerItemSelected.IPAddress)) Then
                        Continue For
                    End If

                    If (Not Await TestAndUpdateServerConnection(item, False)) Then
                        Return False
                    End If
                Next
            End If

        Catch ex As Exception
            Logger.WriteException(ex, MethodBase.GetCurrentMethod().Name)
            Return False
        End Try
        Return True
    End Function

    ''' <summary>
    ''' Runs the list-wide field checks in a fixed order: blank address, address format, HTTP port,
    ''' HTTPS port, user name, then password. Each failure shows its own message and returns False.
    ''' The batch network test runs only after all of them pass, so no request is sent while a field
    ''' error remains.
    ''' </summary>
    Public Async Function ValidateConnectionSetting() As Task(Of Boolean)
        Try

            If (Not ValidateIPAdress()) Then
                Return False
            End If

            If (Not ValidateIPV4Domain()) Then
                Return False
            End If

            If (Not ValidateHttpPort()) Then
                Return False
            End If

            If (Not ValidateHttpsPort()) Then
                Return False
            End If

            If (Not ValidateUserName()) Then
                Return False
            End If

            If (Not ValidatePassword()) Then
                Return False
            End If

            If (Not Await TestConnectionToServer()) Then
                Return False
            End If
        Catch ex As Exception
            Logger.WriteException(ex, MethodBase.GetCurrentMethod().Name)

        End Try
        Return True
    End Function
#End Region

    ''' <summary>
    ''' Only records that disposal happened; every later call returns early.
    ''' </summary>
    Protected Overridable Sub Dispose(disposing As Boolean)
        If (_DisposedValue) Then
            Return
        End If

        _DisposedValue = True
    End Sub 'Dispose
    'Indicate whether object has already been diposed of
    Private _DisposedValue As Boolean

    Public Sub Dispose() Implements System.IDisposable.Dispose
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub
    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

    ''' <summary>
    ''' Property names are passed as literal strings, so renaming a property means updating its
    ''' string as well, or bindings stop refreshing.
    ''' </summary>
    Public Sub OnPropertyChanged(propertyName As String)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propertyName))
    End Sub
End Class
