Imports System.IO
Imports System.Text.RegularExpressions

Imports Dallaza.Dictionary
Imports Ionic.Zip

''' <summary>
''' A settings dialog that loads the persisted Configuration, shows it in localized controls, and
''' writes it back only when OK is pressed and the two password boxes match. Load deserializes the
''' settings, fills the language and terminator combos, captures the full form height and then
''' collapses the password section. btnAdvanced reveals that section only after the administrator
''' password is checked. The form also saves the log file, imports a driver from a versioned zip,
''' lets FMain drive the "searching" blink label, and compacts the database in supervisor mode.
''' FormMain must be set before Load runs, because Load hides the update buttons when it is Nothing.
''' </summary>
Public Class FConfiguration

    ''' <summary>
    ''' Each DTXT_ constant is the fallback text passed to m_Dictionary.GetText with the matching
    ''' TXT_ key, so the form still has captions when the language file lacks a key.
    ''' </summary>
    Private Const DTXT_SYSTEM_CONFIG As String = "System's configuration"
    Private Const DTXT_DB_PATH As String = "Database path"
    Private Const DTXT_BROWSE As String = "Browse"
    Private Const DTXT_DB_FILE_FILTER As String = """mdb files (*.mdb)||*.mdb||All files (*.*)||*.*"""
    Private Const DTXT_DIZ_PATH As String = "DIZ file folder's path"
    Private Const DTXT_FTP_SITE As String = "FTP Site for download"
    Private Const DTXT_LANGUAGE As String = "Language"
    Private Const DTXT_FAST_MODE As String = "Load list in fast mode"
    Private Const DTXT_PRN_TERMINATOR As String = "Print terminator"
    Private Const DTXT_PRN_NOTERMINATOR As String = "None"
    Private Const DTXT_SETUP_NUMBERING As String = "Setup parameters numbering"
    Private Const DTXT_AUTO_UPDATE As String = "Auto update"
    Private Const DTXT_CHECK_UPDATE As String = "Check for a new version now"
    Private Const DTXT_DRIVER_IMPORT As String = "Import new driver"
    Private Const DTXT_CHECK_DRIVER_UPDATE As String = "Check for a new driver now"
    Private Const DTXT_NO_LOG_FILE As String = "The log file doesn't exists"
    Private Const DTXT_LOG_PATH As String = "Save log file"
    Private Const DTXT_ADMIN_PWD As String = "Administrator password"
    Private Const DTXT_CONFIRM_PWD As String = "Confirm password"
    Private Const DTXT_WRONG_PASSWORD_INSERT As String = "The fields '{0}' and '{1}' don't match!"
    Private Const DTXT_INSERT_PASSWORD As String = "Insert the password"
    Private Const DTXT_WRONG_PASSWORD As String = "Wrong password"
    Private Const DTXT_ST_ADVANCED As String = "Advanced"
    Private Const DTXT_MANAGE_DB As String = "Database management"
    Private Const DTXT_MANAGE_PRINT As String = "Print formats management"
    Private Const DTXT_MANAGE_BASIC As String = "Basic Apps management"
    Private Const DTXT_MANAGE_SETUP As String = "Setup management"
    Private Const DTXT_MANAGE_HEADERS As String = "Headers management"
    Private Const DTXT_MANAGE_ATTACHMENTS As String = "Attachments management"
    Private Const DTXT_MANAGE_COM As String = "Communication management not password protected"
    Private Const DTXT_SEARCHING_APP As String = "Searching for new application version"
    Private Const DTXT_SEARCHING_DRIVER As String = "Searching for new driver"
    Private Const DTXT_SETUP_DBROFIELDS_HIDDEN As String = "Read only database fields hidden"
    Private Const DTXT_DRIVER_EXTRACTING As String = "Extracting driver elements..."
    Private Const DTXT_NO_DRIVER_VERSION As String = "No driver version found"
    Private Const DTXT_DRIVER_UPDATE_SUCCESS As String = "Driver successfully updated"
    Private Const DTXT_ASK_DRIVER_DOWNGRADE As String = "Driver release not greater than current one." & vbCrLf & "Proceed with driver downgrade?"
    Private Const DTXT_WRONG_FILE As String = "Wrong file"
    Private Const DTXT_MISSING_VERSION As String = "Missing version file in selected archive"
    Private Const DTXT_DRIVER_VERSION_DIFF_NAME As String = "Driver version file not matching selected file release"
    Private Const DTXT_NEW_DRIVER_FILE As String = "New driver file"

    ''' <summary>
    ''' Replaced in Load by the deserialized settings. OnAccepted copies the control values back
    ''' into it before serializing.
    ''' </summary>
    Private m_Config As New Configuration
    Private m_Dictionary As Dallaza.Dictionary.Dictionary
    ''' <summary>
    ''' Set only when the dialog is closed by a button other than cmdOk. A successful OK leaves it
    ''' False.
    ''' </summary>
    Private m_Cancel As Boolean = False
    ''' <summary>
    ''' Set through FormMain. When it is Nothing, Load hides both update buttons and the update
    ''' click handlers do nothing.
    ''' </summary>
    Private mFmain As FMain
    ''' <summary>
    ''' Tracks whether the password section is expanded. ShowAdvanced reads it, and
    ''' btnAdvanced_Click flips it.
    ''' </summary>
    Private mAdvancedVisible As Boolean
    ''' <summary>
    ''' The designer height captured in Load before the first collapse. ShowAdvanced restores it
    ''' when the section is expanded.
    ''' </summary>
    Private mStartHeight As Integer
    ''' <summary>
    ''' The progress window shown during driver extraction. It is shared with DriverExtractProgress
    ''' and cleared in the Finally block once extraction ends.
    ''' </summary>
    Private mFWait As FWait

    ''' <summary>
    ''' In supervisor mode this constructor hooks CompatDb to a double-click on the browsable
    ''' database box itself.
    ''' </summary>
    Public Sub New()

        MyBase.New()

        'This call is required by the Windows Form Designer.
        InitializeComponent()

        'If application is in supervisor mode then enable database compatting (double click on database path box)
        If MMain.Mode = MMain.ModeFunction.Supervisor Then
            AddHandler UTextBoxBrowsableDB.DoubleClick, AddressOf CompatDb
        End If
        'Add any initialization after the InitializeComponent() call.

    End Sub

    ''' <summary>
    ''' Unlike the parameterless constructor, this one hooks CompatDb to the inner lblPath control,
    ''' so the double-click target depends on which constructor was used.
    ''' </summary>
    Public Sub New(ByVal language As String)

        MyBase.New(language, False)
        'This call is required by the Windows Form Designer.
        InitializeComponent()

        'If application is in supervisor mode then enable database compatting (double click on database path box)
        If MMain.Mode = MMain.ModeFunction.Supervisor Then
            AddHandler UTextBoxBrowsableDB.lblPath.DoubleClick, AddressOf CompatDb
        End If
        'Add any initialization after the InitializeComponent() call.

    End Sub

    ''' <summary>
    ''' Populates every control from the saved configuration, then collapses the password section.
    ''' It also wires the delegate that SearchingBlinkStop uses from other threads.
    ''' </summary>
    Private Sub FConfiguration_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load

        Dim d As Dallaza.Dictionary.Dictionary
        Dim n As Integer
        Dim lt As List(Of Dallaza.Dictionary.Dictionary.SLanguage)
        Dim isItemPresent As Boolean
        Dim availableLanguages() As String
        Dim selectedIndex As Integer = -1
        Dim isSelected As Boolean
        Dim t As Integer

        ' The fresh instance is immediately replaced by the deserialized one on the next line.
        m_Config = New Configuration
        m_Config = Configuration.DeSerializeConfiguration
        UTextBoxBrowsableDB.FileName = m_Config.DatabasePath.ToString
        chkFastMode.Checked = m_Config.FastLoadTreeView

        availableLanguages = Directory.GetFiles(Application.StartupPath & "\Language", "*.ini")
        selectedIndex = -1
        n = 0
        ' The language list comes from Languages.ini, not from the .ini files found on the
        ' previous line.
        lt = Dallaza.Dictionary.Dictionary.AvailableLanguages(Application.StartupPath & "\Language\Languages.ini", True)
        ' Entries are skipped when a combo item already has the same LanguageName. n counts only
        ' added items, so it stays equal to each item's combo index. For example, English,
        ' Italiano, English gives two items, and a configured "italiano" (compared
        ' case-insensitively) sets selectedIndex to 1.
        For Each language As Dallaza.Dictionary.Dictionary.SLanguage In lt
            isItemPresent = False
            If cboLanguage.Items.Count > 0 Then
                'If item is already present the exit loop and do not add a new item
                For Each it As Dallaza.Dictionary.Dictionary.SLanguage In cboLanguage.Items
                    If it.LanguageName = language.LanguageName Then
                        isItemPresent = True
                        Exit For
                    End If
                Next
            End If
            If Not isItemPresent Then
                cboLanguage.Items.Add(language)
                If language.LanguageName.ToLower = m_Config.Language.ToLower Then
                    selectedIndex = n
                End If
                n += 1
            End If
        Next
        ' When no language was added, a single English item is inserted. selectedIndex is still -1
        ' in that case, so index 0 is chosen below.
        If n = 0 Then
            'Add default language (English)
            Dim language As New Dallaza.Dictionary.Dictionary.SLanguage
            language.LanguageName = "English"
            language.LocalLanguageName = "English"
            cboLanguage.Items.Add(language)
        End If
        If selectedIndex >= 0 Then
            cboLanguage.SelectedIndex = selectedIndex
        Else
            cboLanguage.SelectedIndex = 0
        End If

        ' The dictionary file is named after the saved language, not the combo choice, so a new
        ' selection only takes effect the next time the form is opened.
        d = New Dallaza.Dictionary.Dictionary(Application.StartupPath & "\Language\" & m_Config.Language & ".ini", m_Config.Language)
        m_Dictionary = d

        'Language manage
        Me.Text = m_Dictionary.GetText("TXT_SYSTEM_CONFIG", DTXT_SYSTEM_CONFIG)
        UTextBoxBrowsableDB.Label = m_Dictionary.GetText("TXT_DB_PATH", DTXT_DB_PATH)
        UTextBoxBrowsableDB.BrowseText = m_Dictionary.GetText("TXT_BROWSE", DTXT_BROWSE)
        UTextBoxBrowsableDB.Filter = m_Dictionary.GetText("TXT_DB_FILE_FILTER", DTXT_DB_FILE_FILTER)
        lblLanguage.Text = m_Dictionary.GetText("TXT_ST_LANGUAGE", DTXT_LANGUAGE)
        chkFastMode.Text = m_Dictionary.GetText("TXT_FAST_MODE", DTXT_FAST_MODE)
        lblTerminator.Text = m_Dictionary.GetText("TXT_PRN_TERMINATOR", DTXT_PRN_TERMINATOR)
        ' The order is fixed: CRLF, CR, LF, then the localized "none" text at index 3. OnAccepted
        ' treats the last index as "NONE", so new items must go before it.
        cboTerminator.Items.Add("CRLF")
        cboTerminator.Items.Add("CR")
        cboTerminator.Items.Add("LF")
        cboTerminator.Items.Add(m_Dictionary.GetText("TXT_PRN_NOTERMINATOR", DTXT_PRN_NOTERMINATOR))
        'Select actual terminator
        If m_Config.Terminator.ToUpper(Globalization.CultureInfo.InvariantCulture) = "NONE" Then
            cboTerminator.SelectedIndex = 3 'Corresponding to m_Dictionary.GetText("TXT_PRN_NOTERMINATOR", DTXT_PRN_NOTERMINATOR)
        Else
            isSelected = False
            For t = 0 To cboTerminator.Items.Count - 1
                If cboTerminator.Items(t).ToString.ToUpper(Globalization.CultureInfo.InvariantCulture) = m_Config.Terminator.ToUpper(Globalization.CultureInfo.InvariantCulture) Then
                    cboTerminator.SelectedIndex = t
                    isSelected = True
                    Exit For
                End If
            Next
            If Not isSelected Then
                cboTerminator.SelectedIndex = 0
            End If
        End If
        chkLog.Checked = m_Config.Log
        chkSetupEnumeration.Text = m_Dictionary.GetText("TXT_SETUP_NUMBERING", DTXT_SETUP_NUMBERING)
        chkSetupEnumeration.Checked = m_Config.EnumerateSetupSteps
        chkHideFields.Text = m_Dictionary.GetText("TXT_SETUP_DBROFIELDS_HIDDEN", DTXT_SETUP_DBROFIELDS_HIDDEN)
        chkHideFields.Checked = m_Config.ReadOnlyDbFieldsHidden
        chkAutoUpdate.Text = m_Dictionary.GetText("TXT_AUTO_UPDATE", DTXT_AUTO_UPDATE)
        chkAutoUpdate.Checked = m_Config.AutoUpdate
        btnUpdate.Text = m_Dictionary.GetText("TXT_CHECK_UPDATE", DTXT_CHECK_UPDATE)
        btnDriverUpdate.Text = m_Dictionary.GetText("TXT_CHECK_DRIVER_UPDATE", DTXT_CHECK_DRIVER_UPDATE)
        btnSaveLog.Text = m_Dictionary.GetText("TXT_LOG_PATH", DTXT_LOG_PATH)
        btnDriverImport.Text = m_Dictionary.GetText("TXT_DRIVER_IMPORT", DTXT_DRIVER_IMPORT)
        ' When there is no FMain or NetUpdate is off, both update buttons are hidden. The
        ' auto-update checkbox is hidden only when NetUpdate is off.
        If mFmain Is Nothing OrElse Not Dallaza.Product.NetUpdate Then
            btnUpdate.Visible = False
            btnDriverUpdate.Visible = False
            If Not Dallaza.Product.NetUpdate Then
                chkAutoUpdate.Visible = False
            End If
        End If
        btnAdvanced.Text = m_Dictionary.GetText("TXT_ST_ADVANCED", DTXT_ST_ADVANCED) & " >>"
        lblAdminPwd.Text = m_Dictionary.GetText("TXT_ADMIN_PWD", DTXT_ADMIN_PWD)
        lblConfPwd.Text = m_Dictionary.GetText("TXT_CONFIRM_PWD", DTXT_CONFIRM_PWD)

        'Password manage
        txtAdminPwd.PasswordChar = "●"c
        txtConfPwd.PasswordChar = "●"c
        ' The confirmation box is prefilled with the same value so that OK passes
        ' CheckAdminPassword without retyping.
        txtAdminPwd.Text = m_Config.AdminPassword
        txtConfPwd.Text = txtAdminPwd.Text

        mAdvancedVisible = False
        chkDB.Text = m_Dictionary.GetText("TXT_MANAGE_DB", DTXT_MANAGE_DB)
        chkPrintFormats.Text = m_Dictionary.GetText("TXT_MANAGE_PRINT", DTXT_MANAGE_PRINT)
        chkBasicApps.Text = m_Dictionary.GetText("TXT_MANAGE_BASIC", DTXT_MANAGE_BASIC)
        chkSetup.Text = m_Dictionary.GetText("TXT_MANAGE_SETUP", DTXT_MANAGE_SETUP)
        chkHeaders.Text = m_Dictionary.GetText("TXT_MANAGE_HEADERS", DTXT_MANAGE_HEADERS)
        chkAttachments.Text = m_Dictionary.GetText("TXT_MANAGE_ATTACHMENTS", DTXT_MANAGE_ATTACHMENTS)
        chkCommunication.Text = m_Dictionary.GetText("TXT_MANAGE_COM", DTXT_MANAGE_COM)
        chkDB.Checked = m_Config.ShowArchive
        chkPrintFormats.Checked = m_Config.ShowPrint
        chkBasicApps.Checked = m_Config.ShowBasic
        chkSetup.Checked = m_Config.ShowSetup
        chkHeaders.Checked = m_Config.ShowHeading
        chkAttachments.Checked = m_Config.ShowAttachment
        chkCommunication.Checked = m_Config.ShowCommunication

        ' The height must be captured before ShowAdvanced runs, because that call shrinks the form
        ' while mAdvancedVisible is False.
        mStartHeight = Me.Height

        ShowAdvanced()

        ' The delegate is assigned only here, so a cross-thread SearchingBlinkStop depends on Load
        ' having already run.
        mSearchBlinkStopDelegate = AddressOf SearchBlinkStopExe

    End Sub

    ''' <summary>
    ''' Only the four password controls are shown or hidden. The collapsed height is btnAdvanced's
    ''' bottom plus 70, so with Top 200 and Height 23 the form becomes 293 pixels high. The arrow
    ''' suffix on the button shows which way the next click goes.
    ''' </summary>
    Private Sub ShowAdvanced()
        If mAdvancedVisible Then
            Me.Height = mStartHeight
            lblAdminPwd.Visible = True
            txtAdminPwd.Visible = True
            lblConfPwd.Visible = True
            txtConfPwd.Visible = True
            btnAdvanced.Text = m_Dictionary.GetText("TXT_ST_ADVANCED", DTXT_ST_ADVANCED) & " <<"
        Else
            Me.Height = 50 + btnAdvanced.Top + btnAdvanced.Height + 20
            lblAdminPwd.Visible = False
            txtAdminPwd.Visible = False
            lblConfPwd.Visible = False
            txtConfPwd.Visible = False
            btnAdvanced.Text = m_Dictionary.GetText("TXT_ST_ADVANCED", DTXT_ST_ADVANCED) & " >>"
        End If
    End Sub

    ''' <summary>
    ''' Only equality is checked, so two empty boxes pass and store an empty password.
    ''' </summary>
    Private Function CheckAdminPassword() As Boolean

        If txtAdminPwd.Text <> txtConfPwd.Text Then
            Return False
        Else
            Return True
        End If

    End Function

    ''' <summary>
    ''' Saves only when the sender is cmdOk and the passwords match. On a mismatch, e.Cancel keeps
    ''' the dialog open after the error message. Any other sender marks the dialog as cancelled
    ''' without saving.
    ''' </summary>
    Protected Overrides Sub OnAccepted(ByVal sender As Object, ByVal e As Dallaza.FormSimpleDialog.SimpleDialogEventArgs)

        If sender Is cmdOk Then
            If CheckAdminPassword() Then
                m_Config.DatabasePath = UTextBoxBrowsableDB.FileName
                m_Config.FastLoadTreeView = chkFastMode.Checked
                ' The cast works because Load always selects an index in a combo that holds at
                ' least one SLanguage.
                m_Config.Language = CType(cboLanguage.SelectedItem, Dallaza.Dictionary.Dictionary.SLanguage).LanguageName
                ' Any index below the last one stores the combo text: index 1 stores "CR", while
                ' index 3 stores "NONE" rather than the localized caption. IIf evaluates both of
                ' its branches before choosing.
                m_Config.Terminator = CType(IIf(cboTerminator.SelectedIndex < cboTerminator.Items.Count - 1, cboTerminator.Text, "NONE"), String)
                m_Config.Log = chkLog.Checked
                m_Config.EnumerateSetupSteps = chkSetupEnumeration.Checked
                m_Config.ReadOnlyDbFieldsHidden = chkHideFields.Checked
                m_Config.AutoUpdate = chkAutoUpdate.Checked
                m_Config.AdminPassword = txtAdminPwd.Text
                m_Config.ShowArchive = chkDB.Checked
                m_Config.ShowPrint = chkPrintFormats.Checked
                m_Config.ShowBasic = chkBasicApps.Checked
                m_Config.ShowSetup = chkSetup.Checked
                m_Config.ShowHeading = chkHeaders.Checked
                m_Config.ShowAttachment = chkAttachments.Checked
                m_Config.ShowCommunication = chkCommunication.Checked
                ' Nothing is persisted until every field has been copied, so a cancelled or
                ' rejected dialog leaves the saved file untouched.
                m_Config.SerializeConfiguration()
            Else
                MessageBox.Show(String.Format(m_Dictionary.GetText("TXT_WRONG_PASSWORD_INSERT", DTXT_WRONG_PASSWORD_INSERT), lblAdminPwd.Text, lblConfPwd.Text), Dallaza.Product.ProductName, MessageBoxButtons.OK, MessageBoxIcon.Error)
                e.Cancel = True
            End If
        Else
            m_Cancel = True
        End If

    End Sub

    ''' <summary>
    ''' Callers read this after the dialog closes to tell a dismissal from a save.
    ''' </summary>
    Public ReadOnly Property Cancelled() As Boolean
        Get
            Return m_Cancel
        End Get
    End Property

    Public Property FormMain() As FMain
        Get
            Return mFmain
        End Get
        Set(ByVal Value As FMain)
            mFmain = Value
        End Set
    End Property

    ''' <summary>
    ''' Shows the searching caption first and then hands the check to FMain, passing this form as
    ''' the sender.
    ''' </summary>
    Private Sub btnUpdate_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnUpdate.Click

        If Not mFmain Is Nothing Then
            lblSearching.Text = m_Dictionary.GetText("TXT_SEARCHING_APP", DTXT_SEARCHING_APP)
            mFmain.CheckApplicationUpdate(Me)
        End If

    End Sub

    Private Sub btnDriverUpdate_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnDriverUpdate.Click

        If Not mFmain Is Nothing Then
            lblSearching.Text = m_Dictionary.GetText("TXT_SEARCHING_DRIVER", DTXT_SEARCHING_DRIVER)
            ' Same pattern as btnUpdate_Click, but the label shows the driver caption and FMain's
            ' driver check is started.
            mFmain.CheckDriverUpdate(True, Me)
        End If

    End Sub

    ''' <summary>
    ''' Copies the current log to a user-chosen path, overwriting any existing file there. If the
    ''' log is missing, an error is shown. Cancelling the save dialog does nothing.
    ''' </summary>
    Private Sub btnSaveLog_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnSaveLog.Click

        If File.Exists(Configuration.LOG_FILE) Then
            Dim SFD As New SaveFileDialog
            SFD.Title = m_Dictionary.GetText("TXT_LOG_PATH", DTXT_LOG_PATH)
            SFD.Filter = "Log file (*.log)|*.log"
            SFD.FileName = Configuration.LOG_FILENAME
            If SFD.ShowDialog() = DialogResult.OK Then
                Dim filename As String = SFD.FileName
                File.Copy(Configuration.LOG_FILE, filename, True)
            End If
        Else
            MessageBox.Show(m_Dictionary.GetText("TXT_NO_LOG_FILE", DTXT_NO_LOG_FILE), Dallaza.Product.ProductName, MessageBoxButtons.OK, MessageBoxIcon.Error)
        End If

    End Sub


    ''' <summary>
    ''' The password prompt appears only when expanding and the process is not yet an administrator.
    ''' A correct entry sets the shared Configuration.IsAdministrator, so later toggles and later
    ''' instances skip the prompt. An empty entry or a cancel leaves the section closed, and
    ''' collapsing never asks.
    ''' </summary>
    Private Sub btnAdvanced_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnAdvanced.Click

        Dim dialog As FText

        If Not mAdvancedVisible AndAlso Not Configuration.IsAdministrator Then
            dialog = New FText(Dallaza.Product.ProductName, m_Dictionary.GetText("TXT_INSERT_PASSWORD", DTXT_INSERT_PASSWORD), "")
            If dialog.Execute AndAlso dialog.Value <> "" Then
                If dialog.Value = m_Config.AdminPassword Then
                    Configuration.IsAdministrator = True
                Else
                    MessageBox.Show(m_Dictionary.GetText("TXT_WRONG_PASSWORD", DTXT_WRONG_PASSWORD), Dallaza.Product.ProductName, MessageBoxButtons.OK, MessageBoxIcon.Error)
                End If
            End If
        End If
        If Configuration.IsAdministrator Then
            mAdvancedVisible = Not mAdvancedVisible
            ShowAdvanced()
        End If

    End Sub

    ''' <summary>
    ''' Starts the tick handler that makes lblSearching visible and grows its dots.
    ''' </summary>
    Public Sub SearchingBlinkStart()

        tmrSearchBlink.Enabled = True

    End Sub

    ''' <summary>
    ''' Lets SearchingBlinkStop marshal the label hide onto the UI thread when it is called from
    ''' another thread.
    ''' </summary>
    Private Delegate Sub SearchBlinkStopDelegate()
    Private mSearchBlinkStopDelegate As FConfiguration.SearchBlinkStopDelegate

    Private Sub SearchBlinkStopExe()

        lblSearching.Visible = False

    End Sub

    ''' <summary>
    ''' The timer is disabled first, and then the label is hidden directly or through Invoke,
    ''' depending on the calling thread.
    ''' </summary>
    Public Sub SearchingBlinkStop()

        tmrSearchBlink.Enabled = False
        If MyBase.InvokeRequired Then
            Invoke(mSearchBlinkStopDelegate)
        Else
            lblSearching.Visible = False
        End If

    End Sub

    ''' <summary>
    ''' Each tick shows the label and appends one dot. Once the measured text width reaches the
    ''' label width, the text is cut at its first period, so the dots start over. This relies on the
    ''' base caption containing no period.
    ''' </summary>
    Private Sub tmrSearchBlink_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles tmrSearchBlink.Tick

        Dim i As Integer
        lblSearching.Visible = True
        lblSearching.Text &= "."
        Using g As Graphics = Graphics.FromHwnd(lblSearching.Handle)
            If CInt(g.MeasureString(lblSearching.Text, lblSearching.Font).Width) >= lblSearching.Width Then
                i = lblSearching.Text.IndexOf("."c)
                lblSearching.Text = lblSearching.Text.Substring(0, i)
            End If
        End Using

    End Sub

    ''' <summary>
    ''' Resets the search state on the main form, marking both searches aborted and clearing their
    ''' senders, so that no pending search reports back to this closed dialog.
    ''' </summary>
    Private Sub FConfiguration_FormClosing(ByVal sender As Object, ByVal e As System.Windows.Forms.FormClosingEventArgs) Handles MyBase.FormClosing

        MMain.nFMain.NoNewVersionWarningAborted = True
        MMain.nFMain.NewVersionSearchSender = Nothing
        MMain.nFMain.NewDriverSearchSender = Nothing
        MMain.nFMain.NewDriverSearchAborted = True

    End Sub

    ''' <summary>
    ''' Imports a driver zip whose name carries _vX.Y.Z. The archive is checked, extracted into a
    ''' staging folder, and its Version.xml must match the name. Only then are its files copied into
    ''' Setups. Nothing happens unless a current driver revision exists.
    ''' </summary>
    Private Sub btnDriverImport_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnDriverImport.Click

        Dim XFV As XMLVersionFile
        Dim OFD As OpenFileDialog
        Dim FileName As String
        Dim Elements As String
        ' Applied to the whole lowercased path. For example, "drv_v2.10.3.zip" gives ver1=2,
        ' ver2=10 and ver3=3.
        Dim sRegex As String = ".+_v(?<ver1>\d+)\.(?<ver2>\d+)\.(?<ver3>\d+)\.zip"
        Dim p As Regex
        Dim zm As Match
        Dim v1 As Integer
        Dim v2 As Integer
        Dim v3 As Integer
        Dim SC As Boolean
        Dim Z As ZipFile
        Dim XFVT As XMLVersionFile
        Dim SetupsFolder As String

        ' Reads the installed driver version. Without a revision, the whole import is skipped.
        XFV = XMLVersionFile.DeserializeXMLFileVersion("")
        If XFV.ExistRevision Then

            OFD = New OpenFileDialog()
            OFD.Filter = "*.zip (zip files)|*.zip"
            OFD.Title = m_Dictionary.GetText("TXT_NEW_DRIVER_FILE", DTXT_NEW_DRIVER_FILE)
            OFD.Multiselect = False
            OFD.CheckFileExists = True
            If OFD.ShowDialog() = DialogResult.OK Then

                FileName = OFD.FileName


                p = New Regex(sRegex)
                zm = p.Match(FileName.ToLower(Globalization.CultureInfo.InvariantCulture))
                If zm.Success Then
                    v1 = Integer.Parse(zm.Groups("ver1").Value)
                    v2 = Integer.Parse(zm.Groups("ver2").Value)
                    v3 = Integer.Parse(zm.Groups("ver3").Value)

                    ' Compares major, then minor, then sub version. A file that is equal or older
                    ' asks before continuing: with 2.10.3 installed, both 2.9.7 and 2.10.3 prompt,
                    ' while 2.10.4 does not.
                    If v1 < XFV.MajorVersion OrElse (v1 = XFV.MajorVersion AndAlso (v2 < XFV.MinorVersion OrElse (v2 = XFV.MinorVersion AndAlso v3 <= XFV.SubVersion))) Then
                        If MessageBox.Show(m_Dictionary.GetText("TXT_ASK_DRIVER_DOWNGRADE", DTXT_ASK_DRIVER_DOWNGRADE), Dallaza.Product.ProductName, MessageBoxButtons.YesNo, MessageBoxIcon.Question) = DialogResult.No Then
                            Exit Sub
                        End If
                    End If
                Else
                    'Name file not matching - exit
                    MessageBox.Show(m_Dictionary.GetText("TXT_WRONG_FILE", DTXT_WRONG_FILE), Dallaza.Product.ProductName, MessageBoxButtons.OK, MessageBoxIcon.Error)
                    Exit Sub
                End If

                ' The SetupsUpdate staging folder next to the executable is wiped and recreated on
                ' every import, so leftovers never mix with the new files.
                Elements = Path.GetDirectoryName(Application.ExecutablePath) & "\SetupsUpdate"
                If Directory.Exists(Elements) Then
                    Directory.Delete(Elements, True)
                End If
                Directory.CreateDirectory(Elements)

                SC = True
                Try
                    ' A zip that fails the check leads to the wrong-file message further down. A
                    ' check that throws shows the exception text and leaves the method.
                    If Not ZipFile.CheckZip(FileName) Then
                        SC = False
                    End If
                Catch ex As Exception
                    SC = False
                    MessageBox.Show(ex.Message, Dallaza.Product.ProductName, MessageBoxButtons.OK, MessageBoxIcon.Error)
                    Exit Sub
                End Try
                If SC Then

                    Z = New ZipFile(FileName)
                    Try
                        ' The progress maximum is the entry count. It starts at 0 and is advanced
                        ' by DriverExtractProgress.
                        mFWait = New FWait(m_Dictionary.GetText("TXT_DRIVER_EXTRACTING", DTXT_DRIVER_EXTRACTING), Z.Entries.Count)
                        mFWait.UpdateProgressBar(0, -1)
                        mFWait.Show()

                        ' The handler must be attached before ExtractAll so that every progress
                        ' event reaches the wait window.
                        AddHandler Z.ExtractProgress, AddressOf DriverExtractProgress

                        Z.ExtractAll(Elements)
                    Finally
                        Z.Dispose()
                        Z = Nothing

                        If mFWait IsNot Nothing Then
                            mFWait.Terminate()
                            mFWait = Nothing
                        End If
                    End Try

                    ' Version.xml must sit at the archive root. Without it, or without a revision
                    ' in it, the staging folder is deleted and an error is shown.
                    If File.Exists(Elements & "\Version.xml") Then
                        XFVT = XMLVersionFile.DeserializeXMLFileVersion(Elements & "\Version.xml")
                        If XFVT.ExistRevision Then
                            ' TEST VERSIONS CORRECTNESS


                            SC = False
                            ' The archive's own version must equal the three numbers parsed from
                            ' its file name, so a renamed zip is rejected.
                            If XFVT.MajorVersion = v1 AndAlso XFVT.MinorVersion = v2 AndAlso XFVT.SubVersion = v3 Then
                                SC = True
                            Else
                                MessageBox.Show(m_Dictionary.GetText("TXT_DRIVER_VERSION_DIFF_NAME", DTXT_DRIVER_VERSION_DIFF_NAME), Dallaza.Product.ProductName, MessageBoxButtons.OK, MessageBoxIcon.Error)
                            End If
                            If SC Then
                                Try

                                    SetupsFolder = Path.GetDirectoryName(Application.ExecutablePath) & "\Setups"
                                    ' The copy only proceeds when CopyDriverFiles reports success.
                                    ' On success, the user is told and FMain refreshes its driver
                                    ' version. In every outcome, the Finally block removes the
                                    ' staging folder.
                                    If FMain.CopyDriverFiles(Elements, SetupsFolder) Then

                                        If Directory.Exists(Elements) Then
                                            Try
                                                Directory.Delete(Elements, True)
                                            Catch : End Try
                                        End If
                                        MessageBox.Show(m_Dictionary.GetText("TXT_DRIVER_UPDATE_SUCCESS", DTXT_DRIVER_UPDATE_SUCCESS), Dallaza.Product.ProductName, MessageBoxButtons.OK, MessageBoxIcon.Information)
                                        If mFmain IsNot Nothing Then mFmain.SetDriverVersion()
                                    End If
                                Catch ex As Exception
                                    MessageBox.Show(ex.Message, Dallaza.Product.ProductName, MessageBoxButtons.OK, MessageBoxIcon.Error)
                                Finally
                                    If Directory.Exists(Elements) Then
                                        Directory.Delete(Elements, True)
                                    End If
                                End Try
                            Else
                                Directory.Delete(Elements, True)
                            End If ' --> XFVT.MajorVersion = v1 AndAlso XFVT.MinorVersion = v2 AndAlso XFVT.SubVersion = v3
                        Else
                            MessageBox.Show(m_Dictionary.GetText("TXT_NO_DRIVER_VERSION", DTXT_NO_DRIVER_VERSION), Dallaza.Product.ProductName, MessageBoxButtons.OK, MessageBoxIcon.Error)
                            Directory.Delete(Elements, True)
                        End If
                    Else
                        MessageBox.Show(m_Dictionary.GetText("TXT_MISSING_VERSION", DTXT_MISSING_VERSION), Dallaza.Product.ProductName, MessageBoxButtons.OK, MessageBoxIcon.Error)
                        Directory.Delete(Elements, True)
                    End If ' --> If File.Exists(Elements & "\Version.xml") then
                Else
                    MessageBox.Show(m_Dictionary.GetText("TXT_WRONG_FILE", DTXT_WRONG_FILE), Dallaza.Product.ProductName, MessageBoxButtons.OK, MessageBoxIcon.Error)
                End If ' --> If SC then

            End If ' --> OFD.ShowDialog() = Windows.Forms.DialogResult.OK Then
        End If ' --> XFV.ExistRevision

    End Sub

    ''' <summary>
    ''' Zero-count events are ignored, and each later count moves the bar to the number of entries
    ''' extracted so far.
    ''' </summary>
    Private Sub DriverExtractProgress(ByVal Sender As Object, ByVal e As ExtractProgressEventArgs)

        If e.EntriesExtracted > 0 Then
            mFWait.UpdateProgressBar(e.EntriesExtracted, -1)
        End If

    End Sub

    ''' <summary>
    ''' Compacts the configured database into a ".comp" file next to it, deletes the original, and
    ''' renames the copy into its place. The data manager is closed first, and the final message
    ''' asks for a restart. Any leftover ".comp" file is removed beforehand, and a failure at any
    ''' step stops the later steps.
    ''' </summary>
    Private Sub CompatDb(ByVal sender As Object, ByVal e As EventArgs)

        'Double click on database path box
        'Start database compat
        If MessageBox.Show("Compatta DB corrente?", "BelmeTix", MessageBoxButtons.YesNo, MessageBoxIcon.Question) = DialogResult.Yes Then

            ' The singleton is closed first so that the database file is not held open during
            ' compaction and deletion.
            DataManager.getSingletonDataManager.Close()

            Dim dbname As String = m_Config.DatabasePath
            Dim dbname_comp As String = m_Config.DatabasePath & ".comp"
            Dim ok As Boolean = True
            If File.Exists(dbname_comp) Then
                Try
                    File.Delete(dbname_comp)
                Catch ex As Exception
                    ok = False
                    MessageBox.Show("Errore nella cancellazione di '" & dbname_comp & "'", "ERRORE", MessageBoxButtons.OK, MessageBoxIcon.Error)
                End Try
            End If
            If ok Then
                ' A True result is only trusted when the compacted file actually exists. Otherwise
                ' the original is left in place and an error is shown.
                If DataManager.CompactDb(dbname, dbname_comp) Then
                    If File.Exists(dbname_comp) Then
                        Try
                            ' The original is deleted only after the compacted copy exists. If
                            ' this deletion fails, the copy is not moved.
                            File.Delete(dbname)
                        Catch ex As Exception
                            ok = False
                            MessageBox.Show("Errore nella cancellazione di '" & dbname & "'", "ERRORE", MessageBoxButtons.OK, MessageBoxIcon.Error)
                        End Try
                        If ok Then
                            Try
                                File.Move(dbname_comp, dbname)
                                MessageBox.Show("Compattazione di '" & dbname & "' avvenuta con successo." & vbCrLf & "Riavviare l'applicazione.", "OK", MessageBoxButtons.OK, MessageBoxIcon.Information)
                            Catch ex As Exception
                                MessageBox.Show("Errore nella compattazione di '" & dbname & "'", "ERRORE", MessageBoxButtons.OK, MessageBoxIcon.Error)
                            End Try
                        End If
                    Else
                        MessageBox.Show("Errore nella compattazione di '" & dbname & "'", "ERRORE", MessageBoxButtons.OK, MessageBoxIcon.Error)
                        Exit Sub
                    End If
                Else
                    MessageBox.Show("Errore nella compattazione di '" & dbname & "'", "ERRORE", MessageBoxButtons.OK, MessageBoxIcon.Error)
                End If
            End If

        End If

    End Sub

End Class
