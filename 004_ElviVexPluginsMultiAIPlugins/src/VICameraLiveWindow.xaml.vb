' Hosts live camera video for the plug-in SDK. The host takes the dockVideo panel through
' GetElementUserControl to place video in, and hands over the live video controller through
' SetLiveVideoControl.
Imports System.Windows
Imports System.Windows.Controls
Imports ElviVex.PluginSDK

Partial Public Class VICameraLiveWindow
	Implements System.IDisposable
	Implements ICameraLiveControl
	''' <summary>
	''' Constructor.
	''' </summary>
	Public Sub New()
		Me.InitializeComponent()
	End Sub

	Private _LiveVideoControl As ILiveVideoController

	Public Function GetElementUserControl() As Windows.Controls.Panel Implements ICameraLiveControl.GetElementUserControl
		Return dockVideo
	End Function

	Public Sub SetLiveVideoControl(liveVideoControl As Object) Implements ICameraLiveControl.SetLiveVideoControl
		' CType throws InvalidCastException when the object is not an ILiveVideoController, while
		' Nothing passes through as Nothing.
		_LiveVideoControl = CType(liveVideoControl, ILiveVideoController)
	End Sub

#Region "IDisposable Support"
	' To detect redundant calls
	Private _DisposedValue As Boolean

	' This code added by Visual Basic to correctly implement the disposable pattern.
	Protected Overridable Sub Dispose(disposing As Boolean)
		' Disposal only sets the flag, and the window releases nothing itself.
		If Not Me._DisposedValue Then
			If disposing Then
			End If
		End If
		Me._DisposedValue = True
	End Sub

	Public Sub Dispose() Implements IDisposable.Dispose
		Dispose(True)
		System.GC.SuppressFinalize(Me)
	End Sub

#End Region

End Class
