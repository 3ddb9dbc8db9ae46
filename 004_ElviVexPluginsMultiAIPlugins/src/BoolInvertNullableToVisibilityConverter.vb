''' <summary>
''' A nullable Boolean to Visibility, inverted: True collapses, False and Nothing show. That is
''' BooleanToVisible's rule, under the name SearchPeopleControl.xaml uses.
''' </summary>
Public Class BoolInvertNullableToVisibilityConverter
    Inherits BooleanToVisible
End Class
