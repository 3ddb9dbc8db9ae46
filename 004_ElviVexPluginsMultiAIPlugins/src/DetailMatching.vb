Imports System.Windows.Media

''' <summary>
''' Plain data holder for one matched-person lookup. Dispose only marks the flag and releases
''' none of the image or text fields.
''' </summary>
Public Class DetailMatching
    Implements IDisposable

    Public Sub New()

    End Sub

    Public Property BitmapItemSource As ImageSource
    Public Property DetailString As String
    Public Property Base64Thumbnail As String
    Public Property MatchingListID As String
    Public Property Category As String

    Private _DisposedValue As Boolean ' To detect redundant calls
    ' This code added by Visual Basic to correctly implement the disposable pattern.
    Protected Overridable Sub Dispose(disposing As Boolean)
        If Not Me._DisposedValue Then
            _DisposedValue = True
        End If
    End Sub


    Public Sub Dispose() Implements IDisposable.Dispose
        ' Do not change this code.  Put cleanup code in Dispose(disposing As Boolean) above.
        Me.Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub
End Class
