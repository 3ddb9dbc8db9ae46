' Bindable option items for a feature filter, one subclass per feature kind, plus a base class
' that holds the shared display, selection and edit state. Setters raise PropertyChanged so bound
' views refresh. Setting IsSelect also raises up to three custom events, and two flags can hold
' some of them back during bulk updates. Subclasses add a feature-specific string and, for colour
' kinds, a list of similar colours. Disposal clears string and icon references through the same
' setters, so listeners are told about each cleared value.
Imports System.Collections.Generic
Imports System.ComponentModel
Imports Newtonsoft.Json
Imports System.Windows.Media

Public Class FeatureItem
    Implements INotifyPropertyChanged
    Implements IDisposable

    Sub New()

    End Sub

    Public Event OnHandleItemSelectionChanged()
    ''' <summary>
    ''' Carries this item's ItemType, so ItemType should be set before IsSelect is changed.
    ''' </summary>
    Public Event OnHandleOtherItemSelectionChanged(featureItemType As Constants.FeatureItemType)
    Public Event OnHandleWatchlistItemSelectionChanged()
    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged
    ''' <summary>
    ''' Public so that subclasses and outside code can raise notifications for their own properties
    ''' by name.
    ''' </summary>
    Public Sub OnPropertyChanged(propertyName As String)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propertyName))
    End Sub

    ''' <summary>
    ''' When True, the IsSelect setter raises none of the three custom events, but PropertyChanged
    ''' still fires. This lets code restore selection state without setting off selection handling.
    ''' </summary>
    Public Property IsFlagNotRaiseChange As Boolean = False
    Private _DisplayStr As String
    Public Property DisplayStr() As String
        Get
            Return _DisplayStr
        End Get
        Set(ByVal value As String)
            _DisplayStr = value
            OnPropertyChanged("DisplayStr")
        End Set
    End Property

    ''' <summary>
    ''' Nullable, so Nothing is stored and announced in the same way as True and False.
    ''' </summary>
    Private _IsSelect As Nullable(Of Boolean)
    Public Property IsSelect() As Nullable(Of Boolean)
        Get
            Return _IsSelect
        End Get
        Set(ByVal value As Nullable(Of Boolean))
            ' Raised before the new value is stored, so a handler that reads this item's IsSelect
            ' still sees the old value.
            If Not IsFlagNotRaiseChange Then
                RaiseEvent OnHandleOtherItemSelectionChanged(ItemType)
            End If
            _IsSelect = value
            OnPropertyChanged("IsSelect")

            ' These two events need both conditions. For example, with IsFlagNotRaiseChange False
            ' and Utilities.IsResetColor True, the event above and PropertyChanged fire, but these
            ' two do not. VB's And does not short-circuit, so both operands are always read.
            If IsFlagNotRaiseChange = False And Utilities.IsResetColor = False Then
                RaiseEvent OnHandleItemSelectionChanged()
                RaiseEvent OnHandleWatchlistItemSelectionChanged()
            End If

        End Set
    End Property

    Private _IsEdited As Boolean
    Public Property IsEdited() As Boolean
        Get
            Return _IsEdited
        End Get
        Set(ByVal value As Boolean)
            _IsEdited = value
            OnPropertyChanged("IsEdited")
        End Set
    End Property

    Private _DisplayIcon As ImageSource
    ''' <summary>
    ''' Newtonsoft skips this property when serializing. The other public properties, including the
    ''' flag properties, are written by default.
    ''' </summary>
    <JsonIgnore>
    Public Property DisplayIcon() As ImageSource
        Get
            Return _DisplayIcon
        End Get
        Set(ByVal value As ImageSource)
            _DisplayIcon = value
            OnPropertyChanged("DisplayIcon")
        End Set
    End Property

    Private _ItemType As Constants.FeatureItemType
    ''' <summary>
    ''' Has no change notification. Its value only reaches listeners as the argument of
    ''' OnHandleOtherItemSelectionChanged.
    ''' </summary>
    Public Property ItemType() As Constants.FeatureItemType
        Get
            Return _ItemType
        End Get
        Set(ByVal value As Constants.FeatureItemType)
            _ItemType = value
        End Set
    End Property
    Private _ValueRequest As String
    ''' <summary>
    ''' Has no change notification, so a later change will not refresh a bound view.
    ''' </summary>
    Public Property ValueRequest() As String
        Get
            Return _ValueRequest
        End Get
        Set(value As String)
            _ValueRequest = value
        End Set
    End Property

    Private _ToolTipText As String
    Public Property ToolTipText() As String
        Get
            Return _ToolTipText
        End Get
        Set(value As String)
            _ToolTipText = value
        End Set
    End Property

    Private _IsSelectSimilarColor As Boolean = False
    Public Property IsSelectSimilarColor() As Boolean
        get
            Return _IsSelectSimilarColor
        End Get
        set(ByVal value as Boolean)
            _IsSelectSimilarColor = value
            OnPropertyChanged("IsSelectSimilarColor")
        End set
    End Property

    Private _IsOriginalColor As Boolean
    Public Property IsOriginalColor() As Boolean
        get
            Return _IsOriginalColor
        End Get
        set(ByVal value as Boolean)
            _IsOriginalColor = value
            OnPropertyChanged("IsOriginalColor")
        End set
    End Property

    ''' <summary>
    ''' Public guard against repeated cleanup. It is set to True after the first Dispose call,
    ''' whatever the argument was.
    ''' </summary>
    Public _DisposedValue As Boolean ' 偵測多餘的呼叫

    ''' <summary>
    ''' Clears values through their setters, so DisplayStr and DisplayIcon raise PropertyChanged
    ''' with Nothing while handlers are still attached. No finalizer is declared here, so the
    ''' disposing argument is True whenever this runs from Dispose().
    ''' </summary>
    Protected Overridable Sub Dispose(disposing As Boolean)
        If Not _DisposedValue Then
            If disposing Then
                DisplayStr = Nothing
                DisplayIcon = Nothing
                ValueRequest = Nothing
            End If
        End If
        _DisposedValue = True
    End Sub

#Region "IDisposable Support"
    ' 加入這個程式碼正確地實作可處置的模式。
    Public Sub Dispose() Implements IDisposable.Dispose
        ' 請勿變更這個程式碼。請將清除程式碼放入上面的 Dispose（disposing As Boolean）中。
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub
#End Region

End Class

''' <summary>
''' Adds no state of its own: the subclass type alone marks the feature kind. Its Dispose override
''' only forwards to the base.
''' </summary>
Public Class AgeItem
    Inherits FeatureItem

    Sub New()

    End Sub

    Protected Overrides Sub Dispose(disposing As Boolean)
        MyBase.Dispose(disposing)
    End Sub

End Class


Public Class BagItem
    Inherits FeatureItem

    Sub New()

    End Sub

    Protected Overrides Sub Dispose(disposing As Boolean)
        MyBase.Dispose(disposing)
    End Sub

End Class

Public Class BeardItem
    Inherits FeatureItem

    Sub New()

    End Sub

    Protected Overrides Sub Dispose(disposing As Boolean)
        MyBase.Dispose(disposing)
    End Sub
End Class

Public Class GenderItem
    Inherits FeatureItem

    Sub New()

    End Sub

    Protected Overrides Sub Dispose(disposing As Boolean)
        MyBase.Dispose(disposing)
    End Sub
End Class

Public Class GlassesItem
    Inherits FeatureItem

    Sub New()

    End Sub

    Protected Overrides Sub Dispose(disposing As Boolean)
        MyBase.Dispose(disposing)
    End Sub
End Class

''' <summary>
''' Holds one selected hair colour name plus a list of colours treated as similar to it.
''' </summary>
Public Class HairColorItem
    Inherits FeatureItem

    Private _HairColor As String
    Public Property HairColor() As String
        Get
            Return _HairColor
        End Get
        Set(ByVal value As String)
            _HairColor = value
            OnPropertyChanged("HairColor")
        End Set
    End Property

    ''' <summary>
    ''' Only the reference is replaced and announced. Changes made inside the list raise no
    ''' notification.
    ''' </summary>
    Private _ListHairSimilarColors As List(Of String)
    Public Property ListHairSimilarColors() As List(Of String)
        Get
            Return _ListHairSimilarColors
        End Get
        Set(ByVal value As List(Of String))
            _ListHairSimilarColors = value
            OnPropertyChanged("ListHairSimilarColors")
        End Set
    End Property

    Sub New()

    End Sub

    ''' <summary>
    ''' Clears HairColor before the base runs, outside the base's _DisposedValue check, so this line
    ''' runs again on every repeated Dispose call. The similar-colour list reference is not cleared.
    ''' </summary>
    Protected Overrides Sub Dispose(disposing As Boolean)
        HairColor = Nothing
        MyBase.Dispose(disposing)
    End Sub

End Class

Public Class HairTypeItem
    Inherits FeatureItem

    Private _HairType As String
    Public Property HairType() As String
        Get
            Return _HairType
        End Get
        Set(ByVal value As String)
            _HairType = value
            OnPropertyChanged("HairType")
        End Set
    End Property

    Sub New()

    End Sub

    ''' <summary>
    ''' Clears the subclass field first and then lets the base clear the shared fields. The same
    ''' order is used by each subclass that adds a string.
    ''' </summary>
    Protected Overrides Sub Dispose(disposing As Boolean)
        HairType = Nothing
        MyBase.Dispose(disposing)
    End Sub

End Class

Public Class HatItem
    Inherits FeatureItem

    Sub New()

    End Sub

    Protected Overrides Sub Dispose(disposing As Boolean)
        MyBase.Dispose(disposing)
    End Sub

End Class

Public Class LowerColorItem
    Inherits FeatureItem

    Private _LowerColor As String
    Public Property LowerColor() As String
        Get
            Return _LowerColor
        End Get
        Set(ByVal value As String)
            _LowerColor = value
            OnPropertyChanged("LowerColor")
        End Set
    End Property

    ''' <summary>
    ''' Notification only fires when the whole list is replaced, not when items are added or
    ''' removed.
    ''' </summary>
    Private _ListLowerSimilarColors As List(Of String)
    Public Property ListLowerSimilarColors() As List(Of String)
        Get
            Return _ListLowerSimilarColors
        End Get
        Set(ByVal value As List(Of String))
            _ListLowerSimilarColors = value
            OnPropertyChanged("ListLowerSimilarColors")
        End Set
    End Property

    Sub New()

    End Sub

    ''' <summary>
    ''' LowerColor is reset on every call; ListLowerSimilarColors keeps its reference.
    ''' </summary>
    Protected Overrides Sub Dispose(disposing As Boolean)
        LowerColor = Nothing
        MyBase.Dispose(disposing)
    End Sub

End Class

Public Class LowerTypeItem
    Inherits FeatureItem

    Private _LowerType As String
    Public Property LowerType() As String
        Get
            Return _LowerType
        End Get
        Set(ByVal value As String)
            _LowerType = value
            OnPropertyChanged("LowerType")
        End Set
    End Property

    Sub New()

    End Sub

    Protected Overrides Sub Dispose(disposing As Boolean)
        LowerType = Nothing
        MyBase.Dispose(disposing)
    End Sub

End Class

Public Class MaskItem
    Inherits FeatureItem

    Private _MaskType As String
    Public Property MaskType() As String
        Get
            Return _MaskType
        End Get
        Set(ByVal value As String)
            _MaskType = value
            OnPropertyChanged("MaskType")
        End Set
    End Property

    Sub New()

    End Sub

    Protected Overrides Sub Dispose(disposing As Boolean)
        MaskType = Nothing
        MyBase.Dispose(disposing)
    End Sub
End Class

Public Class SkinItem
    Inherits FeatureItem

    Sub New()

    End Sub

    Protected Overrides Sub Dispose(disposing As Boolean)
        MyBase.Dispose(disposing)
    End Sub

End Class

Public Class UpperColorItem
    Inherits FeatureItem

    Private _UpperColor As String
    Public Property UpperColor() As String
        Get
            Return _UpperColor
        End Get
        Set(ByVal value As String)
            _UpperColor = value
            OnPropertyChanged("UpperColor")
        End Set
    End Property

    Private _ListUpperSimilarColors As List(Of String)
    ''' <summary>
    ''' Replacing the list announces the change; editing it in place does not.
    ''' </summary>
    Public Property ListUpperSimilarColors() As List(Of String)
        Get
            Return _ListUpperSimilarColors
        End Get
        Set(ByVal value As List(Of String))
            _ListUpperSimilarColors = value
            OnPropertyChanged("ListUpperSimilarColors")
        End Set
    End Property

    Sub New()

    End Sub

    Protected Overrides Sub Dispose(disposing As Boolean)
        UpperColor = Nothing
        MyBase.Dispose(disposing)
    End Sub

End Class

Public Class UpperTypeItem
    Inherits FeatureItem

    Private _UpperType As String
    Public Property UpperType() As String
        Get
            Return _UpperType
        End Get
        Set(ByVal value As String)
            _UpperType = value
            OnPropertyChanged("UpperType")
        End Set
    End Property

    Sub New()

    End Sub

    Protected Overrides Sub Dispose(disposing As Boolean)
        UpperType = Nothing
        MyBase.Dispose(disposing)
    End Sub

End Class

Public Class VehicleColorItem
    Inherits FeatureItem

    Private _VehicleColor As String
    Public Property VehicleColor() As String
        Get
            Return _VehicleColor
        End Get
        Set(ByVal value As String)
            _VehicleColor = value
            OnPropertyChanged("VehicleColor")
        End Set
    End Property

    ''' <summary>
    ''' Same pattern as the other colour items: the list reference is announced on assignment only.
    ''' </summary>
    Private _ListVehicleSimilarColors As List(Of String)
    Public Property ListVehicleSimilarColors() As List(Of String)
        Get
            Return _ListVehicleSimilarColors
        End Get
        Set(ByVal value As List(Of String))
            _ListVehicleSimilarColors = value
            OnPropertyChanged("ListVehicleSimilarColors")
        End Set
    End Property

    Sub New()

    End Sub

    Protected Overrides Sub Dispose(disposing As Boolean)
        VehicleColor = Nothing
        MyBase.Dispose(disposing)
    End Sub

End Class

Public Class VehicleTypeItem
    Inherits FeatureItem

    ''' <summary>
    ''' The vehicle type's icon as path markup (an empty string where the type has none).
    ''' </summary>
    Public Property PathData As String

    Private _VehicleType As String
    Public Property VehicleType() As String
        Get
            Return _VehicleType
        End Get
        Set(ByVal value As String)
            _VehicleType = value
            OnPropertyChanged("VehicleType")
        End Set
    End Property

    Sub New()

    End Sub

    ''' <summary>
    ''' Only VehicleType is cleared here. PathData keeps its value, and as an auto-property it never
    ''' raises PropertyChanged.
    ''' </summary>
    Protected Overrides Sub Dispose(disposing As Boolean)
        VehicleType = Nothing
        MyBase.Dispose(disposing)
    End Sub

End Class
