''' <summary>
''' Text conversions. The database keeps text in 8 bits: ToUnicode spells every character past
''' Latin-1 (and an ampersand that starts "&amp;#") as "&amp;#N;" with its Unicode number, and
''' FromUnicode reads such numbers back. The instrument keeps text in its code page, one byte a
''' character: ToCodePage gives that byte text of a string, CodePageToUnicode reads it back. A code
''' page of zero or less, or one that this machine lacks, leaves the text as it is.
''' </summary>
Public Class CText

    Private Shared ReadOnly Latin1 As Text.Encoding = Text.Encoding.GetEncoding(28591)

    Public Shared Function ToUnicode(ByVal s As String) As String
        If s Is Nothing Then Return ""
        Dim sb As New Text.StringBuilder(s.Length)
        For i As Integer = 0 To s.Length - 1
            Dim c As Char = s(i)
            If Char.IsHighSurrogate(c) AndAlso i + 1 < s.Length AndAlso Char.IsLowSurrogate(s(i + 1)) Then
                sb.Append("&#" & Char.ConvertToUtf32(c, s(i + 1)).ToString & ";")
                i += 1
            ElseIf AscW(c) > 255 OrElse (c = "&"c AndAlso i + 1 < s.Length AndAlso s(i + 1) = "#"c) Then
                sb.Append("&#" & AscW(c).ToString & ";")
            Else
                sb.Append(c)
            End If
        Next
        Return sb.ToString
    End Function

    Public Shared Function FromUnicode(ByVal s As String) As String
        If s Is Nothing Then Return ""
        Return Text.RegularExpressions.Regex.Replace(s, "&#([0-9]{1,7});",
            Function(m As Text.RegularExpressions.Match)
                Dim n As Integer = Integer.Parse(m.Groups(1).Value)
                If n > &H10FFFF OrElse (n >= &HD800 AndAlso n <= &HDFFF) Then Return m.Value
                Return Char.ConvertFromUtf32(n)
            End Function)
    End Function

    Private Shared Function GetCodePage(ByVal codepage As Integer) As Text.Encoding
        If codepage <= 0 Then Return Nothing
        Try
            Return Text.Encoding.GetEncoding(codepage)
        Catch ex As Exception
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Reads text whose characters are the bytes of the code page.
    ''' </summary>
    Public Shared Function CodePageToUnicode(ByVal s As String, ByVal codepage As Integer) As String
        Dim enc As Text.Encoding = GetCodePage(codepage)
        If enc Is Nothing OrElse s Is Nothing Then Return s
        Return enc.GetString(Latin1.GetBytes(s))
    End Function

    ''' <summary>
    ''' Gives the bytes of the text in the code page, one character a byte; a character that the
    ''' code page lacks becomes "?".
    ''' </summary>
    Public Shared Function ToCodePage(ByVal s As String, ByVal codepage As Integer) As String
        Dim enc As Text.Encoding = GetCodePage(codepage)
        If enc Is Nothing OrElse s Is Nothing Then Return s
        Return Latin1.GetString(enc.GetBytes(s))
    End Function

End Class
