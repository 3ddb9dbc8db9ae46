' Maps an alarm status to localized display text. The status is matched by its ToString text, and
' only the exact, case-sensitive values "checked", "unchecked" and "viewed" pick their own
' resources. Any other value, and Nothing, gets the new-status text.
Imports System.Globalization
Imports System.Windows.Data

Public Class AlarmStatusConverter
  Implements IValueConverter

#Region "Implement IValueConverter"

  Public Function Convert(value As Object, targetType As System.Type, parameter As Object, culture As System.Globalization.CultureInfo) As Object Implements System.Windows.Data.IValueConverter.Convert
    If value IsNot Nothing Then
      Select Case value.ToString
        Case "checked"
          Return My.Resources.DisplayTextNotificationStatusClosed
        Case "unchecked"
          Return My.Resources.DisplayTextNotificationStatusNew
        Case "viewed"
          Return My.Resources.DisplayTextNotificationViewed
        Case Else
          Return My.Resources.DisplayTextNotificationStatusNew
      End Select
    End If

    Return My.Resources.DisplayTextNotificationStatusNew
  End Function

  ''' <summary>
  ''' Conversion runs one way only: Binding.DoNothing means edits in the target never write back to
  ''' the source.
  ''' </summary>
  Public Function ConvertBack(value As Object, targetType As System.Type, parameter As Object, culture As System.Globalization.CultureInfo) As Object Implements System.Windows.Data.IValueConverter.ConvertBack
    Return System.Windows.Data.Binding.DoNothing
  End Function
#End Region

End Class
