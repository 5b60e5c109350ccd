' Converts between values and hex-digit strings in which every two characters are one byte.
' Multi-byte numbers are kept least significant byte first, so the readers reverse byte order
' before parsing and the writers emit the low byte first. Floats and doubles go through their IEEE
' 754 bit layouts, which are decoded and built by hand from sign, biased exponent and mantissa. An
' optional addval offset is added when reading and taken off when writing.
Imports Dallaza

Public Class ByteAsciiEncoding
    ''' <summary>
    ''' Reads a bit field from the first byte. The lowest set bit of Mask gives the shift, so byte
    ''' &amp;H2A with Mask &amp;H30 masks to &amp;H20, and dividing by 16 gives 2. Then addval is
    ''' added, and the sum must fit in a Byte.
    ''' </summary>
    Public Shared Function BytesToBit(ByVal ByteAsciiString As String, ByVal Mask As Byte, ByVal addval As String) As Byte
        Dim en As New HexEncoding
        Dim ret() As Byte
        Dim valdec As Integer
        Dim add As Integer = 0
        If addval <> "" Then
            add = Integer.Parse(addval)
        End If
        ret = en.GetBytes(ByteAsciiString, valdec)
        Dim mc As Integer = 0
        While mc < 8
            If (Mask And CInt(Math.Pow(2, mc))) > 0 Then
                Exit While
            End If
            mc += 1
        End While

        Return ((ret(0) And Mask) \ CInt(Math.Pow(2, mc)) + add)
    End Function


    ''' <summary>
    ''' Shifts the value up to the mask's lowest set bit and masks it, returning decimal text, so 2
    ''' with Mask &amp;H30 gives 32.
    ''' </summary>
    Public Shared Function BitToBytes(ByVal BinaryByte As Byte, ByVal Mask As Byte) As String
        Dim mc As Integer = 0
        While mc < 8
            If (Mask And CInt(Math.Pow(2, mc))) > 0 Then
                Exit While
            End If
            mc += 1
        End While

        Return CStr(BinaryByte * CInt(Math.Pow(2, mc)) And Mask)
    End Function

    Public Shared Function BytesToNumber(ByVal ByteAsciiString As String, ByVal addval As String, Optional hassign As Boolean = False) As Long
        ' Digits are taken in groups of four, and any leftover past a multiple of four is ignored.
        ' A string shorter than four is parsed as it stands, and more than eight groups returns 0
        ' without the offset.
        Dim cnt As Integer = ByteAsciiString.Length \ 4
        Dim ix As Integer
        Dim toconv As String = ""
        Dim add As Long = 0
        Dim ret As Long = 0

        If cnt > 8 Then
            Return ret
        End If

        If addval <> "" Then
            add = CLng(addval)
        End If

        If cnt = 0 Then
            toconv = ByteAsciiString
        Else
            ' Taking groups from last to first and swapping the two bytes of each reverses the
            ' byte order, so 78563412 becomes 12345678.
            For ix = cnt - 1 To 0 Step -1
                toconv = toconv + _
                           ByteAsciiString.Substring((ix * 4) + 2, 2) + _
                           ByteAsciiString.Substring(ix * 4, 2)
            Next
        End If

        ' A top digit of 8 or more is padded with F to 16 digits so the 64-bit parse is negative:
        ' FEFF reads -2 with hassign and 65534 without.
        If (hassign = True) Then
            Dim ch2 As String = toconv.Substring(0, 1)
            Dim k = CInt("&H" & ch2)
            If (k > 7) Then
                While (toconv.Length < 16)
                    toconv = "F" & toconv
                End While
            End If
        End If

        ret = CLng("&H" + toconv)

        ret = ret + add

        Return ret
    End Function

    Public Shared Function BytesToHexNumber(ByVal ByteAsciiString As String, ByVal addval As String) As Long
        Dim cnt As Integer = ByteAsciiString.Length \ 4
        Dim ix As Integer

        Dim add As Long = 0
        If addval <> "" Then
            add = CLng(addval)
        End If

        Dim toconv As String = ""
        If cnt = 0 Then
            toconv = ByteAsciiString
        Else
            For ix = cnt - 1 To 0 Step -1
                toconv = toconv + _
                           ByteAsciiString.Substring((ix * 4) + 2, 2) + _
                           ByteAsciiString.Substring(ix * 4, 2)
            Next
        End If
        ' The reversed digits are parsed as decimal, so 3412 gives 1234, and any digit A to F
        ' makes CLng throw.
        Dim ret As Long = CLng(toconv)
        ret = ret + add
        Return ret
    End Function

    Public Shared Function BytesToFloatNumber(ByVal ByteAsciiString As String) As Double
        Dim valsingle As Integer = CInt(ByteAsciiEncoding.BytesToNumber(ByteAsciiString, "0", True))
        Dim ret As Double = 0

        ' Zero returns early, because the implied leading 1 would otherwise decode it as 2^-127.
        If valsingle = 0 Then
            Return ret
        End If

        ' The value is built from the sign bit, eight exponent bits less the bias 127, and 23
        ' mantissa bits as a fraction added to 1. For example, 0000803F reverses to 3F800000, with
        ' exponent 0 and mantissa 0, giving 1.0.
        Dim sign = valsingle And Integer.MinValue
        Dim exponent = valsingle And &H7F800000
        exponent = exponent \ &H800000
        exponent -= 127
        Dim mantis As Double = valsingle And &H7FFFFF
        mantis *= 2 ^ -23
        mantis += 1
        mantis *= 2 ^ exponent
        If (sign <> 0) Then
            mantis *= -1
        End If
        Return mantis

    End Function

    Public Shared Function BytesToDoubleNumber(ByVal ByteAsciiString As String) As Double
        ' No sign extension is needed, since 16 digits with the top bit set already parse as a
        ' negative Long. The layout uses 11 exponent bits, bias 1023 and 52 mantissa bits, so
        ' 000000000000F03F gives 1.0.
        Dim valdouble As Long = ByteAsciiEncoding.BytesToNumber(ByteAsciiString, "0")
        Dim ret As Double = 0

        If valdouble = 0 Then
            Return ret
        End If

        Dim sign = valdouble And Long.MinValue
        Dim exponent = valdouble And &H7FF0000000000000L
        exponent = exponent \ &H10000000000000L
        exponent -= 1023
        Dim mantis As Double = valdouble And &HFFFFFFFFFFFFFL
        mantis *= 2 ^ -52
        mantis += 1
        mantis *= 2 ^ exponent

        If (sign <> 0) Then
            mantis *= -1
        End If

        Return mantis
    End Function

    Public Shared Function NumberToBytes(ByVal ByteAsciiNumber As Long, ByVal Lenght As Integer, Optional ByVal addval As String = "") As String
        Dim ret As String = ""
        ' Values below the offset pass through unchanged, and others are reduced by it: with
        ' addval 10, 12 becomes 2 and 5 stays 5.
        If addval <> "" Then
            If ByteAsciiNumber < CInt(addval) Then
                ByteAsciiNumber += CInt(addval)
            End If
            ByteAsciiNumber = ByteAsciiNumber - CInt(addval)
        End If

        Dim toconv As String = Hex(ByteAsciiNumber)
        If toconv.Length Mod 2 <> 0 Then
            toconv = "0" & toconv
        End If
        Dim ix As Integer
        ' Byte pairs are read from the end, cut to Lenght bytes and padded on the right with 00,
        ' so &H1234 with Lenght 4 gives 34120000.
        For ix = toconv.Length - 1 To 0 Step -2
            If ret.Length >= 2 * Lenght Then
                Exit For
            End If
            ret = ret + toconv.Substring(ix - 1, 2)
        Next

        If ret.Length < Lenght * 2 Then
            ret = ret + New String("0", Lenght * 2 - ret.Length)
        End If

        Return ret
    End Function

    Public Shared Function HexNumberToBytes(ByVal ByteAsciiNumber As Long, ByVal Lenght As Integer, addval As String) As String
        Dim ret As String = ""
        If addval <> "" Then
            If ByteAsciiNumber < CInt(addval) Then
                ByteAsciiNumber += CInt(addval)
            End If
            ByteAsciiNumber = ByteAsciiNumber - CInt(addval)
        End If
        ' Decimal digits are treated as byte pairs, so 1234 gives 3412, and unlike NumberToBytes
        ' the result is not cut to Lenght bytes.
        Dim toconv As String = ByteAsciiNumber.ToString
        If toconv.Length Mod 2 <> 0 Then
            toconv = "0" & toconv
        End If
        Dim ix As Integer
        For ix = toconv.Length - 1 To 0 Step -2
            ret = ret + toconv.Substring(ix - 1, 2)
        Next

        If ret.Length < Lenght * 2 Then
            ret = ret + New String("0", Lenght * 2 - ret.Length)
        End If

        Return ret
    End Function

    Public Shared Function FloatDoubleToBytes(ByVal ByteAscii As String, ByVal Lenght As Integer) As String
        Dim val As Double = 0
        Dim d As String = "1.1"
        Dim dsep As String = "."
        Dim dres As Double = 0
        ' Parsing "1.1" shows whether the current culture uses "." as its decimal separator (one
        ' that groups thousands with "." reads 11). If not, "." in the input is turned into ",".
        If Not Double.TryParse(d, dres) OrElse dres <> 1.1 Then
            dsep = ","
            ByteAscii = ByteAscii.Replace(".", dsep)
        End If
        If Not Double.TryParse(ByteAscii, val) Then
            val = 0
        End If

        Dim sign = False
        Dim ret = ""
        Dim exponent = 0
        Dim valdouble As Long
        Dim valsingle As Integer

        If val < 0 Then
            val = -val
            sign = True
        End If
        ' The binary form is normalized to 1.xxx. Moving the point left raises the exponent, and
        ' dropping a leading 0 lowers it, so 5.75 (101.11) becomes 1.0111 with exponent 2.
        Dim bstr = DoubleToBinaryString(val, 10, 64)
        If val <> 0 Then
            While bstr.StartsWith("1.") = False
                Dim pos = bstr.IndexOf(".")
                If pos > 1 Then
                    bstr = bstr.Substring(0, pos - 1) + "." + bstr.Substring(pos - 1, 1) + bstr.Substring(pos + 1)
                    exponent += 1
                Else
                    bstr = bstr.Substring(2, 1) + "." + bstr.Substring(3)
                    exponent -= 1
                End If
            End While
        End If
        Dim mantislen = 23
        If Lenght = 8 Then mantislen = 52

        ' The bits after 1. are truncated, not rounded, to 52 bits for Lenght 8 and to 23 bits for
        ' any other Lenght, then padded with zeros. Zero keeps exponent field 0 and so encodes as
        ' all zero bytes.
        bstr = bstr.Substring(2)
        If bstr.Length > mantislen Then bstr = bstr.Substring(0, mantislen)
        While bstr.Length < mantislen
            bstr = bstr & "0"
        End While
        Dim vexp = exponent
        If val <> 0 Then
            If Lenght = 8 Then
                vexp += 1023
            Else
                vexp += 127
            End If
        End If

        Dim vint1 = BinaryStringToInt(bstr)
        ' For 5.75 as a single, (2+127)*2^23 plus mantissa &H380000 is &H40B80000, written as
        ' 0000B840. Adding MinValue to the nonnegative pattern sets the sign bit.
        If (Lenght = 8) Then
            valdouble = vexp
            valdouble *= CLng(2 ^ 52)
            valdouble += vint1
            If sign Then
                valdouble += Long.MinValue
            End If
            ret = NumberToBytes(valdouble, Lenght, "0")
        Else
            valsingle = vexp
            valsingle *= CInt(2 ^ 23)
            valsingle += CInt(vint1)
            If sign Then
                valsingle += Integer.MinValue
            End If

            ret = NumberToBytes(valsingle, Lenght, "0")
        End If
        Return ret
    End Function

    ''' <summary>
    ''' Expands each hex digit to four bits and strips leading zeros but keeps at least one digit,
    ''' so 5 gives 101 and 0 gives 0.
    ''' </summary>
    Public Shared Function IntToBinaryString(ByVal val As Long) As String
        Dim v As String
        Dim ret As String

        v = Hex(val)
        ret = ""
        For ix As Integer = 0 To v.Length - 1
            Select Case v.ToUpper(Globalization.CultureInfo.InvariantCulture).Chars(ix)
                Case "0"c
                    ret = ret & "0000"
                Case "1"c
                    ret = ret & "0001"
                Case "2"c
                    ret = ret & "0010"
                Case "3"c
                    ret = ret & "0011"
                Case "4"c
                    ret = ret & "0100"
                Case "5"c
                    ret = ret & "0101"
                Case "6"c
                    ret = ret & "0110"
                Case "7"c
                    ret = ret & "0111"
                Case "8"c
                    ret = ret & "1000"
                Case "9"c
                    ret = ret & "1001"
                Case "A"c
                    ret = ret & "1010"
                Case "B"c
                    ret = ret & "1011"
                Case "C"c
                    ret = ret & "1100"
                Case "D"c
                    ret = ret & "1101"
                Case "E"c
                    ret = ret & "1110"
                Case "F"c
                    ret = ret & "1111"
            End Select
        Next

        If ret.Length > 1 Then
            While ret.Substring(0, 1) = "0" AndAlso ret.Length > 1
                ret = ret.Substring(1)
            End While
        End If

        Return ret
    End Function

    ''' <summary>
    ''' Reads digits most significant first, and any character other than 1 counts as 0, so 101
    ''' gives 5.
    ''' </summary>
    Public Shared Function BinaryStringToInt(ByVal svalue As String) As Long
        Dim ret As Long = 0
        While svalue.Length > 0
            ret *= 2
            If svalue.Substring(0, 1) = "1" Then
                ret += 1
            End If

            If svalue.Length > 1 Then
                svalue = svalue.Substring(1)
            Else
                svalue = ""
            End If
        End While

        Return ret
    End Function

    Public Shared Function DoubleToBinaryString(ByVal val As Double, ByVal decimals10 As Integer, ByVal decimals2 As Integer) As String
        ' The integer part must fit in Long, or CLng throws an OverflowException.
        Dim pint As Long = CLng(Fix(val))
        Dim pval As Double = val - pint

        Dim sint As String = IntToBinaryString(pint)
        Dim sval As String = ""
        Dim i As Integer
        ' The fraction is doubled decimals2+1 times, and each step emits its integer bit, so 0.75
        ' gives 11 followed by zeros.
        For i = 0 To decimals2
            pval = pval * 2
            If pval >= 1 Then
                sval = sval & "1"
                pval = pval - 1
            Else
                sval = sval & "0"
            End If
        Next

        Return sint & "." & sval
    End Function

    ''' <summary>
    ''' Each hex digit pair becomes the character with that code, so 4142 gives AB, and an odd
    ''' length makes the last Substring throw.
    ''' </summary>
    Public Shared Function BytesToString(ByVal ByteAsciiString As String) As String
        Dim sr As String = ""

        Dim i As Integer
        Dim c As Char
        For i = 0 To ByteAsciiString.Length - 1 Step 2
            Dim a = CInt("&H" & ByteAsciiString.Substring(i, 1))
            Dim b = CInt("&H" & ByteAsciiString.Substring(i + 1, 1))
            c = ChrW(a * 16 + b)
            sr = sr + c
        Next

        Return sr
    End Function

    ''' <summary>
    ''' Emits exactly Lenght character codes as two hex digits each, padding with 00 past the text's
    ''' end and dropping characters beyond Lenght, so AB with Lenght 3 gives 414200. Codes above 255
    ''' give more than two digits.
    ''' </summary>
    Public Shared Function StringToBytes(ByVal AsciiByteString As String, ByVal Lenght As Integer) As String
        Dim sr As String = ""
        Dim a As Integer

        For i As Integer = 0 To Lenght - 1
            If i < AsciiByteString.Length Then
                a = AscW(AsciiByteString.Substring(i, 1))

                sr = sr & Hex(a).ToString.PadLeft(2, "0"c)
            Else
                sr = sr & "00"
            End If
        Next

        Return sr
    End Function
End Class
