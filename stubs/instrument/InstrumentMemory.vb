' Stand-in for the memory of a weighing instrument (the rest of the stand-in is Instrument.vb):
' its setup mode, its setup (a flash and a RAM area, read and written as Motorola S2 frames), its
' archives and their records, its print formats (as MOT streams and as rows) and its headings. It
' keeps what is written and gives it back; its first setup memory and its archive structure come
' from the driver file STANDIN010203EN.XML beside it. The lines it answers (CRLF after each):
'   SETUP[,password,L]  RESET  CLEAR  SAVESETUP  VERS  OIML  UNLOCK,nnnnn  SETS
'   AREA,1|2  G2<05><address><count><checksum>  S2<count><address><data><checksum>  S804000000FB
'   ARCS  RREC,a,nnnn  WREC,a,nnnn,value,cs  FREC,a,ffff,nnnn  RBLK,v,iiii  WBLK,v,iiii,ssss,VVVV
'   FORMAT,n|ON|OFF  GETMOT[,oooo,cc]  SETMOT,aaaa,data|END  HEADEN[,e,c]  HEADER,n[,ff,text]
' ERR02 for data it has not (no such archive, record, format or address), ERR03 for what needs
' setup mode outside it (headings are taken outside it too), ERR06 for a wrong checksum, ERR07 for a wrong password.
Imports System.Globalization
Imports System.IO
Imports System.Text
Imports System.Xml

Partial Public Class Instrument
    Public Const DataFile As String = "STANDIN010203EN.XML"

    Private mFlashSize As Integer
    Private mStored As Byte()           ' the setup as saved: flash area, then RAM area
    Private mWork As Byte()             ' the setup being edited in setup mode
    Private mInSetup As Boolean
    Private mArea As Integer            ' the open setup area: 0 none, 1 flash, 2 RAM
    Private mIsOiml As Boolean
    Private mArcs As String
    Private ReadOnly mArchives As New Dictionary(Of Integer, Integer)   ' archive index, records
    Private ReadOnly mRecords As New Dictionary(Of String, String)      ' "archive,record", value
    Private ReadOnly mRows As New Dictionary(Of String, Integer)         ' "vector,index", value
    Private ReadOnly mFormats As New Dictionary(Of Integer, Byte())
    Private mFormat As Integer          ' the selected format, 0 none
    Private mPending As List(Of Byte)   ' a format being written, kept at SETMOT,END
    Private mUnlocked As Boolean
    Private mHeadEnabling As Integer
    Private mHeadCount As Integer = 1
    Private ReadOnly mHeaders As String() = {"", "00," & Space(24), "00," & Space(24), "00," & Space(24), "00," & Space(24)}

    ''' <summary>
    ''' The password that SETUP asks for; "" asks none.
    ''' </summary>
    Public Property SetupPassword As String = ""

    ''' <summary>
    ''' The password that UNLOCK asks for before a format is selected; 0 asks none.
    ''' </summary>
    Public Property FormatPassword As Integer

    ''' <summary>disk: the folder that the SETH USB module on the bridge ports has as its disk.</summary>
    Public Sub New(Optional ByVal disk As String = "usbdisk")
        Me.New(disk, Path.Combine(Path.GetDirectoryName(GetType(Instrument).Assembly.Location), DataFile))
    End Sub

    ''' <summary>
    ''' Takes the first setup memory and the archive structure from a driver file: ROOT\VERS\ENV
    ''' sections VERSION (OIML), ARCHIVE (ARCS), SETUP (attribute size: the flash bytes) and RAM
    ''' (INTERVAL from and to: addresses after the flash).
    ''' </summary>
    Public Sub New(ByVal disk As String, ByVal file As String)
        mSeth = New SethModule(disk)
        Dim doc As New XmlDocument
        doc.Load(file)
        Dim size As Integer = 0
        Dim envs As XmlElement() = doc.DocumentElement.LastChild.ChildNodes.OfType(Of XmlElement)().ToArray()
        For Each env As XmlElement In envs
            Select Case env.GetAttribute("name").ToUpperInvariant()
                Case "VERSION"
                    mIsOiml = env("OIML") IsNot Nothing AndAlso env("OIML").InnerText = "Y"
                Case "ARCHIVE"
                    mArcs = env("ARCS").InnerXml
                    For Each arc As XmlElement In env("ARCS").ChildNodes.OfType(Of XmlElement)()
                        If arc.Name <> "ANUM" Then mArchives(Integer.Parse(arc.Name.Substring(3))) = Integer.Parse(arc("NREC").InnerText)
                    Next
                Case "SETUP"
                    mFlashSize = Integer.Parse(env.GetAttribute("size"))
                    size = Math.Max(size, mFlashSize)
                Case "RAM"
                    For Each interval As XmlElement In env.GetElementsByTagName("INTERVAL")
                        size = Math.Max(size, Integer.Parse(interval.GetAttribute("to")) + 1)
                    Next
            End Select
        Next
        mStored = New Byte(size - 1) {}
        For Each env As XmlElement In envs
            Select Case env.GetAttribute("name").ToUpperInvariant()
                Case "SETUP"
                    Place(env, 0, mFlashSize)
                Case "RAM"
                    For Each interval As XmlElement In env.GetElementsByTagName("INTERVAL")
                        Place(interval, Integer.Parse(interval.GetAttribute("from")), Integer.Parse(interval.GetAttribute("to")) + 1)
                    Next
            End Select
        Next
        mWork = CType(mStored.Clone(), Byte())
    End Sub

    ''' <summary>
    ''' Writes the DEFAULT of each element under parent from location loc on, as BelmeTix lays the
    ''' elements out: one after the other (NUM times; a char takes NUM bytes), numbers least
    ''' significant byte first (FORMAT ".n": n decimals), text padded with zeros, a bit into the
    ''' byte of its MASK (the one with bit 7 moves on), DIM @[CALCULATE] up to the area's end.
    ''' </summary>
    Private Sub Place(ByVal parent As XmlElement, ByRef loc As Integer, ByVal areaEnd As Integer)
        For Each e As XmlElement In parent.ChildNodes.OfType(Of XmlElement)()
            If e.Name = "CATEGORY" Then
                Place(e, loc, areaEnd)
                Continue For
            End If
            Dim type As String = ChildText(e, "TYPE", "char").ToUpperInvariant().Replace("SIGNED", "").Replace("UN", "").Trim()
            Dim num As Integer = Integer.Parse(ChildText(e, "NUM", "1"))
            Dim size As Integer = 0
            Select Case type
                Case "BYTE" : size = 1
                Case "INT" : size = 2
                Case "LONG" : size = 4
                Case "CHAR" : size = num : num = 1
            End Select
            Dim dimension As String = ChildText(e, "DIM", "")
            If dimension = "@[CALCULATE]" Then size = areaEnd - loc Else If dimension <> "" Then size = Integer.Parse(dimension)
            Dim format As String = ChildText(e, "FORMAT", "")
            Dim scale As Decimal = If(format.StartsWith("."), CDec(10 ^ Integer.Parse(format.Substring(1))), 1D)
            Dim defaults As String() = ChildText(e, "DEFAULT", "").Split(","c)
            For i As Integer = 0 To num - 1
                Dim value As String = defaults(Math.Min(i, defaults.Length - 1))
                If type = "BIT" Then
                    Dim mask As Integer = Convert.ToInt32(ChildText(e, "MASK", "1"), 2)
                    Dim shift As Integer = 0
                    Do While ((mask >> shift) And 1) = 0
                        shift += 1
                    Loop
                    mStored(loc) = CByte((mStored(loc) And Not mask) Or ((CInt(Val(value)) << shift) And mask))
                    If (mask And &H80) <> 0 Then loc += 1
                    Continue For
                End If
                Dim number As Long = 0
                If type <> "CHAR" AndAlso value <> "" Then number = CLng(Decimal.Parse(value, CultureInfo.InvariantCulture) * scale)
                For b As Integer = 0 To size - 1
                    If type <> "CHAR" Then
                        mStored(loc + b) = CByte((number >> (8 * b)) And &HFF)
                    ElseIf b < value.Length Then
                        mStored(loc + b) = CByte(AscW(value(b)))
                    End If
                Next
                loc += size
            Next
        Next
    End Sub

    Private Shared Function ChildText(ByVal e As XmlElement, ByVal name As String, ByVal def As String) As String
        If e(name) Is Nothing Then Return def
        Return e(name).InnerText
    End Function

    ''' <summary>
    ''' The reply, CRLF included, to the lines of Instrument.Answer that are not the weight's; ERR01
    ''' for a line it does not know, ERR02 for one it cannot read.
    ''' </summary>
    Private Function MemoryAnswer(ByVal line As String, ByVal parts As String()) As String
        Try
            Return MemoryReply(line, parts) & vbCrLf
        Catch ex As Exception When TypeOf ex Is FormatException OrElse TypeOf ex Is OverflowException OrElse TypeOf ex Is ArgumentException OrElse TypeOf ex Is IndexOutOfRangeException
            Return "ERR02" & vbCrLf
        End Try
    End Function

    Private Function MemoryReply(ByVal line As String, ByVal parts As String()) As String
        Dim cmd As String = parts(0)
        If line.StartsWith("G2") OrElse line.StartsWith("S2") OrElse line.StartsWith("S8") Then cmd = line.Substring(0, 2)
        Select Case cmd
            Case "SETUP"
                If mInSetup Then Return "ERR03"
                If SetupPassword <> "" AndAlso (parts.Length < 2 OrElse parts(1) <> SetupPassword) Then Return "ERR07"
                mInSetup = True
                mWork = CType(mStored.Clone(), Byte())
                Return "OK"
            Case "RESET"
                LeaveSetup()
                Return "OK"
            Case "OIML" : Return "OIML," & If(mIsOiml, "1", "0") & ",000000"
            Case "ARCS" : Return Arcs()
            Case "RREC", "WREC", "FREC" : Return Records(line, parts)
            Case "RBLK", "WBLK"
                Dim vector As Integer = Integer.Parse(parts(1))
                Dim index As Integer = Integer.Parse(parts(2))
                If vector < 0 OrElse (vector > 100 AndAlso vector <> 199) OrElse index < 0 OrElse index > 511 Then Return "ERR02" ' 199: a Basic app's rows (format 200, one lower)
                Dim key As String = vector & "," & index
                If cmd = "WBLK" Then
                    mRows(key) = Convert.ToInt32(parts(4), 16)
                    Return "OK"
                End If
                Dim value As Integer
                If Not mRows.TryGetValue(key, value) Then value = 300 ' the end row: a format never written is empty
                Return line & "," & value.ToString("X4")
            Case "HEADEN", "HEADER" : Return Headings(line, parts) ' also outside setup mode, until the next turn-off
        End Select
        Dim setupOnly As String() = {"CLEAR", "SAVESETUP", "VERS", "SETS", "AREA", "G2", "S2", "S8", "UNLOCK", "FORMAT", "GETMOT", "SETMOT"}
        If Array.IndexOf(setupOnly, cmd) < 0 Then Return "ERR01"
        If Not mInSetup Then Return "ERR03"
        Select Case cmd
            Case "CLEAR"
                LeaveSetup()
                Return "OK"
            Case "SAVESETUP"
                mStored = CType(mWork.Clone(), Byte())
                Return "OK"
            Case "VERS" : Return "VERS," & Firmware
            Case "SETS"
                ' The setup's checksum: the sum of its bytes taken as big-endian 16-bit words.
                Dim sum As Integer = 0
                For i As Integer = 0 To mWork.Length - 2 Step 2
                    sum = (sum + mWork(i) * 256 + mWork(i + 1)) Mod 65536
                Next
                Return "SETS," & sum.ToString("X4")
            Case "AREA"
                mArea = Integer.Parse(parts(1))
                If mArea < 1 OrElse mArea > 2 Then
                    mArea = 0
                    Return "ERR02"
                End If
                Dim last As String = (AreaSize() - 1).ToString("X6")
                Return "AREA,0" & mArea & ",000000," & last & ",000000," & last
            Case "G2", "S2", "S8" : Return Frame(line)
            Case "UNLOCK"
                If FormatPassword <> 0 AndAlso Integer.Parse(parts(1)) <> FormatPassword Then Return "ERR07"
                mUnlocked = True
                Return "OK"
            Case "FORMAT"
                If parts(1) = "ON" OrElse parts(1) = "OFF" Then Return "OK"
                Dim n As Integer = Integer.Parse(parts(1))
                If n < 1 OrElse (n > 100 AndAlso n <> 200) Then Return "ERR02" ' 200: a Basic app
                If FormatPassword <> 0 AndAlso Not mUnlocked Then Return "ERR07"
                mFormat = n
                mPending = Nothing
                Return "OK"
            Case Else : Return Mot(parts)
        End Select
    End Function

    Private Sub LeaveSetup()
        mInSetup = False
        mArea = 0
        mFormat = 0
        mUnlocked = False
    End Sub

    Private Function AreaSize() As Integer
        Return If(mArea = 1, mFlashSize, mWork.Length - mFlashSize)
    End Function

    ''' <summary>
    ''' 255 less the low byte of the sum of the hex pairs, as two hex digits.
    ''' </summary>
    Private Shared Function MotChecksum(ByVal pairs As String) As String
        Dim sum As Integer = 0
        For i As Integer = 0 To pairs.Length - 2 Step 2
            sum += Convert.ToInt32(pairs.Substring(i, 2), 16)
        Next
        Return (255 - sum Mod 256).ToString("X2")
    End Function

    ''' <summary>
    ''' A Motorola frame in the open area (addresses from the area's start; the RAM area follows the
    ''' flash): G2 asks count bytes from an address and is answered by the S2 frame that holds them,
    ''' S2 writes its data and is answered OK, S8 closes the area.
    ''' </summary>
    Private Function Frame(ByVal line As String) As String
        Dim count As Integer = Convert.ToInt32(line.Substring(2, 2), 16)
        If line.Length <> 4 + 2 * count OrElse count < 4 Then Return "ERR02"
        If MotChecksum(line.Substring(2, 2 * count)) <> line.Substring(line.Length - 2) Then Return "ERR06"
        If line.StartsWith("S8") Then
            mArea = 0
            Return "OK"
        End If
        If mArea = 0 Then Return "ERR03"
        Dim address As Integer = Convert.ToInt32(line.Substring(4, 6), 16)
        Dim start As Integer = address + If(mArea = 2, mFlashSize, 0)
        If line.StartsWith("S2") Then
            If address + count - 4 > AreaSize() Then Return "ERR02"
            For i As Integer = 0 To count - 5
                mWork(start + i) = Convert.ToByte(line.Substring(10 + 2 * i, 2), 16)
            Next
            Return "OK"
        End If
        Dim asked As Integer = Convert.ToInt32(line.Substring(10, 2), 16)
        If count <> 5 OrElse address + asked > AreaSize() Then Return "ERR02"
        Dim body As New StringBuilder((asked + 4).ToString("X2") & line.Substring(4, 6))
        For i As Integer = 0 To asked - 1
            body.Append(mWork(start + i).ToString("X2"))
        Next
        Return "S2" & body.ToString() & MotChecksum(body.ToString())
    End Function

    ''' <summary>
    ''' The archive structure between ARCS tags, on one line, and CKS: the sum of its characters
    ''' (CRLFs and tags included) mod 256.
    ''' </summary>
    Private Function Arcs() As String
        If mArcs Is Nothing Then Return "ERR01"
        Dim struct As String = "<ARCS>" & vbCrLf & mArcs & vbCrLf & "</ARCS>" & vbCrLf
        Return struct & "<CKS>" & RecordChecksum(struct) & "</CKS>"
    End Function

    ''' <summary>
    ''' The sum of the characters mod 256, as two hex digits.
    ''' </summary>
    Private Shared Function RecordChecksum(ByVal value As String) As String
        Dim sum As Integer = 0
        For Each c As Char In value
            sum += AscW(c)
        Next
        Return (sum Mod 256).ToString("X2")
    End Function

    ''' <summary>
    ''' RREC reads a record ("NULL" when empty), WREC writes one (NULL empties it) after checking
    ''' its checksum, FREC tells which of n records from f are filled: one bit each, highest first.
    ''' </summary>
    Private Function Records(ByVal line As String, ByVal parts As String()) As String
        Dim archive As Integer = Integer.Parse(parts(1))
        Dim first As Integer = Integer.Parse(parts(2))
        Dim count As Integer = If(parts(0) = "FREC", Integer.Parse(parts(3)), 1)
        If Not mArchives.ContainsKey(archive) OrElse first < 0 OrElse count < 1 OrElse first + count > mArchives(archive) Then Return "ERR02"
        Dim key As String = archive & "," & first
        Dim value As String = Nothing
        Select Case parts(0)
            Case "RREC"
                If Not mRecords.TryGetValue(key, value) Then value = "NULL"
                Return line & "," & value & "," & RecordChecksum(value)
            Case "WREC"
                Dim data As String = line.Substring(parts(0).Length + parts(1).Length + parts(2).Length + 3)
                Dim comma As Integer = data.LastIndexOf(","c)
                value = data.Substring(0, comma)
                If RecordChecksum(value) <> data.Substring(comma + 1) Then Return "ERR06"
                mRecords.Remove(key)
                If value <> "NULL" Then mRecords(key) = value
                Return parts(0) & "," & parts(1) & "," & parts(2)
        End Select
        Dim bits As New StringBuilder
        For i As Integer = 0 To count - 1 Step 8
            Dim b As Integer = 0
            For j As Integer = 0 To 7
                If i + j < count AndAlso mRecords.ContainsKey(archive & "," & (first + i + j)) Then b = b Or (&H80 >> j)
            Next
            bits.Append(b.ToString("X2"))
        Next
        Return line & "," & bits.ToString()
    End Function

    ''' <summary>
    ''' The memory of the selected format: GETMOT its length, GETMOT,oooo,cc cc bytes from oooo
    ''' (hex); SETMOT,aaaa,data writes into a new copy that SETMOT,END keeps.
    ''' </summary>
    Private Function Mot(ByVal parts As String()) As String
        If mFormat = 0 Then Return "ERR03"
        Dim memory As Byte() = Nothing
        If Not mFormats.TryGetValue(mFormat, memory) Then memory = New Byte() {&H2C, &H1} ' the end row alone
        If parts(0) = "GETMOT" Then
            If parts.Length = 1 Then Return "GETMOT," & memory.Length.ToString("X4")
            Dim offset As Integer = Convert.ToInt32(parts(1), 16)
            Dim count As Integer = Convert.ToInt32(parts(2), 16)
            If offset + count > memory.Length Then Return "ERR02"
            Return "GETMOT," & parts(1) & "," & BitConverter.ToString(memory, offset, count).Replace("-", "")
        End If
        If parts(1) = "END" Then
            If mPending IsNot Nothing Then mFormats(mFormat) = mPending.ToArray()
            mPending = Nothing
            Return "OK"
        End If
        Dim address As Integer = Convert.ToInt32(parts(1), 16)
        If parts(2).Length Mod 2 <> 0 Then Return "ERR02"
        If mPending Is Nothing Then mPending = New List(Of Byte)
        For i As Integer = 0 To parts(2).Length \ 2 - 1
            Do While mPending.Count <= address + i
                mPending.Add(0)
            Loop
            mPending(address + i) = Convert.ToByte(parts(2).Substring(2 * i, 2), 16)
        Next
        Return "OK"
    End Function

    ''' <summary>
    ''' HEADEN: the enabling and the number of heading lines; HEADER,n: line n (1 to 4), its font
    ''' and 24 characters of text.
    ''' </summary>
    Private Function Headings(ByVal line As String, ByVal parts As String()) As String
        If parts(0) = "HEADEN" Then
            If parts.Length = 1 Then Return "HEADEN," & mHeadEnabling & "," & mHeadCount
            Dim enabling As Integer = Integer.Parse(parts(1))
            Dim count As Integer = Integer.Parse(parts(2))
            If enabling < 0 OrElse enabling > 3 OrElse count < 1 OrElse count > 4 Then Return "ERR02"
            mHeadEnabling = enabling
            mHeadCount = count
            Return "OK"
        End If
        Dim n As Integer = Integer.Parse(parts(1))
        If n < 1 OrElse n > 4 Then Return "ERR02"
        If parts.Length = 2 Then Return line & "," & mHeaders(n)
        Dim text As String = line.Substring(parts(0).Length + parts(1).Length + parts(2).Length + 3)
        mHeaders(n) = Integer.Parse(parts(2)).ToString("00") & "," & text.PadRight(24).Substring(0, 24)
        Return "OK"
    End Function
End Class
