' Holds one facility map: its size, name, placed items and raw image bytes, which MapImage decodes
' on each read.
Imports System.Drawing

<Serializable()> Public Class FaciltyMap
    Public Property MapID As Integer
    Public Property ServerID As Integer
    Public Property Height As Integer
    Public Property Width As Integer
    Public Property Name As String

    ''' <summary>
    ''' Means Servers and Cameras
    ''' </summary>
    Public Property FacilityMapItems As List(Of FacilityMapItem)

    Public Property MapData As Byte()

    Public ReadOnly Property MapImage As Image
        Get
            Try
                If (Me.MapData Is Nothing) Then
                    Return Nothing
                End If

                ' A new Bitmap is built on every access, and bytes that are not a readable image
                ' yield Nothing instead of an exception.
                Return New Bitmap(New IO.MemoryStream(MapData))
            Catch ex As Exception
                Return Nothing
            End Try
        End Get
    End Property


End Class
