''' <summary>
''' Host control whose XAML holds only an empty dockVideo panel.
''' </summary>
Public Class VICameraLocationWindow
	''' <summary>
	''' Constructor.
	''' </summary>
	Public Sub New()
		Me.InitializeComponent()
	End Sub

End Class
