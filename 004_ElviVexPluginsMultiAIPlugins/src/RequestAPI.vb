' Acts as the plugin's client for an AI server's HTTP interface. Each call builds a path with
' DefaultClientApi.GetInterfaceUrl, sends the request as JSON through one of that client's HTTP
' methods and parses the reply with Json.NET. Most calls return the parsed object only when
' StatusBody.Status is "true", and otherwise return Nothing after logging any exception through
' Logger. Methods without a client parameter use the shared client that InitialDefaultClientAPI
' builds, so that method has to run first. Methods with a client parameter can instead target any
' server, such as those from ClientAPIByServer. Several search and list calls also set the shared
' Utilities.HasInternalServerError flag from the raw reply.
Imports System.Collections.Concurrent
Imports System.Net
Imports System.Reflection
Imports System.Text
Imports ASM300PluginSDK
Imports Newtonsoft.Json
Imports ElviVex.Plugins.FaceMatching.Common
''' <summary>
''' The instance members hold no state of their own apart from the settings property. Every
''' instance, and every Shared method, reads the same Shared client, so one InitialDefaultClientAPI
''' call affects all of them.
''' </summary>
Public Class RequestAPI
	#Region "Singleton"
	''' <summary>
	''' The field is filled when the type is initialised, so GetInstance normally hands back this
	''' object without creating another.
	''' </summary>
	Private Shared _Instance As RequestAPI = New RequestAPI()
	#End Region

	#Region "Connection with AI"
	''' <summary>
	''' Passed as the directory argument of each DefaultClientApi that InitialDefaultClientAPI
	''' builds. SendAlarmNotificationAsync does not use it, because it writes the "ai/" prefix into
	''' its own URL.
	''' </summary>
	Friend Const Directory As String = "ai"
	''' <summary>
	''' Copied onto the TimeOut property of the client built by InitialDefaultClientAPI. Clients
	''' that come from ClientAPIByServer get theirs from Utilities.GetClientRequest instead.
	''' </summary>
	Friend Const Timeout As Integer = 30000
	''' <summary>
	''' Only InitialDefaultClientAPI writes this field. It replaces the client when the settings
	''' name a protocol, and sets it to Nothing when the set-up throws. In every other case it keeps
	''' the previous value, including missing settings, an empty or "-" version, or neither check
	''' box set.
	''' </summary>
	Private Shared _ClientAPI As DefaultClientApi
	''' <summary>
	''' Set from the decrypted password just before a new client is built, so it changes only when
	''' InitialDefaultClientAPI actually builds a client.
	''' </summary>
	Public Shared Salt As String
	''' <summary>
	''' The constructor is public, so code may create instances besides the singleton. Any such
	''' instance still uses the same Shared client.
	''' </summary>
	Public Sub New()
	End Sub
	''' <summary>Genetec: the role's settings store, set by the Genetec recording page.</summary>
	Public Property GenetecPluginSetting As GenetecPluginSetting
	''' <summary>
	''' Read-only accessor over the Shared field. It can return Nothing before initialisation or
	''' after a failed one.
	''' </summary>
	Public Shared ReadOnly Property ClientAPI() As DefaultClientApi
		Get
			Return _ClientAPI
		End Get
	End Property
	''' <summary>
	''' One client per configured AI server (PluginConfigUtils.AIServerConnections); empty when none is.
	''' </summary>
	Public ReadOnly Property ClientAPIByServer As List(Of DefaultClientApi)
		Get
			' Each read runs the Select again and calls Utilities.GetClientRequest once per
			' configured server. A caller that needs the same set of clients across several calls
			' should keep the list it got.
			Return PluginConfigUtils.AIServerConnections.Select(Function(server) Utilities.GetClientRequest(server)).ToList()
		End Get
	End Property
	''' <summary>
	''' Returns the shared instance, creating one only when the field is Nothing.
	''' </summary>
	Public Shared Function GetInstance() As RequestAPI
		If _Instance Is Nothing Then
			_Instance = New RequestAPI()
		End If

		Return _Instance
	End Function

	''' <summary>
	''' Builds the shared client from the passed setting, or from the configured one when none is
	''' passed. The result is True whenever nothing throws, even if no client was built because the
	''' version or protocol was missing. Callers therefore still have to test ClientAPI for Nothing.
	''' The result is False only after an exception, and in that case the shared client is also
	''' cleared.
	''' </summary>
	Public Shared Async Function InitialDefaultClientAPI(Optional dataConnectionSetting As AIConnectionSetting = Nothing) As Task(Of Boolean)
		Try
			' Awaited first so that authentication loading is finished before the configured
			' connection setting is read as the fallback.
			Await PluginConfigUtils.LoadAuthenticate()
			Dim aiConnectSettting As New AIConnectionSetting
			' IIf evaluates both of its arguments, so PluginConfigUtils.AIConnectionSetting is
			' read even when a setting was passed in. IIf returns Object, hence the CType. The
			' instance created on the line above is replaced here.
			aiConnectSettting = CType(IIf(dataConnectionSetting IsNot Nothing, dataConnectionSetting, PluginConfigUtils.AIConnectionSetting), AIConnectionSetting)
			' A missing setting, an empty version or the value "-" all mean that no server is
			' configured. The block is skipped, the previous client is kept and the method still
			' returns True.
			If aiConnectSettting IsNot Nothing AndAlso
				Not String.IsNullOrEmpty(aiConnectSettting.Version) AndAlso
				aiConnectSettting.Version <> "-" Then
				Dim ipaddress As String = aiConnectSettting.IPAddress
				' An empty port string becomes 0, and "8080" becomes 8080. A non-numeric value
				' makes Integer.Parse throw, which lands in the Catch, clears the client and
				' returns False. The same applies to the HTTPS port on the next line.
				Dim httpPort As Integer = If(Not String.IsNullOrEmpty(aiConnectSettting.HttpPort), Integer.Parse(aiConnectSettting.HttpPort), 0)
				Dim httpsPort As Integer = If(Not String.IsNullOrEmpty(aiConnectSettting.HttpsPort), Integer.Parse(aiConnectSettting.HttpsPort), 0)
				Dim username As String = aiConnectSettting.Username
				' The password is decrypted only when both the stored password and its salt are
				' present. Otherwise the client gets an empty password.
				Dim password As String = If(Not String.IsNullOrEmpty(aiConnectSettting.Password) AndAlso Not String.IsNullOrEmpty(aiConnectSettting.Salt), Utilities.AES256Decrypt(aiConnectSettting.Password, aiConnectSettting.Salt), String.Empty)
				Dim version As String = aiConnectSettting.Version
				Dim httpCheck As Boolean = aiConnectSettting.HttpCheck
				Dim httpsCheck As Boolean = aiConnectSettting.HttpsCheck
				Dim httpProtocol As String = String.Empty
				Dim cameraAppPort As Integer = 0
				' HTTP is tested first, so when both checks are set the client uses http with the
				' HTTP port. When neither is set the protocol stays empty and no client is built
				' below.
				If (httpCheck) Then
					cameraAppPort = httpPort
					httpProtocol = "http"
				ElseIf (httpsCheck) Then
					cameraAppPort = httpsPort
					httpProtocol = "https"
				End If

				' An empty protocol at this point means neither check box was set, so the shared
				' client and Salt are both left as they were.
				If Not String.IsNullOrEmpty(httpProtocol) Then
					' Computed from the decrypted password before the client is built, so Salt and
					' the new client always come from the same password.
					Salt = Utilities.AES256PackUK(password)
					' The object initializer applies the 30000 TimeOut right after construction,
					' before any request can use the client.
					_ClientAPI = New DefaultClientApi(httpProtocol, ipaddress, cameraAppPort, Directory, username, password, version) With {.TimeOut = Timeout}
				End If
			End If

			Return True
		Catch ex As Exception
			Logger.WriteException(ex, MethodBase.GetCurrentMethod().Name)
			_ClientAPI = Nothing
			Return False
		End Try
	End Function

	''' <summary>
	''' Posts the alarm action to "v1.1/alarm/check" through the shared client. Unlike most calls
	''' here, the parsed BaseResponse is returned whatever its status. The GetInterfaceUrl arguments
	''' (True, True, "") differ from SendAlarmActionAsync, which reaches the same path by passing
	''' "v1.1" as the last argument. The two should not be assumed interchangeable.
	''' </summary>
	Public Function AlarmCheck(itemRequest As AlarmActionRequest) As BaseResponse
		Try
			If ClientAPI Is Nothing Then
				' Without an initialised client the method returns Nothing without sending
				' anything.
				Return Nothing
			End If
			Dim url As String = ClientAPI.GetInterfaceUrl("v1.1/alarm/check", True, True, "")
			Dim responseContent As String = ClientAPI.PostMethodWithBodyRequest(url, itemRequest.ToJson())
			If responseContent IsNot Nothing Then
				Return JsonConvert.DeserializeObject(Of BaseResponse)(responseContent)
			End If
		Catch ex As Exception
			Logger.WriteException(ex, MethodBase.GetCurrentMethod().Name)
		End Try

		Return Nothing
	End Function

	''' <summary>
	''' Fetches one thumbnail through the shared client with a GET on "thumbnail?thumbnail-key=…".
	''' The info value is appended to the end of whatever URL GetInterfaceUrl returns. For example,
	''' key "k1" with info "x" gives "…thumbnail?thumbnail-key=k1&amp;info=x". Both values go into
	''' the query text as given.
	''' </summary>
	Public Function GetThumbnailBase64(itemRequest As GetThumbnailRequest) As ThumbnailResponse
		Try
			Dim url As String = ClientAPI.GetInterfaceUrl($"thumbnail?thumbnail-key={itemRequest.ThumbnailKey}", True, False, "")
			If Not String.IsNullOrEmpty(itemRequest.ThumbnailInfo) Then
				url &= "&info=" & itemRequest.ThumbnailInfo
			End If

			Dim responseContent As String = ClientAPI.GetMethodWithQueryParameter(url)
			If Not String.IsNullOrEmpty(responseContent) Then
				Dim result As ThumbnailResponse = JsonConvert.DeserializeObject(Of ThumbnailResponse)(responseContent)
				' Drops the reference to the raw reply once it is parsed. Thumbnail replies hold
				' the image as text, so the large string can be collected before the result is
				' checked and returned.
				responseContent = Nothing
				' String.Equals compares ordinally, so a status of "True" or "TRUE" fails this
				' test and the method returns Nothing.
				If result IsNot Nothing AndAlso result.StatusBody IsNot Nothing AndAlso "true".Equals(result.StatusBody.Status) Then
					Return result
				End If
			End If
		Catch ex As Exception
			Logger.WriteException(ex, MethodBase.GetCurrentMethod().Name)
		End Try

		Return Nothing
	End Function

	''' <summary>
	''' Same request as the overload above, but sent through the given client. There is no fallback
	''' to the shared client.
	''' </summary>
	Public Function GetThumbnailBase64(itemRequest As GetThumbnailRequest, client As DefaultClientApi) As ThumbnailResponse
		Try
			Dim url As String = client.GetInterfaceUrl($"thumbnail?thumbnail-key={itemRequest.ThumbnailKey}", True, False, "")
			If Not String.IsNullOrEmpty(itemRequest.ThumbnailInfo) Then
				url &= "&info=" & itemRequest.ThumbnailInfo
			End If

			Dim responseContent As String = client.GetMethodWithQueryParameter(url)
			If Not String.IsNullOrEmpty(responseContent) Then
				Dim result As ThumbnailResponse = JsonConvert.DeserializeObject(Of ThumbnailResponse)(responseContent)
				responseContent = Nothing
				If result IsNot Nothing AndAlso result.StatusBody IsNot Nothing AndAlso "true".Equals(result.StatusBody.Status) Then
					Return result
				End If
			End If
		Catch ex As Exception
			Logger.WriteException(ex, MethodBase.GetCurrentMethod().Name)
		End Try

		Return Nothing
	End Function

	''' <summary>
	''' Same thumbnail GET through the shared client. The caller's ConcurrentDictionary is handed to
	''' GetMethodWithQueryParameter, so parallel callers can collect their log text there. The
	''' concurrent type lets several threads share one dictionary.
	''' </summary>
	Public Function GetThumbnailMultiThread(itemRequest As GetThumbnailRequest, ByRef _logGetThumbnailForMultiThread as  ConcurrentDictionary(Of String ,stringbuilder)) As ThumbnailResponse
		Try
			Dim url As String = ClientAPI.GetInterfaceUrl($"thumbnail?thumbnail-key={itemRequest.ThumbnailKey}", True, False, "")
			If Not String.IsNullOrEmpty(itemRequest.ThumbnailInfo) Then
				url &= "&info=" & itemRequest.ThumbnailInfo
			End If

			Dim responseContent As String = ClientAPI.GetMethodWithQueryParameter(url, _logGetThumbnailForMultiThread)
			If Not String.IsNullOrEmpty(responseContent) Then
				Dim result As ThumbnailResponse = JsonConvert.DeserializeObject(Of ThumbnailResponse)(responseContent)
				responseContent = Nothing
				If result IsNot Nothing AndAlso result.StatusBody IsNot Nothing AndAlso  "true".Equals(result.StatusBody.Status) Then
					Return result
				End If
			End If
		Catch ex As Exception
			Logger.WriteException(ex, MethodBase.GetCurrentMethod().Name)
		End Try
		Return Nothing
	End Function
	''' <summary>
	''' Thread-logging variant sent through a caller-chosen client, so parallel workers can each
	''' query a different server while sharing one log dictionary.
	''' </summary>
	Public Function GetThumbnailMultiThread(itemRequest As GetThumbnailRequest, client As DefaultClientApi, ByRef _logGetThumbnailForMultiThread As ConcurrentDictionary(Of String, StringBuilder)) As ThumbnailResponse
		Try
			Dim url As String = client.GetInterfaceUrl($"thumbnail?thumbnail-key={itemRequest.ThumbnailKey}", True, False, "")
			If Not String.IsNullOrEmpty(itemRequest.ThumbnailInfo) Then
				url &= "&info=" & itemRequest.ThumbnailInfo
			End If

			Dim responseContent As String = client.GetMethodWithQueryParameter(url, _logGetThumbnailForMultiThread)
			If Not String.IsNullOrEmpty(responseContent) Then
				Dim result As ThumbnailResponse = JsonConvert.DeserializeObject(Of ThumbnailResponse)(responseContent)
				responseContent = Nothing
				If result IsNot Nothing AndAlso result.StatusBody IsNot Nothing AndAlso "true".Equals(result.StatusBody.Status) Then
					Return result
				End If
			End If
		Catch ex As Exception
			Logger.WriteException(ex, MethodBase.GetCurrentMethod().Name)
		End Try
		Return Nothing
	End Function

	''' <summary>
	''' Reads "system/info" with a GET that carries an empty body. Unlike the other calls here,
	''' GetInterfaceUrl gets the arguments (False, True), as in the Shared overload taking a client.
	''' The result is returned only when its status is "true".
	''' </summary>
	Public Function GetSystemInfo() As SystemInfoResponse
		Try
			If ClientAPI Is Nothing Then
				Return Nothing
			End If

			Dim queryURL As String = ClientAPI.GetInterfaceUrl("system/info", False, True, "")
			Dim responseContent As String = ClientAPI.GetMethodWithBodyRequest(queryURL, "", Nothing)
			If Not String.IsNullOrEmpty(responseContent) Then
				Dim result As SystemInfoResponse = JsonConvert.DeserializeObject(Of SystemInfoResponse)(responseContent)
				responseContent = Nothing
				If result IsNot Nothing AndAlso result.StatusBody IsNot Nothing AndAlso "true".Equals(result.StatusBody.Status) Then
					Return result
				End If
			End If
		Catch ex As Exception
			Logger.WriteException(ex, MethodBase.GetCurrentMethod().Name)
		End Try

		Return Nothing
	End Function

	''' <summary>
	''' Lists servers. A non-empty Status adds "?status=&lt;value&gt;" to the URL, and an empty one
	''' sends the bare path.
	''' </summary>
	Public Function GetServersList(itemRequest As ServerInfoRequest) As ServerInfoResponse
		Try
			If ClientAPI Is Nothing Then
				Return Nothing
			End If

			' "?status=" is appended directly, so this relies on the URL from GetInterfaceUrl
			' having no query string of its own.
			Dim queryURL As String = ClientAPI.GetInterfaceUrl("servers/info", True, False, "")
			If Not String.IsNullOrEmpty(itemRequest.Status) Then
				queryURL &= "?status=" & itemRequest.Status
			End If

			Dim responseContent As String = ClientAPI.GetMethodWithQueryParameter(queryURL)
			If Not String.IsNullOrEmpty(responseContent) Then
				Dim result As ServerInfoResponse = JsonConvert.DeserializeObject(Of ServerInfoResponse)(responseContent)
				responseContent = Nothing
				If result IsNot Nothing AndAlso result.StatusBody IsNot Nothing AndAlso "true".Equals(result.StatusBody.Status) Then
					Return result
				End If
			End If
		Catch ex As Exception
			Logger.WriteException(ex, MethodBase.GetCurrentMethod().Name)
		End Try

		Return Nothing
	End Function

	''' <summary>
	''' Lists cameras through the shared client. The single srv_id parameter always comes from
	''' AppConstant.AIServerID, so the request's SrvId list plays no part in this overload.
	''' </summary>
	Public Function GetCameraList(itemRequest As CameraInfoRequest) As CameraInfoResponse
		Dim queryURL As New StringBuilder
		Try
			queryURL.Append(ClientAPI.GetInterfaceUrl("cameras/info", True, False, ""))
			queryURL.Append("?srv_id=" & AppConstant.AIServerID)
			Dim responseContent As String = ClientAPI.GetMethodWithQueryParameter(queryURL.ToString())
			If Not String.IsNullOrEmpty(responseContent) Then
				Dim result As CameraInfoResponse = JsonConvert.DeserializeObject(Of CameraInfoResponse)(responseContent)
				responseContent = Nothing
				If result IsNot Nothing AndAlso result.StatusBody IsNot Nothing AndAlso "true".Equals(result.StatusBody.Status) Then
					Return result
				End If
			End If
		Catch ex As Exception
			Logger.WriteException(ex, MethodBase.GetCurrentMethod().Name)
		End Try

		Return Nothing
	End Function

	''' <summary>
	''' Lists cameras through the given client and returns Nothing when client is Nothing. One
	''' srv_id parameter is added per entry in itemRequest.SrvId. For example, {"1","2","3"} gives
	''' "?srv_id=1&amp;srv_id=2&amp;srv_id=3". A Nothing or empty list sends no filter.
	''' </summary>
	Public Function GetCameraList(itemRequest As CameraInfoRequest, client As DefaultClientApi) As CameraInfoResponse
		Try
			If client Is Nothing Then
				Return Nothing
			End If
			Dim queryURL As New StringBuilder
			queryURL.Append(client.GetInterfaceUrl("cameras/info", True, False, ""))
			If itemRequest.SrvId IsNot Nothing AndAlso itemRequest.SrvId.Count > 0 Then
				queryURL.Append("?srv_id=").Append(itemRequest.SrvId(0))
				' The first id was written with "?", so the loop starts at index 1 and prefixes
				' each later id with "&". A one-item list skips the loop entirely.
				For i As Integer = 1 To itemRequest.SrvId.Count - 1
					queryURL.Append("&srv_id=").Append(itemRequest.SrvId(i))
				Next
			End If
			Dim responseContent As String = client.GetMethodWithQueryParameter(queryURL.ToString())
			If Not String.IsNullOrEmpty(responseContent) Then
				Dim result As CameraInfoResponse = JsonConvert.DeserializeObject(Of CameraInfoResponse)(responseContent)
				responseContent = Nothing
				If result IsNot Nothing AndAlso result.StatusBody IsNot Nothing AndAlso "true".Equals(result.StatusBody.Status) Then
					Return result
				End If
			End If
		Catch ex As Exception
			Logger.WriteException(ex, MethodBase.GetCurrentMethod().Name)
		End Try

		Return Nothing
	End Function

	''' <summary>
	''' Builds the same multi-srv_id query as the overload above, but through the shared client.
	''' errorCode is passed on to GetMethodWithQueryParameter2, and this method never assigns
	''' errorCode itself.
	''' </summary>
	Public Function GetCameraList2(itemRequest As CameraInfoRequest, ByRef errorCode As Integer) As CameraInfoResponse
		Dim queryURL As New StringBuilder
		Try
			queryURL.Append(ClientAPI.GetInterfaceUrl("cameras/info", True, False, ""))
			If itemRequest.SrvId IsNot Nothing AndAlso itemRequest.SrvId.Count > 0 Then
				queryURL.Append("?srv_id=").Append(itemRequest.SrvId(0))
				For i As integer = 1 To itemRequest.SrvId.Count - 1
					queryURL.Append("&srv_id=").Append(itemRequest.SrvId(i))
				Next
			End If
			Dim responseContent As String = ClientAPI.GetMethodWithQueryParameter2(queryURL.ToString(), errorCode)
			If Not String.IsNullOrEmpty(responseContent) Then
				Dim result As CameraInfoResponse = JsonConvert.DeserializeObject(Of CameraInfoResponse)(responseContent)
				responseContent = Nothing
				If result IsNot Nothing AndAlso result.StatusBody IsNot Nothing AndAlso "true".Equals(result.StatusBody.Status) Then
					Return result
				End If
			End If
		Catch ex As Exception
			Logger.WriteException(ex, MethodBase.GetCurrentMethod().Name)
		End Try

		Return Nothing
	End Function

	''' <summary>
	''' Opens a thumbnail search with a POST on "thumbnail/search". The session it returns is then
	''' read page by page with GetThumbnailSearchResult and can be stopped with
	''' CancelThumbnailSearchResult.
	''' </summary>
	Public Function GetThumbnailSearchSession(itemRequest As ThumbnailSearchRequest) As ThumbnailSearchResponse
		Try
			Dim url As String = ClientAPI.GetInterfaceUrl("thumbnail/search", True, False, "")
			Dim responseContent As String = ClientAPI.PostMethodWithBodyRequest(url, itemRequest.ToJson())
			' The Shared flag is reset before the test so that it describes only this reply.
			' Because every search and list call writes the same flag, the most recent call
			' decides its value.
			Utilities.HasInternalServerError = False
			If responseContent.Contains("S0001") Then
				Utilities.HasInternalServerError = True
			End If
			If Not String.IsNullOrEmpty(responseContent) Then
				Dim result As ThumbnailSearchResponse = JsonConvert.DeserializeObject(Of ThumbnailSearchResponse)(responseContent)
				responseContent = Nothing
				If result IsNot Nothing AndAlso result.StatusBody IsNot Nothing AndAlso "true".Equals(result.StatusBody.Status) Then
					Return result
				End If
			End If
		Catch ex As Exception
			Logger.WriteException(ex, MethodBase.GetCurrentMethod().Name)
		End Try

		Return Nothing
	End Function

	''' <summary>
	''' Reads one page of a thumbnail search session. For example, session "abc" with ResultFrom 0
	''' and ResultCount 50 requests "thumbnail/search/abc?result-from=0&amp;result-count=50". The
	''' status is not checked here, so the caller gets failed pages too and must read StatusBody
	''' itself.
	''' </summary>
	Public Function GetThumbnailSearchResult(itemRequest As SearchThumbnailResultRequest, search_sessionId As String) As ThumbnailSearchResultResponse
		Try
			Dim url As String = ClientAPI.GetInterfaceUrl($"thumbnail/search/{search_sessionId}?result-from={itemRequest.ResultFrom}&result-count={itemRequest.ResultCount}", True, False, "")
			Dim responseContent As String = ClientAPI.GetMethodWithBodyRequest(url, "", Nothing)
			Utilities.HasInternalServerError = False
			If responseContent.Contains("S0001") Then
				Utilities.HasInternalServerError = True
			End If
			If Not String.IsNullOrEmpty(responseContent) Then
				Dim result As ThumbnailSearchResultResponse = JsonConvert.DeserializeObject(Of ThumbnailSearchResultResponse)(responseContent)
				responseContent = Nothing
				If result IsNot Nothing AndAlso result.StatusBody IsNot Nothing Then
					Return result
				End If
			End If
		Catch ex As Exception
			Logger.WriteException(ex, MethodBase.GetCurrentMethod().Name)
		End Try

		Return Nothing
	End Function

	''' <summary>
	''' Cancels a search session with a POST on "search/{id}/cancel" and an empty body. The path has
	''' no "thumbnail/" prefix. Only a reply with status "true" is returned.
	''' </summary>
	Public Function CancelThumbnailSearchResult(itemRequest As CancelSearchThumbnailRequest) As BaseResponse
		Try
			Dim url As String = ClientAPI.GetInterfaceUrl($"search/{itemRequest.search_session_id}/cancel", True, False, "")
			Dim responseContent As String = ClientAPI.PostMethodWithBodyRequest(url, "")

			If Not String.IsNullOrEmpty(responseContent) Then
				Dim result As BaseResponse = JsonConvert.DeserializeObject(Of BaseResponse)(responseContent)
				responseContent = Nothing
				If result IsNot Nothing AndAlso result.StatusBody IsNot Nothing AndAlso "true".Equals(result.StatusBody.Status) Then
					Return result
				End If
			End If
		Catch ex As Exception
			Logger.WriteException(ex, MethodBase.GetCurrentMethod().Name)
		End Try

		Return Nothing
	End Function

	''' <summary>
	''' Opens an alarm search session with a POST on "ai-alarm/search". Only a status of "true"
	''' returns the session, which GetAlarmSearchResult then pages through.
	''' </summary>
	Public Function GetAlarmSearchSession(itemRequest As AlarmSearchRequest) As SearchSessionResponse
		Try
			Dim url As String = ClientAPI.GetInterfaceUrl("ai-alarm/search", True, False, "")
			Dim responseContent As String = ClientAPI.PostMethodWithBodyRequest(url, itemRequest.ToJson())
			Utilities.HasInternalServerError = False
			If responseContent.Contains("S0001") Then
				Utilities.HasInternalServerError = True
			End If
			If Not String.IsNullOrEmpty(responseContent) Then
				Dim result As SearchSessionResponse = JsonConvert.DeserializeObject(Of SearchSessionResponse)(responseContent)
				responseContent = Nothing
				If result IsNot Nothing AndAlso result.StatusBody IsNot Nothing AndAlso "true".Equals(result.StatusBody.Status) Then
					Return result
				End If
			End If
		Catch ex As Exception
			Logger.WriteException(ex, MethodBase.GetCurrentMethod().Name)
		End Try

		Return Nothing
	End Function

	''' <summary>
	''' Reads one page of an alarm search, built like the thumbnail paging URL. As with thumbnail
	''' pages, any parsed reply that has a StatusBody is returned whatever its status.
	''' </summary>
	Public Function GetAlarmSearchResult(itemRequest As AlarmSearchResultRequest, search_sessionId As String) As AlarmsResultResponse
		Try
			Dim url As String = ClientAPI.GetInterfaceUrl($"ai-alarm/search/{search_sessionId}?result-from={itemRequest.ResultFrom}&result-count={itemRequest.ResultCount}", True, False, "")
			Dim responseContent As String = ClientAPI.GetMethodWithQueryParameter(url)
			Utilities.HasInternalServerError = False
			If responseContent.Contains("S0001") Then
				Utilities.HasInternalServerError = True
			End If
			If Not String.IsNullOrEmpty(responseContent) Then
				Dim result As AlarmsResultResponse = JsonConvert.DeserializeObject(Of AlarmsResultResponse)(responseContent)
				responseContent = Nothing
				If result IsNot Nothing AndAlso result.StatusBody IsNot Nothing Then
					Return result
				End If
			End If
		Catch ex As Exception
			Logger.WriteException(ex, MethodBase.GetCurrentMethod().Name)
		End Try

		Return Nothing
	End Function

	''' <summary>
	''' Lists person watchlists through the given client, or through the shared one when client is
	''' Nothing. The request's SectionPeople is replaced with an empty request and its SrvId is set
	''' to AppConstant.AIServerID. Any values the caller put in either are lost, and the caller's
	''' object stays changed after the call.
	''' </summary>
	Public Function GetPeopleWatchlist(itemRequest As GetMatchingRequest, Optional client As DefaultClientApi = Nothing) As SectionPeopleGetResponse
		Try
			If client Is Nothing Then
				client = ClientAPI
			End If
			itemRequest.SectionPeople = New SectionPeopleGetRequest()

			Dim url As String = client.GetInterfaceUrl("matchinglist/list", True, False, "")
			itemRequest.SrvId = AppConstant.AIServerID
			Dim responseContent As String = client.PostMethodWithBodyRequest(url, itemRequest.ToJson())
			Utilities.HasInternalServerError = False
			If responseContent.Contains("S0001") Then
				Utilities.HasInternalServerError = True
			End If
			If Not String.IsNullOrEmpty(responseContent) Then
				Dim result As SectionPeopleGetResponse = JsonConvert.DeserializeObject(Of SectionPeopleGetResponse)(responseContent)
				responseContent = Nothing
				If result IsNot Nothing AndAlso result.StatusBody IsNot Nothing AndAlso "true".Equals(result.StatusBody.Status) Then
					Return result
				End If
			End If
		Catch ex As Exception
			Logger.WriteException(ex, MethodBase.GetCurrentMethod().Name)
		End Try

		Return Nothing
	End Function

	''' <summary>
	''' Vehicle counterpart of GetPeopleWatchlist. It overwrites SectionVehicle and SrvId on the
	''' caller's request in the same way before posting to "matchinglist/list".
	''' </summary>
	Public Function GetVehicleWatchlist(itemRequest As GetMatchingRequest, Optional client As DefaultClientApi = Nothing) As SectionVehicleGetResponse
		Try
			If client Is Nothing Then
				client = ClientAPI
			End If
			itemRequest.SectionVehicle = New SectionVehicleGetRequest()
			Dim url As String = client.GetInterfaceUrl("matchinglist/list", True, False, "")
			itemRequest.SrvId = AppConstant.AIServerID
			Dim responseContent As String = client.PostMethodWithBodyRequest(url, itemRequest.ToJson())
			Utilities.HasInternalServerError = False
			If responseContent.Contains("S0001") Then
				Utilities.HasInternalServerError = True
			End If
			If Not String.IsNullOrEmpty(responseContent) Then
				Dim result As SectionVehicleGetResponse = JsonConvert.DeserializeObject(Of SectionVehicleGetResponse)(responseContent)
				responseContent = Nothing
				If result IsNot Nothing AndAlso result.StatusBody IsNot Nothing AndAlso "true".Equals(result.StatusBody.Status) Then
					Return result
				End If
			End If
		Catch ex As Exception
			Logger.WriteException(ex, MethodBase.GetCurrentMethod().Name)
		End Try

		Return Nothing
	End Function

	''' <summary>
	''' Lists the LPR watchlists through the given client, or through the shared ClientAPI when
	''' client is Nothing. Like GetPeopleWatchlist it replaces the caller's SectionLPR and SrvId.
	''' </summary>
	Public Function GetLPRWatchlist(itemRequest As GetMatchingRequest, client As DefaultClientApi) As SectionLPRGetResponse
		Try
			If client Is Nothing Then
				client = ClientAPI
			End If
			itemRequest.SectionLPR = New SectionLPRGetRequest()
			Dim url As String = client.GetInterfaceUrl("matchinglist/list", True, False, "")
			itemRequest.SrvId = AppConstant.AIServerID
			Dim responseContent As String = client.PostMethodWithBodyRequest(url, itemRequest.ToJson())
			Utilities.HasInternalServerError = False
			If responseContent.Contains("S0001") Then
				Utilities.HasInternalServerError = True
			End If
			If Not String.IsNullOrEmpty(responseContent) Then
				Dim result As SectionLPRGetResponse = JsonConvert.DeserializeObject(Of SectionLPRGetResponse)(responseContent)
				responseContent = Nothing
				If result IsNot Nothing AndAlso result.StatusBody IsNot Nothing AndAlso "true".Equals(result.StatusBody.Status) Then
					Return result
				End If
			End If
		Catch ex As Exception
			Logger.WriteException(ex, MethodBase.GetCurrentMethod().Name)
		End Try

		Return Nothing
	End Function

	''' <summary>
	''' Lists face matching lists through the shared client. Unlike the people and vehicle versions,
	''' it sends the caller's SectionFace unchanged and only overwrites SrvId.
	''' </summary>
	Public Function GetMatchingFaceList(itemRequest As GetMatchingRequest) As SectionFaceGetResponse
		Try
			If ClientAPI Is Nothing Then
				Return Nothing
			End If

			Dim url As String = ClientAPI.GetInterfaceUrl("matchinglist/list", True, False, "")
			itemRequest.SrvId = AppConstant.AIServerID
			Dim responseContent As String = ClientAPI.PostMethodWithBodyRequest(url, itemRequest.ToJson())
			Utilities.HasInternalServerError = False
			If responseContent.Contains("S0001") Then
				Utilities.HasInternalServerError = True
			End If
			If Not String.IsNullOrEmpty(responseContent) Then
				Dim result As SectionFaceGetResponse = JsonConvert.DeserializeObject(Of SectionFaceGetResponse)(responseContent)
				responseContent = Nothing
				If result IsNot Nothing AndAlso result.StatusBody IsNot Nothing AndAlso "true".Equals(result.StatusBody.Status) Then
					Return result
				End If
			End If
		Catch ex As Exception
			Logger.WriteException(ex, MethodBase.GetCurrentMethod().Name)
		End Try

		Return Nothing
	End Function

	''' <summary>
	''' Deletes a matching list through the shared client with a DELETE on
	''' "matchinglist/{section}/{server id}/{id}". For example, section "face", server id 1 and list
	''' "42" give "matchinglist/face/1/42". Only a reply with status "true" is returned.
	''' </summary>
	Public Function DeleteMatchingList(section As String, matchingListID As String) As DeleteMatchingResponse
		Try
			Dim url As String = ClientAPI.GetInterfaceUrl($"matchinglist/{section}/{AppConstant.AIServerID}/{matchingListID}", True, False, "")
			Dim responseContent As String = ClientAPI.DeleteMethodWithQueryParameter(url)
			If Not String.IsNullOrEmpty(responseContent) Then
				Dim result As DeleteMatchingResponse = JsonConvert.DeserializeObject(Of DeleteMatchingResponse)(responseContent)
				responseContent = Nothing
				If result IsNot Nothing AndAlso result.StatusBody IsNot Nothing AndAlso "true".Equals(result.StatusBody.Status) Then
					Return result
				End If
			End If
		Catch ex As Exception
			Logger.WriteException(ex, MethodBase.GetCurrentMethod().Name)
		End Try

		Return Nothing
	End Function

	''' <summary>
	''' The same as the overload above, sent through the given client, or through the shared
	''' ClientAPI when client is Nothing.
	''' </summary>
	Public Function DeleteMatchingList(section As String, matchingListID As String, client As DefaultClientApi) As DeleteMatchingResponse
		Try
			If client Is Nothing Then
				client = ClientAPI
			End If
			Dim url As String = client.GetInterfaceUrl($"matchinglist/{section}/{AppConstant.AIServerID}/{matchingListID}", True, False, "")
			Dim responseContent As String = client.DeleteMethodWithQueryParameter(url)
			If Not String.IsNullOrEmpty(responseContent) Then
				Dim result As DeleteMatchingResponse = JsonConvert.DeserializeObject(Of DeleteMatchingResponse)(responseContent)
				responseContent = Nothing
				If result IsNot Nothing AndAlso result.StatusBody IsNot Nothing AndAlso "true".Equals(result.StatusBody.Status) Then
					Return result
				End If
			End If
		Catch ex As Exception
			Logger.WriteException(ex, MethodBase.GetCurrentMethod().Name)
		End Try

		Return Nothing
	End Function

	''' <summary>
	''' Rewrites a matching list with a PUT on "matchinglist/{id}", after setting SrvID on the
	''' caller's request. Any parsed reply is returned whatever its status.
	''' </summary>
	Public Function UpdateMatchingList(itemRequest As SetMatchingRequest, matchingListID As String)
		Try
			Dim url As String = ClientAPI.GetInterfaceUrl($"matchinglist/{matchingListID}", True, False, "")
			itemRequest.SrvID = AppConstant.AIServerID
			Dim responseContent As String = ClientAPI.PutMethodWithBodyRequest(url, itemRequest.ToJson())
			If Not String.IsNullOrEmpty(responseContent) Then
				Dim result As SetMatchingResponse = JsonConvert.DeserializeObject(Of SetMatchingResponse)(responseContent)
				responseContent = Nothing
				If result IsNot Nothing Then
					Return result
				End If
			End If
		Catch ex As Exception
			Logger.WriteException(ex, MethodBase.GetCurrentMethod().Name)
		End Try

		Return Nothing
	End Function
	''' <summary>
	''' Creates a matching list with a POST on "matchinglist" through the shared client. SrvID is
	''' overwritten first, and any parsed reply is returned whatever its status.
	''' </summary>
	Public Function SetMatchingList(itemRequest As SetMatchingRequest) As SetMatchingResponse
		Try
			Dim url As String = ClientAPI.GetInterfaceUrl("matchinglist", True, False, "")
			itemRequest.SrvID = AppConstant.AIServerID
			Dim responseContent As String = ClientAPI.PostMethodWithBodyRequest(url, itemRequest.ToJson())
			If Not String.IsNullOrEmpty(responseContent) Then
				Dim result As SetMatchingResponse = JsonConvert.DeserializeObject(Of SetMatchingResponse)(responseContent)
				responseContent = Nothing
				If result IsNot Nothing Then
					Return result
				End If
			End If
		Catch ex As Exception
			Logger.WriteException(ex, MethodBase.GetCurrentMethod().Name)
		End Try

		Return Nothing
	End Function
#End Region
#Region "License plates"
	''' <summary>
	''' Lists the registered plates that match the request's filters: POST licenseplate/list.
	''' With get_csvfile "yes" the server also returns the list as a Base64 CSV file. The result
	''' is returned only when its status is "true".
	''' </summary>
	Public Function GetLicensePlateList(itemRequest As GetLicensePlateRequest, Optional client As DefaultClientApi = Nothing) As GetLicensePlateResponse
		Try
			If client Is Nothing Then
				client = ClientAPI
			End If
			Dim url As String = client.GetInterfaceUrl("licenseplate/list", True, False, "")
			Dim responseContent As String = client.PostMethodWithBodyRequest(url, itemRequest.ToJson())
			If Not String.IsNullOrEmpty(responseContent) Then
				Dim result As GetLicensePlateResponse = JsonConvert.DeserializeObject(Of GetLicensePlateResponse)(responseContent)
				' Releases the raw reply, which can carry a Base64 CSV file when one was
				' requested.
				responseContent = Nothing
				If result IsNot Nothing AndAlso result.StatusBody IsNot Nothing AndAlso "true".Equals(result.StatusBody.Status) Then
					Return result
				End If
			End If
		Catch ex As Exception
			Logger.WriteException(ex, MethodBase.GetCurrentMethod().Name)
		End Try

		Return Nothing
	End Function

	''' <summary>
	''' Registers one plate, or a whole CSV file when only license_plate_csvfile is set: POST
	''' licenseplate. Like SetMatchingList, the parsed result is returned whatever its status.
	''' </summary>
	Public Function SetLicensePlateList(itemRequest As SetLicensePlateRequest) As LicensePlateResultResponse
		Try
			Dim url As String = ClientAPI.GetInterfaceUrl("licenseplate", True, False, "")
			Dim responseContent As String = ClientAPI.PostMethodWithBodyRequest(url, itemRequest.ToJson())
			If Not String.IsNullOrEmpty(responseContent) Then
				Return JsonConvert.DeserializeObject(Of LicensePlateResultResponse)(responseContent)
			End If
		Catch ex As Exception
			Logger.WriteException(ex, MethodBase.GetCurrentMethod().Name)
		End Try

		Return Nothing
	End Function

	''' <summary>
	''' Rewrites the plate with the given id: PUT licenseplate/{plateListID}. The parsed result is
	''' returned whatever its status.
	''' </summary>
	Public Function UpdateLicensePlateList(itemRequest As SetLicensePlateRequest, plateListID As String) As BaseResponse
		Try
			Dim url As String = ClientAPI.GetInterfaceUrl($"licenseplate/{plateListID}", True, False, "")
			Dim responseContent As String = ClientAPI.PutMethodWithBodyRequest(url, itemRequest.ToJson())
			If Not String.IsNullOrEmpty(responseContent) Then
				Return JsonConvert.DeserializeObject(Of BaseResponse)(responseContent)
			End If
		Catch ex As Exception
			Logger.WriteException(ex, MethodBase.GetCurrentMethod().Name)
		End Try

		Return Nothing
	End Function

	''' <summary>
	''' Deletes the plate with the given id: DELETE licenseplate/{plateListID}. Like
	''' DeleteMatchingList, only a response with status "true" is returned.
	''' </summary>
	Public Function DeleteLicensePlateList(plateListID As String) As BaseResponse
		Try
			Dim url As String = ClientAPI.GetInterfaceUrl($"licenseplate/{plateListID}", True, False, "")
			Dim responseContent As String = ClientAPI.DeleteMethodWithQueryParameter(url)
			If Not String.IsNullOrEmpty(responseContent) Then
				Dim result As BaseResponse = JsonConvert.DeserializeObject(Of BaseResponse)(responseContent)
				responseContent = Nothing
				If result IsNot Nothing AndAlso result.StatusBody IsNot Nothing AndAlso "true".Equals(result.StatusBody.Status) Then
					Return result
				End If
			End If
		Catch ex As Exception
			Logger.WriteException(ex, MethodBase.GetCurrentMethod().Name)
		End Try

		Return Nothing
	End Function

	''' <summary>
	''' Lists the plate groups: POST licenseplate/group/list with an empty body. The result is
	''' returned only when its status is "true".
	''' </summary>
	Public Function GetLPRGroupList() As LPRGroupGetResponse
		Try
			Dim url As String = ClientAPI.GetInterfaceUrl("licenseplate/group/list", True, False, "")
			Dim responseContent As String = ClientAPI.PostMethodWithBodyRequest(url, "")
			If Not String.IsNullOrEmpty(responseContent) Then
				Dim result As LPRGroupGetResponse = JsonConvert.DeserializeObject(Of LPRGroupGetResponse)(responseContent)
				responseContent = Nothing
				If result IsNot Nothing AndAlso result.StatusBody IsNot Nothing AndAlso "true".Equals(result.StatusBody.Status) Then
					Return result
				End If
			End If
		Catch ex As Exception
			Logger.WriteException(ex, MethodBase.GetCurrentMethod().Name)
		End Try

		Return Nothing
	End Function

	''' <summary>
	''' Adds a group (POST licenseplate/group) or, given its id, renames it (PUT
	''' licenseplate/group/{groupID}). The parsed result is returned whatever its status.
	''' </summary>
	Public Function SetLPRGroup(itemRequest As LPRGroupSetRequest, Optional groupID As String = Nothing) As LPRGroupSetResponse
		Try
			Dim responseContent As String
			If String.IsNullOrEmpty(groupID) Then
				' No group id means a new group, so the body is posted to the collection path. A
				' given id sends a PUT to that group's path instead.
				responseContent = ClientAPI.PostMethodWithBodyRequest(ClientAPI.GetInterfaceUrl("licenseplate/group", True, False, ""), itemRequest.ToJson())
			Else
				responseContent = ClientAPI.PutMethodWithBodyRequest(ClientAPI.GetInterfaceUrl($"licenseplate/group/{groupID}", True, False, ""), itemRequest.ToJson())
			End If
			If Not String.IsNullOrEmpty(responseContent) Then
				Return JsonConvert.DeserializeObject(Of LPRGroupSetResponse)(responseContent)
			End If
		Catch ex As Exception
			Logger.WriteException(ex, MethodBase.GetCurrentMethod().Name)
		End Try

		Return Nothing
	End Function

	''' <summary>
	''' Deletes a group: DELETE licenseplate/group/{groupID}. Only a response with status "true" is
	''' returned.
	''' </summary>
	Public Function DeleteLPRGroup(groupID As String) As BaseResponse
		Try
			Dim url As String = ClientAPI.GetInterfaceUrl($"licenseplate/group/{groupID}", True, False, "")
			Dim responseContent As String = ClientAPI.DeleteMethodWithQueryParameter(url)
			If Not String.IsNullOrEmpty(responseContent) Then
				Dim result As BaseResponse = JsonConvert.DeserializeObject(Of BaseResponse)(responseContent)
				If result IsNot Nothing AndAlso result.StatusBody IsNot Nothing AndAlso "true".Equals(result.StatusBody.Status) Then
					Return result
				End If
			End If
		Catch ex As Exception
			Logger.WriteException(ex, MethodBase.GetCurrentMethod().Name)
		End Try

		Return Nothing
	End Function
#End Region
#Region "AI app data"
	''' <summary>
	''' Reads the AI server's LPR app data (country codes, vehicle brands with their models): POST
	''' aiapp/data with the section_lpr body. The result is returned only when its status is "true".
	''' </summary>
	Public Function GetAIAppData(itemRequest As AIAppRequest) As AIAppResponse
		Try
			Dim url As String = ClientAPI.GetInterfaceUrl("aiapp/data", True, False, "")
			Dim responseContent As String = ClientAPI.PostMethodWithBodyRequest(url, itemRequest.ToJson())
			If Not String.IsNullOrEmpty(responseContent) Then
				Dim result As AIAppResponse = JsonConvert.DeserializeObject(Of AIAppResponse)(responseContent)
				If result IsNot Nothing AndAlso result.StatusBody IsNot Nothing AndAlso "true".Equals(result.StatusBody.Status) Then
					Return result
				End If
			End If
		Catch ex As Exception
			Logger.WriteException(ex, MethodBase.GetCurrentMethod().Name)
		End Try

		Return Nothing
	End Function
#End Region
#Region "Multi Thread"
	''' <summary>
	''' Shared version of GetSystemInfo that works on any client without needing an instance or the
	''' shared client. It returns Nothing for a Nothing client, a failed call or a status other than
	''' "true".
	''' </summary>
	Public Shared Function GetSystemInfo(client As DefaultClientApi) As SystemInfoResponse
		Try
			If client Is Nothing Then
				Return Nothing
			End If

			Dim queryURL As String = client.GetInterfaceUrl("system/info", False, True, "")
			Dim responseContent As String = client.GetMethodWithBodyRequest(queryURL, String.Empty, Nothing)
			If Not String.IsNullOrEmpty(responseContent) Then
				Dim result As SystemInfoResponse = JsonConvert.DeserializeObject(Of SystemInfoResponse)(responseContent)
				responseContent = Nothing
				If result IsNot Nothing AndAlso result.StatusBody IsNot Nothing AndAlso "true".Equals(result.StatusBody.Status) Then
					Return result
				End If
			End If
		Catch ex As Exception
			Logger.WriteException(ex, MethodBase.GetCurrentMethod().Name)
		End Try

		Return Nothing
	End Function
	#End Region
	
	''' <summary>
	''' Answers whether a face matching list with the given id exists. It runs synchronously and
	''' returns a Boolean. The query is a "list" search on matching_list_id with "equal". The
	''' reply's ResultCount string decides the answer: "0" gives False and "3" gives True. Errors, a
	''' non-"true" status or an empty count also give False, so False does not separate "absent"
	''' from "could not ask".
	''' </summary>
	Public Shared Function IsMatchingListIdExistAsync(client As DefaultClientApi, matchingListId As String) As Boolean
		Try
			Dim request As New GetMatchingRequest()
			request.SectionFace = New SectionFaceGetRequest()
			request.SectionFace.SearchType = "list"
			request.SectionFace.Cond = New List(Of SectionFaceItemGetRequest)()
			Dim searchMatchingListIDItem As SectionFaceItemGetRequest = Nothing
			' With an empty id no condition is added, so the server is asked with an empty Cond
			' list. The answer then depends on what it counts for an unfiltered query.
			If Not String.IsNullOrEmpty(matchingListId) Then
				searchMatchingListIDItem = New SectionFaceItemGetRequest() With {
					.ColumnSearch = "matching_list_id",
					.Comp = "equal",
					.OptionSearch = "and",
					.Value = matchingListId
				}
				request.SectionFace.Cond.Add(searchMatchingListIDItem)
			End If

			Dim url As String = client.GetInterfaceUrl("matchinglist/list", True, False, "")
			request.SrvId = AppConstant.AIServerID
			Dim responseContent As String = client.PostMethodWithBodyRequest(url, request.ToJson())
			If Not String.IsNullOrEmpty(responseContent) Then
				Dim result As SectionFaceGetResponse = JsonConvert.DeserializeObject(Of SectionFaceGetResponse)(responseContent)
				responseContent = Nothing
				If result IsNot Nothing AndAlso result.StatusBody IsNot Nothing AndAlso "true".Equals(result.StatusBody.Status) AndAlso Not String.IsNullOrEmpty(result.ResultBody.ResultCount) Then
					' A non-numeric count makes Integer.Parse throw, which is caught and logged,
					' and the method returns False.
					Return Integer.Parse(result.ResultBody.ResultCount) > 0
				End If
			End If
		Catch ex As Exception
			Logger.WriteException(ex, MethodBase.GetCurrentMethod().Name)
		End Try

		Return False
	End Function

	''' <summary>
	''' Face list through an explicit client. It returns Nothing when client is Nothing, without
	''' falling back to the shared client.
	''' </summary>
	Public Function GetMatchingFaceList(itemRequest As GetMatchingRequest, client As DefaultClientApi) As SectionFaceGetResponse
		Try
			If client Is Nothing Then
				Return Nothing
			End If

			Dim url As String = client.GetInterfaceUrl("matchinglist/list", True, False, "")
			itemRequest.SrvId = AppConstant.AIServerID
			Dim responseContent As String = client.PostMethodWithBodyRequest(url, itemRequest.ToJson())
			Utilities.HasInternalServerError = False
			If responseContent.Contains("S0001") Then
				Utilities.HasInternalServerError = True
			End If
			If Not String.IsNullOrEmpty(responseContent) Then
				Dim result As SectionFaceGetResponse = JsonConvert.DeserializeObject(Of SectionFaceGetResponse)(responseContent)
				responseContent = Nothing
				If result IsNot Nothing AndAlso result.StatusBody IsNot Nothing AndAlso "true".Equals(result.StatusBody.Status) Then
					Return result
				End If
			End If
		Catch ex As Exception
			Logger.WriteException(ex, MethodBase.GetCurrentMethod().Name)
		End Try

		Return Nothing
	End Function

	''' <summary>
	''' Awaitable delete on "matchinglist/{section}/{server id}/{id}" through the given client.
	''' Unlike the synchronous DeleteMatchingList, the parsed reply is returned whatever its status,
	''' so the caller has to check StatusBody.
	''' </summary>
	Public Shared Async Function DeleteMatchingListAsync(client As DefaultClientApi, section As String, matchingListID As String) As Task(Of DeleteMatchingResponse)
		Try
			Dim url As String = client.GetInterfaceUrl($"matchinglist/{section}/{AppConstant.AIServerID}/{matchingListID}", True, False, "")
			Dim responseContent As String = Await client.DeleteMethodAsync(url)
			If Not String.IsNullOrEmpty(responseContent) Then
				Return JsonConvert.DeserializeObject(Of DeleteMatchingResponse)(responseContent)
			End If
		Catch ex As Exception
			Logger.WriteException(ex, MethodBase.GetCurrentMethod().Name)
		End Try

		Return Nothing
	End Function
	''' <summary>
	''' Awaitable PUT on "matchinglist/{id}". It sets SrvID on the caller's request and returns any
	''' parsed reply without a status check.
	''' </summary>
	Public Shared Async Function UpdateMatchingListAsync(client As DefaultClientApi, itemRequest As SetMatchingRequest, matchingListID As String) As Task(Of SetMatchingResponse)
		Try
			Dim url As String = client.GetInterfaceUrl($"matchinglist/{matchingListID}", True, False, "")
			itemRequest.SrvID = AppConstant.AIServerID
			Dim responseContent As String = Await client.PutMethodRequestAsync(url, itemRequest.ToJson())
			If Not String.IsNullOrEmpty(responseContent) Then
				Return JsonConvert.DeserializeObject(Of SetMatchingResponse)(responseContent)
			End If
		Catch ex As Exception
			Logger.WriteException(ex, MethodBase.GetCurrentMethod().Name)
		End Try

		Return Nothing
	End Function
	''' <summary>
	''' Awaitable POST that creates a matching list through the given client. It writes SrvID first
	''' and returns any parsed reply without a status check.
	''' </summary>
	Public Shared Async Function SetMatchingListAsync(client As DefaultClientApi, itemRequest As SetMatchingRequest) As Task(Of SetMatchingResponse)
		Try
			Dim url As String = client.GetInterfaceUrl("matchinglist", True, False, "")
			itemRequest.SrvID = AppConstant.AIServerID
			Dim responseContent As String = Await client.PostMethodRequestAsync(url, itemRequest.ToJson())
			If Not String.IsNullOrEmpty(responseContent) Then
				Return JsonConvert.DeserializeObject(Of SetMatchingResponse)(responseContent)
			End If
		Catch ex As Exception
			Logger.WriteException(ex, MethodBase.GetCurrentMethod().Name)
		End Try

		Return Nothing
	End Function
	''' <summary>
	''' Sends an alarm action through the shared client with the version passed as the last
	''' GetInterfaceUrl argument. It returns the parsed AlarmActionResponse whatever its status, and
	''' Nothing on an empty reply or an exception.
	''' </summary>
	Public Shared Async Function SendAlarmActionAsync(alarmActionRequest As AlarmActionRequest) As Task(Of AlarmActionResponse)
		Try
			Dim url As String = ClientAPI.GetInterfaceUrl("alarm/check", True, False, "v1.1")
			Dim responseContent As String = Await ClientAPI.PostMethodRequestAsync(url, alarmActionRequest.ToJson())
			If Not String.IsNullOrEmpty(responseContent) Then
				Return JsonConvert.DeserializeObject(Of AlarmActionResponse)(responseContent)
			End If
		Catch ex As Exception
			Logger.WriteException(ex, MethodBase.GetCurrentMethod().Name)
		End Try

		Return Nothing
	End Function
	''' <summary>
	''' Posts a notification to a base URL that the caller supplies, bypassing GetInterfaceUrl. It
	''' returns Nothing for an empty reply but a new, empty response after an exception, so the two
	''' failures can be told apart.
	''' </summary>
	Public Shared Async Function SendAlarmNotificationAsync(client As DefaultClientApi, url As String, alarmActionRequest As AlarmNotificationRequest) As Task(Of AlarmNotificationResponse)
		Try
			' The interpolated literal only adds the fixed path, so a base of "base" gives
			' "base/ai/v1.1/notification". A base ending in "/" would produce a double slash.
			Dim cameraServerActionURL = $"{url}/{"ai/v1.1/notification"}"
			Dim responseContent = Await client.PostMethodRequestAsync(cameraServerActionURL, alarmActionRequest.ToJson())
			If Not String.IsNullOrEmpty(responseContent) Then
				Return JsonConvert.DeserializeObject(Of AlarmNotificationResponse)(responseContent)
			End If
		Catch ex As Exception
			Logger.WriteException(ex, MethodBase.GetCurrentMethod().Name)
			Return New AlarmNotificationResponse
		End Try
	End Function

	''' <summary>
	''' Awaitable form of GetAlarmSearchSession. Unlike the synchronous version, it leaves
	''' Utilities.HasInternalServerError untouched.
	''' </summary>
	Public Async Function GetAlarmSearchSessionAsync(itemRequest As AlarmSearchRequest) As Task(Of SearchSessionResponse)
		Try
			Dim url As String = ClientAPI.GetInterfaceUrl("ai-alarm/search", True, False, "")
			Dim responseContent As String = Await ClientAPI.PostMethodRequestAsync(url, itemRequest.ToJson())
			If Not String.IsNullOrEmpty(responseContent) Then
				Dim result As SearchSessionResponse = JsonConvert.DeserializeObject(Of SearchSessionResponse)(responseContent)
				responseContent = Nothing
				If result IsNot Nothing AndAlso result.StatusBody IsNot Nothing AndAlso "true".Equals(result.StatusBody.Status) Then
					Return result
				End If
			End If
		Catch ex As Exception
			Logger.WriteException(ex, MethodBase.GetCurrentMethod().Name)
		End Try

		Return Nothing
	End Function

	''' <summary>
	''' Awaitable alarm page read with the same URL and the same missing status check as
	''' GetAlarmSearchResult. It also leaves the internal-server-error flag untouched.
	''' </summary>
	Public Async Function GetAlarmSearchResultAsync(itemRequest As AlarmSearchResultRequest, search_sessionId As String) As Task(Of AlarmsResultResponse)
		Try
			Dim url As String = ClientAPI.GetInterfaceUrl($"ai-alarm/search/{search_sessionId}?result-from={itemRequest.ResultFrom}&result-count={itemRequest.ResultCount}", True, False, "")
			Dim responseContent As String = Await ClientAPI.GetMethodWithQueryParameterAsync(url)
			If Not String.IsNullOrEmpty(responseContent) Then
				Dim result As AlarmsResultResponse = JsonConvert.DeserializeObject(Of AlarmsResultResponse)(responseContent)
				responseContent = Nothing
				If result IsNot Nothing AndAlso result.StatusBody IsNot Nothing Then
					Return result
				End If
			End If
		Catch ex As Exception
			Logger.WriteException(ex, MethodBase.GetCurrentMethod().Name)
		End Try

		Return Nothing
	End Function

	''' <summary>
	''' Asks the shared client for person attributes with a POST on "v1.1/attribute". On a reply
	''' with status "true" it returns the ResultBody. Any other parsed reply shows a message box
	''' with the first detail's message and code. Every failure path ends in a new, empty item, so
	''' the caller never receives Nothing.
	''' </summary>
	Public Async Function GetPeopleAttributeThumbnail(itemRequest As ThumbnailAttributeRequest) As Task(Of PeopleAttributeResponseItem)
		Try
			Dim url As String = ClientAPI.GetInterfaceUrl("v1.1/attribute", True, True, "")
			Dim responseContent As String = Await ClientAPI.PostMethodRequestAsync(url, itemRequest.ToJson())
			If Not String.IsNullOrEmpty(responseContent) Then
				Dim peopleThumbnailImage As PeopleAttributeAtGetResponse = JsonConvert.DeserializeObject(Of PeopleAttributeAtGetResponse)(responseContent)
				If peopleThumbnailImage IsNot Nothing AndAlso peopleThumbnailImage.StatusBody IsNot Nothing AndAlso "true".Equals(peopleThumbnailImage.StatusBody.Status) AndAlso peopleThumbnailImage.ResultBody IsNot Nothing AndAlso Not peopleThumbnailImage.ResultBody Is Nothing Then
					Return peopleThumbnailImage.ResultBody
				Else
					' The message combines the localized "not supported" text with the server's
					' first detail entry, for example "…" followed by a new line and "Message
					' (Code)". It is shown in an OK-only layout.
					Utilities.ShowMessageBox(New MessageSystemError($"{My.Resources.Resources.CameraAppNotSupportError}" & vbCrLf & peopleThumbnailImage.StatusBody.Details.FirstOrDefault().Message & " (" & peopleThumbnailImage.StatusBody.Details.FirstOrDefault().Code & ")", My.Resources.Resources.ErrorText, Constants.MessageLayoutType.OKLayout, Nothing, True))

				End If
			End If
		Catch ex As Exception
			Logger.WriteException(ex, MethodBase.GetCurrentMethod().Name)

		End Try

		Return New PeopleAttributeResponseItem
	End Function

	''' <summary>
	''' Vehicle counterpart of GetPeopleAttributeThumbnail, with the same endpoint, the same message
	''' box on a non-"true" status and an empty VehicleAttributeResponseItem returned on every
	''' failure.
	''' </summary>
	Public Async Function GetVehicleAttributeThumbnail(itemRequest As ThumbnailAttributeRequest) As Task(Of VehicleAttributeResponseItem)
		Try
			Dim url As String = ClientAPI.GetInterfaceUrl("v1.1/attribute", True, True, "")
			Dim responseContent As String = Await ClientAPI.PostMethodRequestAsync(url, itemRequest.ToJson())
			If Not String.IsNullOrEmpty(responseContent) Then
				Dim vehicleThumbnailImage As VehicleAttributeAtGetResponse = JsonConvert.DeserializeObject(Of VehicleAttributeAtGetResponse)(responseContent)
				If vehicleThumbnailImage IsNot Nothing AndAlso vehicleThumbnailImage.StatusBody IsNot Nothing AndAlso "true".Equals(vehicleThumbnailImage.StatusBody.Status) AndAlso vehicleThumbnailImage.ResultBody IsNot Nothing AndAlso Not vehicleThumbnailImage.ResultBody Is Nothing Then
					Return vehicleThumbnailImage.ResultBody
				Else
					Utilities.ShowMessageBox(New MessageSystemError($"{My.Resources.Resources.CameraAppNotSupportError}" & vbCrLf & vehicleThumbnailImage.StatusBody.Details.FirstOrDefault().Message & " (" & vehicleThumbnailImage.StatusBody.Details.FirstOrDefault().Code & ")", My.Resources.Resources.ErrorText, Constants.MessageLayoutType.OKLayout, Nothing, True))
				End If
			End If
		Catch ex As Exception
			Logger.WriteException(ex, MethodBase.GetCurrentMethod().Name)

		End Try

		Return New VehicleAttributeResponseItem
	End Function
End Class
