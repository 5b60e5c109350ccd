' Reads and rewrites settings held in one setup string of two-character hex pairs, each property
' slicing it at fixed offsets. Text is stored as codes 0 to 54 from the shared character table:
' AscToDfw and DfwToAsc convert between characters and codes, and ToAscHex and ToBin convert
' between byte values and hex pairs. Offset 1268 holds the header mode and 1270 a header count,
' and from 1272 come 50-character header records, each a height pair followed by 24 text pairs.
' While the setup string is empty, setters change nothing and getters return their defaults.
Imports System.Text
Imports System.Windows.Forms
Public Class DFW
    Public Enum ENDIAN
        BIGENDIAN = 0
        LITTLEENDIAN = 1
    End Enum

    Public Enum dnHeaderMode
        dnNoHeaders = 0
        dnTotalizerMode = 1
        dnPrintHeaders = 2
    End Enum
    ''' <summary>
    ''' Index 0 stays unset; code n lives at index n+1, so code 0 is "0", code 10 the space and code
    ''' 11 "A".
    ''' </summary>
    Private Shared TabCarDFW(55) As String
    Private m_SetupString As String

    Sub New(ByVal strSetupString As String)
        SetupString = strSetupString
    End Sub

    Shared Sub New()
        TabCarDFW(1) = "0"
        TabCarDFW(2) = "1"
        TabCarDFW(3) = "2"
        TabCarDFW(4) = "3"
        TabCarDFW(5) = "4"
        TabCarDFW(6) = "5"
        TabCarDFW(7) = "6"
        TabCarDFW(8) = "7"
        TabCarDFW(9) = "8"
        TabCarDFW(10) = "9"
        TabCarDFW(11) = " "
        TabCarDFW(12) = "A"
        TabCarDFW(13) = "B"
        TabCarDFW(14) = "C"
        TabCarDFW(15) = "D"
        TabCarDFW(16) = "E"
        TabCarDFW(17) = "F"
        TabCarDFW(18) = "G"
        TabCarDFW(19) = "H"
        TabCarDFW(20) = "I"
        TabCarDFW(21) = "J"
        TabCarDFW(22) = "K"
        TabCarDFW(23) = "L"
        TabCarDFW(24) = "M"
        TabCarDFW(25) = "N"
        TabCarDFW(26) = "O"
        TabCarDFW(27) = "P"
        TabCarDFW(28) = "Q"
        TabCarDFW(29) = "R"
        TabCarDFW(30) = "S"
        TabCarDFW(31) = "T"
        TabCarDFW(32) = "U"
        TabCarDFW(33) = "V"
        TabCarDFW(34) = "W"
        TabCarDFW(35) = "X"
        TabCarDFW(36) = "Y"
        TabCarDFW(37) = "Z"
        TabCarDFW(38) = "-"
        TabCarDFW(39) = "+"
        TabCarDFW(40) = "*"
        TabCarDFW(41) = "!"
        TabCarDFW(42) = "("
        TabCarDFW(43) = ")"
        TabCarDFW(44) = "&"
        TabCarDFW(45) = "%"
        TabCarDFW(46) = "$"
        TabCarDFW(47) = "#"
        TabCarDFW(48) = ":"
        TabCarDFW(49) = ","
        TabCarDFW(50) = "."
        TabCarDFW(51) = "?"
        TabCarDFW(52) = "@"
        TabCarDFW(53) = "["
        TabCarDFW(54) = "]"
        TabCarDFW(55) = "/"
    End Sub

    ''' <summary>
    ''' Looks up index car+1; codes of 55 and above, including the 55 that AscToDfw gives unknown
    ''' characters, come back as "è".
    ''' </summary>
    Shared Function DfwToAsc(ByVal car As Integer) As Char
        If car < 55 Then
            DfwToAsc = CChar(TabCarDFW(car + 1)(0))
        Else
            DfwToAsc = CChar("è")
        End If
    End Function

    ''' <summary>
    ''' Linear search of the table; when nothing matches, the loop leaves cntr at 56, so any
    ''' character outside the table returns 55.
    ''' </summary>
    Shared Function AscToDfw(ByVal car1 As Char) As Byte
        Dim cntr As Integer = 1
        Dim car As String = CStr(car1)
        Do
            If car = TabCarDFW(cntr) Then Exit Do
            cntr = cntr + 1
        Loop While cntr <= 55
        AscToDfw = cntr - 1
    End Function

    ''' <summary>
    ''' Two uppercase hex digits; LITTLEENDIAN swaps them, so 60 gives "3C" big-endian and "C3"
    ''' little-endian.
    ''' </summary>
    Shared Function ToAscHex(ByVal Value As Byte, ByVal Endian As ENDIAN) As String
        Dim i1, i2 As Byte, val1, val2, ris As String
        i1 = CByte(Value \ 16)
        i2 = CByte(Value And 15)
        If i1 < 10 Then val1 = ChrW(&H30 + i1) Else val1 = ChrW(&H41 + i1 - 10)
        If i2 < 10 Then val2 = ChrW(&H30 + i2) Else val2 = ChrW(&H41 + i2 - 10)
        If Endian = ENDIAN.BIGENDIAN Then
            ris = val1 + val2
        Else
            ris = val2 + val1
        End If
        ToAscHex = ris
    End Function

    ''' <summary>
    ''' Takes only the first and last characters as high and low digits, 0-9 or A-F; if either is
    ''' anything else the result is 0. Example: "3C" gives 3*16 + 12 = 60, while "3G" gives 0.
    ''' </summary>
    Shared Function ToBin(ByVal Value As String) As Integer
        Dim car As String
        Dim ris As Integer

        car = Left(Value, 1)
        If (car >= "0") And (car <= "9") Then
            ris = CInt(Val(car)) * 16
        ElseIf (car >= "A") And (car <= "F") Then
            car = ChrW(AscW(car) - &H41)
            ris = (AscW(car) + 10) * 16
        Else
            Return 0
        End If

        car = Right(Value, 1)
        If (car >= "0") And (car <= "9") Then
            ris = ris + CInt(Val(car))
        ElseIf (car >= "A") And (car <= "F") Then
            car = ChrW(AscW(car) - &H41)
            ris = ris + AscW(car) + 10
        Else
            Return 0
        End If
        ToBin = ris
    End Function

    ''' <summary>
    ''' Two characters at offset 1268: "00", "01" and "02" map to the three modes; any other pair,
    ''' or an empty setup string, yields dnNoHeaders, the enum's zero default.
    ''' </summary>
    Property EnableHeaders() As dnHeaderMode
        Get
            If m_SetupString.Length > 0 Then
                Select Case m_SetupString.Substring(1268, 2)
                    Case "00"
                        EnableHeaders = dnHeaderMode.dnNoHeaders
                    Case "01"
                        EnableHeaders = dnHeaderMode.dnTotalizerMode
                    Case "02"
                        EnableHeaders = dnHeaderMode.dnPrintHeaders
                End Select
            End If
        End Get
        Set(ByVal Value As dnHeaderMode)
            Dim tmp As New StringBuilder("")
            If m_SetupString.Length > 0 Then
                Select Case Value
                    Case dnHeaderMode.dnNoHeaders
                        tmp.Append("00")
                    Case dnHeaderMode.dnTotalizerMode
                        tmp.Append("01")
                    Case dnHeaderMode.dnPrintHeaders
                        tmp.Append("02")
                End Select
                m_SetupString = m_SetupString.Substring(0, 1268) & tmp.ToString & m_SetupString.Substring(1270)
            End If
        End Set
    End Property


    ''' <summary>
    ''' Index is 1-based; header n's text starts at 1274 + (n-1)*50 and spans 48 characters, 24 hex
    ''' pairs each decoded to one character. Padding code 0A reads back as a space and is trimmed
    ''' off the end.
    ''' </summary>
    Default Property Header(ByVal Index As Integer) As String
        Get
            Dim tmp As New StringBuilder("")
            If m_SetupString.Length > 0 Then
                Dim tmpstr As String = m_SetupString.Substring(1274 + (Index - 1) * 50, 48)
                For t As Integer = 0 To tmpstr.Length - 1 Step 2
                    Dim tmpbin As Integer = ToBin(tmpstr.Substring(t, 2))
                    tmp.Append(DfwToAsc(tmpbin))
                Next
                Return tmp.ToString.TrimEnd()
            End If
            Return ""
        End Get
        Set(ByVal Value As String)
            Dim tmp As New StringBuilder("")
            If m_SetupString.Length > 0 Then
                Dim tmplen As Integer = Value.Length
                ' Text of fewer than 24 characters is padded with code 0A, the space. Only the
                ' first 24 codes, 48 characters, are written; longer text is cut.
                For cntr As Integer = 0 To tmplen - 1
                    ' Each character becomes its table code as two hex digits, so "AB" is written
                    ' as "0B0C".
                    tmp.Append(ToAscHex(AscToDfw(Value(cntr)), ENDIAN.BIGENDIAN))
                Next
                For cntr As Integer = tmplen To 23
                    tmp.Append("0A")
                Next
                tmp.Append("00")
                m_SetupString = m_SetupString.Substring(0, 1274 + (Index - 1) * 50) & tmp.ToString.Substring(0, 48) & _
                    m_SetupString.Substring(1274 + (Index - 1) * 50 + 48)
            End If
            RefreshHeadersNumber()
        End Set
    End Property

    ''' <summary>
    ''' Writes at offsets 1270-1271 the number of consecutive non-empty headers starting from header
    ''' 1, minus one and never below 0: headers 1 and 2 alone give 1, all four give 3, and an empty
    ''' header 2 gives 0 whatever follows. Reading header 4 needs the string to reach 1472
    ''' characters, or Substring throws.
    ''' </summary>
    Private Sub RefreshHeadersNumber()
        Dim tmp As New StringBuilder("")
        If m_SetupString.Length > 0 Then
            Dim num As Integer
            If Header(1) <> "" Then
                If Header(2) <> "" Then
                    If Header(3) <> "" Then
                        If Header(4) <> "" Then
                            num = 3
                        Else
                            num = 2
                        End If
                    Else
                        num = 1
                    End If
                Else
                    num = 0
                End If
            Else
                num = 0
            End If
            tmp.Append(ToAscHex(num, ENDIAN.BIGENDIAN))
            m_SetupString = m_SetupString.Substring(0, 1270) & tmp.ToString & m_SetupString.Substring(1272)

        End If
    End Sub

    ''' <summary>
    ''' Reads the pair just before header n's text, at 1272 + (n-1)*50; "FF" (255) stands for -1,
    ''' and a pair that is not valid hex reads as 0.
    ''' </summary>
    Property HeaderHeight(ByVal Index As Integer) As Integer
        Get
            Dim tmpval As Integer
            If m_SetupString.Length > 0 Then
                tmpval = ToBin(m_SetupString.Substring(1272 + (Index - 1) * 50, 2))
                If tmpval = 255 Then tmpval = -1
                Try
                    Return tmpval
                Catch ex As Exception
                    Return -1
                End Try
            End If
            Return -1
        End Get
        Set(ByVal Value As Integer)
            If m_SetupString.Length > 0 Then
                ' -1 is stored as 255 so it round-trips through the getter; values outside 0-255
                ' make CByte throw an OverflowException.
                If Value = -1 Then
                    Value = 255
                End If
                Dim tmp As String
                tmp = ToAscHex(CByte(Value), ENDIAN.BIGENDIAN)
                m_SetupString = m_SetupString.Substring(0, 1272 + (Index - 1) * 50) & tmp & m_SetupString.Substring(1272 + (Index - 1) * 50 + 2)
            End If
        End Set
    End Property

    ''' <summary>
    ''' Backing string that every other property slices by fixed offsets; assigning it replaces all
    ''' settings at once.
    ''' </summary>
    Property SetupString() As String
        Get
            Return m_SetupString
        End Get
        Set(ByVal Value As String)
            m_SetupString = Value
        End Set
    End Property
End Class
