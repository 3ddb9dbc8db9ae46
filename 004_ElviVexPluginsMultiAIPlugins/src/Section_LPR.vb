''' <summary>
''' Has no members, so Newtonsoft.Json writes an instance as an empty JSON object.
''' </summary>
Public Class Section_LPR

End Class
