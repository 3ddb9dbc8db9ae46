''' <summary>
''' File format of an exported clip: MP4 video or the recorder's own format (N3R for the ASM300
''' recorders, G64X for Genetec).
''' </summary>
Public Enum ExportDestinationTypes
    MP4
    N3R
    G64X
End Enum
