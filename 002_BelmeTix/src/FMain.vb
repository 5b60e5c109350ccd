Imports System.IO
Imports System.ComponentModel
Imports System.Text.RegularExpressions
Imports Dallaza
Imports Ionic.Zip

''' <summary>
''' The main window. Its body is the UData control (the customers tree, the list and the editor);
''' its menus reach what the tree and list menus don't. It holds what the whole program shares: the
''' Dictionary of the configured language and the communication port.
''' </summary>
Public Class FMain

    ''' <summary>
    ''' Each DTXT_ text is the English default handed to Dictionary.GetText beside its TXT_ key, and
    ''' LoadLanguage or a message uses it; an "&amp;" in a menu text marks the next letter as the
    ''' item's access key.
    ''' </summary>
    Private Const DTXT_MNU_FILE As String = "&File"
    Private Const DTXT_MNU_CONFIGURATION As String = "&Configuration..."
    Private Const DTXT_MNU_PORT As String = "&Port settings..."
    Private Const DTXT_MNU_COM_ENABLED As String = "Scale &communication"
    Private Const DTXT_MNU_PRINT_PREVIEW As String = "Print pre&view"
    Private Const DTXT_MNU_PAGE_SETUP As String = "Page set&up..."
    Private Const DTXT_MNU_FTP As String = "&Download setups (FTP)..."
    Private Const DTXT_MNU_XMLS As String = "&XML files..."
    Private Const DTXT_MNU_EXIT As String = "E&xit"
    Private Const DTXT_MNU_EDIT As String = "&Edit"
    Private Const DTXT_MNU_NEW As String = "&New"
    Private Const DTXT_MNU_EDIT_ITEM As String = "&Edit"
    Private Const DTXT_MNU_DELETE As String = "&Delete"
    Private Const DTXT_MNU_SAVE As String = "&Save"
    Private Const DTXT_MNUPRN_UNDO As String = "Undo"
    Private Const DTXT_MNUPRN_REDO As String = "Redo"
    Private Const DTXT_MNUPRN_CUT As String = "Cut"
    Private Const DTXT_MNUPRN_COPY As String = "Copy"
    Private Const DTXT_MNUPRN_PASTE As String = "Paste"
    Private Const DTXT_MNU_FIND As String = "&Find..."
    Private Const DTXT_MNU_FIND_NEXT As String = "Find ne&xt"
    Private Const DTXT_MNU_FIND_PREVIOUS As String = "Find pre&vious"
    Private Const DTXT_MNU_REPLACE As String = "R&eplace..."
    Private Const DTXT_MNU_VIEW As String = "&View"
    Private Const DTXT_MENU_VIEW_ICONS As String = "Icons"
    Private Const DTXT_MENU_VIEW_SMALLICONS As String = "Small icons"
    Private Const DTXT_MENU_VIEW_DETAILS As String = "Details"
    Private Const DTXT_MNU_REFRESH As String = "&Refresh"
    Private Const DTXT_MNU_HELP As String = "&?"
    Private Const DTXT_MNU_VERSION As String = "&Version..."
    Private Const DTXT_DRIVER As String = "Driver"
    Private Const DTXT_NO_DRIVER_VERSION As String = "No driver version found"
    Private Const DTXT_DRIVER_UPDATE_SUCCESS As String = "Driver successfully updated"
    Private Const DTXT_NO_NEW_VERSION As String = "No new version available"
    ''' <summary>
    ''' String.Format puts the new version's text in place of {0} when the application update is
    ''' offered.
    ''' </summary>
    Private Const DTXT_NEW_VERSION As String = "The version {0} is available. Download it now?"
    Private Const DTXT_NO_NEW_DRIVER As String = "No new driver available"
    ''' <summary>
    ''' Here {0} becomes the archive name found in the server's listing, for example
    ''' "Belme_v1.3.0.zip".
    ''' </summary>
    Private Const DTXT_NEW_DRIVER As String = "The driver {0} is available. Download and install it now?"
    Private Const DTXT_DOWNLOAD_ERROR As String = "Download failed"
    Private Const DTXT_UPDATE_RESTART As String = "The new version will be installed when the application starts again."

    ''' <summary>The file of the new version's features, beside the update archives on the server.</summary>
    Private Const FEATURES_FILE As String = "NewFeatures.txt"

#Region "Shared"

    ''' <summary>
    ''' One dictionary serves every form; the Dictionary property builds it on first read, and
    ''' LoadDictionary builds it again after a configuration change.
    ''' </summary>
    Private Shared mDictionary As Dallaza.Dictionary.Dictionary
    ''' <summary>
    ''' mDefaultPort is built once from Port.xml and then kept. mCommunicationPort is the port the
    ''' commands use; it stays Nothing until first read and falls back to mDefaultPort.
    ''' </summary>
    Private Shared mDefaultPort As Dallaza.Communication.SerialPort
    Private Shared mCommunicationPort As Dallaza.Communication.SerialPort
    ''' <summary>
    ''' Communication starts on, and only the menu toggle changes it during a run.
    ''' </summary>
    Private Shared mComEnabled As Boolean = True

    ''' <summary>
    ''' The texts of Language\&lt;Configuration.Language&gt;.ini; built on first use, so it is there
    ''' before any form loads.
    ''' </summary>
    Public Shared ReadOnly Property Dictionary() As Dallaza.Dictionary.Dictionary
        Get
            ' Because the property is shared, the first form that reads it, whichever it is, makes
            ' the configuration be read and the language file loaded.
            If mDictionary Is Nothing Then
                LoadDictionary()
            End If
            Return mDictionary
        End Get
    End Property

    Public Shared Sub LoadDictionary()
        ' The configuration is read again on each call, so a language changed in the dialog takes
        ' effect. For example, a Language of "EN" loads StartupPath\Language\EN.ini.
        Dim cfg As Configuration = Configuration.DeSerializeConfiguration()
        mDictionary = New Dallaza.Dictionary.Dictionary(Application.StartupPath & "\Language\" & cfg.Language & ".ini", cfg.Language)
    End Sub

    ''' <summary>
    ''' The port of Port.xml, built on first use.
    ''' </summary>
    Private Shared ReadOnly Property DefaultPort() As Dallaza.Communication.SerialPort
        Get
            If mDefaultPort Is Nothing Then
                ' Later port settings go into this same object through mnuPort_Click, never into a
                ' new one. A CommunicationPort that holds it therefore sees the new settings.
                mDefaultPort = New Dallaza.Communication.SerialPort("Port.xml")
            End If
            Return mDefaultPort
        End Get
    End Property

    ''' <summary>
    ''' The port the scale commands run on: the selected scale's own port, or else the one of
    ''' Port.xml. Never Nothing: setting Nothing puts back the port of Port.xml.
    ''' </summary>
    Public Shared Property CommunicationPort() As Dallaza.Communication.SerialPort
        Get
            ' The fallback happens at read time. Setting Nothing clears the field, and the next
            ' read puts DefaultPort back, so callers never get Nothing.
            If mCommunicationPort Is Nothing Then
                mCommunicationPort = DefaultPort
            End If
            Return mCommunicationPort
        End Get
        Set(ByVal value As Dallaza.Communication.SerialPort)
            ' No check is made here; the getter handles Nothing lazily.
            mCommunicationPort = value
        End Set
    End Property

    ''' <summary>
    ''' Whether the editors may talk to the scale on their own (FHeader tests the scale's setup).
    ''' </summary>
    Public Shared Property ComEnabled() As Boolean
        Get
            Return mComEnabled
        End Get
        Set(ByVal value As Boolean)
            mComEnabled = value
        End Set
    End Property

    ''' <summary>
    ''' The program that opens files of the extension ext (without the dot), from the registered
    ''' open command; where none is registered, the desktop's opener. "" when there is none.
    ''' </summary>
    Public Shared Function FindFileAssociation(ByVal ext As String) As String
        ' "TXT", ".Txt" and "txt" all give the registry key ".txt", because the leading dots are
        ' stripped and the name is lowered in the invariant culture before one dot goes back on.
        Dim dotext As String = "." & ext.TrimStart("."c).ToLower(Globalization.CultureInfo.InvariantCulture)
        Try
            Dim progid As String = ""
            ' Under the classes root, the default value of the extension's key names the ProgID. A
            ' missing key leaves progid empty, and the registry steps are skipped.
            Using key As Microsoft.Win32.RegistryKey = Microsoft.Win32.Registry.ClassesRoot.OpenSubKey(dotext)
                If key IsNot Nothing Then progid = CStr(key.GetValue("", ""))
            End Using
            If progid <> "" Then
                ' The default value of ProgID\shell\open\command holds the command line that opens
                ' such files.
                Using key As Microsoft.Win32.RegistryKey = Microsoft.Win32.Registry.ClassesRoot.OpenSubKey(progid & "\shell\open\command")
                    If key IsNot Nothing Then
                        Dim command As String = CStr(key.GetValue("", "")).Trim
                        ' The program is the command's first word, quoted or not.
                        If command.StartsWith("""") Then
                            ' The search starts at 1 to find the closing quote. For
                            ' "\"C:\Ed\ed.exe\" \"%1\"" i points at the second quote, and
                            ' Substring(1, i - 1) gives C:\Ed\ed.exe. With no closing quote (-1)
                            ' or empty quotes (1), nothing is returned, and the xdg-open check
                            ' below decides.
                            Dim i As Integer = command.IndexOf(""""c, 1)
                            If i > 1 Then Return command.Substring(1, i - 1)
                        ElseIf command <> "" Then
                            ' Trim has already removed leading blanks, so a space is found only
                            ' after the program. "notepad.exe %1" gives notepad.exe; a command
                            ' without a space is returned whole.
                            Dim i As Integer = command.IndexOf(" "c)
                            Return If(i > 0, command.Substring(0, i), command)
                        End If
                    End If
                End Using
            End If
        Catch ex As Exception
        End Try
        ' This point is reached when the registry has no usable command or could not be read,
        ' since the Catch swallows every error. A desktop with /usr/bin/xdg-open then uses that
        ' opener.
        If File.Exists("/usr/bin/xdg-open") Then
            Return "/usr/bin/xdg-open"
        End If
        ' The empty string tells the caller that no program was found. mnuXMLs_Click passes the
        ' result to FXMLs as it is.
        Return ""
    End Function

    ''' <summary>
    ''' Copies the extracted driver (its files and folders) over the Setups folder dest.
    ''' </summary>
    Public Shared Function CopyDriverFiles(ByVal source As String, ByVal dest As String) As Boolean
        ' A missing source gives False before dest is touched, and InstallDriver takes that as a
        ' failed install.
        If Not Directory.Exists(source) Then
            Return False
        End If
        ' CreateDirectory builds the whole path and does nothing when the folder already exists,
        ' so the first install and later updates take the same path.
        Directory.CreateDirectory(dest)
        For Each f As String In Directory.GetFiles(source)
            ' Overwrite is on, so same-named files are replaced. Files that exist only in dest are
            ' left alone: the copy merges into Setups and never clears it.
            File.Copy(f, Path.Combine(dest, Path.GetFileName(f)), True)
        Next
        For Each d As String In Directory.GetDirectories(source)
            ' The copy recurses into each subfolder. A False from any level stops the copy, and
            ' what was already copied stays. Exceptions from File.Copy rise to the caller.
            If Not CopyDriverFiles(d, Path.Combine(dest, Path.GetFileName(d))) Then
                Return False
            End If
        Next
        Return True
    End Function

#End Region

#Region "Instance members"

    ''' <summary>
    ''' The command line set before the window shows: element 0 is the setup file, and "SAVE" may
    ''' follow it.
    ''' </summary>
    Private mApplicationArguments() As String
    ''' <summary>
    ''' mSendSetup marks the command-line send run, and mSetupSendSuccess holds its outcome. It
    ''' stays False when the scale could not be reached.
    ''' </summary>
    Private mSendSetup As Boolean
    Private mSetupSendSuccess As Boolean
    ''' <summary>
    ''' ReadSyncState sets this at start, after a refresh and with each new body.
    ''' </summary>
    Private mIsSynchronized As Boolean
    Private mEnableForm As Boolean = True
    ''' <summary>
    ''' The log panel exists only when MMain.ShowLog is set. FormClosed tests it for Nothing to know
    ''' whether the trace listener was added.
    ''' </summary>
    Private mLogTrace As ULogTrace
    ''' <summary>
    ''' This is True when the last selection change came with the list focused. OnSelection uses it
    ''' to give the focus back to the list.
    ''' </summary>
    Private mListSelection As Boolean

    ''' <summary>
    ''' State of the two update searches. The senders say who asked, Nothing meaning the automatic
    ''' check at start. The Aborted flags are reset by each new search and set from outside through
    ''' the properties below, and they hold back the result messages.
    ''' </summary>
    Private mNoNewVersionWarningAborted As Boolean
    Private mNewVersionSearchSender As Object
    Private mNewDriverSearchSender As Object
    Private mNewDriverSearchAborted As Boolean
    ''' <summary>
    ''' mDriverInteractive tells the completion handler whether "no new driver" should be shown.
    ''' </summary>
    Private mDriverInteractive As Boolean
    ''' <summary>
    ''' The workers are kept so that a second request while one is busy can be ignored.
    ''' </summary>
    Private mVersionWorker As BackgroundWorker
    Private mDriverWorker As BackgroundWorker
    ''' <summary>
    ''' mDownloader is the latest downloader, stopped when the window closes. mDownloadFile and
    ''' mDownloadIsDriver describe its download and change only when a new download starts.
    ''' </summary>
    Private mDownloader As Updater.Downloader
    Private mDownloadFile As String
    Private mDownloadIsDriver As Boolean

    Public Property ApplicationArguments() As String()
        Get
            Return mApplicationArguments
        End Get
        Set(ByVal value As String())
            mApplicationArguments = value
        End Set
    End Property

    Public Property SendSetup() As Boolean
        Get
            Return mSendSetup
        End Get
        Set(ByVal value As Boolean)
            mSendSetup = value
        End Set
    End Property

    Public Property SetupSendSuccess() As Boolean
        Get
            Return mSetupSendSuccess
        End Get
        Set(ByVal value As Boolean)
            mSetupSendSuccess = value
        End Set
    End Property

    ''' <summary>
    ''' True when the database takes part in synchronization, that is when its VERSION row holds a
    ''' LAST_SYNC date: customers are then only marked deleted, and those changed since show so.
    ''' </summary>
    Public ReadOnly Property IsSynchronized() As Boolean
        Get
            Return mIsSynchronized
        End Get
    End Property

    ''' <summary>
    ''' False keeps the user off the menus and the body while another program works on their data.
    ''' </summary>
    Public Property EnableForm() As Boolean
        Get
            Return mEnableForm
        End Get
        Set(ByVal value As Boolean)
            mEnableForm = value
            ' Only the top-level menus are disabled, which makes their items unreachable as well.
            For Each mi As MenuItem In MainMenu1.MenuItems
                mi.Enabled = value
            Next
            ' Disabling UData disables all its child controls too, namely the tree, the list and
            ' the editor.
            UData1.Enabled = value
        End Set
    End Property

    Public Property NoNewVersionWarningAborted() As Boolean
        Get
            Return mNoNewVersionWarningAborted
        End Get
        Set(ByVal value As Boolean)
            mNoNewVersionWarningAborted = value
        End Set
    End Property

    Public Property NewVersionSearchSender() As Object
        Get
            Return mNewVersionSearchSender
        End Get
        Set(ByVal value As Object)
            mNewVersionSearchSender = value
        End Set
    End Property

    Public Property NewDriverSearchSender() As Object
        Get
            Return mNewDriverSearchSender
        End Get
        Set(ByVal value As Object)
            mNewDriverSearchSender = value
        End Set
    End Property

    Public Property NewDriverSearchAborted() As Boolean
        Get
            Return mNewDriverSearchAborted
        End Get
        Set(ByVal value As Boolean)
            mNewDriverSearchAborted = value
        End Set
    End Property

    Public Sub SetDriverIcon(ByVal icon As Icon)
        sbpDriver.Icon = icon
    End Sub

    ''' <summary>
    ''' Shows the version of the installed driver (Setups\Version.xml).
    ''' </summary>
    Public Sub SetDriverVersion()
        ' A missing version file, or one without a revision, shows the no-driver text instead of a
        ' version.
        Dim xfv As XMLVersionFile = XMLVersionFile.DeserializeXMLFileVersion("")
        If xfv IsNot Nothing AndAlso xfv.ExistRevision Then
            sbpDriver.Text = Dictionary.GetText("TXT_DRIVER", DTXT_DRIVER) & " " & xfv.Version
        Else
            sbpDriver.Text = Dictionary.GetText("TXT_NO_DRIVER_VERSION", DTXT_NO_DRIVER_VERSION)
        End If
    End Sub

    ''' <summary>
    ''' Shows the customer's new update date, and its icon, where the customer stands in the list
    ''' and the tree.
    ''' </summary>
    Public Sub SetCustomerUpdateDate(ByVal customer As Customer, ByVal update_date As Date)
        ' customer.ListItem supplies fresh texts and the icon, which are copied onto every list
        ' item whose Tag is this same object. Only the smaller number of subitems is copied: with
        ' 5 shown against 3 built, subitems 0 to 2 change.
        Dim li As ListViewItem = customer.ListItem
        For Each item As ListViewItem In UData1.LVData.Items
            If item.Tag Is customer Then
                For i As Integer = 0 To Math.Min(item.SubItems.Count, li.SubItems.Count) - 1
                    item.SubItems(i).Text = li.SubItems(i).Text
                Next
                item.ImageIndex = li.ImageIndex
            End If
        Next
        ' customer.Node only gives the image index. The node on screen is found by its Tag,
        ' searching the whole tree.
        Dim tn As TreeNode = customer.Node
        SetNodeImage(UData1.TVData.Nodes, customer, tn.ImageIndex)
    End Sub

    Private Sub SetNodeImage(ByVal nodes As TreeNodeCollection, ByVal tag As Object, ByVal image_index As Integer)
        For Each n As TreeNode In nodes
            ' Under a node that matches, the search does not go deeper, but every other branch is
            ' still searched.
            If n.Tag Is tag Then
                n.ImageIndex = image_index
                n.SelectedImageIndex = image_index
            Else
                SetNodeImage(n.Nodes, tag, image_index)
            End If
        Next
    End Sub

    ''' <summary>
    ''' Checks the View menu item of the list's view.
    ''' </summary>
    Public Sub SyncIconsView(ByVal view As View)
        ' Each item is checked only when the view equals its own value, so a List or Tile view
        ' leaves all three unchecked.
        mnuViewBig.Checked = (view = View.LargeIcon)
        mnuViewSmall.Checked = (view = View.SmallIcon)
        mnuViewDetails.Checked = (view = View.Details)
    End Sub

#End Region

#Region "Start and end"

    Private Sub FMain_Load(ByVal sender As Object, ByVal e As EventArgs) Handles MyBase.Load
        ' The version becomes the title with minor and build padded to two digits: ProductVersion
        ' "2.3.7" gives "v.2.03.07".
        Dim ver As New System.Version(Application.ProductVersion)
        Me.Text = Product.ProductName & " v." & ver.Major.ToString & "." & ver.Minor.ToString("00") & "." & ver.Build.ToString("00")
        If MMain.Mode = MMain.ModeFunction.Supervisor Then
            Me.Text &= " - SUPERVISOR"
        End If
        ' The menu texts must be in the configured language before the window is first shown.
        LoadLanguage()
        ' The XML files menu is shown only in supervisor mode.
        mnuXMLs.Visible = (MMain.Mode = MMain.ModeFunction.Supervisor)
        mnuComEnabled.Checked = ComEnabled

        If MMain.ShowLog Then
            ' The communication log sits above the status bar.
            mLogTrace = New ULogTrace
            mLogTrace.Dock = DockStyle.Bottom
            mLogTrace.Height = 150
            Me.Controls.Add(mLogTrace)
            ' Docked controls are laid out from the highest child index down. Taking the status
            ' bar's index moves the status bar one place up, so it docks at the bottom first and
            ' the log docks above it.
            Me.Controls.SetChildIndex(mLogTrace, Me.Controls.GetChildIndex(sbrStatus))
            ' CommTraceListener writes into the panel while MMain.CommunicationLog hears the
            ' traces; FormClosed undoes both.
            CommTraceListener.LogTrace = mLogTrace
            System.Diagnostics.Trace.Listeners.Add(MMain.CommunicationLog)
        End If

        SetDriverVersion()
        ShowPort()
    End Sub

    Private Sub FMain_Shown(ByVal sender As Object, ByVal e As EventArgs) Handles MyBase.Shown
        ' The body starts in Shown rather than Load, once the window and UData have loaded.
        StartBody()
        ' An existing file as the first argument switches to send mode and skips the update
        ' checks. A path that doesn't exist is ignored, and the window opens normally.
        If mApplicationArguments IsNot Nothing AndAlso mApplicationArguments.Length > 0 AndAlso File.Exists(mApplicationArguments(0)) Then
            SendSetupFile()
            Return
        End If
        Dim cfg As Configuration = Configuration.DeSerializeConfiguration()
        ' Automatic checks run only when the configuration and the product both allow them. A
        ' Nothing sender keeps "no new version" silent, and False keeps "no new driver" silent.
        If cfg.AutoUpdate AndAlso Product.NetUpdate Then
            CheckApplicationUpdate(Nothing)
            CheckDriverUpdate(False, Nothing)
        End If
    End Sub

    ''' <summary>
    ''' The command-line send mode, BelmeTix.exe SETUPFILE [SAVE]: the setup file that FSetup exports
    ''' (.xml or .mot) is sent to the instrument on the port, and saved there with SAVE; the program
    ''' then closes, and MMain returns 1 when the send failed.
    ''' </summary>
    Private Sub SendSetupFile()
        ' The flag is set first, so a run whose scale does not answer still counts as a send run,
        ' with SetupSendSuccess left False.
        mSendSetup = True
        Dim sc As New Scale
        ' The scale's version must be read first. When that fails, no editor opens and the window
        ' just closes.
        If sc.Version.Read(CommunicationPort) Then
            ' "SAVE" counts only at index 1 or later, so a setup file that is itself named SAVE
            ' does not count. For {"a.xml","SAVE"} the index is 1, giving True, and for {"a.xml"}
            ' it is -1, giving False. The match is case-sensitive.
            Dim f As New FSetup With {.XmlToImport = mApplicationArguments(0), .SendAfterLoad = True, .SaveAfterSend = Array.IndexOf(mApplicationArguments, "SAVE") > 0}
            f.EDIT(sc, New Setup(sc))
            mSetupSendSuccess = f.SendSuccess
        End If
        ' The window closes from Shown, which ends the send run.
        Me.Close()
    End Sub

    ''' <summary>
    ''' Gives the body its father, texts and customers, and reads the tree from the database. It runs
    ''' once UData has loaded, since UData reads the configuration then.
    ''' </summary>
    Private Sub StartBody()
        Dim cfg As Configuration = Configuration.DeSerializeConfiguration()
        ' CreateControl creates UData now, so its load, which reads the configuration, happens
        ' before the properties below are set.
        UData1.CreateControl()
        UData1.MyFather = Me
        UData1.Dictionary = FMain.Dictionary
        UData1.Terminator = cfg.Terminator
        ' The database file must exist before anything below reads it.
        PrepareDatabase(cfg.DatabasePath)
        Me.Cursor = Cursors.WaitCursor
        Try
            mIsSynchronized = ReadSyncState()
            UData1.Initialize()
            UData1.RefreshTVData()
            sbpMessage.Text = ""
        Catch ex As Exception
            ' Without a usable database the window still opens, with an empty tree.
            sbpMessage.Text = ex.Message
        End Try
        ' The Catch swallows the error, so the cursor comes back on both paths without a Finally.
        Me.Cursor = Cursors.Default
        Dim splitx As Integer
        ' SplitterX is stored as text and is used only when it parses and lies strictly inside the
        ' splitter: 250 with a width of 800 is used, while 0 or 900 keep the default.
        If Integer.TryParse(cfg.SplitterX, splitx) AndAlso splitx > 0 AndAlso splitx < UData1.scMain.Width Then
            UData1.scMain.SplitterDistance = splitx
        End If
        ' Splitter saving is turned back on only after the stored distance has been put back.
        UData1.DisableSplitterSave = False
        ' The View menu checks follow the view the list has after loading.
        SyncIconsView(UData1.LVData.View)
    End Sub

    ''' <summary>
    ''' A missing or empty database file becomes a copy of the empty database emptydb.md.
    ''' </summary>
    Private Sub PrepareDatabase(ByVal db_path As String)
        ' The empty database sits beside the executable.
        Dim template As String = Application.StartupPath & "\emptydb.md"
        Try
            ' A file that is absent or has zero bytes is replaced, but only when the template
            ' exists. Errors such as an unwritable folder go to the status bar, and startup goes
            ' on.
            If (Not File.Exists(db_path) OrElse New FileInfo(db_path).Length = 0) AndAlso File.Exists(template) Then
                File.Copy(template, db_path, True)
            End If
        Catch ex As Exception
            sbpMessage.Text = ex.Message
        End Try
    End Sub

    Private Function ReadSyncState() As Boolean
        ' Without a data manager the database counts as not synchronized.
        Dim dm As DataManager = DataManager.getSingletonDataManager()
        If dm Is Nothing Then
            Return False
        End If
        ' No row gives Nothing and an empty LAST_SYNC gives DBNull, both False; any value gives
        ' True. A query error rises to the callers' Catch, whose message goes to the status bar.
        Dim last_sync As Object = dm.ExecuteScalar("SELECT LAST_SYNC FROM VERSION")
        Return last_sync IsNot Nothing AndAlso Not IsDBNull(last_sync)
    End Function

    Private Sub FMain_FormClosing(ByVal sender As Object, ByVal e As FormClosingEventArgs) Handles MyBase.FormClosing
        ' An unsaved print format is saved on closing unless IgnoreUnsavedPrintFormat returns
        ' True; closing is never cancelled here.
        If UData1.PrintFormatEditStatus() = UData.PRINTFORMAT_EDIT_STATUS.EDITING_NOT_SAVED AndAlso Not UData1.IgnoreUnsavedPrintFormat() Then
            UData1.SaveItem("")
        End If
    End Sub

    Private Sub FMain_FormClosed(ByVal sender As Object, ByVal e As FormClosedEventArgs) Handles MyBase.FormClosed
        ' A download still under way is stopped so that it doesn't run on after the window.
        If mDownloader IsNot Nothing Then
            mDownloader.StopDownload()
        End If
        ' Reading CommunicationPort never gives Nothing, but if no port was ever used it builds
        ' the Port.xml port just to test it.
        If CommunicationPort.IsOpen Then
            CommunicationPort.Close()
        End If
        ' The listener was added only together with the panel, so removing it is tied to the same
        ' test.
        If mLogTrace IsNot Nothing Then
            System.Diagnostics.Trace.Listeners.Remove(MMain.CommunicationLog)
            CommTraceListener.LogTrace = Nothing
        End If
        MMain.OnFinalize()
    End Sub

    ''' <summary>
    ''' Runs at load and again after a configuration change, once the new dictionary is loaded.
    ''' </summary>
    Private Sub LoadLanguage()
        mnuFile.Text = Dictionary.GetText("TXT_MNU_FILE", DTXT_MNU_FILE)
        mnuConfiguration.Text = Dictionary.GetText("TXT_MNU_CONFIGURATION", DTXT_MNU_CONFIGURATION)
        mnuPort.Text = Dictionary.GetText("TXT_MNU_PORT", DTXT_MNU_PORT)
        mnuComEnabled.Text = Dictionary.GetText("TXT_MNU_COM_ENABLED", DTXT_MNU_COM_ENABLED)
        mnuPrintPreview.Text = Dictionary.GetText("TXT_MNU_PRINT_PREVIEW", DTXT_MNU_PRINT_PREVIEW)
        mnuPageSetup.Text = Dictionary.GetText("TXT_MNU_PAGE_SETUP", DTXT_MNU_PAGE_SETUP)
        mnuFtp.Text = Dictionary.GetText("TXT_MNU_FTP", DTXT_MNU_FTP)
        mnuXMLs.Text = Dictionary.GetText("TXT_MNU_XMLS", DTXT_MNU_XMLS)
        mnuExit.Text = Dictionary.GetText("TXT_MNU_EXIT", DTXT_MNU_EXIT)
        mnuEdit.Text = Dictionary.GetText("TXT_MNU_EDIT", DTXT_MNU_EDIT)
        mnuNew.Text = Dictionary.GetText("TXT_MNU_NEW", DTXT_MNU_NEW)
        mnuEditItem.Text = Dictionary.GetText("TXT_MNU_EDIT_ITEM", DTXT_MNU_EDIT_ITEM)
        mnuDelete.Text = Dictionary.GetText("TXT_MNU_DELETE", DTXT_MNU_DELETE)
        mnuSave.Text = Dictionary.GetText("TXT_MNU_SAVE", DTXT_MNU_SAVE)
        mnuUndo.Text = Dictionary.GetText("TXT_MNUPRN_UNDO", DTXT_MNUPRN_UNDO)
        mnuRedo.Text = Dictionary.GetText("TXT_MNUPRN_REDO", DTXT_MNUPRN_REDO)
        mnuCut.Text = Dictionary.GetText("TXT_MNUPRN_CUT", DTXT_MNUPRN_CUT)
        mnuCopy.Text = Dictionary.GetText("TXT_MNUPRN_COPY", DTXT_MNUPRN_COPY)
        mnuPaste.Text = Dictionary.GetText("TXT_MNUPRN_PASTE", DTXT_MNUPRN_PASTE)
        mnuFind.Text = Dictionary.GetText("TXT_MNU_FIND", DTXT_MNU_FIND)
        mnuFindNext.Text = Dictionary.GetText("TXT_MNU_FIND_NEXT", DTXT_MNU_FIND_NEXT)
        mnuFindPrevious.Text = Dictionary.GetText("TXT_MNU_FIND_PREVIOUS", DTXT_MNU_FIND_PREVIOUS)
        mnuReplace.Text = Dictionary.GetText("TXT_MNU_REPLACE", DTXT_MNU_REPLACE)
        mnuView.Text = Dictionary.GetText("TXT_MNU_VIEW", DTXT_MNU_VIEW)
        mnuViewBig.Text = Dictionary.GetText("TXT_MENU_VIEW_ICONS", DTXT_MENU_VIEW_ICONS)
        mnuViewSmall.Text = Dictionary.GetText("TXT_MENU_VIEW_SMALLICONS", DTXT_MENU_VIEW_SMALLICONS)
        mnuViewDetails.Text = Dictionary.GetText("TXT_MENU_VIEW_DETAILS", DTXT_MENU_VIEW_DETAILS)
        mnuRefresh.Text = Dictionary.GetText("TXT_MNU_REFRESH", DTXT_MNU_REFRESH)
        mnuHelp.Text = Dictionary.GetText("TXT_MNU_HELP", DTXT_MNU_HELP)
        mnuVersion.Text = Dictionary.GetText("TXT_MNU_VERSION", DTXT_MNU_VERSION)
    End Sub

    Private Sub ShowPort()
        ' The port's text is shown again whenever the port changes: at load, on a scale link and
        ' after the port settings.
        sbpPort.Text = CommunicationPort.ToString
    End Sub

#End Region

#Region "UData events"

    Private Sub UData1_SelectionChanged(ByVal SelectedObject As IBase, ByVal lvfocused As Boolean, ByVal moreelements As Boolean) Handles UData1.SelectionChanged
        ' Remembered for OnSelection, which brings the focus back to the list before a command.
        mListSelection = lvfocused
        If SelectedObject Is Nothing Then
            mnuNew.Enabled = False
            mnuEditItem.Enabled = False
            mnuDelete.Enabled = False
        Else
            ' New adds to the object selected in the tree, so only a tree selection decides it.
            If Not lvfocused Then
                ' With the list focused, New keeps whatever state the last tree selection gave it.
                mnuNew.Enabled = SelectedObject.CanAdd
            End If
            mnuEditItem.Enabled = SelectedObject.IsUpdatable
            mnuDelete.Enabled = SelectedObject.CanDelete
        End If
        ' Save follows UData's changed-text state on every selection.
        mnuSave.Enabled = UData1.IsTextChanged
        sbpMessage.Text = ""
    End Sub

    Private Sub UData1_RtfChangeChanged(ByVal SelectedObject As IBase) Handles UData1.RtfChangeChanged
        mnuSave.Enabled = UData1.IsTextChanged
    End Sub

    Private Sub UData1_PrintFormatChanged(ByVal SelectedObject As IBase) Handles UData1.PrintFormatChanged
        ' Any print format status other than NOT_EDITING enables Save, including edits already
        ' saved.
        mnuSave.Enabled = UData1.PrintFormatEditStatus() <> UData.PRINTFORMAT_EDIT_STATUS.NOT_EDITING
    End Sub

    Private Sub UData1_PrintFormatEdit() Handles UData1.PrintFormatEdit
        mnuSave.Enabled = UData1.IsTextChanged
    End Sub

    Private Sub UData1_PrintFormatEndEdit() Handles UData1.PrintFormatEndEdit
        ' When print format editing ends, Save, Undo and Redo all go off together.
        mnuSave.Enabled = False
        mnuUndo.Enabled = False
        mnuRedo.Enabled = False
    End Sub

    Private Sub UData1_OnProgress(ByVal value As Integer) Handles UData1.OnProgress
        ' A negative value clears the progress; the download handlers send -1 when they finish.
        If value < 0 Then
            sbpProgress.Text = ""
        Else
            sbpProgress.Text = value.ToString & " %"
        End If
        ' Refresh repaints the status bar at once, since work running on the UI thread would
        ' otherwise hold back painting.
        sbrStatus.Refresh()
    End Sub

    Private Sub UData1_PrintBlocksNo(ByVal blocks As String) Handles UData1.PrintBlocksNo
        sbpMessage.Text = blocks
    End Sub

    Private Sub UData1_UndoEnable(ByVal enable As Boolean) Handles UData1.UndoEnable
        mnuUndo.Enabled = enable
    End Sub

    Private Sub UData1_RedoEnable(ByVal enable As Boolean) Handles UData1.RedoEnable
        mnuRedo.Enabled = enable
    End Sub

    ''' <summary>
    ''' A scale with its own port gets its commands on that port; otherwise Port.xml's is used.
    ''' </summary>
    Private Sub UData1_ScaleComLinked(ByVal port As Dallaza.Communication.SerialPort) Handles UData1.ScaleComLinked
        ' Nothing means the selected scale has no port of its own.
        If port Is Nothing Then
            CommunicationPort = DefaultPort
        Else
            CommunicationPort = port
        End If
        ShowPort()
    End Sub

#End Region

#Region "Menu"

    ''' <summary>
    ''' UData's commands act on the list's selection while the list has the focus. A menu that takes
    ''' the focus (as Mono's does) would turn them to the tree's object, so they run once the menu
    ''' has closed, with the focus back on the list that was last chosen from.
    ''' </summary>
    Private Sub OnSelection(ByVal command As MethodInvoker)
        ' BeginInvoke queues the call on the message loop, so it runs after the click handler has
        ' returned. The focus goes back to the list only when the last selection was made there
        ' and the list has lost the focus.
        Me.BeginInvoke(New MethodInvoker(Sub()
                                             If mListSelection AndAlso Not UData1.LVData.Focused Then
                                                 UData1.LVData.Focus()
                                             End If
                                             command()
                                         End Sub))
    End Sub

    Private Sub mnuConfiguration_Click(ByVal sender As Object, ByVal e As EventArgs) Handles mnuConfiguration.Click
        ' The configuration is read before the dialog so that the old database path can be
        ' compared afterwards.
        Dim cfg As Configuration = Configuration.DeSerializeConfiguration()
        Dim f As New FConfiguration(cfg.Language)
        f.FormMain = Me
        f.ShowDialog(Me)
        ' Only a confirmed dialog applies the change, and the dialog is disposed either way.
        If Not f.Cancelled Then
            ApplyConfiguration(cfg.DatabasePath)
        End If
        f.Dispose()
    End Sub

    ''' <summary>
    ''' Takes up the saved configuration: the language's texts, the database and, since UData reads
    ''' the tree's Show* groups when it loads, a new body.
    ''' </summary>
    Private Sub ApplyConfiguration(ByVal old_db_path As String)
        Dim cfg As Configuration = Configuration.DeSerializeConfiguration()
        ' The dictionary is rebuilt before LoadLanguage, so the menus take the new language.
        LoadDictionary()
        LoadLanguage()
        SetDriverVersion()
        ' The database is prepared and reconnected only when the path has changed; PrepareDatabase
        ' runs first so that the new path has a file.
        If cfg.DatabasePath <> old_db_path Then
            PrepareDatabase(cfg.DatabasePath)
            DataManager.ReconnectDb()
        End If
        ' The old body goes first: on Mono, disposing a WebBrowser stops the engine of every one
        ' made before it, and only a new one starts it again.
        Dim old As UData = UData1
        Me.Controls.Remove(old)
        old.Dispose()
        ' UData1 is declared WithEvents with Handles clauses, so assigning the new instance moves
        ' every UData1_ handler above onto it.
        UData1 = New UData
        UData1.Dock = DockStyle.Fill
        Me.Controls.Add(UData1)
        ' Index 0 is the front, which docks last, so the Fill body takes the space that the status
        ' bar and the log panel leave.
        Me.Controls.SetChildIndex(UData1, 0)
        ' StartBody sets up the new body as at start, including the saved splitter position.
        StartBody()
    End Sub

    Private Sub mnuPort_Click(ByVal sender As Object, ByVal e As EventArgs) Handles mnuPort.Click
        ' The port is closed before its settings change; it reopens later with the new ones.
        If DefaultPort.IsOpen Then
            DefaultPort.Close()
        End If
        DefaultPort.Config(Dictionary, True, "Port.xml", False)
        ' The port re-reads Port.xml after the dialog. ShowPort then shows CommunicationPort,
        ' which is a scale's own port when one is linked.
        DefaultPort.ReloadProperties("Port.xml", False)
        ShowPort()
    End Sub

    Private Sub mnuComEnabled_Click(ByVal sender As Object, ByVal e As EventArgs) Handles mnuComEnabled.Click
        ' FHeader reads the shared flag, so the change reaches editors opened later.
        ComEnabled = Not ComEnabled
        mnuComEnabled.Checked = ComEnabled
    End Sub

    Private Sub mnuPrintPreview_Click(ByVal sender As Object, ByVal e As EventArgs) Handles mnuPrintPreview.Click
        ' While a print format is being edited, True is passed.
        UData1.PrintPreview(UData1.PrintFormatEditStatus() <> UData.PRINTFORMAT_EDIT_STATUS.NOT_EDITING)
    End Sub

    Private Sub mnuPageSetup_Click(ByVal sender As Object, ByVal e As EventArgs) Handles mnuPageSetup.Click
        UData1.PrintPageSetup()
    End Sub

    Private Sub mnuFtp_Click(ByVal sender As Object, ByVal e As EventArgs) Handles mnuFtp.Click
        Dim f As New FFtp
        f.ShowDialog(Me)
        f.Dispose()
        ' Downloaded setups may have replaced Setups\Version.xml, so the driver version is read
        ' again.
        SetDriverVersion()
    End Sub

    Private Sub mnuXMLs_Click(ByVal sender As Object, ByVal e As EventArgs) Handles mnuXMLs.Click
        ' The program for .txt files goes to FXMLs, or "" when none was found.
        Dim f As New FXMLs(FindFileAssociation("TXT"))
        f.ShowDialog(Me)
        f.Dispose()
    End Sub

    Private Sub mnuExit_Click(ByVal sender As Object, ByVal e As EventArgs) Handles mnuExit.Click
        Me.Close()
    End Sub

    Private Sub mnuNew_Click(ByVal sender As Object, ByVal e As EventArgs) Handles mnuNew.Click
        ' New is not routed through OnSelection, since it adds to the object selected in the tree.
        UData1.NewItem()
    End Sub

    Private Sub mnuEditItem_Click(ByVal sender As Object, ByVal e As EventArgs) Handles mnuEditItem.Click
        ' Edit, Delete, Cut, Copy and Paste run through OnSelection because they act on the list's
        ' selection.
        OnSelection(AddressOf UData1.EditItem)
    End Sub

    Private Sub mnuDelete_Click(ByVal sender As Object, ByVal e As EventArgs) Handles mnuDelete.Click
        OnSelection(AddressOf UData1.DeleteItem)
    End Sub

    Private Sub mnuSave_Click(ByVal sender As Object, ByVal e As EventArgs) Handles mnuSave.Click
        ' After saving, Save follows whatever IsTextChanged says now.
        UData1.SaveItem("")
        mnuSave.Enabled = UData1.IsTextChanged
    End Sub

    Private Sub mnuUndo_Click(ByVal sender As Object, ByVal e As EventArgs) Handles mnuUndo.Click
        UData1.Undo()
    End Sub

    Private Sub mnuRedo_Click(ByVal sender As Object, ByVal e As EventArgs) Handles mnuRedo.Click
        UData1.Redo()
    End Sub

    Private Sub mnuCut_Click(ByVal sender As Object, ByVal e As EventArgs) Handles mnuCut.Click
        OnSelection(AddressOf UData1.Cut)
    End Sub

    Private Sub mnuCopy_Click(ByVal sender As Object, ByVal e As EventArgs) Handles mnuCopy.Click
        OnSelection(AddressOf UData1.Copy)
    End Sub

    Private Sub mnuPaste_Click(ByVal sender As Object, ByVal e As EventArgs) Handles mnuPaste.Click
        OnSelection(AddressOf UData1.Paste)
    End Sub

    Private Sub mnuFind_Click(ByVal sender As Object, ByVal e As EventArgs) Handles mnuFind.Click
        UData1.Search()
    End Sub

    Private Sub mnuFindNext_Click(ByVal sender As Object, ByVal e As EventArgs) Handles mnuFindNext.Click
        UData1.SearchNext()
    End Sub

    Private Sub mnuFindPrevious_Click(ByVal sender As Object, ByVal e As EventArgs) Handles mnuFindPrevious.Click
        UData1.SearchPrevious()
    End Sub

    Private Sub mnuReplace_Click(ByVal sender As Object, ByVal e As EventArgs) Handles mnuReplace.Click
        UData1.Replace()
    End Sub

    Private Sub mnuViewBig_Click(ByVal sender As Object, ByVal e As EventArgs) Handles mnuViewBig.Click
        ' The check marks come from the view the list actually has after the call.
        UData1.Big()
        SyncIconsView(UData1.LVData.View)
    End Sub

    Private Sub mnuViewSmall_Click(ByVal sender As Object, ByVal e As EventArgs) Handles mnuViewSmall.Click
        UData1.Icon()
        SyncIconsView(UData1.LVData.View)
    End Sub

    Private Sub mnuViewDetails_Click(ByVal sender As Object, ByVal e As EventArgs) Handles mnuViewDetails.Click
        UData1.Details()
        SyncIconsView(UData1.LVData.View)
    End Sub

    Private Sub mnuRefresh_Click(ByVal sender As Object, ByVal e As EventArgs) Handles mnuRefresh.Click
        ' Like the reading in StartBody, but RefreshTVData gets True; errors go to the status bar.
        Me.Cursor = Cursors.WaitCursor
        Try
            ' The sync state is read again, since the database may have changed.
            mIsSynchronized = ReadSyncState()
            UData1.Initialize()
            UData1.RefreshTVData(True)
        Catch ex As Exception
            sbpMessage.Text = ex.Message
        End Try
        Me.Cursor = Cursors.Default
    End Sub

    Private Sub mnuVersion_Click(ByVal sender As Object, ByVal e As EventArgs) Handles mnuVersion.Click
        Dim f As New FVersion
        f.ShowDialog(Me)
        f.Dispose()
    End Sub

#End Region

#Region "Updates"

    Private Sub InitUpdateManager()
        Dim ver As New System.Version(Application.ProductVersion)
        Updater.UpdateManager.ApplicationName = Product.ProductName
        ' Only major and minor are given, unpadded: "2.3.7" gives "2.3", unlike the title's
        ' "2.03".
        Updater.UpdateManager.ApplicationVersion = ver.Major.ToString & "." & ver.Minor.ToString
        Updater.UpdateManager.ApplicationExe = Application.ExecutablePath
        Updater.UpdateManager.ApplicationFolder_PC = Application.StartupPath
        Updater.UpdateManager.BackupsFolder = Path.Combine(Application.StartupPath, "Backups")
        ' Initialize runs after all the fields are set, and again before each search.
        Updater.UpdateManager.Initialize()
    End Sub

    Private Sub SearchBlink(ByVal sender As Object, ByVal start As Boolean)
        ' Only an FConfiguration blinks; Nothing or any other sender is ignored.
        Dim conf As FConfiguration = TryCast(sender, FConfiguration)
        If conf IsNot Nothing Then
            If start Then
                conf.SearchingBlinkStart()
            Else
                conf.SearchingBlinkStop()
            End If
        End If
    End Sub

    ''' <summary>
    ''' Looks on the update server for a newer version of the application; with one, shows its
    ''' features and offers to download it. sender (FConfiguration, or Nothing for the automatic
    ''' check at the start) is told when the search ends, and only then is "no new version" shown.
    ''' </summary>
    Public Sub CheckApplicationUpdate(ByVal sender As Object)
        ' A request while a search is running is dropped, so the first request's sender and flags
        ' stay.
        If mVersionWorker IsNot Nothing AndAlso mVersionWorker.IsBusy Then
            Exit Sub
        End If
        ' The sender and the abort flag are set for this search before it starts.
        mNewVersionSearchSender = sender
        mNoNewVersionWarningAborted = False
        SearchBlink(sender, True)
        InitUpdateManager()
        ' Each search gets a new worker. Its RunWorkerCompleted comes back on the UI thread that
        ' started it, which is why that handler may show message boxes.
        mVersionWorker = New BackgroundWorker
        AddHandler mVersionWorker.DoWork, AddressOf VersionWorker_DoWork
        AddHandler mVersionWorker.RunWorkerCompleted, AddressOf VersionWorker_RunWorkerCompleted
        mVersionWorker.RunWorkerAsync()
    End Sub

    Private Sub VersionWorker_DoWork(ByVal sender As Object, ByVal e As DoWorkEventArgs)
        ' This runs off the UI thread and only calls the update manager. The result stays Nothing
        ' when no newer version exists.
        If Updater.UpdateManager.CheckNewVersion() Then
            e.Result = Updater.UpdateManager.getLastPublishVersion()
        End If
    End Sub

    Private Sub VersionWorker_RunWorkerCompleted(ByVal sender As Object, ByVal e As RunWorkerCompletedEventArgs)
        SearchBlink(mNewVersionSearchSender, False)
        Dim newver As Updater.Version = Nothing
        ' An error in the search is treated like no new version.
        If e.Error Is Nothing Then
            newver = TryCast(e.Result, Updater.Version)
        End If
        ' "No new version" is shown only for a search someone asked for that was not aborted.
        If newver Is Nothing OrElse newver.isEmpty Then
            If mNewVersionSearchSender IsNot Nothing AndAlso Not mNoNewVersionWarningAborted Then
                MessageBox.Show(Dictionary.GetText("TXT_NO_NEW_VERSION", DTXT_NO_NEW_VERSION), Product.ProductName, MessageBoxButtons.OK, MessageBoxIcon.Information)
            End If
        ElseIf Not mNoNewVersionWarningAborted OrElse mNewVersionSearchSender Is Nothing Then
            ' The offer is shown unless the search was aborted; the automatic search, with a
            ' Nothing sender, always offers.
            Dim msg As String = String.Format(Dictionary.GetText("TXT_NEW_VERSION", DTXT_NEW_VERSION), newver.ToString)
            Dim features_folder As String = Path.Combine(Application.StartupPath, "Features")
            ' The features text is fetched into StartupPath\Features. If fetching or reading
            ' fails, the offer still goes out without it.
            Dim features As New NewVersionFeatures(Updater.UpdateManager.ApplicationFolder_Cloud, FEATURES_FILE, features_folder)
            If features.GetNewFeatures() Then
                Try
                    msg &= vbCrLf & vbCrLf & File.ReadAllText(features_folder & "\" & FEATURES_FILE)
                Catch ex As Exception
                End Try
            End If
            If MessageBox.Show(msg, Product.ProductName, MessageBoxButtons.YesNo, MessageBoxIcon.Question) = DialogResult.Yes Then
                Dim update_name As String = "Update_" & newver.ToString & ".zip"
                ' The archive name "Update_" & version & ".zip" is appended straight to the cloud
                ' folder, and the file is saved under the same name in the temp folder.
                StartDownload(Updater.UpdateManager.ApplicationFolder_Cloud & update_name, Path.Combine(Path.GetTempPath(), update_name), False)
            End If
        End If
        ' The sender is cleared so that a later search starts fresh.
        mNewVersionSearchSender = Nothing
    End Sub

    ''' <summary>
    ''' Looks in the server's version file for a driver archive (name_vX.Y.Z.zip) newer than
    ''' Setups\Version.xml and offers to install it. interactive also says when there is none.
    ''' </summary>
    Public Sub CheckDriverUpdate(ByVal interactive As Boolean, ByVal sender As Object)
        If mDriverWorker IsNot Nothing AndAlso mDriverWorker.IsBusy Then
            Exit Sub
        End If
        mNewDriverSearchSender = sender
        mNewDriverSearchAborted = False
        mDriverInteractive = interactive
        SearchBlink(sender, True)
        InitUpdateManager()
        mDriverWorker = New BackgroundWorker
        AddHandler mDriverWorker.DoWork, AddressOf DriverWorker_DoWork
        AddHandler mDriverWorker.RunWorkerCompleted, AddressOf DriverWorker_RunWorkerCompleted
        ' The installed version file is read here on the UI thread and handed to the worker as its
        ' argument.
        mDriverWorker.RunWorkerAsync(XMLVersionFile.DeserializeXMLFileVersion(""))
    End Sub

    Private Sub DriverWorker_DoWork(ByVal sender As Object, ByVal e As DoWorkEventArgs)
        Dim current As XMLVersionFile = TryCast(e.Argument, XMLVersionFile)
        ' Without a version file the baseline is 0.0.0, so any listed archive above it counts as
        ' newer.
        Dim best() As Integer = {0, 0, 0}
        If current IsNot Nothing Then
            best = New Integer() {current.MajorVersion, current.MinorVersion, current.SubVersion}
        End If
        Dim found As String = ""
        Dim listing As String = Updater.UpdateManager.getVersionContent_HTML()
        ' The pattern matches names such as "Belme-x_v1.3.0.zip" anywhere in the listing, whatever
        ' the case of "v" and ".zip".
        For Each m As Match In Regex.Matches(listing, "[\w\-]+_v(?<ver1>\d+)\.(?<ver2>\d+)\.(?<ver3>\d+)\.zip", RegexOptions.IgnoreCase)
            ' A run of digits too long for Integer makes Parse throw. The worker then ends with an
            ' error, which the completion handler takes as no driver.
            Dim v() As Integer = {Integer.Parse(m.Groups("ver1").Value), Integer.Parse(m.Groups("ver2").Value), Integer.Parse(m.Groups("ver3").Value)}
            ' Versions compare part by part. With best 1.2.9, a listed 1.3.0 is newer because 3 >
            ' 2, while 1.2.9 itself is not. Only strictly newer archives replace best, so repeated
            ' names keep the first.
            If v(0) > best(0) OrElse (v(0) = best(0) AndAlso (v(1) > best(1) OrElse (v(1) = best(1) AndAlso v(2) > best(2)))) Then
                best = v
                found = m.Value
            End If
        Next
        ' The result is "" when nothing newer is listed, otherwise the matched archive name.
        e.Result = found
    End Sub

    Private Sub DriverWorker_RunWorkerCompleted(ByVal sender As Object, ByVal e As RunWorkerCompletedEventArgs)
        SearchBlink(mNewDriverSearchSender, False)
        Dim found As String = ""
        If e.Error Is Nothing Then
            ' An error leaves found empty and is handled like no new driver.
            found = CStr(e.Result)
        End If
        If found = "" Then
            ' "No new driver" is shown only for an interactive check that was not aborted.
            If mDriverInteractive AndAlso Not mNewDriverSearchAborted Then
                MessageBox.Show(Dictionary.GetText("TXT_NO_NEW_DRIVER", DTXT_NO_NEW_DRIVER), Product.ProductName, MessageBoxButtons.OK, MessageBoxIcon.Information)
            End If
        ElseIf Not mNewDriverSearchAborted OrElse mNewDriverSearchSender Is Nothing Then
            ' The offer is shown unless the search was aborted; the automatic check always offers.
            If MessageBox.Show(String.Format(Dictionary.GetText("TXT_NEW_DRIVER", DTXT_NEW_DRIVER), found), Product.ProductName, MessageBoxButtons.YesNo, MessageBoxIcon.Question) = DialogResult.Yes Then
                StartDownload(Updater.UpdateManager.ApplicationFolder_Cloud & found, Path.Combine(Path.GetTempPath(), found), True)
            End If
        End If
        mNewDriverSearchSender = Nothing
    End Sub

    Private Sub StartDownload(ByVal source As String, ByVal destination As String, ByVal is_driver As Boolean)
        If mDownloader IsNot Nothing AndAlso mDownloader.Downloading Then
            ' This download starts once the one under way has ended, after that one's own handlers.
            AddHandler mDownloader.DownloadCompleted, Sub(d) StartDownload(source, destination, is_driver)
            AddHandler mDownloader.DownloadError, Sub(d, c) StartDownload(source, destination, is_driver)
            Exit Sub
        End If
        ' These fields are overwritten only here, so the completion handler reads the file and
        ' kind of its own download.
        mDownloadFile = destination
        mDownloadIsDriver = is_driver
        ' Each download gets a new downloader. An earlier one keeps its own handlers, including
        ' any chained downloads.
        mDownloader = New Updater.Downloader
        AddHandler mDownloader.DownloadCompleted, AddressOf Downloader_DownloadCompleted
        AddHandler mDownloader.DownloadError, AddressOf Downloader_DownloadError
        AddHandler mDownloader.DownloadingFileBytes, AddressOf Downloader_DownloadingFileBytes
        mDownloader.StartDownload(source, destination)
    End Sub

    Private Sub Downloader_DownloadingFileBytes(ByVal sender As Updater.Downloader, ByVal info As Updater.Downloader.sDownloadInfo)
        If info.TotalSize > 0 Then
            ' Bytes is widened to Long before multiplying by 100 so that large files don't
            ' overflow. 512 of 2048 bytes gives 25 %.
            UData1_OnProgress(CInt(CLng(info.Bytes) * 100 \ info.TotalSize))
        End If
    End Sub

    Private Sub Downloader_DownloadError(ByVal sender As Updater.Downloader, ByVal errorCode As Updater.Downloader.eDownloadError)
        ' The progress is cleared before the error box. The error code's name is added after the
        ' text.
        UData1_OnProgress(-1)
        MessageBox.Show(Dictionary.GetText("TXT_DOWNLOAD_ERROR", DTXT_DOWNLOAD_ERROR) & " (" & errorCode.ToString & ")", Product.ProductName, MessageBoxButtons.OK, MessageBoxIcon.Error)
    End Sub

    Private Sub Downloader_DownloadCompleted(ByVal sender As Updater.Downloader)
        UData1_OnProgress(-1)
        Try
            ' The kind recorded at StartDownload picks the install. Any exception is shown in a
            ' box instead of leaving the event.
            If mDownloadIsDriver Then
                InstallDriver(mDownloadFile)
            Else
                InstallUpdate(mDownloadFile)
            End If
        Catch ex As Exception
            MessageBox.Show(ex.Message, Product.ProductName, MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Sub

    ''' <summary>
    ''' Unpacks the update beside the program as name.rename.txt files, which MMain puts in place
    ''' at the next start.
    ''' </summary>
    Private Sub InstallUpdate(ByVal zip_file As String)
        Using z As New ZipFile(zip_file)
            For Each entry As ZipEntry In z
                If Not entry.IsDirectory Then
                    ' Zip names use "/", which becomes the platform separator. "Lang/EN.ini"
                    ' becomes StartupPath\Lang\EN.ini.rename.txt.
                    Dim target As String = Path.Combine(Application.StartupPath, entry.FileName.Replace("/"c, Path.DirectorySeparatorChar)) & ".rename.txt"
                    ' Subfolders named in the entry are created first.
                    Directory.CreateDirectory(Path.GetDirectoryName(target))
                    ' FileMode.Create overwrites a file still waiting from an earlier download.
                    Using fs As New FileStream(target, FileMode.Create)
                        entry.Extract(fs)
                    End Using
                End If
            Next
        End Using
        ' The archive is deleted only after every entry is out; an exception leaves it in the temp
        ' folder.
        File.Delete(zip_file)
        MessageBox.Show(Dictionary.GetText("TXT_UPDATE_RESTART", DTXT_UPDATE_RESTART), Product.ProductName, MessageBoxButtons.OK, MessageBoxIcon.Information)
    End Sub

    ''' <summary>
    ''' Unpacks a driver archive and, when it holds its Version.xml, copies it over Setups.
    ''' </summary>
    Private Sub InstallDriver(ByVal zip_file As String)
        ' The scratch folder is emptied first so that leftovers from an earlier install are not
        ' copied into Setups.
        Dim elements As String = Path.Combine(Application.StartupPath, "SetupsUpdate")
        If Directory.Exists(elements) Then
            Directory.Delete(elements, True)
        End If
        Directory.CreateDirectory(elements)
        Try
            Using z As New ZipFile(zip_file)
                z.ExtractAll(elements, ExtractExistingFileAction.OverwriteSilently)
            End Using
            ' Version.xml must sit at the root of the archive to count.
            Dim xfv As XMLVersionFile = XMLVersionFile.DeserializeXMLFileVersion(Path.Combine(elements, "Version.xml"))
            ' The files are copied only when the archive's version file has a revision. A failed
            ' copy also gives the error message.
            If xfv IsNot Nothing AndAlso xfv.ExistRevision AndAlso CopyDriverFiles(elements, Path.Combine(Application.StartupPath, "Setups")) Then
                SetDriverVersion()
                MessageBox.Show(Dictionary.GetText("TXT_DRIVER_UPDATE_SUCCESS", DTXT_DRIVER_UPDATE_SUCCESS), Product.ProductName, MessageBoxButtons.OK, MessageBoxIcon.Information)
            Else
                MessageBox.Show(Dictionary.GetText("TXT_NO_DRIVER_VERSION", DTXT_NO_DRIVER_VERSION), Product.ProductName, MessageBoxButtons.OK, MessageBoxIcon.Error)
            End If
        Finally
            ' Finally removes the scratch folder and the archive on success and failure alike;
            ' extraction errors still reach Downloader_DownloadCompleted's Catch.
            Directory.Delete(elements, True)
            File.Delete(zip_file)
        End Try
    End Sub

#End Region

End Class
