''' <summary>
''' Selects the output format for a converter: G64X or Mp4.
''' </summary>
Public Enum ConverterTypes
    G64X
    Mp4
End Enum
