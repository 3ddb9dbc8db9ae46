Imports Microsoft.Win32

''' <summary>The rules of the Utilities module that the update check, searches, the licence-plate
''' import, the setting files and the preferences rest on. Shares the registry values with
''' SetupTests' preferences, so the two do not run side by side.</summary>
<Collection("Process-wide state")>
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
        Assert.Equal(local, Utilities.ConvertUTCToLocalTime(Utilities.ConvertLocalToUTCTime2(local)))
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

    <Fact>
    Public Sub CsvWithoutAPlateColumnIsRefused()
        Dim picked = IO.Path.GetTempFileName()
        Try
            IO.File.WriteAllLines(picked, {"name,phone", "Ann,123"})
            Dim ok As Boolean = True
            Assert.Null(Utilities.ReadCSVImportLPR(picked, ok))
            Assert.False(ok)
        Finally
            IO.File.Delete(picked)
        End Try
    End Sub

    <Fact>
    Public Sub StoredPasswordIsReadBackOnlyWithItsSalt()
        Dim salt = Utilities.AES256PackUK(Utilities.RandomString())
        Dim stored = Utilities.AES256Encrypt("pässword 1", salt)
        Assert.NotEqual(stored, Utilities.AES256Encrypt("pässword 1", salt))
        Assert.Equal("pässword 1", Utilities.AES256Decrypt(stored, salt))
        Assert.Equal(String.Empty, Utilities.AES256Decrypt(stored, Utilities.AES256PackUK("another")))
    End Sub

    <Fact>
    Public Sub PrePlaybackTimeIsReadFromThePreferencesWithItsDefault()
        Dim saved = Utilities.VIGetRegistryValue(AppConstant.PrePlaybackTime)
        Try
            Using key = Registry.CurrentUser.CreateSubKey(Utilities.RegistryKeyPath)
                key.DeleteValue(AppConstant.PrePlaybackTime, False)
            End Using
            Assert.Equal(String.Empty, Utilities.VIGetRegistryValue(AppConstant.PrePlaybackTime))
            Assert.Equal(5, Utilities.GetPrePlaybackTime())
            Assert.True(Utilities.VISetRegistryValue(AppConstant.PrePlaybackTime, 12, ""))
            Assert.Equal("12", Utilities.VIGetRegistryValue(AppConstant.PrePlaybackTime))
            Assert.Equal(12, Utilities.GetPrePlaybackTime())
        Finally
            If String.IsNullOrEmpty(saved) Then
                Using key = Registry.CurrentUser.CreateSubKey(Utilities.RegistryKeyPath)
                    key.DeleteValue(AppConstant.PrePlaybackTime, False)
                End Using
            Else
                Utilities.VISetRegistryValue(AppConstant.PrePlaybackTime, saved, "")
            End If
        End Try
    End Sub

End Class
