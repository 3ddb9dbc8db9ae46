Imports System.Globalization
Imports System.Windows
Imports System.Windows.Data

''' <summary>
''' Using for convert radius corner conner radius of button
''' </summary>
Public Class ButtonRadiusConverter
  Implements IValueConverter

#Region "Implement IValueConverter"

  ''' <summary>
  ''' CornerRadius takes top-left, top-right, bottom-right, bottom-left. So "OKButtonMessageBox"
  ''' rounds both bottom corners by 5, "YesButtonMessageBox" rounds only the bottom-left,
  ''' "NoButtonMessageBox" only the bottom-right, and the two Clear buttons round the bottom-left by
  ''' 8.
  ''' </summary>
  Public Function Convert(value As Object, targetType As System.Type, parameter As Object, culture As System.Globalization.CultureInfo) As Object Implements IValueConverter.Convert
    ' Only a real String is matched, exactly and case-sensitively. Any other type, or a name not
    ' listed, falls through to a square radius of 0.
    If value IsNot Nothing AndAlso value.GetType() Is GetType(String) Then
      Select Case value.ToString
        Case "OKButtonMessageBox"
          Return New CornerRadius(0, 0, 5, 5)
        Case "YesButtonMessageBox", "CancelButtonPreferenceWindow"
          Return New CornerRadius(0, 0, 0, 5)
        Case "ClearButtonLiveEventTab", "ClearButtonPastEventTab"
          Return New CornerRadius(0, 0, 0, 8)
        Case "NoButtonMessageBox", "SaveButtonPreferenceWindow"
          Return New CornerRadius(0, 0, 5, 0)
      End Select
    End If

    Return New CornerRadius(0, 0, 0, 0)
  End Function

  Public Function ConvertBack(value As Object, targetType As System.Type, parameter As Object, culture As System.Globalization.CultureInfo) As Object Implements IValueConverter.ConvertBack
    Return System.Windows.Data.Binding.DoNothing
  End Function
#End Region

End Class
