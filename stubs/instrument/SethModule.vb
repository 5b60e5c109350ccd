' Stand-in for the SETH USB module that an instrument bridges its serial port to (BRIDGEn), with a
' folder of this machine as its disk. ESC #P switches its command mode on and off (it answers ON or
' OFF); in command mode it takes the binary frames of 005's SethUsb.vb: STX, the payload with STX,
' ETX, DLE and ESC sent as DLE and the byte ORed with &H80, the payload's CRC-16 (reflected
' polynomial &H8408, seed &HDECA, low byte first), ETX. A payload is the packet id, two command
' letters, a zero and the arguments; the answer repeats the packet id, then its two letters, a zero,
' the result code and its data. The disk holds 8.3 names: a longer name is shown as NAME~1.EXT.
Imports System.IO
Imports System.Text

Public Class SethModule
    Public Const Version As String = "SETHSTAND 1.00"
    Private Const STX As Byte = 2, ETX As Byte = 3, DLE As Byte = &H10, ESC As Byte = &H1B
    Private Const RES_OK As Byte = 0, RES_NO_DISK As Byte = 1, RES_NOT_FOUND As Byte = 2, RES_INVALID_NAME As Byte = 4
    Private Const RES_DENIED As Byte = 6, RES_EXISTING As Byte = 7, RES_INVALID_COMMAND As Byte = 20
    Private Const RES_INVALID_DATE_TIME As Byte = 21, RES_NOT_OPEN As Byte = 24

    Private ReadOnly mDisk As String
    Private mDir As String = ""           ' the current folder, relative to the disk
    Private mCommandMode As Boolean
    Private mFrame As List(Of Byte)        ' a frame being received, from its STX
    Private mLast As New List(Of Byte)     ' the last bytes, for ESC #P
    Private mListing As List(Of String)    ' the entries of the folder still to list
    Private mOpen As String                ' the open file
    Private mOpenPos As Long
    Private mClock As TimeSpan             ' set time less this machine's time

    Public Sub New(ByVal disk As String)
        mDisk = disk
    End Sub

    Public ReadOnly Property CommandMode As Boolean
        Get
            Return mCommandMode
        End Get
    End Property

    ''' <summary>Takes one byte from the line; returns the bytes to send back, or Nothing.</summary>
    Public Function Receive(ByVal b As Byte) As Byte()
        mLast.Add(b)
        If mLast.Count > 3 Then mLast.RemoveAt(0)
        If mFrame Is Nothing AndAlso mLast.Count = 3 AndAlso mLast(0) = ESC AndAlso mLast(1) = Asc("#") AndAlso mLast(2) = Asc("P") Then
            mCommandMode = Not mCommandMode
            mLast.Clear()
            Return Encoding.ASCII.GetBytes(If(mCommandMode, "ON", "OFF") & vbCrLf)
        End If
        If Not mCommandMode Then Return Nothing
        If b = STX Then
            mFrame = New List(Of Byte)
        ElseIf mFrame IsNot Nothing Then
            If b <> ETX Then
                mFrame.Add(b)
            Else
                Dim payload As Byte() = Decode(mFrame)
                mFrame = Nothing
                If payload IsNot Nothing AndAlso payload.Length >= 3 Then Return Encode(Execute(payload))
            End If
        End If
        Return Nothing
    End Function

    Public Shared Function Crc(ByVal data As IList(Of Byte), ByVal length As Integer) As UShort
        Dim c As Integer = &HDECA
        For i As Integer = 0 To length - 1
            c = c Xor data(i)
            For k As Integer = 1 To 8
                c = If((c And 1) <> 0, (c >> 1) Xor &H8408, c >> 1)
            Next
        Next
        Return CUShort(c)
    End Function

    ''' <summary>A frame: STX, the escaped payload and CRC, ETX.</summary>
    Public Shared Function Encode(ByVal payload As Byte()) As Byte()
        Dim c As UShort = Crc(payload, payload.Length)
        Dim body As New List(Of Byte)(payload)
        body.Add(CByte(c And &HFF))
        body.Add(CByte(c >> 8))
        Dim frame As New List(Of Byte) From {STX}
        For Each x As Byte In body
            If x = STX OrElse x = ETX OrElse x = DLE OrElse x = ESC Then
                frame.Add(DLE)
                frame.Add(CByte(x Or &H80))
            Else
                frame.Add(x)
            End If
        Next
        frame.Add(ETX)
        Return frame.ToArray()
    End Function

    ''' <summary>The payload of the bytes between STX and ETX, or Nothing when the CRC is wrong.</summary>
    Public Shared Function Decode(ByVal body As IList(Of Byte)) As Byte()
        Dim d As New List(Of Byte)
        Dim escaped As Boolean
        For Each x As Byte In body
            If x = DLE Then
                escaped = True
            Else
                d.Add(If(escaped, CByte(x And &H7F), x))
                escaped = False
            End If
        Next
        If d.Count < 3 Then Return Nothing
        If Crc(d, d.Count - 2) <> d(d.Count - 2) + 256 * d(d.Count - 1) Then Return Nothing
        Return d.GetRange(0, d.Count - 2).ToArray()
    End Function

    Private Function Execute(ByVal p As Byte()) As Byte()
        Dim cmd As String = Encoding.ASCII.GetString(p, 1, 2)
        Dim ans As New List(Of Byte) From {p(0)}
        Dim reply As String = If(cmd = "SV" OrElse cmd = "DL", cmd, If(cmd = "FL" OrElse cmd = "FB", "FR", "OR"))
        ans.AddRange(Encoding.ASCII.GetBytes(reply))
        ans.Add(0)
        If Not Directory.Exists(mDisk) Then
            ans.Add(RES_NO_DISK)
            Pad(ans, cmd)
            Return ans.ToArray()
        End If
        Select Case cmd
            Case "SV"
                ans.Add(RES_OK)
                ans.AddRange(Field(Version, 15))
            Case "SC"
                ans.Add(RES_OK)
            Case "ST"
                Try
                    Dim t As New DateTime(p(4) + 256 * p(5), p(6), p(7), p(8), p(9), p(10))
                    mClock = t - DateTime.Now
                    ans.Add(RES_OK)
                Catch ex As Exception
                    ans.Add(RES_INVALID_DATE_TIME)
                End Try
            Case "DL"
                ListNext(ans)
            Case "DC"
                ans.Add(ChangeDir(Name(p)))
            Case "DM"
                Dim n As String = Name(p)
                If Not IsShortName(n) Then
                    ans.Add(RES_INVALID_NAME)
                ElseIf Find(n) IsNot Nothing Then
                    ans.Add(RES_EXISTING)
                Else
                    Dim made As String = Path.Combine(Here, n)
                    Directory.CreateDirectory(made)
                    Directory.SetCreationTime(made, DateTime.Now + mClock)
                    Directory.SetLastWriteTime(made, DateTime.Now + mClock)
                    ans.Add(RES_OK)
                End If
            Case "DR"
                Dim f As String = Find(Name(p))
                If f Is Nothing OrElse Not Directory.Exists(f) Then
                    ans.Add(RES_NOT_FOUND)
                ElseIf Directory.EnumerateFileSystemEntries(f).Any() Then
                    ans.Add(RES_DENIED)
                Else
                    Directory.Delete(f)
                    ans.Add(RES_OK)
                End If
            Case "FD"
                Dim f As String = Find(Name(p))
                If f Is Nothing OrElse Not File.Exists(f) Then
                    ans.Add(RES_NOT_FOUND)
                ElseIf (File.GetAttributes(f) And FileAttributes.ReadOnly) <> 0 Then
                    ans.Add(RES_DENIED)
                Else
                    File.Delete(f)
                    ans.Add(RES_OK)
                End If
            Case "FN"
                Dim n As String = Name(p)
                If Not IsShortName(n) Then
                    ans.Add(RES_INVALID_NAME)
                ElseIf Find(n) IsNot Nothing Then
                    ans.Add(RES_EXISTING)
                Else
                    File.WriteAllBytes(Path.Combine(Here, n), New Byte() {})
                    File.SetLastWriteTime(Path.Combine(Here, n), DateTime.Now + mClock)
                    ans.Add(RES_OK)
                End If
            Case "FO"
                Dim f As String = Find(Name(p))
                If f Is Nothing OrElse Not File.Exists(f) Then
                    ans.Add(RES_NOT_FOUND)
                Else
                    mOpen = f
                    mOpenPos = 0
                    ans.Add(RES_OK)
                End If
            Case "FB"
                If mOpen Is Nothing Then
                    ans.Add(RES_NOT_OPEN)
                    ans.AddRange(New Byte() {1, 0, 0})
                Else
                    Dim size As Integer = p(4) + 256 * p(5)
                    Dim data As Byte() = File.ReadAllBytes(mOpen)
                    Dim n As Integer = CInt(Math.Max(0, Math.Min(size, data.Length - mOpenPos)))
                    ans.Add(RES_OK)
                    ans.Add(If(mOpenPos + n >= data.Length, CByte(1), CByte(0)))
                    ans.Add(CByte(n And &HFF))
                    ans.Add(CByte(n >> 8))
                    ans.AddRange(data.Skip(CInt(mOpenPos)).Take(n))
                    mOpenPos += n
                End If
            Case "FW"
                If mOpen Is Nothing Then
                    ans.Add(RES_NOT_OPEN)
                Else
                    Dim n As Integer = p(4) + 256 * p(5)
                    Using fs As New FileStream(mOpen, FileMode.Append)
                        fs.Write(p, 6, n)
                    End Using
                    File.SetLastWriteTime(mOpen, DateTime.Now + mClock)
                    ans.Add(RES_OK)
                End If
            Case "FC"
                mOpen = Nothing
                ans.Add(RES_OK)
            Case Else
                ans.Add(RES_INVALID_COMMAND)
        End Select
        Pad(ans, cmd)
        Return ans.ToArray()
    End Function

    ''' <summary>Fixed-size answers keep their size whatever the result.</summary>
    Private Shared Sub Pad(ByVal ans As List(Of Byte), ByVal cmd As String)
        Dim size As Integer = If(cmd = "SV", 20, If(cmd = "DL", 27, If(cmd = "FB" OrElse cmd = "FL", 9, 5)))
        Do While ans.Count < size
            ans.Add(0)
        Loop
    End Sub

    Private ReadOnly Property Here As String
        Get
            Return Path.Combine(mDisk, mDir)
        End Get
    End Property

    ''' <summary>The 13-byte name argument after the command's zero.</summary>
    Private Shared Function Name(ByVal p As Byte()) As String
        Dim n As Integer = 0
        Do While 4 + n < p.Length AndAlso n < 13 AndAlso p(4 + n) <> 0
            n += 1
        Loop
        Return Encoding.GetEncoding(28591).GetString(p, 4, n)
    End Function

    Private Shared Function IsShortName(ByVal n As String) As Boolean
        Return Text.RegularExpressions.Regex.IsMatch(n, "^[^\\/:*?""<>|\s.]{1,8}(\.[^\\/:*?""<>|\s.]{1,3})?$")
    End Function

    ''' <summary>The name an entry has on the disk: its own when it is 8.3, else NAME~1.EXT.</summary>
    Public Shared Function ShortName(ByVal n As String) As String
        If IsShortName(n) Then Return n
        Dim dot As Integer = n.LastIndexOf("."c)
        Dim stem As String = If(dot > 0, n.Substring(0, dot), n)
        Dim ext As String = If(dot > 0, n.Substring(dot + 1), "")
        stem = New String(stem.Where(Function(c) c <> " "c AndAlso c <> "."c).Take(6).ToArray()).ToUpperInvariant()
        ext = New String(ext.Where(Function(c) c <> " "c).Take(3).ToArray()).ToUpperInvariant()
        Return stem & "~1" & If(ext <> "", "." & ext, "")
    End Function

    ''' <summary>The full path of the entry of the current folder with this 8.3 name, or Nothing.</summary>
    Private Function Find(ByVal n As String) As String
        For Each e As String In Directory.EnumerateFileSystemEntries(Here)
            If String.Equals(ShortName(Path.GetFileName(e)), n, StringComparison.OrdinalIgnoreCase) Then Return e
        Next
        Return Nothing
    End Function

    Private Function ChangeDir(ByVal n As String) As Byte
        mListing = Nothing
        If n = "/" OrElse n = "\" Then
            mDir = ""
        ElseIf n = ".." Then
            If mDir = "" Then Return RES_NOT_FOUND
            mDir = Path.GetDirectoryName(mDir)
        Else
            Dim f As String = Find(n)
            If f Is Nothing OrElse Not Directory.Exists(f) Then Return RES_NOT_FOUND
            mDir = Path.Combine(mDir, Path.GetFileName(f))
        End If
        Return RES_OK
    End Function

    ''' <summary>
    ''' One entry a request, "." and ".." first outside the root; at the end result 2 (no more
    ''' entries), and the next request lists the folder again.
    ''' </summary>
    Private Sub ListNext(ByVal ans As List(Of Byte))
        If mListing Is Nothing Then
            mListing = New List(Of String)
            If mDir <> "" Then mListing.AddRange({".", ".."})
            mListing.AddRange(Directory.EnumerateFileSystemEntries(Here).OrderBy(Function(e) e, StringComparer.Ordinal))
        End If
        If mListing.Count = 0 Then
            mListing = Nothing
            ans.Add(RES_NOT_FOUND)
            Return
        End If
        Dim e0 As String = mListing(0)
        mListing.RemoveAt(0)
        Dim full As String = If(e0 = "." OrElse e0 = "..", Here, e0)
        Dim isDir As Boolean = Directory.Exists(full)
        Dim t As DateTime = If(isDir, Directory.GetLastWriteTime(full), File.GetLastWriteTime(full))
        Dim size As Integer = If(isDir, 0, CInt(New FileInfo(full).Length))
        Dim attr As Byte = If(isDir, CByte(&H10), CByte(&H20))
        If Not isDir AndAlso (File.GetAttributes(full) And FileAttributes.ReadOnly) <> 0 Then attr = attr Or CByte(1)
        Dim fatDate As Integer = ((t.Year - 1980) << 9) Or (t.Month << 5) Or t.Day
        Dim fatTime As Integer = (t.Hour << 11) Or (t.Minute << 5) Or (t.Second \ 2)
        ans.Add(RES_OK)
        ans.AddRange(BitConverter.GetBytes(size))
        ans.AddRange(BitConverter.GetBytes(CUShort(fatDate)))
        ans.AddRange(BitConverter.GetBytes(CUShort(fatTime)))
        ans.Add(attr)
        ans.AddRange(Field(If(e0 = "." OrElse e0 = "..", e0, ShortName(Path.GetFileName(e0))), 13))
    End Sub

    Private Shared Function Field(ByVal s As String, ByVal size As Integer) As Byte()
        Dim b(size - 1) As Byte
        Dim t As Byte() = Encoding.GetEncoding(28591).GetBytes(s)
        Array.Copy(t, b, Math.Min(t.Length, size - 1))
        Return b
    End Function
End Class
