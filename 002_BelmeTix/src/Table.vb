' Represents one archive table of a scale as a list of Records whose values are
' semicolon-separated strings, with "NULL" marking an empty slot, and connects it to the tree,
' list and context-menu UI. The menu handlers drive sending to and receiving from the device, CSV
' and XML import and export, printing, a supervisor fill, and removal of records no other table
' references, found by Orphans and FillInReferenced. Read and Write move records over a SerialPort
' one at a time, with retries and a temporary high baud rate, and keep MMain.CommunicationFlag
' raised while they run; StopRxTx sets mStop to end them between records. Progress flows through
' the OnProgress event, which Records_OnProgress also re-raises from the Records collection.
' During ImportTable and ExportTable, OnProgressFun reads mImportExportPhase to place import and
' save progress in the two halves of a single FWait bar.
Imports System.IO
Imports System.Xml
Imports System.Text
Imports Dallaza
Imports Dallaza.Dictionary
Imports System.Threading

Imports Dallaza.Communication
Imports Dallaza.Instruments
''' <summary>
''' Overrides the ArchiveStructure members used by the UI (Fields, ListItem, Menu, Node, Items, the
''' Can* flags, Save, EditItem, SendItem, ReceiveItem) so that a table behaves as a read-only list
''' whose records are exchanged as a whole with the device.
''' </summary>
Public Class Table
    Inherits ArchiveStructure
   
    ''' <summary>
    ''' Archive id used to build the lazy FieldsStructure and Records; set it before Fields or
    ''' Records is first read, because the built object is cached.
    ''' </summary>
    Private m_IDArchive As Integer
    Private m_IDDatabase As Integer
    ''' <summary>
    ''' Declared WithEvents so that Records_OnProgress receives the collection's progress; assigning
    ''' a new Records through the setter moves that handler to the new object.
    ''' </summary>
    Private WithEvents m_Records As Records
    ''' <summary>
    ''' Read by SendTable and ReceiveTable for the scale id, so it must be set before either runs or
    ''' the access throws a NullReferenceException.
    ''' </summary>
    Private m_Parent As Tables
    Private m_Fields As FieldsStructure
    ''' <summary>
    ''' Cleared at the start of Read and Write, set by StopRxTx and checked once per record inside
    ''' their loops.
    ''' </summary>
    Private mStop As Boolean
    ''' <summary>
    ''' Non-Nothing only while ImportTable or ExportTable runs; OnProgressFun does nothing when it
    ''' is Nothing.
    ''' </summary>
    Private mWait As FWait
    ' var to save the export/import phase
    Private mImportExportPhase As TIMPORT_EXPORT_PHASE
    ''' <summary>
    ''' Selects how OnProgressFun maps an event's index and total onto the shared progress bar.
    ''' </summary>
    Private Enum TIMPORT_EXPORT_PHASE
        IMPORT_PHASE
        SAVE_PHASE
        EXPORT_PHASE
    End Enum
    ''' <summary>
    ''' Raised by the export, import, Read and Write loops, and re-raised for the Records
    ''' collection's own progress during Save.
    ''' </summary>
    Public Event OnProgress(ByVal Index As Integer, ByVal RecordCount As Integer)
    ''' <summary>
    ''' Raised with 0 after the records change (receive, import, fill, compact), which lets
    ''' listeners reload the view.
    ''' </summary>
    Public Event OnReceiveTable(ByVal idx As Integer)

#Region "translatable strings"
    ''' <summary>
    ''' Each constant is passed together with its TXT_ key to FMain.Dictionary.GetText when the text
    ''' is shown.
    ''' </summary>
    Const DTXT_DB_INDEX As String = "INDEX"
    Const DTXT_EDIT_TABLE As String = "Edit selected table"
    Const DTXT_DB_TIMEOUT As String = "Time Out elapsed!!"
    Const DTXT_DB_READ As String = "Read archive"
    Const DTXT_DB_WRITE As String = "Write archive"
    Const DTXT_SEND_TABLE As String = "Send selected table"
    Const DTXT_RECEIVE_TABLE As String = "Receive selected table"
    Const DTXT_IMPORT_TABLE As String = "Import table"
    Const DTXT_EXPORT_TABLE As String = "Export table"
    Const DTXT_TABLE_ASK_LOCAL_CLEAR As String = "The operation will overwrite all records. Do you wish to go on?"
    Const DTXT_DB_NOTALLOWED As String = "Not allowed operation!!"
    Const DTXT_DIFFERENT_FIELDS As String = "Some of the fields of the file are different from the table fields." + ControlChars.CrLf _
                                        + "Link the missing fields to the desired file fields (named 'New fields' in the next window)."
    Const DTXT_PRINT_TABLE As String = "Print table"
    Const DTXT_TABLE_MAKE_COMAPCT As String = "Make compact"
    ''' <summary>
    ''' The {0} placeholder receives the orphan count through String.Format in
    ''' m_MenuMakeCompact_Click.
    ''' </summary>
    Const DTXT_NOT_REFERENCEDS As String = "There are {0} not referenced records." + vbCrLf + "Remove them?"
    Const DTXT_NOT_REFERENCED As String = "There is 1 not referenced record." + vbCrLf + "Remove it?"
    Const DTXT_NO_ORPHANS As String = "There aren't non referenced records"
    Const DTXT_SEND_TABLE_TO_ALL As String = "Send selected table to all the scales on the net"
#End Region

    ' index of the first not existent record
    Public ReadOnly Property FirstFreeIndex() As Integer
        Get
            ' Probes indexes from 0 upward and returns the first one SeekIndex does not find; for
            ' example, with records at 0, 1 and 3 it returns 2.
            Dim i As Integer
            ' The upper bound is Count inclusive, so with no gap among 0..Count-1 index Count is
            ' probed too; if even that is found, the loop completes and i ends at Count + 1.
            For i = 0 To m_Records.Count
                If m_Records.SeekIndex(i) Is Nothing Then
                    Exit For
                End If
            Next
            Return i
        End Get
    End Property
    Public Overrides Property Fields() As FieldsStructure
        Get
            ' Built on first use from m_IDArchive and kept afterwards, so a later change of
            ' IDArchive does not rebuild it.
            If m_Fields Is Nothing Then
                m_Fields = New FieldsStructure(m_IDArchive)
            End If
            Return m_Fields
        End Get
        Set(ByVal Value As FieldsStructure)
            m_Fields = Value
        End Set
    End Property
    Public Property Records() As Records
        Get
            ' Created on first use with the database and archive ids and NMaxRecords as capacity,
            ' then cached like Fields.
            If m_Records Is Nothing Then
                m_Records = New Records(m_IDDatabase, m_IDArchive, NMaxRecords)
            End If
            Return m_Records
        End Get
        Set(ByVal Value As Records)
            m_Records = Value
        End Set
    End Property
    Public Property IDDatabase() As Integer
        Get
            Return m_IDDatabase
        End Get
        Set(ByVal Value As Integer)
            m_IDDatabase = Value
        End Set
    End Property
    Public Property IDArchive() As Integer
        Get
            Return m_IDArchive
        End Get
        Set(ByVal Value As Integer)
            m_IDArchive = Value
        End Set
    End Property
    ''' <summary>
    ''' Builds the list columns: an index column followed by one column per field in field order.
    ''' Help texts are first copied onto the fields from the archive of the same name in the scale's
    ''' XML setup file.
    ''' </summary>
    Public Overrides Sub CompileColumnHeader(ByVal LV As ListView)
        ' get Setup object
        Dim Scale As Scale = New Scale(Me.IDScale, Nothing)
        Dim setup As Setup = New Setup(Scale)
        Dim setupfile As String = setup.XmlSetupFile()
        ' reload full archive structure with data of tables
        Dim Archives As ArchivesStructure = New ArchivesStructure(Scale, setupfile)
        ' Search the length of the fields
        Dim arc As ArchiveStructure = Nothing
        For Each arctmp As ArchiveStructure In Archives
            ' Names are compared upper-cased with the invariant culture and trimmed, so "Plu "
            ' matches "PLU".
            If arctmp.Name.ToUpper(System.Globalization.CultureInfo.InvariantCulture).Trim = Name.ToUpper(System.Globalization.CultureInfo.InvariantCulture).Trim Then
                ' now we can set the help descriptions
                arc = arctmp
                Exit For
            End If
        Next
        ' If no archive in the setup file has this name, the fields keep their current help texts.
        If arc IsNot Nothing Then
            Me.Fields.SetHelps(arc)
        End If
        LV.Columns.Clear()
        LV.Columns.Add(FMain.Dictionary.GetText("TXT_DB_INDEX", DTXT_DB_INDEX), 75, HorizontalAlignment.Right)
        Dim RoFieldsHiddens As Boolean = Configuration.DeSerializeConfiguration().ReadOnlyDbFieldsHidden
        For Each Field As FieldStructure In Me.Fields
            Dim FieldSize As Integer
            ' A field whose RW text contains W always gets width 150; a read-only field gets width
            ' 0 when the configuration hides read-only fields. The column is still added, so
            ' column positions keep matching field positions.
            If InStr(Field.RW.ToUpper(System.Globalization.CultureInfo.InvariantCulture), "W") > 0 OrElse Not RoFieldsHiddens Then
                FieldSize = 150
            Else
                FieldSize = 0
            End If
            LV.Columns.Add(Field.Name, FieldSize, HorizontalAlignment.Left)
        Next
    End Sub
    ''' <summary>
    ''' Appends each trimmed field name followed by the separator, so the result always ends with
    ''' it; fields "CODE" and "NAME" give "CODE;NAME;", and no fields give "".
    ''' </summary>
    Public Function TableHeadings(ByVal separator As String) As String
        Dim result As String = ""
        For Each Field As FieldStructure In Me.Fields
            result = result + Field.Name.Trim + separator
        Next
        Return result
    End Function
    ''' <summary>
    ''' Writes a heading line and then one line per record, using the scale's code page. An existing
    ''' file is deleted first, and if that fails the export stops after showing the error.
    ''' </summary>
    Public Sub ExportCsv(ByVal filename As String)
        Dim indexrec As Integer
        Dim strline As String = ""
        Dim tw As TextWriter = Nothing
        ' delete the file if exists
        If File.Exists(filename) Then
            Try
                File.Delete(filename)
            Catch ex As Exception
                MessageBox.Show(ex.Message, Product.ProductName, _
                                     MessageBoxButtons.OK, MessageBoxIcon.Error)
                Exit Sub
            End Try
        End If
        Try
            Dim enc As System.Text.Encoding
            Dim Scale As Scale = New Scale(IDScale, Nothing)
            enc = Encoding.GetEncoding(Scale.CodePage)
            tw = New StreamWriter(filename, False, enc)
            strline = TableHeadings(";")
            Dim heads() As String = strline.Split(New Char() {";"c}, StringSplitOptions.RemoveEmptyEntries)
            ' With no fields the heading is empty, so this Substring throws and the Catch below
            ' shows the message.
            Dim lastchar As String = strline.Substring(strline.Length - 1, 1)
            If lastchar = ";" Then
                ' Drops the trailing separator that TableHeadings always adds, so "CODE;NAME;" is
                ' written as "CODE;NAME".
                strline = strline.Substring(0, strline.Length - 1)
            End If
            tw.WriteLine(strline)
            indexrec = 1
            For Each rec As Record In Records
                strline = rec.CsvRecord
                ' Writes an empty slot as "EMPTY"; ImportCsv reads a line starting with that word
                ' back as a "NULL" record.
                If strline = "NULL" Then strline = "EMPTY"
                tw.WriteLine(strline)
                ' The index starts at 1 and the total is Records.Count, so in EXPORT_PHASE the bar
                ' reaches its end on the last record.
                RaiseEvent OnProgress(indexrec, Records.Count)
                indexrec += 1
                ' Sleeps at least 1 ms per record, so a 1000-record table spends no less than
                ' about a second sleeping.
                Thread.Sleep(1)
            Next
        Catch ex As Exception
            MessageBox.Show(ex.Message, Product.ProductName, _
                     MessageBoxButtons.OK, MessageBoxIcon.Error)
        Finally
            ' Closing in Finally releases the file even when a record throws halfway through.
            If tw IsNot Nothing Then
                tw.Close()
            End If
        End Try
    End Sub
    ''' <summary>
    ''' Builds an XML document with a TABLE root carrying the table name and one RECORD per
    ''' non-empty record, holding FIELD children named after the headings. It is saved as UTF-8
    ''' whatever the scale's code page is.
    ''' </summary>
    Public Sub ExportXml(ByVal filename As String)
        Dim indexrec As Integer
        Dim strline As String = ""
        ' delete the file if exists
        If File.Exists(filename) Then
            Try
                File.Delete(filename)
            Catch ex As Exception
                MessageBox.Show(ex.Message, Product.ProductName, _
                                     MessageBoxButtons.OK, MessageBoxIcon.Error)
                Exit Sub
            End Try
        End If
        Try
            With New XmlDocument
                Dim xnnewtbl As XmlNode
                ' create table node
                xnnewtbl = .CreateNode(XmlNodeType.Element, "TABLE", "")
                Dim xatblname As XmlAttribute = .CreateAttribute("name")
                xatblname.Value = Name
                xnnewtbl.Attributes.Append(xatblname)
                strline = TableHeadings(";")
                Dim heads() As String = strline.Split(New Char() {";"c}, StringSplitOptions.RemoveEmptyEntries)
                indexrec = 1
                For Each rec As Record In Records
                    ' Uses the raw record value split on ';', not the CsvRecord form that
                    ' ExportCsv writes.
                    strline = rec.Value
                    If strline <> "NULL" Then
                        Dim xnnewrec As XmlNode
                        xnnewrec = .CreateNode(XmlNodeType.Element, "RECORD", "")
                        Dim xaindex As XmlAttribute = .CreateAttribute("index")
                        ' The index is the 0-based position among all records, empty ones
                        ' included, so skipped NULL records leave gaps: if record 0 is NULL and
                        ' record 1 is filled, only index="1" is written.
                        xaindex.Value = (indexrec - 1).ToString()
                        xnnewrec.Attributes.Append(xaindex)
                        Dim recfields() As String = strline.Split(";")
                        For i As Integer = 0 To heads.Length - 1
                            ' Values beyond the number of headings are ignored, and a record with
                            ' fewer values simply has fewer FIELD elements.
                            If i < recfields.Length Then
                                Dim xnfield As XmlNode
                                xnfield = .CreateNode(XmlNodeType.Element, "FIELD", "")
                                Dim xafieldname As XmlAttribute = .CreateAttribute("name")
                                xafieldname.Value = heads(i)
                                xnfield.Attributes.Append(xafieldname)
                                xnfield.InnerText = recfields(i)
                                xnnewrec.AppendChild(xnfield)
                            End If
                        Next
                        xnnewtbl.AppendChild(xnnewrec)
                    End If
                    RaiseEvent OnProgress(indexrec, Records.Count)
                    indexrec += 1
                    Thread.Sleep(1)
                Next

                ' append the table node to the file
                .AppendChild(xnnewtbl)

                Dim tw As TextWriter
                ' The parameterless UTF8Encoding writes no byte-order mark.
                tw = New StreamWriter(filename, False, New UTF8Encoding)
                ' The inner Finally closes the writer even if Save throws; the outer Catch then
                ' reports the error.
                Try
                    .Save(tw)
                Finally
                    tw.Close()
                End Try
            End With
        Catch ex As Exception
            MessageBox.Show(ex.Message, Product.ProductName, _
                     MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Sub

    ' this routine does only the load of data into the table
    Public Sub ImportCsv(ByVal filename As String, Optional ByVal search_headings() As String = Nothing)
        Dim strline As String
        Dim tw As TextReader = Nothing
        Dim heads() As String = Nothing
        Dim headings() As String
        Dim i As Integer = 0
        Dim field As FieldStructure
        Try
            ' Nota:
            ' Dal momento che i campi di ciascun record possono essere anche diversi rispetto
            ' alle tabelle caricate sul dispositivo, allora i vari record vengono gestiti come
            ' stringhe di caratteri e non sono convertiti a campi "Value" come avviene nella
            ' letture dal dispositivo in modo che possano essere scritti in modo "trasparente"
            ' alcuni codici personalizzati. 
            Dim Scale As Scale = New Scale(IDScale, Nothing)
            Dim enc As System.Text.Encoding = Encoding.GetEncoding(Scale.CodePage)
            tw = New StreamReader(filename, enc)
            ' Position j of headings stands for table field j; it holds the field's own name or
            ' the file heading that SearchHeadings linked to it.
            ReDim headings(Fields.Count - 1)
            If search_headings Is Nothing Then
                For Each field In Fields
                    headings(i) = field.Name.ToUpper(System.Globalization.CultureInfo.InvariantCulture).Trim
                    i += 1
                Next
            Else
                For i = 0 To headings.Length - 1
                    headings(i) = search_headings(i)
                Next
            End If
            i = 0
            ' Reading stops when the file ends or when i passes Records.Count.
            While i <= Records.Count
                strline = tw.ReadLine
                If strline Is Nothing Then
                    Exit While
                ElseIf strline <> "" Then
                    If i = 0 Then
                        ' first line: get heading
                        heads = strline.Split(New Char() {";"c}, StringSplitOptions.RemoveEmptyEntries)
                        If heads.Length > 0 Then
                            ' upper case headings
                            For k As Integer = 0 To heads.Length - 1
                                heads(k) = heads(k).ToUpper(System.Globalization.CultureInfo.InvariantCulture).Trim
                            Next
                        End If
                    ElseIf strline.StartsWith("EMPTY") Then
                        ' An EMPTY line, as written by ExportCsv, clears the record.
                        Records.Item(i - 1).Value = "NULL"
                    Else
                        ' convert line
                        Dim linefields() As String = strline.Split(New Char() {";"c}, StringSplitOptions.None)
                        ' A line with more columns than headings is skipped and its record keeps
                        ' its old value; with three headings, "a;b;c;d" is not imported.
                        If linefields.Length <= heads.Length Then
                            Dim tmpvalue As String
                            tmpvalue = ""
                            Dim j As Integer
                            ' The record value is rebuilt in table field order, whatever the
                            ' file's column order is, with ';' after every value, so the result
                            ' always ends with ';'.
                            For j = 0 To headings.Length - 1
                                Dim cont As Boolean = False
                                For k As Integer = 0 To heads.Length - 1
                                    ' A line shorter than the heading row gives no value for the
                                    ' headings past its end.
                                    If k >= linefields.Length Then
                                        Exit For
                                    End If
                                    If headings(j) = heads(k) Then
                                        ' match!!!
                                        ' a field holding more than one code: the codes separated by spaces
                                        ' are padded to the field size and joined
                                        Dim fieldvalue As String = linefields(k)
                                        ' m_Fields is already built here, because Fields was read
                                        ' at the ReDim above.
                                        If m_Fields.Item(j).Number > 1 Then

                                            Dim SeparatorChar As String = " "
                                            ' Codes for a field that points to another table are
                                            ' padded with "0", all others with spaces.
                                            If m_Fields.Item(j).ForeignTable >= 0 Then
                                                SeparatorChar = "0"
                                            End If

                                            ' Each non-empty space-separated code is left-padded
                                            ' to FieldSize and the codes are joined; with
                                            ' FieldSize 4 and "0" padding, "12 7" becomes
                                            ' "00120007". A code already at least FieldSize long
                                            ' is kept whole.
                                            Dim Codici() As String = (fieldvalue.Split(" "c))
                                            fieldvalue = ""

                                            For Each Cod As String In Codici
                                                If Cod <> "" Then
                                                    Do Until Cod.Length >= m_Fields.Item(j).FieldSize
                                                        Cod = SeparatorChar & Cod
                                                    Loop
                                                    fieldvalue &= Cod
                                                End If
                                            Next
                                        End If
                                        tmpvalue &= fieldvalue & ";"
                                        cont = True
                                        Exit For
                                    End If
                                Next
                                ' A table field with no matching file column is stored as an empty
                                ' value, which keeps later fields in place.
                                If Not cont Then
                                    ' no match: add an empty field
                                    tmpvalue &= ";"
                                End If
                            Next
                            ' add the record to the table
                            Records.Item(i - 1).Value = tmpvalue
                        End If
                    End If
                Else
                    ' empty line: empty record
                    If i > 0 Then Records.Item(i - 1).Value = "NULL"
                End If
                i += 1
                ' The total is Records.Count + 1, one step per line including the heading;
                ' OnProgressFun doubles it in IMPORT_PHASE.
                RaiseEvent OnProgress(i, Records.Count + 1)
                Thread.Sleep(1)
            End While
            ' Records past the end of a short file are cleared. With 100 records and a file of a
            ' heading plus 40 lines, i ends at 41 and records 40 to 99 become "NULL".
            Do While i <= Records.Count
                Records.Item(i - 1).Value = "NULL"
                RaiseEvent OnProgress(i, Records.Count + 1)
                Thread.Sleep(1)
                i += 1
            Loop
        Catch ex As Exception
            MessageBox.Show(ex.Message, Product.ProductName, _
                     MessageBoxButtons.OK, MessageBoxIcon.Error)
        Finally
            If tw IsNot Nothing Then
                tw.Close()
            End If
        End Try
    End Sub
    ''' <summary>
    ''' Returns the non-empty ';'-separated entries of the first line, read with the scale's code
    ''' page and not upper-cased. An error opening the file reaches the caller. An empty file makes
    ''' ReadLine return Nothing, so the Split throws and the result stays Nothing after the message.
    ''' </summary>
    Public Function GetCsvHeadings(ByVal filename As String) As String()
        Dim t As TextReader = Nothing
        Dim result As String() = Nothing
        Dim Scale As Scale = New Scale(IDScale, Nothing)
        Dim enc As System.Text.Encoding
        enc = Encoding.GetEncoding(Scale.CodePage)
        t = New StreamReader(filename, enc)
        Try
            result = t.ReadLine.Split(New Char() {";"c}, StringSplitOptions.RemoveEmptyEntries)
        Catch ex As Exception
            MessageBox.Show(ex.Message, Product.ProductName, _
                    MessageBoxButtons.OK, MessageBoxIcon.Error)
        Finally
            If t IsNot Nothing Then
                t.Close()
            End If
        End Try
        Return result
    End Function
    ''' <summary>
    ''' Field names upper-cased with the invariant culture and trimmed, in field order, matching the
    ''' normalization used by ImportCsv.
    ''' </summary>
    Public Function GetTableHeadings() As String()
        Dim j As Integer = 0
        Dim headings(Fields.Count - 1) As String
        For Each field As FieldStructure In Fields
            headings(j) = field.Name.ToUpper(System.Globalization.CultureInfo.InvariantCulture).Trim
            j += 1
        Next
        Return headings
    End Function
    ''' <summary>
    ''' Tag holds the table itself, so handlers can get it back from the list item.
    ''' </summary>
    Public Overrides ReadOnly Property ListItem(Optional ByVal objroot As Object = Nothing) As System.Windows.Forms.ListViewItem
        Get
            Dim ret As New ListViewItem
            With ret
                .Text = Name
                .ImageIndex = 10
                .Tag = Me
            End With
            Return ret
        End Get
    End Property
    ''' <summary>
    ''' A single selection gets send, receive, import, export and print entries, plus broadcast-send
    ''' and make-compact when their conditions hold. Supervisor mode adds FILL TABLE even for a
    ''' multiple selection.
    ''' </summary>
    Public Overrides ReadOnly Property Menu(Optional ByVal multi As Boolean = False) As System.Windows.Forms.ContextMenu
        Get
            Dim ContextMenu As ContextMenu = New ContextMenu()
            If Not multi Then
                ContextMenu.MenuItems.Add(FMain.Dictionary.GetText("TXT_SEND_TABLE", DTXT_SEND_TABLE), New EventHandler(AddressOf m_MenuSend_Click))
                ' allow the send to all items only if devices are on TCP/IP
                Dim sp As SerialPort = (New ScanPort).FoundSerialPort
                ' Broadcast send is offered only when the detected port has Port 0 and Udp set on
                ' Port232.
                If sp.Port = 0 AndAlso sp.Port232.Udp Then
                    ContextMenu.MenuItems.Add(FMain.Dictionary.GetText("TXT_SEND_TABLE_TO_ALL", DTXT_SEND_TABLE_TO_ALL), New EventHandler(AddressOf m_MenuSendBroadcast_Click))
                End If
                ContextMenu.MenuItems.Add(FMain.Dictionary.GetText("TXT_RECEIVE_TABLE", DTXT_RECEIVE_TABLE), New EventHandler(AddressOf m_MenuReceive_Click))
                ContextMenu.MenuItems.Add(FMain.Dictionary.GetText("TXT_IMPORT_TABLE", DTXT_IMPORT_TABLE), New EventHandler(AddressOf m_MenuImport_Click))
                ContextMenu.MenuItems.Add(FMain.Dictionary.GetText("TXT_EXPORT_TABLE", DTXT_EXPORT_TABLE), New EventHandler(AddressOf m_MenuExport_Click))
                ContextMenu.MenuItems.Add(FMain.Dictionary.GetText("TXT_PRINT_TABLE", DTXT_PRINT_TABLE), New EventHandler(AddressOf m_MenuPrint_Click))
                ' find if there is a table that uses this table
                Dim foreign As Boolean = False
                ' Make compact is offered only if another table of the same database and scale has
                ' a field whose ForeignTable equals this table's Index; the tables are reloaded
                ' each time the menu is built.
                With New Tables(IDDatabase, IDScale)
                    For i As Integer = 0 To .Count - 1
                        If i = Index Then Continue For
                        For Each field As FieldStructure In .Item(i).Fields
                            If field.ForeignTable = Index Then
                                foreign = True
                                Exit For
                            End If
                        Next
                    Next
                    If foreign Then
                        ContextMenu.MenuItems.Add(FMain.Dictionary.GetText("TXT_TABLE_MAKE_COMAPCT", DTXT_TABLE_MAKE_COMAPCT), New EventHandler(AddressOf m_MenuMakeCompact_Click))
                    End If
                End With
            End If
            If MMain.Mode = MMain.ModeFunction.Supervisor Then
                ContextMenu.MenuItems.Add("FILL TABLE", New EventHandler(AddressOf mFillTable_Click))
            End If
            Return ContextMenu
        End Get
    End Property
    Private Sub m_MenuEdit_Click(ByVal sender As Object, ByVal e As System.EventArgs)
        EditItem()
    End Sub
    ''' <summary>
    ''' Wraps this table in a one-item list and hands it to FTable.SendTables under the parent's
    ''' scale id; broadcast is passed on unchanged.
    ''' </summary>
    Public Sub SendTable(Optional ByVal broadcast As Boolean = False)
       
        Dim al As ArrayList = New ArrayList
        al.Add(Me)

        With New FTable(m_Parent.IDScale)
            .SendTables(Name, al, MMain.nFMain, broadcast)
        End With
    End Sub

    Private Sub m_MenuSend_Click(ByVal sender As Object, ByVal e As System.EventArgs)
        SendTable(False)
    End Sub

    Private Sub m_MenuSendBroadcast_Click(ByVal sender As Object, ByVal e As System.EventArgs)
        SendTable(True)
    End Sub

    ''' <summary>
    ''' After FTable.ReceiveTables returns, OnReceiveTable is raised whatever the outcome, so the
    ''' view reloads.
    ''' </summary>
    Public Sub ReceiveTable()
        Dim al As ArrayList = New ArrayList
        al.Add(Me)

        With New FTable(m_Parent.IDScale)
            .ReceiveTables(Name, al, True, MMain.nFMain)

        End With
        RaiseEvent OnReceiveTable(0)
    End Sub
    Private Sub m_MenuReceive_Click(ByVal sender As Object, ByVal e As System.EventArgs)
        ReceiveTable()
    End Sub
    Public Overrides Function EditItem() As Boolean
        Return False
    End Function

    ''' <summary>
    ''' Maps progress onto one bar per phase. With RecordCount 100 and Index 50: import shows 50 of
    ''' 200, save shows 150 of 200 (the second half), and export shows 50 of 100.
    ''' </summary>
    Private Sub OnProgressFun(ByVal Index As Integer, ByVal RecordCount As Integer)
        If mWait Is Nothing Then
            Exit Sub
        End If
        Select Case mImportExportPhase
            Case TIMPORT_EXPORT_PHASE.IMPORT_PHASE
                mWait.UpdateProgressBar(Index, RecordCount * 2)
            Case TIMPORT_EXPORT_PHASE.SAVE_PHASE
                mWait.UpdateProgressBar(RecordCount + Index, RecordCount * 2)
            Case TIMPORT_EXPORT_PHASE.EXPORT_PHASE
                mWait.UpdateProgressBar(Index, RecordCount)
        End Select
    End Sub

    ' this is the event handler of the progress, the import phase is different to the
    ' save phase, but both declare different handler. Tha ugly way to solve this is 
    ' to use a global variable to know the phase of the procedure. OnProgressFun variable 
    ' the % in the progress bar routine. 
    Public Sub ImportTable()
        Dim result As DialogResult = MessageBox.Show(FMain.Dictionary.GetText("TXT_TABLE_ASK_LOCAL_CLEAR", DTXT_TABLE_ASK_LOCAL_CLEAR), _
                                            Product.ProductName, _
                                     MessageBoxButtons.YesNo, MessageBoxIcon.Error)
        If result = DialogResult.No Then Return
        Dim File As New OpenFileDialog
        File.FileName = ""
        File.Filter = "CSV file (*.csv)|*.csv"
        If File.ShowDialog = DialogResult.OK Then
            ' Processes pending window messages, such as repainting the area the closed dialog
            ' covered, before the long import starts.
            Application.DoEvents()
            Dim filename As String = File.FileName
            Dim search_heading() As String = SearchHeadings(filename)
            ' Nothing means the headings could not be read or matched, or the mapping dialog was
            ' cancelled; no record has been changed yet.
            If search_heading Is Nothing Then
                Exit Sub
            End If
            mWait = New FWait(FMain.Dictionary.GetText("TXT_IMPORT_TABLE", DTXT_IMPORT_TABLE), Records.Count + 1)
            Dim handler As OnProgressEventHandler = New OnProgressEventHandler(AddressOf OnProgressFun)
            AddHandler OnProgress, handler
            mWait.Show()
            mImportExportPhase = TIMPORT_EXPORT_PHASE.IMPORT_PHASE
            ImportCsv(filename, search_heading)
            mImportExportPhase = TIMPORT_EXPORT_PHASE.SAVE_PHASE
            Save()
            ' Detaching after Save leaves later OnProgress events, such as those from Read or
            ' Write, without this handler.
            RemoveHandler OnProgress, handler
            RaiseEvent OnReceiveTable(0)
            mWait.Close()
            mWait = Nothing
        End If
    End Sub
    Private Sub m_MenuImport_Click(ByVal sender As Object, ByVal e As System.EventArgs)
        ImportTable()
    End Sub
    Public Sub ExportTable()
        Dim SaveFile As New SaveFileDialog
        SaveFile.FileName = ""
        SaveFile.Filter = "CSV File (*.csv)|*.csv|XML File (*.xml)|*.xml"
        SaveFile.FileName = Name
        If SaveFile.ShowDialog = DialogResult.OK Then
            Application.DoEvents()
            Dim filename As String = SaveFile.FileName
            ' A name that does not end in .csv or .xml (case-insensitive) gets ".csv" appended:
            ' "plu.txt" becomes "plu.txt.csv" and "ab" becomes "ab.csv".
            If filename.Length < 4 OrElse (filename.Substring(filename.Length - 4, 4).ToUpper(System.Globalization.CultureInfo.InvariantCulture) <> ".CSV" _
                        AndAlso filename.Substring(filename.Length - 4, 4).ToUpper(System.Globalization.CultureInfo.InvariantCulture) <> ".XML") Then filename += ".csv"
            mWait = New FWait(FMain.Dictionary.GetText("TXT_EXPORT_TABLE", DTXT_EXPORT_TABLE), Records.Count + 1)
            Dim HandlerExport As OnProgressEventHandler = New OnProgressEventHandler(AddressOf OnProgressFun)
            AddHandler OnProgress, HandlerExport
            mWait.Show()
            mImportExportPhase = TIMPORT_EXPORT_PHASE.EXPORT_PHASE
            ' The extension decides the format; any name not ending in .csv at this point ends in
            ' .xml.
            If filename.Substring(filename.Length - 4, 4).ToUpper(System.Globalization.CultureInfo.InvariantCulture) = ".CSV" Then
                ExportCsv(filename)
            Else
                ExportXml(filename)
            End If
            RemoveHandler OnProgress, HandlerExport
            mWait.Close()
            mWait = Nothing
        End If
    End Sub
    Private Sub m_MenuExport_Click(ByVal sender As Object, ByVal e As System.EventArgs)
        ExportTable()
    End Sub
    Private Sub m_MenuPrint_Click(ByVal sender As Object, ByVal e As System.EventArgs)
        Dim printtbl As PrintTable = New PrintTable(Me)
        printtbl.printArchive(Me.IDScale)
    End Sub
    ''' <summary>
    ''' Copies record 0's value to every other record and saves each one, then updates the customer
    ''' date and refreshes the view.
    ''' </summary>
    Private Sub mFillTable_Click(ByVal sender As Object, ByVal e As System.EventArgs)
        Dim firstrecord As Record = New Record
        firstrecord.Value = Records.Item(0).Value
        For i As Integer = 1 To Records.Items.Count - 1
            Records.Item(i).Value = firstrecord.Value
            Records.Item(i).Save()
        Next
        MessageBox.Show("Filled")
        UpdateCustomerDate()
        RaiseEvent OnReceiveTable(0)
    End Sub
    Private Sub m_MenuMakeCompact_Click(ByVal sender As Object, ByVal e As System.EventArgs)
        ' The array length must equal Records.Count, because Orphans copies its reference counts
        ' into it only when the lengths match.
        Dim referencedrecord(Records.Count - 1) As Integer
        Dim orphaned As Integer = Table.Orphans(IDDatabase, IDScale, Me, referencedrecord)
        If orphaned > 0 Then
            Dim msgstr As String
            If orphaned > 1 Then
                msgstr = String.Format(FMain.Dictionary.GetText("TXT_NOT_REFERENCEDS", DTXT_NOT_REFERENCEDS), orphaned.ToString)
            Else
                msgstr = FMain.Dictionary.GetText("TXT_NOT_REFERENCED", DTXT_NOT_REFERENCED)
            End If
            If MessageBox.Show(msgstr, Product.ProductName, _
                            MessageBoxButtons.YesNo, MessageBoxIcon.Question) = DialogResult.Yes Then
                Dim somethingchanged As Boolean = False
                ' Clears each record with no references that is not already "NULL", which is the
                ' same test Orphans uses to count.
                For i As Integer = 0 To referencedrecord.Length - 1
                    If referencedrecord(i) = 0 AndAlso Records.Item(i).Value <> "NULL" Then
                        Records.Item(i).Value = "NULL"
                        somethingchanged = True
                    End If
                Next
                ' Save runs only when at least one record was cleared.
                If somethingchanged Then
                    Save()
                    RaiseEvent OnReceiveTable(0)
                End If
            End If
        Else
            MessageBox.Show(FMain.Dictionary.GetText("TXT_NO_ORPHANS", DTXT_NO_ORPHANS), Product.ProductName, MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
        End If
    End Sub
    Public Overrides ReadOnly Property ListData() As Boolean
        Get
            Return True
        End Get

    End Property
    ''' <summary>
    ''' Replaces Records with the device's content, one Record added per index from 0 to
    ''' NMaxRecords-1. The table's fill flags are read first so that empty slots can be skipped.
    ''' Returns False after a timeout has been reported; the remaining indexes are then filled with
    ''' "NULL" and the baud rate is restored.
    ''' </summary>
    Public Function Read(ByVal Serial As SerialPort) As Boolean
        Dim indexrec As Integer = 0
        Dim rec As Record = New Record
        mStop = False
        Records.DeleteAll()
        MMain.CommunicationFlag = True
        Dim Scale As Scale = New Scale(IDScale, Nothing)
        Dim highbaudrate As Boolean = False
        Dim DefaultBaudRate As Integer
        DefaultBaudRate = Serial.Port232.BaudRate
        ' Returns whether a high baud rate was set; DefaultBaudRate keeps the original so it can
        ' be restored on every exit path.
        highbaudrate = Scale.SetHighBaudRate(Serial)
        Dim codepage As Integer = Scale.GetCodePage()
        Dim arrrf As New Generic.List(Of Boolean)
        '' optimize the time the timeout wait if an empty record is found
        '' so, first read the RF field of the table, 128 records at a time, to see what records
        '' are filled
        Dim nextrec As Integer = 0
        ' Fill flags are requested in blocks of at most 128 records; with NMaxRecords 300 the
        ' blocks are 128, 128 and 44.
        Do While nextrec < NMaxRecords
            Dim nrecs As Integer
            If NMaxRecords - nextrec < 128 Then
                nrecs = NMaxRecords - nextrec
            Else
                nrecs = 128
            End If
            ' read the RF field on the table to find the records that are valid
            Dim trec As New Dallaza.Instruments.CommCommandFrec(Serial, Index, nextrec, nrecs)
            ' The command is started with 1000 and polled every 10 ms until Done.
            trec.Start(1000)
            Do While Not trec.Done
                Thread.Sleep(10)
            Loop
            ' Any non-zero exception number drops all flags, so every record is then read from the
            ' device.
            If trec.LastException.Number = 0 Then
                For j As Integer = 0 To nrecs - 1
                    If trec.IsRecordFilled(nextrec + j) Then
                        arrrf.Add(True)
                    Else
                        arrrf.Add(False)
                    End If
                Next
            Else
                arrrf = Nothing
                Exit Do
            End If
            nextrec += nrecs
        Loop
        ' Starting in the year 2000 guarantees that the first elapsed-time check exceeds 1500 ms.
        Dim dt As DateTime = New DateTime(2000, 1, 1)
        For indexrec = 0 To NMaxRecords - 1
            ' One Record object is reused for every index; Records.Add receives its fields as
            ' separate arguments.
            rec.Index = indexrec
            Dim netries As Integer = 1
            ' A record gets up to four attempts. If a high baud rate is in use, the rate is set
            ' again and four more attempts follow before the timeout is reported.
            Dim ntriesnoanswer As Integer = 3
            Dim retry As Boolean = False
            Do
                ' After StopRxTx each remaining index is still added as "NULL", so the collection
                ' keeps one entry per index.
                If mStop Then
                    Records.Add(rec.IDDatabase, rec.IDArchive, rec.Index, "NULL", 0, True)
                    retry = False
                    Exit Do
                Else
                    ' whether the record isn't filled on the device it isn't important to wait
                    ' the timeout: the record is set to NULL, unless 1.5 seconds are passed
                    ' since the last read
                    If Not arrrf Is Nothing AndAlso indexrec < arrrf.Count AndAlso Not arrrf(indexrec) Then
                        Dim dt1 As DateTime = DateTime.Now
                        Dim elaptime As TimeSpan = dt1.Subtract(dt)
                        If elaptime.TotalMilliseconds > 1500 Then
                            ' proceed the read of the records
                        Else
                            GoTo endnextrec
                        End If
                    End If
                    ' Marks the time of the last real device request, which the skip test above
                    ' measures against.
                    dt = DateTime.Now
                    If rec.Read(Index, Serial, codepage) Then
                        Records.Add(rec.IDDatabase, rec.IDArchive, rec.Index, rec.Value, 0, True)
                        ' The total is NMaxRecords - 1, so the last index equals the total.
                        RaiseEvent OnProgress(indexrec, NMaxRecords - 1)
                        retry = False
                        If Serial.Port232.Port = 0 Then  ' if TCP or USB
                            Thread.Sleep(10)
                        End If
                    Else
                        If ntriesnoanswer > 0 Then
                            ntriesnoanswer -= 1
                            retry = True
                        Else
                            If netries > 0 Then
                                netries -= 1
                                If highbaudrate Then
                                    highbaudrate = Scale.SetHighBaudRate(Serial)
                                    retry = True
                                    ntriesnoanswer = 3
                                Else
                                    MessageBox.Show(FMain.Dictionary.GetText("TXT_DB_TIMEOUT", DTXT_DB_TIMEOUT) _
                                                    , FMain.Dictionary.GetText("TXT_DB_READ", DTXT_DB_READ) _
                                                    , MessageBoxButtons.OK, MessageBoxIcon.Error)
                                    ' Fills every index from the failing one to the end with
                                    ' "NULL" before returning.
                                    Dim irdefault As Integer
                                    For irdefault = indexrec To NMaxRecords - 1
                                        Records.Add(rec.IDDatabase, rec.IDArchive, irdefault, "NULL", 0, True)
                                    Next
                                    If highbaudrate AndAlso Serial.Port232.BaudRate <> DefaultBaudRate Then
                                        Serial.SetBaudRate(DefaultBaudRate)
                                    End If
                                    MMain.CommunicationFlag = False
                                    Return False
                                End If
                            Else
                                MessageBox.Show(FMain.Dictionary.GetText("TXT_DB_TIMEOUT", DTXT_DB_TIMEOUT) _
                                          , FMain.Dictionary.GetText("TXT_DB_READ", DTXT_DB_READ) _
                                          , MessageBoxButtons.OK, MessageBoxIcon.Error)
                                Dim irdefault As Integer
                                For irdefault = indexrec To NMaxRecords - 1
                                    Records.Add(rec.IDDatabase, rec.IDArchive, irdefault, "NULL", 0, True)
                                Next
                                If highbaudrate AndAlso Serial.Port232.BaudRate <> DefaultBaudRate Then
                                    Serial.SetBaudRate(DefaultBaudRate)
                                End If
                                MMain.CommunicationFlag = False
                                Return False
                            End If
                        End If
                    End If
                    ' Jumps back to the Loop While test: retry True repeats the same index, False
                    ' moves to the next one; the labeled block below is reached only through the
                    ' GoTo.
                    Continue Do
' Stores the skipped record as NULL and clears retry, so the loop moves to the next
' index.
endnextrec:         Records.Add(rec.IDDatabase, rec.IDArchive, rec.Index, "NULL", 0, True)
                    RaiseEvent OnProgress(indexrec, NMaxRecords - 1)
                    retry = False
                End If
            Loop While retry
        Next
        ' return to the default BaudRate
        If highbaudrate AndAlso Serial.Port232.BaudRate <> DefaultBaudRate Then
            Serial.SetBaudRate(DefaultBaudRate)
        End If
        MMain.CommunicationFlag = False
        ' The result is whether Records holds any entry after the loop.
        Return Records.Count > 0
    End Function


    ''' <summary>
    ''' Writes every record, or only those in whowrite (matched with Contains), using the scale's
    ''' code page. Returns False when a write finally fails. A stop through StopRxTx leaves the
    ''' result True, so callers can check Stopped to tell the two apart.
    ''' </summary>
    Public Function Write(ByVal Serial As SerialPort, Optional ByVal whowrite As ArrayList = Nothing, _
                          Optional ByVal broadcast As Boolean = False) As Boolean
        Dim indexrec As Integer = 0
        Dim nrecords As Integer
        Dim result As Boolean = True
        Dim rec As Record
        mStop = False
        MMain.CommunicationFlag = True
        Dim Scale As Scale = New Scale(IDScale, Nothing)
        Dim highbaudrate As Boolean = False
        Dim DefaultBaudRate As Integer
        DefaultBaudRate = Serial.Port232.BaudRate
        highbaudrate = Scale.SetHighBaudRate(Serial)
        Dim codepage As Integer = Scale.GetCodePage()
        If whowrite Is Nothing Then
            ' The progress total is the number of records to write minus one, so the last index
            ' equals the total.
            nrecords = Records.Count - 1
        Else
            nrecords = whowrite.Count - 1
        End If
        For Each rec In Records
            If whowrite Is Nothing OrElse whowrite.Contains(rec) Then
                Dim netries As Integer = 1
                Dim ntriesnoanswer As Integer = 3
                Dim retry As Boolean = False
                Do
                    If mStop Then Exit For
                    ' In broadcast mode a write counts as done even without an answer, so
                    ' broadcast writes are never retried.
                    If rec.Write(Index, Serial, codepage, broadcast) OrElse broadcast Then

                        RaiseEvent OnProgress(indexrec, nrecords)
                        retry = False
                        If Serial.Port = 0 Then  ' if TCP or USB
                            Thread.Sleep(10)
                        End If
                    Else
                        If ntriesnoanswer > 0 Then
                            ntriesnoanswer -= 1
                            retry = True
                        Else
                            If netries > 0 Then
                                netries -= 1
                                ' Before the second round of four attempts the default rate is
                                ' restored and the high rate is requested again.
                                If highbaudrate Then
                                    Serial.SetBaudRate(DefaultBaudRate)
                                    highbaudrate = Scale.SetHighBaudRate(Serial)
                                    retry = True
                                    ntriesnoanswer = 3
                                Else
                                    result = False
                                    MessageBox.Show(FMain.Dictionary.GetText("TXT_DB_TIMEOUT", DTXT_DB_TIMEOUT) _
                                                    , FMain.Dictionary.GetText("TXT_DB_WRITE", DTXT_DB_WRITE) _
                                                    , MessageBoxButtons.OK, MessageBoxIcon.Error)
                                    Exit For
                                End If
                            Else
                                result = False
                                ' When rec.LastExeption equals &H3 the not-allowed text is shown
                                ' instead of the timeout text; both end the loop.
                                If rec.LastExeption = &H3 Then
                                    MessageBox.Show(FMain.Dictionary.GetText("TXT_DB_NOTALLOWED", DTXT_DB_NOTALLOWED) _
                                                    , FMain.Dictionary.GetText("TXT_DB_WRITE", DTXT_DB_WRITE) _
                                                    , MessageBoxButtons.OK, MessageBoxIcon.Error)
                                    Exit For
                                Else
                                    MessageBox.Show(FMain.Dictionary.GetText("TXT_DB_TIMEOUT", DTXT_DB_TIMEOUT) _
                                              , FMain.Dictionary.GetText("TXT_DB_WRITE", DTXT_DB_WRITE) _
                                              , MessageBoxButtons.OK, MessageBoxIcon.Error)
                                    Exit For
                                End If
                            End If
                        End If
                    End If
                Loop While retry
                ' Counts only the records actually written, so the index stays within nrecords.
                indexrec += 1
            End If
        Next
        ' return to the default BaudRate
        If highbaudrate AndAlso Serial.Port232.BaudRate <> DefaultBaudRate Then
            Serial.SetBaudRate(DefaultBaudRate)
        End If
        MMain.CommunicationFlag = False

        Return result
    End Function
    ''' <summary>
    ''' Progress from Records.Save reaches listeners through Records_OnProgress; during ImportTable
    ''' that is the SAVE_PHASE half of the bar.
    ''' </summary>
    Public Overrides Function Save() As Boolean
        Return Records.Save()
    End Function

    Public Property Parent() As Tables
        Get
            Return m_Parent
        End Get
        Set(ByVal Value As Tables)
            m_Parent = Value
        End Set
    End Property

    Public Overrides ReadOnly Property Node() As System.Windows.Forms.TreeNode
        Get
            Dim ret As New TreeNode(Name)
            With ret
                .Tag = Me
                .ImageIndex = 10
                .SelectedImageIndex = 10
            End With
            Return ret
        End Get
    End Property

    ''' <summary>
    ''' Returns the Records collection, creating it on first use.
    ''' </summary>
    Public Overrides ReadOnly Property Items() As System.Collections.CollectionBase
        Get
            Return Records
        End Get
    End Property
    Public Overrides ReadOnly Property CanDelete() As Boolean
        Get
            Return False
        End Get
    End Property

    Public Overrides ReadOnly Property CanSave() As Boolean
        Get
            Return False
        End Get
    End Property

    Public Overrides ReadOnly Property CanAdd() As Boolean
        Get
            Return False
        End Get
    End Property

    Public Overrides ReadOnly Property IsUpdatable() As Boolean
        Get
            Return True
        End Get
    End Property

    Private Sub Records_OnProgress(ByVal Index As Integer, ByVal RecordCount As Integer) Handles m_Records.OnProgress
        RaiseEvent OnProgress(Index, RecordCount)
    End Sub
    ''' <summary>
    ''' Takes effect only between records; the record currently being read or written still
    ''' finishes.
    ''' </summary>
    Public Sub StopRxTx()
        mStop = True
    End Sub
    Public ReadOnly Property Stopped() As Boolean
        Get
            Return mStop
        End Get
    End Property

    ' return the quantity of orphan records and fill in the array orphaned with the indexes of the
    ' orphan records; this array can be used to remove the orphaned records
    Public Shared Function Orphans(ByVal database As Integer, ByVal idscale As Integer, ByVal tbl As Table, Optional ByVal referencedrecords() As Integer = Nothing) As Integer
        Dim tbls As Tables = New Tables(database, idscale)
        Dim referencedfield(tbl.Records.Count - 1) As Integer
        ' for all table found fillin the array referencedfield with the references found
        For idx As Integer = 0 To tbls.Count - 1
            ' not the same table
            If idx = tbl.Index Then Continue For
            Dim fieldsindex As Integer = 0
            For Each field As FieldStructure In tbls.Item(idx).Fields
                If field.ForeignTable = tbl.Index Then
                    FillInReferenced(referencedfield, tbls.Item(idx), fieldsindex)
                    ' Only the first field pointing to tbl is counted for each table.
                    Exit For
                End If
                fieldsindex += 1
            Next
        Next
        ' count the referencedfield that are 0 (orphans); if referencedrecords is not nothing, 
        ' copy in it referencedfield
        Dim norphans As Integer = 0
        For idx As Integer = 0 To referencedfield.Length - 1
            If referencedfield(idx) = 0 AndAlso tbl.Records.Item(idx).Value <> "NULL" Then
                norphans = norphans + 1
            End If
        Next
        If Not referencedrecords Is Nothing AndAlso referencedrecords.Length = referencedfield.Length Then
            For idx As Integer = 0 To referencedrecords.Length - 1
                referencedrecords(idx) = referencedfield(idx)
            Next
        End If
        Return norphans
    End Function
    ' dall'array dei records di una tabella si trovano le referenze degli indexes contenuti
    ' nella tabella tbl, si incrementa di 1 referencedfield(i) per ogni referenza all'archivio i-esimo.
    Private Shared Sub FillInReferenced(ByVal referencedfield() As Integer, ByVal tbl As Table, ByVal fkindex As Integer)
        For Each rec As Record In tbl.Items
            If rec.Value = "NULL" Then Continue For
            Dim arrstr As String() = rec.Value.Split(";")
            If fkindex < arrstr.Length Then
                Dim str1 As String = arrstr(fkindex)
                Dim number As Integer = 0
                If str1.Length Mod 4 = 0 Then
                    number = str1.Length \ 4
                ElseIf Integer.Parse(str1) >= 0 Then
                    number = 1
                End If
                For i As Integer = 0 To number - 1
                    Dim sz As String = str1
                    If str1.Length Mod 4 = 0 Then
                        sz = str1.Substring(4 * i, 4)
                    End If
                    Dim idx As Integer = Integer.Parse(sz)
                    referencedfield(idx) += 1
                Next
            End If
        Next
    End Sub

#Region "dictionary window send or receive entry"
    ''' <summary>
    ''' send the records contained in itemstosend to the device through the table window
    ''' </summary>
    Public Overrides Function SendItem(ByVal itemstosend As System.Collections.ArrayList, Optional ByVal broadcast As Boolean = False) As Boolean
        Dim fm As FTable = New FTable(Me.IDScale)
        If fm.Send(Me, itemstosend, broadcast) Then
            Return True
        End If
        Return False
    End Function

    ''' <summary>
    ''' Delegates to FTable.Receive for this table and returns its result.
    ''' </summary>
    Public Overrides Function ReceiveItem(ByVal itemstoreceive As System.Collections.ArrayList) As Boolean
        Dim fm As FTable = New FTable(Me.IDScale)
        If fm.Receive(Me, itemstoreceive) Then
            Return True
        End If
        Return False
    End Function
#End Region
    ''' <summary>
    ''' Returns the file heading to look up for each table field, in field order. If every table
    ''' heading appears in the file, the table headings are returned as they are. Otherwise
    ''' FArcsCompare lets the user link fields to file columns. Nothing means no headings, no
    ''' fields, or a cancelled mapping.
    ''' </summary>
    Public Function SearchHeadings(ByVal filename As String) As String()
        Dim search_headings() As String = Nothing
        Dim filestr() As String = GetCsvHeadings(filename)
        If filestr IsNot Nothing Then
            For i As Integer = 0 To filestr.Length - 1
                filestr(i) = filestr(i).ToUpper(System.Globalization.CultureInfo.InvariantCulture).Trim
            Next
        End If
        Dim headings() As String = GetTableHeadings()
        ' This also covers a heading line that GetCsvHeadings could not read.
        If filestr Is Nothing OrElse filestr.Length = 0 Then
            Return Nothing
        End If
        If headings Is Nothing OrElse headings.Length = 0 Then
            Return Nothing
        End If
        Dim ok As Boolean = True
        For i As Integer = 0 To headings.Length - 1
            Dim trovato As Boolean = False
            For j As Integer = 0 To filestr.Length - 1
                If filestr(j) = headings(i) Then
                    trovato = True
                    Exit For
                End If
            Next
            If Not trovato Then
                ok = False
                Exit For
            End If
        Next
        If Not ok Then
            MessageBox.Show(FMain.Dictionary.GetText("TXT_DIFFERENT_FIELDS", DTXT_DIFFERENT_FIELDS), Product.ProductName, MessageBoxButtons.OK, MessageBoxIcon.Information)
            Dim ft As New FArcsCompare(Name, headings, filestr, True)
            ft.ShowDialog()
            If ft.Ok Then
                Dim link() As Integer = ft.Links
                If link Is Nothing Then
                    Return Nothing
                Else
                    ReDim search_headings(headings.Length - 1)
                    For i As Integer = 0 To headings.Length - 1
                        ' An unlinked field keeps its own name, which then matches no file column,
                        ' so ImportCsv stores an empty value for it.
                        If link(i) < 0 Then
                            search_headings(i) = headings(i)
                        Else
                            search_headings(i) = filestr(link(i))
                        End If
                    Next
                End If
            Else
                Return Nothing
            End If
        Else
            search_headings = headings
        End If
        Return search_headings
    End Function
    ''' <summary>
    ''' Swaps the two records' values, saves both and updates the customer date; with equal indexes
    ''' the value stays the same and is saved twice.
    ''' </summary>
    Public Sub ExchangeRecords(ByVal idx1 As Integer, ByVal idx2 As Integer)

        Dim rec1 As Record = Records.Item(idx1)
        Dim rec2 As Record = Records.Item(idx2)
        Dim s1 As String = rec1.Value
        rec1.Value = rec2.Value
        rec2.Value = s1
        rec1.Save()
        rec2.Save()
        UpdateCustomerDate()

    End Sub
End Class
