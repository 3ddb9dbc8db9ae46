' Combines two bound values into a border brush. A Boolean True at index 1 wins and gives
' "#6464E6". Otherwise, a PluginWorkspaceType at index 0 of Forensic or PlugIn gives "#373737".
' Every other case returns the string "Transparent".
Imports System.Globalization
Imports System.Windows
Imports System.Windows.Media
Imports System.Windows.Data

Public Class CameraBorderColorConverter
  Implements IMultiValueConverter

#Region "Implement IValueConverter"
  Public Function Convert(values() As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IMultiValueConverter.Convert

    If values IsNot Nothing Then
      ' The array must hold at least two items, because index 1 is read with no length check. When
      ' index 1 is not True, values(0) must not be Nothing, because GetType is called on it.
      If TypeOf values(1) Is Boolean AndAlso CBool(values(1)) Then
        Return CType(New BrushConverter().ConvertFrom("#6464E6"), Brush)
      Else
        If values(0).GetType() Is GetType(Constants.PluginWorkspaceType) Then
          Dim workspaceType As Constants.PluginWorkspaceType = CType(values(0), Constants.PluginWorkspaceType)
          Select Case workspaceType
            Case Constants.PluginWorkspaceType.Forensic, Constants.PluginWorkspaceType.PlugIn
              Return CType(New BrushConverter().ConvertFrom("#373737"), Brush)
          End Select
        End If
      End If
    End If

    Return "Transparent"
  End Function

  ''' <summary>
  ''' Returns one DoNothing per target type, so no source is updated.
  ''' </summary>
  Public Function ConvertBack(value As Object, targetTypes() As Type, parameter As Object, culture As CultureInfo) As Object() Implements IMultiValueConverter.ConvertBack
    Return Enumerable.Repeat(System.Windows.Data.Binding.DoNothing, targetTypes.Length).ToArray()
  End Function

#End Region

End Class
