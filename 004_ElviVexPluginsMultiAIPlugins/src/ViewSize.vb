''' <summary>
''' Each value equals its size in pixels, so converting it to Integer gives the pixel count. Size0
''' is the default.
''' </summary>
Public Enum ViewSize
    ''' <summary>
    '''     No size specified.
    ''' </summary>
    Size0 = 0
    ''' <summary>
    '''     16 pixels.
    ''' </summary>
    Size16 = 16
    ''' <summary>
    '''     32 pixels.
    ''' </summary>
    Size32 = 32
    ''' <summary>
    '''     48 pixels.
    ''' </summary>
    Size48 = 48

End Enum
