''' <summary>
''' Field encoders for the command frames: each byte of the value becomes one character, most
''' significant byte first, as PeekInt16 and PeekInt32 read them. Chr maps each byte through the
''' same ANSI code page that SendCommand encodes with, so every character goes out as its byte.
''' </summary>
Public Module OBVODEXCmdBuf
    Public Function BinUINT8(ByVal value As Integer) As String
        Return Chr(value And &HFF)
    End Function

    Public Function BinUINT16(ByVal value As Integer) As String
        Return BinUINT8(value >> 8) + BinUINT8(value)
    End Function

    Public Function BinUINT32(ByVal value As Integer) As String
        Return BinUINT16(value >> 16) + BinUINT16(value)
    End Function

    Public Function BinINT8(ByVal value As Integer) As String
        Return BinUINT8(value)
    End Function

    Public Function BinINT16(ByVal value As Integer) As String
        Return BinUINT16(value)
    End Function

    Public Function BinINT32(ByVal value As Integer) As String
        Return BinUINT32(value)
    End Function
End Module
