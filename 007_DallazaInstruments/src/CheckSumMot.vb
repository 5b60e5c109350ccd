''' <summary>
''' Checksum delle frame in formato Motorola: complemento a 255 della somma dei byte espressi in esadecimale
''' </summary>
Public Class CheckSumMot

    ''' <summary>
    ''' Reads the string as pairs of hex digits, taking any non-digit as an upper-case A-F. It sums
    ''' the byte values and returns 255 minus the low byte of the sum, 0 to 255: "0500000020" sums
    ''' to 0x25 = 37, giving 218 (DA). An odd length makes Chars(i + 1) run past the end.
    ''' </summary>
    Public Shared Function Calculate(ByVal SetupString As String) As Integer
        Dim i As Integer
        Dim iCheckSum As Integer = 0

        For i = 0 To SetupString.Length - 1 Step 2
            Dim iByte As Integer, iChar As Integer
            'prima cifra esadecimale
            iChar = AscW(SetupString.Chars(i))
            If iChar >= 48 And iChar <= 57 Then
                iByte = (iChar - 48) * 16
            Else
                iByte = (iChar - 65 + 10) * 16
            End If
            'seconda cifra esadecimale
            iChar = AscW(SetupString.Chars(i + 1))
            If iChar >= 48 And iChar <= 57 Then
                iByte = iByte + (iChar - 48)
            Else
                iByte = iByte + (iChar - 65 + 10)
            End If
            iCheckSum += iByte
        Next

        Return 255 - iCheckSum Mod 256
    End Function

    ''' <summary>
    ''' The bytes are decoded as ASCII hex text and then summed as above, not added as raw values.
    ''' </summary>
    Public Shared Function Calculate(ByVal SetupStream() As Byte) As Integer
        Return CheckSumMot.Calculate((New System.Text.ASCIIEncoding).GetString(SetupStream))
    End Function

    Public Shared Function IsRight(ByVal SetupStream() As Byte, ByVal Value As Integer) As Boolean
        Return CheckSumMot.Calculate(SetupStream) = Value
    End Function

    Public Shared Function IsRight(ByVal SetupString As String, ByVal Value As Integer) As Boolean
        Return CheckSumMot.Calculate(SetupString) = Value
    End Function

End Class
