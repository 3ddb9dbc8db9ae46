''' <summary>
''' A nullable Boolean to Visibility: True shows, False and Nothing collapse. The same rule as
''' BoolToVisibilityConverter, under the name SearchPeopleControl.xaml uses.
''' </summary>
Public Class BoolNullableToVisibilityConverter
    Inherits BoolToVisibilityConverter
End Class
