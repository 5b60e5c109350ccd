''' <summary>
''' Represents one weighing scale stored as a row in the SCALES table. Its child collections
''' (setups, print vectors, basics, display formats, databases, headers and attachments) are built
''' lazily and become the tree items shown under it. Save, Delete and the ID constructor move the
''' record to and from a DataManager. CopyScale and AggiornaDb clone a scale together with all rows
''' it owns, either inside the current database or into another database file for export. Capability
''' queries such as LoadMacros, PrintFormats, DisplayFormat and the version and start-number
''' functions read the scale's setup XML file and cache their answers in fields that start as -1,
''' Nothing or False. Other methods talk to the device through a SerialPort, or compare
''' ArchivesStructure with NewArchivesStructure and move table data across through CSV files.
''' </summary>
Public Class Scale
    Inherits Base

    ''' <summary>
    ''' Database ID of the SCALES row. Zero means the scale has not been stored yet. In that case
    ''' Save inserts instead of updating, and Delete does nothing.
    ''' </summary>
    Private m_ID As Integer
    Private m_IDCST As Integer
    ''' <summary>
    ''' Name shown for the scale in the tree, the list and VName. CopyItem fills it from the copy
    ''' dialog's description. m_SerialNumber is separate: it holds the device serial number that
    ''' TestItem compares with the one read from the connected scale.
    ''' </summary>
    Private m_SN As String = ""
    Private m_SerialNumber As String = ""
    Private m_Notes As String = ""
    ''' <summary>
    ''' Save writes its ay string to SCL_VERSION. Its COM_Data flags, firmware name and language
    ''' decide which children Items builds, what the Has* checks return and which language entry is
    ''' looked up in Languages.ini.
    ''' </summary>
    Private m_Version As New Version
    ''' <summary>
    ''' Code page stored in SCL_INSLANGUAGE. Any value above zero overrides the one derived from the
    ''' version language in GetCodePage and GetIsoCode, while zero lets the language lookup decide.
    ''' </summary>
    Private m_CodePage As Integer
    Private m_Language As String = ""
    Private m_Setups As Setups
    Private m_PrintVectors As PrintVectors
    Private m_Basics As Basics
    Private m_DisplayFormats As DisplayFormats
    Private m_ArchivesStructure As ArchivesStructure
    ''' <summary>
    ''' Second archive structure that callers supply for comparison or migration. This class never
    ''' creates it. SameStructure, UpdateStructure, TableNameLinks and the archive-linking methods
    ''' read it side by side with m_ArchivesStructure.
    ''' </summary>
    Private m_NewArchivesStructure As ArchivesStructure

    Private m_Databases As Databases
    Private m_Macros As Macros
    Private m_DisplayCommands As DisplayCommands
    ''' <summary>
    ''' Help links, styles and the default style read from the setup XML. Styles must already be in
    ''' m_PrintBlockStyles when a macro or link is parsed, because the style lookup happens at parse
    ''' time.
    ''' </summary>
    Private m_DisplayLinks As List(Of HtmlLink)
    Private m_PrintBlockLinks As List(Of HtmlLink)
    Private m_PrintBlockStyles As List(Of HtmlStyle)
    Private m_PrintBlockDefaultStyle As HtmlStyle
    Private m_Customer As Customer
    Private m_Headers As Headers
    ''' <summary>
    ''' Set at the start of LoadMacros, so the setup file is parsed at most once per instance, even
    ''' when loading or parsing fails.
    ''' </summary>
    Private mLoadedMacros As Boolean
    ''' <summary>
    ''' Tri-state caches for values read from the setup XML. A negative value means not read yet;
    ''' otherwise the function returns the stored value without touching the file again.
    ''' </summary>
    Private m_MotorolaSupport As Integer = -1
    Private m_PrintBlocksStart As Integer = -1
    Private m_ParameterPrintBlocksStart As Integer = -1
    ''' <summary>
    ''' Nothing until DisplayFormat first runs. After that it is cached even when empty, so a
    ''' missing or unreadable setup file is not retried.
    ''' </summary>
    Private m_DisplayFormat As List(Of Integer)
    Private mLoadedDisplayFormatCommands As Boolean
    ''' <summary>
    ''' Total number of table records and number processed so far during UpdateStructure.
    ''' UpdateStructureProgress turns these two counters into OnProgress events.
    ''' </summary>
    Private m_ExportRecords, m_ExportedRecords As Integer
    Private m_Attachments As Attachments
    ''' <summary>
    ''' Progress window that ExportItem sets before copying. AggiornaDb reports progress only while
    ''' this field is not Nothing.
    ''' </summary>
    Private mFWait As FWait
    Private m_PrintFormats As List(Of PrintFormatDescription)
    ''' <summary>
    ''' Port configuration saved as XML in SCL_COMPORT. When it is Nothing, Save writes an empty
    ''' string, and the constructor reads an empty string back as no port.
    ''' </summary>
    Private m_LinkedPort As Dallaza.Communication.SerialPort
    Private m_OimlSupport As Integer = -1
    Private m_BasicVersion As Integer = -1
    Private m_TokensVersion As Integer = -1
    ''' <summary>
    ''' Cached result of LinkedInstrument. An empty string means not found yet, so the lookup runs
    ''' again on the next call.
    ''' </summary>
    Private m_LinkedInstrument As String = ""
    ''' <summary>
    ''' Set only while the PrintFormats getter parses the setup file. HasComFormats forces that
    ''' parse before reading it.
    ''' </summary>
    Private m_HasComFormats As Boolean

    ''' <summary>
    ''' Default English texts. The code below passes the same literals inline to
    ''' FMain.Dictionary.GetText as fallbacks next to their TXT_ keys.
    ''' </summary>
    Private Const DTXT_TEST_SCALE As String = "Test selected scale"
    Private Const DTXT_COPY_SCALE As String = "Copy selected scale"
    Private Const DTXT_EDIT_SCALE As String = "Edit selected scale"
    Private Const DTXT_NEW_SCALE_SN As String = "Insert new scale's serial number"
    Private Const DTXT_COPY_SCALE_TITLE As String = "Copy scale"
    Private Const DTXT_EXPORT_SCALE As String = "Export selected scale"
    Private Const DTXT_IMPORT_SCALE As String = "Import selected scale"
    Private Const DTXT_BACKUP_SCALE As String = "Backup selected scale"
    Private Const DTXT_CONNECTION_OK As String = "Connection verified!"
    Private Const DTXT_CONNECTION_OK_DIFFERENT_SN As String = "Connection verified!" & vbCrLf & "Different serial numbers!"
    Private Const DTXT_DIFFERENT_VER As String = "Connected scale's version isn't the same of the one found!"
    Private Const DTXT_CONNECTION_ERROR As String = "Connection failed!"
    Private Const DTXT_COMMUNICATION As String = "COMMUNICATION"
    Private Const DTXT_COMMUNICATION_ERROR As String = "COMMUNICATION ERROR"
    Private Const DTXT_CHECK_FIREWALL As String = "Check that the application is in the firewall outbound rules."
    Private Const DTXT_SCALE_EXPORT As String = "Scale export"
    Private Const DTXT_EXPORT_USINGDB As String = "You have selected the database currently in use from '{0}'.|Operation not allowed."
    Private Const DTXT_IMPORT1_USINGDB As String = "You have selected the database currently in use from '{0}'.|Operation not allowed."
    Private Const DTXT_EXPORTSCALE_ERROR As String = "Export scale error"
    Private Const DTXT_WAIT_SCALE_EXPORT As String = "Wait scale export..."

    ''' <summary>
    ''' Pairs an old archive name with the name of the archive it maps to in the new structure.
    ''' TableNameLinks fills both names upper-cased and trimmed, and UpdateStructure uses them to
    ''' pick the CSV file that feeds each new table.
    ''' </summary>
    Public Class CArcPair
        Public OldName As String
        Public NewName As String
        Public Sub New(ByVal old_name As String, ByVal new_name As String)
            OldName = old_name
            NewName = new_name
        End Sub
    End Class

    ''' <summary>
    ''' Linear search that returns the NewName of the first pair whose OldName matches exactly. It
    ''' returns an empty string when there is no match or the array is empty. The comparison is
    ''' case-sensitive, so callers pass names upper-cased and trimmed as TableNameLinks stores them.
    ''' </summary>
    Public Function GetNewName(ByVal pairs() As CArcPair, ByVal old_name As String) As String
        Dim i As Integer
        Dim ris As String = ""

        For i = 0 To pairs.Length - 1
            If pairs(i).OldName = old_name Then
                ris = pairs(i).NewName
                Exit For
            End If
        Next

        Return ris
    End Function

    ''' <summary>
    ''' Reverse of GetNewName: returns the OldName of the first pair whose NewName matches exactly,
    ''' or an empty string when none does.
    ''' </summary>
    Public Function GetOldName(ByVal pairs() As CArcPair, ByVal new_name As String) As String
        Dim i As Integer
        Dim ris As String = ""

        For i = 0 To pairs.Length - 1
            If pairs(i).NewName = new_name Then
                ris = pairs(i).OldName
                Exit For
            End If
        Next

        Return ris
    End Function

    ''' <summary>
    ''' Raised by UpdateStructureProgress. It passes the number of records processed so far and a
    ''' total of three times the record count gathered before the export.
    ''' </summary>
    Public Event OnProgress(ByVal index As Integer, ByVal total As Integer)

    ''' <summary>
    ''' A named help snippet whose Value is the HTML chosen for the UI language, with English as the
    ''' fallback. A style may be injected into its head.
    ''' </summary>
    Public Class HtmlLink
        Public Name As String
        Public Value As String
    End Class

    ''' <summary>
    ''' Name is the upper-cased element name taken from the STYLES section. Value is that element's
    ''' inner XML, which is inserted inside a &lt;head&gt; element.
    ''' </summary>
    Public Class HtmlStyle
        Public Name As String
        Public Value As String
    End Class

    ''' <summary>
    ''' Lets a List(Of PrintFormatDescription) be sorted by vector number, which is how PrintFormats
    ''' orders its result.
    ''' </summary>
    Public Class PrintFormatDescription
        Implements IComparable
        Public Index As Integer
        Public Description As String

        ''' <summary>
        ''' Orders by Index only. For example, Index 5 compared with Index 3 returns 1, and equal
        ''' indexes return 0. Nothing or any other type fails the TypeOf test and throws.
        ''' </summary>
        Public Function CompareTo(ByVal obj As Object) As Integer Implements IComparable.CompareTo
            If TypeOf obj Is PrintFormatDescription Then
                Dim p As PrintFormatDescription = DirectCast(obj, PrintFormatDescription)
                If Index > p.Index Then
                    Return 1
                End If
                If Index < p.Index Then
                    Return -1
                End If
                Return 0
            Else
                Throw New Exception("No a PrintFormatDescription object")
            End If
        End Function
    End Class

    ''' <summary>
    ''' Maps a row's ID in the source database (IndexOld) to the ID of its copy in the destination
    ''' database (IndexNew) while AggiornaDb copies databases, archives and vectors.
    ''' </summary>
    Public Class dIndex
        Private m_IndexOld As Integer
        Private m_IndexNew As Integer

        Public Property IndexOld() As Integer
            Get
                Return m_IndexOld
            End Get
            Set(ByVal value As Integer)
                m_IndexOld = value
            End Set
        End Property

        Public Property IndexNew() As Integer
            Get
                Return m_IndexNew
            End Get
            Set(ByVal value As Integer)
                m_IndexNew = value
            End Set
        End Property
    End Class

    ''' <summary>
    ''' Also assigned by UpdateCustomerDate, which reloads the customer from IDCST after Save or
    ''' Delete.
    ''' </summary>
    Public Property Customer() As Customer
        Set(ByVal value As Customer)
            m_Customer = value
        End Set
        Get
            Return m_Customer
        End Get
    End Property

    ''' <summary>
    ''' Joins firmware name, release.subrelease and language with spaces. For example, name ABC,
    ''' release 1, subrelease 2 and language EN give "ABC 1.2 EN". ListItem shows it as a column.
    ''' </summary>
    Public ReadOnly Property ObfuscatedVersion() As String
        Get
            Return m_Version.Firmware_Name & " " & m_Version.Firmware_Release & "." & m_Version.Firmware_SubRelease & " " & m_Version.Language
        End Get
    End Property

    ''' <summary>
    ''' Each child-collection getter creates its collection on first use and passes this scale to
    ''' it. Items first sets the backing field to Nothing, so the getter builds a fresh one.
    ''' </summary>
    Public ReadOnly Property Setups() As Setups
        Get
            If m_Setups Is Nothing Then m_Setups = New Setups(Me)
            Return m_Setups
        End Get
    End Property
    Public ReadOnly Property Headers() As Headers
        Get
            If m_Headers Is Nothing Then m_Headers = New Headers(Me)
            Return m_Headers
        End Get
    End Property
    Public ReadOnly Property PrintVectors() As PrintVectors
        Get
            If m_PrintVectors Is Nothing Then m_PrintVectors = New PrintVectors(Me)
            Return m_PrintVectors
        End Get
    End Property
    Public ReadOnly Property Basics() As Basics
        Get
            If m_Basics Is Nothing Then m_Basics = New Basics(Me)
            Return m_Basics
        End Get
    End Property
    Public ReadOnly Property DisplayFormats() As DisplayFormats
        Get
            If m_DisplayFormats Is Nothing Then m_DisplayFormats = New DisplayFormats(Me)
            Return m_DisplayFormats
        End Get
    End Property
    ''' <summary>
    ''' Runs LoadMacros on first access. LoadMacros assigns m_Macros before any of its returns, so
    ''' after that call the result is not Nothing even when the setup file could not be read.
    ''' </summary>
    Public ReadOnly Property Macros() As Macros
        Get
            If m_Macros Is Nothing Then
                LoadMacros()
            End If

            Return m_Macros
        End Get
    End Property
    ''' <summary>
    ''' The getter makes an empty list when none exists. Setting this property does not mark
    ''' LoadDisplayFormatCommands as done, and a later first call to LoadDisplayFormatCommands
    ''' replaces the list.
    ''' </summary>
    Public Property DisplayCommands() As DisplayCommands
        Set(ByVal value As DisplayCommands)
            m_DisplayCommands = value
        End Set
        Get
            If m_DisplayCommands Is Nothing Then
                m_DisplayCommands = New DisplayCommands
            End If
            Return m_DisplayCommands
        End Get
    End Property

    ''' <summary>
    ''' Stays Nothing until LoadMacros finds a LINKS section that contains at least one link with a
    ''' non-empty name.
    ''' </summary>
    Public Property PrintBlockLinks() As List(Of HtmlLink)
        Set(ByVal value As List(Of HtmlLink))
            m_PrintBlockLinks = value
        End Set
        Get
            Return m_PrintBlockLinks
        End Get
    End Property

    ''' <summary>
    ''' Stays Nothing until LoadDisplayFormatCommands finds a named link in the DISPLAYFORMAT
    ''' section.
    ''' </summary>
    Public Property DisplayLinks() As List(Of HtmlLink)
        Set(ByVal value As List(Of HtmlLink))
            m_DisplayLinks = value
        End Set
        Get
            Return m_DisplayLinks
        End Get
    End Property

    ''' <summary>
    ''' Loaded from storage by ID on first read. CopyScale assigns it directly, building it from the
    ''' source scale's structure.
    ''' </summary>
    Public Property ArchivesStructure() As ArchivesStructure
        Set(ByVal value As ArchivesStructure)
            m_ArchivesStructure = value
        End Set
        Get
            If m_ArchivesStructure Is Nothing Then m_ArchivesStructure = New ArchivesStructure(ID)
            Return m_ArchivesStructure
        End Get
    End Property

    ''' <summary>
    ''' Only holds what callers assign. The comparison and update methods read it without checking
    ''' for Nothing, except SameStructure and UpdateStructure.
    ''' </summary>
    Public Property NewArchivesStructure() As ArchivesStructure
        Set(ByVal value As ArchivesStructure)
            m_NewArchivesStructure = value
        End Set
        Get
            Return m_NewArchivesStructure
        End Get
    End Property

    Public ReadOnly Property Databases() As Databases
        Get
            If m_Databases Is Nothing Then m_Databases = New Databases(ID)
            Return m_Databases
        End Get
    End Property

    Public ReadOnly Property Attachments() As Attachments
        Get
            If m_Attachments Is Nothing Then m_Attachments = New Attachments(Me, Nothing)
            Return m_Attachments
        End Get
    End Property

    ''' <summary>
    ''' Drops the cached archive structure and databases and reads both again for the current ID.
    ''' Use it after the rows changed outside these objects.
    ''' </summary>
    Public Sub ReloadArchives()
        m_ArchivesStructure = New ArchivesStructure(ID)
        m_Databases = New Databases(ID)
    End Sub

    ''' <summary>
    ''' Scale name, not the device serial number (that is SerialNumber). Save converts it through
    ''' CText.ToUnicode, and the ID constructor reverses this with FromUnicode.
    ''' </summary>
    Public Property SN() As String
        Get
            SN = m_SN
        End Get
        Set(ByVal Value As String)
            m_SN = Value
        End Set
    End Property
    Public Property SerialNumber() As String
        Get
            Return m_SerialNumber
        End Get
        Set(ByVal Value As String)
            m_SerialNumber = Value
        End Set
    End Property
    Public Property Version() As Version
        Get
            Version = m_Version
        End Get
        Set(ByVal Value As Version)
            m_Version = Value
        End Set
    End Property

    Public Property IDCST() As Integer
        Get
            IDCST = m_IDCST
        End Get
        Set(ByVal Value As Integer)
            m_IDCST = Value
        End Set
    End Property

    Public Property Notes() As String
        Get
            Notes = m_Notes
        End Get
        Set(ByVal Value As String)
            m_Notes = Value
        End Set
    End Property

    ''' <summary>
    ''' Changing ID does not reload any cached children. Call ReloadArchives, or build a new Scale,
    ''' to see the rows of another ID.
    ''' </summary>
    Public Property ID() As Integer
        Get
            ID = m_ID
        End Get
        Set(ByVal Value As Integer)
            m_ID = Value
        End Set
    End Property


    Public Property CodePage() As Integer
        Get
            Return m_CodePage
        End Get
        Set(ByVal value As Integer)
            m_CodePage = value
        End Set
    End Property
    Public Property Language() As String
        Get
            Return m_Language
        End Get
        Set(ByVal value As String)
            m_Language = value
        End Set
    End Property
    ''' <summary>
    ''' Lets a caller hand a progress window to AggiornaDb, which counts its elements and advances
    ''' it as rows are copied.
    ''' </summary>
    Public Property FormFWait() As FWait
        Get
            Return mFWait
        End Get
        Set(ByVal value As FWait)
            mFWait = value
        End Set
    End Property

    ''' <summary>
    ''' Inserts when m_ID is 0 and otherwise updates the row with that ID. Both paths throw with
    ''' DataManager.DBErrorMessage on failure, so a returned True only means success. Passing
    ''' dmanager targets another database file, as the export does, and then the archive reload and
    ''' the customer update date are skipped.
    ''' </summary>
    Public Function Save(Optional ByVal dmanager As DataManager = Nothing, Optional ByVal set_update_customer As Boolean = True) As Boolean
        Dim sql As String
        Dim mgr As DataManager

        If dmanager Is Nothing Then
            mgr = DataManager.getSingletonDataManager()
        Else
            mgr = dmanager
        End If

        Dim scl_comport As String = ""
        ' When a port is linked, its XML form is stored in SCL_COMPORT; otherwise an empty string
        ' is written, which the constructor reads back as no port.
        If m_LinkedPort Is Nothing = False Then scl_comport = m_LinkedPort.SerializeToXml()

        If m_ID = 0 Then
            ' SN, notes and language go through CText.ToUnicode before FormatSQL. The serial
            ' number, version and port XML are only escaped with FormatSQL.
            sql = "INSERT INTO SCALES (SCL_SN, ID_CST, SCL_VERSION, SCL_NOTES, SCL_INSLANGUAGE, SCL_INSLANGUAGEDESC, SCL_SERIALNUMBER, SCL_COMPORT) VALUES ( '" & _
                               mgr.FormatSQL(CText.ToUnicode(m_SN.ToString)) & "'," _
                               & m_IDCST.ToString & ",'" _
                               & mgr.FormatSQL(m_Version.ay.ToString) & "','" _
                               & mgr.FormatSQL(CText.ToUnicode(m_Notes.ToString)) & "'," _
                               & m_CodePage.ToString & ",'" _
                               & mgr.FormatSQL(CText.ToUnicode(m_Language)) & "','" _
                               & mgr.FormatSQL(m_SerialNumber) & "','" _
                               & mgr.FormatSQL(scl_comport) & "') "
            If mgr.ExecuteCommand(sql) Then
                ' The new ID is read back as the largest ID in SCALES on the same manager, right
                ' after the insert.
                m_ID = CInt(mgr.ExecuteScalar("SELECT Max(ID) as MAXID From SCALES"))
                ' Only for the current database: the cached structure is rebuilt for the new ID so
                ' that later archive access uses it.
                If dmanager Is Nothing Then m_ArchivesStructure = New ArchivesStructure(m_ID)
            Else
                Throw New Exception("Cannot Save Data!" & vbCrLf _
                                    & "(" & DataManager.DBErrorMessage & ")" & vbCrLf)
            End If
        Else
            If mgr.ExecuteCommand("UPDATE SCALES SET SCL_SN = '" & _
                               mgr.FormatSQL(CText.ToUnicode(m_SN.ToString)) & "', ID_CST = " _
                               & m_IDCST.ToString & ", SCL_VERSION = '" _
                               & mgr.FormatSQL(m_Version.ay.ToString) & "', SCL_NOTES = '" _
                               & mgr.FormatSQL(CText.ToUnicode(m_Notes.ToString)) & "', SCL_INSLANGUAGE = " _
                               & m_CodePage & ", SCL_INSLANGUAGEDESC = '" _
                               & mgr.FormatSQL(CText.ToUnicode(m_Language)) & "', SCL_SERIALNUMBER = '" _
                               & mgr.FormatSQL(m_SerialNumber) & "', SCL_COMPORT = '" _
                               & mgr.FormatSQL(scl_comport) & "' WHERE ID = " _
                               & m_ID.ToString & " ") = False Then
                Throw New Exception("Cannot Save Data!" & vbCrLf _
                          & "(" & DataManager.DBErrorMessage & ")" & vbCrLf)
            End If
        End If

        ' The customer's update date is touched only for the current database and when
        ' set_update_customer is True. An export writes into another file and leaves the live
        ' customer unchanged.
        If dmanager Is Nothing Then
            If set_update_customer Then UpdateCustomerDate()
        End If

        Return True
    End Function

    ''' <summary>
    ''' Returns False when the scale was never stored (ID not above zero) or the command fails. On
    ''' success it also updates the owning customer's date. Child rows in other tables are not
    ''' touched here.
    ''' </summary>
    Public Function Delete() As Boolean
        Dim sql As String
        Dim mgr As DataManager

        mgr = DataManager.getSingletonDataManager()
        Delete = False

        If m_ID > 0 Then
            sql = "DELETE * From Scales WHERE ID = " & m_ID.ToString
            If mgr.ExecuteCommand(sql) Then
                Delete = True
                UpdateCustomerDate()
            End If
        End If
    End Function

    ''' <summary>
    ''' Loads the SCALES row with the given ID through dm, or through the shared manager when dm is
    ''' omitted. m_ID is set even if no row exists, and then all other fields keep their defaults.
    ''' </summary>
    Public Sub New(ByVal IdScale As Integer, Optional ByVal dm As DataManager = Nothing)
        Dim reader As System.Data.OleDb.OleDbDataReader
        Dim ver As New Version
        Dim mgr As DataManager

        If dm Is Nothing Then
            mgr = DataManager.getSingletonDataManager()
        Else
            mgr = dm
        End If

        m_ID = IdScale
        reader = mgr.ExecuteQuery("SELECT * From Scales WHERE ID  = " & IdScale & " Order by  SCL_SN")
        ' An ID selects at most one row, so the loop body runs once or not at all. If several rows
        ' were returned, the last one would win.
        Do While reader.Read()
            ver.ay = reader.Item("SCL_VERSION").ToString
            m_IDCST = reader.Item("ID_CST")
            m_Notes = CText.FromUnicode(reader.Item("SCL_NOTES").ToString)
            m_SN = CText.FromUnicode(reader.Item("SCL_SN").ToString)
            m_Version.ay = ver.ay
            ' Each optional column is read inside its own Try. A missing column, a null value or a
            ' failed conversion then falls back to 0, an empty string or no port instead of
            ' aborting the load.
            Try
                m_CodePage = reader.Item("SCL_INSLANGUAGE")
            Catch ex As Exception
                m_CodePage = 0
            End Try
            Try
                m_Language = reader.Item("SCL_INSLANGUAGEDESC")
            Catch ex As Exception
                m_Language = ""
            End Try
            Try
                m_SerialNumber = reader.Item("SCL_SERIALNUMBER")
            Catch ex As Exception
                m_SerialNumber = ""
            End Try
            Try
                ' An empty SCL_COMPORT, which Save writes when no port is linked, leaves the scale
                ' without a linked port.
                Dim s As String = reader.Item("SCL_COMPORT")
                If s <> "" Then
                    m_LinkedPort = New Dallaza.Communication.SerialPort(s, False)
                Else
                    m_LinkedPort = Nothing
                End If

            Catch ex As Exception
                m_LinkedPort = Nothing
            End Try

        Loop
        ver = Nothing

        reader.Close()
    End Sub

    Public Sub New()

    End Sub

    ''' <summary>
    ''' Creates a single ITEMS column. ListItem still adds three sub-items, which the list shows
    ''' only when other columns exist.
    ''' </summary>
    Public Overrides Sub CompileColumnHeader(ByVal LV As System.Windows.Forms.ListView)
        LV.Columns.Clear()
        LV.Columns.Add("ITEMS", 150, HorizontalAlignment.Left)
    End Sub

    ''' <summary>
    ''' Text is the scale name; the sub-items are the serial number, the version string and the
    ''' notes. Tag refers back to this scale so list handlers can reach it. Image index 2 matches
    ''' the one Node uses.
    ''' </summary>
    Public Overrides ReadOnly Property ListItem(Optional ByVal objroot As Object = Nothing) As System.Windows.Forms.ListViewItem
        Get
            Dim il As New System.Windows.Forms.ListViewItem
            il.Text = m_SN
            il.SubItems.Add(m_SerialNumber)
            il.SubItems.Add(ObfuscatedVersion)
            il.SubItems.Add(m_Notes)

            il.ImageIndex = 2
            il.Tag = Me

            Return il
        End Get
    End Property

    ''' <summary>
    ''' Builds five commands whose texts come from the dictionary with English fallbacks. Each
    ''' command calls the matching private handler below.
    ''' </summary>
    Public Overrides ReadOnly Property Menu(Optional ByVal multi As Boolean = False) As System.Windows.Forms.ContextMenu
        Get
            Dim cm As New System.Windows.Forms.ContextMenu
            With cm.MenuItems
                .Add(FMain.Dictionary.GetText("TXT_TEST_SCALE", "Test selected scale"), New EventHandler(AddressOf m_MenuTest_Click))
                .Add(FMain.Dictionary.GetText("TXT_COPY_SCALE", "Copy selected scale"), New EventHandler(AddressOf m_MenuCopy_Click))
                .Add(FMain.Dictionary.GetText("TXT_EDIT_SCALE", "Edit selected scale"), New EventHandler(AddressOf m_MenuEdit_Click))
                .Add(FMain.Dictionary.GetText("TXT_EXPORT_SCALE", "Export selected scale"), New EventHandler(AddressOf m_MenuExport_Click))
                .Add(FMain.Dictionary.GetText("TXT_BACKUP_SCALE", "Backup selected scale"), New EventHandler(AddressOf m_MenuBackup_Click))
            End With

            Return cm
        End Get
    End Property

    Private Sub m_MenuCopy_Click(ByVal sender As Object, ByVal e As System.EventArgs)
        CopyItem()
    End Sub

    Private Sub m_MenuEdit_Click(ByVal sender As Object, ByVal e As System.EventArgs)
        EditItem()
    End Sub
    Private Sub m_MenuTest_Click(ByVal sender As Object, ByVal e As System.EventArgs)
        TestItem()
    End Sub
    Private Sub m_MenuExport_Click(ByVal sender As Object, ByVal e As System.EventArgs)
        ExportItem()
    End Sub
    Private Sub m_MenuBackup_Click(ByVal sender As Object, ByVal e As System.EventArgs)
        BackupScale()
    End Sub

    ''' <summary>
    ''' Creates a copy in the current database under a new name. The copy is saved first so it gets
    ''' an ID. Its archive structure is then built from this scale's structure, and AggiornaDb
    ''' copies the owned rows. A second Save runs when AggiornaDb reports that databases were
    ''' copied.
    ''' </summary>
    Public Function CopyScale(ByVal scale_name As String) As Scale
        Dim S As New Scale
        S.SN = scale_name
        S.Version.ay = m_Version.ay
        S.Notes = m_Notes
        S.IDCST = m_IDCST
        S.CodePage = m_CodePage
        S.Save()
        S.ArchivesStructure = New ArchivesStructure(S.ID, ArchivesStructure)
        If AggiornaDb(S, m_ID) Then S.Save()

        Return S
    End Function

    ''' <summary>
    ''' General copy used by CopyItem and ExportItem. customer_id becomes the owner of the copy. An
    ''' empty newname or sn keeps this scale's name or serial number. dest_dmanager and
    ''' source_dmanager allow copying from one database file to another, with the shared manager
    ''' standing in for either one left out.
    ''' </summary>
    Public Function CopyScale(ByVal customer_id As Integer, Optional ByVal dest_dmanager As DataManager = Nothing, Optional ByVal source_dmanager As DataManager = Nothing, Optional ByVal newname As String = "", Optional ByVal sn As String = "") As Scale
        Dim S As New Scale
        If newname = "" Then
            S.SN = m_SN
        Else
            S.SN = newname
        End If
        If sn = "" Then
            S.SerialNumber = m_SerialNumber
        Else
            S.SerialNumber = sn
        End If


        S.Version.ay = m_Version.ay
        S.Notes = m_Notes
        S.IDCST = customer_id
        S.CodePage = m_CodePage
        S.Language = m_Language
        If m_LinkedPort Is Nothing = False Then
            ' The port settings are cloned, so the copy does not share the port object with this
            ' scale.
            S.LinkedPort = m_LinkedPort.Clone
        End If

        S.Save(dest_dmanager)
        ' The archive structure is only built for copies in the current database. An export copy
        ' gets its archive rows solely through AggiornaDb.
        If dest_dmanager Is Nothing Then
            S.ArchivesStructure = New ArchivesStructure(S.ID, ArchivesStructure)
        End If
        ' AggiornaDb returns True when the source had databases. Only then, and only for the
        ' current database, is the copy saved again and its structure reloaded after its rows were
        ' written.
        If AggiornaDb(S, m_ID, dest_dmanager, source_dmanager) AndAlso dest_dmanager Is Nothing Then
            S.Save()
            If dest_dmanager Is Nothing Then
                S.ArchivesStructure = New ArchivesStructure(S.ID)
            End If
        End If

        Return S
    End Function

    ''' <summary>
    ''' The copy dialog returns the chosen customer ID, which is above zero when confirmed. A
    ''' non-empty name is also required. The copy goes to that customer. If it differs from this
    ''' scale's customer, OnAfterCopyOtherParent is raised instead of OnAfterCopy, and the view is
    ''' refreshed in both cases.
    ''' </summary>
    Public Overrides Function CopyItem() As Boolean
        Dim new_name As String = ""
        Dim new_sn As String = ""
        Dim result As Integer = -1
        Dim cst As New Customers(DataManager.getSingletonDataManager)

        Dim fc As New FCopyScale(Me.IDCST, Me.SN, Me.SerialNumber)
        result = fc.Execute
        If result > 0 Then
            new_name = fc.ScaleDescription
            new_sn = fc.ScaleSN
        End If


        If result > 0 AndAlso new_name <> "" Then
            Cursor.Current = Cursors.WaitCursor
            Cursor.Show()
            Dim S As Scale = CopyScale(result, Nothing, Nothing, new_name, new_sn)
            If result <> Me.IDCST Then OnAfterCopyOtherParent(S, result) Else OnAfterCopy(S)
            OnRefresh()

            Cursor.Current = Cursors.Default
            Return True
        Else
            Cursor.Current = Cursors.Default
            Return False
        End If

    End Function

    ''' <summary>
    ''' Reads the version of the connected scale and compares it with the stored one, then compares
    ''' serial numbers. The result is shown in message boxes. Returns True whenever the version
    ''' could be read, even on a mismatch, and False when the connection failed.
    ''' </summary>
    Public Function TestItem() As Boolean
        Dim SerialPort As Dallaza.Communication.SerialPort
        Dim port_open As Boolean
        SerialPort = FMain.CommunicationPort
        Dim ver As New Version

        ' Reuses the application's shared port when there is one and remembers whether it was
        ' already open. Otherwise it builds a port from Port.xml, which this method owns and
        ' closes at the end.
        If Not (SerialPort Is Nothing) Then
            port_open = SerialPort.IsOpen
        Else
            Dim port As Dallaza.Communication.Rs232 = Dallaza.Communication.Rs232.DeSerializePort("Port.xml")
            SerialPort = New Dallaza.Communication.SerialPort(port)
        End If

        ' The flag stays set for the whole exchange and is cleared after the messages on both the
        ' success and the failure path.
        MMain.CommunicationFlag = True
        TestItem = False
        If ver.Read(SerialPort) Then
            Dim clg_version As String
            Dim scl_version As String
            clg_version = ver.ay
            scl_version = m_Version.ay
            ' Compares the first 8 characters and characters 10 to 17 and ignores positions 8 and
            ' 9. For example, AAAAAAAAxxBBBBBBBB and AAAAAAAAyyBBBBBBBB count as equal. Both
            ' strings need at least 18 characters, or Substring throws.
            clg_version = clg_version.Substring(0, 8) & clg_version.Substring(10, 8)
            scl_version = scl_version.Substring(0, 8) & scl_version.Substring(10, 8)
            If clg_version = scl_version Then
                Dim serial_command As New Dallaza.Instruments.CommCommandSerialNumber(SerialPort)
                ' Gives the command a 1000 ms timeout and then polls Done every 100 ms, so this
                ' call blocks the UI thread until the command finishes.
                serial_command.Start(1000)
                Do While (serial_command.Done = False)
                    System.Threading.Thread.Sleep(100)
                Loop
                Dim connected_scale_sn As String = ""
                ' A LastException.Number of 0 means the command succeeded. Otherwise the connected
                ' serial number stays empty, and the check below treats an empty value as a match.
                If serial_command.LastException.Number = 0 Then
                    connected_scale_sn = serial_command.SN
                End If

                ' Serial numbers count as different only when both are known and unequal. A scale
                ' without a stored serial number, or one that did not report it, passes as
                ' verified.
                If connected_scale_sn = "" OrElse m_SerialNumber = "" OrElse connected_scale_sn = m_SerialNumber Then
                    MessageBox.Show(FMain.Dictionary.GetText("TXT_CONNECTION_OK", "Connection verified!"), FMain.Dictionary.GetText("TXT_COMMUNICATION", "COMMUNICATION"), MessageBoxButtons.OK, MessageBoxIcon.Information)
                Else
                    MessageBox.Show(FMain.Dictionary.GetText("TXT_CONNECTION_OK_DIFFERENT_SN", "Connection verified!" & vbCrLf & "Different serial numbers!"), FMain.Dictionary.GetText("TXT_COMMUNICATION", "COMMUNICATION"), MessageBoxButtons.OK, MessageBoxIcon.Warning)
                End If

            Else
                MessageBox.Show(FMain.Dictionary.GetText("TXT_DIFFERENT_VER", "Connected scale's version isn't the same of the one found!"), FMain.Dictionary.GetText("TXT_COMMUNICATION", "COMMUNICATION"), MessageBoxButtons.OK, MessageBoxIcon.Warning)
            End If
            TestItem = True
        Else
            Dim msg_connection As String = FMain.Dictionary.GetText("TXT_CONNECTION_ERROR", "Connection failed!")
            ' The firewall hint is added only when Port232.Port is 0.
            If SerialPort.Port232.Port = 0 Then msg_connection &= vbCrLf & FMain.Dictionary.GetText("TXT_CHECK_FIREWALL", "Check that the application is in the firewall outbound rules.")
            MessageBox.Show(msg_connection, FMain.Dictionary.GetText("TXT_COMMUNICATION_ERROR", "COMMUNICATION ERROR"), MessageBoxButtons.OK, MessageBoxIcon.Error)
        End If
        MMain.CommunicationFlag = False

        ' A port created here is always closed. The shared port is closed only if it was closed
        ' before the test, so its earlier state is restored.
        If FMain.CommunicationPort Is Nothing Then
            SerialPort.Close()
        Else
            If port_open = False Then SerialPort.Close()
        End If
    End Function

    ''' <summary>
    ''' Returns True only when the edit dialog reports a change. Otherwise the function falls
    ''' through and returns the default False without refreshing.
    ''' </summary>
    Public Overrides Function EditItem() As Boolean
        Dim FSCL As New FScale
        If FSCL.EDIT(Me) Then
            OnRefresh()
            Return True
        End If
    End Function

    ''' <summary>
    ''' Writes this scale and its customer into a new .mdb file built from the template emptydb.md
    ''' in the startup folder. Returns False, with a message, when the live database file is chosen
    ''' or any delete, copy, open or copy-of-data step fails. Cancelling the dialog also returns the
    ''' default False.
    ''' </summary>
    Public Overrides Function ExportItem() As Boolean
        Dim dlg As New SaveFileDialog
        dlg.Title = FMain.Dictionary.GetText("TXT_SCALE_EXPORT", "Scale export")
        dlg.Filter = "MDB files (*.mdb)|*.mdb"
        dlg.FileName = m_SN

        If dlg.ShowDialog() = Windows.Forms.DialogResult.OK Then
            Dim file_path As String = dlg.FileName
            Dim db_path As String = Configuration.DeSerializeConfiguration.DatabasePath
            ' Exact string comparison with the configured database path. Copying over the open
            ' database would destroy the data being exported.
            If file_path = db_path Then
                MessageBox.Show(String.Format(FMain.Dictionary.GetText("TXT_EXPORT_USINGDB", "You have selected the database currently in use from '{0}'.|Operation not allowed."), Dallaza.Product.ProductName), Dallaza.Product.ProductName, MessageBoxButtons.OK, MessageBoxIcon.Error)
                Return False
            End If
            ' Any existing target is removed first because File.Copy without the overwrite flag
            ' throws when the destination already exists.
            If System.IO.File.Exists(file_path) Then
                Try
                    System.IO.File.Delete(file_path)
                Catch ex As Exception
                    MessageBox.Show(FMain.Dictionary.GetText("TXT_EXPORTSCALE_ERROR", "Export scale error"), Dallaza.Product.ProductName, MessageBoxButtons.OK, MessageBoxIcon.Error)
                    Return False
                End Try
            End If
            If System.IO.File.Exists(Application.StartupPath & "\emptydb.md") Then
                Try
                    System.IO.File.Copy(Application.StartupPath & "\emptydb.md", file_path)
                Catch ex As Exception
                    MessageBox.Show(FMain.Dictionary.GetText("TXT_EXPORTSCALE_ERROR", "Export scale error"), Dallaza.Product.ProductName, MessageBoxButtons.OK, MessageBoxIcon.Error)
                    Return False
                End Try
            Else
                MessageBox.Show(FMain.Dictionary.GetText("TXT_EXPORTSCALE_ERROR", "Export scale error"), Dallaza.Product.ProductName, MessageBoxButtons.OK, MessageBoxIcon.Error)
                Return False
            End If

            Dim dm As DataManager
            Try
                dm = New DataManager(file_path)
            Catch ex As Exception
                MessageBox.Show(FMain.Dictionary.GetText("TXT_EXPORTSCALE_ERROR", "Export scale error"), Dallaza.Product.ProductName, MessageBoxButtons.OK, MessageBoxIcon.Error)
                Return False
            End Try
            Dim ris As Boolean = True
            ' Loads the owning customer from the current database and resets its ID to 0 before
            ' saving it into the export file. After the save, cst.ID carries the customer's ID
            ' inside that file, and CopyScale uses it as the owner.
            Dim cst As Customer = BelmeTix.Customer.Retrieve(IDCST, Nothing)
            cst.ID = 0
            ' Opened with a single element so it can show at once. AggiornaDb replaces Elements
            ' with its own total because mFWait is set.
            mFWait = New FWait(FMain.Dictionary.GetText("TXT_WAIT_SCALE_EXPORT", "Wait scale export..."), 1)
            mFWait.Show()
            Application.DoEvents()

            Try
                cst.Save(dm, True)
                ' The destination is the export file and the source is the shared manager, so the
                ' scale row and all its owned rows move into the new file.
                CopyScale(cst.ID, dm, Nothing)

                ' Moves the bar to the last element once the copy completes.
                mFWait.UpdateProgressBar(mFWait.Elements, -1)
            Catch ex As Exception
                If mFWait Is Nothing = False Then mFWait.Close()
                mFWait = Nothing
                MessageBox.Show(FMain.Dictionary.GetText("TXT_EXPORTSCALE_ERROR", "Export scale error"), Dallaza.Product.ProductName, MessageBoxButtons.OK, MessageBoxIcon.Error)
                ris = False
            End Try
            ' Runs after both success and failure. The catch branch has already closed and cleared
            ' the window, so this close happens at most once, and the export file's manager is
            ' always closed.
            If mFWait Is Nothing = False Then mFWait.Close()
            mFWait = Nothing
            dm.Close()
            dm = Nothing

            Return ris
        End If

    End Function

    Public Overrides ReadOnly Property IDChild() As Integer
        Get
            Return m_ID
        End Get
    End Property

    ''' <summary>
    ''' Starts the command on the given port and returns at once, without waiting for it to finish.
    ''' </summary>
    Public Sub MakeTare(ByVal m_Serial As Dallaza.Communication.SerialPort)
        Dim tare As New Dallaza.Instruments.CommCommandTare(m_Serial)
        tare.Start()
    End Sub

    Public Sub MakeZero(ByVal m_Serial As Dallaza.Communication.SerialPort)
        Dim zero As New Dallaza.Instruments.CommCommandZero(m_Serial)
        zero.Start()
    End Sub

    ''' <summary>
    ''' Starts a weight read with a 500 ms timeout and returns the command's Weight as text.
    ''' </summary>
    Public Function GetWeight(ByVal m_Serial As Dallaza.Communication.SerialPort) As String
        Dim rif As New Dallaza.Instruments.CommCommandReadWeight(m_Serial)
        rif.Start(500)
        Return rif.Weight.ToString
    End Function

    ''' <summary>
    ''' Starts a version command with a 500 ms timeout and returns its raw response string.
    ''' </summary>
    Public Function GetVer(ByVal m_Serial As Dallaza.Communication.SerialPort) As String
        Dim ver As New Dallaza.Instruments.CommCommandVer(m_Serial)
        ver.Start(500)
        Return ver.Response
    End Function

    Public Overrides ReadOnly Property ListData() As Boolean
        Get
            Return True
        End Get
    End Property

    Public Overrides ReadOnly Property CanAdd() As Boolean
        Get
            Return False
        End Get
    End Property

    ''' <summary>
    ''' Tree node labelled with the scale name. Tag refers back to this scale, and image index 2 is
    ''' used for both the normal and the selected state.
    ''' </summary>
    Public Overrides ReadOnly Property Node() As System.Windows.Forms.TreeNode
        Get
            Dim nod As New TreeNode(m_SN)
            nod.Tag = Me
            nod.ImageIndex = 2
            nod.SelectedImageIndex = 2

            Return nod
        End Get
    End Property

    ''' <summary>
    ''' Builds the child list once, and later calls return the cached m_items. Which children appear
    ''' follows the character flags in Version.COM_Data, read with 1-based Mid: position 1 gives
    ''' databases, 2 print vectors, basics and display formats, 3 setups and 4 headers; attachments
    ''' always appear. If COM_Data is too short, Mid returns an empty string and that flag counts as
    ''' off. For example, 0110 yields Setups, PrintVectors, Basics (plus DisplayFormats if any),
    ''' then Attachments.
    ''' </summary>
    Public Overrides ReadOnly Property Items() As System.Collections.CollectionBase
        Get
            If m_items.Count > 0 Then Return m_items

            If Mid(Me.Version.COM_Data, 3, 1) = "1" Then
                ' Clearing the backing field makes the getter build a fresh collection instead of
                ' reusing one created earlier for another purpose.
                m_Setups = Nothing
                m_items.Add(Setups)
            End If
            If Mid(Me.Version.COM_Data, 2, 1) = "1" Then
                'I PrintVectors devono essere all'inzio di quelli della stampa
                '(insieme ai displays)
                ' ma visto che setup, archivi e databases sono carticati dopo, allora
                ' questi li metto prima dei printvectors sennò si cancella tutto

                m_PrintVectors = Nothing
                m_items.Add(PrintVectors)
                m_items.Add(Basics)

                ' Display formats are listed only when the setup XML names at least one display
                ' format ID.
                If (DisplayFormat.Count > 0) Then
                    m_items.Add(DisplayFormats)
                End If
            End If

            If Mid(Me.Version.COM_Data, 1, 1) = "1" Then
                m_Databases = Nothing
                m_items.Add(Databases)
            End If

            If Mid(Me.Version.COM_Data, 4, 1) = "1" Then
                m_Headers = Nothing
                m_items.Add(Headers)
            End If

            ' Attachments are added for every scale whatever the COM_Data flags are, again from a
            ' fresh instance.
            m_Attachments = Nothing
            m_items.Add(Attachments)

            Return m_items
        End Get
    End Property

    ''' <summary>
    ''' Copies every row owned by scale IDScaleCopy from the source manager to the destination
    ''' manager, under the new scale mScale.ID. New IDs are read back with Max(ID) and mapped
    ''' through dIndex. Any failed insert throws, except RECORDS rows and raw vector data, which are
    ''' skipped silently. Returns True when the source scale had databases.
    ''' </summary>
    Public Function AggiornaDb(ByVal mScale As Scale, ByVal IDScaleCopy As Integer, Optional ByVal dest_dmanager As DataManager = Nothing, Optional ByVal source_dmanager As DataManager = Nothing) As Boolean
        Dim sql As String
        Dim Espr1 As String
        Dim mgr As DataManager
        Dim reader As System.Data.OleDb.OleDbDataReader
        Dim dbs As New Collection
        Dim arcs As New Collection
        Dim el As dIndex
        Dim i As Integer
        Dim IDDat As Integer
        Dim IDArc As Integer
        Dim newDB As Boolean = False
        Dim dest_dm As DataManager = Nothing

        ' Either manager falls back to the shared one. With both left out, the copy happens within
        ' the current database.
        If source_dmanager Is Nothing Then
            mgr = DataManager.getSingletonDataManager()
        Else
            mgr = source_dmanager
        End If

        If dest_dmanager Is Nothing Then
            dest_dm = DataManager.getSingletonDataManager()
        Else
            dest_dm = dest_dmanager
        End If

        'Copio i Databases della Scala originale
        sql = "SELECT DATABASES.* FROM DATABASES WHERE (((DATABASES.ID_SCL)=" & IDScaleCopy.ToString & "))"
        reader = mgr.ExecuteQuery(sql)
        ' IDs are collected first and the reader is closed before any insert, so no source reader
        ' is open while rows are written.
        Do While reader.Read
            el = New dIndex
            el.IndexOld = reader.Item("ID")
            dbs.Add(el)
        Loop
        reader.Close()
        ' Rotation idiom: each pass takes item 1, fills its IndexNew, removes it and appends it at
        ' the end. For three items A,B,C the passes give B,C,A, then C,A,B, then A,B,C, so the
        ' original order returns with both IDs set.
        If dbs.Count > 0 Then
            newDB = True
            For i = 1 To dbs.Count
                el = CType(dbs.Item(1), dIndex)
                ' Selects the new scale ID as a constant column Espr1, so the insert can read it
                ' back together with the copied values.
                Espr1 = "SELECT " & mScale.ID.ToString & " AS Espr1, DATABASES.DAT_NAME, DATABASES.DAT_NOTES FROM DATABASES WHERE (DATABASES.ID=" & el.IndexOld & ")"
                reader = mgr.ExecuteQuery(Espr1)
                reader.Read()

                Dim S_DAT_NOTES As String = ""
                ' A null DAT_NOTES is written as SQL NULL. Any other value is escaped and quoted.
                If IsDBNull(reader.Item("DAT_NOTES")) Then
                    S_DAT_NOTES = ""
                Else
                    S_DAT_NOTES = "'" & dest_dm.FormatSQL(reader.Item("DAT_NOTES")) & "'"
                End If
                If S_DAT_NOTES = "" Then
                    S_DAT_NOTES = "NULL"
                End If

                sql = "INSERT INTO DATABASES ( ID_SCL, DAT_NAME, DAT_NOTES ) VALUES('" & _
                          reader.Item("Espr1").ToString & "','" & _
                          dest_dm.FormatSQL(reader.Item("DAT_NAME")) & "'," & _
                          S_DAT_NOTES & ")"

                reader.Close()
                If dest_dm.ExecuteCommand(sql) = False Then
                    Throw New Exception("Error DATABASES table!" & vbCrLf _
                          & "(" & DataManager.DBErrorMessage & ")" & vbCrLf)
                End If
                ' The new ID is the largest DATABASES ID in the destination right after the
                ' insert.
                el.IndexNew = CInt(dest_dm.ExecuteScalar("SELECT Max(ID) as MAXID From DATABASES"))
                dbs.Remove(1)
                dbs.Add(el)
            Next
        End If

        'Copio gli Archivi della Scala originale
        sql = "SELECT * FROM ARCHIVES WHERE ( ARCHIVES.ID_SCL=" & IDScaleCopy.ToString & ")"
        reader = mgr.ExecuteQuery(sql)
        Do While reader.Read
            el = New dIndex
            el.IndexOld = reader.Item("ID")
            arcs.Add(el)
        Loop
        reader.Close()
        ' Archives go through the same rotation as databases. In addition, each archive's FIELDS
        ' rows are copied under the archive's new ID.
        If arcs.Count > 0 Then
            For i = 1 To arcs.Count
                el = CType(arcs.Item(1), dIndex)
                Espr1 = "SELECT " & mScale.ID.ToString & " AS Espr1, ARCHIVES.ARC_NAME, ARCHIVES.ARC_INDEX, ARCHIVES.ARC_NREC, ARCHIVES.ARC_RECSIZE, ARCHIVES.ARC_DEC FROM(ARCHIVES) WHERE (ARCHIVES.ID=" & el.IndexOld & ")"
                reader = mgr.ExecuteQuery(Espr1)
                reader.Read()
                sql = "INSERT INTO ARCHIVES ( ID_SCL, ARC_NAME, ARC_INDEX, ARC_NREC, ARC_RECSIZE, ARC_DEC ) VALUES('" & _
                          reader.Item("Espr1").ToString & "','" & _
                          dest_dm.FormatSQL(reader.Item("ARC_NAME")) & "','" & _
                          reader.Item("ARC_INDEX").ToString & "','" & _
                          reader.Item("ARC_NREC").ToString & "','" & _
                          reader.Item("ARC_RECSIZE").ToString & "','" & _
                          reader.Item("ARC_DEC").ToString & "')"
                reader.Close()
                If dest_dm.ExecuteCommand(sql) = False Then
                    Throw New Exception("Error ARCHIVES table!" & vbCrLf _
                         & "(" & DataManager.DBErrorMessage & ")" & vbCrLf)
                End If
                el.IndexNew = CInt(dest_dm.ExecuteScalar("SELECT Max(ID) as MAXID From ARCHIVES"))
                arcs.Remove(1)
                arcs.Add(el)

                ' Fields are read in FIELDS.ID order, so their copies get increasing IDs in the
                ' same relative order.
                Espr1 = "SELECT " & el.IndexNew & " AS Espr1, FIELDS.FLD_NAME, FIELDS.FLD_TYPE, FIELDS.FLD_SIZE, FIELDS.FLD_DEC, FIELDS.FLD_FKEY, " _
                  & "FIELDS.FLD_NUM, FIELDS.FLD_VALUES, FIELDS.FLD_RW, FIELDS.FLD_FFIELDS, FIELDS.FLD_COMPULSORY, FIELDS.FLD_LFIELDS, FIELDS.FLD_FKVIEW FROM FIELDS WHERE (((FIELDS.ID_ARC)=" _
                    & el.IndexOld & ")) ORDER BY FIELDS.ID"

                'Campi
                reader = mgr.ExecuteQuery(Espr1)
                Do While reader.Read
                    Dim lflds As String = ""
                    Dim compulsory = ""
                    Dim ffields = ""
                    Dim fkview As String = "0"
                    ' Null optional columns become defaults: empty strings for the two field lists
                    ' and for COMPULSORY, and 0 for FKVIEW. Each list returns to its own column,
                    ' since lflds carries FLD_FFIELDS and ffields carries FLD_LFIELDS.
                    If reader.Item("FLD_FFIELDS") Is DBNull.Value = False Then
                        lflds = reader.Item("FLD_FFIELDS").ToString
                    End If
                    If reader.Item("FLD_COMPULSORY") Is DBNull.Value = False Then
                        compulsory = reader.Item("FLD_COMPULSORY").ToString
                    End If
                    If reader.Item("FLD_LFIELDS") Is DBNull.Value = False Then
                        ffields = reader.Item("FLD_LFIELDS").ToString
                    End If
                    If reader.Item("FLD_FKVIEW") Is DBNull.Value = False Then
                        fkview = reader.Item("FLD_FKVIEW").ToString
                        ' FKVIEW is written unquoted as a number, so an empty value is replaced by
                        ' 0.
                        If fkview = "" Then fkview = "0"
                    End If

                    sql = "INSERT INTO FIELDS ( ID_ARC, FLD_NAME, FLD_TYPE, FLD_SIZE, FLD_DEC, FLD_FKEY, FLD_NUM, FLD_VALUES, FLD_RW, FLD_FFIELDS, FLD_COMPULSORY, FLD_LFIELDS, FLD_FKVIEW ) VALUES('" _
                      & reader.Item("Espr1").ToString & "','" _
                      & dest_dm.FormatSQL(reader.Item("FLD_NAME").ToString) & "','" _
                      & dest_dm.FormatSQL(reader.Item("FLD_TYPE").ToString) & "','" _
                      & reader.Item("FLD_SIZE").ToString & "','" _
                      & reader.Item("FLD_DEC").ToString & "','" _
                      & dest_dm.FormatSQL(reader.Item("FLD_FKEY").ToString) & "','" _
                      & reader.Item("FLD_NUM").ToString & "','" _
                      & dest_dm.FormatSQL(reader.Item("FLD_VALUES").ToString) & "','" _
                      & dest_dm.FormatSQL(reader.Item("FLD_RW").ToString) & "','" _
                      & dest_dm.FormatSQL(lflds) & "'," _
                      & dest_dm.FormatSQL(compulsory) & ",'" _
                      & dest_dm.FormatSQL(ffields) & "'," _
                      & dest_dm.FormatSQL(fkview) & ")"
                    If dest_dm.ExecuteCommand(sql) = False Then
                        reader.Close()
                        Throw New Exception("Error FIELDS table!" & vbCrLf _
                            & "(" & DataManager.DBErrorMessage & ")" & vbCrLf)
                    End If
                Loop
                reader.Close()
            Next
        End If
        ' The progress total is the number of archive-by-database pairs plus the counts of this
        ' scale's print vectors, headers, setups and attachments, with a minimum of 1. For
        ' example, 2 archives, 3 databases and 4 other items give 10. CopyScale runs on the source
        ' scale, so these are the source's own collections.
        Dim progressIndex As Integer = 0
        If mFWait Is Nothing = False Then
            Dim el_cnt As Integer = arcs.Count * dbs.Count
            el_cnt += PrintVectors.Count
            el_cnt += Headers.Count
            el_cnt += Setups.Count
            el_cnt += Attachments.Count
            If el_cnt = 0 Then el_cnt = 1
            mFWait.Elements = el_cnt
        End If
        'Records

        If arcs.Count > 0 AndAlso dbs.Count > 0 Then
            ' After the rotations both collections are back in their original order and hold old
            ' and new IDs, so every pair maps source records to destination IDs.
            For IDArc = 1 To arcs.Count
                For IDDat = 1 To dbs.Count
                    Dim el1 As dIndex = CType(dbs.Item(IDDat), dIndex)
                    Dim el2 As dIndex = CType(arcs.Item(IDArc), dIndex)

                    ' The new database and archive IDs are selected as constants Espr1 and Espr2.
                    ' The inserts can then take the values straight from each record row.
                    Dim Espr As String = "SELECT RECORDS.REC_VALUE, RECORDS.REC_INDEX, " _
                        & el1.IndexNew & " AS Espr1, " _
                        & el2.IndexNew & " AS Espr2 FROM RECORDS WHERE (((RECORDS.ID_DAT)=" _
                          & el1.IndexOld & ") AND ((RECORDS.ID_ARC)=" _
                          & el2.IndexOld & ")) ORDER BY RECORDS.REC_INDEX"

                    reader = mgr.ExecuteQuery(Espr)

                    Do While reader.Read
                        sql = "INSERT INTO RECORDS ( REC_VALUE, REC_INDEX, ID_DAT, ID_ARC ) VALUES('" & _
                        dest_dm.FormatSQL(reader.Item("REC_VALUE").ToString) & "','" & _
                        reader.Item("REC_INDEX").ToString & "','" & _
                        reader.Item("Espr1").ToString & "','" & _
                        reader.Item("Espr2").ToString & "')"

                        ' Per-record failures are ignored, so one bad record does not stop the
                        ' copy of the others.
                        Try
                            dest_dm.ExecuteCommand(sql)
                        Catch : End Try
                    Loop

                    reader.Close()
                    ' Progress advances once per archive-database pair, whether or not that pair
                    ' had records.
                    If mFWait Is Nothing = False Then
                        mFWait.UpdateProgressBar(progressIndex, -1)
                        progressIndex += 1
                    End If
                Next
            Next
        End If
        arcs = Nothing
        dbs = Nothing

        'Print Vectors
        arcs = New Collection

        sql = "SELECT VECTORS.* FROM VECTORS WHERE (((VECTORS.ID_SCL)=" & IDScaleCopy.ToString & "))"
        reader = mgr.ExecuteQuery(sql)
        ' The reader is closed in Finally. A read error stops the collection but keeps the IDs
        ' gathered so far.
        Try
            Do While reader.Read
                el = New dIndex
                el.IndexOld = reader.Item("ID")
                arcs.Add(el)
            Loop
        Catch
        Finally
            reader.Close()
        End Try

        If arcs.Count > 0 Then
            ' The count is fixed before the loop because every pass removes item 1 and does not
            ' append it again, so the collection is consumed.
            Dim cnt As Integer = arcs.Count
            For i = 1 To cnt
                el = CType(arcs.Item(1), dIndex)
                Espr1 = "SELECT VECTORS.VEC_NAME, VECTORS.VEC_NOTES, VECTORS.VEC_NUMBER, " & _
                                       "VECTORS.PRINTER, VECTORS.VEC_NUMBERS, " & _
                                       "VECTORS.VEC_TERM, VECTORS.VEC_OPTIONS, VECTORS.VEC_RAW, VECTORS.VEC_DATASIZE, " & _
                                       mScale.ID.ToString & " AS Espr1 FROM VECTORS WHERE (VECTORS.ID=" _
                                       & el.IndexOld & ")"

                reader = mgr.ExecuteQuery(Espr1)
                reader.Read()
                Dim S_VEC_NOTES As String
                If IsDBNull(reader.Item("VEC_NOTES")) Then
                    S_VEC_NOTES = ""
                Else
                    S_VEC_NOTES = "'" & dest_dm.FormatSQL(reader.Item("VEC_NOTES")) & "'"
                End If
                If S_VEC_NOTES = "" Then
                    S_VEC_NOTES = "NULL"
                End If
                ' A stored terminator is normalised by PrintVector.CheckTerminatorString. A null
                ' terminator takes the default from the configuration file.
                Dim VEC_TERM As String
                If IsDBNull(reader.Item("VEC_TERM")) = False Then
                    VEC_TERM = CType(reader.Item("VEC_TERM"), String)
                    VEC_TERM = PrintVector.CheckTerminatorString(VEC_TERM)
                Else
                    VEC_TERM = Configuration.DeSerializeConfiguration.Terminator
                End If

                Dim VEC_OPTIONS As String = ""
                If IsDBNull(reader.Item("VEC_OPTIONS")) = False Then VEC_OPTIONS = CType(reader.Item("VEC_OPTIONS"), String)

                Dim VEC_RAW As Boolean = False
                If IsDBNull(reader.Item("VEC_RAW")) = False Then VEC_RAW = CBool(reader.Item("VEC_RAW"))

                Dim VEC_DATASIZE As Integer = 0
                If IsDBNull(reader.Item("VEC_DATASIZE")) = False Then VEC_DATASIZE = CInt(reader.Item("VEC_DATASIZE"))

                sql = "INSERT INTO VECTORS ( VEC_NAME, VEC_NOTES, VEC_NUMBER, PRINTER, VEC_NUMBERS, ID_SCL, VEC_TERM, VEC_OPTIONS, VEC_RAW, VEC_DATASIZE) VALUES('" & _
                dest_dm.FormatSQL(reader.Item("VEC_NAME").ToString) & "'," & _
                S_VEC_NOTES & ",'" & _
                reader.Item("VEC_NUMBER").ToString & "','" & _
                dest_dm.FormatSQL(reader.Item("PRINTER").ToString) & "','" & _
                reader.Item("VEC_NUMBERS").ToString & "','" & _
                reader.Item("Espr1").ToString & "','" & _
                dest_dm.FormatSQL(VEC_TERM) & "','" & dest_dm.FormatSQL(VEC_OPTIONS) & "'," & VEC_RAW.ToString & "," & VEC_DATASIZE.ToString & ")"
                reader.Close()
                If dest_dm.ExecuteCommand(sql) = False Then
                    Throw New Exception("Error VECTORS table!" & vbCrLf _
                            & "(" & DataManager.DBErrorMessage & ")" & vbCrLf)
                End If
                el.IndexNew = CInt(dest_dm.ExecuteScalar("SELECT Max(ID) as MAXID From VECTORS"))
                ' Raw data is copied when the vector is marked raw, or when
                ' PrintVector.SAVE_AS_RAW is set, and its stored size is above zero. The old
                ' vector is loaded from the source, a new one from the destination, and the data
                ' and size are set before saving. Errors are ignored, so the vector row remains
                ' even if its data is not copied.
                If VEC_RAW OrElse PrintVector.SAVE_AS_RAW Then
                    If VEC_DATASIZE > 0 Then
                        Dim vec As New PrintVector
                        vec.ID = el.IndexOld
                        Try
                            vec.Load(mgr, False)
                            Dim data As String = vec.Data
                            If data Is Nothing = False AndAlso data.Length > 0 Then
                                vec = New PrintVector
                                vec.ID = el.IndexNew
                                vec.Load(dest_dm, True)
                                vec.Scale = mScale
                                vec.Data = data
                                vec.DataSize = data.Length
                                vec.Save(dest_dm, False, True)
                            End If

                        Catch : End Try

                    End If
                End If

                ' The rows are counted first, so the select and the insert loop are skipped for
                ' vectors without rows.
                sql = "SELECT COUNT(*) FROM [ROWS] WHERE [ROWS].ID_VEC = " & el.IndexOld

                If CInt(mgr.ExecuteScalar(sql)) > 0 Then
                    Espr1 = "SELECT [ROWS].ROW_VALUE, [ROWS].ROW_INDEX, " & el.IndexNew & " AS Espr1 FROM [ROWS] WHERE ((([ROWS].ID_VEC)=" & el.IndexOld & "))"
                    reader = mgr.ExecuteQuery(Espr1)
                    Do While reader.Read
                        sql = "INSERT INTO [ROWS] ( ROW_VALUE, ROW_INDEX, ID_VEC) VALUES('" & _
                        dest_dm.FormatSQL(reader.Item("ROW_VALUE").ToString) & "','" & _
                        reader.Item("ROW_INDEX").ToString & "','" & _
                        reader.Item("Espr1").ToString & "')"
                        If dest_dm.ExecuteCommand(sql) = False Then
                            reader.Close()
                            Throw New Exception("Error ROWS table!" & vbCrLf _
                                    & "(" & DataManager.DBErrorMessage & ")" & vbCrLf)
                        End If
                    Loop

                    reader.Close()
                End If
                ' Consumes the collected vector; the fixed cnt keeps the loop bounds right.
                arcs.Remove(1)
                If mFWait Is Nothing = False Then
                    mFWait.UpdateProgressBar(progressIndex, -1)
                    progressIndex += 1
                End If
            Next
        End If

        'Headers
        sql = "SELECT HEADERS.* FROM HEADERS WHERE (((HEADERS.ID_SCL)=" & IDScaleCopy.ToString & "))"
        reader = mgr.ExecuteQuery(sql)
        ' HasRows only decides whether to run the second query. That query selects every header of
        ' the source scale at once with the new scale ID as Espr1.
        Dim FlagRowExists As Boolean = reader.HasRows
        reader.Close()
        If FlagRowExists = True Then
            Espr1 = "SELECT " & mScale.ID.ToString & " AS Espr1, " _
                                               & "HEADERS.HED_NAME, " _
                                               & "HEADERS.HED_NUMBER, " _
                                               & "HEADERS.HED_ENABLED, " _
                                               & "HEADERS.HED_FONT1, " _
                                               & "HEADERS.HED_TEXT1, " _
                                               & "HEADERS.HED_FONT2, " _
                                               & "HEADERS.HED_TEXT2, " _
                                               & "HEADERS.HED_FONT3, " _
                                               & "HEADERS.HED_TEXT3, " _
                                               & "HEADERS.HED_FONT4, " _
                                               & "HEADERS.HED_TEXT4, " _
                                               & "HEADERS.HED_NOTES, " _
                                               & "HEADERS.PRINTER FROM HEADERS WHERE (HEADERS.ID_SCL=" & IDScaleCopy.ToString & ")"

            reader = mgr.ExecuteQuery(Espr1)
            Do While reader.Read
                Dim S_HED_NOTES As String
                If IsDBNull(reader.Item("HED_NOTES")) Then
                    S_HED_NOTES = ""
                Else
                    S_HED_NOTES = "'" & dest_dm.FormatSQL(reader.Item("HED_NOTES")) & "'"
                End If
                If S_HED_NOTES = "" Then
                    S_HED_NOTES = "NULL"
                End If
                sql = "INSERT INTO HEADERS ( ID_SCL, HED_NAME, HED_NUMBER, HED_ENABLED, HED_FONT1, HED_TEXT1, " & _
                "HED_FONT2, HED_TEXT2, HED_FONT3, HED_TEXT3, HED_FONT4, HED_TEXT4, HED_NOTES, PRINTER ) VALUES('" & _
                reader.Item("Espr1").ToString & "','" & _
                dest_dm.FormatSQL(reader.Item("HED_NAME").ToString) & "','" & _
                dest_dm.FormatSQL(reader.Item("HED_NUMBER").ToString) & "','" & _
                dest_dm.FormatSQL(reader.Item("HED_ENABLED").ToString) & "','" & _
                dest_dm.FormatSQL(reader.Item("HED_FONT1").ToString) & "','" & _
                dest_dm.FormatSQL(reader.Item("HED_TEXT1").ToString) & "','" & _
                dest_dm.FormatSQL(reader.Item("HED_FONT2").ToString) & "','" & _
                dest_dm.FormatSQL(reader.Item("HED_TEXT2").ToString) & "','" & _
                dest_dm.FormatSQL(reader.Item("HED_FONT3").ToString) & "','" & _
                dest_dm.FormatSQL(reader.Item("HED_TEXT3").ToString) & "','" & _
                dest_dm.FormatSQL(reader.Item("HED_FONT4").ToString) & "','" & _
                dest_dm.FormatSQL(reader.Item("HED_TEXT4").ToString) & "'," & _
                S_HED_NOTES & ",'" & _
                dest_dm.FormatSQL(reader.Item("PRINTER").ToString) & "')"
                If dest_dm.ExecuteCommand(sql) = False Then
                    reader.Close()
                    Throw New Exception("Error HEADERS table!" & vbCrLf _
                         & "(" & DataManager.DBErrorMessage & ")" & vbCrLf)
                End If
                ' Progress advances once per copied header, matching Headers.Count in the total.
                If mFWait Is Nothing = False Then
                    mFWait.UpdateProgressBar(progressIndex, -1)
                    progressIndex += 1
                End If
            Loop
            reader.Close()
        End If

        'Setups
        sql = "SELECT SETUPS.* FROM SETUPS WHERE (((SETUPS.ID_SCL)=" & IDScaleCopy.ToString & "))"
        reader = mgr.ExecuteQuery(sql)
        FlagRowExists = reader.HasRows
        reader.Close()
        If FlagRowExists = True Then
            Espr1 = "SELECT " & mScale.ID.ToString & " AS Espr1, SETUPS.STP_NAME, " _
                                                & "SETUPS.STP_VALUE, SETUPS.STP_NOTES, SETUPS.STP_SCLVER " _
                                                & "FROM SETUPS WHERE (SETUPS.ID_SCL=" & IDScaleCopy.ToString & ")"
            reader = mgr.ExecuteQuery(Espr1)
            Do While reader.Read
                Dim S_STP_NOTES As String
                If IsDBNull(reader.Item("STP_NOTES")) Then
                    S_STP_NOTES = ""
                Else
                    S_STP_NOTES = "'" & dest_dm.FormatSQL(reader.Item("STP_NOTES")) & "'"
                End If

                Dim STP_SCLVER As String
                ' A null STP_SCLVER is stored as an empty string, while a null STP_NOTES is stored
                ' as SQL NULL.
                If IsDBNull(reader.Item("STP_SCLVER")) Then
                    STP_SCLVER = ""
                Else
                    STP_SCLVER = reader.Item("STP_SCLVER")
                End If
                If S_STP_NOTES = "" Then
                    S_STP_NOTES = "NULL"
                End If
                sql = "INSERT INTO SETUPS ( ID_SCL, STP_NAME, STP_VALUE, STP_NOTES, STP_SCLVER ) VALUES('" _
                   & reader.Item("Espr1").ToString & "','" & dest_dm.FormatSQL(reader.Item("STP_NAME").ToString) & "','" _
                   & dest_dm.FormatSQL(reader.Item("STP_VALUE").ToString) & "'," & S_STP_NOTES & ", '" & dest_dm.FormatSQL(STP_SCLVER) & "')"
                If dest_dm.ExecuteCommand(sql) = False Then
                    reader.Close()
                    Throw New Exception("Error SETUPS table!" & vbCrLf _
                        & "(" & DataManager.DBErrorMessage & ")" & vbCrLf)
                End If
                If mFWait Is Nothing = False Then
                    mFWait.UpdateProgressBar(progressIndex, -1)
                    progressIndex += 1
                End If

            Loop
            reader.Close()
        End If

        '++ Attachments
        Dim orig_scale As New Scale(IDScaleCopy, mgr)
        Dim scale_attachments As New Attachments(orig_scale, mgr)
        If scale_attachments Is Nothing = False AndAlso scale_attachments.Count > 0 Then
            For Each att As Attachment In scale_attachments
                Dim file_path As String = System.IO.Path.GetTempPath & "\" & att.Description
                If System.IO.File.Exists(file_path) Then System.IO.File.Delete(file_path)
                att.SaveFile(file_path, mgr)
                Dim att_new As New Attachment(0, mScale, att.Description, att.Size, att.Type, att.AttDateTime, file_path)
                If att_new.Save(mScale.ID, dest_dm, True, att.AttDateTime) Then
                    System.IO.File.Delete(file_path)
                Else
                    Throw New Exception("Error ATTACHMENT table!" & vbCrLf _
                        & "(" & DataManager.DBErrorMessage & ")" & vbCrLf)
                End If
                If mFWait Is Nothing = False Then
                    mFWait.UpdateProgressBar(progressIndex, -1)
                    progressIndex += 1
                End If

            Next

        End If

        '-- Attachments


        arcs = Nothing
        ' The result reflects only whether the source had databases. CopyScale uses it to decide
        ' whether to save the copy again.
        AggiornaDb = newDB
    End Function

    ''' <summary>
    ''' Windows code page for the version language, looked up in Language\Languages.ini. It returns
    ''' 1252 when the language is empty, is XX, or is not listed.
    ''' </summary>
    Public Function GetLanguageCodePage() As Integer
        Dim ris As Integer = 1252
        Dim lang As String = Me.Version.Language
        If lang = "" OrElse lang = "XX" Then
            Return ris
        End If
        Dim lan As Dallaza.Dictionary.Dictionary.SLanguage = Dallaza.Dictionary.Dictionary.LanguageInfoFromID(Application.StartupPath & "\Language\Languages.ini", lang)
        If lan Is Nothing Then Return ris
        Return lan.LanguageWindCode
    End Function

    ''' <summary>
    ''' A stored code page above zero wins. Zero or less falls back to the one derived from the
    ''' version language.
    ''' </summary>
    Public Function GetCodePage() As Integer
        If m_CodePage > 0 Then Return m_CodePage
        Return GetLanguageCodePage()
    End Function

    ''' <summary>
    ''' Language name from Languages.ini for the version language. It returns an empty string for an
    ''' empty language, for XX or ML, and when the language is not listed.
    ''' </summary>
    Public Function GetLanguageDescription() As String
        Dim ris As String = ""
        Dim lang As String = Me.Version.Language
        If lang = "" OrElse lang = "XX" OrElse lang = "ML" Then Return ris

        Dim locale_lang As Dallaza.Dictionary.Dictionary.SLanguage = Dallaza.Dictionary.Dictionary.LanguageInfoFromID(Application.StartupPath & "\Language\Languages.ini", lang)
        If locale_lang Is Nothing = False Then ris = locale_lang.LanguageName
        Return ris

    End Function

    ''' <summary>
    ''' First tries the stored code page: the first language group whose Windows code page equals it
    ''' supplies the ISO code. Failing that, it looks up the version language. ISO-8859-1 is
    ''' returned for an empty language, XX or an unknown one. For example, a stored 1250 with a
    ''' group whose LanguageWindCode is 1250 returns that group's LanguageCode.
    ''' </summary>
    Public Function GetIsoCode() As String

        If m_CodePage > 0 Then
            Dim list As List(Of Dallaza.Dictionary.Dictionary.SLanguage) = Dallaza.Dictionary.Dictionary.AvailableLanguageGroups(Application.StartupPath & "\Language\Languages.ini")
            For Each L As Dallaza.Dictionary.Dictionary.SLanguage In list
                If L.LanguageWindCode = m_CodePage Then Return L.LanguageCode
            Next
        End If
        Dim ris As String = "ISO-8859-1"
        Dim lang As String = Me.Version.Language
        If lang = "" OrElse lang = "XX" Then
            Return ris
        End If
        Dim lan As Dallaza.Dictionary.Dictionary.SLanguage = Dallaza.Dictionary.Dictionary.LanguageInfoFromID(Application.StartupPath & "\Language\Languages.ini", lang)
        If lan Is Nothing Then Return ris
        Return lan.LanguageCode
    End Function

    ''' <summary>
    ''' Parses the PRINTMACROS section of the setup XML into m_Macros, print-block links and styles,
    ''' at most once per instance. Returns whether any macro was loaded. A load failure returns
    ''' False and is remembered, so later calls return False without retrying.
    ''' </summary>
    Public Function LoadMacros() As Boolean
        If mLoadedMacros = True Then
            Return m_Macros.Items.Count > 0
        End If

        mLoadedMacros = True

        Dim setup As New Setup(Me)
        Dim xmlFileSetup As String = setup.XmlSetupFile

        m_Macros = New Macros()

        '''''''''Rilevo numero e descrizione
        If xmlFileSetup <> "" Then
            Dim xmlfile As New System.Xml.XmlDocument
            Try
                xmlfile.Load(xmlFileSetup)
            Catch
                Return False
            End Try
            ' The ENV sections are expected as children of the last child of the document's last
            ' child, the same level the other setup readers below use.
            Dim nodeSetup As System.Xml.XmlNode = xmlfile.LastChild.LastChild
            Dim nodeLan As Dallaza.Dictionary.Dictionary.SLanguage = _
                Dallaza.Dictionary.Dictionary.LanguageInfoFromID(Application.StartupPath & "\Language\Languages.ini", m_Version.Language)
            Dim lanName As String = ""
            If nodeLan Is Nothing = False Then lanName = nodeLan.LanguageName
            ' Two language keys are used. lanNameUpper comes from the scale's own version language
            ' and selects previews. dcmUpper is the UI dictionary language and selects
            ' descriptions, parameters and links. English is the fallback for both.
            Dim lanNameUpper As String = lanName.ToUpper(Globalization.CultureInfo.InvariantCulture)
            Dim dcmUpper As String = FMain.Dictionary.Language.ToUpper(Globalization.CultureInfo.InvariantCulture)
            For index As Integer = 0 To nodeSetup.ChildNodes.Count - 1
                Dim element As System.Xml.XmlNode = nodeSetup.ChildNodes(index)

                ' Only the first PRINTMACROS section is read, because of the Exit For at the end
                ' of this block.
                If element.Name.ToUpper(Globalization.CultureInfo.InvariantCulture) = "ENV" AndAlso element.Attributes("name").Value.ToUpper(Globalization.CultureInfo.InvariantCulture) = "PRINTMACROS" Then
                    Dim n As System.Xml.XmlNode
                    Dim ok_ As Boolean = True

                    For Each n In element.ChildNodes 'i Macro
                        If n.Name.ToUpper(Globalization.CultureInfo.InvariantCulture) = "MACRO" Then
                            Dim e As System.Xml.XmlNode
                            Dim description As String = ""
                            Dim description_eng As String = ""
                            Dim macro_num As Integer
                            Dim macro_terminators As Integer = 0
                            Dim macro_preview As String = ""
                            Dim macro_preview_pars As List(Of Macro.MacroParamPreview) = Nothing
                            Dim macro_preview_pars_eng As List(Of Macro.MacroParamPreview) = Nothing
                            Dim macro_params As String = ""
                            Dim macro_params_eng As String = ""
                            Dim html_macro_params As String = ""
                            Dim html_macro_params_eng As String = ""


                            Dim style As String = ""
                            ' Reset for each macro. A non-numeric NUMBER or TERMINATORS element
                            ' drops the whole macro.
                            ok_ = True
                            For Each e In n.ChildNodes 'i parametri del macro (num, descr, dlgDescr, terminaors)
                                If e.Name.ToUpper(Globalization.CultureInfo.InvariantCulture) = "NUMBER" Then
                                    Dim s As String = e.InnerText
                                    If IsNumeric(s) Then
                                        macro_num = CInt(s)
                                    Else
                                        ok_ = False : Exit For
                                    End If
                                ElseIf e.Name.ToUpper(Globalization.CultureInfo.InvariantCulture) = "DESCRIPTION" Then
                                    ' Tells a translated element from a plain one: the first child
                                    ' of a text-only element is a text node without children. With
                                    ' translations, the UI language and English are picked out,
                                    ' and the loop stops once both have been found.
                                    If e.FirstChild Is Nothing = False AndAlso e.FirstChild.HasChildNodes Then
                                        For Each trad_node As Xml.XmlNode In e.ChildNodes
                                            If trad_node.Attributes("language").Value.ToUpper(Globalization.CultureInfo.InvariantCulture) = dcmUpper Then
                                                description = trad_node.InnerText
                                            ElseIf trad_node.Attributes("language").Value.ToUpper(Globalization.CultureInfo.InvariantCulture) = "ENGLISH" Then
                                                description_eng = trad_node.InnerText
                                            End If
                                            If description <> "" AndAlso description_eng <> "" Then Exit For
                                        Next
                                    Else
                                        description = e.InnerText
                                    End If


                                ElseIf e.Name.ToUpper(Globalization.CultureInfo.InvariantCulture) = "PREVIEW" Then
                                    ' Previews follow the scale's language, not the UI language. A
                                    ' preview in English is kept and used when the scale's
                                    ' language has no entry.
                                    If e.FirstChild.HasChildNodes Then
                                        Dim preview_node As Xml.XmlNode
                                        Dim name_found As Boolean = False
                                        Dim macro_preview_eng_alternative As String = ""
                                        For Each preview_node In e.ChildNodes
                                            If preview_node.Attributes("language").Value.ToUpper(Globalization.CultureInfo.InvariantCulture) = lanNameUpper Then
                                                macro_preview = preview_node.InnerText
                                                name_found = True
                                            ElseIf preview_node.Attributes("language").Value.ToUpper(Globalization.CultureInfo.InvariantCulture) = "ENGLISH" Then
                                                macro_preview_eng_alternative = preview_node.InnerText
                                            End If
                                        Next
                                        If name_found = False Then macro_preview = macro_preview_eng_alternative
                                    Else
                                        macro_preview = e.InnerText
                                    End If

                                ElseIf e.Name.ToUpper(Globalization.CultureInfo.InvariantCulture) = "TERMINATORS" Then
                                    Dim s As String = e.InnerText
                                    If IsNumeric(s) Then
                                        macro_terminators = CInt(s)
                                    Else
                                        ok_ = False : Exit For
                                    End If
                                ElseIf e.Name.ToUpper(Globalization.CultureInfo.InvariantCulture) = "PARAMETER" Then
                                    If e.FirstChild Is Nothing = False AndAlso e.FirstChild.HasChildNodes Then
                                        For Each trad_node As Xml.XmlNode In e.ChildNodes
                                            ' Children without attributes are skipped, so stray
                                            ' nodes between the translations do not stop the loop.
                                            If trad_node.Attributes.Count > 0 AndAlso trad_node.Attributes("language").Value.ToUpper(Globalization.CultureInfo.InvariantCulture) = dcmUpper Then
                                                macro_params = trad_node.InnerText
                                            ElseIf trad_node.Attributes.Count > 0 AndAlso trad_node.Attributes("language").Value.ToUpper(Globalization.CultureInfo.InvariantCulture) = "ENGLISH" Then
                                                macro_params_eng = trad_node.InnerText
                                            End If
                                            If macro_params <> "" AndAlso macro_params_eng <> "" Then Exit For
                                        Next
                                    Else
                                        macro_params = e.InnerText
                                    End If
                                ElseIf e.Name.ToUpper(Globalization.CultureInfo.InvariantCulture) = "HTMLPARAMETER" Then
                                    If e.FirstChild Is Nothing = False AndAlso e.FirstChild.HasChildNodes Then
                                        For Each trad_node As Xml.XmlNode In e.ChildNodes
                                            If trad_node.Attributes.Count > 0 AndAlso trad_node.Attributes("language").Value.ToUpper(Globalization.CultureInfo.InvariantCulture) = dcmUpper Then
                                                ' InnerXml rather than InnerText, so the HTML markup
                                                ' of the help text is kept.
                                                html_macro_params = trad_node.InnerXml
                                            ElseIf trad_node.Attributes.Count > 0 AndAlso trad_node.Attributes("language").Value.ToUpper(Globalization.CultureInfo.InvariantCulture) = "ENGLISH" Then
                                                html_macro_params_eng = trad_node.InnerXml
                                            End If
                                            If html_macro_params <> "" AndAlso html_macro_params_eng <> "" Then Exit For
                                        Next
                                    Else
                                        html_macro_params = e.InnerXml
                                    End If
                                    ' A style attribute names an entry from STYLES that is
                                    ' injected later. An empty attribute leaves style empty, so
                                    ' the default style applies.
                                    If e.Attributes.Count > 0 Then
                                        Dim S As String = e.Attributes.Item("style").Value
                                        If S <> "" Then style = S
                                    End If
                                ElseIf e.Name.ToUpper(Globalization.CultureInfo.InvariantCulture) = "PREVIEWPAR" Then
                                    ' Each PREVIEWPAR fills a new list for the scale's language,
                                    ' for English, or, when it has no attributes, for the scale's
                                    ' language. A later PREVIEWPAR for the same language replaces
                                    ' the earlier list, and an unmatched language is ignored.
                                    Dim prevpars As List(Of Macro.MacroParamPreview) = Nothing
                                    If e.Attributes.Count > 0 Then
                                        If e.Attributes("language").Value.ToUpper(Globalization.CultureInfo.InvariantCulture) = lanNameUpper Then
                                            macro_preview_pars = New List(Of Macro.MacroParamPreview)
                                            prevpars = macro_preview_pars
                                        ElseIf e.Attributes("language").Value.ToUpper(Globalization.CultureInfo.InvariantCulture) = "ENGLISH" Then
                                            macro_preview_pars_eng = New List(Of Macro.MacroParamPreview)
                                            prevpars = macro_preview_pars_eng
                                        End If
                                    Else
                                        macro_preview_pars = New List(Of Macro.MacroParamPreview)
                                        prevpars = macro_preview_pars
                                    End If
                                    If prevpars Is Nothing = False Then
                                        Dim el As Xml.XmlElement
                                        For Each el In e.ChildNodes
                                            ' An integer value makes an exact-match entry.
                                            ' Anything else is kept as a regular expression. For
                                            ' example, value 5 matches only 5, while 1[0-9]
                                            ' matches 10 to 19 in MacroPreview.
                                            If el.Name.ToUpper(Globalization.CultureInfo.InvariantCulture) = "PARAM" AndAlso el.Attributes.Count > 0 Then
                                                Dim s As String = el.Attributes("value").Value
                                                Dim num As Integer
                                                If Integer.TryParse(s, num) Then
                                                    Dim pp As New Macro.MacroParamPreview
                                                    pp.Numeric = True
                                                    pp.Parameter = num
                                                    pp.Preview = el.InnerXml
                                                    prevpars.Add(pp)
                                                Else
                                                    Dim pp As New Macro.MacroParamPreview
                                                    pp.Numeric = False
                                                    pp.Expressions = s
                                                    pp.Preview = el.InnerXml
                                                    prevpars.Add(pp)
                                                End If
                                            End If
                                        Next
                                    End If
                                End If
                            Next
                            If ok_ Then
                                Dim mac As New Macro
                                ' The description in the UI language wins; otherwise the English
                                ' one is used, possibly empty.
                                If description <> "" Then mac.Name = description Else mac.Name = description_eng
                                mac.ID = macro_num
                                mac.Terminators = macro_terminators
                                ' The Terminator flag is True exactly when the terminator count is
                                ' above zero.
                                If macro_terminators > 0 Then mac.Terminator = True Else mac.Terminator = False
                                mac.Preview = macro_preview
                                If macro_params <> "" Then mac.ParamaterDescription = macro_params Else mac.ParamaterDescription = macro_params_eng

                                ' The scale-language parameter previews are preferred, and the
                                ' English list is used only when the first is missing or empty.
                                If macro_preview_pars IsNot Nothing AndAlso macro_preview_pars.Count > 0 Then
                                    mac.ParamePreview = macro_preview_pars
                                ElseIf macro_preview_pars_eng IsNot Nothing AndAlso macro_preview_pars_eng.Count > 0 Then
                                    mac.ParamePreview = macro_preview_pars_eng
                                End If
                                If html_macro_params <> "" Then mac.HtmlParameterDescription = html_macro_params Else mac.HtmlParameterDescription = html_macro_params_eng

                                ' Styles are injected only if STYLES has been parsed already. A
                                ' named style needs an HTML help text starting with <html> and a
                                ' matching style name, compared case-insensitively. Without a
                                ' style attribute, the default style is used for such texts.
                                If mac.HtmlParameterDescription <> "" AndAlso m_PrintBlockStyles IsNot Nothing AndAlso m_PrintBlockStyles.Count > 0 Then
                                    Dim style_def As String = ""
                                    If style <> "" Then
                                        If mac.HtmlParameterDescription.ToLower.StartsWith("<html>") Then
                                            For i As Integer = 0 To m_PrintBlockStyles.Count - 1
                                                If m_PrintBlockStyles(i).Name.ToLower = style.ToLower Then
                                                    style_def = m_PrintBlockStyles(i).Value
                                                    Exit For
                                                End If
                                            Next
                                        End If
                                    ElseIf m_PrintBlockDefaultStyle Is Nothing = False AndAlso mac.HtmlParameterDescription.ToLower.StartsWith("<html>") Then
                                        style_def = m_PrintBlockDefaultStyle.Value
                                    End If

                                    If style_def <> "" Then

                                        ' Inserts the style into a new head after the opening tag.
                                        ' For example, <html><b>x</b></html> with style S becomes
                                        ' <html><head>S</head><b>x</b></html>.
                                        mac.HtmlParameterDescription = "<html><head>" & style_def & "</head>" & mac.HtmlParameterDescription.Substring("<html>".Length)
                                    End If
                                End If

                                m_Macros.Add(mac)
                            End If
                        ElseIf n.Name.ToUpper(Globalization.CultureInfo.InvariantCulture) = "LINKS" Then
                            ' Links need a non-empty name attribute. With language children, the
                            ' UI language is used, falling back to English; otherwise the link's
                            ' own inner XML is used.
                            For Each l As Xml.XmlNode In n.ChildNodes
                                If l.Name.ToUpper(Globalization.CultureInfo.InvariantCulture) = "LINK" Then
                                    Dim name As String = l.Attributes("name").Value
                                    If name <> "" Then
                                        If m_PrintBlockLinks Is Nothing Then m_PrintBlockLinks = New List(Of HtmlLink)
                                        Dim link As New HtmlLink
                                        link.Name = name
                                        If l.ChildNodes.Count > 0 Then
                                            Dim value As String = ""
                                            Dim eng_value As String = ""
                                            For Each lang As Xml.XmlNode In l.ChildNodes
                                                If lang.Name.ToUpper(Globalization.CultureInfo.InvariantCulture) = "LANGUAGE" Then
                                                    Dim s As String = lang.Attributes("language").Value
                                                    If s.ToUpper(Globalization.CultureInfo.InvariantCulture) = dcmUpper Then
                                                        value = lang.InnerXml
                                                    ElseIf s.ToUpper(Globalization.CultureInfo.InvariantCulture) = "ENGLISH" Then
                                                        eng_value = lang.InnerXml
                                                    End If
                                                End If
                                            Next
                                            If value <> "" Then
                                                link.Value = value
                                            Else
                                                link.Value = eng_value
                                            End If
                                        Else
                                            link.Value = l.InnerXml
                                        End If

                                        ' Looks for a style attribute and resolves it against the
                                        ' parsed styles. If there is no attribute, or no style
                                        ' matches, the default style is used when one exists.
                                        Dim defaultStyle As Boolean = False
                                        Dim defaultStyleDef As String = ""
                                        If l.Attributes.Count > 0 Then
                                            For Each att As Xml.XmlAttribute In l.Attributes
                                                If att.Name.ToLower = "style" Then
                                                    Dim styl As String = l.Attributes("style").Value
                                                    If styl <> "" AndAlso m_PrintBlockStyles IsNot Nothing AndAlso m_PrintBlockStyles.Count > 0 Then
                                                        For Each stpb As Scale.HtmlStyle In m_PrintBlockStyles
                                                            If stpb.Name.ToLower = styl.ToLower Then
                                                                defaultStyleDef = stpb.Value
                                                                defaultStyle = True
                                                                Exit For
                                                            End If
                                                        Next
                                                    End If
                                                    Exit For
                                                End If
                                            Next

                                        End If

                                        If defaultStyle = False AndAlso m_PrintBlockDefaultStyle Is Nothing = False Then
                                            defaultStyleDef = m_PrintBlockDefaultStyle.Value
                                        End If

                                        ' The style goes into the link only when the value starts
                                        ' with <html>, ignoring case.
                                        If defaultStyleDef <> "" AndAlso link.Value.ToLower.StartsWith("<html>") Then
                                            link.Value = "<html><head>" & defaultStyleDef & "</head>" & link.Value.Substring("<html>".Length)
                                        End If

                                        m_PrintBlockLinks.Add(link)
                                    End If

                                End If


                            Next
                        ElseIf n.Name.ToUpper(Globalization.CultureInfo.InvariantCulture) = "STYLES" Then
                            ' Every child element of STYLES becomes a style named after its
                            ' upper-cased element name. An element named STYLEDEF also becomes the
                            ' default style. Macros and links that appear earlier in the file have
                            ' already been parsed, so they do not get these styles.
                            For Each l As Xml.XmlNode In n.ChildNodes
                                If m_PrintBlockStyles Is Nothing Then m_PrintBlockStyles = New List(Of HtmlStyle)
                                Dim stl As New HtmlStyle
                                stl.Name = l.Name.ToUpper(Globalization.CultureInfo.InvariantCulture)
                                stl.Value = l.InnerXml
                                m_PrintBlockStyles.Add(stl)
                                If stl.Name.ToUpper(Globalization.CultureInfo.InvariantCulture) = "STYLEDEF" Then m_PrintBlockDefaultStyle = stl
                            Next
                        End If
                    Next

                    Exit For
                End If
            Next
        End If

        Return m_Macros.Items.Count > 0

    End Function

    ''' <summary>
    ''' Returns the preview text for macro macronum with param applied and term appended Terminators
    ''' times, and sets macro_found. m_Macros is read directly, so LoadMacros or the Macros property
    ''' must have run first. An unknown macro returns an empty string with macro_found False.
    ''' </summary>
    Public Function MacroPreview(ByVal macronum As Integer, ByVal param As Integer, ByVal term As String, ByRef macro_found As Boolean) As String
        Dim preview As String = ""
        Dim ris As Boolean = False
        Dim i As Integer

        For i = 0 To m_Macros.Items.Count - 1
            If m_Macros(i).ID = macronum Then
                Dim prev As String = m_Macros(i).Preview
                ' A negative param skips the per-parameter previews and keeps the macro's general
                ' preview.
                If param >= 0 AndAlso m_Macros(i).ParamePreview Is Nothing = False AndAlso m_Macros(i).ParamePreview.Count > 0 Then
                    For index As Integer = 0 To m_Macros(i).ParamePreview.Count - 1

                        ' Numeric entries never reach the regular expression: a mismatch moves on
                        ' to the next entry and a match ends the search.
                        If m_Macros(i).ParamePreview(index).Numeric = True Then
                            If m_Macros(i).ParamePreview(index).Parameter <> param Then
                                Continue For
                            Else
                                prev = m_Macros(i).ParamePreview(index).Preview : Exit For
                            End If
                        End If

                        ' The expression is anchored at both ends. For example, the entry 1[0-9]
                        ' becomes ^1[0-9]$, which matches param 12 but not 120.
                        Dim exp As New Text.RegularExpressions.Regex("^" & m_Macros(i).ParamePreview(index).Expressions & "$")
                        Dim test As String = param.ToString
                        If exp.Match(test).Success Then
                            prev = m_Macros(i).ParamePreview(index).Preview
                            Exit For
                        End If
                    Next
                End If

                ' Escapes are decoded before the terminators are added. With Terminators 2 and
                ' term ;, a preview abc becomes abc;; after decoding.
                preview = FilterPreview(prev)
                If m_Macros(i).Terminator Then
                    For x As Integer = 0 To m_Macros(i).Terminators - 1
                        preview += term
                    Next
                End If
                ris = True
                Exit For
            End If
        Next

        macro_found = ris
        Return preview

    End Function

    ''' <summary>
    ''' Copies prev and turns each backslash-x followed by two hex digits into the character with
    ''' that code. For example, a\x0Db becomes a, character 13, b. A backslash not followed by x, or
    ''' with fewer than three characters after it, is copied unchanged. Invalid hex digits make all
    ''' four characters drop out, so \xZZ1 gives 1.
    ''' </summary>
    Public Function FilterPreview(ByVal prev As String) As String
        Dim sRis As String = ""
        Dim idx As Integer = 0
        Do While idx < prev.Length
            Select Case prev.Substring(idx, 1)
                Case "\"
                    If idx + 3 < prev.Length = True Then
                        If prev.Substring(idx + 1, 1).ToUpper(Globalization.CultureInfo.InvariantCulture) = "X" Then
                            Dim ch As String = prev.Substring(idx + 2, 2)
                            Try
                                Dim ch_value As Integer = CInt("&H" & ch)
                                sRis += Chr(ch_value)
                            Catch
                            End Try

                            idx += 4
                        Else
                            sRis += prev.Substring(idx, 1)
                            idx += 1
                        End If
                    Else
                        sRis += prev.Substring(idx, 1)
                        idx += 1
                    End If
                Case Else
                    sRis += prev.Substring(idx, 1)
                    idx += 1
            End Select
        Loop
        Return sRis
    End Function

    ''' <summary>
    ''' Reads a Y/N flag from the VERSION section of the setup XML once and caches it. Only the text
    ''' Y, in either case, gives True. A missing file, a load failure, a missing element or any
    ''' other text caches False.
    ''' </summary>
    Public Function MotorolaSupport() As Boolean
        If m_MotorolaSupport >= 0 Then Return m_MotorolaSupport > 0

        m_MotorolaSupport = 0

        Dim setup As New Setup(Me)
        Dim xmlFileSetup As String = setup.XmlSetupFile

        '''''''''Rilevo numero e descrizione
        If xmlFileSetup <> "" Then
            Dim xmlfile As New System.Xml.XmlDocument
            Try
                xmlfile.Load(xmlFileSetup)
            Catch
                Return False
            End Try

            Dim nodeSetup As System.Xml.XmlNode = xmlfile.LastChild.LastChild

            For index As Integer = 0 To nodeSetup.ChildNodes.Count - 1

                Dim element As System.Xml.XmlNode = nodeSetup.ChildNodes(index)

                If element.Name.ToUpper(Globalization.CultureInfo.InvariantCulture) = "ENV" AndAlso element.Attributes("name").Value.ToUpper(Globalization.CultureInfo.InvariantCulture) = "VERSION" Then
                    For Each n As Xml.XmlNode In element.ChildNodes
                        If n.Name.ToUpper(Globalization.CultureInfo.InvariantCulture) = "MOTOROLA" Then
                            If n.InnerText.ToUpper(Globalization.CultureInfo.InvariantCulture) <> "Y" Then Exit For

                            m_MotorolaSupport = 1

                            Exit For
                        End If
                    Next

                End If
            Next

        End If

        Return m_MotorolaSupport > 0

    End Function

    ''' <summary>
    ''' Same pattern as MotorolaSupport for a different element of the VERSION section. Only Y in
    ''' either case enables it, and a load failure caches False.
    ''' </summary>
    Public Function OimlParametersSupport() As Boolean
        If m_OimlSupport >= 0 Then Return m_OimlSupport > 0

        m_OimlSupport = 0

        Dim setup As New Setup(Me)
        Dim xmlFileSetup As String = setup.XmlSetupFile

        ''''''''' Rilevo numero e descrizione
        If xmlFileSetup <> "" Then
            Dim xmlfile As New System.Xml.XmlDocument
            Try
                xmlfile.Load(xmlFileSetup)
            Catch
                Return False
            End Try

            Dim nodeSetup As System.Xml.XmlNode = xmlfile.LastChild.LastChild

            For index As Integer = 0 To nodeSetup.ChildNodes.Count - 1

                Dim element As System.Xml.XmlNode = nodeSetup.ChildNodes(index)

                If element.Name.ToUpper(Globalization.CultureInfo.InvariantCulture) = "ENV" AndAlso element.Attributes("name").Value.ToUpper(Globalization.CultureInfo.InvariantCulture) = "VERSION" Then
                    For Each n As Xml.XmlNode In element.ChildNodes
                        If n.Name.ToUpper(Globalization.CultureInfo.InvariantCulture) = "OIML" Then
                            If n.InnerText.ToUpper(Globalization.CultureInfo.InvariantCulture) <> "Y" Then Exit For

                            m_OimlSupport = 1

                            Exit For
                        End If
                    Next

                End If
            Next

        End If

        Return m_OimlSupport > 0

    End Function

    ''' <summary>
    ''' Starts from Basic.BASIC_DEFAULT_VERSION and replaces it with the integer in the BASIC
    ''' element of the VERSION section. TryParse writes 0 when it fails, so the default is restored
    ''' in that case.
    ''' </summary>
    Public Function BasicVersion() As Integer
        If m_BasicVersion >= 0 Then Return m_BasicVersion

        m_BasicVersion = Basic.BASIC_DEFAULT_VERSION

        Dim setup As New Setup(Me)
        Dim xmlFileSetup As String = setup.XmlSetupFile

        ''''''''' Rilevo numero e descrizione
        If xmlFileSetup <> "" Then
            Dim xmlfile As New System.Xml.XmlDocument
            Try
                xmlfile.Load(xmlFileSetup)
            Catch
                Return m_BasicVersion
            End Try

            Dim nodeSetup As System.Xml.XmlNode = xmlfile.LastChild.LastChild

            For index As Integer = 0 To nodeSetup.ChildNodes.Count - 1

                Dim element As System.Xml.XmlNode = nodeSetup.ChildNodes(index)

                If element.Name.ToUpper(Globalization.CultureInfo.InvariantCulture) = "ENV" AndAlso element.Attributes("name").Value.ToUpper(Globalization.CultureInfo.InvariantCulture) = "VERSION" Then
                    For Each n As Xml.XmlNode In element.ChildNodes
                        If n.Name.ToUpper(Globalization.CultureInfo.InvariantCulture) = "BASIC" Then
                            If Integer.TryParse(n.InnerText, m_BasicVersion) = False Then
                                m_BasicVersion = Basic.BASIC_DEFAULT_VERSION
                            End If

                            Exit For
                        End If
                    Next

                End If
            Next

        End If

        Return m_BasicVersion

    End Function

    ''' <summary>
    ''' Same as BasicVersion for the TOKENS element, with Token.TOKENS_DEFAULT_VERSION as the
    ''' default.
    ''' </summary>
    Public Function TokensVersion() As Integer
        If m_TokensVersion >= 0 Then Return m_TokensVersion

        m_TokensVersion = Token.TOKENS_DEFAULT_VERSION

        Dim setup As New Setup(Me)
        Dim xmlFileSetup As String = setup.XmlSetupFile

        '''''''''Rilevo numero e descrizione
        If xmlFileSetup <> "" Then
            Dim xmlfile As New System.Xml.XmlDocument
            Try
                xmlfile.Load(xmlFileSetup)
            Catch
                Return m_TokensVersion
            End Try

            Dim nodeSetup As System.Xml.XmlNode = xmlfile.LastChild.LastChild

            For index As Integer = 0 To nodeSetup.ChildNodes.Count - 1

                Dim element As System.Xml.XmlNode = nodeSetup.ChildNodes(index)

                If element.Name.ToUpper(Globalization.CultureInfo.InvariantCulture) = "ENV" AndAlso element.Attributes("name").Value.ToUpper(Globalization.CultureInfo.InvariantCulture) = "VERSION" Then
                    For Each n As Xml.XmlNode In element.ChildNodes
                        If n.Name.ToUpper(Globalization.CultureInfo.InvariantCulture) = "TOKENS" Then
                            If Integer.TryParse(n.InnerText, m_TokensVersion) = False Then
                                m_TokensVersion = Token.TOKENS_DEFAULT_VERSION
                            End If

                            Exit For
                        End If
                    Next

                End If
            Next

        End If

        Return m_TokensVersion

    End Function

    ''' <summary>
    ''' Defaults to 300. An empty PRINTBLOCKSSTART element gives 0, and an integer replaces the
    ''' default; for example, 250 gives 250. Non-numeric text keeps 300.
    ''' </summary>
    Public Function PrintBlocksStart() As Integer
        If m_PrintBlocksStart >= 0 Then Return m_PrintBlocksStart

        m_PrintBlocksStart = 300

        Dim setup As New Setup(Me)
        Dim xmlFileSetup As String = setup.XmlSetupFile

        '''''''''Rilevo numero e descrizione
        If xmlFileSetup <> "" Then
            Dim xmlfile As New System.Xml.XmlDocument
            Try
                xmlfile.Load(xmlFileSetup)
            Catch
                Return m_PrintBlocksStart
            End Try

            Dim nodeSetup As System.Xml.XmlNode = xmlfile.LastChild.LastChild

            For index As Integer = 0 To nodeSetup.ChildNodes.Count - 1

                Dim element As System.Xml.XmlNode = nodeSetup.ChildNodes(index)

                If element.Name.ToUpper(Globalization.CultureInfo.InvariantCulture) = "ENV" AndAlso element.Attributes("name").Value.ToUpper(Globalization.CultureInfo.InvariantCulture) = "VERSION" Then
                    For Each n As Xml.XmlNode In element.ChildNodes
                        If n.Name.ToUpper(Globalization.CultureInfo.InvariantCulture) = "PRINTBLOCKSSTART" Then
                            Dim s As String = n.InnerText
                            If s = "" Then
                                m_PrintBlocksStart = 0
                                Exit For
                            End If

                            Dim i As Integer = 0
                            If Integer.TryParse(s, i) = False Then Exit For
                            m_PrintBlocksStart = i
                            Exit For
                        End If
                    Next

                End If
            Next

        End If

        Return m_PrintBlocksStart

    End Function

    ''' <summary>
    ''' Same rules as PrintBlocksStart for PARAMPRINTBLOCKSSTART, with 600 as the default and an
    ''' empty element giving 0.
    ''' </summary>
    Public Function ParameterPrintBlocksStart() As Integer
        If m_ParameterPrintBlocksStart >= 0 Then Return m_ParameterPrintBlocksStart

        m_ParameterPrintBlocksStart = 600

        Dim setup As New Setup(Me)
        Dim xmlFileSetup As String = setup.XmlSetupFile

        '''''''''Rilevo numero e descrizione
        If xmlFileSetup <> "" Then
            Dim xmlfile As New System.Xml.XmlDocument
            Try
                xmlfile.Load(xmlFileSetup)
            Catch
                Return m_ParameterPrintBlocksStart
            End Try

            Dim nodeSetup As System.Xml.XmlNode = xmlfile.LastChild.LastChild

            For index As Integer = 0 To nodeSetup.ChildNodes.Count - 1

                Dim element As System.Xml.XmlNode = nodeSetup.ChildNodes(index)

                If element.Name.ToUpper(Globalization.CultureInfo.InvariantCulture) = "ENV" AndAlso element.Attributes("name").Value.ToUpper(Globalization.CultureInfo.InvariantCulture) = "VERSION" Then

                    For Each n As Xml.XmlNode In element.ChildNodes
                        If n.Name.ToUpper(Globalization.CultureInfo.InvariantCulture) = "PARAMPRINTBLOCKSSTART" Then
                            Dim s As String = n.InnerText
                            If s = "" Then
                                m_ParameterPrintBlocksStart = 0
                                Exit For
                            End If

                            Dim i As Integer = 0
                            If Integer.TryParse(s, i) = False Then Exit For
                            m_ParameterPrintBlocksStart = i
                            Exit For
                        End If
                    Next

                End If
            Next

        End If

        Return m_ParameterPrintBlocksStart

    End Function

    ''' <summary>
    ''' Returns the display format IDs listed in the VERSION section and caches them, even when the
    ''' list is empty. Items and PrintFormats use the list to decide whether display formats exist.
    ''' </summary>
    Public Function DisplayFormat() As List(Of Integer)

        If m_DisplayFormat Is Nothing = False Then Return m_DisplayFormat

        m_DisplayFormat = New List(Of Integer)

        Dim setup As New Setup(Me)
        Dim xmlFileSetup As String = setup.XmlSetupFile

        If xmlFileSetup <> "" Then
            Dim xmlfile As New System.Xml.XmlDocument
            Try
                xmlfile.Load(xmlFileSetup)
            Catch
                ' On a load failure the empty list is returned and stays cached.
                Return m_DisplayFormat
            End Try

            Dim nodeSetup As System.Xml.XmlNode

            nodeSetup = xmlfile.LastChild.LastChild

            For index As Integer = 0 To nodeSetup.ChildNodes.Count - 1

                Dim element As System.Xml.XmlNode = nodeSetup.ChildNodes(index)

                If element.Name.ToUpper(Globalization.CultureInfo.InvariantCulture) = "ENV" AndAlso element.Attributes("name").Value.ToUpper(Globalization.CultureInfo.InvariantCulture) = "VERSION" Then

                    For Each n As Xml.XmlNode In element.ChildNodes
                        If n.Name.ToUpper(Globalization.CultureInfo.InvariantCulture) = "DISPLAYFORMAT" Then
                            ' Empty entries are dropped, and entries that are not integers are
                            ' skipped. TryParse accepts surrounding spaces by default, so 10, 11,x
                            ' gives 10 and 11.
                            Dim ids As String() = n.InnerText.Split(New Char() {","c}, System.StringSplitOptions.RemoveEmptyEntries)
                            If ids.Length > 0 Then
                                For Each s As String In ids
                                    Dim i As Integer
                                    If Integer.TryParse(s, i) = True Then m_DisplayFormat.Add(i)
                                Next
                            End If
                            Exit For
                        End If
                    Next

                End If
            Next

        End If

        Return m_DisplayFormat

    End Function

    ''' <summary>
    ''' Parses the first DISPLAYFORMAT section into m_DisplayCommands and m_DisplayLinks, at most
    ''' once. The commands are sorted at the end. Returns whether any command was loaded, and a load
    ''' failure returns False and is remembered.
    ''' </summary>
    Public Function LoadDisplayFormatCommands() As Boolean
        If mLoadedDisplayFormatCommands = True Then
            Return m_DisplayCommands IsNot Nothing AndAlso m_DisplayCommands.Count > 0
        End If

        mLoadedDisplayFormatCommands = True

        m_DisplayCommands = New DisplayCommands

        Dim setup As New Setup(Me)
        Dim xmlFileSetup As String = setup.XmlSetupFile

        '''''''''Rilevo numero e descrizione
        If xmlFileSetup <> "" Then
            Dim xmlfile As New System.Xml.XmlDocument
            Try
                xmlfile.Load(xmlFileSetup)
            Catch
                Return False
            End Try
            Dim nodeSetup As System.Xml.XmlNode = xmlfile.LastChild.LastChild
            Dim nodeLan As Dallaza.Dictionary.Dictionary.SLanguage = _
                     Dallaza.Dictionary.Dictionary.LanguageInfoFromID(Application.StartupPath & "\Language\Languages.ini", m_Version.Language)
            Dim lanName As String = ""
            If nodeLan Is Nothing = False Then lanName = nodeLan.LanguageName
            Dim lanNameUpper As String = lanName.ToUpper(Globalization.CultureInfo.InvariantCulture)
            Dim dcmUpper As String = FMain.Dictionary.Language.ToUpper(Globalization.CultureInfo.InvariantCulture)
            For index As Integer = 0 To nodeSetup.ChildNodes.Count - 1
                Dim element As System.Xml.XmlNode = nodeSetup.ChildNodes(index)

                If element.Name.ToUpper(Globalization.CultureInfo.InvariantCulture) = "ENV" AndAlso element.Attributes("name").Value.ToUpper(Globalization.CultureInfo.InvariantCulture) = "DISPLAYFORMAT" Then
                    Dim n As System.Xml.XmlNode
                    Dim ok_ As Boolean = True

                    For Each n In element.ChildNodes
                        If n.Name.ToUpper(Globalization.CultureInfo.InvariantCulture) = "COMMAND" Then
                            Dim e As System.Xml.XmlNode
                            Dim cmd_index As Integer
                            Dim desc As String = ""
                            Dim desc_eng As String = ""
                            Dim format As String = ""
                            Dim html_params As String = ""
                            Dim html_params_eng As String = ""

                            ' A non-numeric INDEX drops the command. DESCRIPTION, FORMAT and HELP
                            ' use the same translated-versus-plain test as the macro parser.
                            ok_ = True
                            For Each e In n.ChildNodes
                                If e.Name.ToUpper(Globalization.CultureInfo.InvariantCulture) = "INDEX" Then
                                    Dim s As String = e.InnerText
                                    If IsNumeric(s) Then
                                        cmd_index = CInt(s)
                                    Else
                                        ok_ = False : Exit For
                                    End If
                                ElseIf e.Name.ToUpper(Globalization.CultureInfo.InvariantCulture) = "DESCRIPTION" Then
                                    If e.FirstChild.HasChildNodes Then
                                        For Each trad_node As Xml.XmlNode In e.ChildNodes
                                            If trad_node.Attributes("language").Value.ToUpper(Globalization.CultureInfo.InvariantCulture) = dcmUpper Then
                                                desc = trad_node.InnerText
                                            ElseIf trad_node.Attributes("language").Value.ToUpper(Globalization.CultureInfo.InvariantCulture) = "ENGLISH" Then
                                                desc_eng = trad_node.InnerText
                                            End If
                                            If desc <> "" AndAlso desc_eng <> "" Then Exit For
                                        Next
                                    Else
                                        desc = e.InnerText
                                    End If
                                ElseIf e.Name.ToUpper(Globalization.CultureInfo.InvariantCulture) = "FORMAT" Then
                                    ' The format text follows the UI language, with an English
                                    ' fallback. The macro previews instead follow the scale's
                                    ' language.
                                    If e.FirstChild.HasChildNodes Then
                                        Dim txt_node As Xml.XmlNode
                                        Dim name_found As Boolean = False
                                        Dim format_eng_alternative As String = ""
                                        For Each txt_node In e.ChildNodes
                                            If txt_node.Attributes("language").Value.ToUpper(Globalization.CultureInfo.InvariantCulture) = dcmUpper Then
                                                format = txt_node.InnerText
                                                name_found = True
                                            ElseIf txt_node.Attributes("language").Value.ToUpper(Globalization.CultureInfo.InvariantCulture) = "ENGLISH" Then
                                                format_eng_alternative = txt_node.InnerText
                                            End If
                                        Next
                                        If name_found = False Then format = format_eng_alternative
                                    Else
                                        format = e.InnerText
                                    End If
                                ElseIf e.Name.ToUpper(Globalization.CultureInfo.InvariantCulture) = "HELP" Then

                                    If e.FirstChild Is Nothing = False AndAlso e.FirstChild.HasChildNodes Then
                                        For Each trad_node As Xml.XmlNode In e.ChildNodes
                                            If trad_node.Attributes.Count > 0 AndAlso trad_node.Attributes("language").Value.ToUpper(Globalization.CultureInfo.InvariantCulture) = dcmUpper Then
                                                html_params = trad_node.InnerXml
                                            ElseIf trad_node.Attributes.Count > 0 AndAlso trad_node.Attributes("language").Value.ToUpper(Globalization.CultureInfo.InvariantCulture) = "ENGLISH" Then
                                                html_params_eng = trad_node.InnerXml
                                            End If
                                            If html_params <> "" AndAlso html_params_eng <> "" Then Exit For
                                        Next
                                    Else
                                        html_params = e.InnerXml
                                    End If

                                End If
                            Next
                            If ok_ Then
                                Dim dcomm As New DisplayCommand

                                dcomm.Index = cmd_index
                                ' The UI-language description wins over the English one, and the
                                ' same rule applies to the HTML help.
                                If desc <> "" Then dcomm.Description = desc Else dcomm.Description = desc_eng
                                dcomm.Format = format
                                If html_params <> "" Then dcomm.HtmlParameterDescription = html_params Else dcomm.HtmlParameterDescription = html_params_eng

                                m_DisplayCommands.Add(dcomm)
                            End If
                        ElseIf n.Name.ToUpper(Globalization.CultureInfo.InvariantCulture) = "LINKS" Then
                            ' Display links take the UI language with an English fallback, and no
                            ' styles are injected into them.
                            For Each l As Xml.XmlNode In n.ChildNodes
                                If l.Name.ToUpper(Globalization.CultureInfo.InvariantCulture) = "LINK" Then
                                    Dim name As String = l.Attributes("name").Value
                                    If name <> "" Then
                                        If m_DisplayLinks Is Nothing Then m_DisplayLinks = New List(Of HtmlLink)
                                        Dim link As New HtmlLink
                                        link.Name = name
                                        If l.ChildNodes.Count > 0 Then
                                            Dim value As String = ""
                                            Dim eng_value As String = ""
                                            For Each lang As Xml.XmlNode In l.ChildNodes
                                                If lang.Name.ToUpper(Globalization.CultureInfo.InvariantCulture) = "LANGUAGE" Then
                                                    Dim s As String = lang.Attributes("language").Value
                                                    If s.ToUpper(Globalization.CultureInfo.InvariantCulture) = dcmUpper Then
                                                        value = lang.InnerXml
                                                    ElseIf s.ToUpper(Globalization.CultureInfo.InvariantCulture) = "ENGLISH" Then
                                                        eng_value = lang.InnerXml
                                                    End If
                                                End If
                                            Next
                                            If value <> "" Then
                                                link.Value = value
                                            Else
                                                link.Value = eng_value
                                            End If
                                        Else
                                            link.Value = l.InnerXml
                                        End If
                                        m_DisplayLinks.Add(link)
                                    End If

                                End If


                            Next
                        End If
                    Next

                    Exit For
                End If
            Next
            If m_DisplayCommands.Count > 0 Then m_DisplayCommands.Sort() 'estrae in ordine
        End If

        Return m_DisplayCommands.Count > 0

    End Function

    ''' <summary>
    ''' Builds the sorted list of print formats on first read. Entries come first from the
    ''' printformats ENV and then from comformats, both under ROOT and VERS. DISPLAY, PC and BASIC
    ''' entries are added when needed. A failed load returns Nothing without caching, so the parse
    ''' is retried on the next read.
    ''' </summary>
    Public ReadOnly Property PrintFormats() As List(Of PrintFormatDescription)
        Get
            If m_PrintFormats Is Nothing Then
                Dim setup As New Setup(Me)
                Dim xmlFileSetup As String = setup.XmlSetupFile
                Dim p As PrintFormatDescription

                If xmlFileSetup <> "" Then
                    Dim xmlfile As New System.Xml.XmlDocument
                    Try
                        xmlfile.Load(xmlFileSetup)
                    Catch
                        Return Nothing
                    End Try
                    Dim nodeRoot As System.Xml.XmlNode = Nothing
                    ' Unlike the other readers, this one finds ROOT and VERS by name instead of
                    ' taking the last children.
                    For Each n As Xml.XmlNode In xmlfile.ChildNodes
                        If n.Name.ToUpper(Globalization.CultureInfo.InvariantCulture) = "ROOT" Then
                            nodeRoot = n : Exit For
                        End If
                    Next
                    If nodeRoot Is Nothing = False Then
                        Dim nodeVers As System.Xml.XmlNode = Nothing
                        For Each n As Xml.XmlNode In nodeRoot.ChildNodes
                            If n.Name.ToUpper(Globalization.CultureInfo.InvariantCulture) = "VERS" Then
                                nodeVers = n : Exit For
                            End If
                        Next
                        If nodeVers Is Nothing = False Then
                            Dim nodePrintFormats As Xml.XmlNode = Nothing
                            Dim nodeComFormats As Xml.XmlNode = Nothing
                            For Each n As Xml.XmlNode In nodeVers.ChildNodes
                                ' ENV names are compared in lower case. Finding comformats also
                                ' sets m_HasComFormats, which controls the PC entry below.
                                If n.Name.ToUpper(Globalization.CultureInfo.InvariantCulture) = "ENV" AndAlso n.Attributes("name").Value.ToLower = "printformats" Then
                                    nodePrintFormats = n
                                ElseIf n.Name.ToUpper(Globalization.CultureInfo.InvariantCulture) = "ENV" AndAlso n.Attributes("name").Value.ToLower = "comformats" Then
                                    nodeComFormats = n
                                    m_HasComFormats = True
                                End If
                            Next
                            If nodePrintFormats Is Nothing = False OrElse nodeComFormats Is Nothing = False Then
                                Dim printFormat As Boolean
                                Dim nodeSetup As Xml.XmlNode
                                If nodePrintFormats Is Nothing = False Then
                                    printFormat = True
                                    nodeSetup = nodePrintFormats
                                Else
                                    printFormat = False
                                    nodeSetup = nodeComFormats
                                End If
                                ' With both sections present, printformats is read first, the flag
                                ' is cleared, and the second pass reads comformats. With only
                                ' comformats, printFormat is False, so the loop stops after one
                                ' pass.
                                While True
                                    For Each n As Xml.XmlNode In nodeSetup.ChildNodes

                                        If n.Name.ToUpper(Globalization.CultureInfo.InvariantCulture) = "FORMAT" Then
                                            Dim index_s As String = n.Attributes("index").Value
                                            Dim index As Integer
                                            ' A format needs a numeric index attribute and a
                                            ' description. The UI-language entry ends the search,
                                            ' English is kept as a fallback, and a format with
                                            ' neither is skipped.
                                            If index_s <> "" AndAlso Integer.TryParse(index_s, index) Then
                                                Dim desc_s As String = ""
                                                Dim desc_eng As String = ""
                                                For Each l As Xml.XmlNode In n.ChildNodes
                                                    If l.Name.ToUpper(Globalization.CultureInfo.InvariantCulture) = "LANGUAGE" Then
                                                        Dim s As String = l.Attributes("language").Value
                                                        If s.ToUpper(Globalization.CultureInfo.InvariantCulture) = FMain.Dictionary.Language.ToUpper(Globalization.CultureInfo.InvariantCulture) Then
                                                            desc_s = l.InnerText
                                                            Exit For
                                                        ElseIf s.ToUpper(Globalization.CultureInfo.InvariantCulture) = "ENGLISH" Then
                                                            desc_eng = l.InnerText
                                                        End If
                                                    End If
                                                Next
                                                If desc_s <> "" OrElse desc_eng <> "" Then
                                                    If desc_s = "" Then desc_s = desc_eng
                                                    p = New PrintFormatDescription
                                                    p.Index = index
                                                    p.Description = desc_s
                                                    If m_PrintFormats Is Nothing Then m_PrintFormats = New List(Of PrintFormatDescription)
                                                    m_PrintFormats.Add(p)
                                                End If
                                            End If
                                        End If
                                    Next
                                    If printFormat = False Then Exit While
                                    printFormat = False
                                    If nodeComFormats Is Nothing Then Exit While
                                    nodeSetup = nodeComFormats
                                End While
                            End If
                        End If
                    End If
                End If
                ' A DISPLAY entry is added only when the setup file lists no display format IDs.
                ' Otherwise those IDs are described through GetPrintFormatDescription.
                If Me.DisplayFormat Is Nothing OrElse Me.DisplayFormat.Count = 0 Then
                    p = New PrintFormatDescription
                    p.Index = PrintVector.DISPLAY_VECTOR
                    p.Description = "DISPLAY"
                    If m_PrintFormats Is Nothing Then m_PrintFormats = New List(Of PrintFormatDescription)
                    m_PrintFormats.Add(p)
                End If

                ' A PC entry is added when no comformats section was found, including when the
                ' setup file path is empty.
                If m_HasComFormats = False Then
                    Dim p2 As New PrintFormatDescription
                    p2.Index = PrintVector.PC_VECTOR
                    p2.Description = "PC"
                    If m_PrintFormats Is Nothing Then m_PrintFormats = New List(Of PrintFormatDescription)
                    m_PrintFormats.Add(p2)
                End If

                ' BASIC is always present, so the list is never empty once it has been built.
                p = New PrintFormatDescription
                p.Index = PrintVector.BASIC_VECTOR
                p.Description = "BASIC"
                If m_PrintFormats Is Nothing Then m_PrintFormats = New List(Of PrintFormatDescription)
                m_PrintFormats.Add(p)

                ' Sorted by Index through PrintFormatDescription.CompareTo.
                If m_PrintFormats Is Nothing = False Then m_PrintFormats.Sort()
            End If

            Return m_PrintFormats

        End Get
    End Property

    Public Property LinkedPort() As Dallaza.Communication.SerialPort
        Set(ByVal value As Dallaza.Communication.SerialPort)
            m_LinkedPort = value
        End Set
        Get
            Return m_LinkedPort
        End Get
    End Property
    ''' <summary>
    ''' Returns the description of the print format with that vector number. If there is none, any
    ''' display format ID returns Display. Anything else returns an empty string.
    ''' </summary>
    Public Function GetPrintFormatDescription(ByVal vectorno As Integer) As String
        If PrintFormats Is Nothing = False AndAlso PrintFormats.Count > 0 Then
            For index As Integer = 0 To PrintFormats.Count - 1
                If vectorno = PrintFormats(index).Index Then Return PrintFormats.Item(index).Description
            Next
        End If
        If Me.DisplayFormat Is Nothing = False AndAlso Me.DisplayFormat.Count > 0 Then
            For index As Integer = 0 To Me.DisplayFormat.Count - 1
                If vectorno = Me.DisplayFormat.Item(index) Then Return "Display"
            Next
        End If

        Return ""
    End Function

    Public Overrides ReadOnly Property VName() As String
        Get
            Return SN
        End Get
    End Property

    ''' <summary>
    ''' Shared helper that waits until a scale answers the version command and returns whether it
    ''' did. When hi_baudrate is True, it then asks the scale to switch to 115200 baud and switches
    ''' the port if the request succeeded.
    ''' </summary>
    Public Shared Function WaitScaleReady(ByVal comport As Dallaza.Communication.SerialPort, Optional ByVal hi_baudrate As Boolean = False) As Boolean
        Dim RETRY As Integer = 10
        Dim tries As Integer
        Dim ver_comm As Dallaza.Instruments.CommCommandVer
        Dim ris As Boolean = False
        Dim timeout As Integer = 2000
        Dim base_baudrate As Integer
        ' The base baud rate comes from the saved Port.xml configuration, not from the port passed
        ' in.
        Dim portRs232 As Dallaza.Communication.Rs232 = New Dallaza.Communication.SerialPort("Port.xml").Port232
        base_baudrate = portRs232.BaudRate

        ' Ports with Port above zero get 3 tries of 1000 ms each. Port 0 gets 10 tries of 2000 ms
        ' and is closed and reopened before every try.
        If comport.Port > 0 Then RETRY = 3 : timeout = 1000
        tries = RETRY
        ' Fast path: a port already at 115200 is checked once with a 2000 ms version command
        ' before falling back.
        If comport.Port232.BaudRate = 115200 Then
            ver_comm = New Dallaza.Instruments.CommCommandVer(comport)
            ver_comm.Start(2000)
            Do While ver_comm.Done = False
                Threading.Thread.Sleep(100)
            Loop
            If ver_comm.LastException.Number = 0 Then ris = True
        End If
        If ris = False Then
            ' Falls back to the base baud rate before retrying, so a scale that never switched can
            ' still be found.
            If comport.Port232.BaudRate <> base_baudrate Then comport.SetBaudRate(base_baudrate)
            Do 'Termina con tries = 0 / riconoscimento scala con ver_comm
                If comport.Port = 0 Then comport.Close()
                ' The delay starts once tries drops below RETRY minus 2. With RETRY 10 it applies
                ' from the fourth try (tries 7) onward. With RETRY 3 it would need tries below 1,
                ' which never happens inside the loop.
                If tries < RETRY - 2 Then Threading.Thread.Sleep(2500) 'IOS 4S ha bisogno tempo
                If comport.Port = 0 Then comport.Open()
                ris = False
                If comport.Port > 0 OrElse comport.IsOpen Then
                    ver_comm = New Dallaza.Instruments.CommCommandVer(comport)
                    ver_comm.Start(timeout)
                    Do While ver_comm.Done = False
                        Threading.Thread.Sleep(100)
                    Loop
                    If ver_comm.LastException.Number = 0 Then ris = True
                End If
                tries -= 1
                Application.DoEvents() 'Altrimenti il programma non risponde se il timeout di Verr() è alto e va da solo in timeout
            Loop While ris = False AndAlso tries > 0
            If ris = True AndAlso hi_baudrate = True Then
                Dim hbr_comm As New Dallaza.Instruments.CommCommandSetHighBaudRate(comport)
                hbr_comm.Start()
                Do While hbr_comm.Done = False
                    Threading.Thread.Sleep(100)
                Loop
                ' Elapsed time uses DateAndTime.Timer, the seconds since midnight, and the
                ' absolute difference. The loop spins without sleeping for 3 seconds, and the port
                ' stays at the base rate.
                If hbr_comm.LastException.Number <> 0 Then
                    'Se è la prima volta devo aspettare quanto la scala riavvie per fare lo switch a 115200 baud
                    Dim s As Double = DateAndTime.Timer
                    Do Until Math.Abs(DateAndTime.Timer - s) >= 3
                    Loop
                Else
                    ' The port is switched only after the scale accepted the command, so both
                    ' sides change together.
                    comport.SetBaudRate(115200)
                End If
            End If
        End If

        Return ris

    End Function
    ''' <summary>
    ''' Sends a version command with a 500 ms timeout. If it fails, WaitScaleReady runs without high
    ''' baud rate, which retries at the base baud rate from Port.xml.
    ''' </summary>
    Public Shared Sub CheckHighBaudRate(ByVal comport As Dallaza.Communication.SerialPort)
        Dim vercomm As New Dallaza.Instruments.CommCommandVer(comport)
        vercomm.Start(500)
        Do While vercomm.Done = False
            Threading.Thread.Sleep(100)
        Loop
        If vercomm.LastException.Number <> 0 Then WaitScaleReady(comport) 'Esce dopo il tries è diventato 0

    End Sub
    ''' <summary>
    ''' Returns whether the port ends up at 115200 baud. A port already at that speed returns True
    ''' at once. Firmware whose name starts with DFWATX never switches. Otherwise a switch is
    ''' attempted only for Port above zero, an unlocked baud rate and a current rate below 115200.
    ''' </summary>
    Public Function SetHighBaudRate(ByVal Serial As Dallaza.Communication.SerialPort) As Boolean
        Dim FlagHighBaudRate As Boolean = False 'Risposta della funzione; la scala è pronta alle comunicazioni alta velocità. La porta potrebbe già essere settata status in high speed
        If Serial.Port232.BaudRate = 115200 Then FlagHighBaudRate = True
        If Mid(Version.Firmware_Name, 1, 6) = "DFWATX" Then Return FlagHighBaudRate
        If Serial.Port > 0 AndAlso Serial.Port232.LockBaudRate = False AndAlso Serial.Port232.BaudRate < 115200 Then
            ' WaitScaleReady makes the switch, and CheckHighBaudRate then confirms the scale
            ' answers at the new speed, falling back to the base speed if it does not.
            If WaitScaleReady(Serial, True) Then
                CheckHighBaudRate(Serial) 'Se la prima volta non setta high speed; se c'è un errore ricerca la scala in low speed
            End If
            If Serial.Port232.BaudRate = 115200 Then FlagHighBaudRate = True
        End If
        Return FlagHighBaudRate
    End Function


    ''' <summary>
    ''' Returns True when the new structure matches the current one archive by archive and field by
    ''' field, in position order. Names are compared after trimming. In supervisor mode, the first
    ''' difference found is shown in a message box. An empty or missing current structure counts as
    ''' the same.
    ''' </summary>
    Public Function SameStructure() As Boolean
        Dim arc As ArchivesStructure = m_ArchivesStructure
        Dim narc As ArchivesStructure = m_NewArchivesStructure

        If arc Is Nothing = False AndAlso arc.Items.Count > 0 Then
            If narc Is Nothing Then
                If MMain.Mode = MMain.ModeFunction.Supervisor Then MessageBox.Show("The new scale does not have the archives", "INFO", MessageBoxButtons.OK, MessageBoxIcon.Information)
                Return False
            End If
            If arc.Items.Count <> narc.Items.Count Then
                If MMain.Mode = MMain.ModeFunction.Supervisor Then MessageBox.Show("The 2 scale have a different number of archives", "INFO", MessageBoxButtons.OK, MessageBoxIcon.Information)
                Return False
            End If
        Else
            Return True
        End If

        Dim x As Integer

        For x = 0 To arc.Items.Count - 1
            Dim old_as As ArchiveStructure = arc(x)
            Dim new_as As ArchiveStructure = narc(x)
            ' Archives are paired by position, not by name. A reordered but otherwise identical
            ' structure therefore counts as different.
            If old_as.Name.Trim <> new_as.Name.Trim OrElse old_as.Index <> new_as.Index OrElse old_as.NMaxRecords <> new_as.NMaxRecords OrElse old_as.RecordSize <> new_as.RecordSize Then
                If MMain.Mode = MMain.ModeFunction.Supervisor Then
                    Dim msg As String = ""
                    If old_as.Name.Trim <> new_as.Name.Trim Then msg &= old_as.Name.Trim & " != " & new_as.Name.Trim & vbCrLf
                    If old_as.Index <> new_as.Index Then msg &= "Index of archive " & "'" & old_as.Name.Trim & "' (" & old_as.Index.ToString & ")" & " different by index of archive " & "'" & new_as.Name.Trim & "' (" & new_as.Index.ToString & ")" & vbCrLf

                    If old_as.NMaxRecords <> new_as.NMaxRecords Then msg &= "Max records of archive " & "'" & old_as.Name.Trim & "' (" & old_as.NMaxRecords.ToString & ")" & " different by max records of archive " & "'" & new_as.Name.Trim & "' (" & new_as.NMaxRecords.ToString & ")" & vbCrLf

                    If old_as.RecordSize <> new_as.RecordSize Then msg &= "Record size of archive " & "'" & old_as.Name.Trim & "' (" & old_as.RecordSize.ToString & ")" & " different by record size of archive " & "'" & new_as.Name.Trim & "' (" & new_as.RecordSize.ToString & ")" & vbCrLf

                    MessageBox.Show(msg, "INFO", MessageBoxButtons.OK, MessageBoxIcon.Information)
                End If
                Return False
            End If

            If old_as.Fields.Items.Count <> new_as.Fields.Items.Count Then
                If MMain.Mode = MMain.ModeFunction.Supervisor Then
                    MessageBox.Show("Fields count of archive " & "'" & old_as.Name.Trim & "' (" & old_as.Fields.Items.Count.ToString & ")" & " different by fields count of archive " & "'" & new_as.Name.Trim & "' (" & new_as.Fields.Items.Count.ToString & ")", "INFO", MessageBoxButtons.OK, MessageBoxIcon.Information)
                End If
                Return False
            End If
            For y As Integer = 0 To old_as.Fields.Items.Count - 1
                Dim f As FieldStructure = old_as.Fields(y)
                Dim new_f As FieldStructure = new_as.Fields(y)
                ' Field value lists are compared after TrimFieldsValue, so spaces around the |
                ' separators do not make two fields differ.
                If f.Name.Trim <> new_f.Name.Trim OrElse f.Type <> new_f.Type OrElse f.ForeignTable <> new_f.ForeignTable OrElse f.Number <> new_f.Number OrElse TrimFieldsValue(f.FieldsValues) <> TrimFieldsValue(new_f.FieldsValues) OrElse f.RW <> new_f.RW Then
                    If MMain.Mode = MMain.ModeFunction.Supervisor Then
                        Dim test As String = "Different values in fields (name, type, foreign table, number, fieldvalues, RW)" & vbCrLf _
                            & "old archive " & "'" & old_as.Name.Trim & "': (" & f.Name & ", " & f.Type.ToString & ", " & f.ForeignTable.ToString & ", " & f.Number.ToString & ", " & f.FieldsValues & ", " & f.RW & ")" & vbCrLf _
                            & "new archive " & "'" & new_as.Name.Trim & "': (" & new_f.Name & ", " & new_f.Type.ToString & ", " & new_f.ForeignTable.ToString & ", " & new_f.Number.ToString & ", " & new_f.FieldsValues & ", " & new_f.RW & ")"
                        MessageBox.Show(test, "INFO", MessageBoxButtons.OK, MessageBoxIcon.Information)
                    End If
                    Return False
                End If

            Next
        Next

        Return True

    End Function

    ''' <summary>
    ''' Splits on |, drops empty parts and trims each part when there are at least two. For example,
    ''' " a | b |" becomes "a|b". With a single part, the input is returned unchanged, spaces
    ''' included.
    ''' </summary>
    Private Function TrimFieldsValue(ByVal values As String) As String
        Dim ris As String = values
        Dim words As String() = values.Split(New String() {"|"}, StringSplitOptions.RemoveEmptyEntries)
        If Not (words Is Nothing) AndAlso words.Length > 1 Then
            ris = ""
            For Each a As String In words
                a = a.Trim
                ris &= a & "|"
            Next
            ris = ris.Substring(0, ris.Length - 1)
        End If

        Return ris
    End Function

    ''' <summary>
    ''' links(i) is the index in the new structure of the archive that old archive i maps to. A
    ''' negative value leaves slot i as Nothing. For example, links 2 and -1 give one pair for old
    ''' archive 0 with new archive 2, and Nothing for old archive 1.
    ''' </summary>
    Public Function TableNameLinks(ByVal links() As Integer) As CArcPair()
        Dim pairs() As CArcPair = Nothing
        Dim old_s As ArchivesStructure = m_ArchivesStructure
        Dim new_s As ArchivesStructure = m_NewArchivesStructure

        ReDim pairs(old_s.Items.Count - 1)

        Dim i As Integer
        For i = 0 To old_s.Items.Count - 1
            If links(i) >= 0 Then pairs(i) = New CArcPair(old_s(i).Name.ToUpper(Globalization.CultureInfo.InvariantCulture).Trim, new_s(links(i)).Name.ToUpper(Globalization.CultureInfo.InvariantCulture).Trim)
        Next

        Return pairs

    End Function

    ''' <summary>
    ''' Moves the data of the current databases onto NewArchivesStructure. Every table is exported
    ''' to a CSV file in the startup folder, and all archives and databases are deleted. The new
    ''' structure is then added, the databases are recreated by name, and each new table is filled
    ''' from the CSV file of its old table. links chooses the old table for each new one; without
    ''' links, tables are matched by name.
    ''' </summary>
    Public Sub UpdateStructure(Optional ByVal links() As Integer = Nothing)
        Dim pairs() As CArcPair = Nothing
        If links Is Nothing = False Then
            pairs = TableNameLinks(links)
        End If
        Dim i, j As Integer
        Dim db_names() As String = Nothing
        Dim tbl_paths() As String = Nothing
        Dim tbl_count As Integer = 0
        Dim dbimported As Boolean = False

        If Me.Databases.Count > 0 Then
            ReDim db_names(Me.Databases.Count - 1)

            ' Counts every record before exporting, so the progress total is known from the first
            ' event.
            m_ExportRecords = 0
            m_ExportedRecords = 0
            For i = 0 To Me.Databases.Items.Count - 1
                For j = 0 To Me.Databases(i).Tables.Count - 1
                    Dim tbl As Table = Me.Databases(i).Tables(j)
                    m_ExportRecords += tbl.Records.Count
                Next
            Next

            For i = 0 To Me.Databases.Items.Count - 1
                db_names(i) = Me.Databases(i).Name
                For j = 0 To Me.Databases(i).Tables.Count - 1
                    Dim tbl As Table = Me.Databases(i).Tables(j)
                    ' The file name is the upper-cased, trimmed table name plus _# and the
                    ' database position. For example, table Items in the second database becomes
                    ' ITEMS_#1 in the startup folder.
                    Dim tbl_file As String = tbl.Name.ToUpper(Globalization.CultureInfo.InvariantCulture).Trim & "_#" & i.ToString
                    tbl_file = Application.StartupPath & "\" & tbl_file
                    ReDim Preserve tbl_paths(tbl_count)
                    tbl_paths(tbl_count) = tbl_file
                    tbl_count += 1
                    ' The progress handler is attached only around each export, so events from
                    ' other uses of the table do not reach this scale.
                    AddHandler tbl.OnProgress, AddressOf UpdateStructureProgress
                    tbl.ExportCsv(tbl_file)
                    RemoveHandler tbl.OnProgress, AddressOf UpdateStructureProgress
                Next
            Next
            dbimported = True
        End If

        Me.ArchivesStructure.DeleteAll()
        Me.Databases.DeleteAll()
        If m_NewArchivesStructure Is Nothing = False Then
            Me.ArchivesStructure.Add(m_NewArchivesStructure)
            If dbimported Then
                For i = 0 To db_names.Length - 1
                    ' The database is recreated under its old name, and Databases(i) is used with
                    ' the same position i that named the CSV files.
                    Me.Databases.Add(db_names(i), "", 0)
                    For j = 0 To Me.Databases(i).Tables.Count - 1
                        Dim tbl As Table = Me.Databases(i).Tables(j)
                        Dim imported As Boolean = False
                        Dim old_tbl_name As String = tbl.Name.ToUpper(Globalization.CultureInfo.InvariantCulture).Trim
                        ' Without pairs, a table takes the file of the same upper-cased name. With
                        ' pairs, the table's name is looked up as a NewName and the paired OldName
                        ' picks the file. Tables with no pair are left empty.
                        If pairs Is Nothing Then
                            imported = True
                        Else
                            For h As Integer = 0 To pairs.Length - 1
                                If pairs(h) Is Nothing = False AndAlso tbl.Name.ToUpper(Globalization.CultureInfo.InvariantCulture).Trim = pairs(h).NewName Then
                                    old_tbl_name = pairs(h).OldName
                                    imported = True
                                    Exit For
                                End If
                            Next
                        End If

                        If imported Then
                            Dim tbl_file As String = old_tbl_name & "_#" & i.ToString
                            tbl_file = Application.StartupPath & "\" & tbl_file
                            ' Tables whose file is missing are left empty. Imported tables are
                            ' saved right away.
                            If System.IO.File.Exists(tbl_file) Then
                                AddHandler tbl.OnProgress, AddressOf UpdateStructureProgress
                                tbl.ImportCsv(tbl_file, Nothing)
                                tbl.Save()
                                RemoveHandler tbl.OnProgress, AddressOf UpdateStructureProgress
                            End If
                        End If
                    Next
                Next
                ' Every exported file is deleted afterwards, and deletion errors are ignored.
                Try
                    For j = 0 To tbl_paths.Length - 1
                        System.IO.File.Delete(tbl_paths(j))
                    Next
                Catch : End Try
            End If
        End If
    End Sub

    ''' <summary>
    ''' Each export or import callback counts as one step.
    ''' </summary>
    Private Sub UpdateStructureProgress(ByVal index As Integer, ByVal recordcount As Integer)
        m_ExportedRecords += 1

        RaiseEvent OnProgress(m_ExportedRecords, 3 * m_ExportRecords)
    End Sub


    ''' <summary>
    ''' Copies archive names, field names and field value lists from the new structure onto the
    ''' current one by position, saving each field and each archive. The new structure must have at
    ''' least as many archives, and as many fields per archive.
    ''' </summary>
    Public Sub UpdateArchivesLanguage()
        Dim arc As ArchivesStructure = m_ArchivesStructure
        Dim narc As ArchivesStructure = m_NewArchivesStructure
        Dim i As Integer

        For i = 0 To arc.Items.Count - 1
            arc(i).Name = narc(i).Name
            For y As Integer = 0 To arc(i).Fields.Count - 1
                arc(i).Fields(y).Name = narc(i).Fields(y).Name
                arc(i).Fields(y).FieldsValues = narc(i).Fields(y).FieldsValues
                arc(i).Fields(y).Save()
            Next
            arc(i).Save()
        Next

    End Sub

    ''' <summary>
    ''' Copies the RW setting of every field whose value differs in the new structure, matching by
    ''' position. Only changed fields and their archives are saved. Returns True if any field
    ''' changed.
    ''' </summary>
    Public Function UpdateArchivesFieldEnable() As Boolean
        Dim ris As Boolean = False
        Dim arc As ArchivesStructure = m_ArchivesStructure
        Dim narc As ArchivesStructure = m_NewArchivesStructure
        Dim i As Integer

        For i = 0 To arc.Items.Count - 1
            Dim save_arc As Boolean = False
            For y As Integer = 0 To arc(i).Fields.Count - 1
                If arc(i).Fields(y).RW <> narc(i).Fields(y).RW Then
                    ris = True
                    save_arc = True
                    arc(i).Fields(y).RW = narc(i).Fields(y).RW
                    arc(i).Fields(y).Save()
                End If
            Next
            If save_arc Then arc(i).Save()
        Next

        Return ris
    End Function


    ''' <summary>
    ''' Returns True when some current archive name, upper-cased and trimmed, is missing from the
    ''' new structure. Extra archives in the new structure do not count, and an empty current
    ''' structure returns False.
    ''' </summary>
    Public Function DifferentArchiveNames() As Boolean
        Dim arc As ArchivesStructure = m_ArchivesStructure
        Dim narc As ArchivesStructure = m_NewArchivesStructure
        Dim i, y As Integer

        For i = 0 To arc.Items.Count - 1
            Dim found As Boolean = False
            For y = 0 To narc.Items.Count - 1
                If arc(i).Name.ToUpper(Globalization.CultureInfo.InvariantCulture).Trim = narc(y).Name.ToUpper(Globalization.CultureInfo.InvariantCulture).Trim Then
                    found = True
                    Exit For
                End If
            Next
            If found = False Then Return True
        Next
        Return False
    End Function


    ''' <summary>
    ''' Shows a dialog that pairs each current archive name with a name from the new structure.
    ''' Returns the chosen index for each current archive, in the form TableNameLinks expects, or
    ''' Nothing when the dialog is cancelled.
    ''' </summary>
    Public Function LinkArchives() As Integer()
        Dim arc As ArchivesStructure = m_ArchivesStructure
        Dim narc As ArchivesStructure = m_NewArchivesStructure
        Dim i As Integer
        Dim names() As String = Nothing
        Dim comboitems() As String = Nothing
        Dim dlg_sel As FArcsCompare
        Dim ris() As Integer

        ReDim names(arc.Items.Count - 1)
        ReDim comboitems(narc.Items.Count - 1)

        For i = 0 To arc.Items.Count - 1
            names(i) = arc(i).Name
        Next

        For i = 0 To narc.Items.Count - 1
            comboitems(i) = narc(i).Name
        Next
        dlg_sel = New FArcsCompare("", names, comboitems, True)
        dlg_sel.ShowDialog()
        If dlg_sel.Ok Then
            ris = dlg_sel.Links
        Else
            ris = Nothing
        End If

        Return ris
    End Function


    ''' <summary>
    ''' For each current archive, finds its new counterpart through links or, without links, by
    ''' upper-cased name. If any old field name is missing from the new archive, the user maps the
    ''' fields in a dialog. Mapped old fields are renamed to the new names and saved. Returns False
    ''' as soon as a dialog is cancelled.
    ''' </summary>
    Public Function CheckArcFieldsForUpdate(Optional ByVal links() As Integer = Nothing) As Boolean
        Dim arc As ArchivesStructure = m_ArchivesStructure
        Dim narc As ArchivesStructure = m_NewArchivesStructure

        If links Is Nothing = False Then
            TableNameLinks(links)
        End If

        Dim x As Integer
        Dim tavail As Boolean = False

        For x = 0 To arc.Items.Count - 1
            Dim l_ris As Integer
            Dim tstr As ArchiveStructure = arc(x)
            Dim old_par_name As String = arc(x).Name.ToUpper(Globalization.CultureInfo.InvariantCulture).Trim
            Dim new_arc As ArchiveStructure = Nothing
            If links Is Nothing = False Then
                ' A negative link leaves new_arc as Nothing, so that archive is not checked.
                If links(x) >= 0 Then new_arc = narc(links(x))
            Else
                For l_ris = 0 To narc.Items.Count - 1
                    If narc(l_ris).Name.ToUpper(Globalization.CultureInfo.InvariantCulture).Trim = old_par_name Then
                        new_arc = narc(l_ris)
                        Exit For
                    End If
                Next
            End If

            If new_arc Is Nothing = False Then
                Dim old_fields(tstr.Fields.Count - 1) As String
                Dim new_field(new_arc.Fields.Count - 1) As String
                For l_ris = 0 To tstr.Fields.Count - 1
                    old_fields(l_ris) = tstr.Fields(l_ris).Name.ToUpper(Globalization.CultureInfo.InvariantCulture).Trim
                Next
                For l_ris = 0 To new_arc.Fields.Count - 1
                    new_field(l_ris) = new_arc.Fields(l_ris).Name.ToUpper(Globalization.CultureInfo.InvariantCulture).Trim
                Next
                ' A single old field name missing from the new archive is enough to ask the user
                ' to map all fields of that archive.
                Dim need_link As Boolean = False
                For l_ris = 0 To old_fields.Length - 1
                    Dim fld_found As Boolean = False
                    For i As Integer = 0 To new_field.Length - 1
                        If old_fields(l_ris) = new_field(i) Then
                            fld_found = True : Exit For
                        End If
                    Next
                    If fld_found = False Then
                        need_link = True : Exit For
                    End If
                Next
                If need_link Then
                    ' The last argument is True until a dialog has been confirmed, and False for
                    ' the dialogs that follow.
                    Dim dlg_sel As New FArcsCompare(new_arc.Name, old_fields, new_field, Not tavail)
                    dlg_sel.ShowDialog()
                    If dlg_sel.Ok Then
                        tavail = True
                        Dim idx_fields() As Integer = dlg_sel.Links
                        ' Links holds, for each old field position, the index of the chosen new
                        ' field. A negative entry leaves that old field unchanged.
                        For l_ris = 0 To idx_fields.Length - 1
                            If idx_fields(l_ris) >= 0 Then
                                tstr.Fields(l_ris).Name = new_arc.Fields(idx_fields(l_ris)).Name
                                tstr.Fields(l_ris).Save()
                            End If
                        Next
                    Else
                        Return False
                    End If
                End If
            End If


        Next

        Return True

    End Function

    ''' <summary>
    ''' The four Has* checks read the same COM_Data positions as Items (0-based here) and guard the
    ''' length. For example, 1 alone means archives only, and 0101 means print formats and headings.
    ''' </summary>
    Public Function HasArchives() As Boolean
        Dim com_data As String = Me.Version.COM_Data
        If com_data.Length >= 1 AndAlso com_data.Substring(0, 1) = "1" Then
            Return True
        Else
            Return False
        End If

    End Function

    Public Function HasPrintFormats() As Boolean
        Dim com_data As String = Me.Version.COM_Data
        If com_data.Length >= 2 AndAlso com_data.Substring(1, 1) = "1" Then
            Return True
        Else
            Return False
        End If

    End Function

    Public Function HasSetup() As Boolean
        Dim com_data As String = Me.Version.COM_Data
        If com_data.Length >= 3 AndAlso com_data.Substring(2, 1) = "1" Then
            Return True
        Else
            Return False
        End If
    End Function
    Public Function HasHeadings() As Boolean
        Dim com_data As String = Me.Version.COM_Data
        If com_data.Length >= 4 AndAlso com_data.Substring(3, 1) = "1" Then
            Return True
        Else
            Return False
        End If
    End Function
    ''' <summary>
    ''' Reads everything the scale supports into new items named with today's date: a setup, a
    ''' database of archive data, print vectors, display formats and a header. A failed setup read
    ''' ends the whole backup before anything else is read.
    ''' </summary>
    Private Sub BackupScale()
        If HasSetup() Then
            Dim setup As New Setup(Me)
            ' A name already in use gets a number after #. For example, if Backup <date> and
            ' Backup <date> #2 exist, cnt is 2 and the new name gets #3. The name test uses
            ' StartsWith, ignoring case.
            Dim stp_name As String = "Backup " & Format(DateTime.Now, "d MMMM yyyy")
            Dim cnt As Integer = 0
            For Each s As Setup In Me.Setups
                If s.Name.ToUpper(Globalization.CultureInfo.InvariantCulture).StartsWith(stp_name.ToUpper(Globalization.CultureInfo.InvariantCulture)) Then cnt += 1
            Next
            If cnt > 0 Then stp_name &= " #" & (cnt + 1).ToString
            setup.Name = stp_name
            Dim dcm As Dallaza.Communication.SerialPort = FMain.CommunicationPort
            Dim FSet As New FSetup
            FSet.ReadAfterLoad = True
            FSet.EDIT(Me, setup, Nothing)
            ' The setup is added only after a successful read from the scale.
            If FSet.LastReadOk = True Then
                Me.Setups.Add(setup)
            Else
                Exit Sub
            End If
        End If
        If HasArchives() AndAlso Me.ArchivesStructure.Items.Count > 0 Then
            Dim db As New Database
            Dim db_name As String = "Backup " & Format(DateTime.Now, "d MMMM yyyy")
            Dim cnt As Integer = 0
            For Each s As Database In Me.Databases
                If s.Name.ToUpper(Globalization.CultureInfo.InvariantCulture).StartsWith(db_name.ToUpper(Globalization.CultureInfo.InvariantCulture)) Then cnt += 1
            Next
            If cnt > 0 Then db_name &= " #" & (cnt + 1).ToString
            db.Name = db_name
            ' The Databases getter in the loop above has already created m_Databases, so the
            ' backing field can be used directly here.
            m_Databases.Add(db)
            ' Data is received only when the new database has items.
            If db.Items.Count > 0 Then db.ReceiveAll(False)

        End If
        If HasPrintFormats() Then
            Dim prints As New PrintVectors(Me)
            prints.Items.Clear()
            ' Formats are received into a temporary collection and then added one by one to the
            ' scale's own print vectors.
            prints.ReceiveAllFormats(True)
            For Each p As PrintVector In prints
                m_PrintVectors.Add(p)
            Next
        End If
        If Me.DisplayFormat.Count > 0 Then
            Dim displays As New DisplayFormats(Me)
            displays.Clear()
            displays.ReceiveAllFormats(True)
            For Each d As DisplayFormat In displays
                m_DisplayFormats.Add(d)
            Next
        End If

        If HasHeadings() Then
            Dim head As New Header
            head.Scale = Me
            Dim head_name As String = "Backup " & Format(DateTime.Now, "d MMMM yyyy")
            Dim cnt As Integer = 0
            For Each s As Header In Me.Headers
                If s.Name.ToUpper(Globalization.CultureInfo.InvariantCulture).StartsWith(head_name.ToUpper(Globalization.CultureInfo.InvariantCulture)) Then cnt += 1
            Next
            If cnt > 0 Then head_name &= " #" & (cnt + 1).ToString
            head.Name = head_name
            Me.Headers.Add(head)
            ' The header is added to the collection first and then filled from the scale.
            head.RxItem()
        End If

        OnRefresh()

    End Sub

    ''' <summary>
    ''' Reloads the owning customer by IDCST, keeps it in m_Customer and returns the result of
    ''' setting its update date.
    ''' </summary>
    Public Function UpdateCustomerDate() As Boolean
        m_Customer = BelmeTix.Customer.Retrieve(m_IDCST, Nothing)
        Return m_Customer.SetUpdateDate()
    End Function

    ''' <summary>
    ''' Describes the current archive structure as XML: a ScaleArchives root holding one Archive
    ''' element per archive with its index, name and maximum record count. Each field becomes an
    ''' ArchiveField element with its zero-based position, name and size.
    ''' </summary>
    Public Function XmlArcs() As System.Xml.XmlDocument

        Dim xml As System.Xml.XmlDocument = Nothing

        If Me.ArchivesStructure Is Nothing = False Then


            Dim nodeArchive As System.Xml.XmlElement

            xml = New System.Xml.XmlDocument
            Dim e As System.Xml.XmlElement
            e = xml.CreateElement("ScaleArchives")
            For Each arc As ArchiveStructure In m_ArchivesStructure.Items

                nodeArchive = xml.CreateElement("Archive")
                Dim idxArchive As System.Xml.XmlElement = xml.CreateElement("ArchiveIndex")
                idxArchive.InnerXml = arc.Index.ToString
                nodeArchive.AppendChild(idxArchive)
                Dim nameArchive As System.Xml.XmlElement = xml.CreateElement("ArchiveName")
                nameArchive.InnerXml = arc.Name
                nodeArchive.AppendChild(nameArchive)
                Dim numrecordsArchive As System.Xml.XmlElement = xml.CreateElement("ArchiveNumRecords")
                numrecordsArchive.InnerXml = arc.NMaxRecords.ToString
                nodeArchive.AppendChild(numrecordsArchive)

                Dim idxF As Integer = 0
                For Each f As FieldStructure In arc.Fields
                    Dim nodeField As System.Xml.XmlElement = xml.CreateElement("ArchiveField")

                    Dim idxFieldn As System.Xml.XmlElement = xml.CreateElement("FieldIndex")
                    idxFieldn.InnerXml = idxF.ToString
                    nodeField.AppendChild(idxFieldn)
                    Dim descriptionFieldn As System.Xml.XmlElement = xml.CreateElement("FieldDescription")
                    descriptionFieldn.InnerXml = f.Name
                    nodeField.AppendChild(descriptionFieldn)
                    Dim sizeFieldn As System.Xml.XmlElement = xml.CreateElement("FieldSize")
                    sizeFieldn.InnerXml = f.FieldSize.ToString
                    nodeField.AppendChild(sizeFieldn)

                    nodeArchive.AppendChild(nodeField)

                    idxF += 1
                Next


                e.AppendChild(nodeArchive)
            Next
            xml.AppendChild(e)

        End If

        Return xml
    End Function

    ''' <summary>
    ''' A non-empty result is cached and returned on later calls whatever dallaza_only is, while an
    ''' empty result is looked up again each time. Matching is by firmware name, ignoring case and
    ''' surrounding spaces.
    ''' </summary>
    Public Function LinkedInstrument(Optional ByVal dallaza_only As Boolean = False) As String
        If m_LinkedInstrument <> "" Then Return m_LinkedInstrument
        Dim local_scales As New ScaleModels(True, dallaza_only)
        For Each s As ScaleModels.SModel In local_scales.Models
            If s.Name.ToUpper(Globalization.CultureInfo.InvariantCulture).Trim = Me.Version.Firmware_Name.ToUpper(Globalization.CultureInfo.InvariantCulture).Trim Then
                ' The linked value is stored upper-cased, whatever case ScaleModels uses.
                m_LinkedInstrument = s.LinkedTo.ToUpper(Globalization.CultureInfo.InvariantCulture)
                Exit For
            End If
        Next

        Return m_LinkedInstrument
    End Function

    ''' <summary>
    ''' Reading PrintFormats once fills m_HasComFormats. If the setup file cannot be loaded, the
    ''' list stays Nothing and the flag stays False, and the parse is tried again on the next read.
    ''' </summary>
    Public ReadOnly Property HasComFormats() As Boolean
        Get
            If m_PrintFormats Is Nothing Then
                Dim dummy = PrintFormats
            End If
            Return m_HasComFormats
        End Get
    End Property

End Class
