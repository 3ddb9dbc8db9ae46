''' <summary>
''' The texts of the thumbnail detail's research options (ThumbnailDetailControl.xaml): search with
''' every attribute of the person, or with fewer attributes so that fewer results are missed.
''' </summary>
Public NotInheritable Class ResourceString
    Public Shared ReadOnly Property Normal As String
        Get
            Return My.Resources.DisplayTextNormal
        End Get
    End Property

    Public Shared ReadOnly Property LessMissingResult As String
        Get
            Return My.Resources.LessMissingResult
        End Get
    End Property
End Class
