' Holds vehicle-search result fields on top of SectionGetResponse: cameras, a thumbnail key,
' vehicle types and colors, and a day/night value.
Imports System.Windows.Controls.Primitives

Public Class SectionVehicleGetReponseItem
    Inherits SectionGetResponse

    ''' <summary>
    ''' The empty parentheses are an empty parameter list, so each such property is a single List,
    ''' not an array of lists.
    ''' </summary>
    Public Property cameras() As List(Of CameraSectionItem)

    Public Property thumbnail_key As String

    Public Property vehicle_type() As List(Of String)

    Public Property vehicle_color() As List(Of String)

    Public Property exculde_vehicle_color_select As String

    Public Property day_night As String
End Class
