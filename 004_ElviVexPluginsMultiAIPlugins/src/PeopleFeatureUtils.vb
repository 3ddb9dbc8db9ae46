' Builds a lookup table from a feature name and a state string to an icon image, covering person
' attributes and vehicle types. The constructor fills a dictionary with 32 entries, two per
' feature: one keyed "disable" and one keyed by the empty string. GetFeatureImage turns null
' arguments into empty strings and scans every entry, comparing both strings. FeatureKey does not
' override equality, so a direct dictionary lookup with a new key would never match. A shared
' instance is created when the class is first used, but the public constructor lets callers build
' more instances, and each one converts all the images again.
Imports System.Windows.Media


Public Class PeopleFeatureUtils

    ''' <summary>
    ''' Keys compare by reference here. Add therefore never rejects two keys with the same strings,
    ''' and indexing with a fresh FeatureKey always misses.
    ''' </summary>
    Private _FeatureDict As Dictionary(Of FeatureKey, ImageSource)
    Public Property FeatureDict() As Dictionary(Of FeatureKey, ImageSource)
        Get
            Return _FeatureDict
        End Get
        Set(ByVal value As Dictionary(Of FeatureKey, ImageSource))
            _FeatureDict = value
        End Set
    End Property

    ''' <summary>
    ''' The field initializer creates the shared instance when the class is first used, and
    ''' GetInstance returns it.
    ''' </summary>
    Private Shared _Instance As PeopleFeatureUtils = New PeopleFeatureUtils()
    Public Shared Function GetInstance() As PeopleFeatureUtils
        If _Instance Is Nothing Then
            _Instance = New PeopleFeatureUtils()
        End If
        Return _Instance
    End Function

    ''' <summary>
    ''' A new object always starts with a null dictionary, so this block runs on every construction.
    ''' </summary>
    Public Sub New()
        If FeatureDict Is Nothing Then
            FeatureDict = New Dictionary(Of FeatureKey, ImageSource)

            ' For person attributes, the "disable" state maps to the resource ending in _disable,
            ' and the empty state maps to the one ending in _enable.
            FeatureDict.Add(New FeatureKey("long-hair", "disable"), BaseViewModel.BitmapToImageSourceResize(My.Resources.hair_long_type_disable))
            FeatureDict.Add(New FeatureKey("long-hair", String.Empty), BaseViewModel.BitmapToImageSourceResize(My.Resources.hair_long_type_enable))

            FeatureDict.Add(New FeatureKey("short-hair", "disable"), BaseViewModel.BitmapToImageSourceResize(My.Resources.hair_short_type_disable))
            FeatureDict.Add(New FeatureKey("short-hair", String.Empty), BaseViewModel.BitmapToImageSourceResize(My.Resources.hair_short_type_enable))

            FeatureDict.Add(New FeatureKey("hat", "disable"), BaseViewModel.BitmapToImageSourceResize(My.Resources.hair_hat_type_disable))
            FeatureDict.Add(New FeatureKey("hat", String.Empty), BaseViewModel.BitmapToImageSourceResize(My.Resources.hair_hat_type_enable))

            FeatureDict.Add(New FeatureKey("long-sleeves", "disable"), BaseViewModel.BitmapToImageSourceResize(My.Resources.tops_long_type_disable))
            FeatureDict.Add(New FeatureKey("long-sleeves", String.Empty), BaseViewModel.BitmapToImageSourceResize(My.Resources.tops_long_type_enable))

            FeatureDict.Add(New FeatureKey("short-sleeves", "disable"), BaseViewModel.BitmapToImageSourceResize(My.Resources.tops_short_type_disable))
            FeatureDict.Add(New FeatureKey("short-sleeves", String.Empty), BaseViewModel.BitmapToImageSourceResize(My.Resources.tops_short_type_enable))

            FeatureDict.Add(New FeatureKey("long", "disable"), BaseViewModel.BitmapToImageSourceResize(My.Resources.bottoms_long_type_disable))
            FeatureDict.Add(New FeatureKey("long", String.Empty), BaseViewModel.BitmapToImageSourceResize(My.Resources.bottoms_long_type_enable))

            FeatureDict.Add(New FeatureKey("short", "disable"), BaseViewModel.BitmapToImageSourceResize(My.Resources.bottoms_short_type_disable))
            FeatureDict.Add(New FeatureKey("short", String.Empty), BaseViewModel.BitmapToImageSourceResize(My.Resources.bottoms_short_type_enable))

            FeatureDict.Add(New FeatureKey("have-mask", "disable"), BaseViewModel.BitmapToImageSourceResize(My.Resources.mask_disable))
            FeatureDict.Add(New FeatureKey("have-mask", String.Empty), BaseViewModel.BitmapToImageSourceResize(My.Resources.mask_enable))

            FeatureDict.Add(New FeatureKey("no-mask", "disable"), BaseViewModel.BitmapToImageSourceResize(My.Resources.no_mask_disable))
            FeatureDict.Add(New FeatureKey("no-mask", String.Empty), BaseViewModel.BitmapToImageSourceResize(My.Resources.no_mask_enable))


            ' For vehicle types, the empty state maps to the resource ending in _rev, and
            ' "disable" maps to the plain resource. The order in which entries are added does not
            ' affect lookup.
            FeatureDict.Add(New FeatureKey("sedan", String.Empty), BaseViewModel.BitmapToImageSourceResize(My.Resources.car_sedan_rev))
            FeatureDict.Add(New FeatureKey("sedan", "disable"), BaseViewModel.BitmapToImageSourceResize(My.Resources.car_sedan))

            FeatureDict.Add(New FeatureKey("van", String.Empty), BaseViewModel.BitmapToImageSourceResize(My.Resources.car_van_rev))
            FeatureDict.Add(New FeatureKey("van", "disable"), BaseViewModel.BitmapToImageSourceResize(My.Resources.car_van))

            FeatureDict.Add(New FeatureKey("suv", String.Empty), BaseViewModel.BitmapToImageSourceResize(My.Resources.car_suv_rev))
            FeatureDict.Add(New FeatureKey("suv", "disable"), BaseViewModel.BitmapToImageSourceResize(My.Resources.car_suv))

            FeatureDict.Add(New FeatureKey("truck", String.Empty), BaseViewModel.BitmapToImageSourceResize(My.Resources.car_truck1_rev))
            FeatureDict.Add(New FeatureKey("truck", "disable"), BaseViewModel.BitmapToImageSourceResize(My.Resources.car_truck1))

            FeatureDict.Add(New FeatureKey("bus", String.Empty), BaseViewModel.BitmapToImageSourceResize(My.Resources.car_bus_rev))
            FeatureDict.Add(New FeatureKey("bus", "disable"), BaseViewModel.BitmapToImageSourceResize(My.Resources.car_bus))

            FeatureDict.Add(New FeatureKey("pickup", String.Empty), BaseViewModel.BitmapToImageSourceResize(My.Resources.car_pickup_rev))
            FeatureDict.Add(New FeatureKey("pickup", "disable"), BaseViewModel.BitmapToImageSourceResize(My.Resources.car_pickup))


            FeatureDict.Add(New FeatureKey("two-wheels", String.Empty), BaseViewModel.BitmapToImageSourceResize(My.Resources.car_twoWheels_rev))
            FeatureDict.Add(New FeatureKey("two-wheels", "disable"), BaseViewModel.BitmapToImageSourceResize(My.Resources.car_twoWheels))

        End If
    End Sub

    ''' <summary>
    ''' GetFeatureImage("hat", Nothing) turns key2 into "" and returns the hat image stored under
    ''' the empty state. GetFeatureImage("hat", "enable") matches no entry and returns Nothing.
    ''' </summary>
    Public Function GetFeatureImage(ByVal key1 As String, ByVal key2 As String) As ImageSource
        If key1 Is Nothing Then
            key1 = String.Empty
        End If
        If key2 Is Nothing Then
            key2 = String.Empty
        End If

        Dim defaultImage As ImageSource = Nothing
        For Each item In FeatureDict
            ' String.Equals is ordinal and case-sensitive, so "Hat" or "HAT" does not match "hat".
            ' The scan is linear over all entries and stops at the first match.
            If item.Key.Key1.Equals(key1) AndAlso item.Key.Key2.Equals(key2) Then
                Return item.Value
            End If
        Next

        ' Nothing is returned whenever no pair matches, so callers must allow for a missing image.
        Return defaultImage
    End Function


End Class
''' <summary>
''' A plain holder for the two lookup strings. Without Equals or GetHashCode overrides, two
''' instances are equal only if they are the same object.
''' </summary>
Public Class FeatureKey
    Private _Key1 As String
    Public Property Key1() As String
        Get
            Return _Key1
        End Get
        Set(ByVal value As String)
            _Key1 = value
        End Set
    End Property

    Private _Key2 As String
    Public Property Key2() As String
        Get
            Return _Key2
        End Get
        Set(ByVal value As String)
            _Key2 = value
        End Set
    End Property

    Public Sub New(ByVal pKey1 As String, ByVal pKey2 As String)
        Key1 = pKey1
        Key2 = pKey2
    End Sub
End Class
