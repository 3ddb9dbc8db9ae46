Imports System.ComponentModel

''' <summary>
''' A view model that holds information of the color content item.
''' </summary>
''' <remarks></remarks>
Public Class ColorContentItem
	Implements INotifyPropertyChanged, IDisposable

#Region "Constructor"
	''' <summary>
	''' Create new instance of the ColorContentItem class
	''' </summary>
	''' <remarks></remarks>
	Public Sub New()

	End Sub
#End Region

#Region "INotifyPropertyChanged"
	Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

	''' <summary>
	''' Raises PropertyChanged with whatever name is passed. Setters pass literals that must match
	''' their property names for bindings to refresh.
	''' </summary>
	Public Sub OnPropertyChanged(ByVal propertyName As String)
		RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propertyName))
	End Sub
#End Region

#Region "Properties"
	''' <summary>
	''' Gets or sets color that is displayed in AI setting.
	''' </summary>
	''' <value></value>
	''' <returns></returns>
	''' <remarks></remarks>
	Private _ColorName As String
	Public Property ColorName() As String
		Set(ByVal value As String)
			_ColorName = value
			OnPropertyChanged("ColorName")
		End Set
		Get
			Return (_ColorName)
		End Get
	End Property

	''' <summary>
	''' Gets or sets value that indicates whether original color should be excluded.
	''' </summary>
	''' <value></value>
	''' <returns></returns>
	''' <remarks></remarks>
	Private _IsExcludeColor As Boolean
	''' <summary>
	''' IsExcludeColor and IsInCludeSimilarColor are independent flags. No setter here stops both
	''' from being True at the same time.
	''' </summary>
	Public Property IsExcludeColor() As Boolean
		Set(ByVal value As Boolean)
			_IsExcludeColor = value
			OnPropertyChanged("IsExcludeColor")
		End Set
		Get
			Return (_IsExcludeColor)
		End Get
	End Property

	''' <summary>
	''' Gets or sets value that indicates whether similar color should be included.
	''' </summary>
	''' <value></value>
	''' <returns></returns>
	''' <remarks></remarks>
	Private _IsInCludeSimilarColor As Boolean
	Public Property IsInCludeSimilarColor() As Boolean
		Set(ByVal value As Boolean)
			_IsInCludeSimilarColor = value
			OnPropertyChanged("IsInCludeSimilarColor")
		End Set
		Get
			Return (_IsInCludeSimilarColor)
		End Get
	End Property
#End Region

#Region "Dispose"
	Private _DisposedValue As Boolean
	''' <summary>
	''' Only ColorName is cleared, and that raises PropertyChanged. The exclude and similar-color
	''' flags keep their values after disposal.
	''' </summary>
	Protected Overridable Sub Dispose(ByVal disposing As Boolean)
		If Not _DisposedValue Then
			If disposing Then
				Me.ColorName = Nothing

			End If
			' Marks the item disposed for both values of disposing, so a second call returns
			' without raising another notification.
			_DisposedValue = True
		End If
	End Sub

	Public Sub Dispose() Implements IDisposable.Dispose
		' Do not change this code. Put cleanup code in Dispose(ByVal disposing As Boolean) above.
		Dispose(True)
		GC.SuppressFinalize(Me)
	End Sub
#End Region
End Class
