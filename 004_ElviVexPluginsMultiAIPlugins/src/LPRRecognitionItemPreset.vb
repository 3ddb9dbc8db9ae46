Public Class LPRAlarmItemPreset
    Inherits PastEventFeaturePreset

    ''' <summary>
    ''' This class adds no state of its own. The override only forwards to the base, so the base
    ''' preset's cleanup still runs.
    ''' </summary>
    Protected Overrides Sub Dispose(disposing As Boolean)
        MyBase.Dispose(disposing)
    End Sub
End Class

''' <summary>
''' 酒吧：{"model": "100001", "color": "", "brand": ""}
'''    {
'''"vehicleType":
'''"Bike",
'''"vehicleBrand":"Bike","vehicleModel":"Mountain bike","vehicleColor":"Dakiblue"}]}}
''' </summary>
''' <remarks></remarks>
Public Class BagsItemPreset
    Inherits FeaturePreset

    ''' <summary>
    ''' This follows the same pattern as the other presets, with nothing extra to release.
    ''' </summary>
    Protected Overrides Sub Dispose(disposing As Boolean)
        MyBase.Dispose(disposing)
    End Sub
End Class

''' <summary>
''' 酒吧：{"model": "00002", "color": "", "brand": ""}
'''{
'''"vehicleType":"鞋",
'''"vehicleBrand":"Nike","vehicleModel":"Air Presto","vehicleColor":"白色和橙色"}]}}
''' </summary>
''' <remarks></remarks>
Public Class ShoesItemPreset
    Inherits FeaturePreset

    Protected Overrides Sub Dispose(disposing As Boolean)
        MyBase.Dispose(disposing)
    End Sub
End Class
