''' <summary>
''' One named setting value, as ASM300ImageAnalytic keeps its box colours (key "FaceBorderColor", value
''' "#FF00FF") in an XML file. The parameterless constructor is the one XmlSerializer uses.
''' </summary>
Public Class KeyVaultSetting
    Public Sub New()
    End Sub

    Public Sub New(key As String, value As String)
        Me.Key = key
        Me.Value = value
    End Sub

    Public Property Key As String
    Public Property Value As String
End Class
