Imports System.Runtime.Serialization

''' <summary>
''' The VI event monitor's licence-plate filter (LPREventSearchViewModel) as a user preset keeps it.
''' </summary>
Public Class LicensePlateSearchTests

    ' UserPresetData's constructor builds the face preset too, whose image item is a WPF type Mono
    ' lacks; the preset here holds only the LPR part.
    Private Shared Function NewPreset() As UserPresetData
        Dim preset = CType(FormatterServices.GetUninitializedObject(GetType(UserPresetData)), UserPresetData)
        preset.LPRPreset = New LPRItemPreset()
        Return preset
    End Function

    ' A preset saved from one plate entry and one named (group or owner) entry restores both, and the
    ' search sends every plate ID, a plate counted again where it is in both.
    <Fact>
    Public Sub SavedPresetRestoresThePlateIdsOfPlateAndNamedEntries()
        Dim saved As New LPREventSearchViewModel()
        saved.LPRFilterData.Add(New FilterDataItem With {.DisplayText = "ABC123", .ValueText = "ABC123", .PlateId = 5, .Selected = True})
        Dim staff As New FilterDataItem With {.DisplayText = "Staff", .ValueText = String.Empty, .Selected = True}
        staff.PlateList.AddRange({"L2N48322", "ABC123"})
        staff.PlateIDList.AddRange({3, 5})
        saved.LPRFilterData.Add(staff)
        Dim preset = NewPreset()
        saved.AddNewPresetLPRSearch(preset)

        Dim restored As New LPREventSearchViewModel()
        restored.RestorePresetLPRSearch(preset.LPRPreset)

        Assert.Equal({5, 3, 5}, restored.GetPlateIds())
        Assert.Equal({"ABC123", "Staff"}, restored.LPRFilterData.Select(Function(f) f.DisplayText))
        Assert.True(restored.IsDisplayFilterData)
    End Sub

    ' An empty filter leaves the preset's plates as they were.
    <Fact>
    Public Sub EmptyFilterKeepsThePresetsPlates()
        Dim preset = NewPreset()
        preset.LPRPreset.LPRItems.Add(New LPRItem With {.DisplayText = "ABC123", .PlateID = "5"})

        Dim vm As New LPREventSearchViewModel()
        vm.AddNewPresetLPRSearch(preset)

        Assert.Equal("5", preset.LPRPreset.LPRItems.Single().PlateID)
    End Sub
End Class
