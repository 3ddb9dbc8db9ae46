' Picks an event icon from two bound values: a system type in slot 0 and an event title in slot 1.
' The people and vehicle types each map straight to one icon. The AIVMD and sound types need the
' title to choose among their icons. Each icon is a resource bitmap turned into an image source
' through BaseViewModel.BitmapToImageSource, and anything unmatched gives Nothing.
Imports System.Globalization
Imports System.Windows
Imports System.Windows.Data

Public Class IconUpdateChangeConverter
    Implements IMultiValueConverter

    Public Function Convert(values() As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IMultiValueConverter.Convert
        ' At least two values are required, and with fewer the method returns Nothing.
        If values IsNot Nothing AndAlso values.Count > 1 Then
            Dim systemType As Constants.SystemType = values(0)
            ' The title is read for every type but only matters for AIVMD and sound.
            Dim eventType As String = values(1)
            Select Case systemType
                Case Constants.SystemType.People
                    Return BaseViewModel.BitmapToImageSource(My.Resources.PeopleIcon)
                Case Constants.SystemType.Vehicle
                    Return BaseViewModel.BitmapToImageSource(My.Resources.VehicleIcon)
                Case Constants.SystemType.Aivmd
                    ' Titles are compared with the current resource strings, so the bound title
                    ' must be that exact text. For example, a title equal to
                    ' AIVMDLoiteringDetectionTitle gives the loitering icon.
                    Select Case eventType
                        Case My.Resources.AIVMDIntruderDetectionTitle
                            Return BaseViewModel.BitmapToImageSource(My.Resources.IntruderIcon)
                        Case My.Resources.AIVMDLoiteringDetectionTitle
                            Return BaseViewModel.BitmapToImageSource(My.Resources.LoiteringIcon)
                        Case My.Resources.AIVMDCrossLineDetecitonTitle
                            Return BaseViewModel.BitmapToImageSource(My.Resources.CrossLineIcon)
                        Case My.Resources.AIVMDDirectionDectectionTitle
                            Return BaseViewModel.BitmapToImageSource(My.Resources.DirectionIcon)
                        ' An unknown AIVMD title leaves both Select blocks and ends at Return
                        ' Nothing. An unknown sound title does the same.
                        Case Else
                    End Select
                Case Constants.SystemType.Sound
                    Select Case eventType
                        Case My.Resources.SoundGunShotTitle
                            Return BaseViewModel.BitmapToImageSource(My.Resources.GunShotIcon)
                        Case My.Resources.SoundVehicleHornTitle
                            Return BaseViewModel.BitmapToImageSource(My.Resources.VehicleHornIcon)
                        Case My.Resources.SoundGlassBreakTitle
                            Return BaseViewModel.BitmapToImageSource(My.Resources.GlassBreakIcon)
                        Case My.Resources.SoundYellTitle
                            Return BaseViewModel.BitmapToImageSource(My.Resources.YellIcon)
                        Case My.Resources.SoundAudioDetectionTitle
                            Return BaseViewModel.BitmapToImageSource(My.Resources.AudioIcon)
                        Case Else
                    End Select
                Case Else
            End Select
        End If

        Return Nothing
    End Function

    Public Function ConvertBack(value As Object, targetTypes() As Type, parameter As Object, culture As CultureInfo) As Object() Implements IMultiValueConverter.ConvertBack
        ' One DoNothing per target type leaves every source unchanged.
        Return Enumerable.Repeat(Binding.DoNothing, targetTypes.Length).ToArray()
    End Function
End Class
