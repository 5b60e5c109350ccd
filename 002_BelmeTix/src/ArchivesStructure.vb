''' <summary>
''' Keeps the archive definitions of one scale as a list of ArchiveStructure. It fills the list from
''' the ARCHIVES table, from another collection, from an XML structure file or from the instrument
''' over a serial port. Reading from the instrument runs a command whose CompileArchives event
''' checks a checksum, writes the received structure to Structure.xml in the application folder and
''' passes it to CompileStructure, which builds archives and their fields. m_IDScale is copied into
''' every archive added through Add. mNewStructure is set by Read and cleared by
''' Add(ArchivesStructure), and it decides whether unsaved archives are written to the database and
''' whether stored ones are deleted first.
''' </summary>
Public Class ArchivesStructure
    Inherits BaseCollection
    Implements Dallaza.Instruments.IArchivesStructure


    Private Const DTXT_STRUCTURE_ERROR As String = "READING STRUCTURE ERROR"
    Private Const DTXT_WRONG_CHECKSUM As String = "Wrong checkSum"


    Default Public Shadows Property Item(ByVal Index As Integer) As ArchiveStructure
        Get
            ' Casts the stored entry to ArchiveStructure. The setter replaces the entry without
            ' saving anything.
            Return CType(Me.InnerList.Item(Index), ArchiveStructure)
        End Get
        Set(ByVal Value As ArchiveStructure)
            Me.InnerList.Item(Index) = Value
        End Set
    End Property

    Private m_IDScale As Integer
    Public Property IDScale() As Integer Implements Dallaza.Instruments.IArchivesStructure.IDScale
        Get
            Return m_IDScale
        End Get
        Set(ByVal Value As Integer)
            m_IDScale = Value
        End Set
    End Property

    Private WithEvents cTemp As Dallaza.Instruments.CommCommandReadArchivesStructure
    Private mLanguageID As String

    Private mNewStructure As Boolean
    Private mChecksumOk As Boolean
    Public Property NewStructure() As Boolean Implements Dallaza.Instruments.IArchivesStructure.NewStructure
        Get
            Return Me.mNewStructure
        End Get
        Set(ByVal value As Boolean)
            Me.mNewStructure = value
        End Set
    End Property

    Public Overloads Sub Add(ByVal Name As String, ByVal NMaxRecords As Integer, ByVal RecordSize As Integer, ByVal Decimals As Integer, ByVal Index As Integer, Optional ByVal ID As Integer = 0) Implements Dallaza.Instruments.IArchivesStructure.Add
        Dim a As New ArchiveStructure
        a.Name = Name
        a.NMaxRecords = NMaxRecords
        a.RecordSize = RecordSize
        a.Decimals = Decimals
        a.IDScale = Me.m_IDScale
        a.Index = Index
        a.ID = ID
        ' ID 0 means the archive is not stored yet, so it is inserted at once even when
        ' mNewStructure is set. A nonzero ID, as when loading from the table, leaves the row as it
        ' is.
        If ID = 0 Then
            a.Save()
        End If
        Me.InnerList.Add(a)
        a = Nothing
    End Sub

    Public Overloads Sub Add(ByVal Value As ArchiveStructure, Optional ByVal savedb As Boolean = True)

        ' The collection's scale replaces whatever scale the archive had.
        Value.IDScale = Me.m_IDScale
        ' Saved only when it has no ID, the collection is not building a new structure and savedb
        ' is True. Otherwise it is added in memory only.
        If Value.ID = 0 AndAlso Not Me.mNewStructure Then
            If savedb Then
                Value.Save()
            End If
        End If
        InnerList.Add(Value)
    End Sub

    Public Overloads Sub Add(ByVal value As ArchivesStructure)
        ' Clearing the flag makes the Add below insert every archive with ID 0, so its fields can
        ' then be tied to the new ID.
        Me.mNewStructure = False

        For Each a As ArchiveStructure In value.Items
            Me.Add(a)
            ' The entry just added is the last one. Its field list is pointed at the archive's
            ' current ID, and each field gets that ID and is saved.
            With Me(Me.Items.Count - 1)
                .Fields.IDArchive = .ID
                For Each f As FieldStructure In .Fields
                    f.IDArchive = .ID
                    f.Save()
                Next
            End With
        Next
    End Sub

    Public Sub New()
    End Sub

    Public Sub New(ByVal IDScale As Integer)
        Dim a As OleDb.OleDbDataReader
        a = DataManager.getSingletonDataManager.ExecuteQuery("SELECT * From ARCHIVES WHERE ID_SCL = " & CStr(IDScale) & " Order by ID")
        ' Set before the loop because each Add copies m_IDScale into the archive. Every row brings
        ' its own ID, so nothing is saved again.
        Me.m_IDScale = IDScale
        While a.Read
            Add(CText.FromUnicode(a("ARC_NAME").ToString), CInt(a("ARC_NREC")), CInt(a("ARC_RECSIZE")), CInt(a("ARC_DEC")), CInt(a("ARC_INDEX")), CInt(a("ID")))
        End While
        a.Close()
    End Sub


    Public Sub New(ByVal idscale As Integer, ByVal from As ArchivesStructure)
        m_IDScale = idscale
        For i As Integer = 0 To from.Items.Count - 1
            Dim arc As ArchiveStructure = from(i)
            ' Copies only the scalar values and IDs; field lists are not copied. A source archive
            ' with ID 0 is inserted under the new scale.
            Me.Add(arc.Name, arc.NMaxRecords, arc.RecordSize, arc.Decimals, arc.Index, arc.ID)
        Next
    End Sub

    Public Sub New(ByVal sc As Scale, ByVal xmlfile As String)
        Try
            If System.IO.File.Exists(xmlfile) Then
                ' The prepared file goes to Structure.xml in the application folder, the same path
                ' the instrument read uses. It is compiled with savedb False so no archive is
                ' stored. Any exception ends in the empty Catch and leaves the collection as built
                ' so far.
                Dim newxmlfile As String = Application.StartupPath & "\Structure.xml"
                If FScale.SaveXmlArchivesStructure(sc, xmlfile, newxmlfile) Then
                    CompileStructure(newxmlfile, False)
                End If
            End If

        Catch

        End Try
    End Sub


    Public Sub CompileStructure(ByVal FFile As String, Optional ByVal savedb As Boolean = True)
        Dim xmldoc As New Xml.XmlDocument
        ' With no resolver, external references in the file are not loaded.
        xmldoc.XmlResolver = Nothing
        Dim xmlArch As Xml.XmlNode
        Dim arc As ArchiveStructure
        Dim anum As Integer = 0
        Dim lan As String = ""
        Try
            Dim reader As New System.IO.StreamReader(FFile, True)
            Try
                xmldoc.Load(reader)
            Finally
                reader.Close()
            End Try

            'get language from file
            Dim deflt As String = xmldoc.DocumentElement.Attributes.GetNamedItem("RELF").InnerText
            If deflt <> "" Then
                ' The language ID is the two characters starting at position 18 of the root's RELF
                ' attribute. XX leaves the language empty, and an ID missing from Languages.ini
                ' gives UNKNOWN. A RELF shorter than 20 characters makes Substring throw, which
                ' ends in the Catch below.
                Dim lanid As String = deflt.Substring(18, 2)
                If lanid <> "XX" Then
                    Dim lang As Dallaza.Dictionary.Dictionary.SLanguage = Dallaza.Dictionary.Dictionary.LanguageInfoFromID(Application.StartupPath & "\Language\Languages.ini", lanid)
                    Dim lanb As String
                    If Not lang Is Nothing Then
                        lanb = lang.LanguageName
                    Else
                        lanb = ("UNKNOWN")
                    End If
                    If lanb <> "" Then
                        lan = lanb
                    End If
                End If
            End If

            For Each xmlArch In xmldoc.LastChild.ChildNodes
                ' Only children whose names begin with ARC are archives, apart from ANUM. The
                ' number after ARC becomes Index, e.g. ARC3 gives 3. A name without a number keeps
                ' the previous value, starting from 0.
                If xmlArch.Name <> "ANUM" AndAlso xmlArch.Name.StartsWith("ARC") Then

                    arc = New ArchiveStructure(CType(xmlArch, Xml.XmlElement), lan)

                    Dim s As String = xmlArch.Name
                    Dim v As Integer
                    If s.Length > 3 AndAlso Integer.TryParse(s.Substring(3), v) Then
                        anum = v
                    End If

                    arc.Index = anum
                    ' Order matters here. Add may save the archive and give it an ID, and only
                    ' then does the second LoadXML read the fields, so the lazily created field
                    ' list gets that ID. Fields are not saved when building a new structure or
                    ' when savedb is False.
                    Me.Add(arc, savedb)
                    arc.LoadXML(DirectCast(xmlArch, Xml.XmlElement), SkipFields:=False, compilelanguage:=lan, no_save_fields:=mNewStructure Or Not savedb)
                End If
            Next

        Catch ex As Exception
            ' Any error is shown in a message box, and archives added before it stay in the
            ' collection.
            MessageBox.Show(ex.Message, FMain.Dictionary.GetText("TXT_STRUCTURE_ERROR", DTXT_STRUCTURE_ERROR), MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Sub

    Private Function GetValue(ByVal sRead As String) As String
        GetValue = ""
        ' The match runs greedily from the first opening tag to the last closing tag, e.g.
        ' <A>12</A> gives 12. No match gives an empty string.
        Dim myRegex As New Text.RegularExpressions.Regex("<\w+>(?<Val>.*)</\w+>")
        Dim myMatch As Text.RegularExpressions.Match = myRegex.Match(sRead)
        If myMatch.Success Then
            GetValue = myMatch.Groups("Val").Value
        End If
    End Function

    ''' <summary>
    ''' Blocks until the command is done, polling every 100 ms. CompileArchives fills the collection
    ''' meanwhile. Returns True only if the checksum matched and at least one archive was added.
    ''' </summary>
    Public Function Read(ByVal m_Serial As Dallaza.Communication.SerialPort, ByVal langid As String, Optional ByVal newstructure As Boolean = False, Optional ByVal doevents As Boolean = False) As Boolean Implements Dallaza.Instruments.IArchivesStructure.Read

        ' State is set before Start because the CompileArchives handler reads the language and the
        ' new-structure flag and may clear mChecksumOk.
        Me.mLanguageID = langid
        Me.mNewStructure = newstructure
        Me.mChecksumOk = True
        cTemp = New Dallaza.Instruments.CommCommandReadArchivesStructure(m_Serial)
        cTemp.Start(10000)

        While Not cTemp.Done
            Threading.Thread.Sleep(100)
            ' With doevents the UI keeps processing messages during the wait. Without it the
            ' calling thread simply sleeps until the command is done.
            If doevents Then
                Application.DoEvents()
            End If
        End While
        Return Me.mChecksumOk AndAlso Count <> 0

    End Function

    Public Sub DeleteAll() Implements Dallaza.Instruments.IArchivesStructure.DeleteAll
        ' The list is cleared, and the customer date and refresh follow, only when the delete
        ' command succeeds.
        If DataManager.getSingletonDataManager.ExecuteCommand("DELETE * From ARCHIVES WHERE ID_SCL = " & CStr(Me.m_IDScale) & " ") Then
            InnerList.Clear()
            Me.UpdateCustomerDate()
            OnRefresh()
        End If
    End Sub

    Public Overrides Function DeleteItem(ByVal IDChild As Integer, Optional ByVal raise_delete As Boolean = True) As Boolean
        If DataManager.getSingletonDataManager.ExecuteCommand("DELETE * From ARCHIVES WHERE ID = " & IDChild.ToString & " ") Then
            ' Runs backwards so RemoveAt does not shift entries not yet checked, and every entry
            ' with that ID is removed. If the delete fails, the list is untouched and False is
            ' returned.
            For i As Integer = InnerList.Count - 1 To 0 Step -1
                If CType(InnerList(i), ArchiveStructure).ID = IDChild Then
                    InnerList.RemoveAt(i)
                End If
            Next
            UpdateCustomerDate()
            If raise_delete Then
                OnAfterDelete()
            End If
            Return True
        End If
        Return False
    End Function

    Public Sub compileXMLStruct(ByVal xmlFileName As String)
        Me.CompileStructure(xmlFileName)
    End Sub

    Private Sub cTemp_CompileArchives(ByVal e As Dallaza.Communication.CommCommandValidateEventArgs) Handles cTemp.CompileArchives
        'count enabled archives
        Dim AddedArch As String = e.Match.Groups("add485").Value
        Dim [Structure] As String = e.Match.Groups("Structure").Value
        Dim ChecksumSt As String = e.Match.Groups("Checksum").Value

        'Compile Checksum
        Dim he As New Dallaza.HexEncoding

        'Get language code
        Dim language As Integer

        Dim temp As String = mLanguageID
        ' XX or an empty language falls back to EN. If Languages.ini has no entry for it, code
        ' page 1252 is used.
        If temp.ToUpper(System.Globalization.CultureInfo.InvariantCulture) = "XX" OrElse temp = "" Then
            temp = "EN"
        End If
        Dim lang As Dallaza.Dictionary.Dictionary.SLanguage = Dallaza.Dictionary.Dictionary.LanguageInfoFromID(Application.StartupPath & "\Language\Languages.ini", temp)
        If Not lang Is Nothing Then
            language = lang.LanguageWindCode
        Else
            language = 1252 'DEFAULT ENGLISH
        End If

        Dim enc As System.Text.Encoding = System.Text.Encoding.GetEncoding(language)

        Dim enc2 = New System.Text.UnicodeEncoding()

        Dim mychecksum As Integer = 0

        ' The checksum is the sum of the character codes of the first two characters of add485
        ' (when present) and of every character of Structure, mod 256. It is compared with the
        ' byte given by the hex Checksum text, e.g. Structure AB with no add485 gives 65 + 66 =
        ' 131, which matches hex 83.
        If AddedArch <> "" Then
            mychecksum += (AscW(AddedArch.Substring(0, 1)) + AscW(AddedArch.Substring(1, 1)))
        End If
        For i As Integer = 0 To [Structure].Length - 1
            mychecksum += AscW([Structure].Substring(i, 1))
        Next
        mychecksum = mychecksum Mod 256

        If mychecksum = he.HexToByte(ChecksumSt) Then
            ' Runs only after the checksum test, so the stored archives and the scale's
            ' databases are deleted only when the checksum matches.
            If Not Me.mNewStructure Then
                Me.DeleteAll()
                Dim scale As New Scale(Me.m_IDScale, Nothing)
                scale.Databases.DeleteAll()
            End If

            Dim FFile As String = Application.StartupPath & "\Structure.xml"
            If System.IO.File.Exists(FFile) Then
                System.IO.File.Delete(FFile)
            End If

            ' Adds to the root a RELF attribute holding the scale's firmware release ID, which
            ' CompileStructure later reads to pick the language.
            [Structure] = [Structure].Replace("<ARCS>", "<ARCS RELF='" & (New Scale(Me.m_IDScale, Nothing)).Version.FirmWareReleaseID & "'>")

            Dim msg([Structure].Length - 1) As Byte
            ' Each character code is taken as one byte, so the text is treated as raw bytes in the
            ' language's code page and then converted to UTF-16.
            For i1 As Integer = 0 To [Structure].Length - 1
                Dim b1 As Byte = AscW([Structure].Substring(i1, 1))
                msg(i1) = b1
            Next
            Dim text1 As Byte() = Text.Encoding.Convert(enc, enc2, msg)

            Dim xmldoc As New Xml.XmlDocument
            xmldoc.XmlResolver = Nothing
            Dim b As String = enc2.GetString(text1)
            ' The file is written as UTF-16, which the StreamReader in CompileStructure detects.
            Dim writer As New System.IO.StreamWriter(FFile, False, enc2)
            Try
                xmldoc.InnerXml = b
                xmldoc.Save(writer)
            Catch ex As Exception
                MessageBox.Show(ex.Message, Dallaza.Product.ProductName, MessageBoxButtons.OK, MessageBoxIcon.Error)
            End Try

            writer.Close()

            ' Compiled with savedb True, so archives are stored unless mNewStructure is set.
            Me.CompileStructure(FFile)

            writer = Nothing

        Else
            ' Makes Read return False and leaves the collection and the stored archives unchanged.
            Me.mChecksumOk = False
            MessageBox.Show(FMain.Dictionary.GetText("TXT_WRONG_CHECKSUM", DTXT_WRONG_CHECKSUM))
        End If
    End Sub

    Public Overrides Sub CompileColumnHeader(ByVal LV As System.Windows.Forms.ListView)
        LV.Columns.Clear()
        ' One column, filled by each archive's ListItem with its name.
        LV.Columns.Add("NAME", 1500, HorizontalAlignment.Left)
    End Sub

    Public Function UpdateCustomerDate() As Boolean
        Dim Sc As Scale
        Dim Cst As Customer
        Dim Ret As Boolean
        Ret = False
        ' Same rule as the archive's own UpdateCustomerDate: scale ID 0 changes nothing and
        ' returns False.
        If Not m_IDScale = Nothing Then
            Sc = New Scale(m_IDScale, Nothing)
            Cst = Customer.Retrieve(Sc.IDCST, Nothing)
            Ret = Cst.SetUpdateDate
        End If
        Return Ret
    End Function

End Class
