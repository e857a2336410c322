Namespace SOG_UTIL
    '   SO_TYPE.H, 
    ' Software Object *.SOD File 
    '
    ' Header constants
    '

    Public Enum SogStreamMode
        SOD_EMPTY
        SOD_CLOSED
        SOD_WRITE
        SOD_READ
        SOD_READWRITE
    End Enum

    '
    ' End of stream information =
    '
    Public Enum FIELDIDTYPE As Byte
        SOD_ENDOFSTREAM = 0          ' No length (always zero
        SOD_BLOCKBEGIN = 1
        SOD_BLOCKEND = 2
    End Enum

End Namespace
