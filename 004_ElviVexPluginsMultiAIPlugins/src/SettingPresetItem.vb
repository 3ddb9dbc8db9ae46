Imports System.Collections.ObjectModel
Imports System.ComponentModel
''' <summary>
''' One titled line of a preset summary, with text, an optional thumbnail and color items. It
''' owns its ColorContentItem entries and disposes them along with itself.
''' </summary>
Public Class SettingPresetItem
	Implements INotifyPropertyChanged, IDisposable

#Region "INotifyPropertyChanged"
	Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

	Public Sub OnPropertyChanged(ByVal propertyName As String)
		RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propertyName))
	End Sub
#End Region

#Region "Constructor"
	Public Sub New()
		' ColorItems starts as an empty collection, so templates can bind to it without a null
		' check. Only the setter can make it Nothing.
		_ColorItems = New ObservableCollection(Of ColorContentItem)
	End Sub
#End Region

#Region "Properties"
	Private _HasContent As Boolean
	''' <summary>
	''' Gets or sets value that indicate whether this setting position has searching content or not.
	''' </summary>
	''' <value></value>
	''' <returns></returns>
	''' <remarks></remarks>
	Public Property HasContent As Boolean
		Get
			Return (_HasContent)
		End Get
		Set(ByVal value As Boolean)
			_HasContent = value
			OnPropertyChanged("HasContent")
		End Set
	End Property

	Private _Title As String
	''' <summary>
	''' Gets or sets setting title. For example: Extended Search, Sort By, Best Match, ...
	''' </summary>
	''' <value></value>
	''' <returns></returns>
	''' <remarks></remarks>
	Public Property Title As String
		Get
			Return _Title
		End Get
		Set(ByVal value As String)
			_Title = value
			OnPropertyChanged("Title")
		End Set
	End Property

	Private _ContentText As String
	''' <summary>
	''' Gets or sets content of setting. For example: Height: 11 - 20 cms, Arm pose: Either side of chest, ...
	''' </summary>
	''' <value></value>
	''' <returns></returns>
	''' <remarks></remarks>
	Public Property ContentText As String
		Get
			Return _ContentText
		End Get
		Set(ByVal value As String)
			_ContentText = value
			OnPropertyChanged("ContentText")
		End Set
	End Property

	Private _ColorItems As ObservableCollection(Of ColorContentItem)
	''' <summary>
	''' Gets or sets list of colors content item for display
	''' </summary>
	''' <value></value>
	''' <returns></returns>
	''' <remarks></remarks>
	Public Property ColorItems As ObservableCollection(Of ColorContentItem)
		Get
			Return _ColorItems
		End Get
		Set(ByVal value As ObservableCollection(Of ColorContentItem))
			_ColorItems = value
			OnPropertyChanged("ColorItems")
		End Set
	End Property

	''' <summary>
	''' Gets or sets an thumbnail image to be displayed in setting
	''' </summary>
	''' <remarks></remarks>
	Private _ImageThumbnail As String
	Public Property ImageThumbnail As String
		Get
			Return _ImageThumbnail
		End Get
		Set(ByVal value As String)
			_ImageThumbnail = value
			OnPropertyChanged("ImageThumbnail")
		End Set
	End Property
#End Region

#Region "Dispose"
	Private _DisposedValue As Boolean
	Protected Overridable Sub Dispose(ByVal disposing As Boolean)
		If Not _DisposedValue Then
			If disposing Then
				Me.Title = Nothing
				Me.ContentText = Nothing
				' The setter accepts Nothing, so the list is checked before its items are
				' disposed. Each color item is disposed before Clear drops the references.
				' HasContent and ImageThumbnail keep their values.
				If Me.ColorItems IsNot Nothing Then
					For Each colorContentItem As ColorContentItem In Me.ColorItems
						colorContentItem.Dispose()
					Next
					Me.ColorItems.Clear()
					Me.ColorItems = Nothing
				End If
			End If

			' Set for both values of disposing, so every later call does nothing.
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
