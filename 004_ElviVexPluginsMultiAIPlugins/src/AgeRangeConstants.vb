''' <summary>
''' Holds age-range labels as string constants rather than numbers, so callers compare or display
''' them as text. The first group gives each multiple of ten from 10 to 100, plus "100+" and "-" for
''' an undefined age. The second group gives the value one below each of 10 through 100.
''' </summary>
Public Class AgeRangeConstants
    Public Const UndefinedAge As String = "-"
    Public Const TenAge As String = "10"
    Public Const TwentyAge As String = "20"
    Public Const ThirtyAge As String = "30"
    Public Const FourtyAge As String = "40"
    Public Const FiftyAge As String = "50"
    Public Const SixtyAge As String = "60"
    Public Const SeventyAge As String = "70"
    Public Const EightyAge As String = "80"
    Public Const NinetyAge As String = "90"
    Public Const OneHundreddAge As String = "100"
    Public Const OneHundredPlusAge As String = "100+"
    Public Const NineAge As String = "9"
    Public Const NineteenAge As String = "19"
    Public Const TwentyNineAge As String = "29"
    Public Const ThirtyNineAge As String = "39"
    Public Const FourtyNineAge As String = "49"
    Public Const FiftyNineAge As String = "59"
    Public Const SixtyNineAge As String = "69"
    Public Const SeventyNineAge As String = "79"
    Public Const EightyNineAge As String = "89"
    Public Const NinetyNineAge As String = "99"
End Class
