Partial Public Class Constants
    ''' <summary>
    ''' The search an attribute setting belongs to; AttributeSettingItem.Type holds its value.
    ''' </summary>
    Public Enum AttributeType As Integer
        People
        Face
        Vehicle
        LPR
    End Enum

    ''' <summary>
    ''' The gender choices of the face watchlist filter (RadioIscheckedToGenderConverter).
    ''' </summary>
    Public Enum Gender
        All
        Male
        Female
        Arbitrary
    End Enum
End Class
