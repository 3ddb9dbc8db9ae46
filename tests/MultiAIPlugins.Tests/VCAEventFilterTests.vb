Imports ElviVex.PluginSDK
Imports Elvivex.LIB

''' <summary>
''' The VI VCA event search's filter, built from the cameras the VI host knows (ClientPlugin's data
''' store).
''' </summary>
<Collection("Process-wide state")>
Public Class VCAEventFilterTests

    Private Shared Function Camera(model As String, ParamArray rules As String()) As LibCamera
        Dim cam As New LibCamera With {.IPCType = New IPCType With {.Model = model}}
        For i = 0 To rules.Length - 1
            cam.CameraInfo.VCASettings.Add(New VCASetting With {.VCAName = rules(i), .VCAType = i + 1})
        Next
        Return cam
    End Function

    <Fact>
    Public Sub VCAFilterListsEachModelAndRuleOnceFromTheHostCameras()
        Dim store As New DataStore()
        store.LibCameras.AddRange({Camera("A1", "Line", "Zone"), Camera("A1", "Line"), Camera("B2"), Camera("C3", "Line")})
        ClientPlugin.SetHost(Nothing, store)

        Dim search As New VCAEventSearchViewModel()
        search.SetAnalyticRules()
        search.SetAnalyticRules()

        Assert.Equal({"A1 Line", "A1 Zone", "C3 Line"}, search.VCAFilterData.Select(Function(f) f.DisplayText))
        Dim zone = search.VCAFilterData(1)
        Assert.Equal("A1", zone.CameraModel)
        Assert.Equal("Zone", zone.EventItemName)
        Assert.Equal("2", zone.EventItemValue)
        ' A camera without VCA rules (B2) is no supported device.
        Assert.Equal({"A1", "C3"}, search.VCASupportDeviceList)
    End Sub

End Class
