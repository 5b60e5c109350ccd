''' <summary>
''' Reflected (LSB-first) CRC-16: the polynomial is given in its reflected form, e.g. &amp;H8408
''' for CCITT, and the register starts at seed.
''' </summary>
<CLSCompliant(False)>
Public Class CRC16
    Public Const DEFAULT_POLY As UInt16 = &H8408US

    Public Shared Function Calculate(ByVal data() As Byte, ByVal length As Integer, ByVal poly As UInt16, ByVal seed As UInt16) As UInt16
        Dim crc As Integer = seed
        For i As Integer = 0 To length - 1
            crc = crc Xor data(i)
            For b As Integer = 0 To 7
                If (crc And 1) <> 0 Then
                    crc = (crc >> 1) Xor poly
                Else
                    crc = crc >> 1
                End If
            Next
        Next
        Return CUShort(crc And &HFFFF)
    End Function

    Public Shared Function Calc(ByVal data() As Byte, ByVal length As Integer, ByVal seed As UInt16) As UInt16
        Return Calculate(data, length, DEFAULT_POLY, seed)
    End Function
End Class
