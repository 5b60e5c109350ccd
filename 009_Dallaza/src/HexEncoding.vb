' Converts between hexadecimal text and byte arrays. Parsing skips every character that IsHexDigit
' rejects, so separators such as spaces or dashes are tolerated. A trailing unpaired digit is
' dropped. GetByteCount predicts, under the same rules, the length that GetBytes returns.
' Formatting writes two uppercase digits per byte.
Imports System
Imports System.Text

Public Class HexEncoding

#Region "Methods"

    Public Function GetByteCount(ByVal HexString As String) As Integer
        Dim numHexChars As Integer
        Dim c As Char
        Dim d As Integer
        For d = 0 To HexString.Length - 1
            c = HexString(d)
            If IsHexDigit(c) Then
                numHexChars += 1
            End If
        Next
        ' An odd count loses its last digit: "ABC" has 3 digits, giving 1 byte.
        If numHexChars Mod 2 > 0 Then
            numHexChars -= 1
        End If
        Return numHexChars \ 2
    End Function 'GetByteCount

    ''' <summary>
    ''' Discarded counts the ignored non-hex characters, plus one for a dropped trailing digit. For
    ''' example, "0A-1" keeps "0A1", drops the final 1, and returns {&amp;H0A} with Discarded = 2.
    ''' </summary>
    Public Function GetBytes(ByVal hexString As String, ByRef Discarded As Integer) As Byte()
        Dim m As String = ""
        Discarded = 0
        Dim Ch As Char
        Dim Loc As Integer
        Dim pos As Integer
        Dim HN As String
        Dim Res() As Byte
        For Loc = 0 To hexString.Length - 1
            Ch = hexString(Loc)
            If IsHexDigit(Ch) Then
                m += Ch
            Else
                Discarded += 1
            End If
        Next
        If m.Length Mod 2 > 0 Then
            Discarded += 1
            m = m.Substring(0, m.Length - 1)
        End If
        ' With no digits left the upper bound is -1, and an empty array is returned.
        ReDim Res(m.Length \ 2 - 1)
        For Loc = 0 To Res.Length - 1
            HN = m.Substring(pos, 2)
            Res(Loc) = HexToByte(HN)
            pos += 2
        Next

        Return Res
    End Function 'GetBytes

    Public Overloads Function ToString(ByVal Bytes() As Byte) As String
        Dim m As String = ""
        Dim Loc As Integer
        For Loc = 0 To Bytes.Length - 1
            m += Bytes(Loc).ToString("X2")
        Next
        Return m
    End Function

    ''' <summary>
    ''' An empty string yields True because the loop never runs.
    ''' </summary>
    Public Function IsHexFormat(ByVal HexString As String) As Boolean
        Dim allHex As Boolean = True
        Dim Loc As Integer
        Dim Ch As Char
        For Loc = 0 To HexString.Length - 1
            Ch = HexString(Loc)
            If (Not IsHexDigit(Ch)) Then
                allHex = False
                Exit For
            End If
        Next

        Return allHex
    End Function 'IsHexFormat

    Public Function IsHexDigit(ByVal C As Char) As Boolean
        ' Upper-casing with the invariant culture lets a-f pass the same range test as A-F.
        C = Char.ToUpper(C, System.Globalization.CultureInfo.InvariantCulture)
        Dim m As Integer
        Dim A As Integer = AscW("A"c)
        Dim Zero As Integer = AscW("0"c)
        m = System.Convert.ToInt32(C)
        If (m >= A And m < (A + 6)) Then
            Return True
        ElseIf (m >= Zero And m < (Zero + 10)) Then
            Return True
        Else
            Return False
        End If
    End Function 'IsHexDigit

    Public Function HexToByte(ByVal HexString As String) As Byte
        If (HexString.Length > 2 OrElse HexString.Length <= 0) Then
            Throw New ArgumentException("hex must be 1 or 2 characters in length")
        End If
        Dim newByte As Byte = Byte.Parse(HexString, System.Globalization.NumberStyles.HexNumber)

        Return newByte
    End Function 'HexToByte

#End Region 'Methods
End Class
