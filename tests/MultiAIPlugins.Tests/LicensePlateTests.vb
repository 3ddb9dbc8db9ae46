Imports System.IO
Imports System.Text
Imports Newtonsoft.Json.Linq

''' <summary>
''' The licence-plate jobs as the plate list and the LPR watchlist send them, against an AI server
''' on this machine: a listener on 127.0.0.1 that keeps the plates it is sent. RequestAPI's client
''' is shared, so tests that point it at a server of their own run in one collection, not side by side.
''' </summary>
<Collection("Process-wide state")>
Public Class LicensePlateTests
    Implements IAsyncLifetime

    Private ReadOnly _Plates As New List(Of JObject)
    Private ReadOnly _Watchlists As New List(Of JObject)
    Private _SendsCsvFile As Boolean = True
    Private ReadOnly _Server As New LocalAIServer(Function(route, json) AnswerPlatesAndMatchingLists(route, json).ToString())
    Private ReadOnly _Folder As String = Path.Combine(Path.GetTempPath(), "lpr-tests-" & Guid.NewGuid().ToString("N"))

    Public Async Function InitializeAsync() As Task Implements IAsyncLifetime.InitializeAsync
        Directory.CreateDirectory(_Folder)
        ' The plug-in's own connection path, pointed at the local listener.
        Dim connected = Await RequestAPI.InitialDefaultClientAPI(New AIConnectionSetting With {
            .IPAddress = "127.0.0.1", .HttpPort = _Server.Port.ToString(), .HttpCheck = True,
            .Username = String.Empty, .Password = String.Empty, .Version = "v1.0"})
        Assert.True(connected)
    End Function

    Public Function DisposeAsync() As Task Implements IAsyncLifetime.DisposeAsync
        _Server.Dispose()
        Directory.Delete(_Folder, True)
        Return Task.CompletedTask
    End Function

    ' LicensePlateListControl.ImportButton_Click: ReadCSVImportLPR, ConvertCSVtoBase64, then the
    ' view model's import request, which carries only the file.
    <Fact>
    Public Sub PlatesImportedFromCsvAreRegisteredOnTheServer()
        Dim csv = Path.Combine(_Folder, "plates.csv")
        File.WriteAllLines(csv, {"license_plate_number,country,issuing_entity,owner_first_name,owner_last_name",
                                 "L2N48322,CA,QC,John,Doe",
                                 "ABC123,US,NY,""Smith, Jr."",Ann"})
        Dim ok As Boolean
        Dim workingCopy = Utilities.ReadCSVImportLPR(csv, ok)
        Assert.True(ok)

        Dim result = RequestAPI.GetInstance().SetLicensePlateList(New SetLicensePlateRequest With {.LicensePlateCSVFile = Utilities.ConvertCSVtoBase64(workingCopy)})
        File.Delete(workingCopy)

        Assert.Equal("true", result.StatusBody.Status)
        Dim listed = RequestAPI.GetInstance().GetLicensePlateList(New GetLicensePlateRequest()).ResultBody.LicensePlateList
        Assert.Equal({"L2N48322", "ABC123"}, listed.Select(Function(p) p.LicensePlateNumber))
        Assert.Equal("Smith, Jr.", listed(1).OwnerFirstName)
    End Sub

    ' LicensePlateListViewModel.SaveDataChanged: a new record is added, a saved one updated by its
    ' PlateListID; DeleteLicensePlates deletes by PlateListID.
    <Fact>
    Public Sub PlateAddedEditedAndDeleted()
        Dim request As New SetLicensePlateRequest With {.LicensePlateNumber = "ABC123", .OwnerFirstName = "Ann", .GroupName = "Staff", .DeleteType = "physical"}
        Dim added = RequestAPI.GetInstance().SetLicensePlateList(request)
        Assert.Equal("true", added.StatusBody.Status)
        Dim id = added.ResultBody.PlateListID

        request.OwnerFirstName = "Anna"
        Dim updated = RequestAPI.GetInstance().UpdateLicensePlateList(request, id)
        Assert.Equal("true", updated.StatusBody.Status)
        Dim plate = RequestAPI.GetInstance().GetLicensePlateList(New GetLicensePlateRequest With {.PlateListID = id}).ResultBody.LicensePlateList.Single()
        Assert.Equal("Anna", plate.OwnerFirstName)
        Assert.Equal("Staff", plate.GroupName)

        Assert.NotNull(RequestAPI.GetInstance().DeleteLicensePlateList(id))
        Assert.Empty(RequestAPI.GetInstance().GetLicensePlateList(New GetLicensePlateRequest()).ResultBody.LicensePlateList)
        ' A second delete is refused by the server and comes back as Nothing.
        Assert.Null(RequestAPI.GetInstance().DeleteLicensePlateList(id))
    End Sub

    ' LPRWatchlistViewModel.SearchLPRWatchingListByServer: the LPR section of the matching lists.
    <Fact>
    Public Sub LprWatchlistsAreListed()
        _Watchlists.Add(New JObject From {{"matching_list_id", "w1"}, {"matching_list_name", "Staff cars"},
                                         {"matching_type", "platelist"}, {"matching_rule", "registered-plate"},
                                         {"target_group_list", New JArray("Staff")}})

        Dim response = RequestAPI.GetInstance().GetLPRWatchlist(New GetMatchingRequest(), Nothing)

        Dim item = response.ResultBody.MatchingList.Single()
        Assert.Equal("w1", item.matching_list_id)
        Assert.Equal("Staff", item.TargetGroups.Single())
        Dim sent = _Server.Requests.Single()
        Assert.Equal("POST /ai/v1.0/matchinglist/list", sent.Key)
        Assert.Equal("9999", CStr(sent.Value("srv_id")))
        Assert.NotNull(sent.Value("section_lpr"))
    End Sub

    ' ExportResultLPRCMD with parameter 3 (CSV) and 0 (PDF).
    <Fact>
    Public Sub PlateListIsExportedToCsvAndPdf()
        For i As Integer = 1 To 60
            RequestAPI.GetInstance().SetLicensePlateList(New SetLicensePlateRequest With {.LicensePlateNumber = $"PLATE{i:00}", .OwnerLastName = "Doe", .ExpireDate = "2030-01-20 10:00"})
        Next
        Dim csv = Path.Combine(_Folder, "export.csv")
        Dim pdf = Path.Combine(_Folder, "export.pdf")

        Assert.True(LicensePlateExport.ExportCSV(New GetLicensePlateRequest(), csv))
        Assert.True(LicensePlateExport.ExportPDF(New GetLicensePlateRequest(), pdf, True, True))

        Dim lines = File.ReadAllLines(csv)
        Assert.Equal(61, lines.Length)
        Assert.StartsWith("PLATE01,", lines(1))
        Assert.Equal("yes", CStr(_Server.Requests.Last(Function(r) r.Key.EndsWith("/licenseplate/list") AndAlso r.Value("get_csvfile") IsNot Nothing).Value("get_csvfile")))
        ' 60 rows do not fit one landscape page: the table goes on over three pages.
        Using document = PdfSharp.Pdf.IO.PdfReader.Open(pdf, PdfSharp.Pdf.IO.PdfDocumentOpenMode.Import)
            Assert.Equal(3, document.PageCount)
        End Using
    End Sub

    ' A server that sends no CSV file leaves no export behind.
    <Fact>
    Public Sub CsvExportFailsWhenServerSendsNoFile()
        _SendsCsvFile = False
        Dim csv = Path.Combine(_Folder, "export.csv")

        Assert.False(LicensePlateExport.ExportCSV(New GetLicensePlateRequest(), csv))
        Assert.False(File.Exists(csv))
    End Sub

    ''' <summary>
    ''' The AI server's plate-list, LPR matching-list paths, kept in memory.
    ''' </summary>
    Private Function AnswerPlatesAndMatchingLists(route As String, json As JObject) As JObject
        Dim parts = route.Split(" "c)
        Dim segments = parts(1).Split({"/"c}, StringSplitOptions.RemoveEmptyEntries).Skip(2).ToArray()
        Dim path = String.Join("/", segments)
        SyncLock _Plates
            If parts(0) = "POST" AndAlso path = "licenseplate" Then
                If json("license_plate_csvfile") IsNot Nothing Then
                    Dim rows = Encoding.UTF8.GetString(Convert.FromBase64String(CStr(json("license_plate_csvfile")))).Split({vbCrLf, vbLf}, StringSplitOptions.RemoveEmptyEntries)
                    For Each row In rows.Skip(1)
                        Dim fields = CsvFields(row)
                        AddPlate(New JObject From {{"license_plate_number", fields(0)}, {"country", fields(1)}, {"issuing_entity", fields(2)},
                                                   {"owner_first_name", fields(3)}, {"owner_last_name", fields(4)}})
                    Next
                    Return Status(True)
                End If
                Dim id = AddPlate(json)
                Dim added = Status(True)
                added("result_body") = New JObject From {{"plate_list_id", id}}
                Return added
            ElseIf parts(0) = "POST" AndAlso path = "licenseplate/list" Then
                Dim found = _Plates.Where(Function(p) json("plate_list_id") Is Nothing OrElse CStr(p("plate_list_id")) = CStr(json("plate_list_id"))).ToList()
                Dim result As New JObject From {{"license_plate_list", New JArray(found)}}
                If CStr(json("get_csvfile")) = "yes" AndAlso _SendsCsvFile Then
                    Dim csv = "license_plate_number,owner_last_name,expire_date" & vbCrLf &
                              String.Join(vbCrLf, found.Select(Function(p) $"{p("license_plate_number")},{p("owner_last_name")},{p("expire_date")}"))
                    result("license_plate_csvfile") = Convert.ToBase64String(Encoding.UTF8.GetBytes(csv))
                End If
                Dim listed = Status(True)
                listed("result_body") = result
                Return listed
            ElseIf segments.Length = 2 AndAlso segments(0) = "licenseplate" Then
                Dim plate = _Plates.FirstOrDefault(Function(p) CStr(p("plate_list_id")) = segments(1))
                If plate Is Nothing Then Return Status(False)
                If parts(0) = "DELETE" Then
                    _Plates.Remove(plate)
                Else
                    plate.Merge(json)
                End If
                Return Status(True)
            ElseIf parts(0) = "POST" AndAlso path = "matchinglist/list" AndAlso json("section_lpr") IsNot Nothing Then
                Dim listed = Status(True)
                listed("result_body") = New JObject From {{"result_count", _Watchlists.Count}, {"matching_list", New JArray(_Watchlists)}}
                Return listed
            End If
        End SyncLock
        Return Status(False)
    End Function

    Private Shared Function CsvFields(row As String) As String()
        Using parser As New Microsoft.VisualBasic.FileIO.TextFieldParser(New StringReader(row)) With {
            .TextFieldType = Microsoft.VisualBasic.FileIO.FieldType.Delimited, .Delimiters = {","}}
            Return parser.ReadFields()
        End Using
    End Function

    Private Function AddPlate(plate As JObject) As String
        Dim id = Guid.NewGuid().ToString("N")
        plate("plate_list_id") = id
        _Plates.Add(plate)
        Return id
    End Function

    Private Shared Function Status(isSuccess As Boolean) As JObject
        Return New JObject From {{"status_body", New JObject From {{"status", If(isSuccess, "true", "false")}}}}
    End Function
End Class
