Imports System.Globalization
Imports System.Windows
Imports System.Windows.Data

''' <summary>
''' Maps a radio button's checked state plus its converter parameter to a Constants.Gender value, so
''' each radio in a group names its own gender through the parameter.
''' </summary>
Public Class RadioIscheckedToGenderConverter
  Implements IValueConverter

#Region "Implement IValueConverter"

  Public Function Convert(value As Object, targetType As System.Type, parameter As Object, culture As System.Globalization.CultureInfo) As Object Implements System.Windows.Data.IValueConverter.Convert

    ' The parameter must be exactly "All", "Male", "Female" or "Arbitrary", compared
    ' case-sensitively. An unchecked radio or any other parameter returns Nothing.
    If value = True AndAlso parameter.ToString.Equals("All") Then
      Return Constants.Gender.All
    ElseIf value = True AndAlso parameter.ToString.Equals("Male") Then
      Return Constants.Gender.Male
    ElseIf value = True AndAlso parameter.ToString.Equals("Female") Then
      Return Constants.Gender.Female
    ElseIf value = True AndAlso parameter.ToString.Equals("Arbitrary") Then
      Return Constants.Gender.Arbitrary
    End If
    Return Nothing
  End Function

  Public Function ConvertBack(value As Object, targetType As System.Type, parameter As Object, culture As System.Globalization.CultureInfo) As Object Implements System.Windows.Data.IValueConverter.ConvertBack
    ' Nothing flows back from the target, so the source is left unchanged.
    Return System.Windows.Data.Binding.DoNothing
  End Function
#End Region

End Class
