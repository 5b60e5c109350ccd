' Holds the shared state and constants of a Windows Forms window, with no method bodies of its
' own. It declares protected fields for three SetupData instances, channel and calibration
' counters, arrays of labels, text boxes and combo boxes, two Arrow objects, timing values for
' message blinking, and lists for languages and localized combos. It also defines command strings
' built from a common prefix, the form's fixed size and the names of its configuration files. A
' designer region declares WithEvents controls for numbered point rows and serial-port settings. A
' Gdi32 import exposes AddFontMemResourceEx for loading fonts from memory. Option Strict Off
' applies only to this source file and allows implicit narrowing conversions and late binding in
' it.
Option Strict Off
Imports System
Imports System.Xml
Imports System.Threading
Imports System.Drawing
Imports System.Drawing.Text
Imports System.Runtime.InteropServices
Imports System.Threading.Thread
<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Partial Public Class CaToolForm
	Inherits System.Windows.Forms.Form

	Const DOM_RALVEREX = "RALVEREX"
	Const DOM_BRAVOLIA = "BRAVOLIA"
	Const WWW_RALVEREX = "www.ralverex."

	Protected m_IsTerminating As Boolean
	Protected m_Dominion As String
	Protected m_IsHires As Boolean
	Protected m_SetupDataReceivedFirst As SetupData
	Protected m_SetupDataReceived As SetupData
	Protected m_SetupDataEdited As SetupData
	Protected m_PlatformSelected As Integer
	Protected m_ClientSize As Size
	Protected m_IsRendering As Boolean
	Protected m_IgnoreEvent As Boolean 'Flag used to let Sub FocusValidating know when to ignore an event 
	Protected m_tbcPagesLocked As Boolean
	Protected m_tbcPagesSelectedIndex As Integer
	Protected m_Fonts As PrivateFontCollection 'Fonts used by TXT_Display
	Protected m_LanguageCode As String
	Protected m_LocalizedCombos As List(Of LocalizedCombo)

	Protected m_CntProtocolActivation As Integer 'Number of times we are in the ProtocolActivation Sub

	Protected m_MyState As MyState
	Protected m_IsFilteredAvailable As Boolean
	Protected m_FilteredAdcPoints As String
	Protected m_FilteredMicrovolts As String

	Protected m_cbxDisplayUnitSelectedIndex As Integer
	Protected m_DisplayUnits() As DisplayUnits
	Protected m_FilterMgr As FilterManager
	Protected m_ShowFilter As Boolean

	Protected m_WeightStatus As UInt32
	Protected m_ErrorChannel As Byte
	Protected m_IsRequestingWeight As Boolean

	''' <summary>
	''' The value 0 is reserved for this constant, so any code comparing m_ChannelNoDisplayed or
	''' m_ChannelNoRx with ALL_CHANNELS treats channel number 0 as this case rather than as one real
	''' channel.
	''' </summary>
	Protected Const ALL_CHANNELS = 0
	Protected m_ChannelNoDisplayed As Integer
	Protected m_DisplayedChannelIsManualChange As Boolean
	Protected m_DoScanRequest As Boolean
	Protected m_ChannelNoRx As Integer
	Protected m_Channels() As CChannel
	Protected m_DigitalCellListIndex As Integer

	''' <summary>
	''' The designer declares point controls numbered _0 through _8, which is nine per kind. A VB
	''' array declared with CAL_MAX_POINTS as its upper bound, as in Dim a(CAL_MAX_POINTS), also has
	''' nine elements, indices 0 to 8, so the two line up.
	''' </summary>
	Private Const CAL_MAX_POINTS = 8
	Private Const CAL_MAX_RANGES = 3
	''' <summary>
	''' These arrays let loops reach the numbered designer controls by index instead of by
	''' individual field name.
	''' </summary>
	Protected m_lblRanges() As Label
	Protected m_txbRanges() As TextBox
	Protected m_cbxDiv() As ComboBox
	Protected m_lblFilters() As Label
	Protected m_cbxFilters() As ComboBox
	Protected m_RangeCountIsManualChange As Boolean 'If true tells FillCalibrationData() if I should update txbRanges or not
	Protected m_CalState As CalState
	Protected m_CalCurrentPoint As Integer
	Protected m_CalDecimalCount As Integer
	Protected m_CalFormatString As String
	Protected m_txbCalPtSampleLoad() As TextBox
	Protected m_txbCalPtConvVal() As TextBox
	Protected m_txbCalPtMvVal() As TextBox
	Protected m_lblCalPt() As Label
	Protected m_lblCalPtR() As Label
	Protected m_lblCheckCalPt() As Label
	Protected m_ArrowDestTop As Integer
	Protected m_CalArrow As Arrow
	Protected m_CalArrowMoved As Boolean
	Protected m_ArrowCalibMovedForward As Boolean
	Protected m_CalLockUpdateAdcPoints As Boolean 'If true UpdateCalAdcPoints() must do nothing

	Protected m_EquPanelChannelsTop As Integer
	Protected m_EquState As EquState

	Protected m_EquLblChannel() As Label
	Protected m_EquLblCheck() As Label
	Protected m_EquLblAdcPoints() As Label
	Protected m_EquLblCoeff() As Label
	Protected m_EquArrow As Arrow
	Protected m_EquCurrentChannel As Integer
	Protected m_EquLoadedChannel As Integer
	Protected m_EquArrowMovedForward As Boolean

	Protected m_FormTitle As String
	Protected m_Languages As List(Of Language)

	Protected m_Preferences As Preferences

	'Storing Serial port name of last successful operation
	Protected m_SuccessfulSerialPortName As String

	Protected m_Dictionary As Dictionary(Of String, String)
	Public m_Config As CaToolConfig 'Every config info

	Protected m_WizardRouteIndex As Integer
	Protected m_CurrentStepIndex As Integer

	Protected m_ComboValueList As List(Of Integer)
	Protected m_ComboIndexList As List(Of Integer)
	Protected m_ComboCommentList As List(Of String)

	'txb_Messages active channels for blinking and original message getting back
	Protected m_MessageSaved As String
	Protected m_MessageSavedTextColor As System.Drawing.Color
	Protected m_MessageAppendedTextNotTranslated As String
	Protected m_MsgBlinkCount As Integer
	''' <summary>
	''' One shown-then-hidden cycle lasts 650 + 150 = 800 units. With MSG_BLINK_NTIMES at 4, a
	''' limited blink takes 4 × 800 = 3200 units. MSG_BLINK_FOREVER is 0, so 0 serves as the count
	''' with no limit and cannot also mean zero blinks.
	''' </summary>
	Protected Const TIME_MSG_SHOWN As Integer = 650
	Protected Const TIME_MSG_HIDDEN As Integer = 150
	Protected Const MSG_BLINK_FOREVER As Integer = 0
	Protected Const MSG_BLINK_NTIMES As Integer = 4

	Public theForm As CaToolForm
	Private m_Busy As Boolean
	Private m_CompanyLogoToolTip As System.Windows.Forms.ToolTip
	Public m_OldPacketID As Boolean

	'Constants
	Private Const CONFIG_MODE As String = "+++"
	''' <summary>
	''' The commands below are joined with &amp; at compile time. For example, AT_ALL_DEFAULT
	''' becomes "ATR" and AT_FIRMWARE_VERSION becomes "AT/V", so changing GENERAL_AT changes every
	''' one of them.
	''' </summary>
	Private Const GENERAL_AT As String = "AT"
	Private Const AT_ALL_DEFAULT As String = GENERAL_AT & "R"
	Private Const AT_OPERATING_MODE As String = GENERAL_AT & "O"
	Private Const AT_FIRMWARE_VERSION As String = GENERAL_AT & "/V"
	Private Const AT_REGISTER_STATUS As String = GENERAL_AT & "/S"

	''' <summary>
	''' Fixed form size in pixels, 632 wide by 470 high.
	''' </summary>
	Private Const SIZE_FORM_X As Integer = 632
	Private Const SIZE_FORM_Y As Integer = 470
	'Don't forget to add new files if you need to them in GetEmbeddedResource() and in InitForm1 in both branches
	Private Const GLOBALCONFIG_FILENAME As String = "_CaToolCnf.xct"
	''' <summary>
	''' Three of these names end in .xct, while LASTCONFIG_FILENAME ends in .xml.
	''' </summary>
	Private Const FILTER_CONFIG_FILENAME As String = "_FilterCnf.xct"
	Private Const LANGUAGES_FILENAME As String = "_Language.xct"
	Private Const PREFERENCES_FILENAME As String = "_Preferences.xct"
	Private Const LASTCONFIG_FILENAME As String = "_LastConfig.xml"
	Private Const EQU_LBL_OFFSET As Integer = 66
	''' <summary>
	''' In the designer pattern, this container collects non-control components so they can be
	''' disposed together with the form.
	''' </summary>
	Private components As System.ComponentModel.IContainer

#Region " Windows Form Designer generated code "

    ''' <summary>
    ''' Because these fields are WithEvents, handlers with Handles clauses attach to whatever
    ''' control is assigned to them. Assigning a new control moves those handlers to it.
    ''' </summary>
    Friend WithEvents txb_CalPtMvVal_0 As System.Windows.Forms.TextBox
    Friend WithEvents txb_CalPtConvVal_7 As System.Windows.Forms.TextBox
    Friend WithEvents txb_CalPtConvVal_6 As System.Windows.Forms.TextBox
    Friend WithEvents txb_CalPtConvVal_5 As System.Windows.Forms.TextBox
    Friend WithEvents txb_CalPtConvVal_4 As System.Windows.Forms.TextBox
    Friend WithEvents txb_CalPtConvVal_3 As System.Windows.Forms.TextBox
    Friend WithEvents txb_CalPtConvVal_2 As System.Windows.Forms.TextBox
    Friend WithEvents txb_CalPtConvVal_1 As System.Windows.Forms.TextBox
    Friend WithEvents txb_CalPtConvVal_0 As System.Windows.Forms.TextBox
    Friend WithEvents txb_CalPtConvVal_8 As System.Windows.Forms.TextBox
    Friend WithEvents lbl_CalPointsMvv As System.Windows.Forms.Label
    Friend WithEvents lbl_CalPoint_8 As System.Windows.Forms.Label
    Friend WithEvents lbl_CalPoint_7 As System.Windows.Forms.Label
    Friend WithEvents lbl_CalPoint_6 As System.Windows.Forms.Label
    Friend WithEvents lbl_CalPoint_5 As System.Windows.Forms.Label
    Friend WithEvents lbl_CalPoint_4 As System.Windows.Forms.Label
    Friend WithEvents lbl_CalPoint_3 As System.Windows.Forms.Label
    Friend WithEvents lbl_CalPoint_2 As System.Windows.Forms.Label
    Friend WithEvents lbl_CalPoint_0 As System.Windows.Forms.Label
    Friend WithEvents lbl_CalPoint_1 As System.Windows.Forms.Label
	Friend WithEvents ComboSerialPorts As CalibrationTool.ComboBoxForSerialPorts
    Friend WithEvents ComboBaudRate As System.Windows.Forms.ComboBox
    Friend WithEvents lbl_BaudRate As System.Windows.Forms.Label
#End Region

	''' <summary>
	''' AddFontMemResourceEx installs the fonts in a memory buffer for the current process only.
	''' pbFont points to the buffer, cbFont gives its size in bytes, pdv must be 0, and pcFonts
	''' receives the number of fonts installed. It returns a zero handle on failure. SetLastError
	''' lets Marshal.GetLastWin32Error report the cause.
	''' </summary>
	<DllImport("Gdi32.dll", EntryPoint:="AddFontMemResourceEx", CharSet:=CharSet.Auto, SetLastError:=True)>
	Private Shared Function AddFontMemResourceEx(ByVal pbFont As IntPtr, ByVal cbFont As Integer, ByVal pdv As Integer, ByRef pcFonts As Integer) As IntPtr
	End Function
End Class
