' Shared helpers that call the AI server through the RequestAPI singleton and turn its answers
' into plain values: a thumbnail as Base64 text, registered face lists, a single licence plate, a
' face set request built from a FaceRegisteredItem, a filtered attribute list, and connection
' setup. Most methods catch every exception, log it through Logger with the method name, and
' return an empty string, empty list or Nothing. The only shared state is the thread-static retry
' counter used by both GetFaceRegisteredFromServer overloads. That counter is reset whenever a
' call ends, so the next call on the same thread starts from zero.
Imports System.Threading
Imports VI_Library.APIModel
Imports VI_Library.APIModel.APIHandle
Imports VI_Library.Common
Imports VI_Library.APIModel.SectionIntelligent

Public Class ResponseWrapper


    ''' <summary>
    ''' Retry count shared by both GetFaceRegisteredFromServer overloads, kept per thread; it goes
    ''' back to zero when a call ends.
    ''' </summary>
    <System.ThreadStatic()>
    Private Shared _RetryTime As Integer = 0
    ''' <summary>
    ''' Requests the thumbnail with ThumbnailInfo "on" and the key normalised by
    ''' SetThumbnailKeyRequest. A given client is forwarded; otherwise RequestAPI's default
    ''' connection is used. A Nothing response or a Nothing image gives an empty string. A response
    ''' without ResultBody throws, and the catch also returns an empty string.
    ''' </summary>
    Public Shared Function GetThumbnailImageToBase64(ByVal thumbnailKey As String, Optional ByVal client As DefaultClientApi = Nothing) As String
        Try
            Dim ImageBase64 As String = String.Empty
            If client Is Nothing Then
                Dim thumbnailResponse As ThumbnailResponse = RequestAPI.GetInstance().GetThumbnailBase64(New GetThumbnailRequest() With {.ThumbnailKey = SetThumbnailKeyRequest(thumbnailKey), .ThumbnailInfo = "on"})
                If thumbnailResponse IsNot Nothing Then
                    If thumbnailResponse.ResultBody.ThumbnailImage IsNot Nothing Then
                        ImageBase64 = thumbnailResponse.ResultBody.ThumbnailImage
                    End If
                End If

                Return ImageBase64
            Else
                Dim thumbnailResponse As ThumbnailResponse = RequestAPI.GetInstance().GetThumbnailBase64(New GetThumbnailRequest() With {.ThumbnailKey = SetThumbnailKeyRequest(thumbnailKey), .ThumbnailInfo = "on"}, client)
                If thumbnailResponse IsNot Nothing Then
                    If thumbnailResponse.ResultBody.ThumbnailImage IsNot Nothing Then
                        ImageBase64 = thumbnailResponse.ResultBody.ThumbnailImage
                    End If
                End If

                Return ImageBase64
            End If

        Catch ex As Exception
            Logger.WriteException(ex, System.Reflection.MethodBase.GetCurrentMethod().Name)
        End Try
        Return String.Empty
    End Function

    ''' <summary>
    ''' Doubles every backslash unless the key already holds a double backslash somewhere, so
    ''' normalising a key twice does not double it again. For example, a\b becomes a\\b, while a\\b
    ''' and a\\b\c pass through unchanged. A Nothing key throws here; the caller's catch handles it.
    ''' </summary>
    Public Shared Function SetThumbnailKeyRequest(ByVal thumbnailKey As String) As String
        Dim result As String = String.Empty
        If Not thumbnailKey.Contains("\\") Then
            result = thumbnailKey.ToString().Replace("\", "\\")
        Else
            result = thumbnailKey
        End If
        Return result
    End Function
    ''' <summary>
    ''' Sends the request and repeats it while any status detail carries code 00002 or 00003.
    ''' Traced: busy answers raise _RetryTime to 1, 2 and so on, with a 200 ms sleep and a recursive
    ''' call after each. The 15th busy answer is returned as it stands, so there are at most 15
    ''' requests and 14 sleeps, about 2.8 s. The counter is shared with the client overload on this
    ''' thread.
    ''' </summary>
    Public Shared Function GetFaceRegisteredFromServer(ByVal request As GetMatchingRequest) As SectionFaceGetResponse
        Dim Result As SectionFaceGetResponse = Nothing
        Try
            Result = RequestAPI.GetInstance().GetMatchingFaceList(request)
            Dim isRetry As Boolean = False
            ' A Nothing result, status or detail list counts as final and is returned without
            ' retrying.
            If Result IsNot Nothing AndAlso Result.StatusBody IsNot Nothing AndAlso Result.StatusBody.Details IsNot Nothing Then
                For Each item As ItemDetails In Result.StatusBody.Details
                    Select Case item.Code
                        Case AppConstant.ResponseCode00002
                            isRetry = True
                            Exit For
                        Case AppConstant.ResponseCode00003
                            isRetry = True
                            Exit For
                    End Select
                Next
            End If
            ' Resetting here ensures that a later call on this thread gets its full 15 attempts.
            If isRetry = False Then
                _RetryTime = 0
                Return Result
            End If
            _RetryTime += 1
            ' 15 counts busy answers in this call on this thread. At the limit, the last busy
            ' result is returned.
            If _RetryTime = 15 Then
                _RetryTime = 0
                Return Result
            End If
            ' Recursion depth is bounded by the counter limit.
            Thread.Sleep(200)
            Return GetFaceRegisteredFromServer(request)
        Catch ex As Exception
            ' An exception in any nested attempt is caught at that level, returns Nothing, and the
            ' outer calls pass that Nothing up.
            _RetryTime = 0
            Result = Nothing
            Logger.WriteException(ex, System.Reflection.MethodBase.GetCurrentMethod().Name)
        End Try
        Return Result
    End Function
    ''' <summary>
    ''' Returns the host's current user name, or an empty string if the lookup throws.
    ''' </summary>
    Public Shared Function GetCurrentLoginUser() As String
        Dim currentUserName As String = String.Empty

        Try
            currentUserName = ASM300Service.CurrentUser()
        Catch ex As Exception
            Logger.WriteException(ex, System.Reflection.MethodBase.GetCurrentMethod().Name)
        End Try

        Return currentUserName
    End Function


    ''' <summary>
    ''' With no As clause, the function returns the AnalysisInformation typed as Object. The actual
    ''' height is set before the load step. This method has no catch, so failures reach the caller.
    ''' </summary>
    Public Shared Function LoadAnalysisInformation(ByVal cameraInfo As AICameraInfo, ByVal thumnailInfo As ThumbnailResponse, ByVal sourceType As String, ByVal analyisActualHeight As Double)
        Dim analysisInfo As New AnalysisInformation()
        analysisInfo.SetActualHeightBody(analyisActualHeight)
        analysisInfo.LoadAnalysisInforamation(cameraInfo, thumnailInfo, sourceType)


        Return analysisInfo
    End Function

    ''' <summary>
    ''' Copies the matching, expiry, deletion and personal fields from the item, and turns each face
    ''' image into an ImageIDListRequest. Its Image carries the item's Base64 thumbnail. Any
    ''' exception, including a Nothing item, yields Nothing instead of a partial request.
    ''' </summary>
    Public Shared Function CreateParameterSearchFaceRegisteredRequest(ByVal item As FaceRegisteredItem) As SectionFaceSetRequest
        Dim result As SectionFaceSetRequest = Nothing
        Try
            result = New SectionFaceSetRequest()
            result.MatchingListId = item.MatchingListId
            result.ExpireDate = item.ExpiredDate
            result.DeleteType = item.DeleteType
            result.MatchingStatus = item.MatchingStatus


            ' When the item has no image list, the request keeps whatever ImageIDList
            ' SectionFaceSetRequest starts with.
            If item.ImageIdList IsNot Nothing Then
                For Each faceImageId In item.ImageIdList
                    Dim imageRequest As New ImageIDListRequest() With {
                        .FaceCoordinateX = faceImageId.FaceCoordinateX,
                        .FaceCoordinateY = faceImageId.FaceCoordinateY,
                        .FaceWidth = faceImageId.FaceWidth,
                        .FaceHeight = faceImageId.FaceHeight,
                        .ImageId = faceImageId.ImageId,
                        .ImageRepresentive = faceImageId.ImageRepresentive,
                        .Image = faceImageId.Base64ThumbnailResponse
                        }
                    result.ImageIDList.Add(imageRequest)
                Next
            End If
            result.LastName = item.LastName
            result.FirstName = item.FirstName
            result.Age = item.Age
            result.Gender = item.Gender
            result.Remarks = item.Remarks
            result.Similarity = item.Similarity
            result.Category = item.Category

        Catch ex As Exception
            result = Nothing
            Logger.WriteException(ex, System.Reflection.MethodBase.GetCurrentMethod().Name)
        End Try
        Return result
    End Function


    ''' <summary>
    ''' Keeps only upper_garment, upper_color, lower_garment and lower_color entries, in input
    ''' order, and returns an empty list for Nothing. An entry whose AttributeItem is Nothing
    ''' throws; the entries already kept before it are still returned.
    ''' </summary>
    Public Shared Function GetAttributesSimilarLessMissResult(ByVal attributes As System.Collections.Generic.List(Of HighScoreAttribute)) As System.Collections.Generic.List(Of HighScoreAttribute)
        Dim highscoreAttributes As New System.Collections.Generic.List(Of HighScoreAttribute)()
        Try
            If attributes Is Nothing Then
                Return highscoreAttributes
            End If
            For Each attribute As HighScoreAttribute In attributes
                If attribute.AttributeItem.Equals("upper_garment") OrElse (attribute.AttributeItem.Equals("upper_color")) OrElse (attribute.AttributeItem.Equals("lower_garment")) OrElse (attribute.AttributeItem.Equals("lower_color")) Then
                    highscoreAttributes.Add(attribute)
                End If
            Next
        Catch ex As Exception
            Logger.WriteException(ex, System.Reflection.MethodBase.GetCurrentMethod().Name)
        End Try
        Return highscoreAttributes
    End Function


    ''' <summary>
    ''' Same retry loop as the other overload, but every attempt goes through the given client. It
    ''' uses the same thread-static counter and recurses into this overload only.
    ''' </summary>
    Public Shared Function GetFaceRegisteredFromServer(ByVal request As GetMatchingRequest, ByVal client As DefaultClientApi) As SectionFaceGetResponse
        Dim Result As SectionFaceGetResponse = Nothing
        Try
            Result = RequestAPI.GetInstance().GetMatchingFaceList(request, client)
            Dim isRetry As Boolean = False
            If Result IsNot Nothing AndAlso Result.StatusBody IsNot Nothing AndAlso Result.StatusBody.Details IsNot Nothing Then
                For Each item As ItemDetails In Result.StatusBody.Details
                    Select Case item.Code
                        Case AppConstant.ResponseCode00002
                            isRetry = True
                            Exit For
                        Case AppConstant.ResponseCode00003
                            isRetry = True
                            Exit For
                    End Select
                Next
            End If
            If isRetry = False Then
                _RetryTime = 0
                Return Result
            End If
            _RetryTime += 1
            If _RetryTime = 15 Then
                _RetryTime = 0
                Return Result
            End If
            Thread.Sleep(200)
            Return GetFaceRegisteredFromServer(request, client)
        Catch ex As Exception
            _RetryTime = 0
            Result = Nothing
            Logger.WriteException(ex, System.Reflection.MethodBase.GetCurrentMethod().Name)
        End Try
        Return Result
    End Function


    ''' <summary>
    ''' Looks up one registered plate, normally by PlateListID, and returns the first plate the
    ''' server lists, or Nothing. With a server name the AI server of that name is asked,
    ''' otherwise the current one.
    ''' </summary>
    Public Shared Function GetLicensePlateItemInformation(ByVal request As GetLicensePlateRequest, ByVal serverName As String) As LicensePlateDetailResponse
        Try
            Dim client As DefaultClientApi = Nothing
            ' Server names are compared with case-sensitive String.Equals. If no connection
            ' matches, FirstOrDefault hands Nothing to GetClientRequest. An empty serverName or a
            ' missing connection list leaves the client Nothing.
            If Not String.IsNullOrEmpty(serverName) AndAlso PluginConfigUtils.AIServerConnections IsNot Nothing Then
                client = Utilities.GetClientRequest(PluginConfigUtils.AIServerConnections.FirstOrDefault(Function(x) x.AIServer IsNot Nothing AndAlso serverName.Equals(x.AIServer.ServerName)))
            End If
            Dim result As GetLicensePlateResponse = RequestAPI.GetInstance().GetLicensePlateList(request, client)
            If result IsNot Nothing AndAlso result.ResultBody IsNot Nothing AndAlso result.ResultBody.LicensePlateList IsNot Nothing Then
                ' Only the first listed plate is returned, even if the server lists several.
                Return result.ResultBody.LicensePlateList.FirstOrDefault()
            End If
        Catch ex As Exception
            Logger.WriteException(ex, System.Reflection.MethodBase.GetCurrentMethod().Name)
        End Try
        Return Nothing
    End Function

    ''' <summary>
    ''' Returns the Boolean from RequestAPI.InitialDefaultClientAPI unchanged. There is no catch
    ''' here, so exceptions surface through the returned task.
    ''' </summary>
    Public Shared Async Function InitAIServerConnection(Optional dataConnectionSetting As AIConnectionSetting = Nothing) As Threading.Tasks.Task(Of Boolean)
        Return Await RequestAPI.InitialDefaultClientAPI(dataConnectionSetting)
    End Function

End Class
