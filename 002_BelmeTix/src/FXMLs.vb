''' <summary>
''' Lets the user browse a folder of XML setup files, grade each one against a set of structural
''' rules, and edit, rename, back up and save the selected file. LoadXMLs fills the file list
''' through CheckXmlFile, which loads each file and grades it with XmlVersOk. Selecting a row makes
''' ViewSections reload that file into mXmlDoc and mXmlVers, the shared in-memory document that the
''' edit handlers change and btnSave_Click writes back. ViewElements and ViewMacros render the
''' selected section's contents. btnGetInfo_Click queries a connected scale and reads its archive
''' structure through a command it polls until done, whose event handler parses the received text;
''' it then builds a fresh document that merges that data with the existing file's sections. Edits
''' set mXmlModified and enable Save, and reloading from disk clears both.
''' </summary>
Public Class FXMLs
    Inherits Dallaza.FormSimpleDialog

    ''' <summary>
    ''' Result of XmlVersOk. The file list encodes it as ImageIndex 0 for OK, 1 for WRONG and 2 for
    ''' WARNING, which differs from the enum's own numeric values, and ViewSections and
    ''' btnCheck_Click map the index back.
    ''' </summary>
    Public Enum XML_STATUS As Integer
        XML_STATUS_WRONG
        XML_STATUS_WARNING
        XML_STATUS_OK
    End Enum

    ''' <summary>
    ''' Column positions of a file-list row. SubItems(0) is the row text (the file name), and
    ''' CheckXmlFile adds xmlver, VERS ver, reason and encoding in this order, so these values index
    ''' SubItems directly.
    ''' </summary>
    Public Enum XML_SUBITEMS As Integer
        XML_SUBITEM_NAME
        XML_SUBITEM_XMLVER
        XML_SUBITEM_VERS
        XML_SUBITEM_WHYNOT
        XML_SUBITEM_ENCODING
    End Enum

    ''' <summary>
    ''' Document of the selected file. ViewSections reloads it from disk and btnGetInfo_Click
    ''' rebuilds it; the edit handlers change it in place and btnSave_Click writes it.
    ''' </summary>
    Private mXmlDoc As System.Xml.XmlDocument
    ''' <summary>
    ''' The VERS element, taken as the last child of the document's last top-level node. Its
    ''' non-comment children are the ENV sections, each identified by its name attribute. Addsection
    ''' replaces it with a new node, so it must be reassigned whenever VERS is rebuilt.
    ''' </summary>
    Private mXmlVers As System.Xml.XmlElement
    ''' <summary>
    ''' Program started by btnEdit_Click with the quoted file path as its argument; an empty string
    ''' disables editing.
    ''' </summary>
    Private mShellEditor As String
    ''' <summary>
    ''' Encoding detected when the file was last loaded, reused by btnSave_Click when the encoding
    ''' combo says Do not change.
    ''' </summary>
    Private mEncoding As System.Text.Encoding
    ''' <summary>
    ''' Set by every edit; btnSave_Click writes only while it is True, and loading a file clears it.
    ''' </summary>
    Private mXmlModified As Boolean = False
    ''' <summary>
    ''' Status painted by picXmlOk_Paint; mValid stays False until a first grading, so nothing is
    ''' painted before then.
    ''' </summary>
    Private mXmlOk As XML_STATUS
    Private mValid As Boolean = False
    ''' <summary>
    ''' Archive-structure command of btnGetInfo_Click; WithEvents lets cTemp_CompileArchives handle
    ''' the data it receives.
    ''' </summary>
    Private WithEvents cTemp As Dallaza.Instruments.CommCommandReadArchivesStructure
    ''' <summary>
    ''' Language ID read from the scale. It picks the code page for decoding the archive structure
    ''' and supplies the suffix of the generated ver attribute and the LANGUAGES list.
    ''' </summary>
    Private mScaleLanguageID As String


    ''' <summary>
    ''' Archive structure parsed by cTemp_CompileArchives, then replaced in btnGetInfo_Click by a
    ''' copy whose NAME texts are wrapped in LANGUAGE elements.
    ''' </summary>
    Private mXmlArcsDocument As System.Xml.XmlDocument
    ''' <summary>
    ''' True only after the received structure passed its checksum and parsed as XML; it is cleared
    ''' before each read.
    ''' </summary>
    Private mXmlArcsValid As Boolean
    ''' <summary>
    ''' Language name typed by the user for old archive names that carry no language attribute. It
    ''' is asked once per merge and cleared before each merge.
    ''' </summary>
    Private mArcUnknownLanguage As String

    ''' <summary>
    ''' Index of the next NAME to pair during RecursiveArchiveFusion. NAMEs of the old and new
    ''' archive are paired by their position in document order.
    ''' </summary>
    Private last_name_index As Integer = 0
    ''' <summary>
    ''' Running count of NAME elements passed by RecursiveNameSearch. It is a field so the count
    ''' survives recursion, and it is reset before each search.
    ''' </summary>
    Private found_names As Integer = 0

    ''' <summary>
    ''' Fallback texts for the dictionary lookups in btnGetInfo_Click when reading the scale version
    ''' fails.
    ''' </summary>
    Const DTXT_PRN_CONFAILED As String = "Connection Failed!"
    Const DTXT_COMMUNICATION_ERROR As String = "COMMUNICATION ERROR"

    ''' <summary>
    ''' Fixed inner XML of the SET element in a document built by btnGetInfo_Click. It has no XMLVER
    ''' child, so the first save proposes version 1.00 and SetXmlVer inserts XMLVER at the front of
    ''' SET.
    ''' </summary>
    Const XML_SET_ELEM As String = "<note>Le varianti signed/unsigned non modificano la dimensione del tipo</note>" & _
                                    "<bit>:1</bit><char>1</char><byte>1</byte><int>2</int><long>4</long>" & _
                                    "<long_long>8</long_long><float>4</float><double>8</double>"

    'Common data
    Dim KNOWN_ELEMENTS() As String = New String() {"RELF", "LANGUAGES", "ARCHIVE", "PRINT", "SETUP", "MOTOROLA", "HEAD", "MACRO", "OIML"}
    ''' <summary>
    ''' Section names offered as defaults when adding a section; they are lowercase like the name
    ''' attributes btnGetInfo_Click writes.
    ''' </summary>
    Dim KNOWN_SECTIONS() As String = New String() {"version", "archive", "printmacros", "setup", "ram"}
    ''' <summary>
    ''' Hardware IDs offered for a new RELF. Only the first two characters of the chosen entry go
    ''' into the value, e.g. 05 from the third entry.
    ''' </summary>
    Dim KNOWN_HW_ID() As String = New String() {"01 (Kd)", "02 (DFW)", "05 (TR)", "08 (DFWEX)", "09 (DGT,DGTQ.DG60)"}

    'Constructor
    Public Sub New(ByVal shell_editor As String)
        ' This call is required by the Windows Form Designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.
        mShellEditor = shell_editor
    End Sub

    ''' <summary>
    ''' Fills the combos before LoadXMLs so that selecting the first file can reset the encoding
    ''' combo. The inherited OK button is hidden and Cancel is relabelled Exit, leaving btnSave as
    ''' the only way to write changes.
    ''' </summary>
    Private Sub FXMLs_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        ' Default folder is the Setups subfolder of the program's folder, the same folder
        ' btnGetInfo_Click uses for new files.
        Dim def_loc As String = Application.StartupPath & "\Setups"
        txtXMLsLocation.Text = def_loc
        Me.cmdOk.Visible = False
        Me.cmdCancel.Text = "Exit"

        LoadKnownSections()
        LoadKnownElements()
        LoadRelf()
        LoadEncodings()
        ' Must run last: it reads txtXMLsLocation and lists the files, and its final reset of
        ' mXmlModified undoes the flag that LoadEncodings raised when it selected the first
        ' encoding.
        LoadXMLs()
    End Sub

    ''' <summary>
    ''' The dropdown is twice the combo's width; index 0 is preselected so the combo starts with a
    ''' usable default name.
    ''' </summary>
    Private Sub LoadKnownSections()
        Dim width As Integer
        Dim sec As String
        width = Me.cboSections.Width
        cboSections.DropDownWidth = 2 * width
        For Each sec In KNOWN_SECTIONS
            cboSections.Items.Add(sec)
        Next
        cboSections.SelectedIndex = 0
    End Sub

    Private Sub LoadKnownElements()
        Dim el As String
        For Each el In KNOWN_ELEMENTS
            cboElements.Items.Add(el)
        Next
        cboElements.SelectedIndex = 0
    End Sub

    ''' <summary>
    ''' Fills the hardware-ID combo used when building a RELF value in btnAddElement_Click.
    ''' </summary>
    Private Sub LoadRelf()

        For Each cbid As String In KNOWN_HW_ID
            cboHwID.Items.Add(cbid)
        Next
        cboHwID.SelectedIndex = 0
    End Sub

    ''' <summary>
    ''' Index 0 means keep the encoding found on load. btnSave_Click matches the other two entries
    ''' by their uppercased text, so renaming them changes save behaviour.
    ''' </summary>
    Private Sub LoadEncodings()
        cboEncoding.Items.Add("Do not change")
        cboEncoding.Items.Add("UTF-8")
        cboEncoding.Items.Add("Unicode")

        ' Setting the index raises cboEncoding_SelectedIndexChanged, which marks the document
        ' modified; LoadXMLs clears that flag afterwards.
        cboEncoding.SelectedIndex = 0
    End Sub

    ''' <summary>
    ''' The dialog starts from the program folder rather than the current location; a cancelled
    ''' dialog leaves the list unchanged.
    ''' </summary>
    Private Sub btnBrowse_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnBrowse.Click

        dlgFolder.Description = "Select XMLs' folder location"
        dlgFolder.SelectedPath = Application.StartupPath
        If dlgFolder.ShowDialog() = Windows.Forms.DialogResult.OK Then
            Me.txtXMLsLocation.Text = dlgFolder.SelectedPath

            ' Reloading the list also reloads the first file, discarding any unsaved edits.
            LoadXMLs()
        End If

    End Sub

    ''' <summary>
    ''' Rebuilds the file list from the folder named in txtXMLsLocation, one CheckXmlFile row per
    ''' XML file, then opens the first one. Dir returns one match per call until it returns an empty
    ''' string.
    ''' </summary>
    Private Sub LoadXMLs()
        Dim xml As String
        Dim lvio As System.Windows.Forms.ListViewItem
        Dim complete_xml_location As String

        Me.lstXMLs.Items.Clear()
        ' Dir with a pattern starts the enumeration; the parameterless Dir further down returns
        ' the next match.
        xml = Dir(txtXMLsLocation.Text & "\*.xml")
        While xml <> ""
            ' Keeps only names that really end in .xml, compared case-insensitively, whatever the
            ' wildcard matched.
            If xml.ToUpper(System.Globalization.CultureInfo.InvariantCulture).EndsWith(".XML") Then
                complete_xml_location = txtXMLsLocation.Text & "\" & xml

                lvio = CheckXmlFile(xml, complete_xml_location)
                lstXMLs.Items.Add(lvio)
            End If


            xml = Dir()
        End While

        ' An empty folder leaves the section and element lists as they were.
        If lstXMLs.Items.Count > 0 Then
            Me.lstXMLs.Items(0).Selected = True
            ViewSections()
        End If

        ' Clears the modified flag raised during loading, so a freshly listed folder starts with
        ' Save disabled.
        mXmlModified = False
        Me.btnSave.Enabled = False

    End Sub

    ''' <summary>
    ''' Loads a file into its own throwaway document and returns a list row with cells in
    ''' XML_SUBITEMS order. ImageIndex 4 marks a missing file, 1 a parse error or missing VERS, and
    ''' otherwise the XmlVersOk result maps to 0, 1 or 2. The loaded document is not kept;
    ''' ViewSections loads the file again into mXmlDoc.
    ''' </summary>
    Private Function CheckXmlFile(ByVal fname As String, ByVal xmlfile As String) As System.Windows.Forms.ListViewItem
        Dim xml As System.Xml.XmlDocument
        Dim valid As Boolean
        Dim version As String
        Dim error_reason As String = ""
        Dim encoding As String
        Dim xmlver As String = ""

        version = ""
        encoding = ""

        xml = New System.Xml.XmlDocument()
        ' With no resolver, external DTDs and entities are not fetched while loading.
        xml.XmlResolver = Nothing
        valid = True
        ' A missing file still gets five cells like any other row, so later code indexing SubItems
        ' stays in range.
        If Not System.IO.File.Exists(xmlfile) Then
            Dim missing_item As New System.Windows.Forms.ListViewItem
            missing_item.Text = fname
            missing_item.ImageIndex = 4
            missing_item.SubItems.Add("")
            missing_item.SubItems.Add("")
            missing_item.SubItems.Add("The file does not exist")
            missing_item.SubItems.Add("")
            Return missing_item
        End If

        ' Passing True makes the reader detect the encoding from a byte-order mark;
        ' CurrentEncoding, read after Load, reports the result.
        Dim sr As System.IO.StreamReader = New System.IO.StreamReader(xmlfile, True)

        Try
            ' A parse error is captured as the reason text instead of propagating, so one bad file
            ' does not stop the listing.
            xml.Load(sr)
        Catch ex As Exception
            valid = False
            error_reason = ex.Message
        End Try

        Dim xmlvers As System.Xml.XmlNode = Nothing
        Dim item As New System.Windows.Forms.ListViewItem
        If valid Then
            ' VERS is looked for only as the last child of the document's last top-level node;
            ' anywhere else the file reports a missing VERS.
            xmlvers = xml.LastChild.LastChild

            If xmlvers.Name.ToUpper(System.Globalization.CultureInfo.InvariantCulture) = "VERS" Then
                version = xmlvers.Attributes("ver").Value
            End If

            ' BodyName gives names such as UTF-8; the encoding cell is filled only for files that
            ' parsed.
            encoding = sr.CurrentEncoding.BodyName.ToUpper(System.Globalization.CultureInfo.InvariantCulture)

            item.Text = fname
            xmlver = GetXmlVer(xml)
            item.SubItems.Add(xmlver)
            item.SubItems.Add(version)
        Else
            item.Text = fname
            item.SubItems.Add("")
            item.SubItems.Add("")
        End If

        ' Only a non-empty ver is graded; an empty one falls to the branch below with ImageIndex 1
        ' and a missing-VERS or parse-error reason.
        If version <> "" Then
            Dim whynot As String = ""
            ' XmlVersOk writes a reason into whynot only for WRONG or WARNING, so OK rows get an
            ' empty reason cell.
            Dim xml_ok As XML_STATUS = XmlVersOk(fname, xmlvers, whynot)
            If xml_ok = XML_STATUS.XML_STATUS_OK Then
                item.ImageIndex = 0
                item.SubItems.Add("")
            ElseIf xml_ok = XML_STATUS.XML_STATUS_WRONG Then
                item.ImageIndex = 1
                item.SubItems.Add(whynot)
            Else
                item.ImageIndex = 2
                item.SubItems.Add(whynot)
            End If
        Else
            item.ImageIndex = 1
            If valid Then
                item.SubItems.Add("Missing <VERS> tag")
            Else
                item.SubItems.Add("Non valid XML file: " & error_reason)
            End If
        End If

        ' Encoding is the last cell, at index XML_SUBITEM_ENCODING.
        item.SubItems.Add(encoding)

        sr.Close()
        Return item


    End Function

    ''' <summary>
    ''' Grades the in-memory document rather than the file on disk, so btnCheck_Click can show the
    ''' effect of unsaved edits. The row text stays empty, yet the reason still lands at SubItems(3)
    ''' because SubItems(0) exists from the start. The file name for the name check comes from the
    ''' selected list row, which must exist.
    ''' </summary>
    Private Function CheckLoadedXml() As System.Windows.Forms.ListViewItem
        Dim version As String = ""
        Dim xmlver As String
        Dim item As New System.Windows.Forms.ListViewItem

        ' Reads mXmlVers as loaded or rebuilt, so a ver attribute changed by
        ' btnChangeVersion_Click is checked here without reloading.
        If mXmlVers.Name.ToUpper(System.Globalization.CultureInfo.InvariantCulture) = "VERS" Then
            version = mXmlVers.Attributes("ver").Value
        End If

        xmlver = GetXmlVer(mXmlDoc)
        item.SubItems.Add(xmlver)
        item.SubItems.Add(version)

        If version <> "" Then
            Dim whynot As String = ""
            Dim xml_ok As XML_STATUS = XmlVersOk(Me.lstXMLs.SelectedItems(0).Text, mXmlVers, whynot)
            If xml_ok = XML_STATUS.XML_STATUS_OK Then
                item.ImageIndex = 0
                item.SubItems.Add("")
            ElseIf xml_ok = XML_STATUS.XML_STATUS_WRONG Then
                item.ImageIndex = 1
                item.SubItems.Add(whynot)
            Else
                item.ImageIndex = 2
                item.SubItems.Add(whynot)
            End If
        Else
            item.ImageIndex = 1
            item.SubItems.Add("Missing <VERS> tag")
        End If

        Return item

    End Function

    ''' <summary>
    ''' Re-grades the selected file from disk to set the status indicator, then loads it into
    ''' mXmlDoc and lists its sections. The rest of the form edits this document, so calling
    ''' ViewSections discards unsaved changes. With no selected row it does nothing.
    ''' </summary>
    Private Sub ViewSections()

        If Me.lstXMLs.SelectedItems.Count > 0 Then
            Dim sec As Xml.XmlNode
            Dim xmlfile As String
            Dim stream_reader As System.IO.StreamReader
            Dim item As System.Windows.Forms.ListViewItem

            xmlfile = txtXMLsLocation.Text & "\" & lstXMLs.SelectedItems(0).Text
            ' A row may name a file deleted after listing; both lists are cleared and mXmlDoc
            ' keeps its previous content.
            If Not System.IO.File.Exists(xmlfile) Then
                lstSections.Items.Clear()
                lstElements.Items.Clear()
                Return
            End If

            item = CheckXmlFile(lstXMLs.SelectedItems(0).Text, xmlfile)

            ' Maps the row's image index back to a status: 0 is OK, 1 is WRONG, and anything else
            ' is treated as WARNING.
            If item.ImageIndex = 0 Then
                mXmlOk = XML_STATUS.XML_STATUS_OK
            ElseIf item.ImageIndex = 1 Then
                mXmlOk = XML_STATUS.XML_STATUS_WRONG
            Else
                mXmlOk = XML_STATUS.XML_STATUS_WARNING
            End If
            Me.lblWhynot.Text = item.SubItems(XML_SUBITEMS.XML_SUBITEM_WHYNOT).Text
            Me.mValid = True
            ' Invalidate makes picXmlOk_Paint redraw the colour box for the new status.
            Me.picXmlOk.Invalidate()

            ' A second reader is opened because CheckXmlFile closed its own; this one also yields
            ' mEncoding.
            stream_reader = New System.IO.StreamReader(xmlfile, True)

            mXmlDoc = New System.Xml.XmlDocument
            mXmlDoc.XmlResolver = Nothing
            Me.lstSections.Items.Clear()

            ' If the file does not parse, the reader is closed and the sections list stays empty.
            Try
                Me.mXmlDoc.Load(stream_reader)
            Catch ex As Exception
                stream_reader.Close()
                Return
            End Try

            ' Read after Load so the byte-order-mark detection has already run.
            mEncoding = stream_reader.CurrentEncoding

            ' Same last-child rule as CheckXmlFile; when that node is not VERS, no sections are
            ' listed.
            mXmlVers = Me.mXmlDoc.LastChild.LastChild
            If Me.mXmlVers.Name.ToUpper(System.Globalization.CultureInfo.InvariantCulture) = "VERS" Then
                For Each sec In mXmlVers.ChildNodes
                    ' Comments are skipped because they have no name attribute; every other child
                    ' is expected to have one.
                    If Not TypeOf sec Is Xml.XmlComment Then
                        item = New System.Windows.Forms.ListViewItem
                        Me.lstSections.Items.Add(sec.Attributes("name").Value)
                    End If
                Next
            End If

            Me.lstElements.Items.Clear()
            If Me.lstSections.Items.Count > 0 Then
                ' Selecting the first section and calling ViewElements shows its contents
                ' immediately.
                Me.lstSections.Items(0).Selected = True
                ViewElements()
            End If

            stream_reader.Close()


        End If

    End Sub

    ''' <summary>
    ''' Relists sections from the in-memory mXmlVers without touching the disk, so sections added by
    ''' Addsection appear before saving.
    ''' </summary>
    Private Sub ViewLoadedSections()
        Dim sec As System.Xml.XmlNode
        Dim item As System.Windows.Forms.ListViewItem

        Me.lstSections.Items.Clear()

        If Me.mXmlVers.Name.ToUpper(System.Globalization.CultureInfo.InvariantCulture) = "VERS" Then
            For Each sec In mXmlVers.ChildNodes
                If Not TypeOf sec Is Xml.XmlComment Then
                    item = New System.Windows.Forms.ListViewItem
                    Me.lstSections.Items.Add(sec.Attributes("name").Value)
                End If
            Next
        End If

        If Me.lstSections.Items.Count > 0 Then
            Me.lstSections.Items(0).Selected = True
            ViewElements()
        End If

    End Sub

    Private Sub lstXMLs_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles lstXMLs.SelectedIndexChanged
        ' The check guards against a row being selected before LoadEncodings has filled the
        ' combo. Resetting to "Do not change" raises cboEncoding_SelectedIndexChanged, which sets
        ' the modified flag; the flag is cleared again below.
        If Me.cboEncoding.Items.Count > 0 Then
            Me.cboEncoding.SelectedIndex = 0
        End If
        ' ViewSections reloads from disk, so unsaved edits to the previously selected file are
        ' discarded on every selection change.
        ViewSections()
        mXmlModified = False
        Me.btnSave.Enabled = False
    End Sub



    ''' <summary>
    ''' Fills the element list for the selected section from mXmlVers, matching the section by its
    ''' name attribute. Each section type has its own layout: VERSION lists child elements, ARCHIVE
    ''' lists archives and their names per language, PRINTMACROS delegates to ViewMacros, and SETUP
    ''' and RAM show nothing.
    ''' </summary>
    Private Sub ViewElements()
        Dim env As System.Xml.XmlNode
        Dim el As Xml.XmlNode
        Dim sec As String
        Dim lvio As System.Windows.Forms.ListViewItem
        Dim element_name As String
        Dim element_value As String

        Me.lstElements.Items.Clear()
        If Me.lstSections.SelectedItems.Count > 0 Then
            sec = Me.lstSections.SelectedItems(0).Text
            For Each env In Me.mXmlVers.ChildNodes
                If Not TypeOf env Is Xml.XmlComment Then
                    ' Exact, case-sensitive match on the name shown in lstSections; the Select
                    ' below then compares case-insensitively.
                    If env.Attributes("name").Value = sec Then
                        Dim sec_name As String
                        sec_name = env.Attributes("name").Value.ToUpper(System.Globalization.CultureInfo.InvariantCulture)
                        Select Case sec_name
                            ' Each non-comment child becomes a name/value row whose value is its
                            ' inner XML, so nested markup shows as raw text.
                            Case "VERSION"
                                For Each el In env.ChildNodes
                                    If Not TypeOf el Is Xml.XmlComment Then
                                        element_name = el.Name
                                        element_value = el.InnerXml
                                        lvio = New System.Windows.Forms.ListViewItem
                                        lvio.Text = element_name
                                        lvio.SubItems.Add(element_value)
                                        Me.lstElements.Items.Add(lvio)
                                    End If
                                Next
                            Case "ARCHIVE"
                                ' Expects exactly one child named ARCS; any other shape shows no
                                ' rows. Exit For leaves the section loop, which would end here
                                ' anyway.
                                If env.ChildNodes.Count <> 1 OrElse env.ChildNodes(0).Name.ToUpper(System.Globalization.CultureInfo.InvariantCulture) <> "ARCS" Then
                                    Exit For
                                End If
                                Dim sub_el As Xml.XmlNode
                                ' Children of ARCS whose names start with ARC are archives; the
                                ' rest, such as ANUM, become plain name/value rows unless they are
                                ' comments.
                                For Each el In env.LastChild.ChildNodes
                                    If el.Name.ToUpper(System.Globalization.CultureInfo.InvariantCulture).StartsWith("ARC") Then
                                        ' Only the first NAME child of an archive is shown; the
                                        ' Exit For below stops after it.
                                        For Each sub_el In el.ChildNodes
                                            If sub_el.Name.ToUpper(System.Globalization.CultureInfo.InvariantCulture) = "NAME" Then
                                                ' Only an element child passes this test, so plain
                                                ' text or an empty NAME takes the else branch.
                                                If TypeOf sub_el.ChildNodes(0) Is Xml.XmlElement Then
                                                    Dim arc_name As String = el.Name
                                                    Dim lang_element As Xml.XmlNode
                                                    Dim value As String = ""
                                                    Dim first As Boolean = False

                                                    ' One row per LANGUAGE child, shown as its language
                                                    ' attribute, a colon and its text. Example: two
                                                    ' languages give a row carrying the archive name and
                                                    ' a second row with empty text.
                                                    For Each lang_element In sub_el.ChildNodes
                                                        value = lang_element.Attributes("language").Value & ": " & lang_element.InnerXml
                                                        lvio = New System.Windows.Forms.ListViewItem
                                                        If first Then
                                                            lvio.Text = ""
                                                        Else
                                                            lvio.Text = arc_name
                                                        End If
                                                        lvio.SubItems.Add(value)
                                                        Me.lstElements.Items.Add(lvio)
                                                        first = True
                                                    Next
                                                Else
                                                    ' A NAME holding plain text gives a single row with
                                                    ' the archive's element name and the raw NAME
                                                    ' content.
                                                    Dim x_name As String = el.Name
                                                    Dim x_value As String = sub_el.InnerXml
                                                    lvio = New System.Windows.Forms.ListViewItem
                                                    lvio.Text = x_name
                                                    lvio.SubItems.Add(x_value)
                                                    Me.lstElements.Items.Add(lvio)
                                                End If
                                                Exit For
                                            End If

                                        Next
                                    Else
                                        If Not TypeOf el Is Xml.XmlComment Then
                                            lvio = New System.Windows.Forms.ListViewItem
                                            lvio.Text = el.Name()
                                            lvio.SubItems.Add(el.InnerXml)
                                            Me.lstElements.Items.Add(lvio)
                                        End If
                                    End If
                                Next

                            ' Print macros use their own row layout.
                            Case "PRINTMACROS"
                                ViewMacros(env)
                            ' SETUP and RAM sections are matched but produce no rows.
                            Case "SETUP"

                            Case "RAM"
                        End Select
                        ' Only the first section with the selected name is shown.
                        Exit For
                    End If
                End If
            Next
        End If
    End Sub

    ''' <summary>
    ''' Adds one block of rows per MACRO child of the printmacros section: the macro number with its
    ''' first description, then a row with empty text for each further description. Macros whose
    ''' NUMBER is missing, non-numeric or below 300 are not listed.
    ''' </summary>
    Private Sub ViewMacros(ByVal xmlenv As Xml.XmlNode)
        Dim el As Xml.XmlNode
        Dim mac As Xml.XmlNode
        Dim macro_name As Integer
        Dim macro_descr() As String = Nothing
        Dim count_desc_lang As Integer = 0
        Dim descr As String
        Dim lang_element As Xml.XmlNode
        Dim lang_descr As String
        If xmlenv.HasChildNodes Then
            For Each el In xmlenv.ChildNodes
                If el.Name.ToUpper(System.Globalization.CultureInfo.InvariantCulture) = "MACRO" AndAlso el.HasChildNodes Then
                    ' Per-macro state is reset so a macro without NUMBER or DESCRIPTION does not
                    ' inherit values from the previous one.
                    macro_name = -1
                    macro_descr = Nothing
                    count_desc_lang = 0
                    For Each mac In el
                        Select Case mac.Name.ToUpper(System.Globalization.CultureInfo.InvariantCulture)
                            Case "NUMBER"
                                ' Example: NUMBER 305 is listed, while 299 or abc leaves -1 and
                                ' the macro is skipped. CInt after Val rounds a fractional value.
                                If IsNumeric(mac.InnerText) Then
                                    macro_name = CInt(Val(mac.InnerText))
                                    If macro_name < 300 Then
                                        macro_name = -1
                                    End If
                                End If
                            Case "DESCRIPTION"
                                descr = ""
                                ' Structured descriptions are detected by the first child having
                                ' children of its own, i.e. an element rather than text. Only
                                ' LANGUAGE children are collected, each as language attribute,
                                ' colon and text.
                                If mac.FirstChild IsNot Nothing AndAlso mac.FirstChild.HasChildNodes Then
                                    For Each lang_element In mac.ChildNodes
                                        If lang_element.Name.ToUpper(System.Globalization.CultureInfo.InvariantCulture) = "LANGUAGE" Then
                                            Dim lang_id, lang_name As String
                                            lang_id = lang_element.Attributes("language").Value
                                            lang_name = lang_element.InnerText
                                            lang_descr = lang_id & ": " & lang_name
                                            ' ReDim Preserve grows the array by one per
                                            ' description and keeps earlier entries, so several
                                            ' DESCRIPTION elements add up.
                                            ReDim Preserve macro_descr(count_desc_lang)
                                            macro_descr(count_desc_lang) = lang_descr
                                            count_desc_lang += 1
                                        End If
                                    Next
                                Else
                                    ' A plain-text description becomes one entry with no language
                                    ' prefix.
                                    lang_descr = mac.InnerText
                                    ReDim Preserve macro_descr(count_desc_lang)
                                    macro_descr(count_desc_lang) = lang_descr
                                    count_desc_lang += 1
                                End If
                            ' These children are recognised but not shown.
                            Case "PREVIEW"
                            Case "TERMINATORS"
                            Case "PARAMETER"
                            Case Else
                        End Select

                    Next

                    ' macro_name is -1 unless a NUMBER of 300 or more was found, so this test
                    ' drops every other macro.
                    If macro_name > 0 Then
                        Dim lvio As System.Windows.Forms.ListViewItem
                        Dim c As Integer
                        lvio = New System.Windows.Forms.ListViewItem
                        lvio.Text = macro_name.ToString
                        ' A macro without any description gets a row with just its number.
                        If count_desc_lang > 0 Then
                            lvio.SubItems.Add(macro_descr(0))
                        End If
                        Me.lstElements.Items.Add(lvio)

                        ' Continuation rows leave the first column empty so the number appears
                        ' once per macro. Example: three descriptions give one numbered row and
                        ' two continuation rows.
                        For c = 1 To count_desc_lang - 1
                            lvio = New System.Windows.Forms.ListViewItem
                            lvio.Text = ""
                            lvio.SubItems.Add(macro_descr(c))
                            Me.lstElements.Items.Add(lvio)
                        Next
                    End If

                End If
            Next
        End If


    End Sub

    ''' <summary>
    ''' Selection changes rebuild the element list from the in-memory document, so unsaved edits
    ''' stay visible.
    ''' </summary>
    Private Sub lstSections_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles lstSections.SelectedIndexChanged
        ViewElements()
    End Sub

    ''' <summary>
    ''' Grades a VERS node against its file name and a fixed set of structural rules, returning
    ''' WRONG for a hard failure and WARNING for softer ones, with the reason in whynot. It reads
    ''' only its arguments, so it can be called without an open form. Checks run in order and each
    ''' later block runs only while the result is still OK, so the first failing rule decides the
    ''' reason.
    ''' </summary>
    Public Shared Function XmlVersOk(ByVal filename As String, ByVal xmlvers As Xml.XmlNode, ByRef whynot As String) As XML_STATUS
        Dim vers As String
        vers = xmlvers.Attributes("ver").Value
        ' The last two characters of ver are dropped before comparing; btnGetInfo_Click ends ver
        ' with the scale's language ID or XX.
        vers = vers.Substring(0, vers.Length - 2)
        Dim filen As String
        ' The file name loses its four-character extension; if it then ends in a non-digit, two
        ' more characters go. Example: file SW105AB.xml with ver SW105AB gives SW105 on both
        ' sides, which is OK.
        filen = filename.Substring(0, filename.Length - 4)
        If Not IsNumeric(filen.Substring(filen.Length - 1, 1)) Then
            filen = filen.Substring(0, filen.Length - 2)
        End If

        Dim vers_head As String
        vers_head = vers
        ' ver is cut to the file name's length, so a shorter file name passes when it is a prefix:
        ' file SW10.xml matches ver SW105AB. A file name longer than the trimmed ver cannot match.
        If filen.Length < vers_head.Length Then
            vers_head = vers_head.Substring(0, filen.Length)
        End If
        Dim ok As XML_STATUS
        If vers_head.ToUpper(System.Globalization.CultureInfo.InvariantCulture) = filen.ToUpper(System.Globalization.CultureInfo.InvariantCulture) Then
            ok = XML_STATUS.XML_STATUS_OK
        Else
            ok = XML_STATUS.XML_STATUS_WRONG
            whynot = "Mismatch between file name and VERSION"
            Return ok
        End If

        If ok = XML_STATUS.XML_STATUS_OK Then

            Dim xml_element As System.Xml.XmlNode
            Dim env_elements As System.Xml.XmlNode = Nothing
            Dim env_archive As System.Xml.XmlNode = Nothing
            Dim env_setup As System.Xml.XmlNode = Nothing
            Dim found_ver As Boolean = False
            Dim found_setup As Boolean = False
            Dim found_archive As Boolean = False
            Dim found_ram As Boolean = False


            ' A VERS with no children at all falls to the Missing VERSION section result at the
            ' end.
            If xmlvers.HasChildNodes Then
                For Each xml_element In xmlvers.ChildNodes
                    ' Sections are recognised by their name attribute, case-insensitively; if a
                    ' name repeats, the last occurrence is the one kept.
                    If Not TypeOf xml_element Is Xml.XmlComment Then
                        If xml_element.Attributes("name").Value.ToUpper(System.Globalization.CultureInfo.InvariantCulture) = "VERSION" Then
                            found_ver = True
                            env_elements = xml_element
                        ElseIf xml_element.Attributes("name").Value.ToUpper(System.Globalization.CultureInfo.InvariantCulture) = "ARCHIVE" Then
                            found_archive = True
                            env_archive = xml_element
                        ElseIf xml_element.Attributes("name").Value.ToUpper(System.Globalization.CultureInfo.InvariantCulture) = "SETUP" Then
                            found_setup = True
                            env_setup = xml_element
                        ElseIf xml_element.Attributes("name").Value.ToUpper(System.Globalization.CultureInfo.InvariantCulture) = "RAM" Then
                            found_ram = True
                        End If
                    End If
                Next

                If Not found_ver Then
                    ok = XML_STATUS.XML_STATUS_WRONG
                    whynot = "Missing VERSION section"
                End If


                Dim must_archive As Boolean = False
                Dim must_setup As Boolean = False
                Dim must_print As Boolean = False
                Dim must_motorola As Boolean = False

                ' Scans the VERSION section's elements. ARCHIVE, PRINT, SETUP, HEAD, MOTOROLA and
                ' OIML must each be Y or N in either case, and unrecognised elements such as
                ' LANGUAGES are ignored.
                If ok = XML_STATUS.XML_STATUS_OK Then
                    Dim found_relf As Boolean = False
                    Dim found_archive_info As Boolean = False
                    Dim found_print As Boolean = False
                    Dim found_setup_info As Boolean = False
                    Dim found_head As Boolean = False


                    ' A VERSION section with no child elements is reported as missing RELF.
                    If env_elements.HasChildNodes Then
                        For Each xml_element In env_elements.ChildNodes
                            Select Case xml_element.Name.ToUpper(System.Globalization.CultureInfo.InvariantCulture)
                                Case "RELF"
                                    Dim relf As String
                                    relf = xml_element.InnerXml
                                    ' RELF must be exactly 28 characters. Characters 4 to 9 are
                                    ' the release and 10 to 17 the name; the trimmed name followed
                                    ' by the release must equal ver without its last two
                                    ' characters. Example: name AB plus six spaces and release
                                    ' 123456 require a trimmed ver of AB123456.
                                    If relf.Length <> 28 Then
                                        ok = XML_STATUS.XML_STATUS_WRONG
                                        whynot = "Wrong RELF element of VERSION section"
                                        ' Exit For stops the scan at the first bad element,
                                        ' leaving its reason set.
                                        Exit For
                                    Else
                                        Dim relf_name As String
                                        Dim relf_release As String
                                        relf_name = relf.Substring(10, 8)
                                        relf_release = relf.Substring(4, 6)
                                        If vers <> relf_name.Trim & relf_release Then
                                            ok = XML_STATUS.XML_STATUS_WRONG
                                            whynot = "Wrong RELF element of VERSION section"
                                            Exit For
                                        End If
                                    End If
                                    found_relf = True
                                Case "ARCHIVE"
                                    If xml_element.InnerXml.ToUpper(System.Globalization.CultureInfo.InvariantCulture) <> "Y" AndAlso xml_element.InnerXml.ToUpper(System.Globalization.CultureInfo.InvariantCulture) <> "N" Then
                                        ok = XML_STATUS.XML_STATUS_WRONG
                                        whynot = "Element ARCHIVE of VERSION section must be Y or N"
                                        Exit For
                                    End If
                                    found_archive_info = True
                                    If xml_element.InnerXml.ToUpper(System.Globalization.CultureInfo.InvariantCulture) = "Y" Then
                                        must_archive = True
                                    End If
                                Case "PRINT"
                                    If xml_element.InnerXml.ToUpper(System.Globalization.CultureInfo.InvariantCulture) <> "Y" AndAlso xml_element.InnerXml.ToUpper(System.Globalization.CultureInfo.InvariantCulture) <> "N" Then
                                        ok = XML_STATUS.XML_STATUS_WRONG
                                        whynot = "Element PRINT of VERSION section must be Y or N"
                                        Exit For
                                    End If
                                    If xml_element.InnerXml.ToUpper(System.Globalization.CultureInfo.InvariantCulture) = "Y" Then
                                        must_print = True
                                    End If
                                    found_print = True
                                Case "SETUP"
                                    If xml_element.InnerXml.ToUpper(System.Globalization.CultureInfo.InvariantCulture) <> "Y" AndAlso xml_element.InnerXml.ToUpper(System.Globalization.CultureInfo.InvariantCulture) <> "N" Then
                                        ok = XML_STATUS.XML_STATUS_WRONG
                                        whynot = "Element SETUP of VERSION section must be Y or N"
                                        Exit For
                                    End If
                                    found_setup_info = True
                                    If xml_element.InnerXml.ToUpper(System.Globalization.CultureInfo.InvariantCulture) = "Y" Then
                                        must_setup = True
                                    End If
                                Case "HEAD"
                                    If xml_element.InnerXml.ToUpper(System.Globalization.CultureInfo.InvariantCulture) <> "Y" AndAlso xml_element.InnerXml.ToUpper(System.Globalization.CultureInfo.InvariantCulture) <> "N" Then
                                        ok = XML_STATUS.XML_STATUS_WRONG
                                        whynot = "Element HEAD of VERSION section must be Y or N"
                                        Exit For
                                    End If
                                    found_head = True
                                Case "MOTOROLA"
                                    If xml_element.InnerXml.ToUpper(System.Globalization.CultureInfo.InvariantCulture) <> "Y" AndAlso xml_element.InnerXml.ToUpper(System.Globalization.CultureInfo.InvariantCulture) <> "N" Then
                                        ok = XML_STATUS.XML_STATUS_WRONG
                                        whynot = "Element MOTOROLA of VERSION section must be Y or N"
                                        Exit For
                                    End If
                                    ' MOTOROLA counts as present whether it says Y or N; only its
                                    ' absence triggers the warning at the end.
                                    must_motorola = True

                                ' OIML is validated when present but is not required.
                                Case "OIML"
                                    If xml_element.InnerXml.ToUpper(System.Globalization.CultureInfo.InvariantCulture) <> "Y" AndAlso xml_element.InnerXml.ToUpper(System.Globalization.CultureInfo.InvariantCulture) <> "N" Then
                                        ok = XML_STATUS.XML_STATUS_WRONG
                                        whynot = "Element OIML of VERSION section must be Y or N"
                                        Exit For
                                    End If

                                Case Else
                            End Select
                        Next
                        ' Required elements are checked in a fixed order, and only the first
                        ' missing one is reported.
                        If ok = XML_STATUS.XML_STATUS_OK Then
                            If Not found_relf Then
                                ok = XML_STATUS.XML_STATUS_WRONG
                                whynot = "Missing RELF element in VERSION section"
                            ElseIf Not found_archive_info Then
                                ok = XML_STATUS.XML_STATUS_WRONG
                                whynot = "Missing ARCHIVE element in VERSION section"
                            ElseIf Not found_print Then
                                ok = XML_STATUS.XML_STATUS_WRONG
                                whynot = "Missing PRINT element in VERSION section"
                            ElseIf Not found_setup_info Then
                                ok = XML_STATUS.XML_STATUS_WRONG
                                whynot = "Missing SETUP element in VERSION section"
                            ElseIf Not found_head Then
                                ok = XML_STATUS.XML_STATUS_WRONG
                                whynot = "Missing HEAD element in VERSION section"
                            End If
                        End If
                    Else
                        whynot = "Missing RELF element in VERSION section"
                        ok = XML_STATUS.XML_STATUS_WRONG
                    End If
                End If

                ' Only when VERSION says ARCHIVE Y must an archive section exist; with N its
                ' presence and content are not checked.
                If ok = XML_STATUS.XML_STATUS_OK Then
                    If must_archive Then
                        If Not found_archive Then
                            ok = XML_STATUS.XML_STATUS_WRONG
                            whynot = "Missing ARCHIVE section"
                        Else
                            ' The count below reads env_archive.LastChild, so a section with
                            ' children is required first.
                            If Not env_archive.HasChildNodes Then
                                ok = XML_STATUS.XML_STATUS_WRONG
                                whynot = "Wrong ARCHIVE section"
                            Else
                                Dim archive_element As System.Xml.XmlNode
                                Dim anum_value As Integer = -1
                                Dim act_evi_archivies As Integer = 0
                                ' Archives are counted among the children of the archive section's
                                ' last child, which is expected to be ARCS. Every child whose name
                                ' starts with ARC counts, and ANUM itself does not. ANUM must be
                                ' positive and equal to that count. Example: ANUM 3 with three
                                ' ARC... children passes. A non-numeric ANUM counts as a missing
                                ' value.
                                For Each archive_element In env_archive.LastChild.ChildNodes
                                    If archive_element.Name.ToUpper(System.Globalization.CultureInfo.InvariantCulture) = "ANUM" Then
                                        Integer.TryParse(archive_element.InnerXml, anum_value)
                                    ElseIf archive_element.Name.ToUpper(System.Globalization.CultureInfo.InvariantCulture).StartsWith("ARC") Then
                                        act_evi_archivies += 1
                                    End If
                                Next
                                If anum_value <= 0 Then
                                    ok = XML_STATUS.XML_STATUS_WRONG
                                    whynot = "Missing ANUM tag or value in ARCHIVE element"
                                Else
                                    If anum_value <> act_evi_archivies Then
                                        ok = XML_STATUS.XML_STATUS_WRONG
                                        whynot = "Mismatch between ANUM value and number of archives"
                                    End If
                                End If
                            End If
                        End If
                    End If
                End If

                ' SETUP Y requires a setup section; SETUP N does not forbid one.
                If ok = XML_STATUS.XML_STATUS_OK Then
                    If must_setup AndAlso Not found_setup Then
                        ok = XML_STATUS.XML_STATUS_WRONG
                        whynot = "Missing SETUP section"
                    End If
                End If

                ' When both setup and ram sections exist, one DIM among the children of the setup
                ' section's last child must start with @[CALCULATE; its absence is only a warning.
                If ok = XML_STATUS.XML_STATUS_OK Then
                    If found_setup Then
                        If found_ram Then
                            Dim setup_element As System.Xml.XmlNode
                            Dim found_calculate As Boolean = False

                            For Each setup_element In env_setup.LastChild.ChildNodes
                                If setup_element.Name.ToUpper(System.Globalization.CultureInfo.InvariantCulture) = "DIM" Then
                                    If setup_element.InnerText.ToUpper(System.Globalization.CultureInfo.InvariantCulture).StartsWith("@[CALCULATE") Then
                                        found_calculate = True
                                        Exit For
                                    End If
                                End If
                            Next


                            If Not found_calculate Then
                                ok = XML_STATUS.XML_STATUS_WARNING
                                whynot = "Warning: missing @[CALCULATE] in SETUP section"
                            End If

                        End If
                    End If
                End If

                ' PRINT Y without a MOTOROLA element is a warning. This is the last check, so it
                ' never hides a hard failure.
                If ok = XML_STATUS.XML_STATUS_OK Then
                    If must_print AndAlso Not must_motorola Then
                        ok = XML_STATUS.XML_STATUS_WARNING
                        whynot = "Warning: missing MOTOROLA element in VERSION section"
                    End If
                End If

            Else
                ' Reached when VERS has no children.
                ok = XML_STATUS.XML_STATUS_WRONG
                whynot = "Missing VERSION section"
            End If

        End If

        Return ok
    End Function

    ''' <summary>
    ''' Opens the selected file in the external editor, waits for it to exit, then re-grades the
    ''' file and reloads it. Unsaved in-memory edits are dropped because the reload replaces
    ''' mXmlDoc.
    ''' </summary>
    Private Sub btnEdit_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnEdit.Click
        If mShellEditor <> "" Then

            If Me.lstXMLs.SelectedItems.Count > 0 Then
                Dim xml_loc As String
                Dim p As Process
                Dim item As System.Windows.Forms.ListViewItem
                Dim i As Integer

                xml_loc = txtXMLsLocation.Text & "\" & Me.lstXMLs.SelectedItems(0).Text
                p = New Process
                p.StartInfo.FileName = mShellEditor
                ' The path is quoted so folders with spaces arrive as one argument.
                p.StartInfo.Arguments = """" & xml_loc & """"
                p.Start()

                ' DoEvents keeps the form responsive while the loop spins until the editor process
                ' ends.
                While Not p.HasExited
                    Application.DoEvents()
                End While

                mXmlModified = False
                Me.btnSave.Enabled = False
                ' Copies the fresh row's text, icon and every cell into the existing row, keeping
                ' its position and selection.
                item = CheckXmlFile(Me.lstXMLs.SelectedItems(0).Text, xml_loc)
                Me.lstXMLs.SelectedItems(0).Text = item.Text
                Me.lstXMLs.SelectedItems(0).ImageIndex = item.ImageIndex
                For i = 0 To item.SubItems.Count - 1
                    Me.lstXMLs.SelectedItems(0).SubItems(i).Text = item.SubItems(i).Text
                Next
                ViewSections()
            End If
        End If
    End Sub

    ''' <summary>
    ''' Lets the user rename or revalue one element of the VERSION section; other sections cannot be
    ''' edited here. The dialog's NameValue is taken as the new name and Notes as the new value.
    ''' </summary>
    Private Sub btnChangeElement_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnChangeElement.Click
        If Me.lstSections.SelectedItems.Count > 0 AndAlso Me.lstSections.SelectedItems(0).Text.ToUpper(System.Globalization.CultureInfo.InvariantCulture) = "VERSION" Then
            If Me.lstElements.SelectedItems.Count > 0 Then
                Dim element_name As String = Me.lstElements.SelectedItems(0).SubItems(0).Text
                Dim element_value As String = Me.lstElements.SelectedItems(0).SubItems(1).Text
                Dim fi As New FItem("Modify element", "", "Element", "Value", 0, element_name, element_value, False)


                If fi.Execute Then
                    Dim new_name As String = fi.NameValue
                    Dim new_value As String = fi.Notes

                    ' Both fields must be non-empty and at least one must differ; otherwise
                    ' nothing changes and the modified flag stays as it was.
                    If new_name <> "" AndAlso new_value <> "" AndAlso (new_name <> element_name OrElse new_value <> element_value) Then
                        ' The row is updated in place rather than through ViewElements, so it
                        ' keeps its position even though a renamed element moves to the end of the
                        ' section in the document.
                        Me.lstElements.SelectedItems(0).SubItems(0).Text = new_name
                        Me.lstElements.SelectedItems(0).SubItems(1).Text = new_value
                        ChangeElement(Me.lstSections.SelectedItems(0).Text, element_name, new_name, new_value)
                        mXmlModified = True
                        Me.btnSave.Enabled = True
                    End If
                End If

            End If
        End If


    End Sub

    ''' <summary>
    ''' Updates the first element of the named section whose name matches case-insensitively. A
    ''' rename creates a new element at the end of the section and removes the old one, because an
    ''' XML element's name cannot be changed in place.
    ''' </summary>
    Private Sub ChangeElement(ByVal section As String, ByVal element As String, ByVal newelement As String, ByVal newvalue As String)
        Dim env As System.Xml.XmlNode
        Dim el As System.Xml.XmlNode
        For Each env In Me.mXmlVers
            If Not TypeOf env Is Xml.XmlComment AndAlso env.Attributes("name").Value.ToUpper(System.Globalization.CultureInfo.InvariantCulture) = section.ToUpper(System.Globalization.CultureInfo.InvariantCulture) Then
                Dim sec_infos As System.Xml.XmlNode
                Dim found_sec_list As Boolean
                sec_infos = Nothing
                found_sec_list = False
                ' Only version sets found_sec_list; the other listed names leave it False, so
                ' those sections are matched but not edited.
                Select Case section.ToLower
                    Case "version"
                        sec_infos = env
                        found_sec_list = True
                    Case "archive"
                    Case "printmacros"
                    Case "setup"
                    Case "ram"
                End Select

                If found_sec_list Then
                    For Each el In sec_infos
                        If el.Name.ToUpper(System.Globalization.CultureInfo.InvariantCulture) = element.ToUpper(System.Globalization.CultureInfo.InvariantCulture) Then
                            el.InnerXml = newvalue
                            ' This name comparison is case-sensitive, so changing only the letter
                            ' case still recreates the element.
                            If el.Name <> newelement Then
                                Dim newel As System.Xml.XmlNode = mXmlDoc.CreateElement(newelement)
                                newel.InnerXml = newvalue
                                env.AppendChild(newel)
                                env.RemoveChild(el)
                            End If
                            ' Exit For is needed because the section's child list has just been
                            ' modified.
                            Exit For
                        End If
                    Next
                End If
                ' Only the first matching section is processed.
                Exit For

            End If
        Next
    End Sub

    ''' <summary>
    ''' Appends a new element with the given inner XML to the first section whose name matches
    ''' case-insensitively. For an archive section it goes inside ARCS, which is created when the
    ''' section has none.
    ''' </summary>
    Private Sub AppendElement(ByVal section As String, ByVal element As String, ByVal value As String)
        Dim env As System.Xml.XmlNode
        For Each env In Me.mXmlVers
            If Not TypeOf env Is Xml.XmlComment AndAlso env.Attributes("name").Value.ToUpper(System.Globalization.CultureInfo.InvariantCulture) = section.ToUpper(System.Globalization.CultureInfo.InvariantCulture) Then
                Dim new_place As System.Xml.XmlNode
                If section.ToUpper(System.Globalization.CultureInfo.InvariantCulture) = "ARCHIVE" Then
                    Dim el As System.Xml.XmlNode = Nothing
                    If Not env.HasChildNodes Then
                        el = mXmlDoc.CreateElement("ARCS")
                    Else
                        Dim founded_arcs As Boolean = False
                        For Each el In env.ChildNodes
                            If el.Name.ToUpper(System.Globalization.CultureInfo.InvariantCulture) = "ARCS" Then
                                founded_arcs = True
                                Exit For
                            End If
                        Next
                        If Not founded_arcs Then
                            el = mXmlDoc.CreateElement("ARCS")
                        End If
                    End If
                    new_place = mXmlDoc.CreateElement(element)
                    ' The value is set as InnerXml, so markup in it becomes child nodes and
                    ' malformed markup raises an exception.
                    new_place.InnerXml = value
                    el.AppendChild(new_place)
                    ' AppendChild moves an ARCS that is already in the section to the end of it; a
                    ' new ARCS is added there.
                    env.AppendChild(el)
                Else
                    new_place = mXmlDoc.CreateElement(element)
                    new_place.InnerXml = value
                    env.AppendChild(new_place)
                End If

                Exit For
            End If
        Next
    End Sub

    ''' <summary>
    ''' Removes the first element with the given name, matched case-insensitively, from the named
    ''' section, or from its ARCS child for an archive section.
    ''' </summary>
    Private Sub RemoveElement(ByVal section As String, ByVal element As String)
        Dim env As System.Xml.XmlNode
        For Each env In Me.mXmlVers
            If Not TypeOf env Is Xml.XmlComment AndAlso env.Attributes("name").Value.ToUpper(System.Globalization.CultureInfo.InvariantCulture) = section.ToUpper(System.Globalization.CultureInfo.InvariantCulture) Then
                Dim root_elem As System.Xml.XmlNode = Nothing
                If section.ToUpper(System.Globalization.CultureInfo.InvariantCulture) = "ARCHIVE" Then
                    Dim el As System.Xml.XmlNode
                    For Each el In env.ChildNodes
                        If el.Name.ToUpper(System.Globalization.CultureInfo.InvariantCulture) = "ARCS" Then
                            Exit For
                        End If
                    Next
                    root_elem = el
                Else
                    root_elem = env
                End If

                Dim i As System.Xml.XmlNode
                For Each i In root_elem
                    If i.Name.ToUpper(System.Globalization.CultureInfo.InvariantCulture) = element.ToUpper(System.Globalization.CultureInfo.InvariantCulture) Then
                        root_elem.RemoveChild(i)
                        ' Returning right after the removal avoids continuing a For Each over a
                        ' collection that has just changed.
                        Return
                    End If
                Next
            End If
        Next
    End Sub

    ''' <summary>
    ''' Writes mXmlDoc to the selected file: proposes a bumped XMLVER, optionally backs up the old
    ''' file, picks the encoding, saves, then re-grades and reloads the file so the list and the
    ''' in-memory document match the disk.
    ''' </summary>
    Private Sub btnSave_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnSave.Click

        If mXmlModified AndAlso Me.lstXMLs.SelectedItems.Count > 0 Then
            Dim xml_file_loc As String
            xml_file_loc = txtXMLsLocation.Text & "\" & Me.lstXMLs.SelectedItems(0).Text

            Dim ver As String
            ver = GetXmlVer(mXmlDoc)
            ' A document without XMLVER starts at 1.00.
            If ver = "" Then
                ver = "1.00"
            Else
                ' The version is read as digits, a dot and two digits; the two-digit part is
                ' bumped and carries into the first at 100. Examples: 1.05 becomes 1.06 and 1.99
                ' becomes 2.00; text that does not match gets 1.01.
                Dim xmlver As System.Text.RegularExpressions.Regex = New System.Text.RegularExpressions.Regex("(?<ver>\d+)\.(?<subver>\d\d)")
                Dim match As System.Text.RegularExpressions.Match
                match = xmlver.Match(ver)
                If match.Success Then
                    Dim ver_number As Integer = CInt(Val(match.Groups.Item("ver").Value))
                    Dim subver_number As Integer = CInt(Val(match.Groups.Item("subver").Value))
                    subver_number += 1
                    If subver_number = 100 Then
                        ver_number += 1
                        subver_number = 0
                    End If
                    ver = ver_number.ToString & "." & Format(subver_number, "00")
                Else
                    ver = "1.01"
                End If
            End If
            ' Cancelling InputBox returns an empty string, which leaves the file unsaved.
            ver = InputBox("XML version", "SAVE", ver)
            If ver = "" Then Return
            ' SetXmlVer needs a SET element; without one the chosen version is not stored, though
            ' the file is still saved.
            SetXmlVer(mXmlDoc, ver)

            Dim sm As String = ""

            ' Backups are numbered copies next to the file: name.xml.000, then .001 and so on,
            ' using the first free number. They do not end in .xml, so LoadXMLs does not list
            ' them.
            If chkBackup.Checked AndAlso IO.File.Exists(xml_file_loc) Then
                Dim backup_index As Integer
                Dim ver_xml_file_loc As String
                Dim searching As Boolean
                backup_index = 0
                ver_xml_file_loc = ""
                searching = True
                While searching
                    ver_xml_file_loc = xml_file_loc & "." & Format(backup_index, "000")
                    If Not System.IO.File.Exists(ver_xml_file_loc) Then
                        searching = False
                    Else
                        backup_index += 1
                    End If
                End While
                ' The copy runs before the file is overwritten below, so a copy failure raises
                ' before anything is written.
                System.IO.File.Copy(xml_file_loc, ver_xml_file_loc)

                sm = "Saved backup copy '" & ver_xml_file_loc & "'"
            End If

            Dim enctype As System.Text.Encoding = Nothing
            ' Index 0 keeps the encoding found on load, or UTF-8 when nothing was ever loaded.
            If cboEncoding.SelectedIndex = 0 Then
                If mEncoding Is Nothing Then
                    mEncoding = New System.Text.UTF8Encoding
                End If
                enctype = mEncoding
            Else

                ' Compared by the uppercased combo text; these two names must match the entries
                ' LoadEncodings adds.
                Select Case cboEncoding.Text.ToUpper(System.Globalization.CultureInfo.InvariantCulture)
                    Case "UTF-8"
                        enctype = New System.Text.UTF8Encoding
                    Case "UNICODE"
                        enctype = New System.Text.UnicodeEncoding

                End Select
            End If

            ' False overwrites the file. The writer's encoding decides the bytes written, and
            ' mEncoding is updated so the next save with Do not change keeps it.
            Dim sw As New System.IO.StreamWriter(xml_file_loc, False, enctype)
            mEncoding = enctype
            mXmlDoc.Save(sw)
            sw.Close()

            Dim item As System.Windows.Forms.ListViewItem
            Dim i As Integer

            mXmlModified = False
            Me.btnSave.Enabled = False

            ' Re-grading from disk refreshes the row's cells in place, and ViewSections reloads
            ' the saved file into mXmlDoc.
            item = CheckXmlFile(Me.lstXMLs.SelectedItems(0).Text, xml_file_loc)
            Me.lstXMLs.SelectedItems(0).Text = item.Text
            Me.lstXMLs.SelectedItems(0).ImageIndex = item.ImageIndex
            For i = 0 To item.SubItems.Count - 1
                Me.lstXMLs.SelectedItems(0).SubItems(i).Text = item.SubItems(i).Text
            Next
            ViewSections()

            ' The message is shown only when a backup was made.
            If sm <> "" Then
                MessageBox.Show(sm, "XML saved", MessageBoxButtons.OK, MessageBoxIcon.Information)
            End If

        End If

    End Sub

    ''' <summary>
    ''' Adds an element to the VERSION section using the name chosen in cboElements. For RELF a
    ''' default value is assembled from the text fields, so the user only has to confirm it.
    ''' </summary>
    Private Sub btnAddElement_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnAddElement.Click
        If Me.lstSections.SelectedItems.Count > 0 AndAlso Me.lstSections.SelectedItems(0).Text.ToUpper(System.Globalization.CultureInfo.InvariantCulture) = "VERSION" Then
            Dim default_value As String
            If Me.cboElements.Text.ToUpper(System.Globalization.CultureInfo.InvariantCulture) = "RELF" Then
                Dim hw_id As String
                hw_id = Me.cboHwID.Text
                ' Only the two-character prefix of the hardware entry is kept, e.g. 05 from 05
                ' (TR).
                If hw_id.Length > 2 Then
                    hw_id = hw_id.Substring(0, 2)
                End If
                Dim sname As String
                sname = Me.txtName.Text
                ' The name is right-padded with spaces to eight characters, the width of the name
                ' field that XmlVersOk reads from offset 10 of RELF. Example: AB becomes AB
                ' followed by six spaces. Longer names are not cut.
                While sname.Length < 8
                    sname = sname & " "
                End While
                ' Fields are joined without separators, so each must already have its fixed width
                ' for the 28-character check and the offsets in XmlVersOk to line up.
                default_value = hw_id & Me.txtLegal.Text & Me.txtRelease.Text & sname & Me.txtLamguage.Text & Me.txtRelfMot.Text & Me.txtSwLevel.Text & Me.txtLoader.Text
            Else
                default_value = ""
            End If

            Dim fi As New FItem("New element", "", "Element", "Value", 0, Me.cboElements.Text, default_value, False)
            If fi.Execute Then
                Dim element_name As String = fi.NameValue
                Dim element_value As String = fi.Notes
                ' An empty value is accepted; only the name is required.
                If element_name <> "" Then
                    AppendElement(Me.lstSections.SelectedItems(0).Text, element_name, element_value)
                    ' ViewElements rebuilds the list from the document, so the new element appears
                    ' at the end of the section.
                    ViewElements()
                    mXmlModified = True
                    Me.btnSave.Enabled = True
                Else
                    MessageBox.Show("Empty element", "Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Removes the element named in the selected row from the VERSION section. With duplicate
    ''' names, the first one in the document is removed, which may not be the selected row.
    ''' </summary>
    Private Sub btnRemoveElement_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnRemoveElement.Click
        If Me.lstSections.SelectedItems.Count > 0 AndAlso Me.lstSections.SelectedItems(0).Text.ToUpper(System.Globalization.CultureInfo.InvariantCulture) = "VERSION" Then
            If Me.lstElements.SelectedItems.Count > 0 Then
                Dim element_name As String = Me.lstElements.SelectedItems(0).SubItems(0).Text

                RemoveElement(Me.lstSections.SelectedItems(0).Text, element_name)
                ViewElements()
                mXmlModified = True
                Me.btnSave.Enabled = True
            End If
        End If
    End Sub

    ''' <summary>
    ''' Fills the whole box with green, red or yellow for OK, WRONG or WARNING; nothing is drawn
    ''' before the first status has been set.
    ''' </summary>
    Private Sub picXmlOk_Paint(ByVal sender As Object, ByVal e As System.Windows.Forms.PaintEventArgs) Handles picXmlOk.Paint
        If Me.mValid Then
            Dim g As Graphics = e.Graphics
            Dim b As Brush

            If Me.mXmlOk = XML_STATUS.XML_STATUS_OK Then
                b = Brushes.Green
            ElseIf Me.mXmlOk = XML_STATUS.XML_STATUS_WRONG Then
                b = Brushes.Red
            Else
                b = Brushes.Yellow
            End If

            g.FillRectangle(b, 0, 0, picXmlOk.Width, picXmlOk.Height)
        End If
    End Sub

    ''' <summary>
    ''' Re-grades the in-memory document, including unsaved edits, and updates the colour box and
    ''' reason label the same way ViewSections does. It needs a loaded VERS and a selected file row.
    ''' </summary>
    Private Sub btnCheck_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnCheck.Click
        Dim item As System.Windows.Forms.ListViewItem
        item = CheckLoadedXml()

        If item.ImageIndex = 0 Then
            mXmlOk = XML_STATUS.XML_STATUS_OK
        ElseIf item.ImageIndex = 1 Then
            mXmlOk = XML_STATUS.XML_STATUS_WRONG
        Else
            mXmlOk = XML_STATUS.XML_STATUS_WARNING

        End If
        Me.lblWhynot.Text = item.SubItems(XML_SUBITEMS.XML_SUBITEM_WHYNOT).Text
        Me.mValid = True
        Me.picXmlOk.Invalidate()
    End Sub

    ''' <summary>
    ''' Proposes the combo's section name; an empty answer or Cancel adds nothing.
    ''' </summary>
    Private Sub bntAddSecion_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles bntAddSecion.Click
        Dim new_part As String
        new_part = Me.cboSections.Text
        new_part = InputBox("New section name", "New section", new_part)
        If new_part <> "" Then
            Addsection(new_part, Me.radBefore.Checked)
        End If

    End Sub

    ''' <summary>
    ''' Inserts a new ENV with the given name into VERS, before or after the selected section. It
    ''' goes at the end when no section is selected or the selected one is not found. Positioned
    ''' inserts rebuild VERS as a new element.
    ''' </summary>
    Private Sub Addsection(ByVal section As String, ByVal before As Boolean)

        Dim ref_section As String
        ref_section = ""
        If Me.lstSections.Items.Count > 0 AndAlso Me.lstSections.SelectedItems.Count > 0 Then
            ref_section = Me.lstSections.SelectedItems(0).Text
        End If


        Dim sec As System.Xml.XmlNode
        Dim temp_array() As System.Xml.XmlNode = Nothing
        Dim count_array As Integer = 0
        Dim new_section_node As System.Xml.XmlNode
        new_section_node = mXmlDoc.CreateElement("ENV")
        Dim new_section_attribute As Xml.XmlAttribute
        new_section_attribute = mXmlDoc.CreateAttribute("name")
        new_section_attribute.Value = section
        new_section_node.Attributes.Append(new_section_attribute)

        ' All children, comments included, are first collected into an array, because moving them
        ' into the new VERS below would change the live child list being enumerated.
        If mXmlVers.HasChildNodes AndAlso ref_section <> "" Then
            Dim found_section As Integer = -1
            For Each sec In mXmlVers.ChildNodes
                ReDim Preserve temp_array(count_array)
                temp_array(count_array) = sec

                ' If several sections share the name, the last one becomes the reference.
                If Not TypeOf sec Is Xml.XmlComment AndAlso sec.Attributes("name").Value.ToUpper(System.Globalization.CultureInfo.InvariantCulture) = ref_section.ToUpper(System.Globalization.CultureInfo.InvariantCulture) Then
                    found_section = count_array
                End If

                count_array += 1
            Next
            ' Only the ver attribute is copied onto the new VERS; other attributes of the old
            ' element are not carried over.
            If found_section >= 0 Then
                'New copy of 'VERS'
                Dim new_vers As System.Xml.XmlNode
                Dim new_xmlver As Xml.XmlAttribute
                new_vers = mXmlDoc.CreateElement("VERS")
                new_xmlver = mXmlDoc.CreateAttribute("ver")
                new_xmlver.Value = mXmlVers.Attributes("ver").Value
                new_vers.Attributes.Append(new_xmlver)

                Dim i As Integer
                ' Example: sections version, archive, setup with archive selected give version,
                ' new, archive, setup when inserting before, and version, archive, new, setup when
                ' inserting after.
                If before Then
                    For i = 0 To found_section - 1
                        ' AppendChild moves each node out of the old VERS, which ends up empty.
                        new_vers.AppendChild(temp_array(i))
                    Next
                    new_vers.AppendChild(new_section_node)
                    For i = found_section To count_array - 1
                        new_vers.AppendChild(temp_array(i))
                    Next
                Else
                    For i = 0 To found_section
                        new_vers.AppendChild(temp_array(i))
                    Next
                    new_vers.AppendChild(new_section_node)
                    For i = found_section + 1 To count_array - 1
                        new_vers.AppendChild(temp_array(i))
                    Next

                End If
                ' The new VERS is appended as the last child of the document's last node, where
                ' ViewSections and the other VERS readers look for it, and mXmlVers is pointed at
                ' it.
                mXmlDoc.LastChild.RemoveChild(mXmlVers)
                mXmlDoc.LastChild.AppendChild(new_vers)

                mXmlVers = new_vers
            Else
                mXmlVers.AppendChild(new_section_node)
            End If
        Else
            mXmlVers.AppendChild(new_section_node)
        End If


        ' Uses the in-memory lister, because ViewSections would reload the file and lose the new
        ' section.
        ViewLoadedSections()
        mXmlModified = True
        Me.btnSave.Enabled = True
    End Sub

    ''' <summary>
    ''' Removes the row from the list only; the file stays on disk and reappears when the folder is
    ''' reloaded. With no row selected afterwards, ViewSections returns without changing the
    ''' displayed sections.
    ''' </summary>
    Private Sub btnHide_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnHide.Click
        If Me.lstXMLs.SelectedItems.Count > 0 Then
            Me.lstXMLs.Items.RemoveAt(Me.lstXMLs.SelectedItems(0).Index)
            ViewSections()
        End If
    End Sub

    ''' <summary>
    ''' Renames the selected file by copying it to the new name and deleting the original,
    ''' optionally keeping a numbered backup of the original first. The typed name is without
    ''' extension, and .xml is appended.
    ''' </summary>
    Private Sub btnChangeName_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnChangeName.Click
        If Me.lstXMLs.SelectedItems.Count > 0 Then
            Dim xml_file As String
            Dim complete_xml_file As String
            Dim xml_nomext As String
            Dim xml_name As String
            Dim complete_new_xml_file As String
            xml_file = Me.lstXMLs.SelectedItems(0).Text
            complete_xml_file = Me.txtXMLsLocation.Text & "\" & xml_file

            ' Takes the last four characters as the extension, since LoadXMLs lists only .xml
            ' names.
            xml_nomext = xml_file.Substring(0, xml_file.Length - 4)

            xml_name = InputBox("New name for '" & xml_nomext & "' (without extension .xml)", "Change name", xml_nomext)
            If xml_name <> "" AndAlso xml_name <> xml_nomext Then
                'Save old file copy
                Dim sm As String = ""
                ' Uses the same numbering as btnSave_Click, the first free name.xml.NNN. The
                ' backup keeps the old name after the rename.
                If chkBackup.Checked Then
                    Dim backup_index As Integer
                    Dim ver_xml_file_loc As String
                    Dim searching As Boolean
                    backup_index = 0
                    ver_xml_file_loc = ""
                    searching = True
                    While searching
                        ver_xml_file_loc = complete_xml_file & "." & Format(backup_index, "000")
                        If Not System.IO.File.Exists(ver_xml_file_loc) Then
                            searching = False
                        Else
                            backup_index += 1
                        End If
                    End While
                    System.IO.File.Copy(complete_xml_file, ver_xml_file_loc)
                    sm = "Saved backup copy '" & ver_xml_file_loc & "'"
                End If

                complete_new_xml_file = Me.txtXMLsLocation.Text & "\" & xml_name & ".xml"
                ' Answering No keeps the existing target; the File.Copy below does not overwrite,
                ' so it then fails and the rename stops with the copy error.
                If System.IO.File.Exists(complete_new_xml_file) Then
                    If MessageBox.Show("The file '" & complete_new_xml_file & "' already exists. Overwrite?", "Warning", MessageBoxButtons.YesNo, MessageBoxIcon.Question) = Windows.Forms.DialogResult.Yes Then
                        Try
                            System.IO.File.Delete(complete_new_xml_file)
                        Catch ex As Exception
                            MessageBox.Show("Delete file error", "Error", MessageBoxButtons.OK, MessageBoxIcon.Hand)
                            Return
                        End Try
                    End If
                End If
                ' Copy then delete: if the copy fails, the original is untouched; if the delete
                ' fails, both files exist and the row still shows the old name.
                Try
                    System.IO.File.Copy(complete_xml_file, complete_new_xml_file)
                Catch ex As Exception
                    MessageBox.Show("File copy error", "Error", MessageBoxButtons.OK, MessageBoxIcon.Hand)
                    Return
                End Try
                Try
                    System.IO.File.Delete(complete_xml_file)
                Catch ex As Exception
                    MessageBox.Show("Delete file error", "Error", MessageBoxButtons.OK, MessageBoxIcon.Hand)
                    Return
                End Try

                ' The row text is set first so CheckXmlFile gets the new name for its name check;
                ' then the whole row is refreshed and the file reloaded.
                Me.lstXMLs.SelectedItems(0).Text = xml_name & ".xml"
                Dim item As System.Windows.Forms.ListViewItem
                Dim i As Integer
                item = CheckXmlFile(Me.lstXMLs.SelectedItems(0).Text, complete_new_xml_file)
                Me.lstXMLs.SelectedItems(0).Text = item.Text
                Me.lstXMLs.SelectedItems(0).ImageIndex = item.ImageIndex
                For i = 0 To item.SubItems.Count - 1
                    Me.lstXMLs.SelectedItems(0).SubItems(i).Text = item.SubItems(i).Text
                Next
                ViewSections()
                If sm <> "" Then
                    MessageBox.Show(sm, "XML saved", MessageBoxButtons.OK, MessageBoxIcon.Information)
                End If
            End If
        End If

    End Sub

    ''' <summary>
    ''' Replaces the ver attribute of VERS in memory and shows it in the file row; the change
    ''' reaches disk only on Save. Removing and re-appending moves the attribute to the end of the
    ''' element's attribute list.
    ''' </summary>
    Private Sub btnChangeVersion_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnChangeVersion.Click
        Dim vers As String
        vers = Me.mXmlVers.Attributes("ver").Value
        Dim new_vers As String
        new_vers = InputBox("New version", "Change version", vers)

        ' An empty answer, Cancel or an unchanged value does nothing.
        If new_vers <> "" AndAlso new_vers <> vers Then
            Dim attr As System.Xml.XmlAttribute
            attr = Me.mXmlDoc.CreateAttribute("ver")
            attr.Value = new_vers
            Me.mXmlVers.RemoveAttribute("ver")
            Me.mXmlVers.Attributes.Append(attr)
            Me.lstXMLs.SelectedItems(0).SubItems(XML_SUBITEMS.XML_SUBITEM_VERS).Text = new_vers
            mXmlModified = True
            Me.btnSave.Enabled = True
        End If

    End Sub

    ''' <summary>
    ''' Reads XMLVER from a file path: the text of the first XMLVER child of the first SET under the
    ''' document's last top-level node. Returns an empty string if the file does not load or either
    ''' element is missing. Unlike the overload below, it is Shared and loads the file itself.
    ''' </summary>
    Public Shared Function GetXmlVer(ByVal xmlfile As String) As String
        Dim xmldoc As System.Xml.XmlDocument
        Dim element As System.Xml.XmlNode
        Dim subelem As System.Xml.XmlNode
        Dim xmlver As String = ""

        xmldoc = New System.Xml.XmlDocument
        xmldoc.XmlResolver = Nothing
        Try
            xmldoc.Load(xmlfile)
        Catch ex As Exception
            Return xmlver
        End Try

        For Each element In xmldoc.LastChild.ChildNodes
            If element.Name.ToUpper(System.Globalization.CultureInfo.InvariantCulture) = "SET" Then
                For Each subelem In element
                    If subelem.Name.ToUpper(System.Globalization.CultureInfo.InvariantCulture) = "XMLVER" Then
                        xmlver = subelem.InnerText
                        Exit For
                    End If
                Next
                Exit For
            End If
        Next

        Return xmlver
    End Function

    ''' <summary>
    ''' Same lookup on an already loaded document, used for list rows and for the version proposal
    ''' on save.
    ''' </summary>
    Private Function GetXmlVer(ByVal xmldoc As System.Xml.XmlDocument) As String
        Dim element As System.Xml.XmlNode
        Dim subelem As System.Xml.XmlNode
        Dim xmlver As String = ""

        For Each element In xmldoc.LastChild.ChildNodes
            If element.Name.ToUpper(System.Globalization.CultureInfo.InvariantCulture) = "SET" Then
                For Each subelem In element
                    If subelem.Name.ToUpper(System.Globalization.CultureInfo.InvariantCulture) = "XMLVER" Then
                        xmlver = subelem.InnerText
                        Exit For
                    End If
                Next
                Exit For
            End If
        Next

        Return xmlver
    End Function

    ''' <summary>
    ''' Writes XMLVER into the first SET element, inserting it as SET's first child when absent. An
    ''' empty version does not create a new element, and without a SET element nothing is written.
    ''' </summary>
    Private Sub SetXmlVer(ByVal xmldoc As System.Xml.XmlDocument, ByVal xmlver As String)
        Dim element As System.Xml.XmlNode
        Dim subelem As System.Xml.XmlNode
        Dim set_found As Boolean

        For Each element In xmldoc.LastChild.ChildNodes
            If element.Name.ToUpper(System.Globalization.CultureInfo.InvariantCulture) = "SET" Then
                set_found = False
                For Each subelem In element
                    If subelem.Name.ToUpper(System.Globalization.CultureInfo.InvariantCulture) = "XMLVER" Then
                        subelem.InnerText = xmlver
                        set_found = True
                        Exit For
                    End If
                Next
                If set_found OrElse xmlver = "" Then Exit For

                Dim new_element As System.Xml.XmlNode
                new_element = xmldoc.CreateElement("XMLVER")
                new_element.InnerText = xmlver
                ' InsertBefore with the first child puts XMLVER at the top; with an empty SET the
                ' reference is Nothing, which appends instead.
                element.InsertBefore(new_element, element.ChildNodes(0))
                Exit For
            End If
        Next

    End Sub

    ''' <summary>
    ''' Any encoding choice, including a reset to Do not change, marks the document modified;
    ''' callers that reset it clear the flag afterwards.
    ''' </summary>
    Private Sub cboEncoding_SelectedIndexChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles cboEncoding.SelectedIndexChanged
        mXmlModified = True
        Me.btnSave.Enabled = True
    End Sub

    ''' <summary>
    ''' Reads the version, capabilities and, when present, the archive structure from the scale over
    ''' a serial port, then finds or names the matching XML file. It builds a new mXmlDoc from those
    ''' readings plus the print macros, setup and archive names of the existing file. The result is
    ''' left unsaved with Save enabled and is graded immediately.
    ''' </summary>
    Private Sub btnGetInfo_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnGetInfo.Click

        Dim scale As New Scale
        Dim has30K4eePrint As Boolean = False
        Dim scale_version As Version
        Dim comm_port As Dallaza.Communication.SerialPort
        Dim is_open As Boolean

        CommunicationFlag = True
        Me.SetCursor(Cursors.WaitCursor)

        ' Without a shared port, a new one is built from Port.xml; with one, its open state is
        ' remembered so EndGetInfo can restore it.
        If FMain.CommunicationPort Is Nothing Then
            Dim rs232 As Dallaza.Communication.Rs232
            rs232 = Dallaza.Communication.Rs232.DeSerializePort("Port.xml")
            comm_port = New Dallaza.Communication.SerialPort(rs232)
        Else
            comm_port = FMain.CommunicationPort
            is_open = comm_port.IsOpen
        End If
        Dim check_version_tries As Integer = 0
        Dim version_ok As Boolean

        ' The version read is tried at most three times; a failure on the third shows the
        ' communication error.
        Do
            scale_version = New Version
            version_ok = scale_version.Read(comm_port)
            check_version_tries += 1
        Loop Until version_ok OrElse check_version_tries >= 3

        If version_ok Then
            Dim xml_heading, xml_archive, xml_print, xml_setup As String
            scale_version.COM_Data = "0000"

            xml_heading = "0"
            xml_setup = "0"
            xml_print = "0"
            xml_archive = "0"
            ' Capabilities are kept as 0 or 1 strings and later become the Y or N values of the
            ' VERSION section. MOTOROLA support is queried only when print is supported.
            If FScale.HasHeadings(comm_port) Then xml_heading = "1"
            If FScale.HasSetup(comm_port) Then xml_setup = "1"
            If FScale.HasPrint(comm_port) Then
                xml_print = "1"
                has30K4eePrint = FScale.HasMotorolaSupport(comm_port)
            End If
            If FScale.HasArchive(comm_port) Then xml_archive = "1"

            scale.Version.ay = scale_version.ay
            ' Language ID of the scale; cTemp_CompileArchives also needs it while the command
            ' below runs, so it is set before Start.
            mScaleLanguageID = scale_version.Language

            ' Looked up from Language\Languages.ini. It is Nothing when the ID is unknown, and
            ' then an empty language name is used for archive names.
            Dim scale_language As Dallaza.Dictionary.Dictionary.SLanguage = Dallaza.Dictionary.Dictionary.LanguageInfoFromID(Application.StartupPath & "\Language\Languages.ini", mScaleLanguageID)

            If xml_archive = "1" Then
                'Reading archive structure
                cTemp = New Dallaza.Instruments.CommCommandReadArchivesStructure(comm_port)
                ' Cleared first so that only a successful parse in cTemp_CompileArchives during
                ' this read can set it.
                mXmlArcsValid = False
                cTemp.Start(2000)

                ' Polled every 100 ms until the command reports Done; the form does not respond
                ' meanwhile.
                While cTemp.Done = False
                    System.Threading.Thread.Sleep(100)
                End While

                ' Number 0 means the command finished without error; a parse or checksum failure
                ' still shows as the invalid-structure message below.
                If cTemp.LastException.Number = 0 Then
                    If mXmlArcsValid Then
                        Dim arc_lang_name As String
                        Dim temp_xml_arcs As System.Xml.XmlDocument

                        arc_lang_name = If(scale_language Is Nothing, "", scale_language.LanguageName)

                        temp_xml_arcs = New System.Xml.XmlDocument
                        Dim element_arcs As System.Xml.XmlNode

                        element_arcs = temp_xml_arcs.CreateElement("ARCS")
                        temp_xml_arcs.AppendChild(element_arcs)

                        ' Rebuilds the received structure under a new ARCS root, wrapping each
                        ' NAME's text in a LANGUAGE element tagged with the scale's language name;
                        ' the result replaces mXmlArcsDocument.
                        RecursiveCopy(temp_xml_arcs, element_arcs, mXmlArcsDocument.LastChild, arc_lang_name)
                        mXmlArcsDocument = temp_xml_arcs

                    Else
                        MessageBox.Show("Archive structure error", "Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
                        EndGetInfo(comm_port, is_open)
                        Return
                    End If
                Else
                    MessageBox.Show("Receive archive structure error", "Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
                    EndGetInfo(comm_port, is_open)
                    Return
                End If
            End If


            Dim setup As New Setup(scale)
            Dim xml_setup_file As String
            Dim aft As String

            xml_setup_file = setup.XmlSetupFile

            ' An empty path, or the generic setups\setup.xml compared case-insensitively, leads to
            ' the name prompt in the else branch.
            If xml_setup_file <> "" AndAlso xml_setup_file.ToLower <> (Application.StartupPath & "\setups\setup.xml").ToLower Then
                ' Takes the part after the last backslash as the file name.
                aft = xml_setup_file.Split("\")(xml_setup_file.Split("\").GetUpperBound(0))
                Dim item_index As Integer
                Dim item_founded As Boolean = False
                For item_index = 0 To Me.lstXMLs.Items.Count - 1
                    If Me.lstXMLs.Items(item_index).Text.ToUpper(System.Globalization.CultureInfo.InvariantCulture) = aft.ToUpper(System.Globalization.CultureInfo.InvariantCulture) Then
                        Me.lstXMLs.Items(item_index).Selected = True
                        Me.lstXMLs.TopItem = Me.lstXMLs.Items(item_index)
                        item_founded = True
                        Exit For
                    End If
                Next
                ' A file not present in the list is graded from its full path and added.
                If Not item_founded Then
                    Dim item As System.Windows.Forms.ListViewItem = Me.CheckXmlFile(aft, xml_setup_file)
                    Me.lstXMLs.Items.Add(item)
                    item.Selected = True
                    Me.lstXMLs.TopItem = item
                End If
                Me.lstXMLs.Focus()
            Else
                Dim xml_default As String
                ' The default name joins four firmware fields of the version without separators
                ' and adds .XML.
                xml_default = scale.Version.Firmware_Name.ToString & scale.Version.Firmware_Release.ToString & scale.Version.Firmware_SubRelease.ToString & scale.Version.Firmware_BugRelease.ToString & ".XML"
                aft = InputBox("The xml file related to the connected scale does not exist, insert the name of the xml file", "XML file name", xml_default)

                If aft <> "" Then
                    ' The extension check is case-insensitive; .xml is added only when missing.
                    If Not aft.ToUpper(System.Globalization.CultureInfo.InvariantCulture).EndsWith(".XML") Then
                        aft &= ".xml"
                    End If
                    xml_setup_file = Application.StartupPath & "\setups\" & aft
                    Dim item As New System.Windows.Forms.ListViewItem
                    item.Text = aft
                    item.SubItems.Add("")
                    item.SubItems.Add("")
                    item.SubItems.Add("The file does no exist")
                    item.SubItems.Add("")
                    ' Image 3 marks a row for a file that does not exist yet; a later save creates
                    ' it.
                    item.ImageIndex = 3
                    Me.lstXMLs.Items.Add(item)
                    item.Selected = True
                    Me.lstXMLs.TopItem = item
                Else
                    xml_setup_file = ""
                End If

            End If

            ' Empty here means the user cancelled the name prompt, and nothing is built.
            If xml_setup_file <> "" Then
                Dim vecchio_setup_document As System.Xml.XmlDocument = Nothing
                Dim old_languages() As String = Nothing
                Dim scale_language_found As Boolean = False
                Dim vecchio_archive As System.Xml.XmlNode = Nothing
                Dim vecchio_setup As System.Xml.XmlNode = Nothing
                Dim vecchio_print As System.Xml.XmlNode = Nothing
                ' If the file exists, its LANGUAGES list and its archive, printmacros and setup
                ' sections are kept for merging. A load or read error drops the old document,
                ' though items already collected stay.
                If System.IO.File.Exists(xml_setup_file) Then
                    vecchio_setup_document = New System.Xml.XmlDocument
                    vecchio_setup_document.XmlResolver = Nothing
                    Try
                        vecchio_setup_document.Load(xml_setup_file)
                        Dim vecchio_version_node As System.Xml.XmlNode = vecchio_setup_document.LastChild.LastChild
                        If vecchio_version_node.Name.ToUpper(System.Globalization.CultureInfo.InvariantCulture) = "VERS" Then
                            Dim vecchio_version_attribute As String
                            vecchio_version_attribute = vecchio_version_node.Attributes("ver").Value
                            Dim vecchio_language_id As String
                            vecchio_language_id = vecchio_version_attribute.Substring(vecchio_version_attribute.Length - 2, 2)
                        End If
                        Dim root_element As System.Xml.XmlNode
                        For Each root_element In vecchio_version_node.ChildNodes
                            If root_element.Name.ToUpper(System.Globalization.CultureInfo.InvariantCulture) = "ENV" Then
                                Dim sec_name As String
                                sec_name = root_element.Attributes("name").Value.ToUpper(System.Globalization.CultureInfo.InvariantCulture)
                                Select Case sec_name
                                    Case "VERSION"
                                        Dim el As Xml.XmlNode

                                        For Each el In root_element.ChildNodes
                                            If el.Name.ToUpper(System.Globalization.CultureInfo.InvariantCulture) = "LANGUAGES" Then
                                                Dim el_content() As String
                                                ' The comma list is uppercased item by item, and
                                                ' scale_language_found records whether the scale's
                                                ' ID, compared as read, is among them.
                                                el_content = el.InnerXml.Split(",")
                                                If el_content.Length > 0 Then
                                                    ReDim old_languages(el_content.Length - 1)
                                                    Dim i As Integer
                                                    For i = 0 To el_content.Length - 1
                                                        old_languages(i) = el_content(i).ToUpper(System.Globalization.CultureInfo.InvariantCulture)
                                                        If old_languages(i) = mScaleLanguageID Then
                                                            scale_language_found = True
                                                        End If
                                                    Next
                                                End If
                                            End If

                                        Next
                                    ' The remembered nodes still belong to the old document; their
                                    ' InnerXml is copied later, not the nodes themselves.
                                    Case "ARCHIVE"
                                        vecchio_archive = root_element
                                    Case "PRINTMACROS"
                                        vecchio_print = root_element
                                    Case "SETUP"
                                        vecchio_setup = root_element
                                    Case "RAM"
                                End Select
                            End If
                        Next

                    Catch ex As Exception
                        vecchio_setup_document = Nothing
                    End Try
                End If


                ' Builds root, SET and VERS in that order so VERS is the last child of the last
                ' top-level node, where the VERS readers of this form look for it.
                mXmlDoc = New System.Xml.XmlDocument
                Dim root_element_node As System.Xml.XmlNode
                Dim xml_set As System.Xml.XmlNode
                Dim vers_node As System.Xml.XmlNode
                Dim vers_attr As System.Xml.XmlAttribute
                Dim vers_info As String
                Dim env_part As System.Xml.XmlNode
                Dim env_attr As System.Xml.XmlAttribute

                root_element_node = mXmlDoc.CreateElement("root")
                mXmlDoc.AppendChild(root_element_node)

                xml_set = mXmlDoc.CreateElement("SET")
                xml_set.InnerXml = XML_SET_ELEM
                root_element_node.AppendChild(xml_set)

                vers_node = mXmlDoc.CreateElement("VERS")
                ' The ver base is the file name without extension, trimmed of trailing non-digit
                ' characters. Example: SW105AB.xml gives SW105.
                vers_info = aft.Substring(0, aft.Length - 4)
                Dim multi_language As Boolean = False
                ' A name without any digit is trimmed to an empty string.
                While vers_info <> "" AndAlso Not IsNumeric(vers_info.Substring(vers_info.Length - 1, 1))
                    vers_info = vers_info.Substring(0, vers_info.Length - 1)
                End While
                ' The file counts as multi-language when the old LANGUAGES list holds any ID other
                ' than the scale's; ver then ends in XX instead of the scale's ID.
                If Not old_languages Is Nothing Then
                    Dim i As Integer
                    For i = 0 To old_languages.Length - 1
                        If old_languages(i) <> mScaleLanguageID.ToUpper(System.Globalization.CultureInfo.InvariantCulture) Then
                            multi_language = True
                            Exit For
                        End If
                    Next
                    If multi_language Then
                        vers_info = vers_info & "XX"
                    Else
                        vers_info = vers_info & mScaleLanguageID
                    End If
                Else
                    vers_info = vers_info & mScaleLanguageID
                End If

                vers_attr = mXmlDoc.CreateAttribute("ver")
                vers_attr.Value = vers_info
                vers_node.Attributes.Append(vers_attr)
                root_element_node.AppendChild(vers_node)

                env_part = mXmlDoc.CreateElement("ENV")
                env_attr = mXmlDoc.CreateAttribute("name")
                env_attr.Value = "version"
                env_part.Attributes.Append(env_attr)
                Dim relf_node As System.Xml.XmlNode
                relf_node = mXmlDoc.CreateElement("RELF")
                ' RELF is the scale's ay value without its last four characters; for
                ' multi-language files, characters 18 and 19 become XX.
                Dim relf_info As String = scale.Version.ay.Substring(0, scale.Version.ay.Length - 4)
                If multi_language Then
                    relf_info = relf_info.Substring(0, 18) & "XX" & relf_info.Substring(20)
                End If
                relf_node.InnerXml = relf_info
                env_part.AppendChild(relf_node)
                Dim languages_node As System.Xml.XmlNode
                languages_node = mXmlDoc.CreateElement("LANGUAGES")
                ' Examples with scale ID B2: old list A1,B2 stays A1,B2; old A1 becomes A1,B2; old
                ' B2 alone, or no old file, gives B2.
                Dim all_languages As String = ""
                If multi_language Then
                    Dim i As Integer
                    For i = 0 To old_languages.Length - 1
                        all_languages &= old_languages(i)
                        If i < old_languages.Length - 1 Then
                            all_languages &= ","
                        End If
                    Next
                End If
                If scale_language_found = False OrElse all_languages = "" Then
                    If all_languages <> "" Then all_languages &= ","
                    all_languages &= mScaleLanguageID
                End If
                languages_node.InnerXml = all_languages
                env_part.AppendChild(languages_node)
                Dim archive_node As System.Xml.XmlNode
                archive_node = mXmlDoc.CreateElement("ARCHIVE")
                ' Each capability becomes Y or N, giving the elements XmlVersOk requires; MOTOROLA
                ' is written only when printing is supported, matching its warning rule.
                If xml_archive = "1" Then
                    archive_node.InnerXml = "Y"
                Else
                    archive_node.InnerXml = "N"
                End If
                env_part.AppendChild(archive_node)
                Dim print_node As System.Xml.XmlNode
                print_node = mXmlDoc.CreateElement("PRINT")
                If xml_print = "1" Then
                    print_node.InnerXml = "Y"
                Else
                    print_node.InnerXml = "N"
                End If
                env_part.AppendChild(print_node)
                If xml_print = "1" Then
                    Dim motorola_node As System.Xml.XmlNode
                    motorola_node = mXmlDoc.CreateElement("MOTOROLA")
                    If has30K4eePrint Then
                        motorola_node.InnerXml = "Y"
                    Else
                        motorola_node.InnerXml = "N"
                    End If
                    env_part.AppendChild(motorola_node)
                End If
                Dim setup_node As System.Xml.XmlNode
                setup_node = mXmlDoc.CreateElement("SETUP")
                If xml_setup = "1" Then
                    setup_node.InnerXml = "Y"
                Else
                    setup_node.InnerXml = "N"
                End If
                env_part.AppendChild(setup_node)

                Dim head_node As System.Xml.XmlNode
                head_node = mXmlDoc.CreateElement("HEAD")
                If xml_heading = "1" Then
                    head_node.InnerXml = "Y"
                Else
                    head_node.InnerXml = "N"
                End If
                env_part.AppendChild(head_node)

                vers_node.AppendChild(env_part)

                If xml_archive = "1" Then

                    Dim env_arc_part As System.Xml.XmlNode
                    Dim env_arc_attr As System.Xml.XmlAttribute

                    env_arc_part = mXmlDoc.CreateElement("ENV")
                    env_arc_attr = mXmlDoc.CreateAttribute("name")
                    env_arc_attr.Value = "archive"
                    env_arc_part.Attributes.Append(env_arc_attr)

                    Dim nuova_archiviazione As Xml.XmlDocument
                    Dim root_archive_node As Xml.XmlNode

                    nuova_archiviazione = New Xml.XmlDocument
                    root_archive_node = nuova_archiviazione.CreateElement("ARCS")
                    nuova_archiviazione.AppendChild(root_archive_node)
                    ' Both merge counters are reset so NAME pairing starts at the first name and
                    ' the language prompt can appear once for this build.
                    last_name_index = 0
                    mArcUnknownLanguage = ""
                    ' With no old archive section, the received structure is used as is; otherwise
                    ' the old structure is walked and its names are updated from the received one.
                    RecursiveArchiveFusion(nuova_archiviazione, vecchio_archive, mXmlArcsDocument.LastChild, root_archive_node)
                    ' Copying the small document's whole XML puts a single ARCS child in the ENV,
                    ' the shape ViewElements and XmlVersOk expect.
                    env_arc_part.InnerXml = nuova_archiviazione.InnerXml

                    vers_node.AppendChild(env_arc_part)
                End If


                ' Print macros and setup are copied verbatim from the old file when it had them; a
                ' RAM section is not carried over.
                If Not vecchio_print Is Nothing Then
                    Dim env_printmacro_part As System.Xml.XmlNode
                    Dim env_printmacro_attr As System.Xml.XmlAttribute

                    env_printmacro_part = mXmlDoc.CreateElement("ENV")
                    env_printmacro_attr = mXmlDoc.CreateAttribute("name")
                    env_printmacro_attr.Value = "printmacros"
                    env_printmacro_part.Attributes.Append(env_printmacro_attr)
                    env_printmacro_part.InnerXml = vecchio_print.InnerXml
                    vers_node.AppendChild(env_printmacro_part)
                End If

                If Not vecchio_setup Is Nothing Then

                    Dim env_setup_part As System.Xml.XmlNode
                    Dim env_setup_attr As System.Xml.XmlAttribute

                    env_setup_part = mXmlDoc.CreateElement("ENV")
                    env_setup_attr = mXmlDoc.CreateAttribute("name")
                    env_setup_attr.Value = "setup"
                    env_setup_part.Attributes.Append(env_setup_attr)
                    env_setup_part.InnerXml = vecchio_setup.InnerXml
                    vers_node.AppendChild(env_setup_part)

                End If

                ' Requires a selected row, which both branches above provide.
                Me.lstXMLs.SelectedItems(0).SubItems(XML_SUBITEMS.XML_SUBITEM_VERS).Text = vers_info

                Dim sec As System.Xml.XmlNode
                Dim item As System.Windows.Forms.ListViewItem
                Me.lstSections.Items.Clear()

                ' The freshly built VERS holds no comments, so every child has a name attribute.
                mXmlVers = mXmlDoc.LastChild.LastChild
                For Each sec In mXmlVers.ChildNodes
                    item = New System.Windows.Forms.ListViewItem
                    Me.lstSections.Items.Add(sec.Attributes("name").Value)
                Next

                Me.lstElements.Items.Clear()
                If Me.lstSections.Items.Count > 0 Then
                    Me.lstSections.Items(0).Selected = True
                    ViewElements()
                End If
                ' The new document exists only in memory until Save; selecting another file
                ' discards it.
                mXmlModified = True
                Me.btnSave.Enabled = True

                ' PerformClick runs btnCheck_Click to grade the new document immediately.
                Me.btnCheck.PerformClick()


            End If
        Else
            MessageBox.Show(Me, FMain.Dictionary.GetText("TXT_PRN_CONFAILED", DTXT_PRN_CONFAILED), FMain.Dictionary.GetText("TXT_COMMUNICATION_ERROR", DTXT_COMMUNICATION_ERROR), MessageBoxButtons.OK, MessageBoxIcon.Error)
        End If

        EndGetInfo(comm_port, is_open)
    End Sub

    ''' <summary>
    ''' Ends btnGetInfo_Click: a port built from Port.xml is closed, the shared port only if it was
    ''' closed on entry, and the busy flag and cursor are reset.
    ''' </summary>
    Private Sub EndGetInfo(ByVal comm_port As Dallaza.Communication.SerialPort, ByVal is_open As Boolean)
        If FMain.CommunicationPort Is Nothing OrElse is_open = False Then
            comm_port.Close()
        End If
        CommunicationFlag = False
        Me.SetCursor(Cursors.Default)
    End Sub

    ''' <summary>
    ''' Copies the structure under from_elem into dest_elem, element names only, without attributes.
    ''' Each NAME becomes a NAME holding one LANGUAGE element with the given language attribute and
    ''' the original text; an empty NAME prompts the user, and an empty answer gives -UNKNOWN-. Any
    ''' other node with children is recreated and copied recursively, and a leaf sets dest_elem's
    ''' text to its own.
    ''' </summary>
    Private Sub RecursiveCopy(ByVal dest_document As Xml.XmlDocument, ByRef dest_elem As Xml.XmlNode, ByVal from_elem As Xml.XmlNode, ByVal language As String)
        Dim origine As System.Xml.XmlNode

        For Each origine In from_elem.ChildNodes
            If origine.Name.ToUpper(System.Globalization.CultureInfo.InvariantCulture) = "NAME" Then
                Dim name_str As String
                name_str = origine.InnerXml
                If name_str = "" Then
                    Dim parent_name As String = origine.ParentNode.Name
                    name_str = InputBox("The name of the node '" & parent_name & "' is empty. Insert a name", "NAME")
                    If name_str = "" Then
                        name_str = "-UNKNOWN-"
                    End If
                End If
                Dim new_node As System.Xml.XmlNode
                Dim new_sub As System.Xml.XmlNode
                Dim new_attr As Xml.XmlAttribute
                new_node = dest_document.CreateElement("NAME")
                new_sub = dest_document.CreateElement("LANGUAGE")
                new_attr = dest_document.CreateAttribute("language")
                new_attr.Value = language
                new_sub.Attributes.Append(new_attr)
                new_sub.InnerXml = name_str
                new_node.AppendChild(new_sub)
                dest_elem.AppendChild(new_node)
            ElseIf origine.HasChildNodes AndAlso TypeOf origine IsNot Xml.XmlText Then
                Dim new_node As System.Xml.XmlNode
                new_node = dest_document.CreateElement(origine.Name)
                dest_elem.AppendChild(new_node)
                RecursiveCopy(dest_document, new_node, origine, language)
            Else
                ' Setting InnerText replaces dest_elem's content; for an element whose only child
                ' is text, this copies its value.
                dest_elem.InnerText = origine.InnerText
            End If
        Next
    End Sub

    ''' <summary>
    ''' Merges the old archive section (archive_ref) with the newly read structure (archive_add)
    ''' into dest_elem. Without an old section, the new content is copied wholesale. Otherwise the
    ''' old tree gives the shape, and each NAME is paired with the new NAME at the same position in
    ''' document order. Elements of the new structure with no counterpart in the old tree are not
    ''' added.
    ''' </summary>
    Private Sub RecursiveArchiveFusion(ByVal dest_document As Xml.XmlDocument, ByVal archive_ref As System.Xml.XmlNode, ByVal archive_add As System.Xml.XmlNode, ByRef dest_elem As System.Xml.XmlNode)
        If archive_ref Is Nothing Then
            dest_elem.InnerXml = archive_add.InnerXml
        Else
            Dim origine As System.Xml.XmlNode

            For Each origine In archive_ref.ChildNodes
                If origine.Name.ToUpper(System.Globalization.CultureInfo.InvariantCulture) = "NAME" Then
                    Dim new_node As System.Xml.XmlNode
                    new_node = dest_document.CreateElement("NAME")
                    found_names = 0
                    Dim rcsearch As System.Xml.XmlNode
                    ' Pairs by order: the n-th NAME of the old tree takes the language text of the
                    ' n-th NAME found by RecursiveNameSearch. If the new tree has fewer names, the
                    ' search returns Nothing and add_lang stays empty.
                    rcsearch = RecursiveNameSearch(archive_add, last_name_index)
                    last_name_index += 1
                    Dim add_lang As String = ""
                    Dim add_lang_text As String = ""

                    If Not rcsearch Is Nothing Then
                        add_lang = rcsearch.Attributes("language").Value
                        add_lang_text = rcsearch.InnerXml
                    End If

                    Dim ref_lang As String = ""
                    Dim ref_lang_text As String = ""
                    Dim found_language As Boolean

                    found_language = False
                    Dim lang_elem As System.Xml.XmlNode
                    ' Each old LANGUAGE is kept, except that the one whose language equals the
                    ' received language takes the received text. Example: old A:x and B:y with
                    ' received B:z give A:x and B:z; received C:z gives A:x, B:y, C:z.
                    For Each lang_elem In origine
                        ' A child without attributes is a text node, i.e. an old name without
                        ' LANGUAGE elements. The user is asked once for its language, Unknown if
                        ' left empty, and the answer is reused for the rest of this merge.
                        If lang_elem.Attributes Is Nothing Then
                            If mArcUnknownLanguage = "" Then
                                ref_lang = InputBox("The present archive has not got a language." & Chr(13) & Chr(10) & "Insert the name of the language to use.", "ARCHIVE LANGUAGE")
                                If ref_lang = "" Then
                                    ref_lang = "Unknown"
                                End If
                                mArcUnknownLanguage = ref_lang
                            Else
                                ref_lang = mArcUnknownLanguage
                            End If
                        Else
                            ref_lang = lang_elem.Attributes("language").Value
                        End If
                        ref_lang_text = lang_elem.InnerText

                        Dim new_lang_node As System.Xml.XmlNode
                        Dim temp_attr As System.Xml.XmlAttribute
                        new_lang_node = dest_document.CreateElement("LANGUAGE")
                        temp_attr = dest_document.CreateAttribute("language")

                        If ref_lang <> add_lang Then
                            temp_attr.Value = ref_lang
                            new_lang_node.Attributes.Append(temp_attr)
                            new_lang_node.InnerXml = ref_lang_text
                        Else
                            temp_attr.Value = add_lang
                            new_lang_node.Attributes.Append(temp_attr)
                            new_lang_node.InnerXml = add_lang_text
                            found_language = True
                        End If
                        new_node.AppendChild(new_lang_node)
                    Next

                    ' Adds the received language when no old entry had it.
                    If Not found_language Then
                        Dim new_lang_node As System.Xml.XmlNode
                        Dim temp_attr As System.Xml.XmlAttribute
                        new_lang_node = dest_document.CreateElement("LANGUAGE")
                        temp_attr = dest_document.CreateAttribute("language")
                        temp_attr.Value = add_lang
                        new_lang_node.Attributes.Append(temp_attr)
                        new_lang_node.InnerXml = add_lang_text
                        new_node.AppendChild(new_lang_node)
                    End If

                    dest_elem.AppendChild(new_node)

                ElseIf origine.HasChildNodes AndAlso TypeOf origine IsNot Xml.XmlText Then
                    Dim new_node As System.Xml.XmlNode
                    'Special case to avoid double 'ARCS' element
                    If origine.Name.ToUpper(System.Globalization.CultureInfo.InvariantCulture) <> "ARCS" Then
                        new_node = dest_document.CreateElement(origine.Name)
                        dest_elem.AppendChild(new_node)
                    Else
                        new_node = dest_elem
                    End If
                    RecursiveArchiveFusion(dest_document, origine, archive_add, new_node)
                Else
                    ' Leaf text, such as an ANUM value, is copied from the old tree, not from the
                    ' received one.
                    dest_elem.InnerText = origine.InnerText
                End If
            Next

        End If

    End Sub

    ''' <summary>
    ''' Depth-first search of archive_add for the NAME at position name_index, counting from 0 in
    ''' document order. It returns that NAME's last child, the LANGUAGE element in structures built
    ''' by RecursiveCopy. found_names must be 0 before the top-level call. Example: index 2 returns
    ''' the third NAME found.
    ''' </summary>
    Private Function RecursiveNameSearch(ByVal archive_add As System.Xml.XmlNode, ByVal name_index As Integer) As System.Xml.XmlNode
        Dim origine As System.Xml.XmlNode

        For Each origine In archive_add.ChildNodes
            If origine.Name.ToUpper(System.Globalization.CultureInfo.InvariantCulture) = "NAME" Then
                If found_names = name_index Then
                    Return origine.LastChild
                Else
                    found_names += 1
                End If
            ElseIf origine.HasChildNodes AndAlso TypeOf origine IsNot Xml.XmlText Then
                Dim result As System.Xml.XmlNode
                result = RecursiveNameSearch(origine, name_index)
                If Not result Is Nothing Then
                    Return result
                End If
            End If
        Next

        Return Nothing
    End Function

    ''' <summary>
    ''' Handles the structure text received by cTemp: checks its checksum, converts the text from
    ''' the scale language's code page to a string, and parses it into mXmlArcsDocument.
    ''' mXmlArcsValid becomes True only when both steps succeed; a checksum mismatch leaves it as
    ''' btnGetInfo_Click set it.
    ''' </summary>
    Private Sub cTemp_CompileArchives(ByVal e As Dallaza.Communication.CommCommandValidateEventArgs) Handles cTemp.CompileArchives
        Dim add485 As String
        Dim struttura, checksum_str As String

        add485 = e.Match.Groups("add485").Value
        struttura = e.Match.Groups("Structure").Value
        checksum_str = e.Match.Groups("Checksum").Value

        Dim hencode As New Dallaza.HexEncoding
        Dim scale_lang As Dallaza.Dictionary.Dictionary.SLanguage = Dallaza.Dictionary.Dictionary.LanguageInfoFromID(Application.StartupPath & "\Language\Languages.ini", mScaleLanguageID)
        ' The scale's language decides the code page; an unknown language falls back to code page
        ' 1252.
        Dim this_language_encoder As System.Text.Encoding = System.Text.Encoding.GetEncoding(If(scale_lang Is Nothing, 1252, scale_lang.LanguageWindCode))
        Dim unicode_encoder As New System.Text.UnicodeEncoding
        Dim i As Integer

        Dim checksum As Integer
        checksum = 0
        ' The checksum is the sum of the character codes of the two address characters, when
        ' present, and of every structure character, modulo 256, compared with the byte given as
        ' hex. Example: structure AB without address sums 65 + 66 = 131, which must arrive as 83.
        If add485 <> "" Then
            checksum += AscW(add485.Substring(0, 1)) + AscW(add485.Substring(1, 1))
        End If

        For i = 0 To struttura.Length - 1
            checksum += AscW(struttura.Substring(i, 1))
        Next
        checksum = checksum Mod 256
        If checksum = hencode.HexToByte(checksum_str) Then
            ' Each character is treated as one raw byte, as CByte requires a code of 255 or less;
            ' the bytes are then decoded with the language's code page into UTF-16 and read back
            ' as a string.
            Dim vecchio_ascii(struttura.Length - 1) As Byte
            For i = 0 To struttura.Length - 1
                Dim temp_byte As Byte
                temp_byte = CByte(AscW(struttura.Substring(i, 1)))
                vecchio_ascii(i) = temp_byte
            Next

            Dim vecchio_this_encoded() As Byte = System.Text.Encoding.Convert(this_language_encoder, unicode_encoder, vecchio_ascii)
            Dim vecchio_unicode_string As String = unicode_encoder.GetString(vecchio_this_encoded)

            mXmlArcsDocument = New System.Xml.XmlDocument
            mXmlArcsDocument.XmlResolver = Nothing
            Try
                ' Invalid XML is caught and marks the structure invalid instead of raising.
                mXmlArcsDocument.InnerXml = vecchio_unicode_string

                mXmlArcsValid = True
            Catch ex As Exception
                mXmlArcsValid = False
            End Try

        End If

    End Sub

    ''' <summary>
    ''' Edits XMLVER of the first SET element in memory; the list cell shows the new value and Save
    ''' is enabled. When SET has no XMLVER, SET is rebuilt with XMLVER first, followed by copies of
    ''' its children that carry their names and inner XML but not their attributes.
    ''' </summary>
    Private Sub btnChangeXmlVersion_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnChangeXmlVersion.Click
        Dim xml_elem As System.Xml.XmlNode
        Dim xmlver As String = ""
        Dim xml_set As System.Xml.XmlNode = Nothing
        Dim xml_xmlver As System.Xml.XmlNode = Nothing

        For Each xml_elem In mXmlDoc.LastChild.ChildNodes
            If xml_elem.Name.ToUpper(System.Globalization.CultureInfo.InvariantCulture) = "SET" Then
                xml_set = xml_elem
                For Each subelem As System.Xml.XmlNode In xml_elem
                    If subelem.Name.ToUpper(System.Globalization.CultureInfo.InvariantCulture) = "XMLVER" Then
                        xmlver = subelem.InnerXml
                        xml_xmlver = subelem
                        Exit For
                    End If
                Next
                Exit For
            End If
        Next

        Dim new_xmlver As String
        new_xmlver = InputBox("Insert the XML version", "XML version", xmlver)

        ' Cancel or an empty answer changes nothing.
        If new_xmlver <> "" Then
            If Not xml_xmlver Is Nothing Then
                xml_xmlver.InnerXml = new_xmlver
            ElseIf Not xml_set Is Nothing Then
                Dim new_set As System.Xml.XmlNode
                Dim new_xmlver_node As System.Xml.XmlNode

                new_set = mXmlDoc.CreateElement("SET")
                new_xmlver_node = mXmlDoc.CreateElement("XMLVER")
                new_xmlver_node.InnerXml = new_xmlver
                new_set.AppendChild(new_xmlver_node)
                Dim subelem As System.Xml.XmlNode
                For Each subelem In xml_set.ChildNodes
                    Dim new_node As System.Xml.XmlNode
                    new_node = mXmlDoc.CreateElement(subelem.Name)
                    new_node.InnerXml = subelem.InnerXml
                    new_set.AppendChild(new_node)
                Next
                xml_set.InnerXml = new_set.InnerXml
            End If
            ' Requires a selected file row.
            Me.lstXMLs.SelectedItems(0).SubItems(XML_SUBITEMS.XML_SUBITEM_XMLVER).Text = new_xmlver
            mXmlModified = True
            Me.btnSave.Enabled = True
        End If


    End Sub
End Class
