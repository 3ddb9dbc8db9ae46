' Builds a lookup from a feature name and a state to the icon for it, and returns icons by those
' two strings. The state is "" for the enabled icon and "disable" for the disabled one. Vehicle
' types also have a "selected" state. Every icon is converted from an embedded resource bitmap
' through BaseViewModel.BitmapToImageSourceResize while the constructor runs, so all conversion
' cost falls on construction. Callers reach the shared instance through GetInstance and then ask
' GetFeatureImage for an icon.
Imports System.Windows.Media

Public Class FilterFeatureUtils
    ''' <summary>
    ''' Created eagerly when the class is first used, so GetInstance's Nothing branch does not run
    ''' in the code shown. The constructor is public, so other instances, each with its own
    ''' dictionary, can also exist.
    ''' </summary>
    Private Shared _Instance As FilterFeatureUtils = New FilterFeatureUtils
    ''' <summary>
    ''' Keys are FeatureKey(Key1, Key2) pairs. GetFeatureImage scans the entries and compares the
    ''' two strings directly, so lookups do not depend on how FeatureKey defines equality or
    ''' hashing.
    ''' </summary>
    Public Property FeatureDict As Dictionary(Of FeatureKey, ImageSource)

    Public Shared Function GetInstance() As FilterFeatureUtils
        If _Instance Is Nothing Then
            _Instance = New FilterFeatureUtils()
        End If
        Return _Instance
    End Function

    ''' <summary>
    ''' FeatureDict is always Nothing when a new instance starts, so the check passes and the table
    ''' is filled once per instance.
    ''' </summary>
    Public Sub New()
        If FeatureDict Is Nothing Then
            FeatureDict = New Dictionary(Of FeatureKey, ImageSource)
            ' Each person feature (hair, sleeves, bottoms, mask) gets two entries: "disable" and
            ' the enabled "" state.
            FeatureDict.Add(New FeatureKey("long-hair", "disable"), BaseViewModel.BitmapToImageSourceResize(My.Resources.hair_long_type_disable))
            FeatureDict.Add(New FeatureKey("long-hair", ""), BaseViewModel.BitmapToImageSourceResize(My.Resources.hair_long_type_enable))
            FeatureDict.Add(New FeatureKey("short-hair", "disable"), BaseViewModel.BitmapToImageSourceResize(My.Resources.hair_short_type_disable))
            FeatureDict.Add(New FeatureKey("short-hair", ""), BaseViewModel.BitmapToImageSourceResize(My.Resources.hair_short_type_enable))
            FeatureDict.Add(New FeatureKey("hat", "disable"), BaseViewModel.BitmapToImageSourceResize(My.Resources.hair_hat_type_disable))
            FeatureDict.Add(New FeatureKey("hat", ""), BaseViewModel.BitmapToImageSourceResize(My.Resources.hair_hat_type_enable))

            FeatureDict.Add(New FeatureKey("long-sleeves", "disable"), BaseViewModel.BitmapToImageSourceResize(My.Resources.tops_long_type_disable))
            FeatureDict.Add(New FeatureKey("long-sleeves", ""), BaseViewModel.BitmapToImageSourceResize(My.Resources.tops_long_type_enable))
            FeatureDict.Add(New FeatureKey("short-sleeves", "disable"), BaseViewModel.BitmapToImageSourceResize(My.Resources.tops_short_type_disable))
            FeatureDict.Add(New FeatureKey("short-sleeves", ""), BaseViewModel.BitmapToImageSourceResize(My.Resources.tops_short_type_enable))

            ' Bottom lengths use the bare keys "long" and "short", unlike the hyphenated hair and
            ' sleeve keys, so a caller must pass exactly these strings.
            FeatureDict.Add(New FeatureKey("long", "disable"), BaseViewModel.BitmapToImageSourceResize(My.Resources.bottoms_long_type_disable))
            FeatureDict.Add(New FeatureKey("long", ""), BaseViewModel.BitmapToImageSourceResize(My.Resources.bottoms_long_type_enable))
            FeatureDict.Add(New FeatureKey("short", "disable"), BaseViewModel.BitmapToImageSourceResize(My.Resources.bottoms_short_type_disable))
            FeatureDict.Add(New FeatureKey("short", ""), BaseViewModel.BitmapToImageSourceResize(My.Resources.bottoms_short_type_enable))

            FeatureDict.Add(New FeatureKey("have-mask", "disable"), BaseViewModel.BitmapToImageSourceResize(My.Resources.mask_disable))
            FeatureDict.Add(New FeatureKey("have-mask", ""), BaseViewModel.BitmapToImageSourceResize(My.Resources.mask_enable))
            FeatureDict.Add(New FeatureKey("no-mask", "disable"), BaseViewModel.BitmapToImageSourceResize(My.Resources.no_mask_disable))
            FeatureDict.Add(New FeatureKey("no-mask", ""), BaseViewModel.BitmapToImageSourceResize(My.Resources.no_mask_enable))

            'car type
            FeatureDict.Add(New FeatureKey("sedan", ""), BaseViewModel.BitmapToImageSourceResize(My.Resources.car_sedan_rev))
            ' For each vehicle type, the "" state uses the _rev bitmap, "disable" uses the plain
            ' bitmap, and "selected" uses the _selected one.
            FeatureDict.Add(New FeatureKey("sedan", "disable"), BaseViewModel.BitmapToImageSourceResize(My.Resources.car_sedan))
            FeatureDict.Add(New FeatureKey("sedan", "selected"), BaseViewModel.BitmapToImageSourceResize(My.Resources.car_sedan_selected))
            ' "car" reuses the sedan bitmaps, so both names return the same three icons.
            FeatureDict.Add(New FeatureKey("car", ""), BaseViewModel.BitmapToImageSourceResize(My.Resources.car_sedan_rev))
            FeatureDict.Add(New FeatureKey("car", "disable"), BaseViewModel.BitmapToImageSourceResize(My.Resources.car_sedan))
            FeatureDict.Add(New FeatureKey("car", "selected"), BaseViewModel.BitmapToImageSourceResize(My.Resources.car_sedan_selected))
            FeatureDict.Add(New FeatureKey("van", ""), BaseViewModel.BitmapToImageSourceResize(My.Resources.car_van_rev))
            FeatureDict.Add(New FeatureKey("van", "disable"), BaseViewModel.BitmapToImageSourceResize(My.Resources.car_van))
            FeatureDict.Add(New FeatureKey("van", "selected"), BaseViewModel.BitmapToImageSourceResize(My.Resources.car_van_selected))
            FeatureDict.Add(New FeatureKey("suv", ""), BaseViewModel.BitmapToImageSourceResize(My.Resources.car_suv_rev))
            FeatureDict.Add(New FeatureKey("suv", "disable"), BaseViewModel.BitmapToImageSourceResize(My.Resources.car_suv))
            FeatureDict.Add(New FeatureKey("suv", "selected"), BaseViewModel.BitmapToImageSourceResize(My.Resources.car_suv_selected))
            FeatureDict.Add(New FeatureKey("truck", ""), BaseViewModel.BitmapToImageSourceResize(My.Resources.car_truck1_rev))
            FeatureDict.Add(New FeatureKey("truck", "disable"), BaseViewModel.BitmapToImageSourceResize(My.Resources.car_truck1))
            FeatureDict.Add(New FeatureKey("truck", "selected"), BaseViewModel.BitmapToImageSourceResize(My.Resources.car_truck_selected))
            FeatureDict.Add(New FeatureKey("bus", ""), BaseViewModel.BitmapToImageSourceResize(My.Resources.car_bus_rev))
            FeatureDict.Add(New FeatureKey("bus", "disable"), BaseViewModel.BitmapToImageSourceResize(My.Resources.car_bus))
            FeatureDict.Add(New FeatureKey("bus", "selected"), BaseViewModel.BitmapToImageSourceResize(My.Resources.car_bus_selected))
            FeatureDict.Add(New FeatureKey("pickup", ""), BaseViewModel.BitmapToImageSourceResize(My.Resources.car_pickup_rev))
            FeatureDict.Add(New FeatureKey("pickup", "disable"), BaseViewModel.BitmapToImageSourceResize(My.Resources.car_pickup))
            FeatureDict.Add(New FeatureKey("pickup", "selected"), BaseViewModel.BitmapToImageSourceResize(My.Resources.car_pickup_selected))
            FeatureDict.Add(New FeatureKey("two-wheels", ""), BaseViewModel.BitmapToImageSourceResize(My.Resources.car_twoWheels_rev))
            FeatureDict.Add(New FeatureKey("two-wheels", "disable"), BaseViewModel.BitmapToImageSourceResize(My.Resources.car_twoWheels))
            FeatureDict.Add(New FeatureKey("two-wheels", "selected"), BaseViewModel.BitmapToImageSourceResize(My.Resources.car_twoWheels_selected))
            ' "motorcycle" reuses the two-wheels bitmaps in the same way.
            FeatureDict.Add(New FeatureKey("motorcycle", ""), BaseViewModel.BitmapToImageSourceResize(My.Resources.car_twoWheels_rev))
            FeatureDict.Add(New FeatureKey("motorcycle", "disable"), BaseViewModel.BitmapToImageSourceResize(My.Resources.car_twoWheels))
            FeatureDict.Add(New FeatureKey("motorcycle", "selected"), BaseViewModel.BitmapToImageSourceResize(My.Resources.car_twoWheels_selected))
        End If
    End Sub

    ''' <summary>
    ''' Turns Nothing in either argument into "", so GetFeatureImage("van", Nothing) looks up
    ''' ("van", "") and returns the enabled van icon. Matching is ordinal and case-sensitive, so
    ''' "Van" finds nothing. An unknown pair returns Nothing rather than throwing.
    ''' </summary>
    Public Function GetFeatureImage(key1 As String, key2 As String) As ImageSource
        If key1 Is Nothing Then
            key1 = ""
        End If
        If key2 Is Nothing Then
            key2 = ""
        End If
        Dim result As ImageSource = Nothing
        ' Linear scan over every entry; the first pair whose two strings both match wins.
        For Each kvp As KeyValuePair(Of FeatureKey, ImageSource) In FeatureDict
            If kvp.Key.Key1.Equals(key1) AndAlso kvp.Key.Key2.Equals(key2) Then
                Return kvp.Value
            End If
        Next
        Return result
    End Function
End Class
