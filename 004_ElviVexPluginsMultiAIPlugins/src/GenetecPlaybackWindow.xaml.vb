' Provides a WPF user control for video: GetElementUserControl gives callers the dockVideo panel
' to fill, and Dispose later disposes the player placed first in that panel and empties it.
Imports System.Windows
Imports System.Windows.Controls

Public Class GenetecPlaybackWindow
    Inherits UserControl
    Implements IDisposable, IPlayBackControl

    Private disposedValue As Boolean

    Public Sub New()

        ' This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.

    End Sub

    Public Function GetElementUserControl() As System.Windows.Controls.Panel Implements IPlayBackControl.GetElementUserControl
        Return dockVideo
    End Function


    Protected Overridable Sub Dispose(disposing As Boolean)
        If Not disposedValue Then
            If disposing Then
                If dockVideo.Children.Count > 0 Then
                    ' Only the first child is disposed, and the cast throws unless that child is a
                    ' GenetecVideoPlayer.
                    CType(dockVideo.Children(0), GenetecVideoPlayer).Dispose()
                    dockVideo.Children.Clear()
                End If
            End If
        End If
        disposedValue = True
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Dispose(True)
    End Sub

End Class
