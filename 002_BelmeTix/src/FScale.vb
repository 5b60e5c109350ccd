' Runs a modal dialog that creates a new scale record or updates an existing one. The version,
' structure and capability flags come either online, from an instrument queried over a serial
' port, or offline, from XML setup files chosen by model, version and language. EDIT loads the
' scale into Tscale and shows the form. Fscale_Load fills the fields and the printer list.
' CMDGet_Click runs ManageGet, which branches on mOffLine and on whether mOriginalModel is empty
' (create) or set (update). OnAccepted decides whether to save, discard or roll back, and
' FormClosing refuses to close until OnAccepted has set mCloseEnabled.
Imports System.ComponentModel
Imports System.Text
Imports System.Globalization
Imports Dallaza
Imports Dallaza.Instruments
Imports Dallaza.Communication
Imports System.IO
Imports System.Threading
Imports System.Xml
Imports Dallaza.Dictionary

Public Class FScale
  Inherits FormSimpleDialog

  Public Sub New()
    MyBase.New()
    InitializeComponent()
  End Sub

  ''' <summary>
  ''' Takes the base window parameters and replaces the class style outright with 512, rather than
  ''' combining that value with the style the base class already set.
  ''' </summary>
  Protected Overrides ReadOnly Property CreateParams() As CreateParams
    Get
      Dim cp As CreateParams = MyBase.CreateParams
      cp.ClassStyle = 512
      Return cp
    End Get
  End Property

#Region "Variabili Locali"
  ''' <summary>
  ''' One firmware file found offline. Version holds the 4-character version key and BugRelease the
  ''' 2-character release that follows it. FilePath and FileXml together give the full path that
  ''' ManageGet passes to GetXMLVersion.
  ''' </summary>
  Private Class CSCALE_BUG
    Public Version As String
    Public BugRelease As String
    Public FilePath As String
    Public FileXml As String
    Public Sub New()
      MyBase.New()
    End Sub
    ''' <summary>
    ''' Formats the 4-character key as two dotted pairs for the version combo box; for example,
    ''' Version "0102" shows as "01.02". It needs Version to hold at least 4 characters, which
    ''' InsertVersion guarantees.
    ''' </summary>
    Public Overrides Function ToString() As String
      Return Version.Substring(0, 2) & "." & Version.Substring(2, 2)
    End Function
  End Class
  ''' <summary>
  ''' Groups every bug release found for one 4-character version key. Only the release picked by
  ''' MaxBugRelease is shown in the version combo box.
  ''' </summary>
  Private Class CSCALE_VERSION
    Public Version As String
    Public BugReleases As New Collection
    Public Sub New()
      MyBase.new()
    End Sub
    ''' <summary>
    ''' Walks the 1-based Collection, keeping the highest release by string comparison, except that
    ''' "--" outranks every number and is never replaced once chosen. For example, releases "01",
    ''' "03", "--", "07" give "01", then "03", then "--", and "--" is kept at the end. An empty
    ''' collection returns Nothing.
    ''' </summary>
    Public Function MaxBugRelease() As CSCALE_BUG
      If BugReleases.Count > 0 Then
        Dim maxbug As CSCALE_BUG = DirectCast(BugReleases.Item(1), CSCALE_BUG)
        For nbug As Integer = 2 To BugReleases.Count
          Dim bug As CSCALE_BUG = DirectCast(BugReleases.Item(nbug), CSCALE_BUG)
          If maxbug.BugRelease <> "--" Then
            If bug.BugRelease = "--" OrElse bug.BugRelease > maxbug.BugRelease Then
              maxbug = DirectCast(BugReleases.Item(nbug), CSCALE_BUG)
            End If
          End If
        Next
        Return maxbug
      Else
        Return Nothing
      End If
    End Function
  End Class
  ''' <summary>
  ''' Collects the version/release pairs found while scanning setup folders, keyed on the first 4
  ''' characters of each 6-character version string read from a file.
  ''' </summary>
  Private Class CSCALE_VERSIONS
    Public Versions As New Collection
    Public Sub New()
      MyBase.New()
    End Sub
    ''' <summary>
    ''' Splits ver into a key (characters 0-3) and a release (characters 4-5); for example, "010203"
    ''' gives key "0102" and release "03". An existing key gains the release only if that release is
    ''' not already listed, so the first file seen for a given 6-character version wins and later
    ''' duplicates are ignored. An unknown key creates a new group holding just this release. ver
    ''' must be at least 6 characters long, or Substring throws.
    ''' </summary>
    Public Sub InsertVersion(ByVal ver As String, ByVal filepath As String, ByVal filename As String)
      Dim trovato As Boolean = False
      For Each item As CSCALE_VERSION In Versions
        If item.Version = ver.Substring(0, 4) Then
          trovato = True
          Dim trovato_bug As Boolean = False
          For Each rel As CSCALE_BUG In item.BugReleases
            If rel.BugRelease = ver.Substring(4, 2) Then
              trovato_bug = True
              Exit For
            End If
          Next
          If Not trovato_bug Then
            Dim rel As New CSCALE_BUG
            rel.Version = item.Version
            rel.BugRelease = ver.Substring(4, 2)
            rel.FilePath = filepath
            rel.FileXml = filename
            item.BugReleases.Add(rel)
          End If
          Exit For
        End If
      Next
      ' No group matched the key, so a new CSCALE_VERSION is created and seeded with its first
      ' release.
      If Not trovato Then
        Dim newv As New CSCALE_VERSION
        newv.Version = ver.Substring(0, 4)
        Dim rel As New CSCALE_BUG
        rel.Version = newv.Version
        rel.BugRelease = ver.Substring(4, 2)
        rel.FileXml = filename
        rel.FilePath = filepath
        newv.BugReleases.Add(rel)
        Versions.Add(newv)
      End If
    End Sub
  End Class
  ''' <summary>
  ''' Pairs a display text with a codepage; ToString returns the text so a combo box shows it
  ''' directly.
  ''' </summary>
  Private Class LangCode
    Public text As String
    Public codepage As Integer
    Public Sub New(ByVal txt As String, ByVal cp As Integer)
      MyBase.New()
      text = txt
      codepage = cp
    End Sub
    Public Overrides Function ToString() As String
      Return text
    End Function
  End Class
  ''' <summary>
  ''' One model entry for the offline model combo box: its file-name Prefix, its localized
  ''' Description and the LinkedTo prefix of a related model whose setup files are also scanned.
  ''' </summary>
  Private Class CModel
    Implements IComparable
    Public Prefix As String
    Public Description As String
    Public LinkedTo As String
    Public Sub New(ByVal pfix As String, ByVal descr As String, ByVal linked_to As String)
      MyBase.new()
      Prefix = pfix
      Description = descr
      LinkedTo = linked_to
    End Sub
    ''' <summary>
    ''' Orders models by Description using Visual Basic string comparison, so Array.Sort in
    ''' LoadOffLine lists them alphabetically. The argument must be a CModel, or DirectCast throws.
    ''' </summary>
    Public Function CompareTo(ByVal obj As Object) As Integer Implements System.IComparable.CompareTo
      Dim tmp As CModel = DirectCast(obj, CModel)
      If Description > tmp.Description Then
        Return 1
      ElseIf Description < tmp.Description Then
        Return -1
      Else
        Return 0
      End If
    End Function
    Public Overrides Function ToString() As String
      Return Description
    End Function
  End Class
#End Region

#Region " Variabili Pubbliche "
  ''' <summary>
  ''' The scale being created or edited. EDIT may replace it with the caller's instance, and every
  ''' handler reads and writes it directly.
  ''' </summary>
  Private Tscale As New Scale
  ''' <summary>
  ''' Return value of EDIT; it becomes True only once SaveData has run.
  ''' </summary>
  Private bFlag As Boolean = False
  Private blnSaveScale As Boolean = False
  ''' <summary>
  ''' Set once SaveForArcs has written the scale to storage early. On a discard while creating,
  ''' OnAccepted then deletes that early record.
  ''' </summary>
  Private m_SavedForArcs As Boolean = False
  ''' <summary>
  ''' True when EDIT was handed a scale that already has a positive ID, meaning an existing record
  ''' is being modified.
  ''' </summary>
  Private m_Edit As Boolean = False
  ''' <summary>
  ''' While False, chkScaleCom_CheckedChanged ignores changes. Fscale_Load clears it while ticking
  ''' the box, so the stored linked port is not overwritten by a clone of the main port.
  ''' </summary>
  Private mFire As Boolean = True
#End Region

#Region "  Metodi    "
  ''' <summary>
  ''' Entry point used by callers. With no argument the dialog works on a fresh Scale; with one it
  ''' works on the given instance in place. ShowDialog blocks until the form closes, and the result
  ''' tells the caller whether SaveData ran.
  ''' </summary>
  Public Function EDIT(Optional ByVal scaleToEdit As Scale = Nothing) As Boolean
    If scaleToEdit IsNot Nothing Then
      Tscale = scaleToEdit
    End If
    If Tscale IsNot Nothing AndAlso Tscale.ID > 0 Then m_Edit = True
    ShowDialog()
    Return bFlag
  End Function
#End Region

#Region "Eventi"
  ''' <summary>
  ''' Models listed in cboOffModel, kept in the same sorted order as the combo items. SetVersions
  ''' and SetVersionLanguages can therefore index it with cboOffModel.SelectedIndex. It is filled
  ''' only once, by the first LoadOffLine.
  ''' </summary>
  Private mModels() As CModel
  Private nmodels As Integer = 0
  ''' <summary>
  ''' True while the offline group is active; it sends ManageGet down the XML-file path instead of
  ''' the serial-port path.
  ''' </summary>
  Private mOffLine As Boolean = False
  ''' <summary>
  ''' Set after the first read attempt. On later reads while creating a scale, ManageGet deletes the
  ''' record saved by the previous read so the new read starts from an empty structure.
  ''' </summary>
  Private mRead As Boolean = False
  ''' <summary>
  ''' Firmware name of the scale being edited; it stays empty when creating. Most
  ''' create-versus-update branches in the form test this field.
  ''' </summary>
  Private mOriginalModel As String = ""
  ''' <summary>
  ''' Baseline version used to detect changes on update. It is refreshed after each successful
  ''' archive update, so later comparisons are made against the newly applied version.
  ''' </summary>
  Private mOriginalVersion As Version
  ''' <summary>
  ''' Default setup built when a scale is created online; SaveData saves it only in create mode.
  ''' </summary>
  Private mSetup As Setup
  ''' <summary>
  ''' Suppresses the combo SelectedIndexChanged handlers while SwitchOffLine changes selections in
  ''' code, so SetVersions does not run twice.
  ''' </summary>
  Private mUpdatingComboBoxes As Boolean = False
  ''' <summary>
  ''' Fires every second on a worker thread to advance the progress bar while a blocking structure
  ''' read runs. It is enabled only around those ReadStructure calls.
  ''' </summary>
  Private WithEvents mTmrScale As System.Timers.Timer
  Private mUpdateBar As UpdateBarDelegate
  ''' <summary>
  ''' Gate checked by FScale_FormClosing; only the accept and cancel paths in OnAccepted set it.
  ''' </summary>
  Private mCloseEnabled As Boolean = False

  Private Delegate Sub UpdateBarDelegate()

#Region "Textual constants"
  ''' <summary>
  ''' Default English texts. Each one is passed with its TXT_ key to FMain.Dictionary.GetText, and
  ''' texts containing {0} or {1} are filled in with String.Format by their callers.
  ''' </summary>
  Private Const DTXT_SCALE_SN As String = "Serial number"                                                                                                       '[DD]
  Private Const DTXT_SCALE_DESCRIPTION As String = "Description"                                                                                                '[DD]
  Private Const DTXT_SCALE_MANAGEMENT As String = "Scale's management"                                                                                          '[DD]
  Private Const DTXT_SCALE_VERSION As String = "Version"                                                                                                        '[DD]
  Private Const DTXT_CONSOLE As String = "Console"                                                                                                              '[DD]
  Private Const DTXT_READ_VERSION As String = "Read version"                                                                                                    '[DD]
  Private Const DTXT_READ_STRUCTUR As String = "Read structure"                                                                                                 '[DD]
  Private Const DTXT_DB_NOTES As String = "Notes"                                                                                                               '[DD]
  Private Const DTXT_WORK_OFFLINE As String = "Off-line"                                                                                                        '[DD]
  Private Const DTXT_WORK_ONLINE As String = "On-line"                                                                                                          '[DD]
  Private Const DTXT_OFF_MODEL As String = "Model"                                                                                                              '[DD]
  Private Const DTXT_OFF_SUPPORTED_VERSION As String = "Supported version"                                                                                      '[DD]
  Private Const DTXT_OFF_LANGUAGE As String = "Language"                                                                                                        '[DD]
  Private Const DTXT_INSERTION_LANGUAGE As String = "Printer"                                                                                                   '[DD]
  Private Const DTXT_CREATE_VERSION As String = "Create scale"                                                                                                  '[DD]
  Private Const DTXT_UPDATE_VERSION As String = "Update scale"                                                                                                  '[DD]
  Private Const DTXT_DB_TIMEOUT As String = "Time Out elapsed!!"                                                                                                '[DD]
  Private Const DTXT_SUP_STRUCTURE As String = "Setup structure"                                                                                                '[DD]
  Private Const DTXT_NO_RXTX_HEADERS As String = "Transmission/reception headers not supported!"                                                                '[DD]
  Private Const DTXT_NO_RXTX_SETUP As String = "Transmission/reception setup not supported!"                                                                    '[DD]
  Private Const DTXT_NO_RXTX_PRINTFORMAT As String = "Transmission/reception printout not supported!"                                                           '[DD]
  Private Const DTXT_PRNSTRUCTURE As String = "Printout structure"                                                                                              '[DD]
  Private Const DTXT_NO_RXTX_DB As String = "Transmission/reception databases not supported!"                                                                   '[DD]
  Private Const DTXT_DB_STRUCTURE As String = "Archive structure"                                                                                               '[DD]
  Private Const DTXT_NO_DB_STRUCTURE As String = "Databases structure not available!"                                                                           '[DD]
  Private Const DTXT_RX_DB_STRUCTURE As String = "Read Archive structure"                                                                                       '[DD]
  Private Const DTXT_FW_NAME_ERROR As String = "Firmware name error!"                                                                                           '[DD]
  Private Const DTXT_RX_VERSION As String = "Got version"                                                                                                       '[DD]
  Private Const DTXT_RX_VERSION_ASK_CHANGE_ALPHABET As String = "Got version '{0}'!" & vbCrLf & "The new scale language needs a different alphabet." & vbCrLf & "It is recommended to change the insertion language." '[DD]
  Private Const DTXT_PRN_CONFAILED As String = "Connection Failed!"                                                                                             '[DD]
  Private Const DTXT_COMMUNICATION_ERROR As String = "COMMUNICATION ERROR"                                                                                      '[DD]
  Private Const DTXT_ASK_READ_FROM_FILE As String = "Do you want read version and structure from file?"                                                         '[DD]
  Private Const DTXT_FILE_ERROR As String = "File error"                                                                                                        '[DD]
  Private Const DTXT_READ_FILE_ERROR As String = "Read file error"                                                                                              '[DD]
  Private Const DTXT_INSERT_SN As String = "Insert {0} please"                                                                                                  '[DD]
  Private Const DTXT_ASK_OVERWRITE As String = "This operation will overwrite existing records! Do you wish to go on?"                                         '[DD]
  Private Const DTXT_GOT_STRUCTURE As String = "Got structure"                                                                                                  '[DD]
  Private Const DTXT_LANGUAGE_SELECTION As String = "Language selection"                                                                                        '[DD]
  Private Const DTXT_SELECT_LANGUAGE As String = "In the file are present more than one language.|Select the language to use."                               '[DD]
  Private Const DTXT_PRN_NOVER_MATCH As String = "Software's version does not match the one of the scale connected!"                                            '[DD]
  Private Const DTXT_DIFFERENT_LANGUAGES As String = "Software's language does not match the one of the scale connected!|Continue?"                             '[DD]
  Private Const DTXT_VALID_XML As String = "Select a valid XML file"                                                                                            '[DD]
  Private Const DTXT_XML_FILES As String = "XML Files"                                                                                                          '[DD]
  Private Const DTXT_NO_READ_VERSION As String = "No read version. Exit anyway?"                                                                                '[DD]
  Private Const DTXT_DELETE_DATA As String = "The operation will delete scale's data. Continue?"                                                                '[DD]
  Private Const DTXT_DIFFERENT_MODELS As String = "Different models. Operation not allowed."                                                                    '[DD]
  Private Const DTXT_DBCHANGE_ALERT As String = "Different archives' structure, it is necessary to update the archives." & vbCrLf & "Do you wish to go on?"     '[DD]
  Private Const DTXT_CHANGE_DB_LANGUAGE As String = "Change the archives language?"                                                                             '[DD]
  Private Const DTXT_DIFFERENT_LANGUAGES_WARNING As String = "The 2 scales have different languages." & vbCrLf & "Continue anyway?"                             '[DD]
  Private Const DTXT_ONLINE_CREATE_HELP As String = "Press '{0}' to create the scale related to the connected one"                                              '[DD]
  Private Const DTXT_OFFLINE_CREATE_HELP As String = "Press '{0}' to create a scale with no instrument connected"                                               '[DD]
  Private Const DTXT_INSLANG_HELP As String = "Printer used to encode the textual parameters of setup and database textual fields." & vbCrLf & "Default printer for new print formats." '[DD]
  Private Const DTXT_ONLINE_MODIFY_HELP As String = "Press '{0}' to update the scale at the version of the connected one"                                       '[DD]
  Private Const DTXT_OFFLINE_MODIFY_HELP As String = "Press '{0}' to update the scale with no instrument connected"                                            '[DD]
  Private Const DTXT_SU_ASK_SAVE As String = "Save the changes?"                                                                                                '[DD]
  Private Const DTXT_CHANGED_SCALE_PRINTER As String = "The scale default printer (former alphabet '{0}') has been renamed in '{1}'." & vbCrLf & "Check if it is appropriate for your use." '[DD]
  Private Const DTXT_SCALE_COM As String = "Link communication port to scale"                                                                                   '[DD]
  Private Const DTXT_SCALE_COM_CHANGE As String = "Change"                                                                                                      '[DD]
  Private Const DTXT_SCALE_COM_SET As String = "Link current port"                                                                                              '[DD]

#End Region

#Region "LoadOffline"
  ''' <summary>
  ''' Builds the offline model list from ScaleModels. When creating a scale every model is listed.
  ''' When updating, only the original model and models that report they can be updated from it are
  ''' listed. Each model gets the description for the current UI language, else its English
  ''' description, else an empty one. The list is then sorted and the first entry selected, which
  ''' fills the version list through SetVersions.
  ''' </summary>
  Private Sub LoadOffLine()
    Dim scmodels As New ScaleModels(False, False)
    If scmodels.Models IsNot Nothing AndAlso scmodels.Models.Length > 0 Then
      Dim modello As ScaleModels.SModel
      Dim nm As Integer = 0
      Dim model As String = ""
      If mOriginalModel IsNot Nothing AndAlso mOriginalModel <> "" Then
        model = mOriginalModel
      End If
      cboOffModel.Items.Clear()
      cboOffModel.DropDownWidth = CInt(cboOffModel.Width * 1.5)
      For Each modello In scmodels.Models
        ' A model name match ignores case. IsInUpdatable decides whether a model different from
        ' the original may be offered as an update target.
        If model = "" OrElse model.ToUpper(CultureInfo.InvariantCulture) = modello.Name.ToUpper(CultureInfo.InvariantCulture) OrElse modello.IsInUpdatable(model) Then
          Dim nd As Integer
          Dim descr_eng As String = ""
          Dim trovata_desc As Boolean = False
          ' Description is read as a two-row table: row 0 holds language names and row 1 holds
          ' texts. Length \ 2 is therefore the number of columns; for example, 6 elements give
          ' columns 0 to 2. A column with an empty language matches any UI language and is taken
          ' immediately.
          For nd = 0 To (modello.Description.Length \ 2) - 1
            If modello.Description(0, nd) = "" OrElse _
               modello.Description(0, nd).ToUpper(CultureInfo.InvariantCulture) = FMain.Dictionary.Language.ToUpper(CultureInfo.InvariantCulture) Then
              ReDim Preserve mModels(nm)
              mModels(nm) = New CModel(modello.Name, modello.Description(1, nd), modello.LinkedTo)
              nm += 1
              trovata_desc = True
              Exit For
            Else
              ' Remembers the English text as a fallback while the loop keeps looking for an exact
              ' language match.
              If modello.Description(0, nd).ToUpper(CultureInfo.InvariantCulture) = "ENGLISH" Then
                descr_eng = modello.Description(1, nd)
              End If
            End If
          Next
          ' No column matched, so the model is still added, using the English text or an empty
          ' string if there was none.
          If Not trovata_desc Then
            ReDim Preserve mModels(nm)
            mModels(nm) = New CModel(modello.Name, descr_eng, modello.LinkedTo)
            nm += 1
          End If
        End If
      Next
      If mModels IsNot Nothing AndAlso mModels.Length > 0 Then
        ' Sorting before the combo is filled keeps mModels and the combo items in the same order,
        ' which later index lookups depend on.
        Array.Sort(mModels)
        For n As Integer = 0 To mModels.Length - 1
          cboOffModel.Items.Add(mModels(n))
        Next
      End If
      If cboOffModel.Items.Count > 0 Then
        cboOffModel.SelectedIndex = 0
        SetVersions()
      End If
    End If
  End Sub
#End Region

  ''' <summary>
  ''' Lays out the form, copies the scale's fields into the controls and records the original model
  ''' and version when editing. It then localizes the captions, prepares the progress timer and
  ''' fills the printer combo box. The buttons trade places: btnOffLine takes CMDGet's slot and
  ''' CMDGet takes cmdConsole's.
  ''' </summary>
  Private Sub Fscale_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load
    btnOffLine.Left = CMDGet.Left
    CMDGet.Left = cmdConsole.Left
    Dim scmodels As New ScaleModels(False, False)
    If scmodels.Models IsNot Nothing AndAlso scmodels.Models.Length > 0 Then
      lblOffLineHelp.Location = New Point(btnOffLine.Location.X + btnOffLine.Width + 5, btnOffLine.Location.Y + (btnOffLine.Height - lblOffLineHelp.Height) \ 2)
    Else
      btnOffLine.Visible = False
      lblOffLineHelp.Visible = False
      grpOffLine.Visible = False
      Dim diff As Integer = (pgbScale.Top - grpOffLine.Top - 30)
      pgbScale.Top -= diff
      grpSeparator.Top -= diff
      cmdConsole.Top -= diff
      CMDGet.Top -= diff
      cmdStructure.Top -= diff
      cmdOk.Top -= diff
      cmdCancel.Top -= diff
      Height -= diff + 20
    End If

    'Assegna la scala corrente ( in edit )
    txtSN.Text = Tscale.SN
    txtSerialNumber.Text = Tscale.SerialNumber
    txtVersion.Text = Tscale.ObfuscatedVersion
    txtNotes.Text = Tscale.Notes
    CheckIfDFW()
    ' A blank version means a new scale, so no port can be linked yet. Otherwise the original
    ' model and version are kept as the baseline for later update checks.
    If Tscale.Version.Version.Trim = "" Then
      'create scale
      chkScaleCom.Checked = False
      lblComValue.Text = ""
      btnScaleComChange.Enabled = False
      btnScaleComSet.Enabled = False

    Else
      mOriginalModel = Tscale.Version.Firmware_Name
      mOriginalVersion = New Version
      mOriginalVersion.Version = Tscale.Version.Version

      ' mFire is cleared so that ticking the box here only shows the stored port and does not
      ' replace it through the CheckedChanged handler.
      If Tscale.LinkedPort IsNot Nothing Then
        mFire = False
        chkScaleCom.Checked = True
        lblComValue.Text = Tscale.LinkedPort.ToString
        btnScaleComChange.Enabled = True
        btnScaleComSet.Enabled = True
        mFire = True
      Else
        chkScaleCom.Checked = False
        lblComValue.Text = ""
        btnScaleComChange.Enabled = False
        btnScaleComSet.Enabled = False
      End If
    End If
    ' Runs after mOriginalModel is set, because the CMDGet caption and the offline help text
    ' depend on whether the scale is being created or updated.
    LoadLanguage()
    mTmrScale = New System.Timers.Timer(1000)
    mTmrScale.Enabled = False
    mTmrScale.AutoReset = True
    ' The delegate lets the timer's worker thread marshal progress updates onto the UI thread.
    mUpdateBar = AddressOf UpdateBarExe

    'carica la lista delle lingue di inserimento
    Dim idx As Integer = -1
    Dim idxcp As Integer = -1
    Dim nl As Integer = 0
    ' Lists the named printers first and the generic printers after them, so nl counts combo
    ' positions across both loops. A saved language selects an entry only when editing, and it is
    ' compared in upper case against the printer name.
    cboInsertionLanguage.Items.Clear()
    For Each nome As String In Printer.GetPrinters()
      Dim lc As New Printer.GenericPrinter
      lc.Name = nome
      lc.TranslatedName = nome
      cboInsertionLanguage.Items.Add(lc)
      If Not (mOriginalModel = "" OrElse Tscale.Language = "" OrElse Tscale.Language.ToUpper(CultureInfo.InvariantCulture) <> nome) Then
        idx = nl
      End If
      nl += 1
    Next
    Dim changed_cb As Boolean = False
    For Each lang As Printer.GenericPrinter In Printer.GetGenericPrinters()
      lang.TranslatedName = "Generic " & lang.TranslatedName
      cboInsertionLanguage.Items.Add(lang)
      If Not (mOriginalModel = "") Then
        If Not (Tscale.Language = "" OrElse Tscale.Language.ToUpper(CultureInfo.InvariantCulture) <> lang.Name) Then
          idx = nl
        End If
        ' Among the generic printers, the first one whose codepage equals the scale's codepage is
        ' remembered as a fallback when no name matches.
        If idxcp < 0 AndAlso (New Printer(lang.Name).CodePage = Tscale.CodePage) Then
          idxcp = nl
        End If
      End If
      nl += 1
    Next

    ' An exact name match is shown normally. Otherwise the codepage fallback is shown in yellow,
    ' or the first entry in red. When editing, a warning names the old and new printer and OK is
    ' enabled so the substitute can be saved.
    If idx >= 0 Then
      cboInsertionLanguage.SelectedIndex = idx
      cboInsertionLanguage.BackColor = SystemColors.Window
    Else
      Dim newColor As Color
      If idxcp >= 0 Then
        cboInsertionLanguage.SelectedIndex = idxcp
        newColor = Color.Yellow
      Else
        cboInsertionLanguage.SelectedIndex = 0
        newColor = Color.Red
      End If
      If Not (mOriginalModel = "") Then
        MessageBox.Show(String.Format(FMain.Dictionary.GetText("TXT_CHANGED_SCALE_PRINTER", DTXT_CHANGED_SCALE_PRINTER), Tscale.Language, cboInsertionLanguage.Text), Product.ProductName, MessageBoxButtons.OK, MessageBoxIcon.Warning)
        cboInsertionLanguage.BackColor = newColor
        changed_cb = True
      Else
        cboInsertionLanguage.BackColor = SystemColors.Window
      End If
    End If
    cmdOk.Enabled = changed_cb

  End Sub

  ''' <summary>
  ''' Advances the bar in shrinking steps so it slows down as it nears the end. From 0 with Maximum
  ''' 100 it goes 20, 40, then by 10 up to 90, then by 1 to 100, where it stops.
  ''' </summary>
  Private Sub UpdateBarExe()
    If pgbScale.Value < pgbScale.Maximum Then
      If pgbScale.Value < 40 Then
        pgbScale.Value += 20
      ElseIf pgbScale.Value < 90 Then
        pgbScale.Value += 10
      Else
        pgbScale.Value += 1
      End If

    End If

  End Sub

  ''' <summary>
  ''' System.Timers.Timer raises Elapsed on a thread-pool thread, so the update is invoked on the
  ''' control's thread whenever that is required.
  ''' </summary>
  Private Sub mTmrScale_Elapsed(ByVal sender As Object, ByVal e As System.Timers.ElapsedEventArgs) Handles mTmrScale.Elapsed
    If Me.InvokeRequired Then
      pgbScale.Invoke(mUpdateBar)
    Else
      UpdateBarExe()
    End If
  End Sub

  ''' <summary>
  ''' Enables or disables the main buttons together. On enable, the structure button follows
  ''' CheckIfDFW; any exception there leaves it disabled rather than propagating.
  ''' </summary>
  Private Sub EnableButton(ByVal Value As Boolean)
    cmdCancel.Enabled = Value
    cmdOk.Enabled = Value
    CMDGet.Enabled = Value
    cmdConsole.Enabled = Value
    btnOffLine.Enabled = Value
    If Value Then
      Try
        CheckIfDFW()
      Catch ex As Exception
        cmdStructure.Enabled = False
      End Try
    Else
      cmdStructure.Enabled = False
    End If
  End Sub

  ''' <summary>
  ''' Returns the position of the first combo item whose codepage equals the argument, or 0 when
  ''' none matches.
  ''' </summary>
  Private Function AlphabetIndex(ByVal codepage As Integer) As Integer
    For n As Integer = 0 To cboInsertionLanguage.Items.Count - 1
      If DirectCast(cboInsertionLanguage.Items(n), LangCode).codepage = codepage Then
        Return n
      End If
    Next
    Return 0
  End Function

  ''' <summary>
  ''' Reads a version and structure into Tscale. In offline mode the data comes from the selected
  ''' XML file. Online, the instrument is queried: version, serial number, capability probes and
  ''' structure when creating, or version and new structure when updating. Both paths compare the
  ''' new version with the original. They ask before changing language or archive structure, apply
  ''' the update and then enable OK only if the result was accepted. Buttons, the communication flag
  ''' and the cursor are restored on every exit path.
  ''' </summary>
  Private Sub ManageGet()
    If mOffLine Then
      ' A repeated read while creating discards the record saved by the previous read, so the new
      ' structure does not mix with the old one.
      If mOriginalModel = "" AndAlso mRead Then
        Tscale.Delete()
        Tscale.ID = 0
        Tscale.ArchivesStructure.Items.Clear()
      End If
      ' The selected version item carries the folder and file name of the chosen setup file.
      Dim cscale_bug As CSCALE_BUG = DirectCast(cboOffVersion.SelectedItem, CSCALE_BUG)
      Dim xml_file As String = cscale_bug.FilePath & cscale_bug.FileXml
      If xml_file <> "" Then
        Try
          Dim ver As String = Tscale.Version.Version
          Dim model As CModel = DirectCast(cboOffModel.SelectedItem, CModel)
          ' The update flag is True when editing. GetXMLVersion then compiles the archives into
          ' NewArchivesStructure and leaves the current structure untouched until the comparison
          ' below.
          If GetXMLVersion(xml_file, cboOffLanguage.Text, (mOriginalModel <> ""), model.Prefix) Then
            Dim conf As Boolean = True
            Dim ver_ram As String = ""
            Dim lang_ram As String = ""
            ' Characters 4 to 17 of the version string are compared as a block and characters
            ' 18-19 as the language code. Characters 4-5 of the 14-character slice are masked with
            ' "--", so two versions that differ only there count as equal. For example,
            ' "12345678901234" becomes "1234--78901234".
            If mOriginalVersion IsNot Nothing Then
              ver_ram = mOriginalVersion.Version.Substring(4, 14)
              lang_ram = mOriginalVersion.Version.Substring(18, 2)
            End If
            Dim ver_rom As String = Tscale.Version.Version.Substring(4, 14)
            Dim lang_rom As String = Tscale.Version.Version.Substring(18, 2)
            If ver_ram.Length >= 6 Then
              Mid(ver_ram, 5, 2) = "--"
            End If
            Mid(ver_rom, 5, 2) = "--"
            ' A different version when editing leads into the archive update path. A blank ver_ram
            ' means the scale is being created, which skips straight to the messages below.
            If ver_ram <> "" AndAlso ver_ram <> ver_rom Then
              Dim continua = True
              If lang_ram <> lang_rom Then
                If MessageBox.Show(FMain.Dictionary.GetText("TXT_DIFFERENT_LANGUAGES_WARNING", DTXT_DIFFERENT_LANGUAGES_WARNING), Product.ProductName, MessageBoxButtons.YesNo, MessageBoxIcon.Question) = DialogResult.No Then
                  continua = False
                  conf = False
                End If
              End If
              If continua Then
                ' Existing archives with a different structure need confirmation. If the archive
                ' names differ, LinkArchives maps old to new and returns Nothing when the user
                ' gives up. CheckArcFieldsForUpdate must then approve the mapping before
                ' UpdateStructure rewrites them.
                If Tscale.Databases.Count > 0 Then
                  If Not Tscale.SameStructure Then
                    If MessageBox.Show(FMain.Dictionary.GetText("TXT_DBCHANGE_ALERT", DTXT_DBCHANGE_ALERT), Product.ProductName, MessageBoxButtons.YesNo, MessageBoxIcon.Question) = DialogResult.Yes Then
                      Dim nidx As Integer() = Nothing
                      If Tscale.DifferentArchiveNames Then
                        Application.DoEvents()
                        nidx = Tscale.LinkArchives()
                        If nidx Is Nothing Then
                          conf = False
                          continua = False
                        End If
                      End If
                      If continua Then
                        If Tscale.CheckArcFieldsForUpdate(nidx) Then
                          'aggiornamento solo degli archivi
                          txtVersion.Text = Tscale.ObfuscatedVersion
                          EnableButton(False)
                          grpOffLine.Enabled = False
                          pgbScale.Value = 0
                          pgbScale.Visible = True
                          AddHandler Tscale.OnProgress, AddressOf ProgressUpdate
                          Tscale.UpdateStructure(nidx)
                          RemoveHandler Tscale.OnProgress, AddressOf ProgressUpdate
                          pgbScale.Value = 100
                          Thread.Sleep(500)
                          pgbScale.Visible = False
                          ' The updated version becomes the new baseline. Cancel is then turned
                          ' off because the archives have already been rewritten in this session.
                          mOriginalVersion = New Version
                          mOriginalVersion.Version = Tscale.Version.Version
                          EnableButton(True)
                          grpOffLine.Enabled = True
                          cmdCancel.Enabled = False
                        Else
                          conf = False
                        End If
                      End If
                    Else
                      conf = False
                    End If
                  Else
                    'same db structure but new alphabet
                    txtVersion.Text = Tscale.ObfuscatedVersion
                  End If
                Else
                  ' No archives exist yet, so the structure is applied directly with no mapping.
                  Tscale.UpdateStructure(Nothing)
                  txtVersion.Text = Tscale.ObfuscatedVersion
                End If
              End If
            Else
              'stessa versione ( lang diversa?)
              txtVersion.Text = Tscale.ObfuscatedVersion
              ' Same version and language block: field enabling is refreshed, and if only the
              ' language changed, the user may translate the archives to it.
              If ver_ram <> "" Then
                If Tscale.UpdateArchivesFieldEnable Then
                  mOriginalVersion = New Version
                  mOriginalVersion.Version = Tscale.Version.Version
                  EnableButton(True)
                  cmdCancel.Enabled = False
                End If
                If lang_ram <> lang_rom Then
                  If MessageBox.Show(FMain.Dictionary.GetText("TXT_CHANGE_DB_LANGUAGE", DTXT_CHANGE_DB_LANGUAGE), Product.ProductName, MessageBoxButtons.YesNo, MessageBoxIcon.Question) = DialogResult.Yes Then
                    Tscale.UpdateArchivesLanguage()
                    mOriginalVersion = New Version
                    mOriginalVersion.Version = Tscale.Version.Version
                    EnableButton(True)
                    cmdCancel.Enabled = False
                  End If
                End If
              End If
            End If

            ' A language change compares the codepage needed by the new language with the codepage
            ' of the selected printer. If they differ, the user is told to pick another printer;
            ' otherwise a plain confirmation is shown.
            If conf Then
              If lang_rom <> lang_ram Then
                'aggiorna alfabeto
                Dim newcp As Integer = Tscale.GetLanguageCodePage
                Dim pr As Printer = New Printer(DirectCast(cboInsertionLanguage.SelectedItem, Printer.GenericPrinter).Name)
                Dim curcp As Integer = pr.CodePage
                If newcp <> curcp Then
                  Dim msg As String = String.Format(FMain.Dictionary.GetText("TXT_RX_VERSION_ASK_CHANGE_ALPHABET", DTXT_RX_VERSION_ASK_CHANGE_ALPHABET), Tscale.ObfuscatedVersion)
                  MessageBox.Show(Me, msg, FMain.Dictionary.GetText("TXT_READ_VERSION", DTXT_READ_VERSION), MessageBoxButtons.OK, MessageBoxIcon.Information)
                Else
                  MessageBox.Show(Me, FMain.Dictionary.GetText("TXT_RX_VERSION", DTXT_RX_VERSION) & " '" & Tscale.ObfuscatedVersion & "'!", FMain.Dictionary.GetText("TXT_READ_VERSION", DTXT_READ_VERSION), MessageBoxButtons.OK, MessageBoxIcon.Information)
                End If
              Else
                MessageBox.Show(Me, FMain.Dictionary.GetText("TXT_RX_VERSION", DTXT_RX_VERSION) & " '" & Tscale.ObfuscatedVersion & "'!", FMain.Dictionary.GetText("TXT_READ_VERSION", DTXT_READ_VERSION), MessageBoxButtons.OK, MessageBoxIcon.Information)
              End If
              cmdOk.Enabled = True
            Else
              cmdOk.Enabled = False
            End If
          End If
        Catch ex As Exception
          MessageBox.Show(FMain.Dictionary.GetText("TXT_READ_FILE_ERROR", DTXT_READ_FILE_ERROR), Product.ProductName, MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
      End If
      mRead = True
      Return
    End If

    ' Online path. The shared port is used if there is one; otherwise a port is built from
    ' Port.xml. bCreated and bIsOpen record the starting state so the port is closed only when
    ' this method created it or found it closed.
    SetCursor(Cursors.WaitCursor)
    Dim oSP As SerialPort = FMain.CommunicationPort
    Dim bIsOpen As Boolean = False
    Dim bCreated As Boolean = False
    If oSP Is Nothing Then
      Dim port As Rs232 = Rs232.DeSerializePort("Port.xml")
      oSP = New SerialPort(port)
      bCreated = True
    Else
      bIsOpen = oSP.IsOpen
    End If
    Dim oVersion As Version
    Dim bOkVersion As Boolean
    Dim bOkArchive As Boolean = True
    Dim TypeArch As String = "0"
    Dim TypeHead As String = "0"
    Dim TypePrint As String = "0"
    Dim TypeSetup As String = "0"
    Dim bOkStruc As Boolean
    Dim bOkSetup As Boolean
    ' Cancel and OK states are saved before EnableButton disables everything, then restored at the
    ' end.
    Dim bEnabled As Boolean = cmdCancel.Enabled
    Dim bOkEnabled As Boolean = cmdOk.Enabled
    EnableButton(False)

    MMain.CommunicationFlag = True
    Dim n As Integer = 0
    ' Tries to read the version up to three times, stopping at the first success.
    Do
      oVersion = New Version
      bOkVersion = oVersion.Read(oSP)
      n += 1
    Loop While (Not bOkVersion AndAlso n < 3)


    If bOkVersion Then
      ' Updating a scale with a different firmware model is refused, and every temporary change is
      ' undone before returning.
      If mOriginalModel <> "" AndAlso mOriginalModel <> oVersion.Firmware_Name Then
        MessageBox.Show(FMain.Dictionary.GetText("TXT_DIFFERENT_MODELS", DTXT_DIFFERENT_MODELS), Product.ProductName, MessageBoxButtons.OK, MessageBoxIcon.Error)
        If bCreated OrElse Not bIsOpen Then
          oSP.Close()
        End If
        EnableButton(True)
        cmdOk.Enabled = bOkEnabled
        cmdCancel.Enabled = bEnabled
        MMain.CommunicationFlag = False
        SetCursor(Cursors.Default)
        Exit Sub
      End If
      If mOriginalModel = "" AndAlso mRead Then
        Tscale.Delete()
        Tscale.ID = 0
        Tscale.ArchivesStructure.Items.Clear()
      End If
      ' Creating a scale: the version read is adopted, then each capability is probed in turn
      ' while the bar advances in steps of 10.
      If mOriginalModel = "" Then
        'Create Scale
        Tscale.Version.Version = oVersion.Version
        txtVersion.Text = Tscale.ObfuscatedVersion

        'Generatzione struttura
        pgbScale.Value = 0
        pgbScale.Visible = True
        oVersion.COM_Data = "0000"

        'LETTURA SERIAL NUMBER
        Dim sn As String = ReadSerialNumber(oSP)
        If sn <> "" Then
          txtSerialNumber.Text = sn
        End If

        'LETTURA TESTATE
        If HasHeadings(oSP) Then TypeHead = "1"
        pgbScale.Value = 10

        'LETTURA SETUP
        If HasSetup(oSP) Then TypeSetup = "1"
        pgbScale.Value = 20

        'LETTURA PRINT FORMAT
        If HasPrint(oSP) Then
          TypePrint = "1"
        ElseIf HasMotorolaSupport(oSP) Then
          TypePrint = "1"
        End If
        pgbScale.Value = 30

        'LETTURA ARCHIVI
        If HasArchive(oSP) Then
          TypeArch = "1"
        Else
          bOkArchive = False
        End If
        pgbScale.Value = 40

        ' Builds the four capability flags in the order archive, print, setup, headings. For
        ' example, archives yes, print no, setup yes, headings yes gives "1011".
        oVersion.COM_Data = TypeArch & TypePrint & TypeSetup & TypeHead
        Tscale.Version.COM_Data = TypeArch & TypePrint & TypeSetup & TypeHead

        ' The structure can only be read once the scale is stored, so SaveForArcs runs first. If
        ' no ID results, the read is skipped and counted as successful.
        If bOkArchive AndAlso Tscale.ArchivesStructure.Items.Count = 0 Then

          SaveForArcs()
          If Tscale.ID > 0 Then
            mTmrScale.Enabled = True
            bOkStruc = ReadStructure(oVersion.Language, oSP, False, True)
            mTmrScale.Enabled = False
          Else
            bOkStruc = True
          End If
        Else
          bOkStruc = True
        End If


        pgbScale.Value = 100
        Thread.Sleep(500)
        ' Creates the default setup kept in mSetup for SaveData, and pre-selects the printer
        ' matching the scale's language when one is described.
        mSetup = New Setup(Tscale)
        mSetup.Name = "Setup #1"
        pgbScale.Visible = False
        'carica la lingua della scala
        Dim oLanguage As String = Tscale.GetLanguageDescription
        If oLanguage <> "" Then cboInsertionLanguage.Text = oLanguage
        txtSN.Focus()
        ' A failed structure read reports that none is available, but only when the instrument has
        ' archives. A firmware name longer than 8 characters gets its own message.
        If Not bOkStruc Then
          If bOkArchive Then MessageBox.Show(Me, FMain.Dictionary.GetText("TXT_NO_DB_STRUCTURE", DTXT_NO_DB_STRUCTURE), FMain.Dictionary.GetText("TXT_RX_DB_STRUCTURE", DTXT_RX_DB_STRUCTURE), MessageBoxButtons.OK, MessageBoxIcon.Information)
        ElseIf oVersion.Firmware_Name.Length > 8 Then
          MessageBox.Show(Me, FMain.Dictionary.GetText("TXT_FW_NAME_ERROR", DTXT_FW_NAME_ERROR), FMain.Dictionary.GetText("TXT_READ_VERSION", DTXT_READ_VERSION), MessageBoxButtons.OK, MessageBoxIcon.Information)
          bOkStruc = False
        Else
          MessageBox.Show(Me, FMain.Dictionary.GetText("TXT_RX_VERSION", DTXT_RX_VERSION) & " '" & Tscale.ObfuscatedVersion & "'!", FMain.Dictionary.GetText("TXT_READ_VERSION", DTXT_READ_VERSION), MessageBoxButtons.OK, MessageBoxIcon.Information)
        End If

      Else
        Dim bOkMsg As Boolean = True
        ' Update branch. The stored capability flags are saved here and restored at the end, so
        ' updating keeps the COM_Data the scale already had.
        Dim tmp As String = Tscale.Version.COM_Data
        Dim tmp_verstr As String = mOriginalVersion.Version.Substring(4, 14)
        Dim new_verstr As String = oVersion.Version.Substring(4, 14)
        Dim tmp_lang As String = mOriginalVersion.Version.Substring(18, 2)
        Dim new_lang As String = oVersion.Version.Substring(18, 2)
        Mid(tmp_verstr, 5, 2) = "--"
        Mid(new_verstr, 5, 2) = "--"
        ' With existing archives, the instrument's structure is read into NewArchivesStructure. It
        ' is then compared with the current structure, following the same confirm, link and update
        ' steps as the offline path.
        If Tscale.ArchivesStructure.Items.Count > 0 Then
          'Aggiornamento struttura
          pgbScale.Value = 0
          pgbScale.Visible = True
          mTmrScale.Enabled = True
          bOkStruc = ReadStructure(oVersion.Language, oSP, True, True)
          mTmrScale.Enabled = False
          pgbScale.Value = 100
          Thread.Sleep(500)
          pgbScale.Visible = False

          If bOkStruc Then
            Dim contin As Boolean = True
            If tmp_lang <> new_lang Then
              If MessageBox.Show(FMain.Dictionary.GetText("TXT_DIFFERENT_LANGUAGES_WARNING", DTXT_DIFFERENT_LANGUAGES_WARNING), Product.ProductName, MessageBoxButtons.YesNo, MessageBoxIcon.Question) = DialogResult.No Then
                contin = False
                bOkMsg = False
              End If
            End If
            If contin Then
              If Tscale.Databases.Count > 0 Then
                If Not Tscale.SameStructure Then
                  If MessageBox.Show(FMain.Dictionary.GetText("TXT_DBCHANGE_ALERT", DTXT_DBCHANGE_ALERT), Product.ProductName, MessageBoxButtons.YesNo, MessageBoxIcon.Question) = DialogResult.Yes Then
                    'nuova struttura e/o linguaggio
                    Application.DoEvents()

                    Dim nidx As Integer() = Nothing
                    'aggiorna struttura e valori archivi
                    If Tscale.DifferentArchiveNames Then
                      Application.DoEvents()
                      nidx = Tscale.LinkArchives()
                      If nidx Is Nothing Then
                        bOkMsg = False
                        contin = False
                      End If
                    End If
                    If contin Then
                      If Tscale.CheckArcFieldsForUpdate(nidx) Then
                        'aggiornamento solo degli archivi
                        Tscale.Version.Version = oVersion.Version
                        txtVersion.Text = Tscale.ObfuscatedVersion
                        EnableButton(False)
                        pgbScale.Value = 0
                        pgbScale.Visible = True
                        AddHandler Tscale.OnProgress, AddressOf ProgressUpdate
                        Tscale.UpdateStructure(nidx)
                        RemoveHandler Tscale.OnProgress, AddressOf ProgressUpdate
                        pgbScale.Value = 100
                        Thread.Sleep(500)
                        pgbScale.Visible = False
                        ' Clearing bEnabled keeps Cancel disabled when the buttons are restored at
                        ' the end, because the archives have already been changed.
                        bEnabled = False
                        mOriginalVersion = New Version
                        mOriginalVersion.Version = Tscale.Version.Version
                        EnableButton(True)
                        cmdCancel.Enabled = False
                      Else
                        bOkMsg = False
                      End If
                    End If


                  Else
                    bOkMsg = False
                  End If
                Else
                  'nuovo alfabeto
                  Tscale.Version.Version = oVersion.Version
                  ' Same archive structure, so only the version (for example a new alphabet) is
                  ' adopted.
                  txtVersion.Text = Tscale.ObfuscatedVersion
                End If
              Else
                'primo passaggio della struttura
                Tscale.UpdateStructure(Nothing)
                ' The scale had no archive databases yet, so the new structure is applied
                ' directly.
                Tscale.Version.Version = oVersion.Version
                txtVersion.Text = Tscale.ObfuscatedVersion
              End If
            End If
          End If
        Else
          ' The scale has no archive structure at all, so the new version is adopted without
          ' reading one.
          Tscale.Version.Version = oVersion.Version
          txtVersion.Text = Tscale.ObfuscatedVersion
        End If
        If bOkMsg Then
          MessageBox.Show(Me, FMain.Dictionary.GetText("TXT_RX_VERSION", DTXT_RX_VERSION) & " '" & Tscale.ObfuscatedVersion & "'!", FMain.Dictionary.GetText("TXT_READ_VERSION", DTXT_READ_VERSION), MessageBoxButtons.OK, MessageBoxIcon.Information)
          cmdOk.Enabled = True
        Else
          cmdOk.Enabled = False
        End If
        Tscale.Version.COM_Data = tmp
      End If
    Else
      MessageBox.Show(Me, FMain.Dictionary.GetText("TXT_PRN_CONFAILED", DTXT_PRN_CONFAILED), FMain.Dictionary.GetText("TXT_COMMUNICATION_ERROR", DTXT_COMMUNICATION_ERROR), MessageBoxButtons.OK, MessageBoxIcon.Error)
    End If
    ' Marks that a read has happened, so a later create-mode read discards this record first.
    mRead = True

    If bCreated OrElse Not bIsOpen Then
      oSP.Close()
    End If

    ' EnableButton(True) would turn OK on unconditionally, so its state from the read is kept and
    ' put back.
    Dim EnableOk As Boolean = cmdOk.Enabled
    EnableButton(True)
    cmdOk.Enabled = EnableOk
    MMain.CommunicationFlag = False
    cmdCancel.Enabled = bEnabled
    SetCursor(Cursors.Default)
  End Sub

  ''' <summary>
  ''' Runs the read and then refreshes the help label.
  ''' </summary>
  Private Sub CMDGet_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles CMDGet.Click
    ManageGet()
    lblOffLineHelp.Text = GetOffLineHelpText()
  End Sub

  ''' <summary>
  ''' Shows an XML file picker that starts in the Setups folder; it returns the chosen path, or an
  ''' empty string if cancelled.
  ''' </summary>
  Private Function openXML() As String
    Dim fd As New OpenFileDialog
    fd.Filter = FMain.Dictionary.GetText("TXT_XML_FILES", DTXT_XML_FILES) & " (*.xml)|*.xml"
    fd.Title = FMain.Dictionary.GetText("TXT_VALID_XML", DTXT_VALID_XML)

    fd.InitialDirectory = Application.StartupPath & "\Setups"
    If fd.ShowDialog() = DialogResult.OK Then
      Return fd.FileName
    End If
    Return ""
  End Function

  ''' <summary>
  ''' The structure button is disabled when the hardware version is "02". Otherwise it is enabled
  ''' only when an archive structure exists.
  ''' </summary>
  Private Sub CheckIfDFW()
    If Tscale.Version.Hardware_Version = "02" Then
      'device
      cmdStructure.Enabled = False
    Else
      cmdStructure.Enabled = Tscale.ArchivesStructure.Items.Count > 0
    End If
  End Sub

  ''' <summary>
  ''' Starts WeighConsole.exe from the application folder; the dialog does not wait for it.
  ''' </summary>
  Private Sub cmdConsole_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdConsole.Click
    Process.Start(IO.Path.Combine(Application.StartupPath, "WeighConsole.exe"))
  End Sub

#End Region

  ''' <summary>
  ''' Copies the text fields into Tscale and stores the selected printer's name and codepage as the
  ''' scale language; with no selection the codepage is set to 0. It then saves the scale and marks
  ''' the dialog's result as saved. The default setup is saved only when a new scale was created.
  ''' </summary>
  Public Sub SaveData()
    Tscale.SN = txtSN.Text
    Tscale.SerialNumber = txtSerialNumber.Text
    Tscale.Notes = txtNotes.Text
    If cboInsertionLanguage.SelectedIndex >= 0 Then
      Dim lang As New Printer(DirectCast(cboInsertionLanguage.SelectedItem, Printer.GenericPrinter).Name)
      Tscale.Language = lang.Name
      Tscale.CodePage = lang.CodePage
    Else
      Tscale.CodePage = 0
    End If
    bFlag = True
    Tscale.Save(Nothing, True)
    If mOriginalModel = "" AndAlso mSetup IsNot Nothing Then
      mSetup.Save()
    End If
  End Sub

  ''' <summary>
  ''' Saves the scale early so it gets an ID before archive structures are read or compiled. The
  ''' flag tells OnAccepted to delete it if the user later discards.
  ''' </summary>
  Private Sub SaveForArcs()
    m_SavedForArcs = True
    Tscale.SN = txtSN.Text
    Tscale.SerialNumber = txtSerialNumber.Text
    Tscale.Notes = txtNotes.Text
    Tscale.Save(Nothing, True)
  End Sub

  ''' <summary>
  ''' OK saves, but only when a description exists; an empty description falls back to the serial
  ''' number. Any other accept route asks to save only when OK is enabled, meaning there are
  ''' changes. Yes saves, Cancel keeps the form open, and No discards. Discarding deletes an
  ''' early-saved new scale, or when editing restores the original version and reloads the linked
  ''' port from a fresh copy of the stored scale.
  ''' </summary>
  Protected Overrides Sub OnAccepted(ByVal sender As Object, ByVal e As Dallaza.FormSimpleDialog.SimpleDialogEventArgs)
    If sender Is cmdOk Then
      If txtSN.Text = "" AndAlso txtSerialNumber.Text <> "" Then txtSN.Text = txtSerialNumber.Text
      If txtSN.Text = "" Then
        MessageBox.Show(String.Format(FMain.Dictionary.GetText("TXT_INSERT_SN", DTXT_INSERT_SN), lblDescription.Text), Product.ProductName, MessageBoxButtons.OK, MessageBoxIcon.Error)
        e.Cancel = True
      Else
        SaveData()
        mCloseEnabled = True
      End If
    Else
      If cmdOk.Enabled Then
        Dim ris = MsgBox(FMain.Dictionary.GetText("TXT_SU_ASK_SAVE", DTXT_SU_ASK_SAVE), MsgBoxStyle.YesNoCancel, Product.ProductName)
        If ris = MsgBoxResult.Yes Then
          If txtSN.Text = "" AndAlso txtSerialNumber.Text <> "" Then txtSN.Text = txtSerialNumber.Text
          If txtSN.Text = "" Then
            MessageBox.Show(String.Format(FMain.Dictionary.GetText("TXT_INSERT_SN", DTXT_INSERT_SN), lblDescription.Text), Product.ProductName, MessageBoxButtons.OK, MessageBoxIcon.Error)
            e.Cancel = True
          Else
            SaveData()
            mCloseEnabled = True
          End If
        Else
          If ris = MsgBoxResult.Cancel Then
            e.Cancel = True
          Else
            mCloseEnabled = True
            If Not m_Edit AndAlso m_SavedForArcs Then
              Tscale.Delete()
            ElseIf mOriginalModel <> "" Then
              Tscale.Version = New Version
              Tscale.Version.Version = mOriginalVersion.Version
              ' The stored record decides the linked port. No stored port clears it, a missing
              ' local port takes the stored one, and otherwise the local port reloads the stored
              ' settings.
              Dim sc As New Scale(Tscale.ID, Nothing)
              If sc.LinkedPort Is Nothing Then
                Tscale.LinkedPort = Nothing
              ElseIf Tscale.LinkedPort Is Nothing Then
                Tscale.LinkedPort = sc.LinkedPort
              Else
                Tscale.LinkedPort.ReloadProperties(sc.LinkedPort.SerializeToXml, True)
              End If
            End If

          End If
        End If
      Else
        mCloseEnabled = True
      End If
    End If
  End Sub

  ''' <summary>
  ''' Edits count as changes only once a version exists, so a new scale cannot be saved before a
  ''' read.
  ''' </summary>
  Private Sub txtSN_TextChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles txtSN.TextChanged
    If Tscale.Version.Version.Trim <> "" Then
      cmdOk.Enabled = True
    End If
  End Sub

  Private Sub txtVersion_TextChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles txtVersion.TextChanged
    If Tscale.Version.Version.Trim <> "" Then
      cmdOk.Enabled = True
    End If
  End Sub

  Private Sub txtNotes_TextChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles txtNotes.TextChanged
    If Tscale.Version.Version.Trim <> "" Then
      cmdOk.Enabled = True
    End If
  End Sub


  ''' <summary>
  ''' Re-reads the archive structure from the instrument into the existing structure. It always uses
  ''' a port built from Port.xml. It requires the first 18 version characters to match the stored
  ''' version, asks before continuing on a language mismatch, and asks before overwriting records.
  ''' </summary>
  Private Sub cmdStructure_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles cmdStructure.Click
    Dim n As Integer = 0
    Dim oSP As SerialPort
    Dim port As Rs232 = Rs232.DeSerializePort("Port.xml")
    oSP = New SerialPort(port)
    Dim bOkVersion As Boolean
    'LETTURA VERSIONE
    Dim Version As Version
    Dim FwName As String
    Do
      Version = New Version
      bOkVersion = Version.Read(oSP)
      n += 1
    Loop While (Not bOkVersion AndAlso n < 3)

    If Not bOkVersion Then
      MessageBox.Show(FMain.Dictionary.GetText("TXT_PRN_CONFAILED", DTXT_PRN_CONFAILED), Product.ProductName, MessageBoxButtons.OK, MessageBoxIcon.Error)
      oSP.Close()
      Exit Sub
    End If
    FwName = Tscale.Version.Version
    ' Characters 0 to 17 cover everything but the language code, so only a language difference is
    ' allowed past this check.
    If FwName.Substring(0, 18) <> Version.Version.Substring(0, 18) Then
      MessageBox.Show(FMain.Dictionary.GetText("TXT_PRN_NOVER_MATCH", DTXT_PRN_NOVER_MATCH), Product.ProductName, MessageBoxButtons.OK, MessageBoxIcon.Error)
      oSP.Close()
      Exit Sub
    End If
    If Tscale.Version.Language <> Version.Language Then
      If MessageBox.Show(FMain.Dictionary.GetText("TXT_DIFFERENT_LANGUAGES", DTXT_DIFFERENT_LANGUAGES), Product.ProductName, MessageBoxButtons.YesNo, MessageBoxIcon.Question) = DialogResult.No Then
        oSP.Close()
        Exit Sub
      End If
    End If

    If MessageBox.Show(Me, FMain.Dictionary.GetText("TXT_ASK_OVERWRITE", DTXT_ASK_OVERWRITE), FMain.Dictionary.GetText("TXT_READ_STRUCTUR", DTXT_READ_STRUCTUR), MessageBoxButtons.YesNo, MessageBoxIcon.Exclamation) = DialogResult.Yes Then
      SetCursor(Cursors.WaitCursor)
      Application.DoEvents()

      MMain.CommunicationFlag = True
      If ReadStructure(Version.Language, oSP) Then
        SetCursor(Cursors.Default)
        MessageBox.Show(Me, FMain.Dictionary.GetText("TXT_GOT_STRUCTURE", DTXT_GOT_STRUCTURE), FMain.Dictionary.GetText("TXT_READ_STRUCTUR", DTXT_READ_STRUCTUR), MessageBoxButtons.OK, MessageBoxIcon.Information)
        ' After a successful overwrite, Cancel is disabled because the structure has already been
        ' replaced.
        cmdCancel.Enabled = False

      Else
        SetCursor(Cursors.Default)
        MessageBox.Show(Me, FMain.Dictionary.GetText("TXT_DB_TIMEOUT", DTXT_DB_TIMEOUT), FMain.Dictionary.GetText("TXT_COMMUNICATION_ERROR", DTXT_COMMUNICATION_ERROR), MessageBoxButtons.OK, MessageBoxIcon.Error)
      End If
      MMain.CommunicationFlag = False
    End If
    oSP.Close()

  End Sub

  ''' <summary>
  ''' With newstructure set, the structure is read into a fresh NewArchivesStructure tied to the
  ''' scale's ID, leaving the current one for comparison. Otherwise it overwrites the current
  ''' structure. It re-enables every button on return, so callers restore their own OK and Cancel
  ''' states afterwards.
  ''' </summary>
  Private Function ReadStructure(ByVal langid As String, ByVal oSP As SerialPort, Optional ByVal newstructure As Boolean = False, Optional ByVal doevents As Boolean = False) As Boolean
    Dim oflag As Boolean
    EnableButton(False)
    If newstructure Then
      Tscale.NewArchivesStructure = New ArchivesStructure
      Tscale.NewArchivesStructure.IDScale = Tscale.ID
      oflag = Tscale.NewArchivesStructure.Read(oSP, langid, True, doevents)
    Else
      oflag = Tscale.ArchivesStructure.Read(oSP, langid, False, doevents)
    End If

    EnableButton(True)
    Return oflag
  End Function

  ''' <summary>
  ''' Reads the XML setup file and sets Tscale's version, language and capability flags from the
  ''' VERSION ENV node. It compiles the ARCHIVE ENV node into a structure. The VERSION node must
  ''' come before the ARCHIVE node, or the RELF attribute injected into ARCS carries the old
  ''' version. It returns True only when a version was accepted, and shows an error otherwise,
  ''' except when the language choice is cancelled.
  ''' </summary>
  Private Function GetXMLVersion(ByVal xmlfile As String, Optional ByVal lang As String = "", Optional ByVal update As Boolean = False, Optional ByVal model As String = "") As Boolean
    Dim bOkVer As Boolean = False
    Dim doc As New XmlDocument
    ' With no resolver, external DTDs and entities referenced by the file are not fetched.
    doc.XmlResolver = Nothing
    doc.Load(xmlfile)
    ' The ENV nodes are taken from the last child of the document's last node, so the file layout
    ' must put them there.
    Dim node As XmlNode = doc.LastChild.LastChild
    For nc As Integer = 0 To node.ChildNodes.Count - 1
      Dim child As XmlNode = node.ChildNodes.Item(nc)
      If child.Name.ToUpper(CultureInfo.InvariantCulture) = "ENV" AndAlso child.Attributes("name").Value.ToUpper(CultureInfo.InvariantCulture) = "VERSION" Then
        ' SALVARE versione e lingue
        Dim ver As String = ""
        Dim archive As String = "0"
        Dim printfan As String = "0"
        Dim setupfan As String = "0"
        Dim headfan As String = "0"
        Dim languages As String = ""
        For Each grandson As XmlNode In child.ChildNodes
          If grandson.Name.ToUpper(CultureInfo.InvariantCulture) = "RELF" Then
            ver = grandson.InnerText
            ' A RELF version is kept only if characters 10 to 17, trimmed, equal the model prefix.
            ' Otherwise an LRELF node can still supply it, provided its own model field matches.
            If model <> "" Then
              If ver.Substring(10, 8).Trim <> model Then
                ver = ""
              End If
            End If
          ElseIf grandson.Name.ToUpper(CultureInfo.InvariantCulture) = "LRELF" Then
            If ver = "" Then
              Dim ver_t As String = grandson.InnerText
              If ver_t.Substring(10, 8).Trim = model.Trim Then
                ver = ver_t
              End If
            End If
          ElseIf grandson.Name.ToUpper(CultureInfo.InvariantCulture) = "LANGUAGES" Then
            languages = grandson.InnerText
          ElseIf grandson.Name.ToUpper(CultureInfo.InvariantCulture) = "ARCHIVE" Then
            archive = CStr(IIf(grandson.InnerText.ToUpper(CultureInfo.InvariantCulture) = "Y", "1", "0"))
          ElseIf grandson.Name.ToUpper(CultureInfo.InvariantCulture) = "PRINT" Then
            printfan = CStr(IIf(grandson.InnerText.ToUpper(CultureInfo.InvariantCulture) = "Y", "1", "0"))
          ElseIf grandson.Name.ToUpper(CultureInfo.InvariantCulture) = "SETUP" Then
            setupfan = CStr(IIf(grandson.InnerText.ToUpper(CultureInfo.InvariantCulture) = "Y", "1", "0"))
          ElseIf grandson.Name.ToUpper(CultureInfo.InvariantCulture) = "HEAD" Then
            ' CONTROLLO SCALA
            If grandson.Attributes("scale") IsNot Nothing Then
              ' A scale attribute limits the heading flag to the listed models, split on commas;
              ' without the attribute the flag applies to every model.
              Dim nmodel As Integer = Array.IndexOf(grandson.Attributes("scale").Value.Split(New Char() {","c}, StringSplitOptions.RemoveEmptyEntries), model)
              If nmodel >= 0 Then
                headfan = CStr(IIf(grandson.InnerText.ToUpper(CultureInfo.InvariantCulture) = "Y", "1", "0"))
              End If
            Else
              headfan = CStr(IIf(grandson.InnerText.ToUpper(CultureInfo.InvariantCulture) = "Y", "1", "0"))
            End If
          End If
        Next
        If ver <> "" Then
          If languages <> "" Then
            Dim rlang As String() = languages.Split(New String() {","}, StringSplitOptions.RemoveEmptyEntries)
            If rlang Is Nothing Then
              ver = ver.Substring(0, 18) & "UK" & ver.Substring(20)
            Else
              ' Several languages: their IDs are turned into names through Languages.ini for the
              ' selection dialog, unless the caller already gave one. If the file is missing, the
              ' raw IDs are offered and the choice is looked up by ID rather than by name. An
              ' empty choice returns False.
              If rlang.Length > 1 Then
                Dim rlangtext As String() = Nothing
                Dim nl As Integer = 0
                Dim filelang As String = Application.StartupPath & "\Language\Languages.ini"
                If File.Exists(filelang) Then
                  For Each lng As String In rlang
                    Dim li As Dallaza.Dictionary.Dictionary.SLanguage = Dallaza.Dictionary.Dictionary.LanguageInfoFromID(filelang, lng)
                    ReDim Preserve rlangtext(nl)
                    rlangtext(nl) = If(li Is Nothing, lng, li.LanguageName)
                    nl += 1
                  Next
                End If

                Dim deflang As Boolean = False
                If rlangtext Is Nothing Then
                  rlangtext = rlang
                  deflang = True
                End If
                Dim titolo As String = FMain.Dictionary.GetText("TXT_LANGUAGE_SELECTION", DTXT_LANGUAGE_SELECTION)
                Dim descr As String = FMain.Dictionary.GetText("TXT_SELECT_LANGUAGE", DTXT_SELECT_LANGUAGE)
                Dim lid As String
                If lang = "" Then
                  Dim f As New FSelect(FMain.Dictionary.Language, titolo, descr, rlangtext, FMain.Dictionary.Language)
                  lid = f.Selection
                Else
                  lid = lang
                  deflang = False
                End If
                If lid <> "" Then
                  Dim liv As Dallaza.Dictionary.Dictionary.SLanguage
                  If deflang Then
                    liv = Dallaza.Dictionary.Dictionary.LanguageInfoFromID(filelang, lid)
                  Else
                    liv = Dallaza.Dictionary.Dictionary.LanguageInfoFromName(filelang, lid)
                  End If
                  Dim id As String = liv.LanguageID
                  ' Splices the chosen two-character language ID into characters 18-19 of the
                  ' version string and keeps the rest.
                  ver = ver.Substring(0, 18) & id & ver.Substring(20)
                Else
                  Return False
                End If
              Else
                ver = ver.Substring(0, 18) & rlang(0) & ver.Substring(20)
              End If
            End If
          End If
          Tscale.Version.Version = ver
          ' Flags are concatenated in the same archive, print, setup, headings order used by the
          ' online probes.
          Tscale.Version.COM_Data = archive & printfan & setupfan & headfan
          bOkVer = True
        End If
      ElseIf child.Name.ToUpper(CultureInfo.InvariantCulture) = "ENV" AndAlso child.Attributes("name").Value.ToUpper(CultureInfo.InvariantCulture) = "ARCHIVE" Then
        ' Requires the ARCHIVE node to hold exactly one ARCS child. When not updating, the scale
        ' is saved first so the compiled structure has an ID to attach to.
        If child.ChildNodes.Count = 1 AndAlso child.ChildNodes(0).Name.ToUpper(CultureInfo.InvariantCulture) = "ARCS" Then
          If Not update Then SaveForArcs()
          ' Only a bare "<ARCS>" tag is rewritten, so an ARCS tag that already carries attributes
          ' is left unchanged.
          Dim archive As String = child.InnerXml.Replace("<ARCS>", "<ARCS RELF='" & Tscale.Version.Version & "'>")
          'SALVATAGGIO FILE TEMP
          Dim Unic As New UnicodeEncoding
          Dim structFile As String = Application.StartupPath & "\Structure.xml"
          If File.Exists(structFile) Then
            File.Delete(structFile)
          End If

          ' The archive XML is written to Structure.xml in the application folder as UTF-16,
          ' replacing any earlier copy, and then compiled from that file.
          Dim ost As New StreamWriter(structFile, False, Unic)

          'Prepariamo alla scrittura il file xml
          Dim doc1 As New XmlDocument With {.XmlResolver = Nothing, .InnerXml = archive}

          'Scriviamo col metodo save sullo stream ost il documento doc1
          doc1.Save(ost)
          ost.Close()
          ''lettura archivi e campi
          If update Then
            Tscale.NewArchivesStructure = New ArchivesStructure
            Tscale.NewArchivesStructure.IDScale = Tscale.ID
            Tscale.NewArchivesStructure.NewStructure = True
            Tscale.NewArchivesStructure.CompileStructure(structFile, True)
          Else
            Tscale.ArchivesStructure.NewStructure = False
            Tscale.ArchivesStructure.CompileStructure(structFile, True)
          End If
        End If
      End If
    Next
    If Not bOkVer Then
      MessageBox.Show(Me, FMain.Dictionary.GetText("TXT_FILE_ERROR", DTXT_FILE_ERROR), FMain.Dictionary.GetText("TXT_READ_VERSION", DTXT_READ_VERSION), MessageBoxButtons.OK, MessageBoxIcon.Error)
    End If
    Return bOkVer
  End Function

  ''' <summary>
  ''' Copies the first ARCHIVE ENV section of xmlfilein into xmlfileout, tagging ARCS with the
  ''' scale's version. It returns False when the input is missing, the old output cannot be deleted
  ''' or no ARCHIVE section exists.
  ''' </summary>
  Public Shared Function SaveXmlArchivesStructure(ByVal sc As Scale, ByVal xmlfilein As String, ByVal xmlfileout As String) As Boolean
    If File.Exists(xmlfilein) Then
      If File.Exists(xmlfileout) Then
        Try
          File.Delete(xmlfileout)
        Catch ex As Exception
          Return False
        End Try
      End If
      Dim bOkStruc As Boolean = False
      Dim doc As New XmlDocument
      doc.XmlResolver = Nothing
      doc.Load(xmlfilein)
      Dim node As XmlNode = doc.LastChild.LastChild
      For nc As Integer = 0 To node.ChildNodes.Count - 1
        Dim child As XmlNode = node.ChildNodes.Item(nc)
        If child.Name.ToUpper(CultureInfo.InvariantCulture) = "ENV" AndAlso child.Attributes("name").Value.ToUpper(CultureInfo.InvariantCulture) = "ARCHIVE" Then
          Dim archive As String = child.InnerXml.Replace("<ARCS>", "<ARCS RELF='" & sc.Version.Version & "'>")
          'SALVATAGGIO FILE TEMP
          Dim Unic As New UnicodeEncoding
          Dim ost As New StreamWriter(xmlfileout, False, Unic)
          Dim doc1 As New XmlDocument With {.XmlResolver = Nothing, .InnerXml = archive}
          doc1.Save(ost)
          ost.Close()
          bOkStruc = True
          Exit For
        End If
      Next
      Return bOkStruc
    Else
      Return False
    End If
  End Function

#Region "Load Language"
  ''' <summary>
  ''' Localizes every caption. CMDGet reads create or update depending on mOriginalModel, and the
  ''' help label is rebuilt from the current offline state.
  ''' </summary>
  Private Sub LoadLanguage()
    'Scale 
    MyBase.LoadLanguage(FMain.Dictionary.Language, False)
    lblSN.Text = FMain.Dictionary.GetText("TXT_SCALE_SN", DTXT_SCALE_SN)
    lblDescription.Text = FMain.Dictionary.GetText("TXT_SCALE_DESCRIPTION", DTXT_SCALE_DESCRIPTION)
    Text = FMain.Dictionary.GetText("TXT_SCALE_MANAGEMENT", DTXT_SCALE_MANAGEMENT)
    lblVersion.Text = FMain.Dictionary.GetText("TXT_SCALE_VERSION", DTXT_SCALE_VERSION)
    lblNotes.Text = FMain.Dictionary.GetText("TXT_DB_NOTES", DTXT_DB_NOTES)
    cmdConsole.Text = FMain.Dictionary.GetText("TXT_CONSOLE", DTXT_CONSOLE)
    cmdStructure.Text = FMain.Dictionary.GetText("TXT_READ_STRUCTUR", DTXT_READ_STRUCTUR)
    btnOffLine.Text = FMain.Dictionary.GetText("TXT_WORK_OFFLINE", DTXT_WORK_OFFLINE)
    lblOffModel.Text = FMain.Dictionary.GetText("TXT_OFF_MODEL", DTXT_OFF_MODEL)
    lblOffVersion.Text = FMain.Dictionary.GetText("TXT_OFF_SUPPORTED_VERSION", DTXT_OFF_SUPPORTED_VERSION)
    lblOffLanguage.Text = FMain.Dictionary.GetText("TXT_OFF_LANGUAGE", DTXT_OFF_LANGUAGE)

    lblInsertionLanguage.Text = FMain.Dictionary.GetText("TXT_INSERTION_LANGUAGE", DTXT_INSERTION_LANGUAGE)
    chkScaleCom.Text = FMain.Dictionary.GetText("TXT_SCALE_COM", DTXT_SCALE_COM)
    btnScaleComChange.Text = FMain.Dictionary.GetText("TXT_SCALE_COM_CHANGE", DTXT_SCALE_COM_CHANGE)
    btnScaleComSet.Text = FMain.Dictionary.GetText("TXT_SCALE_COM_SET", DTXT_SCALE_COM_SET)

    If mOriginalModel = "" Then
      CMDGet.Text = FMain.Dictionary.GetText("TXT_CREATE_VERSION", DTXT_CREATE_VERSION)
    Else
      CMDGet.Text = FMain.Dictionary.GetText("TXT_UPDATE_VERSION", DTXT_UPDATE_VERSION)
    End If
    lblInslangHelp.Text = FMain.Dictionary.GetText("TXT_INSLANG_HELP", DTXT_INSLANG_HELP)
    lblOffLineHelp.Text = GetOffLineHelpText()

  End Sub

  ''' <summary>
  ''' The help text describes what pressing btnOffLine would do: go offline when online, or back
  ''' online when offline, each worded for create or update. The button's current caption fills the
  ''' {0} placeholder, so the caption must be set before this runs.
  ''' </summary>
  Private Function GetOffLineHelpText() As String
    Dim sText As String = ""
    If Not mOffLine Then
      If mOriginalModel = "" Then
        sText = FMain.Dictionary.GetText("TXT_OFFLINE_CREATE_HELP", DTXT_OFFLINE_CREATE_HELP)
      Else
        sText = FMain.Dictionary.GetText("TXT_OFFLINE_MODIFY_HELP", DTXT_OFFLINE_MODIFY_HELP)
      End If
    Else
      If mOriginalModel = "" Then
        sText = FMain.Dictionary.GetText("TXT_ONLINE_CREATE_HELP", DTXT_ONLINE_CREATE_HELP)
      Else
        sText = FMain.Dictionary.GetText("TXT_ONLINE_MODIFY_HELP", DTXT_ONLINE_MODIFY_HELP)
      End If
    End If
    If sText <> "" Then
      sText = String.Format(sText, btnOffLine.Text)
    End If
    Return sText
  End Function

#End Region

  ''' <summary>
  ''' Entering offline mode with no models is undone right away by toggling again.
  ''' </summary>
  Private Sub btnOffLine_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnOffLine.Click
    SwitchOffLine()
    If mOffLine AndAlso cboOffModel.Items.Count = 0 Then
      SwitchOffLine()
    End If
    lblOffLineHelp.Text = GetOffLineHelpText()
  End Sub

  ''' <summary>
  ''' Flips between online and offline. Going offline loads the models once, or reselects the first
  ''' model, while combo events are muted. Going online clears the version and language lists and
  ''' deselects the model.
  ''' </summary>
  Private Sub SwitchOffLine()
    mOffLine = Not mOffLine
    cmdConsole.Enabled = Not mOffLine
    If mOffLine Then
      cmdStructure.Enabled = False
    Else
      Try
        CheckIfDFW()
      Catch ex As Exception
        cmdStructure.Enabled = False
      End Try
    End If

    If mOffLine Then
      mUpdatingComboBoxes = True
      If mModels Is Nothing Then
        LoadOffLine()
      Else
        cboOffModel.SelectedIndex = 0
        SetVersions()
      End If
      mUpdatingComboBoxes = False
      If cboOffModel.Items.Count > 0 Then
        btnOffLine.Text = FMain.Dictionary.GetText("TXT_WORK_ONLINE", DTXT_WORK_ONLINE)
        grpOffLine.Enabled = True
      End If
    Else
      btnOffLine.Text = FMain.Dictionary.GetText("TXT_WORK_OFFLINE", DTXT_WORK_OFFLINE)
      cboOffLanguage.Items.Clear()
      cboOffVersion.Items.Clear()
      cboOffModel.SelectedIndex = -1
      grpOffLine.Enabled = False
      CMDGet.Enabled = True
    End If
  End Sub

  ''' <summary>
  ''' For the selected model, scans Setups, Setups\prefix and, when LinkedTo is set, Setups\linked
  ''' for XML files. It groups their versions and lists the highest release of each version, then
  ''' fills the languages for the first entry. CMDGet is disabled when nothing is found.
  ''' </summary>
  Private Sub SetVersions()
    If mOffLine Then
      cboOffVersion.Items.Clear()
      Dim modello As String = mModels(cboOffModel.SelectedIndex).Prefix
      Dim linked As String = mModels(cboOffModel.SelectedIndex).LinkedTo
      Dim f As String
      Dim nf As Integer
      Dim mVersions As New CSCALE_VERSIONS
      Dim path As String
      Dim cond As Integer = 1
      If linked <> "" Then cond = 2
      For nf = 0 To cond
        If nf = 0 Then
          f = Dir(Application.StartupPath & "\Setups\*.xml", FileAttribute.Normal)
          path = Application.StartupPath & "\Setups\"
        ElseIf nf = 1 Then
          f = Dir(Application.StartupPath & "\Setups\" & modello & "\*.xml", FileAttribute.Normal)
          path = Application.StartupPath & "\Setups\" & modello & "\"
        Else
          f = Dir(Application.StartupPath & "\Setups\" & linked & "\*.xml", FileAttribute.Normal)
          path = Application.StartupPath & "\Setups\" & linked & "\"
        End If
        ' Dir() with no argument returns the next match for the last pattern given, so each folder
        ' is fully listed before the next pattern is set. Names are upper-cased before the prefix
        ' test.
        Do While f <> ""
          f = f.ToUpper(CultureInfo.InvariantCulture)
          If f.StartsWith(modello) OrElse f.StartsWith(linked) Then
            Dim descr As String = ""
            Dim ver As String
            Dim lang As String = ""
            Dim update As Boolean = False
            ver = ""
            descr = ""
            lang = ""
            update = False
            If ScaleModels.ReadVersionInfo(modello, path & f, f, descr, ver, lang, update) Then
              ' Only files that ReadVersionInfo marks as updates and that carry a 6-character
              ' version are grouped.
              If update AndAlso ver.Length = 6 Then
                mVersions.InsertVersion(ver, path, f)
              End If
            End If

          End If
          f = Dir()
        Loop
      Next
      If mVersions.Versions.Count > 0 Then
        cboOffVersion.Enabled = True
        For Each cscale As CSCALE_VERSION In mVersions.Versions
          cboOffVersion.Items.Add(cscale.MaxBugRelease)
        Next
      End If
      If cboOffVersion.Items.Count > 0 Then
        cboOffVersion.SelectedIndex = 0
        SetVersionLanguages()
        CMDGet.Enabled = True
      Else
        cboOffVersion.Enabled = False
        cboOffLanguage.Items.Clear()
        cboOffLanguage.Enabled = False
        CMDGet.Enabled = False
      End If
    End If
  End Sub

  Private Sub cboOffModel_SelectedIndexChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles cboOffModel.SelectedIndexChanged
    If mUpdatingComboBoxes Then Exit Sub
    SetVersions()
  End Sub

  ''' <summary>
  ''' Follows ROOT, then VERS, then the ENV whose first attribute is NAME=VERSION, then LANGUAGES,
  ''' skipping XML comments. It returns the non-empty, upper-cased, comma-separated codes. For
  ''' example, " it,,en " gives IT and EN. It returns Nothing on a load failure, a missing node, an
  ''' empty list or "XX".
  ''' </summary>
  Private Function ReadAvailableLanguages(ByVal filename As String) As String()
    Dim encod As Encoding = Encoding.Default
    Dim reader As New StreamReader(filename, encod)
    Dim lang() As String = Nothing
    Dim xmldoc As New XmlDocument
    xmldoc.XmlResolver = Nothing
    Try
      xmldoc.Load(reader)
    Catch ex As Exception
      Return Nothing
    Finally
      reader.Close()
    End Try
    If Not xmldoc.HasChildNodes Then Return Nothing
    Dim nodo As XmlNode = Nothing
    Dim trovato As Boolean = False
    For Each ch As XmlNode In xmldoc.ChildNodes
      If TypeOf ch Is XmlComment Then Continue For
      If ch.Name.ToUpper(CultureInfo.InvariantCulture) = "ROOT" Then
        nodo = ch
        trovato = True
        Exit For
      End If
    Next
    If trovato AndAlso nodo.HasChildNodes Then
      trovato = False
      For Each ch As XmlNode In nodo.ChildNodes
        If TypeOf ch Is XmlComment Then Continue For
        If ch.Name.ToUpper(CultureInfo.InvariantCulture) = "VERS" Then
          nodo = ch
          trovato = True
          Exit For
        End If
      Next
    Else
      Return Nothing
    End If
    If trovato AndAlso nodo.HasChildNodes Then
      trovato = False
      For Each ch As XmlNode In nodo.ChildNodes
        If TypeOf ch Is XmlComment Then Continue For
        If ch.Name.ToUpper(CultureInfo.InvariantCulture) = "ENV" AndAlso ch.Attributes.Count > 0 AndAlso ch.Attributes.Item(0).Name.ToUpper(CultureInfo.InvariantCulture) = "NAME" AndAlso ch.Attributes.Item(0).Value.ToUpper(CultureInfo.InvariantCulture) = "VERSION" Then
          nodo = ch
          trovato = True
          Exit For
        End If
      Next
    Else
      Return Nothing
    End If
    If trovato AndAlso nodo.HasChildNodes Then
      For Each ch As XmlNode In nodo.ChildNodes
        If TypeOf ch Is XmlComment Then Continue For
        If ch.Name.ToUpper(CultureInfo.InvariantCulture) = "LANGUAGES" Then
          Dim multi As String = ch.InnerText.Trim.ToUpper(CultureInfo.InvariantCulture)
          If multi = "" OrElse multi = "XX" Then
            Return Nothing
          Else
            Dim lingue As String() = multi.Split(","c)
            Dim nt As Integer
            Dim nl As Integer = 0
            For nt = 0 To lingue.Length - 1
              If lingue(nt) <> "" Then
                ReDim Preserve lang(nl)
                lang(nl) = lingue(nt)
                nl += 1
              End If
            Next
          End If
          Exit For
        End If
      Next
    End If
    Return lang
  End Function

  ''' <summary>
  ''' Fills the language combo for the selected setup file. A file tied to one language shows just
  ''' that language. A file marked "XX" lists every language from ReadAvailableLanguages, with names
  ''' from Languages.ini when available, and pre-selects the current UI language by name.
  ''' </summary>
  Private Sub SetVersionLanguages()
    If mOffLine Then
      cboOffLanguage.Items.Clear()
      Dim modello As String = mModels(cboOffModel.SelectedIndex).Prefix
      Dim vers As String = DirectCast(cboOffVersion.SelectedItem, CSCALE_BUG).FileXml
      Dim path As String = DirectCast(cboOffVersion.SelectedItem, CSCALE_BUG).FilePath
      Dim descr As String = ""
      If File.Exists(path & vers) Then
        Dim ver As String = ""
        Dim lang As String = ""
        Dim update As Boolean = False
        If ScaleModels.ReadVersionInfo(modello, path & vers, vers, ver, descr, lang, update) Then

          If lang <> "XX" Then
            cboOffLanguage.Enabled = True
            Dim fl As String = Application.StartupPath & "\Language\Languages.ini"
            If IO.File.Exists(fl) Then
              Dim li As Dallaza.Dictionary.Dictionary.SLanguage = Dallaza.Dictionary.Dictionary.LanguageInfoFromID(fl, lang)
              cboOffLanguage.Items.Add(If(li Is Nothing, lang, li.LanguageName))
            Else
              cboOffLanguage.Items.Add(lang)
            End If
            cboOffLanguage.SelectedIndex = 0
          Else
            Dim lang_s As String() = ReadAvailableLanguages(path & vers)
            If lang_s IsNot Nothing AndAlso lang_s.Length > 0 Then
              cboOffLanguage.Enabled = True
              Dim nl As Integer
              Dim lang_t As String() = Nothing
              Dim nlt As Integer = 0
              Dim filelang As String = Application.StartupPath & "\Language\Languages.ini"
              Dim arrtext As New ArrayList
              If File.Exists(filelang) Then
                For Each lng As String In lang_s
                  Dim li As Dallaza.Dictionary.Dictionary.SLanguage = Dallaza.Dictionary.Dictionary.LanguageInfoFromID(filelang, lng)
                  ReDim Preserve lang_t(nlt)
                  lang_t(nlt) = If(li Is Nothing, lng, li.LanguageName)
                  nlt += 1
                  arrtext.Add(lng)
                Next
              End If
              If lang_t IsNot Nothing Then
                Dim idefault As Integer = -1

                For nl = 0 To lang_t.Length - 1
                  cboOffLanguage.Items.Add(lang_t(nl))
                  If lang_t(nl).ToUpper(CultureInfo.InvariantCulture) = FMain.Dictionary.Language.ToUpper(CultureInfo.InvariantCulture) Then
                    idefault = nl
                  End If
                Next
                If idefault >= 0 Then
                  cboOffLanguage.SelectedIndex = idefault
                Else
                  cboOffLanguage.SelectedIndex = 0
                End If
              Else
                For nl = 0 To lang_s.Length - 1
                  cboOffLanguage.Items.Add(lang_s(nl))
                  arrtext.Add(lang_s(nl))
                Next
                cboOffLanguage.SelectedIndex = 0
              End If
            Else
              cboOffLanguage.Enabled = False
            End If
          End If
        Else
          cboOffLanguage.Enabled = False
        End If
      End If
    End If
  End Sub

  Private Sub cboOffVersion_SelectedIndexChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles cboOffVersion.SelectedIndexChanged
    If mUpdatingComboBoxes Then Exit Sub
    SetVersionLanguages()
  End Sub

  ''' <summary>
  ''' Probes the instrument for heading support, up to three attempts, pumping UI messages while
  ''' each command runs. Result numbers 0 and 3 both stop the retries and count as success; any
  ''' other number retries and finally means False.
  ''' </summary>
  Public Shared Function HasHeadings(ByVal oSP As SerialPort) As Boolean
    Dim n As Integer = 0
    Dim bOkTst As Boolean = False
    Dim cmdHead As CommCommandHeadersGetEnabling
    Do
      cmdHead = New CommCommandHeadersGetEnabling(oSP)
      cmdHead.Start()
      Do Until cmdHead.Done
        Application.DoEvents()
      Loop
      n += 1
    Loop While (cmdHead.LastException.Number <> 0 AndAlso cmdHead.LastException.Number <> 3 AndAlso n < 3)
    n = cmdHead.LastException.Number
    cmdHead = Nothing
    If n = 0 OrElse n = 3 Then bOkTst = True
    Return bOkTst
  End Function


  ''' <summary>
  ''' Same retry pattern as HasHeadings, using the setup flash-area command as the probe.
  ''' </summary>
  Public Shared Function HasSetup(ByVal oSP As SerialPort) As Boolean
    Dim n As Integer = 0
    Dim cmdSetSetup As CommCommandSetSetupFlashArea
    Dim bOkTst As Boolean = False
    Do
      cmdSetSetup = New CommCommandSetSetupFlashArea(oSP)
      cmdSetSetup.Start()
      Do Until cmdSetSetup.Done
        Application.DoEvents()
      Loop
      n += 1
    Loop While (cmdSetSetup.LastException.Number <> 0 AndAlso cmdSetSetup.LastException.Number <> 3 AndAlso n < 3)
    If cmdSetSetup.LastException.Number = 0 OrElse cmdSetSetup.LastException.Number = 3 Then bOkTst = True

    Return bOkTst
  End Function

  ''' <summary>
  ''' Same retry pattern, reading print block row 0 as the probe.
  ''' </summary>
  Public Shared Function HasPrint(ByVal oSP As SerialPort) As Boolean
    Dim row As New PrintRow(0, 0, 0)
    Dim n As Integer = 0
    Dim bOkTst As Boolean = False
    Dim cmdReadBlock As CommCommandReadBlock
    Do
      cmdReadBlock = New CommCommandReadBlock(oSP)
      cmdReadBlock.Block = row
      cmdReadBlock.Start()
      Do Until cmdReadBlock.Done
        Application.DoEvents()
      Loop
      n += 1
    Loop While (cmdReadBlock.LastException.Number <> 0 AndAlso cmdReadBlock.LastException.Number <> 3 AndAlso n < 3)
    If cmdReadBlock.LastException.Number = 0 OrElse cmdReadBlock.LastException.Number = 3 Then bOkTst = True
    Return bOkTst
  End Function

  ''' <summary>
  ''' Same retry rule, but with a 3000 ms command timeout and Thread.Sleep polling. The UI is not
  ''' pumped while it waits.
  ''' </summary>
  Public Shared Function HasMotorolaSupport(ByVal oSP As SerialPort) As Boolean
    Dim bOkTst As Boolean = False
    Dim n As Integer = 0
    Dim cmdSetFormat As CommCommandSetFormat
    Do
      cmdSetFormat = New CommCommandSetFormat(oSP, CommCommandSetFormat.onOff.ON)
      cmdSetFormat.Start(3000)
      Do Until cmdSetFormat.Done
        Thread.Sleep(10)
      Loop
      n += 1
    Loop While (cmdSetFormat.LastException.Number <> 0 AndAlso cmdSetFormat.LastException.Number <> 3 AndAlso n < 3)

    n = cmdSetFormat.LastException.Number
    If n = 0 OrElse n = 3 Then bOkTst = True

    Return bOkTst
  End Function

  ''' <summary>
  ''' Reads record index 0 as a probe. Results 0, 2 and 3 all end the retries and count as archive
  ''' support.
  ''' </summary>
  Public Shared Function HasArchive(ByVal oSP As SerialPort) As Boolean
    Dim bOkTst As Boolean = False
    Dim Rcd As New Record
    Dim n As Integer = 0
    Dim cmdReadRecord As CommCommandReadRecord

    Rcd.Value = "0"
    Rcd.Index = 0
    Do
      cmdReadRecord = New CommCommandReadRecord(oSP)
      cmdReadRecord.Record = Rcd
      cmdReadRecord.Start()
      Do Until cmdReadRecord.Done

        Application.DoEvents()

      Loop

      n += 1

    Loop While (cmdReadRecord.LastException.Number <> 0 AndAlso cmdReadRecord.LastException.Number <> 3 AndAlso cmdReadRecord.LastException.Number <> 2 AndAlso n < 3)

    n = cmdReadRecord.LastException.Number

    Rcd = Nothing

    Select Case n
      Case 0, 3, 2
        bOkTst = True
    End Select
    Return bOkTst
  End Function

  ''' <summary>
  ''' Returns the instrument's serial number, or an empty string when three attempts end with a
  ''' result other than 0 or 3.
  ''' </summary>
  Public Shared Function ReadSerialNumber(ByVal oSP As SerialPort) As String
    Dim n As Integer = 0
    Dim sn As String = ""
    Dim cmdSN As CommCommandSerialNumber
    Do
      cmdSN = New CommCommandSerialNumber(oSP)
      cmdSN.Start()
      Do Until cmdSN.Done
        Application.DoEvents()
      Loop
      n += 1
    Loop While (cmdSN.LastException.Number <> 0 AndAlso cmdSN.LastException.Number <> 3 AndAlso n < 3)
    n = cmdSN.LastException.Number
    If n = 0 OrElse n = 3 Then sn = cmdSN.SN
    Return sn

  End Function

  ''' <summary>
  ''' Scales index/total to the bar's range and caps it at Maximum. For example, 3 of 12 with
  ''' Maximum 100 gives 25. DoEvents repaints the bar while UpdateStructure keeps running.
  ''' </summary>
  Private Sub ProgressUpdate(ByVal index As Integer, ByVal total As Integer)
    Dim p As Integer
    p = CInt(index / total * pgbScale.Maximum)
    If p > pgbScale.Maximum Then p = pgbScale.Maximum
    pgbScale.Value = p
    Application.DoEvents()
  End Sub

  ''' <summary>
  ''' Blocks every close that did not pass through OnAccepted, including the window's own close
  ''' command.
  ''' </summary>
  Private Sub FScale_FormClosing(ByVal sender As Object, ByVal e As FormClosingEventArgs) Handles Me.FormClosing
    If Not mCloseEnabled Then
      e.Cancel = True
    End If
  End Sub

  Private Sub txtSerialNumber_TextChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles txtSerialNumber.TextChanged
    If Tscale.Version.Version.Trim <> "" Then
      cmdOk.Enabled = True
    End If
  End Sub

  ''' <summary>
  ''' Any change of printer after a version exists marks the dialog as changed.
  ''' </summary>
  Private Sub cboInsertionLanguage_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cboInsertionLanguage.SelectedIndexChanged
    If Tscale.Version.Version.Trim <> "" Then
      cmdOk.Enabled = True
    End If
  End Sub


  ''' <summary>
  ''' Ticking the box links a copy of the main communication port to the scale, and unticking
  ''' removes the link. Nothing happens while mFire is False.
  ''' </summary>
  Private Sub chkScaleCom_CheckedChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles chkScaleCom.CheckedChanged
    If mFire Then
      btnScaleComChange.Enabled = chkScaleCom.Checked
      btnScaleComSet.Enabled = chkScaleCom.Checked
      If Not chkScaleCom.Checked Then
        Tscale.LinkedPort = Nothing
        lblComValue.Text = ""
      Else
        Tscale.LinkedPort = FMain.CommunicationPort.Clone
        lblComValue.Text = Tscale.LinkedPort.ToString

      End If
      If Tscale.Version.Version.Trim <> "" Then
        cmdOk.Enabled = True
      End If
    End If
  End Sub

  ''' <summary>
  ''' Compares the port properties from before and after the configuration dialog, so OK is enabled
  ''' only when something actually changed.
  ''' </summary>
  Private Sub btnScaleComChange_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnScaleComChange.Click
    Dim prec As String = Tscale.LinkedPort.Properties
    Tscale.LinkedPort.Config(FMain.Dictionary, True, Tscale.LinkedPort.SerializeToXml, True)
    lblComValue.Text = Tscale.LinkedPort.ToString
    If Tscale.Version.Version.Trim <> "" AndAlso prec <> Tscale.LinkedPort.Properties Then
      cmdOk.Enabled = True
    End If
  End Sub

  ''' <summary>
  ''' Replaces the linked port with a copy of the main port only when their properties differ.
  ''' </summary>
  Private Sub btnScaleComSet_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnScaleComSet.Click
    If Tscale.LinkedPort.Properties <> FMain.CommunicationPort.Properties Then
      Tscale.LinkedPort = FMain.CommunicationPort.Clone
      lblComValue.Text = Tscale.LinkedPort.ToString
      If Tscale.Version.Version.Trim <> "" Then
        cmdOk.Enabled = True
      End If
    End If
  End Sub

End Class
