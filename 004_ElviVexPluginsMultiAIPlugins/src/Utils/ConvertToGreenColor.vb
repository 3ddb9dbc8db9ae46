Namespace Utils
    ''' <summary>
    ''' True gives the green border "#4DA69A", False or Nothing grey: IconBorderColorConverter's
    ''' rule, under the name SearchFaceControl.xaml uses.
    ''' </summary>
    Public Class ConvertToGreenColor
        Inherits IconBorderColorConverter
    End Class
End Namespace
