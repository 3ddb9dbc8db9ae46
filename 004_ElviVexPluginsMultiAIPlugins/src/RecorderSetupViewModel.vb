' Holds a recorder's connection settings for a setup screen, loads them from and saves them to a
' string dictionary, and tests the connection. Most setters raise PropertyChanged and call
' PluginSetupChangedData, which sets EnableSave to "Visible" so a Save control shows once anything
' is edited. LoadConfig fills the properties and then sets EnableSave back to "Collapsed".
' CreateSettings serializes the backing fields to JSON with a freshly salted, encrypted password.
' TestRecorder probes the device and updates the status, the web address and the visibility text.
Imports System.ComponentModel
Imports System.Text
Public Class RecorderSetupViewModel
    Implements IDisposable, INotifyPropertyChanged

    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged
    Public Sub OnPropertyChanged(ByVal propertyName As String)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propertyName))
    End Sub
    ''' <summary>
    ''' Holds a Visibility name as text, "Visible" or "Collapsed", rather than a Boolean.
    ''' </summary>
    Private _EnableSave As String
    Public Property EnableSave() As String
        Get
            Return _EnableSave
        End Get
        Set(ByVal value As String)
            _EnableSave = value
            OnPropertyChanged("EnableSave")
        End Set
    End Property
    Private _RecorderIPAddress As String
    Public Property RecorderIPAddress() As String
        Get
            Return _RecorderIPAddress
        End Get
        Set(ByVal value As String)
            _RecorderIPAddress = value
            OnPropertyChanged("RecorderIPAddress")
            PluginSetupChangedData()
        End Set
    End Property
    Private _RecorderPortHttp As String
    Public Property RecorderPortHttp() As String
        Get
            ' Returns "8090" while the field is Nothing, so the HTTP port reads as that value
            ' until it is set; CreateSettings and TestRecorder apply the same fallback to the
            ' field.
            Return If(_RecorderPortHttp, "8090")
        End Get
        Set(ByVal value As String)
            _RecorderPortHttp = value
            OnPropertyChanged("RecorderPortHttp")
            PluginSetupChangedData()
        End Set
    End Property
    Private _RecorderPortHttps As String
    Public Property RecorderPortHttps() As String
        Get
            Return If(_RecorderPortHttps, "8091")
        End Get
        Set(ByVal value As String)
            _RecorderPortHttps = value
            OnPropertyChanged("RecorderPortHttps")
            PluginSetupChangedData()
        End Set
    End Property
    Private _RecorderUserName As String
    Public Property RecorderUserName() As String
        Get
            Return _RecorderUserName
        End Get
        Set(ByVal value As String)
            _RecorderUserName = value
            OnPropertyChanged("RecorderUserName")
            PluginSetupChangedData()
        End Set
    End Property
    Private _RecorderSalt As String
    Public Property RecorderSalt() As String
        Get
            Return _RecorderSalt
        End Get
        Set(ByVal value As String)
            ' Unlike the other connection fields, setting the salt neither notifies nor marks the
            ' setup as changed.
            _RecorderSalt = value
        End Set
    End Property
    Private _RecorderPassword As String
    Public Property RecorderPassword() As String
        Get
            Return _RecorderPassword
        End Get
        Set(ByVal value As String)
            _RecorderPassword = value
            OnPropertyChanged("RecorderPassword")
            PluginSetupChangedData()
        End Set
    End Property

    Private _RecorderStatus As String
    Public Property RecorderStatus() As String
        Get
            Return _RecorderStatus
        End Get
        Set(ByVal value As String)
            ' The setup is marked changed only when the new status text differs from the current
            ' one, and that check runs before the field is written.
            If Not value.Equals(_RecorderStatus) Then
                PluginSetupChangedData()
            End If
            _RecorderStatus = value
            OnPropertyChanged("RecorderStatus")
        End Set
    End Property
    Private _RecorderWebAccess As String
    Public Property RecorderWebAccess() As String
        Get
            Return _RecorderWebAccess
        End Get
        Set(ByVal value As String)
            ' Static String.Equals accepts Nothing on either side, but Nothing and String.Empty
            ' still count as different. So the first failed test after loading a missing address
            ' marks a change.
            If (Not String.Equals(value, _RecorderWebAccess)) Then
                PluginSetupChangedData()
            End If
            _RecorderWebAccess = value
            OnPropertyChanged("RecorderWebAccess")
        End Set
    End Property
    Private _RecorderHttpCheck As Boolean = True   'Truyen check mac dinh
    Public Property RecorderHttpCheck() As Boolean
        Get
            Return _RecorderHttpCheck
        End Get
        Set(ByVal value As Boolean)
            _RecorderHttpCheck = value
            OnPropertyChanged("RecorderHttpCheck")
            PluginSetupChangedData()
        End Set
    End Property
    Private _RecorderHttpsCheck As Boolean
    Public Property RecorderHttpsCheck() As Boolean
        Get
            Return _RecorderHttpsCheck
        End Get
        Set(ByVal value As Boolean)
            _RecorderHttpsCheck = value
            OnPropertyChanged("RecorderHttpsCheck")
            PluginSetupChangedData()
        End Set
    End Property

    Private _IsRecorderVisibleText As String
    Public Property IsRecorderVisibleText() As String
        Get
            Return _IsRecorderVisibleText
        End Get
        Set(ByVal value As String)
            _IsRecorderVisibleText = value
            OnPropertyChanged("IsRecorderVisibleText")
        End Set
    End Property

    Private _RecorderTestStatus As String
    Public Property RecorderTestStatus() As String
        Get
            Return _RecorderTestStatus
        End Get
        Set(ByVal value As String)
            ' Keeps the raw status that is saved and loaded ("Connected" or "Connection fail"),
            ' separate from the localized RecorderStatus text, and it raises no notification.
            _RecorderTestStatus = value
        End Set
    End Property
    Public Sub New()
        ' Setting the property raises PropertyChanged, so the Save control starts hidden.
        EnableSave = "Collapsed"
    End Sub
    Public Sub PluginSetupChangedData()
        EnableSave = "Visible"
    End Sub
    ''' <summary>
    ''' Visual Basic copies a ByRef property argument back through its setter after the call, so
    ''' each property passed to TryGetValue is written back and most loads mark the setup changed. A
    ''' missing key writes Nothing. Any exception, such as a Boolean.Parse failure, is logged; the
    ''' remaining fields stay unloaded and EnableSave keeps whatever the setters left.
    ''' </summary>
    Public Sub LoadConfig(settingData As Dictionary(Of String, String))
        Try
            settingData.TryGetValue("RecorderIpAddress", RecorderIPAddress)
            settingData.TryGetValue("RecorderPortHttp", RecorderPortHttp)
            settingData.TryGetValue("RecorderPortHttps", RecorderPortHttps)
            settingData.TryGetValue("RecorderUserName", RecorderUserName)
            If (settingData.ContainsKey("RecorderSalt")) Then
                settingData.TryGetValue("RecorderSalt", RecorderSalt)
            End If
            ' The stored password is decrypted only when both it and the salt are non-empty;
            ' otherwise RecorderPassword keeps its previous value.
            Dim pass As String = String.Empty
            settingData.TryGetValue("RecorderPassword", pass)
            If (Not String.IsNullOrEmpty(pass) AndAlso Not String.IsNullOrEmpty(RecorderSalt)) Then
                RecorderPassword = Utilities.AES256Decrypt(pass, RecorderSalt)
            End If
            Dim status As String = String.Empty
            ' TryGetValue sets status to Nothing when the key is missing, which gives an empty
            ' status. A stored "Connected" shows the connected text, and any other stored value,
            ' even an empty one, shows the failure text.
            settingData.TryGetValue("RecorderStatus", status)
            RecorderTestStatus = status
            If (status Is Nothing) Then
                RecorderStatus = String.Empty
            ElseIf (status.Equals("Connected")) Then
                RecorderStatus = My.Resources.StatusConnected
            Else
                RecorderStatus = My.Resources.StatusFailured
            End If
            settingData.TryGetValue("RecorderWebAccess", RecorderWebAccess)
            ' A missing address leaves the property as Nothing and shows the recorder text, while
            ' any stored address, even an empty one, collapses it.
            If (RecorderWebAccess Is Nothing) Then
                IsRecorderVisibleText = "Visible"
            Else
                IsRecorderVisibleText = "Collapsed"
            End If

            Dim httpCheckValue As String = Nothing
            settingData.TryGetValue("RecorderHttpCheck", httpCheckValue)
            ' Each flag is parsed only when its key is present, so a missing key keeps the
            ' defaults of HTTP checked and HTTPS unchecked. Text other than true or false, in any
            ' case, makes Boolean.Parse throw.
            If (httpCheckValue IsNot Nothing) Then
                RecorderHttpCheck = Boolean.Parse(httpCheckValue)
            End If
            Dim httpsCheckValue As String = Nothing
            settingData.TryGetValue("RecorderHttpsCheck", httpsCheckValue)
            If (httpsCheckValue IsNot Nothing) Then
                RecorderHttpsCheck = Boolean.Parse(httpsCheckValue)
            End If
            ' This runs last because the ByRef write-backs above made their setters show the Save
            ' control.
            EnableSave = "Collapsed"
        Catch ex As Exception
            Logger.WriteException(ex, System.Reflection.MethodBase.GetCurrentMethod().Name)
        End Try
    End Sub

    ''' <summary>
    ''' Reads the backing fields directly, so no setter runs and EnableSave is not touched. The keys
    ''' match those LoadConfig reads, and the whole dictionary becomes one SettingInfo under a fixed
    ''' setting ID.
    ''' </summary>
    Public Function CreateSettings() As List(Of SettingInfo)
        Dim setting As New List(Of SettingInfo)
        Dim settingData As New Dictionary(Of String, String)
        settingData.Add("RecorderIpAddress", _RecorderIPAddress)
        settingData.Add("RecorderPortHttp", If(_RecorderPortHttp, "8090"))
        settingData.Add("RecorderPortHttps", If(_RecorderPortHttps, "8091"))
        settingData.Add("RecorderUserName", _RecorderUserName)

        ' A new salt is made on each call and stored next to the password encrypted with it, so
        ' LoadConfig can decrypt using the pair saved together.
        Dim salt As String = Utilities.AES256PackUK(CStr(Utilities.RandomString()))
        settingData.Add("RecorderSalt", salt)
        settingData.Add("RecorderPassword", Utilities.AES256Encrypt(_RecorderPassword, salt))
        settingData.Add("RecorderStatus", _RecorderTestStatus)
        settingData.Add("RecorderWebAccess", _RecorderWebAccess)

        settingData.Add("RecorderHttpCheck", _RecorderHttpCheck.ToString())
        settingData.Add("RecorderHttpsCheck", _RecorderHttpsCheck.ToString())
        Dim dbApiKey As New SettingInfo() With {
            .PluginID = PluginDefinitions.PluginID,
            .SettingID = Guid.Parse("8d8ef7eb-1945-4717-8ca3-e2a72e03d1cd"),
            .CharData = Newtonsoft.Json.JsonConvert.SerializeObject(settingData)
        }
        setting.Add(dbApiKey)
        Return setting
    End Function
    Public Sub TestRecorder()
        Try
            ' HTTP wins whenever it is checked, whatever the HTTPS box says, and unset ports use
            ' the same fallbacks as the getters. IIf returns Object, so CInt converts it; text
            ' that is not a whole number throws and ends in the Catch's failure state.
            Dim port = IIf(_RecorderHttpCheck, If(_RecorderPortHttp, "8090"), If(_RecorderPortHttps, "8091"))
            Dim flag As Boolean = ASM300VideoPlayer.TestDevice(DeviceType.NX_SERIES, RecorderIPAddress, CInt(port), RecorderUserName, RecorderPassword)
            If flag Then
                RecorderStatus = My.Resources.StatusConnected
                RecorderTestStatus = "Connected"
                Dim httpType = IIf(_RecorderHttpCheck, "http", "https")
                Dim webUrlAccess As StringBuilder = New StringBuilder().Append(httpType).Append(":").Append("//").Append(RecorderIPAddress).Append(":").Append(port)
                RecorderWebAccess = webUrlAccess.ToString()
            Else
                ' A false result clears the web address and shows the recorder text; the Catch
                ' below sets the same state and also logs the exception.
                RecorderStatus = My.Resources.StatusFailured
                RecorderWebAccess = String.Empty
                IsRecorderVisibleText = "Visible"
                RecorderTestStatus = "Connection fail"
            End If
        Catch ex As Exception
            RecorderStatus = My.Resources.StatusFailured
            RecorderTestStatus = "Connection fail"
            RecorderWebAccess = String.Empty
            IsRecorderVisibleText = "Visible"
            Logger.WriteException(ex, System.Reflection.MethodBase.GetCurrentMethod().Name)
        End Try
    End Sub

#Region "IDisposable Support"
    Private _DisposedValue As Boolean ' To detect redundant calls

    ' IDisposable
    Protected Overridable Sub Dispose(disposing As Boolean)
        ' Only flips the disposed flag, and no resources are released here.
        If Not Me._DisposedValue Then
            Me._DisposedValue = True
        End If
    End Sub

    ' This code added by Visual Basic to correctly implement the disposable pattern.
    Public Sub Dispose() Implements IDisposable.Dispose
        ' Do not change this code.  Put cleanup code in Dispose(disposing As Boolean) above.
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub
#End Region
End Class
''' <summary>
''' Pairs a result string, empty by default, with a URL builder that stays Nothing until it is
''' assigned.
''' </summary>
Public Class TestServerResult
    Public Property Result() As String = String.Empty
    Public Property Url() As StringBuilder
End Class
