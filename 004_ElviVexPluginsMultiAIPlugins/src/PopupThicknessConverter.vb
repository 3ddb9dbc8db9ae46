' Picks a border thickness from the plugin workspace type. Forensic and PlugIn get a 1-unit border
' on all sides. Every other workspace type, a null value or a value of another type gets only a
' 1-unit bottom border.
Imports System.Globalization
Imports System.Windows
Imports System.Windows.Data

Public Class PopupThicknessConverter
  Implements IValueConverter

#Region "Implement IValueConverter"

  Public Function Convert(value As Object, targetType As System.Type, parameter As Object, culture As System.Globalization.CultureInfo) As Object Implements System.Windows.Data.IValueConverter.Convert
    ' The runtime type must be exactly PluginWorkspaceType, so a boxed integer with the same
    ' numeric value does not match.
    If value IsNot Nothing AndAlso value.GetType() Is GetType(Constants.PluginWorkspaceType) Then
      Dim workspaceType As Constants.PluginWorkspaceType = CType(value, Constants.PluginWorkspaceType)
      Select Case workspaceType
        Case Constants.PluginWorkspaceType.Forensic, Constants.PluginWorkspaceType.PlugIn
          Return New Thickness(1)
      End Select
    End If

    Return New Thickness(0, 0, 0, 1)
  End Function

  Public Function ConvertBack(value As Object, targetType As System.Type, parameter As Object, culture As System.Globalization.CultureInfo) As Object Implements System.Windows.Data.IValueConverter.ConvertBack
    Return System.Windows.Data.Binding.DoNothing
  End Function
#End Region

End Class
