Public Class DirectionSearchControl
	Inherits UserControl
	Implements IDisposable

#Region "Private members"
	Private _DisposedValue As Boolean
#End Region

#Region "Constructor"
	Public Sub New()
		' Add any initialization after the InitializeComponent() call.
		Me.InitializeComponent()
	End Sub
#End Region

#Region "Dispose"
	Protected Overridable Sub Dispose(ByVal disposing As Boolean)
		If Not _DisposedValue Then
			If disposing Then
				' Only a DataContext of exactly type DirectionSearchViewModel is disposed and
				' cleared. A derived type or any other context is left attached and is not
				' disposed.
				If Me.DataContext IsNot Nothing AndAlso Me.DataContext.GetType() = GetType(DirectionSearchViewModel) Then
					CType(Me.DataContext, DirectionSearchViewModel).Dispose()
					Me.DataContext = Nothing
				End If
			End If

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
