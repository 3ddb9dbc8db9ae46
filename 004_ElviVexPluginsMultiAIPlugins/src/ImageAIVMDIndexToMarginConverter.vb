' Three multi-value converters produce tab margins. Two of them read a tab index from slot 0 and a
' tab tag string from slot 1. They return a small margin only when that index and tag pair is on
' their list, which gives listed tabs a gap on one or both sides. The third returns a zero
' thickness for any input. Every other combination, and input of the wrong types, gets an empty
' Thickness.
Imports System.Globalization
Imports System.Windows
Imports System.Windows.Data

Public Class AnalysisIndexToMarginConverter
    Implements IMultiValueConverter

    Public Function Convert(values() As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IMultiValueConverter.Convert
        ' Both type checks are exact, so a boxed Long or Double index, or a non-string tag, goes
        ' straight to the empty margin.
        If values IsNot Nothing AndAlso values.Count > 1 AndAlso TypeOf values(0) Is Integer AndAlso TypeOf values(1) Is String Then
            Dim index = values(0)
            ' For example, index 1 with tag "DetectedInfoTabTag" gets 2 on both sides, while index
            ' 1 with "CameraInfoTabTag" gets no margin.
            Select Case index
                Case 0
                    ' Tags are compared with ordinal, case-sensitive Equals, so they must match
                    ' these literals exactly.
                    If values(1).ToString().Equals("MapcontainerTabTag") OrElse values(1).ToString().Equals("DetectedInfoTabTag") Then
                        Return New Thickness(0, 0, 2, 0)
                    End If
                    Exit Select
                Case 1
                    If values(1).ToString().Equals("DetectedInfoTabTag") Then
                        Return New Thickness(2, 0, 2, 0)
                    End If
                    Exit Select
                Case 2
                    ' Index 2 only gets a left gap, which mirrors the right gap given to index 0.
                    If values(1).ToString().Equals("DetectedInfoTabTag") OrElse values(1).ToString().Equals("CameraInfoTabTag") Then
                        Return New Thickness(2, 0, 0, 0)
                    End If
                    Exit Select
                Case Else
                    Exit Select
            End Select
            ' This is reached when the pair is not listed, and it returns the same empty Thickness
            ' as bad input does.
            Return New Thickness()
        End If
        Return New Thickness()
    End Function

    Public Function ConvertBack(value As Object, targetTypes() As Type, parameter As Object, culture As CultureInfo) As Object() Implements IMultiValueConverter.ConvertBack
        Return Enumerable.Repeat(Binding.DoNothing, targetTypes.Length).ToArray()
    End Function
End Class

Public Class TabItemSelectedConverter
    Implements IMultiValueConverter

    Public Function Convert(values() As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IMultiValueConverter.Convert
        If values IsNot Nothing AndAlso values.Count > 1 AndAlso TypeOf values(0) Is Integer AndAlso TypeOf values(1) Is String Then
            Dim index = values(0)
            Select Case index
                Case 0
                    ' Index 0 with any of these three tags gets a 4-unit right margin. By
                    ' contrast, index 0 with "PastEventTabTag" gets no margin.
                    If values(1).ToString().Equals("LiveEventTabTag") OrElse values(1).ToString().Equals("ConnectionTabTag") OrElse values(1).ToString().Equals("RecordingSearchTabTag") Then
                        Return New Thickness(0, 0, 4, 0)
                    End If
                    Exit Select
                Case 1
                    ' Index 1 with any of these three tags gets a 4-unit left margin, which
                    ' mirrors the index 0 case.
                    If values(1).ToString().Equals("PastEventTabTag") OrElse values(1).ToString().Equals("EventMonitorTabTag") OrElse values(1).ToString().Equals("UserManagementTabTag") Then
                        Return New Thickness(4, 0, 0, 0)
                    End If
                    Exit Select
                Case Else
                    Exit Select
            End Select
            Return New Thickness()
        End If
        Return New Thickness()
    End Function

    Public Function ConvertBack(value As Object, targetTypes() As Type, parameter As Object, culture As CultureInfo) As Object() Implements IMultiValueConverter.ConvertBack
        Return Enumerable.Repeat(Binding.DoNothing, targetTypes.Length).ToArray()
    End Function
End Class

Public Class TabItemMergeBorderConverter
    Implements IMultiValueConverter

    Public Function Convert(values() As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IMultiValueConverter.Convert
        Return New Thickness(0)
    End Function

    Public Function ConvertBack(value As Object, targetTypes() As Type, parameter As Object, culture As CultureInfo) As Object() Implements IMultiValueConverter.ConvertBack
        Return Enumerable.Repeat(Binding.DoNothing, targetTypes.Length).ToArray()
    End Function
End Class
