''' <summary>
''' Conversions between decimal, hex and bit strings used to build and decode frames.
''' </summary>
Module COM
    ''' <summary>
    ''' Left-pads s with "0" to n characters; a longer s is returned as it is.
    ''' </summary>
    Public Function Zero(ByVal s As String, ByVal n As Integer) As String
        Return s.PadLeft(n, "0"c)
    End Function

    ''' <summary>
    ''' Four bits per hex digit, e.g. "A5" gives "10100101".
    ''' </summary>
    Public Function Binaire(ByVal hexText As String) As String
        Dim result As String = ""
        For Each c As Char In hexText
            result &= Zero(Convert.ToString(Convert.ToInt32(c.ToString, 16), 2), 4)
        Next
        Return result
    End Function

    ''' <summary>
    ''' One hex digit from four bits, e.g. "1010" gives "A".
    ''' </summary>
    Public Function Hexa(ByVal bits As String) As String
        Return Hex(Convert.ToInt32(bits, 2))
    End Function

    Public Function Hex2Dec(ByVal hexText As String) As Long
        If hexText = "" Then Return 0
        Return Convert.ToInt64(hexText, 16)
    End Function

    Public Function Dec2Hex(ByVal n As Long) As String
        Return Hex(n)
    End Function
End Module
