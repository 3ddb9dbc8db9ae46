''' <summary>The rules of the Utilities module that the update check, searches and the licence-plate
''' import rest on.</summary>
Public Class CoreModulesTests

    <Fact>
    Public Sub UpdateCheckReportsOnlyANewerLatestVersion()
        Assert.True(Utilities.CompareVersion("1.5.1.0", "1.6.0.1"))
        Assert.True(Utilities.CompareVersion("1.9.0.0", "1.10.0.0"))
        Assert.False(Utilities.CompareVersion("1.6.0.1", "1.6.0.1"))
        Assert.False(Utilities.CompareVersion("1.6.0.1", "1.5.1.0"))
        Assert.False(Utilities.CompareVersion("1.6.0.1", Nothing))
    End Sub

    <Fact>
    Public Sub ServerTimeIsUtcAndComesBackAsTheLocalTime()
        Dim local As New Date(2026, 7, 1, 12, 30, 15, 250, DateTimeKind.Local)
        Dim server = Utilities.ConvertLocalToServerTime(local)
        Assert.Equal(local - TimeZoneInfo.Local.GetUtcOffset(local), Date.SpecifyKind(server, DateTimeKind.Unspecified))
        ' A time parsed from the server's "yyyy-MM-dd HH:mm:ss.fff" text carries no kind.
        Dim parsed = Date.ParseExact(server.ToString("yyyy-MM-dd HH:mm:ss.fff"), "yyyy-MM-dd HH:mm:ss.fff", Globalization.CultureInfo.InvariantCulture)
        Assert.Equal(local, Utilities.ConvertServerTimeToLocalTime(parsed))
    End Sub

    <Fact>
    Public Sub ViPlateExportIsImportedWithTheServerColumns()
        Dim folder = IO.Path.Combine(IO.Path.GetTempPath(), Guid.NewGuid().ToString("N"))
        IO.Directory.CreateDirectory(folder)
        Try
            Dim picked = IO.Path.Combine(folder, "plates.csv")
            IO.File.WriteAllLines(picked, {
                "License Plate,Country/State,Year,Make,Model,Color,First Name,Last Name,Threat Level",
                "ABC123,US/CA,2019,Make,Model,Red,Ann,""Lee, Jr."",1",
                "XYZ9,JP,,,,,,,"})
            Dim ok As Boolean
            Dim copy = Utilities.ReadCSVImportLPR(picked, ok)
            Assert.True(ok)
            Assert.NotEqual(picked, copy)
            Assert.Equal({"license_plate_number,country,issuing_entity,owner_first_name,owner_last_name",
                          "ABC123,US,CA,Ann,""Lee, Jr.""",
                          "XYZ9,JP,,,"}, IO.File.ReadAllLines(copy))
            Assert.Equal(IO.File.ReadAllBytes(copy), Convert.FromBase64String(Utilities.ConvertCSVtoBase64(copy)))
            IO.File.Delete(copy)
        Finally
            IO.Directory.Delete(folder, True)
        End Try
    End Sub

    ' LicensePlateListControl.ImportButton_Click sends nothing when the read is refused: a file
    ' without a plate column, or a row with an unclosed quote.
    <Fact>
    Public Sub CsvWithoutAPlateColumnOrWithAMalformedRowIsRefused()
        Dim picked = IO.Path.GetTempFileName()
        Try
            IO.File.WriteAllLines(picked, {"name,phone", "Ann,123"})
            Dim ok As Boolean = True
            Assert.Null(Utilities.ReadCSVImportLPR(picked, ok))
            Assert.False(ok)
            IO.File.WriteAllLines(picked, {"license_plate_number,country,issuing_entity,owner_first_name,owner_last_name",
                                           "L2N48322,CA,QC,John,Doe",
                                           "XYZ999,US,""NY,Ann,Lee"})
            ok = True
            Assert.Null(Utilities.ReadCSVImportLPR(picked, ok))
            Assert.False(ok)
        Finally
            IO.File.Delete(picked)
        End Try
    End Sub

End Class
