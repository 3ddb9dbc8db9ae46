''' <summary>
''' More of Utilities: the members that reach other parts of the plug-in, namely the AI server
''' client, the resource strings, the export window and the user's camera permissions.
''' </summary>
Partial Public Module Utilities

    ''' <summary>
    ''' A client for one AI server, built as RequestAPI.InitialDefaultClientAPI builds the default
    ''' one (password decrypted with its salt, HTTP before HTTPS) but without replacing it.
    ''' Nothing for no server, a server never connected (no version) or one without a protocol.
    ''' </summary>
    Public Function GetClientRequest(server As AIServerConnection) As DefaultClientApi
        If server Is Nothing OrElse server.AIServer Is Nothing Then Return Nothing
        Dim setting = server.AIServer
        If String.IsNullOrEmpty(setting.Version) OrElse setting.Version = "-" Then Return Nothing
        Dim password = If(Not String.IsNullOrEmpty(setting.Password) AndAlso Not String.IsNullOrEmpty(setting.Salt), AES256Decrypt(setting.Password, setting.Salt), String.Empty)
        If setting.HttpCheck Then
            Return New DefaultClientApi("http", setting.IPAddress, setting.HttpPort, RequestAPI.Directory, setting.Username, password, setting.Version) With {.TimeOut = RequestAPI.Timeout}
        ElseIf setting.HttpsCheck Then
            Return New DefaultClientApi("https", setting.IPAddress, setting.HttpsPort, RequestAPI.Directory, setting.Username, password, setting.Version) With {.TimeOut = RequestAPI.Timeout}
        End If
        Return Nothing
    End Function

    ''' <summary>
    ''' Opens the export window for the recorder's camera at its play date.
    ''' </summary>
    Public Sub ExportClip(recorder As RecoderInfo)
        Using exportClipDialog = New ASM300ExportClip(recorder)
            OpenSubWindowDialog(exportClipDialog)
        End Using
    End Sub

#Region "Watchlist names"
    ' The default name of a new watchlist is the resource name and the next number, two digits:
    ' with 3 lists "Suspicious People 04". When lists with that name exist already (sameNameCount),
    ' their count follows in brackets: "Suspicious People 04 (1)".

    Public Function GeneratePeopleWatchlistName(count As Integer, sameNameCount As Integer) As String
        Return GenerateWatchlistName(My.Resources.SuspiciousPeopleWatchlistName, count, sameNameCount)
    End Function

    Public Function GenerateVehicleWatchlistName(count As Integer, sameNameCount As Integer) As String
        Return GenerateWatchlistName(My.Resources.SuspiciousVehicleWatchlistName, count, sameNameCount)
    End Function

    Public Function GenerateLPRWatchListName(count As Integer, sameNameCount As Integer) As String
        Return GenerateWatchlistName(My.Resources.SuspiciousLPRWatchlistName, count, sameNameCount)
    End Function

    Private Function GenerateWatchlistName(baseName As String, count As Integer, sameNameCount As Integer) As String
        Dim name = $"{baseName} {(count + 1).ToString().PadLeft(2, "0"c)}"
        Return If(sameNameCount > 0, $"{name} ({sameNameCount})", name)
    End Function
#End Region

    ''' <summary>
    ''' Gives stored attribute settings the display text of the current language, by attribute
    ''' name (the texts AttributeSettingViewModel.InitData uses). Unknown names keep theirs.
    ''' </summary>
    Public Function UpdateAttributeSettingDisplay(settings As List(Of AttributeSettingItem)) As List(Of AttributeSettingItem)
        Dim displays As New Dictionary(Of String, String) From {
            {"gender", My.Resources.DisplayTextGender}, {"age", My.Resources.DisplayTextAge}, {"hair", My.Resources.DisplayTextHair},
            {"top", My.Resources.DisplayTextTops}, {"bottom", My.Resources.DisplayBottomPrefix}, {"sunglasses", My.Resources.DisplayTextSungGlasses},
            {"beard", My.Resources.DisplayTextBeard}, {"mask", My.Resources.DisplayTextMask}, {"bag", My.Resources.DisplayTextBag},
            {"shoes", My.Resources.DisplayTextShoes}, {"direction", My.Resources.MovingDirectionText}, {"vehicletype", My.Resources.VehicleType},
            {"vehiclecolor", My.Resources.LPRVehicleColorTitle}, {"countrystate", My.Resources.CountryState}, {"vehiclespeed", My.Resources.LPRVehicleSpeedTitle},
            {"brandmodel", My.Resources.VehicleBrandModelLabel}, {"owner", My.Resources.OwnerLabel}}
        For Each item In settings
            Dim display As String = Nothing
            If item.Name IsNot Nothing AndAlso displays.TryGetValue(item.Name, display) Then
                item.Display = display
            End If
        Next
        Return settings
    End Function

#Region "Camera permissions"
    ''' <summary>
    ''' Whether the user may play back the camera, from the cache UserPermissionUtils loads.
    ''' </summary>
    Public Function HasPlaybackPermission(cameraId As Integer) As Boolean
        Dim allowed As Boolean
        Return UserPermissionUtils.AllPlaybackPermission IsNot Nothing AndAlso UserPermissionUtils.AllPlaybackPermission.TryGetValue(CStr(cameraId), allowed) AndAlso allowed
    End Function

    ''' <summary>
    ''' Whether the user may watch the camera live, from the cache UserPermissionUtils loads.
    ''' </summary>
    Public Function HasLivePermission(cameraId As Integer) As Boolean
        Dim allowed As Boolean
        Return UserPermissionUtils.AllLivePermission IsNot Nothing AndAlso UserPermissionUtils.AllLivePermission.TryGetValue(CStr(cameraId), allowed) AndAlso allowed
    End Function
#End Region

End Module
