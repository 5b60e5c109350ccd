' Builds and starts the main calibration form. The constructor puts designer controls into indexed
' arrays and loads an embedded font. The Load handler checks that the required files exist, reads
' preferences, configuration and languages, creates the W06RJE connection object and restores the
' window position. Preferences go from an XML file into m_Preferences at load and are written back
' at close, together with the window location. PlatformSelect sends a platform choice to the
' instrument when connected and redraws that platform's setup data. BusyBegin and BusyEnd share
' m_Busy so that commands cannot overlap, and m_IsTerminating lets a fatal startup error close the
' form without the exit confirmation.
#Region "   IMPORTS"
Imports System.IO
Imports Microsoft.VisualBasic.ApplicationServices
Imports System.Resources
Imports System
Imports System.Threading
Imports System.Drawing
Imports System.Drawing.Text
Imports System.Drawing.Drawing2D
Imports System.ComponentModel
Imports System.Runtime.InteropServices
Imports System.Xml.Serialization
Imports System.Net

Imports System.Security.Cryptography

#End Region

Partial Public Class CaToolForm
    Inherits System.Windows.Forms.Form

#Region " VARIABLES "
    ''' <summary>
    ''' Created in CaToolForm_Load only when a valid serial port is selected, so it stays Nothing
    ''' otherwise; PlatformSelect reads it without a check.
    ''' </summary>
    Protected Friend WithEvents Connection As W06RJE
    ''' <summary>
    ''' Unmanaged buffers that hold the embedded font data; GetFont adds to this list and
    ''' CaToolForm_Disposed frees and clears it.
    ''' </summary>
    Private m_FontMemory As New List(Of IntPtr)
#End Region

    ''' <summary>
    ''' Returns -1 until PlatformSelect first succeeds, because the constructor starts
    ''' m_PlatformSelected at -1.
    ''' </summary>
    Protected ReadOnly Property PlatformSelectedIdx() As Integer
        Get
            Return m_PlatformSelected
        End Get
    End Property

    ''' <summary>
    ''' When connected, the instrument must acknowledge the change before the form accepts it; when
    ''' offline the choice is only stored locally. PlatformIdx indexes m_DisplayUnits, so it must
    ''' lie within 0 to CHANNEL_COUNT_UBOUND.
    ''' </summary>
    Protected Function PlatformSelect(ByVal PlatformIdx As Integer, ByVal UpdateInterface As Boolean) As Boolean
        Dim Ok As Boolean
        If Connection.IsConnected Then
            ' Sends the command "PL" with the zero-based index as text, e.g. platform 2 goes out
            ' as "2"; VerifyTxOk decides whether the reply counts as success.
            Ok = VerifyTxOk(Connection.TxAndWaitOk("PL", CStr(PlatformIdx)))
        Else
            Ok = True
        End If
        If Ok Then
            m_PlatformSelected = PlatformIdx
            ' Also stored in preferences, so PreferencesSave writes it to disk when the form
            ' closes.
            m_Preferences.PlatformSelectedIndex = PlatformIdx
            If UpdateInterface Then
                ' A unit remembered for this platform that is no longer allowed falls back to the
                ' first display unit.
                If Not DisplayUnitIsAllowed(PlatformIdx, m_DisplayUnits(PlatformIdx)) Then
                    cbx_DisplayUnit.SelectedIndex = 0
                Else
                    cbx_DisplayUnit.SelectedIndex = CInt(m_DisplayUnits(PlatformIdx))
                End If
                ' m_IsRendering is set for the whole redraw and cleared after UpdateTouchedValues.
                m_IsRendering = True
                ' The message shows the platform one-based, so index 0 appears as "1".
                ShowMessageThenRestore("_PlatformSelected", CStr(PlatformIdx + 1), False, -1, 3000, True)
                RenderSetupDataPlatform(m_SetupDataEdited, PlatformIdx, True)
                UpdateTouchedValues(True)
                m_IsRendering = False
            End If
            ' The result tells the caller only whether the selection took effect; it is True even
            ' when UpdateInterface is False.
            Return True
        Else
            Return False
        End If
    End Function

    ''' <summary>
    ''' Files are looked up next to the executable, e.g. "Prefs.xml" becomes the application
    ''' directory plus "\Prefs.xml".
    ''' </summary>
    Private Function FullPath(ByVal FileName As String) As String
        Return My.Application.Info.DirectoryPath & "\" & FileName
    End Function

    ''' <summary>
    ''' Rejects a second command while one is running: it logs the rejected text, beeps and returns
    ''' False, and leaves m_Busy and the cursor unchanged.
    ''' </summary>
    Private Function BusyBegin(Optional ByVal text As String = "") As Boolean
        If m_Busy Then
            ErrorManager.ReportMessage("BusyBegin() found (m_Busy = True) already, thus rejected command " & text)
            Beep()
            Return False
        Else
            ' Each True return must be followed by exactly one BusyEnd; otherwise m_Busy stays set
            ' and every later BusyBegin is rejected.
            m_Busy = True
            Me.Cursor = Cursors.WaitCursor
            Return True
        End If
    End Function

    ''' <summary>
    ''' Resets the flag even if BusyBegin was never called, so a stray call could clear another
    ''' command's busy state.
    ''' </summary>
    Private Sub BusyEnd()
        Me.Cursor = Cursors.Default
        m_Busy = False
    End Sub

    ''' <summary>
    ''' Each name is looked up as a manifest resource prefixed with the assembly name, e.g.
    ''' "LEDBDREV.TTF" becomes AssemblyName.LEDBDREV.TTF. GetManifestResourceStream returns Nothing
    ''' for an unknown name, and the Length access then throws.
    ''' </summary>
    Public Function GetFont(ByVal FontResource As String()) As PrivateFontCollection
        Dim AsmName As String = System.Reflection.Assembly.GetExecutingAssembly().GetName().Name
        Dim FontStream As Stream
        Dim Fonts As New PrivateFontCollection
        For i As Integer = 0 To FontResource.GetUpperBound(0)
            FontStream = System.Reflection.Assembly.GetExecutingAssembly().GetManifestResourceStream(AsmName & "." & FontResource(i))
            ' VB array bounds are inclusive, so this array has Length + 1 elements, and that whole
            ' size is copied and registered below.
            Dim FontData(CInt(FontStream.Length)) As Byte
            FontStream.Read(FontData, 0, CInt(FontStream.Length))
            ' The font bytes are copied to unmanaged memory because both AddMemoryFont and
            ' AddFontMemResourceEx take a pointer that must stay valid while the font is in use.
            Dim FontPtr As IntPtr = Marshal.AllocHGlobal(Marshal.SizeOf(GetType(Byte)) * FontData.Length)
            Marshal.Copy(FontData, 0, FontPtr, FontData.Length)
            Fonts.AddMemoryFont(FontPtr, FontData.Length)
            Dim Dummy As Integer = 1
            ' Registers the same memory with GDI as well, which lets the font be found by family
            ' name (see the constructor); Dummy receives the count of fonts installed.
            AddFontMemResourceEx(FontPtr, FontData.Length, 0, Dummy)
            ' The collection keeps using this memory, so it is released when the form is disposed.
            m_FontMemory.Add(FontPtr)
        Next
        Return Fonts
    End Function

    ''' <summary>
    ''' The collection is disposed before its memory is freed, because it still refers to those
    ''' buffers until it is disposed.
    ''' </summary>
    Private Sub CaToolForm_Disposed(ByVal sender As Object, ByVal e As EventArgs) Handles Me.Disposed
        If m_Fonts IsNot Nothing Then
            m_Fonts.Dispose()
        End If
        For Each Ptr As IntPtr In m_FontMemory
            Marshal.FreeHGlobal(Ptr)
        Next
        m_FontMemory.Clear()
    End Sub

    Public Sub New()
        InitializeComponent()
        ' These arrays are filled by fixed indexes below, so CAL_MAX_RANGES must be at least 3,
        ' CAL_MAX_POINTS at least 8 and CHANNEL_COUNT_UBOUND at least 15.
        ReDim m_lblRanges(CAL_MAX_RANGES - 1), m_txbRanges(CAL_MAX_RANGES - 1), m_cbxDiv(CAL_MAX_RANGES - 1)
        ReDim m_lblFilters(2), m_cbxFilters(2)
        ' The point arrays have CAL_MAX_POINTS + 1 slots; the text boxes and check labels use slot
        ' 0, but m_lblCalPt and m_lblCalPtR are filled only from 1 to 8.
        ReDim m_lblCalPt(CAL_MAX_POINTS), m_lblCalPtR(CAL_MAX_POINTS), m_lblCheckCalPt(CAL_MAX_POINTS)
        ReDim m_txbCalPtSampleLoad(CAL_MAX_POINTS), m_txbCalPtConvVal(CAL_MAX_POINTS), m_txbCalPtMvVal(CAL_MAX_POINTS)
        ReDim m_EquLblChannel(W06RJE.CHANNEL_COUNT_UBOUND), m_EquLblCheck(W06RJE.CHANNEL_COUNT_UBOUND)
        ReDim m_EquLblAdcPoints(W06RJE.CHANNEL_COUNT_UBOUND), m_EquLblCoeff(W06RJE.CHANNEL_COUNT_UBOUND)
        ' Slot 0 is the filtered total and slots 1 to 16 are the channels.
        ReDim m_Channels(W06RJE.CHANNEL_COUNT_MAX)
        ReDim m_DisplayUnits(W06RJE.CHANNEL_COUNT_UBOUND)
        m_Dictionary = New Dictionary(Of String, String)
        m_Languages = New List(Of Language)
        m_IsTerminating = False
        ' A one-element array, because GetFont takes a list of resource names.
        Dim FontFiles(0) As String
        FontFiles(0) = "LEDBDREV.TTF"
        m_Fonts = GetFont(FontFiles)
        ' The font is taken by the name that AddFontMemResourceEx registered: GDI+ under Mono cannot
        ' measure a family of a PrivateFontCollection.
        txb_Display.Font = New System.Drawing.Font(m_Fonts.Families(0).Name, txb_Display.Font.Size)
        theForm = Me
        m_LocalizedCombos = New List(Of LocalizedCombo)
        m_ComboValueList = New List(Of Integer)
        m_ComboIndexList = New List(Of Integer)
        m_ComboCommentList = New List(Of String)
        ' -1 means no platform is selected yet, until PlatformSelect succeeds.
        m_PlatformSelected = -1
        m_SetupDataReceivedFirst = New SetupData
        m_SetupDataReceived = New SetupData
        m_SetupDataEdited = New SetupData
        m_lblRanges(0) = lbl_Range1
        m_lblRanges(1) = lbl_Range2
        m_lblRanges(2) = lbl_Range3
        m_txbRanges(0) = txb_Range1
        m_txbRanges(1) = txb_Range2
        m_txbRanges(2) = txb_Range3
        m_cbxDiv(0) = cbx_Div1
        m_cbxDiv(1) = cbx_Div2
        m_cbxDiv(2) = cbx_Div3
        m_lblCalPt(1) = lbl_CalSampleLoad_1
        m_lblCalPt(2) = lbl_CalSampleLoad_2
        m_lblCalPt(3) = lbl_CalSampleLoad_3
        m_lblCalPt(4) = lbl_CalSampleLoad_4
        m_lblCalPt(5) = lbl_CalSampleLoad_5
        m_lblCalPt(6) = lbl_CalSampleLoad_6
        m_lblCalPt(7) = lbl_CalSampleLoad_7
        m_lblCalPt(8) = lbl_CalSampleLoad_8
        m_lblCalPtR(1) = lbl_CalPoint_1
        m_lblCalPtR(2) = lbl_CalPoint_2
        m_lblCalPtR(3) = lbl_CalPoint_3
        m_lblCalPtR(4) = lbl_CalPoint_4
        m_lblCalPtR(5) = lbl_CalPoint_5
        m_lblCalPtR(6) = lbl_CalPoint_6
        m_lblCalPtR(7) = lbl_CalPoint_7
        m_lblCalPtR(8) = lbl_CalPoint_8
        m_txbCalPtSampleLoad(0) = txb_SampleCalPt0
        m_txbCalPtSampleLoad(1) = txb_SampleCalPt1
        m_txbCalPtSampleLoad(2) = txb_SampleCalPt2
        m_txbCalPtSampleLoad(3) = txb_SampleCalPt3
        m_txbCalPtSampleLoad(4) = txb_SampleCalPt4
        m_txbCalPtSampleLoad(5) = txb_SampleCalPt5
        m_txbCalPtSampleLoad(6) = txb_SampleCalPt6
        m_txbCalPtSampleLoad(7) = txb_SampleCalPt7
        m_txbCalPtSampleLoad(8) = txb_SampleCalPt8
        m_txbCalPtConvVal(0) = txb_CalPtConvVal_0
        m_txbCalPtConvVal(1) = txb_CalPtConvVal_1
        m_txbCalPtConvVal(2) = txb_CalPtConvVal_2
        m_txbCalPtConvVal(3) = txb_CalPtConvVal_3
        m_txbCalPtConvVal(4) = txb_CalPtConvVal_4
        m_txbCalPtConvVal(5) = txb_CalPtConvVal_5
        m_txbCalPtConvVal(6) = txb_CalPtConvVal_6
        m_txbCalPtConvVal(7) = txb_CalPtConvVal_7
        m_txbCalPtConvVal(8) = txb_CalPtConvVal_8
        m_txbCalPtMvVal(0) = txb_CalPtMvVal_0
        m_txbCalPtMvVal(1) = txb_CalPtMvVal_1
        m_txbCalPtMvVal(2) = txb_CalPtMvVal_2
        m_txbCalPtMvVal(3) = txb_CalPtMvVal_3
        m_txbCalPtMvVal(4) = txb_CalPtMvVal_4
        m_txbCalPtMvVal(5) = txb_CalPtMvVal_5
        m_txbCalPtMvVal(6) = txb_CalPtMvVal_6
        m_txbCalPtMvVal(7) = txb_CalPtMvVal_7
        m_txbCalPtMvVal(8) = txb_CalPtMvVal_8
        m_lblCheckCalPt(0) = lbl_CheckCalPt0
        m_lblCheckCalPt(1) = lbl_CheckCalPt1
        m_lblCheckCalPt(2) = lbl_CheckCalPt2
        m_lblCheckCalPt(3) = lbl_CheckCalPt3
        m_lblCheckCalPt(4) = lbl_CheckCalPt4
        m_lblCheckCalPt(5) = lbl_CheckCalPt5
        m_lblCheckCalPt(6) = lbl_CheckCalPt6
        m_lblCheckCalPt(7) = lbl_CheckCalPt7
        m_lblCheckCalPt(8) = lbl_CheckCalPt8
        ' The Boolean passed to Arrow differs between the calibration arrow (True) and the
        ' equalisation arrow (False).
        m_CalArrow = New Arrow(lbl_ArrowCalPt, True)
        ' Records the panel's designer position before any code moves it.
        m_EquPanelChannelsTop = pnl_EquChannels.Top
        m_EquLblChannel(0) = lbl_EquCh1
        m_EquLblChannel(1) = lbl_EquCh2
        m_EquLblChannel(2) = lbl_EquCh3
        m_EquLblChannel(3) = lbl_EquCh4
        m_EquLblChannel(4) = lbl_EquCh5
        m_EquLblChannel(5) = lbl_EquCh6
        m_EquLblChannel(6) = lbl_EquCh7
        m_EquLblChannel(7) = lbl_EquCh8
        m_EquLblChannel(8) = lbl_EquCh9
        m_EquLblChannel(9) = lbl_EquCh10
        m_EquLblChannel(10) = lbl_EquCh11
        m_EquLblChannel(11) = lbl_EquCh12
        m_EquLblChannel(12) = lbl_EquCh13
        m_EquLblChannel(13) = lbl_EquCh14
        m_EquLblChannel(14) = lbl_EquCh15
        m_EquLblChannel(15) = lbl_EquCh16
        m_EquLblCheck(0) = lbl_CheckEqu1
        m_EquLblCheck(1) = lbl_CheckEqu2
        m_EquLblCheck(2) = lbl_CheckEqu3
        m_EquLblCheck(3) = lbl_CheckEqu4
        m_EquLblCheck(4) = lbl_CheckEqu5
        m_EquLblCheck(5) = lbl_CheckEqu6
        m_EquLblCheck(6) = lbl_CheckEqu7
        m_EquLblCheck(7) = lbl_CheckEqu8
        m_EquLblCheck(8) = lbl_CheckEqu9
        m_EquLblCheck(9) = lbl_CheckEqu10
        m_EquLblCheck(10) = lbl_CheckEqu11
        m_EquLblCheck(11) = lbl_CheckEqu12
        m_EquLblCheck(12) = lbl_CheckEqu13
        m_EquLblCheck(13) = lbl_CheckEqu14
        m_EquLblCheck(14) = lbl_CheckEqu15
        m_EquLblCheck(15) = lbl_CheckEqu16
        m_EquLblAdcPoints(0) = lbl_EquAdcPoints_1
        m_EquLblAdcPoints(1) = lbl_EquAdcPoints_2
        m_EquLblAdcPoints(2) = lbl_EquAdcPoints_3
        m_EquLblAdcPoints(3) = lbl_EquAdcPoints_4
        m_EquLblAdcPoints(4) = lbl_EquAdcPoints_5
        m_EquLblAdcPoints(5) = lbl_EquAdcPoints_6
        m_EquLblAdcPoints(6) = lbl_EquAdcPoints_7
        m_EquLblAdcPoints(7) = lbl_EquAdcPoints_8
        m_EquLblAdcPoints(8) = lbl_EquAdcPoints_9
        m_EquLblAdcPoints(9) = lbl_EquAdcPoints_10
        m_EquLblAdcPoints(10) = lbl_EquAdcPoints_11
        m_EquLblAdcPoints(11) = lbl_EquAdcPoints_12
        m_EquLblAdcPoints(12) = lbl_EquAdcPoints_13
        m_EquLblAdcPoints(13) = lbl_EquAdcPoints_14
        m_EquLblAdcPoints(14) = lbl_EquAdcPoints_15
        m_EquLblAdcPoints(15) = lbl_EquAdcPoints_16
        m_EquLblCoeff(0) = lbl_Coeff1
        m_EquLblCoeff(1) = lbl_Coeff2
        m_EquLblCoeff(2) = lbl_Coeff3
        m_EquLblCoeff(3) = lbl_Coeff4
        m_EquLblCoeff(4) = lbl_Coeff5
        m_EquLblCoeff(5) = lbl_Coeff6
        m_EquLblCoeff(6) = lbl_Coeff7
        m_EquLblCoeff(7) = lbl_Coeff8
        m_EquLblCoeff(8) = lbl_Coeff9
        m_EquLblCoeff(9) = lbl_Coeff10
        m_EquLblCoeff(10) = lbl_Coeff11
        m_EquLblCoeff(11) = lbl_Coeff12
        m_EquLblCoeff(12) = lbl_Coeff13
        m_EquLblCoeff(13) = lbl_Coeff14
        m_EquLblCoeff(14) = lbl_Coeff15
        m_EquLblCoeff(15) = lbl_Coeff16
        m_EquArrow = New Arrow(lbl_EquArrow, False)
        ' The Zero and Capture buttons are stacked on the Start button's position so that the
        ' three share one spot.
        but_CalZero.Location = but_CalStart.Location
        but_CalCapture.Location = but_CalStart.Location
    End Sub

    ''' <summary>
    ''' Both the global configuration file and the language file must exist. A False return sets
    ''' m_IsTerminating, so CaToolForm_FormClosing closes without asking for confirmation.
    ''' </summary>
    Private Function CheckProgramFiles() As Boolean
        Dim Info As FileInfo = My.Computer.FileSystem.GetFileInfo(FullPath(GLOBALCONFIG_FILENAME))
        If Info.Exists Then
            ' Marks the configuration file read-only on disk when it is found.
            If Not (Info.Attributes And FileAttributes.ReadOnly) Then
                Info.Attributes = Info.Attributes Or FileAttributes.ReadOnly
            End If
        Else
            MsgBox("File _CaToolCnf.xct not found!" & vbCrLf & "The program will terminate now.", MsgBoxStyle.Critical)
            m_IsTerminating = True
            Return False
        End If
        Info = My.Computer.FileSystem.GetFileInfo(FullPath(LANGUAGES_FILENAME))
        If Not Info.Exists Then
            MsgBox("File _Language.xct not found!" & vbCrLf & "The program will terminate now.", MsgBoxStyle.Critical)
            m_IsTerminating = True
            Return False
        Else
            Return True
        End If
    End Function

    ''' <summary>
    ''' m_Dominion must already be set when this runs, because the /H switch counts only for
    ''' DOM_RALVEREX or DOM_BRAVOLIA.
    ''' </summary>
    Private Sub ProcessCommandLineArgs()
        m_IsHires = False
        If My.Application.CommandLineArgs.Count > 0 Then
            For Each Arg As String In My.Application.CommandLineArgs
                Dim UArg As String = Arg.ToUpper()
                ' Switches are matched without regard to case and with either prefix, e.g. "-log"
                ' or "/Log".
                If UArg = "/LOG" Or UArg = "-LOG" Then
                    ErrorManager.EnableLog()
                End If
                If (m_Dominion = DOM_RALVEREX Or m_Dominion = DOM_BRAVOLIA) AndAlso (UArg = "/H" Or UArg = "-H") Then
                    m_IsHires = True
                End If
            Next
        End If
    End Sub

    ''' <summary>
    ''' The order of steps matters: ConfigFromXml reads the language code and baud rate from
    ''' m_Preferences, so PreferencesLoad must come first.
    ''' </summary>
    Private Sub CaToolForm_Load(ByVal sender As Object, ByVal e As EventArgs) Handles MyBase.Load
        ' Turns off the WinForms check for control access from other threads for the whole
        ' application.
        Control.CheckForIllegalCrossThreadCalls = False
        AppSetState(MyState._Loading)
        LoadLocalizedCombos(Me)
        ' If a required file is missing, Close runs at once and the rest of the setup is skipped.
        If Not CheckProgramFiles() Then
            Close()
            Return
        End If
        PreferencesLoad()
        GetLanguages()
        ConfigFromXml()
        ' m_FilterMgr reads its own configuration file from the application directory.
        m_FilterMgr = New FilterManager(FullPath(FILTER_CONFIG_FILENAME))
        m_lblFilters(0) = lbl_Filter
        m_lblFilters(1) = lbl_FilterEqu
        m_lblFilters(2) = lbl_FilterCal
        m_cbxFilters(0) = cbx_Filter
        m_cbxFilters(1) = cbx_FilterEqu
        m_cbxFilters(2) = cbx_FilterCal
        Dim i As Integer
        ' The dominion is the second label of the machine's DNS host name, in upper case; e.g.
        ' "ws12.lab.example" gives "LAB", and a single-label name gives "".
        Dim HostParts As String() = Dns.GetHostEntry(My.Computer.Name).HostName.Split("."c)
        If HostParts.Length < 2 Then
            m_Dominion = ""
        Else
            m_Dominion = HostParts(1).ToUpper()
        End If
        ProcessCommandLineArgs()
        If m_Config.Options.FormTitle IsNot Nothing And m_Config.Options.FormTitle <> "" Then
            Text = m_Config.Options.FormTitle
        End If
        ' Appends the version with zero-padded minor and build, e.g. 2.5.3 becomes " 2.05.03".
        Me.Text = Text & " " & My.Application.Info.Version.Major.ToString("0") & "." & My.Application.Info.Version.Minor.ToString("00") & "." & My.Application.Info.Version.Build.ToString("00")
        ' Holding Ctrl or Alt during startup on a DOM_BRAVOLIA host also shows the revision padded
        ' to four digits (12 becomes ".0012") and reveals ckb_OldPacketID.
        If m_Dominion = DOM_BRAVOLIA And (My.Computer.Keyboard.CtrlKeyDown Or My.Computer.Keyboard.AltKeyDown) Then
            Me.Text = Text & "." & My.Application.Info.Version.Revision.ToString("0000")
            ckb_OldPacketID.Visible = True
        End If
        If m_IsHires And (m_Dominion = DOM_BRAVOLIA Or m_Dominion = DOM_RALVEREX) Then
            Text = Text & " (*HIRES*)"
        End If
        ' The finished title, including any HIRES tag, is kept in m_FormTitle.
        m_FormTitle = Text
        If m_Config.Options.CompanyLogoFileName IsNot Nothing And m_Config.Options.CompanyLogoFileName <> "" Then
            pcb_CompanyLogo.Image = Image.FromFile(m_Config.Options.CompanyLogoFileName)
        End If
        If m_Config.Options.PanelLogoColorName IsNot Nothing And m_Config.Options.PanelLogoColorName <> "" Then
            pan_CompanyLogo.BackColor = Color.FromName(m_Config.Options.PanelLogoColorName)
        End If
        ' An empty or missing WebURL falls back to the WWW_RALVEREX constant.
        If m_Config.Options.WebURL Is Nothing Or m_Config.Options.WebURL = "" Then
            m_Config.Options.WebURL = WWW_RALVEREX
        End If
        ' Clamps a stored address index to the last item, e.g. a saved "7" with 4 items becomes
        ' "3"; the index is stored as a string and converted both ways.
        If CDbl(m_Preferences.InstrumentAddressSelectedIndex) > cbx_InstrumentAddress.Items.Count - 1 Then
            m_Preferences.InstrumentAddressSelectedIndex = CStr(cbx_InstrumentAddress.Items.Count - 1)
        End If
        ' Each combo box is disabled while its index is set from code and then enabled again; the
        ' same pattern is used for every combo box set up below.
        cbx_InstrumentAddress.Enabled = False
        cbx_InstrumentAddress.SelectedIndex = CInt(m_Preferences.InstrumentAddressSelectedIndex)
        cbx_InstrumentAddress.Enabled = True
        ComboSerialPorts.SetPreferredSerialPortName(m_Preferences.SerialPortName)
        If ComboSerialPorts.IsValidPortSelected Then
            Connection = New W06RJE(Me, cbx_InstrumentAddress.Text)
        Else
            gbx_CommParms.Enabled = False
            MsgBox("No COM port is available. The program will terminate now.", MsgBoxStyle.Critical)
            m_IsTerminating = True
            Close()
        End If
        m_ClientSize = New System.Drawing.Size(SIZE_FORM_X, SIZE_FORM_Y)
        ' CaToolForm_Resize held the form at the empty size until now.
        ClientSize = m_ClientSize
        cbx_PlatformSelect.Enabled = False
        cbx_PlatformSelect.SelectedIndex = 0
        cbx_PlatformSelect.Enabled = True
        cbx_DisplayChannel.SelectedIndex = 0
        cbx_DisplayUnit.Enabled = False
        cbx_DisplayUnit.SelectedIndex = 0
        cbx_DisplayUnit.Enabled = True
        cbx_WeightUnit.Enabled = False
        cbx_WeightUnit.SelectedIndex = -1
        cbx_WeightUnit.Enabled = True
        cbx_DecimalDigits.Enabled = False
        cbx_DecimalDigits.SelectedIndex = -1
        cbx_DecimalDigits.Enabled = True
        ' Every division combo box gets the full list of configured divisions. Selecting index i
        ' needs at least i + 1 divisions in the configuration, otherwise SelectedIndex throws.
        For i = 0 To m_cbxDiv.GetUpperBound(0)
            For Each Division As CaToolConfig.Division In m_Config.Divisions
                m_cbxDiv(i).Items.Add(Division.Value.ToString())
            Next
            m_cbxDiv(i).Enabled = False
            m_cbxDiv(i).SelectedIndex = i
            m_cbxDiv(i).Enabled = True
        Next
        cbx_DigitalCellBrand.Enabled = False
        cbx_DigitalCellBrand.SelectedIndex = -1
        cbx_DigitalCellBrand.Enabled = True
        cbx_MultiRange.Enabled = False
        cbx_MultiRange.SelectedIndex = -1
        cbx_MultiRange.Enabled = True
        ' Clears all division selections again, so the combo boxes start blank with their items in
        ' place.
        For Each Combo As ComboBox In m_cbxDiv
            Combo.Enabled = False
            Combo.SelectedIndex = -1
            Combo.Enabled = True
        Next
        CalOnLoad()
        EquOnLoad()
        ' One CChannel per slot, the filtered total included, each with the same stability time
        ' and range from the configuration.
        For i = 0 To m_Channels.GetUpperBound(0)
            m_Channels(i) = New CChannel(m_Config.Options.StabilityTimeMs, m_Config.Options.StabilityRangePt)
        Next
        AppSetState(MyState.NotConnected)
        tmr_Tick.Enabled = True
        ' Keeps the restored window on the working area, e.g. a 1920-pixel width with SIZE_FORM_X
        ' 800 gives MaxX 1120, so a saved X of 1500 becomes 1120 and -20 becomes 0.
        Dim Loc As New Point(m_Preferences.LocX, m_Preferences.LocY)
        Dim MaxX As Integer = My.Computer.Screen.WorkingArea.Width - SIZE_FORM_X
        Dim MaxY As Integer = My.Computer.Screen.WorkingArea.Height - SIZE_FORM_Y
        If Loc.X > MaxX Then
            Loc.X = MaxX
        ElseIf Loc.X < 0 Then
            Loc.X = 0
        End If
        If Loc.Y > MaxY Then
            Loc.Y = MaxY
        ElseIf Loc.Y < 0 Then
            Loc.Y = 0
        End If
        Location = Loc
    End Sub

    ''' <summary>
    ''' A missing or unreadable file leaves the fresh Preferences object in place and fills it with
    ''' defaults, because the failed Deserialize never assigns it.
    ''' </summary>
    Private Sub PreferencesLoad()
        m_Preferences = New Preferences
        Dim Serializer As New XmlSerializer(m_Preferences.GetType())
        Try
            Using Reader As New StreamReader(FullPath(PREFERENCES_FILENAME))
                m_Preferences = CType(Serializer.Deserialize(Reader), Preferences)
            End Using
        Catch ex As Exception
            m_Preferences.LanguageCode = "ENG"
            m_Preferences.SerialPortName = "COM1"
            m_Preferences.InstrumentAddressSelectedIndex = "0"
            m_Preferences.PlatformSelectedIndex = 0
            m_Preferences.BaudRate = 9600
        End Try
        ' Covers a file that deserialises but holds no baud rate, which leaves the field at 0.
        If m_Preferences.BaudRate = 0 Then
            m_Preferences.BaudRate = 9600
        End If
    End Sub

    Private Sub PreferencesSave()
        ' The window position is taken at save time, so CaToolForm_Load can restore it on the next
        ' start.
        m_Preferences.LocX = Location.X
        m_Preferences.LocY = Location.Y
        Dim Serializer As New XmlSerializer(m_Preferences.GetType())
        Try
            Dim Writer As New StreamWriter(FullPath(PREFERENCES_FILENAME))
            Serializer.Serialize(Writer, m_Preferences)
            Writer.Close()
        Catch ex As Exception
            ' A write failure is only shown to the user, so closing continues.
            ShowMessage(ex.Message, "", True, MSG_BLINK_NTIMES)
        End Try
    End Sub

    ''' <summary>
    ''' There is no Try here, so a missing or malformed configuration file raises out of
    ''' CaToolForm_Load.
    ''' </summary>
    Private Sub ConfigFromXml()
        m_Config = New CaToolConfig
        Dim Serializer As New XmlSerializer(m_Config.GetType())
        Dim Reader As New StreamReader(FullPath(GLOBALCONFIG_FILENAME))
        m_Config = CType(Serializer.Deserialize(Reader), CaToolConfig)
        ' Applies the saved language before the baud rate text is set in the combo box.
        SetLanguage(m_Preferences.LanguageCode)
        ComboBaudRate.Text = m_Preferences.BaudRate.ToString()
        Reader.Close()
    End Sub

    Private Sub CaToolForm_FormClosing(ByVal sender As Object, ByVal e As FormClosingEventArgs) Handles Me.FormClosing
        ' When a startup error has set m_IsTerminating, the form closes without confirmation and
        ' without saving preferences.
        If Not m_IsTerminating Then
            ' DefaultButton2 makes No the default answer, so pressing Enter keeps the program
            ' open.
            If MsgBox(GetTranslatedText("_CancelConfirm"), MsgBoxStyle.YesNo Or MsgBoxStyle.Question Or MsgBoxStyle.DefaultButton2) = MsgBoxResult.No Then
                e.Cancel = True
                Return
            End If
            If ckb_Connect.Checked Then
                Me.Cursor = Cursors.WaitCursor
                ' Unchecking Connect starts a disconnect; the loop below waits for m_MyState to
                ' reach NotConnected, checking every 10 ms and keeping the UI responsive with
                ' DoEvents.
                ckb_Connect.Checked = False
                While m_MyState <> MyState.NotConnected
                    Thread.Sleep(10)
                    My.Application.DoEvents()
                    ' If the user checks Connect again during the wait, the close is cancelled.
                    If ckb_Connect.Checked Then
                        e.Cancel = True
                        Exit While
                    End If
                End While
                Me.Cursor = Cursors.Default
            End If
            ' Preferences are saved only when the close goes ahead.
            If Not e.Cancel Then
                PreferencesSave()
            End If
        End If
    End Sub

    Private Sub Exit_Click(ByVal sender As Object, ByVal e As EventArgs) Handles but_Exit.Click
        Close()
    End Sub

    ''' <summary>
    ''' Unknown keys come back unchanged, so an untranslated key such as "_CancelConfirm" is shown
    ''' as is; Nothing and "" also return as given.
    ''' </summary>
    Public Function GetTranslatedText(ByVal Text As String) As String
        If Text Is Nothing Or Text = String.Empty Then
            Return Text
        ElseIf m_Dictionary.ContainsKey(Text) Then
            Return m_Dictionary(Text)
        Else
            Return Text
        End If
    End Function

    ''' <summary>
    ''' Reads every Language section of the language file in order and rebuilds m_Languages from it,
    ''' clearing the previous entries.
    ''' </summary>
    Private Sub GetLanguages()
        Dim Reader As New XmlLanguageReader(FullPath(LANGUAGES_FILENAME))
        m_Languages.Clear()
        While CBool(Reader.GoToSection("Language"))
            ' Setting fields after assigning Nothing works only because Language is a value type,
            ' where Nothing gives its default value instead of a null reference.
            Dim Lang As Language = Nothing
            Lang.Code = Reader.GetAttribute("Code")
            Lang.Name = Reader.GetAttribute("Name")
            m_Languages.Add(Lang)
        End While
        Reader.Close()
    End Sub

End Class
