' Hosts the detail window for one selected search-result thumbnail and its recorded-video player,
' and turns clicks in that window or in the player into follow-up searches or watchlist
' registrations. The constructor binds the window to the view model's DetailThumbnailSelectedItem
' and subscribes to the player's research and registration events. Every research path first calls
' ClosePlayBackWindow, which disposes the player, clears the selected item and closes the window,
' and then hands the query to the view model. Registration paths build a proposed watchlist name
' from the server's current watchlists and open a registration dialog only if one is not already
' showing.
Imports System.ComponentModel
Imports System.Windows
Imports System.Windows.Controls
Imports ElviVex.Plugins.MultiAIPlugins.BaseThumbnail

''' <summary>
''' Interaction logic for ThumbnailDetailControl.xaml
''' </summary>
Partial Public Class ThumbnailDetailControl
    Implements IDisposable

    ''' <summary>
    ''' Win32 call used by Dispose; passing -1 for both sizes asks Windows to trim the current
    ''' process's working set.
    ''' </summary>
    Private Declare Function SetProcessWorkingSetSize Lib "kernel32.dll" (ByVal hProcess As IntPtr, ByVal dwMinimumWorkingSetSize As IntPtr, ByVal dwMaximumWorkingSetSize As IntPtr) As Integer
    ''' <summary>
    ''' Raised with False after the close button has already shut the playback window.
    ''' </summary>
    Public Event OnHandleCloseThumbnailDetailButton(ByVal selectOtherThubmnail As Boolean)
    Public _ViewModel As RecordingSearchViewModel
    Public _VideoController As ASM300VideoPlayer

    Public Const WIDTH_OF_WINDOW As Double = 922

    Public Sub New()

        ' This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.

    End Sub

    ''' <summary>
    ''' Precondition: ResultSearch.DetailThumbnailSelectedItem must be non-null, because its
    ''' registration flags are read directly below. That item becomes the DataContext, and
    ''' ClosePlayBackWindow later relies on it still being set to decide whether to close the
    ''' window.
    ''' </summary>
    Public Sub New(recordingSearchViewModel As RecordingSearchViewModel, videoPlayer As ASM300VideoPlayer)

        ' This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.
        Me._ViewModel = recordingSearchViewModel
        Me._VideoController = videoPlayer
        Me.DataContext = recordingSearchViewModel.ResultSearch.DetailThumbnailSelectedItem

        ' The player's research and registration options follow whether the selected thumbnail is
        ' already registered as a face, person or vehicle.
        Me._VideoController.EnableResearchObjectWhenVideoPaused = True
        Me._VideoController.EnableFaceRegistration = recordingSearchViewModel.ResultSearch.DetailThumbnailSelectedItem.IsFaceRegistered
        Me._VideoController.EnablePeopleRegistration = recordingSearchViewModel.ResultSearch.DetailThumbnailSelectedItem.IsPeopleRegistered
        Me._VideoController.EnableVehicleRegistration = recordingSearchViewModel.ResultSearch.DetailThumbnailSelectedItem.IsVehicleRegistered

        ' Each player event maps to a handler below. The two registration handlers share names
        ' with button handlers further down and are told apart by their parameter lists.
        AddHandler Me._VideoController.OnResearchFaceFromPlaybackVideo, AddressOf ResearchFaceFromPlaybackVideo
        AddHandler Me._VideoController.OnResearchPeopleLessFalseResultFromPlaybackVideo, AddressOf ResearchPeopleLessFalseResultFromPlaybackVideo
        AddHandler Me._VideoController.OnResearchPeopleLessMissingResultFromPlaybackVideo, AddressOf ResearchPeopleLessMissingResultFromPlaybackVideo
        AddHandler Me._VideoController.OnResearchVehicleFromPlaybackVideo, AddressOf ResearchVehicleFromPlaybackVideo
        AddHandler Me._VideoController.OnOpenFaceRegistrationWindow, AddressOf OpenFaceRegistrationWindow
        AddHandler Me._VideoController.OnOpenPeopleRegistrationWindow, AddressOf OpenPeopleRegistrationWindow
        AddHandler Me._VideoController.OnOpenVehicleRegistrationWindow, AddressOf OpenVehicleRegistrationWindow

    End Sub

    ''' <summary>
    ''' The window closes before the search runs, so the view model starts the new search with no
    ''' detail item selected.
    ''' </summary>
    Private Sub ResearchFaceFromPlaybackVideo(faceParam As FaceParam)
        Me.ClosePlayBackWindow()
        Me._ViewModel.ResearchFace(faceParam)
    End Sub

    ''' <summary>
    ''' An empty or null attribute list is ignored and leaves the window open. The False flag passed
    ''' to ResearchPeople is the inverse of the one in the missing-result handler below.
    ''' </summary>
    Private Sub ResearchPeopleLessFalseResultFromPlaybackVideo(attributes As List(Of HighScoreAttribute))
        If attributes IsNot Nothing AndAlso attributes.Count > 0 Then
            Me.ClosePlayBackWindow()
            Me._ViewModel.ResearchPeople(attributes, Constants.SystemType.People, False, "")
        End If
    End Sub

    ''' <summary>
    ''' Same as the false-result handler except the flag passed to ResearchPeople is True.
    ''' ResearchPeopleByOption maps its second option to the same True value.
    ''' </summary>
    Private Sub ResearchPeopleLessMissingResultFromPlaybackVideo(attributes As List(Of HighScoreAttribute))
        If attributes IsNot Nothing AndAlso attributes.Count > 0 Then
            Me.ClosePlayBackWindow()
            Me._ViewModel.ResearchPeople(attributes, Constants.SystemType.People, True, "")
        End If
    End Sub

    ''' <summary>
    ''' Playback-driven vehicle search passes an empty day/night value, whereas VehicleSearch_Click
    ''' passes the thumbnail's Daynight.
    ''' </summary>
    Private Sub ResearchVehicleFromPlaybackVideo(attributes As List(Of HighScoreAttribute))
        If attributes IsNot Nothing AndAlso attributes.Count > 0 Then
            Me.ClosePlayBackWindow()
            Me._ViewModel.ResearchVehicle(attributes, Constants.SystemType.Vehicle, "")
        End If
    End Sub

    ''' <summary>
    ''' Called by the player with the face image it chose. If CameraInfo is missing, channelNumber
    ''' keeps its default of 0. Nothing opens if no item is selected or a face registration window
    ''' is already active. Any exception is logged rather than thrown back into the player.
    ''' </summary>
    Private Sub OpenFaceRegistrationWindow(ByVal base64ThumbnailSelected As String)
        Dim realBaseThumbnail As BaseThumbnail
        Dim channelNumber As Integer
        Try
            realBaseThumbnail = Me._ViewModel.ResultSearch.DetailThumbnailSelectedItem
            If realBaseThumbnail IsNot Nothing Then
                If realBaseThumbnail.CameraInfo IsNot Nothing Then
                    channelNumber = realBaseThumbnail.CameraInfo.NXRChannel
                End If
                If Utilities.IsWindowActivated(Of OSDFaceRegistrationWindow)() = False Then
                    Dim window As OSDFaceRegistrationWindow = New OSDFaceRegistrationWindow(channelNumber, base64ThumbnailSelected)
                    Utilities.OpenSubWindowDialog(window)
                    ' The window is disposed once OpenSubWindowDialog returns.
                    window.Dispose()
                End If
            End If
        Catch ex As Exception
            Logger.WriteException(ex, System.Reflection.MethodBase.GetCurrentMethod().Name)
        End Try
    End Sub

    ''' <summary>
    ''' Called by the player. It asks the server for the current people watchlists to propose a name
    ''' for the new list, then opens the registration control in people mode with every camera and
    ''' the "color" day/night value.
    ''' </summary>
    Private Sub OpenPeopleRegistrationWindow(ByVal base64ThumbnailSelected As String, ByVal attributes As List(Of HighScoreAttribute))
        Try
            If attributes Is Nothing OrElse attributes.Count < 1 Then
                Return
            End If
            Dim currentWatchlistName As String
            Dim existGroupNumber As Integer
            Dim msg As MessageBoxUI
            Dim watchlistItemStr As String
            Dim window As RegistrationWatchlistControl
            Dim req As GetMatchingRequest
            Dim resp As SectionPeopleGetResponse

            req = New GetMatchingRequest()
            ' Fallback name with suffix 01, kept whenever the server reply fails any of the checks
            ' below.
            currentWatchlistName = String.Format("{0} 01",
                        My.Resources.SuspiciousPeopleWatchlistName)
            resp = RequestAPI.GetInstance.GetPeopleWatchlist(req)

            ' The whole OrElse chain negated with "= False" means this branch runs only when resp,
            ' its status body and its matching list are all present and the status text equals
            ' "true".
            If (resp Is Nothing OrElse resp.StatusBody Is Nothing OrElse "true".Equals(resp.StatusBody.Status) = False OrElse resp.ResultBody.MatchingList Is Nothing) = False Then
                'if at least one watch list exists
                If resp.ResultBody.ResultCount > 11 Then
                    ' At 12 or more existing lists the user gets the limit message and no
                    ' registration window opens; for example, a ResultCount of 12 stops here and
                    ' 11 goes on.
                    watchlistItemStr = My.Resources.PeopleWatchlistItemExceedMessage

                    msg = New MessageBoxUI(watchlistItemStr, My.Resources.PeopleWatchlistSetupTitle(), Constants.MessageLayoutType.OKLayout, Nothing, True)
                    Utilities.ShowMessageBox(msg, False, True, 1.0)
                    Return
                End If
                ' The suffix is the next index padded to two digits, for example ResultCount 3
                ' gives "04" and ResultCount 11 gives "12". This name is only used to count how
                ' many existing lists already contain it.
                currentWatchlistName = String.Format("{0} {1}",
                        My.Resources.SuspiciousPeopleWatchlistName, (resp.ResultBody.ResultCount + 1).ToString().PadLeft(2, "0"))
                existGroupNumber = resp.ResultBody.MatchingList.Where(Function(m) m.MatchingListName.Contains(currentWatchlistName)).Count()
                ' The final proposed name comes from the helper, given the number of lists
                ' returned and the number of lists matching the candidate.
                currentWatchlistName = Utilities.GeneratePeopleWatchlistName(resp.ResultBody.MatchingList.Count, existGroupNumber)
            End If
            If Utilities.IsWindowActivated(Of RegistrationWatchlistControl)() = False Then
                window = New RegistrationWatchlistControl(Constants.ControlParmeterType.PeopleWatchlist, currentWatchlistName,
                    _ViewModel.CameraServerItem.CameraInfoList.ToList(), base64ThumbnailSelected,
                    attributes, "color")
                Utilities.OpenSubWindowDialog(window)
                window.Dispose()
            End If
        Catch ex As Exception
            Logger.WriteException(ex, System.Reflection.MethodBase.GetCurrentMethod().Name)
        End Try
    End Sub

    ''' <summary>
    ''' Vehicle counterpart of the people registration handler. It uses the vehicle watchlist
    ''' request, vehicle resources and the VehicleWatchlist control mode, with the same limit of 12
    ''' and the same naming steps.
    ''' </summary>
    Private Sub OpenVehicleRegistrationWindow(ByVal base64ThumbnailSelected As String, ByVal attributes As List(Of HighScoreAttribute))
        Try
            If attributes Is Nothing OrElse attributes.Count < 1 Then
                Return
            End If
            Dim currentWatchlistName As String
            Dim existGroupNumber As Integer
            Dim req As GetMatchingRequest
            Dim resp As SectionVehicleGetResponse
            Dim msg As MessageBoxUI
            Dim watchlistItemStr As String
            Dim window As RegistrationWatchlistControl

            req = New GetMatchingRequest()
            currentWatchlistName = String.Format("{0} 01",
                        My.Resources.SuspiciousVehicleWatchlistName)
            resp = RequestAPI.GetInstance.GetVehicleWatchlist(req)

            If (resp Is Nothing OrElse resp.StatusBody Is Nothing OrElse "true".Equals(resp.StatusBody.Status) = False OrElse resp.ResultBody.MatchingList Is Nothing) = False Then
                'if at least one watch list exists
                If resp.ResultBody.ResultCount > 11 Then
                    ' The same limit-message resource as the people path is used here, under the
                    ' vehicle setup title.
                    watchlistItemStr = My.Resources.PeopleWatchlistItemExceedMessage

                    msg = New MessageBoxUI(watchlistItemStr, My.Resources.VehicleWatchlistSetupTitle(), Constants.MessageLayoutType.OKLayout, Nothing, True)
                    Utilities.ShowMessageBox(msg, False, True, 1.0)
                    Return
                End If
                currentWatchlistName = String.Format("{0} {1}",
                        My.Resources.SuspiciousVehicleWatchlistName, (resp.ResultBody.ResultCount + 1).ToString().PadLeft(2, "0"))
                existGroupNumber = resp.ResultBody.MatchingList.Where(Function(m) m.MatchingListName.Contains(currentWatchlistName)).Count()
                currentWatchlistName = Utilities.GenerateVehicleWatchlistName(resp.ResultBody.MatchingList.Count, existGroupNumber)
            End If

            ' The player path has no thumbnail response to take Daynight from, so "color" is
            ' passed, as in the people path.
            Dim thumbnailDaynight As String = "color"
            If Utilities.IsWindowActivated(Of RegistrationWatchlistControl)() = False Then
                window = New RegistrationWatchlistControl(Constants.ControlParmeterType.VehicleWatchlist, currentWatchlistName,
                    _ViewModel.CameraServerItem.CameraInfoList.ToList(), base64ThumbnailSelected,
                    attributes, thumbnailDaynight)
                Utilities.OpenSubWindowDialog(window)
                window.Dispose()
            End If
        Catch ex As Exception
            Logger.WriteException(ex, System.Reflection.MethodBase.GetCurrentMethod().Name)
        End Try
    End Sub

    ''' <summary>
    ''' ClosePlayBackWindow calls Close again. It clears DetailThumbnailSelectedItem before closing,
    ''' so when that Close raises Closing again the re-entered call skips the close block and does
    ''' not recurse.
    ''' </summary>
    Private Sub Window_Closing(sender As Object, e As CancelEventArgs)
        Try
            Me.ClosePlayBackWindow()
        Catch ex As Exception
            Logger.WriteException(ex, System.Reflection.MethodBase.GetCurrentMethod().Name)
        End Try
    End Sub

    ''' <summary>
    ''' Used by every research path, the close button and the Closing event. The player is disposed
    ''' on each call, even when the item was already cleared. The close block needs a selected item,
    ''' so only the first call per window closes it.
    ''' </summary>
    Public Sub ClosePlayBackWindow()
        Me._VideoController.Dispose()

        If Me._ViewModel.ResultSearch.DetailThumbnailSelectedItem IsNot Nothing Then
            Me._ViewModel.ResultSearch.DetailThumbnailSelectedItem.IsSelected = False
            Me._ViewModel.ResultSearch.DetailThumbnailSelectedItem.ClosePlaybackDetailThumbnailItem()
            Me._ViewModel.ResultSearch.DetailThumbnailSelectedItem.IsOpened = False
            Me._ViewModel.ResultSearch.DetailThumbnailSelectedItem = Nothing

            ' CloseWindow, Dispose and Close run in sequence. Dispose(True) forces a garbage
            ' collection and trims the working set before Close returns.
            SystemCommands.CloseWindow(Me)
            Me.Dispose(True)
            Me.Close()
        End If
    End Sub

    Private Sub CloseDetailThumbnailButton_Click(ByVal sender As Object, ByVal e As RoutedEventArgs)
        Me.ClosePlayBackWindow()
        RaiseEvent OnHandleCloseThumbnailDetailButton(False)
    End Sub

    ''' <summary>
    ''' Button handler, distinct from the player-event overload above by signature. It passes the
    ''' player and the whole selected item to the dialog instead of a base64 image, and does not
    ''' dispose the dialog afterwards.
    ''' </summary>
    Private Sub OpenFaceRegistrationWindow(ByVal sender As System.Object, ByVal e As RoutedEventArgs)
        Dim channelNumber As Integer
        Try
            Dim detailThumbnailSelectedItem = Me._ViewModel.ResultSearch.DetailThumbnailSelectedItem

            If detailThumbnailSelectedItem IsNot Nothing Then
                If detailThumbnailSelectedItem.IsFaceThumbnail() Then
                    ' For face thumbnails the first recommended size's DetectPixelWidth is stored
                    ' in the shared Utilities.DetectPixelWidth, and for people thumbnails
                    ' FaceWidthStr is stored there. Any other thumbnail type leaves the previous
                    ' value in place.
                    Utilities.DetectPixelWidth = detailThumbnailSelectedItem.ThumbnailResponseData.ResultBody.RecommendedSize(0).DetectPixelWidth
                ElseIf detailThumbnailSelectedItem.IsPeopleThumbnail() Then
                    Utilities.DetectPixelWidth = detailThumbnailSelectedItem.FaceWidthStr
                End If
                If Me._ViewModel.ResultSearch.DetailThumbnailSelectedItem.CameraInfo IsNot Nothing Then
                    channelNumber = Me._ViewModel.ResultSearch.DetailThumbnailSelectedItem.CameraInfo.NXRChannel
                End If
                If Utilities.IsWindowActivated(Of OSDFaceRegistrationWindow)() = False Then
                    Utilities.OpenSubWindowDialog(New OSDFaceRegistrationWindow(Me._VideoController, channelNumber, Me._ViewModel.ResultSearch.DetailThumbnailSelectedItem))
                End If

            End If
        Catch ex As Exception
            Logger.WriteException(ex, System.Reflection.MethodBase.GetCurrentMethod().Name)
        End Try
    End Sub
    ''' <summary>
    ''' Button handler taking the thumbnail from the button's DataContext, not from the selected
    ''' item. The watchlist lookup and naming match the player-driven vehicle path, but the
    ''' thumbnail's own image, attributes and Daynight are sent instead of "color".
    ''' </summary>
    Private Sub OpenVehicleRegistrationWindow(ByVal sender As System.Object, ByVal e As RoutedEventArgs)
        Dim btn As Button
        Dim peopleStnumbail As BaseThumbnail
        Try
            ' DirectCast throws if the sender is not a Button; the Catch below logs that and
            ' nothing opens.
            btn = DirectCast(sender, Button)
            If btn Is Nothing = False Then
                peopleStnumbail = btn.DataContext
                If peopleStnumbail Is Nothing = False Then
                    Dim currentWatchlistName As String
                    Dim existGroupNumber As Integer
                    Dim req As GetMatchingRequest
                    Dim resp As SectionVehicleGetResponse
                    Dim msg As MessageBoxUI
                    Dim watchlistItemStr As String
                    Dim window As RegistrationWatchlistControl
                    Dim daynightInfo As String


                    req = New GetMatchingRequest()
                    currentWatchlistName = String.Format("{0} 01",
                        My.Resources.SuspiciousVehicleWatchlistName)
                    resp = RequestAPI.GetInstance.GetVehicleWatchlist(req)

                    If (resp Is Nothing OrElse resp.StatusBody Is Nothing OrElse "true".Equals(resp.StatusBody.Status) = False OrElse resp.ResultBody.MatchingList Is Nothing) = False Then
                        'if at least one watch list exists
                        If resp.ResultBody.ResultCount > 11 Then
                            watchlistItemStr = My.Resources.PeopleWatchlistItemExceedMessage

                            msg = New MessageBoxUI(watchlistItemStr, My.Resources.VehicleWatchlistSetupTitle(), Constants.MessageLayoutType.OKLayout, Nothing, True)
                            Utilities.ShowMessageBox(msg, False, True, 1.0)
                            ' Return inside Try leaves the handler with no dialog opened.
                            Return
                        End If
                        currentWatchlistName = String.Format("{0} {1}",
                        My.Resources.SuspiciousVehicleWatchlistName, (resp.ResultBody.ResultCount + 1).ToString().PadLeft(2, "0"))
                        existGroupNumber = resp.ResultBody.MatchingList.Where(Function(m) m.MatchingListName.Contains(currentWatchlistName)).Count()
                        currentWatchlistName = Utilities.GenerateVehicleWatchlistName(resp.ResultBody.MatchingList.Count, existGroupNumber)
                    End If

                    daynightInfo = peopleStnumbail.ThumbnailResponseData.ResultBody.Daynight
                    If Utilities.IsWindowActivated(Of RegistrationWatchlistControl)() = False Then
                        window = New RegistrationWatchlistControl(Constants.ControlParmeterType.VehicleWatchlist,
                                                                  currentWatchlistName,
                                                                  _ViewModel.CameraServerItem.CameraInfoList.ToList(),
                                                                  peopleStnumbail.ThumbnailBase64,
                                                                  peopleStnumbail.Attributes,
                                                                  daynightInfo)
                        Utilities.OpenSubWindowDialog(window)
                        window.Dispose()
                    End If
                End If
            End If
        Catch ex As Exception
            Logger.WriteException(ex, System.Reflection.MethodBase.GetCurrentMethod().Name)
        End Try
    End Sub
    ''' <summary>
    ''' DataContext is read before the window is closed, so the local reference survives even though
    ''' ClosePlayBackWindow clears the selected item.
    ''' </summary>
    Private Sub ResearchFaceButton_Click(ByVal sender As System.Object, ByVal e As RoutedEventArgs)
        Try
            Dim btn As Button = DirectCast(sender, Button)

            If btn Is Nothing = False Then
                Dim thumbnail As BaseThumbnail = btn.DataContext
                Me.ClosePlayBackWindow()
                If thumbnail Is Nothing = False Then
                    ' Builds an image search rather than a watchlist-id search, using the
                    ' thumbnail's base64 image and face coordinate strings. Similarity starts
                    ' empty.
                    Dim faceParam As FaceParam = New FaceParam() With {.Similarity = String.Empty}
                    faceParam.FaceMatchingItem1.IsSearchByImage = True
                    faceParam.FaceMatchingItem1.IsSearchByMachingListId = False
                    faceParam.FaceMatchingItem1.FaceCoordinatX = thumbnail.FaceCoordinateXStr
                    faceParam.FaceMatchingItem1.FaceCoordinatY = thumbnail.FaceCoordinateYStr
                    faceParam.FaceMatchingItem1.Base64FaceImageItem = thumbnail.ThumbnailBase64
                    Me._ViewModel.ResearchFace(faceParam)
                End If
            End If
        Catch ex As Exception
            Logger.WriteException(ex, System.Reflection.MethodBase.GetCurrentMethod().Name)
        End Try
    End Sub

    ''' <summary>
    ''' People version of the vehicle button handler. It uses the people watchlist request, the
    ''' people title and GeneratePeopleWatchlistName, with the same limit of 12 and the same
    ''' fallback name ending in 01.
    ''' </summary>
    Private Sub RegistrationPeopleButton_Click(ByVal sender As System.Object, ByVal e As RoutedEventArgs)
        Dim btn As Button
        Dim peopleStnumbail As BaseThumbnail
        Try
            btn = DirectCast(sender, Button)
            If btn Is Nothing = False Then
                peopleStnumbail = btn.DataContext
                If peopleStnumbail Is Nothing = False Then
                    Dim currentWatchlistName As String
                    Dim existGroupNumber As Integer
                    Dim req As GetMatchingRequest
                    Dim resp As SectionPeopleGetResponse
                    Dim msg As MessageBoxUI
                    Dim watchlistItemStr As String
                    Dim window As RegistrationWatchlistControl
                    Dim daynightInfo As String

                    req = New GetMatchingRequest()
                    currentWatchlistName = String.Format("{0} 01",
                        My.Resources.SuspiciousPeopleWatchlistName)
                    resp = RequestAPI.GetInstance.GetPeopleWatchlist(req)

                    If (resp Is Nothing OrElse resp.StatusBody Is Nothing OrElse "true".Equals(resp.StatusBody.Status) = False OrElse resp.ResultBody.MatchingList Is Nothing) = False Then
                        'if at least one watch list exists
                        If resp.ResultBody.ResultCount > 11 Then
                            watchlistItemStr = My.Resources.PeopleWatchlistItemExceedMessage

                            msg = New MessageBoxUI(watchlistItemStr, My.Resources.PeopleWatchlistSetupTitle(), Constants.MessageLayoutType.OKLayout, Nothing, True)
                            Utilities.ShowMessageBox(msg, False, True, 1.0)
                            Return
                        End If
                        currentWatchlistName = String.Format("{0} {1}",
                        My.Resources.SuspiciousPeopleWatchlistName, (resp.ResultBody.ResultCount + 1).ToString().PadLeft(2, "0"))
                        existGroupNumber = resp.ResultBody.MatchingList.Where(Function(m) m.MatchingListName.Contains(currentWatchlistName)).Count()
                        currentWatchlistName = Utilities.GeneratePeopleWatchlistName(resp.ResultBody.MatchingList.Count, existGroupNumber)
                    End If
                    daynightInfo = peopleStnumbail.ThumbnailResponseData.ResultBody.Daynight
                    If Utilities.IsWindowActivated(Of RegistrationWatchlistControl)() = False Then
                        window = New RegistrationWatchlistControl(Constants.ControlParmeterType.PeopleWatchlist,
                                                                  currentWatchlistName,
                                                                  _ViewModel.CameraServerItem.CameraInfoList.ToList(),
                                                                  peopleStnumbail.ThumbnailBase64,
                                                                  peopleStnumbail.Attributes,
                                                                  daynightInfo)
                        Utilities.OpenSubWindowDialog(window)
                        window.Dispose()
                    End If
                End If
            End If
        Catch ex As Exception
            Logger.WriteException(ex, System.Reflection.MethodBase.GetCurrentMethod().Name)
        End Try
    End Sub
    ''' <summary>
    ''' Starts no search and leaves the window open. It only sets IsOpenResearchPopup on the
    ''' selected item, after checking that the view model, result and item are all present.
    ''' </summary>
    Private Sub ResearchPeopleButton_Click(ByVal sender As System.Object, ByVal e As RoutedEventArgs)
        Try
            If Me._ViewModel IsNot Nothing AndAlso Me._ViewModel.ResultSearch IsNot Nothing AndAlso Me._ViewModel.ResultSearch.DetailThumbnailSelectedItem IsNot Nothing Then
                Me._ViewModel.ResultSearch.DetailThumbnailSelectedItem.IsOpenResearchPopup = True
            End If
        Catch ex As Exception
            Logger.WriteException(ex, System.Reflection.MethodBase.GetCurrentMethod().Name)
        End Try
    End Sub
    ''' <summary>
    ''' The window closes as soon as the sender is a Button, before the thumbnail is checked. A null
    ''' DataContext therefore closes the window without starting a search.
    ''' </summary>
    Private Sub VehicleSearch_Click(ByVal sender As System.Object, ByVal e As RoutedEventArgs)
        Try
            Dim btn As Button = DirectCast(sender, Button)

            If btn Is Nothing = False Then
                Me.ClosePlayBackWindow()
                Dim thumbnail As BaseThumbnail = btn.DataContext
                If thumbnail Is Nothing = False Then
                    Dim daynightInfo As String = thumbnail.ThumbnailResponseData.ResultBody.Daynight
                    Me._ViewModel.ResearchVehicle(thumbnail.Attributes, Constants.SystemType.Vehicle, daynightInfo)
                End If
            End If
        Catch ex As Exception
            Logger.WriteException(ex, System.Reflection.MethodBase.GetCurrentMethod().Name)
        End Try
    End Sub

    ''' <summary>
    ''' GetType() Is GetType(PeopleThumbnail) matches the exact type only, so a subclass of
    ''' PeopleThumbnail is skipped. A null DataContext throws here and is logged. Option 1 runs the
    ''' default people research.
    ''' </summary>
    Private Sub ResearchPeopleOption1_Click(ByVal sender As System.Object, ByVal e As RoutedEventArgs)
        Try
            If DirectCast(sender, Button).DataContext.GetType() Is GetType(PeopleThumbnail) Then
                Dim thumbnail As PeopleThumbnail = DirectCast(sender, Button).DataContext
                If thumbnail IsNot Nothing Then
                    Me.ResearchPeopleByOption(thumbnail)
                End If
            End If
        Catch ex As Exception
            Logger.WriteException(ex, System.Reflection.MethodBase.GetCurrentMethod().Name)
        End Try
    End Sub

    ''' <summary>
    ''' Option 2 asks ResearchPeopleByOption for the non-default path, which filters the attributes
    ''' and sets the missing-result flag.
    ''' </summary>
    Private Sub ResearchPeopleOption2_Click(ByVal sender As System.Object, ByVal e As RoutedEventArgs)
        Try
            If DirectCast(sender, Button).DataContext.GetType() Is GetType(PeopleThumbnail) Then
                Dim thumbnail As PeopleThumbnail = DirectCast(sender, Button).DataContext
                If thumbnail IsNot Nothing Then
                    Me.ResearchPeopleByOption(thumbnail, False)
                End If
            End If
        Catch ex As Exception
            Logger.WriteException(ex, System.Reflection.MethodBase.GetCurrentMethod().Name)
        End Try
    End Sub

    ''' <summary>
    ''' With the default flag the thumbnail's attributes go through unchanged and the missing-result
    ''' flag is False. Otherwise they are reduced by
    ''' ResponseWrapper.GetAttributesSimilarLessMissResult and the flag is True. In both cases the
    ''' window closes first and the thumbnail's Daynight goes with the search.
    ''' </summary>
    Private Sub ResearchPeopleByOption(ByVal peopleThumbnail As PeopleThumbnail, Optional ByVal isDefaultResearch As Boolean = True)
        Dim peopleAttributes = New List(Of HighScoreAttribute)
        If isDefaultResearch Then
            peopleAttributes = peopleThumbnail.Attributes
        Else
            peopleAttributes = ResponseWrapper.GetAttributesSimilarLessMissResult(peopleThumbnail.Attributes)
        End If
        Me.ClosePlayBackWindow()
        Dim isSimilarLessWithMissingResult As Boolean = Not isDefaultResearch
        Me._ViewModel.ResearchPeople(peopleAttributes, Constants.SystemType.People, isSimilarLessWithMissingResult, peopleThumbnail.ThumbnailResponseData.ResultBody.Daynight)
    End Sub

    ''' <summary>
    ''' The window is closed whenever the DataContext is a PeopleThumbnail, but the face search
    ''' starts only if IsAllowResearchFaceOption is set.
    ''' </summary>
    Private Sub ResearchFaceOption_Click(ByVal sender As System.Object, ByVal e As RoutedEventArgs)
        Try
            If DirectCast(sender, Button).DataContext.GetType() Is GetType(PeopleThumbnail) Then
                Dim thumbnail As PeopleThumbnail = DirectCast(sender, Button).DataContext

                If thumbnail Is Nothing = False Then
                    Me.ClosePlayBackWindow()
                    If thumbnail.IsAllowResearchFaceOption Then
                        Dim faceParam As FaceParam = New FaceParam() With {.Similarity = String.Empty}
                        faceParam.FaceMatchingItem1.IsSearchByImage = True
                        faceParam.FaceMatchingItem1.IsSearchByMachingListId = False
                        ' Instead of the whole thumbnail, the image passed is the result of
                        ' CropFaceImage applied to the thumbnail using its upper-body box (X, Y,
                        ' width, height).
                        faceParam.FaceMatchingItem1.Base64FaceImageItem = Utilities.CropFaceImage(thumbnail.ThumbnailBase64, thumbnail.UpperbodyCoordinateX, thumbnail.UpperbodyCoordinateY, thumbnail.UpperbodyWidth, thumbnail.UpperbodyHeight)
                        Me._ViewModel.ResearchFace(faceParam)
                    End If
                End If
            End If
        Catch ex As Exception
            Logger.WriteException(ex, System.Reflection.MethodBase.GetCurrentMethod().Name)
        End Try
    End Sub

    Private Sub WindowBar_MouseDown(sender As Object, e As System.Windows.Input.MouseButtonEventArgs)
        ' Only a single click starts dragging; a double click on the bar does not call DragMove.
        If e.ClickCount = 1 Then
            Me.DragMove()
        End If
    End Sub

    ''' <summary>
    ''' Set after the first Dispose call, so the forced collection and working-set trim run at most
    ''' once per window. A first call with False also sets it and skips both.
    ''' </summary>
    Private _Disposing As Boolean = False
    Public Overloads Sub Dispose(ByVal dispose As Boolean)
        If _Disposing = False Then
            If dispose Then
                ' Waiting for pending finalizers after the collection lets the working-set trim
                ' below run once finalized objects are gone.
                GC.Collect()
                GC.WaitForPendingFinalizers()
                SetProcessWorkingSetSize(Process.GetCurrentProcess().Handle, -1, -1)
            End If

            _Disposing = True
        End If
    End Sub

    ''' <summary>
    ''' Both IDisposable.Dispose and ClosePlayBackWindow route here with True.
    ''' </summary>
    Public Overloads Sub Dispose() Implements IDisposable.Dispose
        Dispose(True)
    End Sub


    ''' <summary>
    ''' On every resize the hosted player is told to recompute its layout. If VideoPlaybackControl
    ''' holds something other than an ASM300VideoPlayer, DirectCast throws and the error is only
    ''' logged.
    ''' </summary>
    Private Sub Window_SizeChanged(sender As Object, e As System.Windows.SizeChangedEventArgs)
        Try
            Dim scale As Double = 1.0
            Dim newHeight As Double = Me.ActualHeight
            Plugin.PluginSDK.GetDisplayMagnification(scale)
            Dim videoUserControl As ASM300VideoPlayer = DirectCast(Me.VideoPlaybackControl.Content, ASM300VideoPlayer)
            If videoUserControl IsNot Nothing Then
                videoUserControl.CallChangeSizeEvent()
            End If
        Catch ex As Exception
            Logger.WriteException(ex, System.Reflection.MethodBase.GetCurrentMethod().Name)
        End Try

    End Sub
End Class
