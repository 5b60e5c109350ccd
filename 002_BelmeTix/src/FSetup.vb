' Implements the dialog that edits one scale setup. It builds tab pages of editable fields from
' the setup elements and exchanges the setup with the connected scale over a serial port (read,
' write, save and restart). It also imports and exports files and hands the setup to an external
' calibration program through a named shared-memory block. EDIT stores the scale and setup and
' shows the form modally. The Load handler then writes txtValue, and the first nonempty change of
' txtValue runs the one-time field layout; later changes only refresh element values. Get, Send,
' calibration and save-and-exit locate the port with ScanPort and, where needed, drive the scale
' into its setup environment through IsScaleInSetupEnvironment. Per-tab flag arrays filled by the
' check, selection and search routines are read by the owner-drawn tab headers.
Imports System.Collections.Generic
Imports Dallaza
Imports Dallaza.Dictionary
Imports Dallaza.Communication
Imports Dallaza.Instruments
Imports System.Globalization
Imports System.Windows.Forms.TabControl
Imports System.ComponentModel
Imports System.Runtime.InteropServices


''' <summary>
''' Modal setup editor. The caller learns whether anything was stored through the Boolean returned
''' by EDIT, which is taken from bFlag after the dialog closes.
''' </summary>
Public Class FSetup
    Inherits Dallaza.FormSimpleDialog
    ''' <summary>
    ''' Minimum gap in seconds between the last completed transfer (m_LastTxRx) and the next one. It
    ''' is compared with DateAndTime.Timer, which counts seconds since midnight. Math.Abs makes a
    ''' wrap past midnight read as a large gap, so the wait then ends at once.
    ''' </summary>
    Private Const WAIT_BETWEEN_RXTX As Double = 2.5 'seconds
    ''' <summary>
    ''' Top offset in pixels of the first row on every generated tab. Rows are stacked 24 pixels
    ''' apart from it, so row n sits at 10 + 24·n. The value is also reused as the horizontal gap
    ''' between generated columns.
    ''' </summary>
    Private Const TOP_LINE As Integer = 10

    ''' <summary>
    ''' The setup being edited. WithEvents lets its OnProgress event drive ProgressBar1. Load reads
    ''' TSetup.Name without a check, so EDIT must have supplied a setup before the form loads.
    ''' </summary>
    Private WithEvents TSetup As Setup = Nothing
    ''' <summary>
    ''' Port found by the last ScanPort.Verify_Port call. ReadSetup, WriteSetup, CheckOiml and the
    ''' calibration hand-off all use this field rather than a local port.
    ''' </summary>
    Private m_SerialPort As Dallaza.Communication.SerialPort
    ''' <summary>
    ''' Result returned by EDIT. It is set to True only at the end of SaveSetup, after TSetup.Save
    ''' has run.
    ''' </summary>
    Private bFlag As Boolean = False
    ''' <summary>
    ''' True for hardware version "02" with firmware release below "03", unless the firmware name
    ''' overrides it in Load. When True it keeps an extra designer tab and stops USetupEditor1 from
    ''' writing back into txtValue.
    ''' </summary>
    Private bOldDFW As Boolean
    Private bDFW As Boolean
    ''' <summary>
    ''' Set while the form writes txtValue itself, so that txtValue_TextChanged skips reparsing the
    ''' value into the fields.
    ''' </summary>
    Private bOnSave As Boolean
    ''' <summary>
    ''' Write address reported by CheckOiml. Nonzero means fields below it in flash are legally
    ''' protected, and a send is refused until the setup has been read from the scale.
    ''' </summary>
    Private AddressWriteSetup As Integer = 0
    ''' <summary>
    ''' Backing field of ReadParameter: True after a Get or an internal read, cleared again by
    ''' Import.
    ''' </summary>
    Private m_ReadParameter As Boolean
    ''' <summary>
    ''' Setup value right after loading. SaveSetup compares against it to decide whether to prepend
    ''' a "modified" note, and m_SetupSaved makes that happen once per dialog session.
    ''' </summary>
    Private m_OrigSetup As String
    Private m_SetupSaved As Boolean
    Private m_Scale As Scale
    ''' <summary>
    ''' Code page of the connected scale, or -1 when EDIT received no scale. It is passed to every
    ''' UFieldSetup that is created.
    ''' </summary>
    Private m_CodePage As Integer = -1
    ''' <summary>
    ''' DateAndTime.Timer value at the end of the last read or write. The initial -1 means no
    ''' transfer has happened yet, so no wait is applied.
    ''' </summary>
    Private m_LastTxRx As Double = -1.0
    ''' <summary>
    ''' Per-tab flags indexed like TabControl1.TabPages: a field is missing, has a wrong value, or
    ''' has changed min/max. CheckNotFoundSetupElements fills them and TabControl1_DrawItem colours
    ''' the headers from them.
    ''' </summary>
    Private m_NotFoundTabs() As Boolean
    Private m_NotFoundValues() As Boolean
    Private m_MinMaxChanged() As Boolean

    'search variables
    Private m_SearchTextTabs() As Boolean
    ''' <summary>
    ''' Per-tab search hits written by btnSearch_Click. btnClearSearch_Click sets it to Nothing to
    ''' switch the highlight off.
    ''' </summary>
    Private m_SearchTextValues() As Boolean

    ' chkSelect
    Private Enum SELECTION_RANGE
        ''' <summary>
        ''' Per-tab selection state shown in the headers. DISABLED is used for every tab while
        ''' chkSelect is unchecked; the other three are computed from how many fields on the tab are
        ''' selected.
        ''' </summary>
        SELECTED_DISABLED
        SELECTED_NONE
        SELECTED_PARTIAL
        SELECTED_ALL
    End Enum

    ''' <summary>
    ''' Result of IsScaleInSetupEnvironment. Callers treat anything other than SCALE_IN_SETUP as a
    ''' reason to stop, and show the communication error box only for SCALE_COMM_ERROR.
    ''' </summary>
    Public Enum INSETUP_ANSWER
        SCALE_IN_SETUP = 0
        SCALE_NON_IN_SETUP = 1
        SCALE_COMM_ERROR = 2
    End Enum

    ''' <summary>
    ''' Per-tab SELECTION_RANGE. It is rebuilt by chkSelect_CheckedChanged and
    ''' CheckSelectedSetupElements, and updated per tab by TabPage_Click and
    ''' FieldSelectionChangedHandler.
    ''' </summary>
    Private m_SelectionRange() As SELECTION_RANGE

    ''' <summary>
    ''' Optional flags from the caller. Load copies their NotFound, NotFoundValue and
    ''' ChangedInterval onto TSetup.Elements by index, so this collection needs at least as many
    ''' items as the setup has elements.
    ''' </summary>
    Private mNewParams As SetupElements = Nothing

    ''' <summary>
    ''' Set when the element definitions cannot be loaded. The form then only keeps the raw setup
    ''' value: field updates are skipped, only .mot files are offered, and Help and the supervisor
    ''' export stay hidden.
    ''' </summary>
    Private mOnlyStore As Boolean
    Private mXmlToImport As String
    Private mSendAfterLoad As Boolean = False
    Private mReadAfterLoad As Boolean = False
    Private mSaveAfterSend As Boolean = False
    ''' <summary>
    ''' Passed to IsScaleInSetupEnvironment by Send, so the scale is driven into setup without
    ''' asking the user.
    ''' </summary>
    Private mEnterSetup As Boolean = False
    Private mAskRelf As Boolean = False
    ''' <summary>
    ''' Set when the automatic first read in Load succeeded. SaveSetup then writes a "created" note
    ''' even though the setup may already have an ID, and clears the flag.
    ''' </summary>
    Private mForceRead As Boolean = False
    Private mLastReadOk As Boolean
    Private mSendSuccess As Boolean
    ''' <summary>
    ''' From the configuration. When set, fields on each tab are numbered 1, 2, 3… in layout order
    ''' and UFieldSetup receives the flag on creation.
    ''' </summary>
    Private mEnumerateSteps As Boolean
    ''' <summary>
    ''' Localised caption of the notes page. The layout pass uses it to find the designer notes tab,
    ''' keep it aside and re-append it as the last tab.
    ''' </summary>
    Private notes_text As String
    ''' <summary>
    ''' False until the first nonempty txtValue change has built the field layout. Afterwards
    ''' txtValue changes only refresh the existing fields.
    ''' </summary>
    Private bFormLoaded As Boolean

    ''' <summary>
    ''' Set around the OIML-only read in Send. During that read a changed txtValue does not enable
    ''' Save, and the flag is passed to UpdateElements.
    ''' </summary>
    Private mReadOimlParameters As Boolean
    ''' <summary>
    ''' Set around the read that precedes a partial send. While set, txtValue changes do not enable
    ''' Save, and the flag is passed to UpdateElements.
    ''' </summary>
    Private mReadNotSelectedParameters As Boolean
    ''' <summary>
    ''' Set only while Import ticks chkSelect, so chkSelect_CheckedChanged puts back each field's
    ''' previous IsSelected instead of the default.
    ''' </summary>
    Private mPreserveSelection As Boolean = False

    ''' <summary>
    ''' Sort key for fields when tab indices and step numbers are assigned. The order is ascending
    ''' by X, then ascending by Y. For example, a field at (10,58) compared with one at (10,34)
    ''' returns 1, so it comes after. Equal locations return -1 both ways, and a non-CField argument
    ''' gives 0.
    ''' </summary>
    Private Class CField
        Implements IComparable
        Public Field As UFieldSetup
        Public Location As Point
        Public Function CompareTo(ByVal obj As [Object]) As Integer Implements IComparable.CompareTo
            If TypeOf obj Is CField Then
                Dim mypoint As CField = DirectCast(obj, CField)
                If mypoint.Location.X < Location.X Then
                    Return 1
                ElseIf mypoint.Location.X > Location.X Then
                    Return -1
                Else
                    If mypoint.Location.Y < Location.Y Then
                        Return 1
                    Else
                        Return -1
                    End If
                End If
            End If
            Return 0
        End Function
    End Class
    ''' <summary>
    ''' Sort key for the column layout: ascending by Top. Equal Top values return -1, so the
    ''' relative order of two controls on the same row is not fixed.
    ''' </summary>
    Private Class CControl
        Implements IComparable
        Public Field As Control
        Public Function CompareTo(ByVal obj As [Object]) As Integer Implements IComparable.CompareTo
            If TypeOf obj Is CControl Then
                Dim mypoint As CControl = DirectCast(obj, CControl)
                If Field.Top > mypoint.Field.Top Then
                    Return 1
                Else
                    Return -1
                End If
            End If
            Return 0
        End Function
    End Class

    ''' <summary>
    ''' Sequential layout matching the Win32 SECURITY_ATTRIBUTES passed to CreateFileMapping.
    ''' nLength must hold the marshalled size before the call, and a zero descriptor selects the
    ''' default security.
    ''' </summary>
    <StructLayout(LayoutKind.Sequential, CharSet:=CharSet.Auto)> _
        Public Structure SECURITY_ATTRIBUTES
        Public nLength As Integer
        Public lpSecurityDescriptor As Integer
        Public bInheritHandle As Integer
    End Structure

    <StructLayout(LayoutKind.Sequential, CharSet:=CharSet.Auto)> _
        Public Structure OVERLAPPED
        Public Internal As Integer
        Public InternalHigh As Integer
        Public offset As Integer
        Public OffsetHigh As Integer
        Public hEvent As Integer
    End Structure

    ''' <summary>
    ''' With hFile = INVALID_HANDLE_VALUE this creates (or opens) a mapping backed by the paging
    ''' file under the name in lpName. It returns a handle, or 0 on failure.
    ''' </summary>
    <DllImport("kernel32", EntryPoint:="CreateFileMappingA", ExactSpelling:=True, CharSet:=CharSet.Ansi, SetLastError:=True)> _
    Public Shared Function CreateFileMapping(ByVal hFile As Integer, <MarshalAs(UnmanagedType.Struct)> ByRef lpFileMappigAttributes As SECURITY_ATTRIBUTES, ByVal flProtect As Integer, ByVal dwMaximumSizeHigh As Integer, ByVal dwMaximumSizeLow As Integer, <MarshalAs(UnmanagedType.VBByRefStr)> ByRef lpName As String) As Integer
    End Function
    <DllImport("kernel32", EntryPoint:="CloseHandle", ExactSpelling:=True, CharSet:=CharSet.Ansi, SetLastError:=True)> _
    Public Shared Function CloseHandle(ByVal hObject As Integer) As Integer
    End Function
    <DllImport("kernel32", EntryPoint:="GetLastError", ExactSpelling:=True, CharSet:=CharSet.Ansi, SetLastError:=True)> _
    Public Shared Function GetLastError() As Integer
    End Function
    ''' <summary>
    ''' Maps a view of the mapping into this process. A byte count of 0 maps the whole object, here
    ''' SHAREDMEM_SIZE bytes.
    ''' </summary>
    <DllImport("kernel32", EntryPoint:="MapViewOfFile", ExactSpelling:=True, CharSet:=CharSet.Ansi, SetLastError:=True)> _
    Public Shared Function MapViewOfFile(ByVal hFileMappingObject As Integer, ByVal dwDesiredAccess As Integer, ByVal dwFileOffsetHigh As Integer, ByVal dwFileOffsetLow As Integer, ByVal dwNumberOfBytesToMap As Integer) As IntPtr
    End Function
    <DllImport("kernel32", EntryPoint:="UnmapViewOfFile", ExactSpelling:=True, CharSet:=CharSet.Ansi, SetLastError:=True)> _
    Public Shared Function UnmapViewOfFile(ByVal lpBaseAddress As IntPtr) As Integer
    End Function
    <DllImport("kernel32", EntryPoint:="WriteFile", ExactSpelling:=True, CharSet:=CharSet.Ansi, SetLastError:=True)> _
    Public Shared Function WriteFile(ByVal hFile As Integer, <MarshalAs(UnmanagedType.AnsiBStr)> ByRef lpBuffer As String, ByVal nNumberOfBytesToWrite As Integer, ByRef lpNumberOfBytesWritten As Integer, <MarshalAs(UnmanagedType.Struct)> ByRef lpOverlapped As OVERLAPPED) As Integer
    End Function
    ''' <summary>
    ''' RtlMoveMemory from a VB string into the mapped view. VBByRefStr marshals the string as an
    ''' ANSI buffer, so ByteLen counts single-byte characters.
    ''' </summary>
    <DllImport("kernel32", EntryPoint:="RtlMoveMemory", ExactSpelling:=True, CharSet:=CharSet.Ansi, SetLastError:=True)> _
    Public Shared Sub CopyMemory(ByVal pDst As IntPtr, <MarshalAs(UnmanagedType.VBByRefStr)> ByRef pSrc As String, ByVal ByteLen As Integer)
    End Sub
    ''' <summary>
    ''' RtlMoveMemory from the mapped view back into a VB string. The string must already hold at
    ''' least ByteLen characters; btnTool_Click keeps it at 2498 for this.
    ''' </summary>
    <DllImport("kernel32", EntryPoint:="RtlMoveMemory", ExactSpelling:=True, CharSet:=CharSet.Ansi, SetLastError:=True)> _
    Public Shared Sub CopyMemoryStr(<MarshalAs(UnmanagedType.VBByRefStr)> ByRef pDst As String, ByVal pSrc As IntPtr, ByVal ByteLen As Integer)
    End Sub

    Public Const INVALID_HANDLE_VALUE As Integer = -1
    Public Const PAGE_READWRITE As Integer = 4
    ''' <summary>
    ''' Passed as the access mask to MapViewOfFile. It has the same value as FILE_MAP_WRITE.
    ''' </summary>
    Public Const SECTION_MAP_WRITE As Integer = 2
    Public Const SECTION_MAP_READ As Integer = 4
    Public Const FILE_MAP_WRITE As Integer = 2
    Public Const FILE_MAP_READ As Integer = 4

    ''' <summary>
    ''' Size of the named mapping in bytes (64 KiB). Only the first 2498 bytes are exchanged with
    ''' the calibration program.
    ''' </summary>
    Private Const SHAREDMEM_SIZE As Integer = 65536

#Region "Translated strings"
    ''' <summary>
    ''' Each DTXT_ constant is the English text passed to FMain.Dictionary.GetText together with the
    ''' matching TXT_ key, by LoadLanguage and by the message boxes.
    ''' </summary>
    Private Const DTXT_TABLE_SAVE As String = "&Save"
    Private Const DTXT_TABLE_EXIT As String = "&Exit"
    Private Const DTXT_SETUP_MANAGEMENT As String = "Setup's management"
    Private Const DTXT_SUP_VALUE As String = "Value"
    Private Const DTXT_SUP_ELEMENT As String = "Element"
    Private Const DTXT_SUP_HEADERS As String = "Headers"
    Private Const DTXT_SUP_EXPORT As String = "Export"
    Private Const DTXT_SUP_IMPORT As String = "Import"
    Private Const DTXT_CALIB As String = "Calibration"
    Private Const DTXT_SAVEEXIT As String = "Save && Exit"
    Private Const DTXT_TABLE_SEND As String = "Send"
    Private Const DTXT_TABLE_GET As String = "Get"
    Private Const DTXT_DB_NAME As String = "Name"
    Private Const DTXT_DB_NOTES As String = "Notes"
    Private Const DTXT_PRN_CONFAILED As String = "Connection Failed!"
    Private Const DTXT_COMMUNICATION_ERROR As String = "COMMUNICATION ERROR"
    Private Const DTXT_SETUP_COM_ERROR As String = "A communication error has occured!" & vbCrLf & _
        "Check that the scale is connected and that it is in the setup" & vbCrLf & _
        "environment (turn on the scale and press the Tare key)."
    Private Const DTXT_TRY_GOTOSETUP As String = "The scale is not in the setup environment." & vbCrLf & _
        "Try to enter in setup environment?"
    Private Const DTXT_SUP_MUSTGET As String = "You must get the setup before continuing!!"
    Private Const DTXT_SUP_PROCERROR As String = "ERROR PROCEDURE"
    Private Const DTXT_CONNECTION_ERROR As String = "Connection failed!"
    Private Const DTXT_SUP_LEGAL As String = "The Connected scale is legal for trade." & vbCrLf & _
        "Some parameters are read only!!"
    Private Const DTXT_SUP_SETUP As String = "Setup"
    Private Const DTXT_SU_ASK_SAVE As String = "Save changes?"
    Private Const DTXT_SUP_INSNAME As String = "Insert setup's name please"
    Private Const DTXT_SUP_CONTINUE As String = "You must get the setup before continuing!!"
    Private Const DTXT_WAIT_LOAD As String = "Wait..."
    Private Const DTXT_SETUP_CREATED As String = "Setup created on"
    Private Const DTXT_SETUP_MODIFIED As String = "Setup modified on"
    Private Const DTXT_XML_ERROR As String = "Error in the XML file connected to the configuration"
    Private Const DTXT_NO_APPLICATION As String = "The application file does not exist." & vbCrLf & _
        "A new installation of the product should resolve the problem."
    Private Const DTXT_SETUP_NOT_AVAILABLE As String = "To manage the setup of the scale a missing file is necessary." & vbCrLf & _
        "Get from the manifacturer the xml file related to this version of the scale." & vbCrLf & _
        "Without this file it is only possible to save part of the setup." & vbCrLf & _
        "Continue?"
    Private Const DTXT_SETUP_EXPORT As String = "Setup export file"
#End Region
#Region "Translated strings"
    Private Const DTXT_SETUP_IMPORT As String = "Setup import file"
    Private Const DTXT_OUT_OF_RANGE_VALUE As String = "Out of range value"
#End Region
#Region "Translated strings"
    Private Const DTXT_SHARED_VALUE_MODIFIED As String = "Shared value modified"
    Private Const DTXT_NEW_ELEMENT As String = "New parameter"
#End Region
#Region "Translated strings"
    Private Const DTXT_NEW_ELEMENTS As String = "In the imported setup some parameters miss. Look at the red ones."
    Private Const DTXT_NO_VALUES As String = "In the imported setup some parameters have a wrong value. Look at the orange ones."
    Private Const DTXT_MINMAX_CHANGED As String = "In some parameters the minimum and/or maximum values are changed. Look at the green ones."
#End Region
#Region "Translated strings"
    Private Const DTXT_SUWRONG As String = "There are setup wrong values. Continue anyway?"
    Private Const DTXT_NOT_FOUND_VALUE As String = "Not found value"
#End Region
#Region "Translated strings"
    Private Const DTXT_CHANGED_MINMAX As String = "Different min/max values"
    Private Const DTXT_ASK_SAVEEXIT As String = "Save the setup in the connected scale instrument and restart the scale?"
    Private Const DTXT_SAVEEXIT_ERROR As String = "Save && exit failed"
#End Region
#Region "Translated strings"
    Private Const DTXT_SELECT_FIELDS As String = "Select fields to send or export"
#End Region
#Region "Translated strings"
    Private Const DTXT_NO_SELECTION As String = "Selection fields enabled but no fields are selected!"
    Private Const DTXT_SEARCH_REC As String = "Search"
    Private Const DTXT_FOUND_TEXT As String = "Found text"
    Private Const DTXT_CLEAR_FOUND_TEXT As String = "Clear found text selections"
#End Region


#Region "Translated strings"
    ''' <summary>
    ''' Prompt shown by IsScaleInSetupEnvironment when entering setup reports result 7. The text
    ''' after the bar is part of the same message passed to FText.
    ''' </summary>
    Private Const DTXT_SETUP_PW As String = "Setup protetto da passwrod.|Inserire la password per continuare."
#End Region

    ''' <summary>
    ''' Thrown from txtValue_TextChanged when the element definitions are missing and the user
    ''' declines to go on. Load catches it and closes the form without the XML error box.
    ''' </summary>
    Public Class NotVailableSetupException
        Inherits Exception
    End Class

    ''' <summary>
    ''' Starts with ReadParameter False, so a scale with a nonzero write address must be read before
    ''' a send is allowed.
    ''' </summary>
    Public Sub New()
        MyBase.New()

        'This call is required by the Windows Form Designer.
        InitializeComponent()

        'Add any initialization after the InitializeComponent() call
        ReadParameter = False
    End Sub

    Public Property ReadParameter() As Boolean
        Get
            Return m_ReadParameter
        End Get
        Set(ByVal Value As Boolean)
            m_ReadParameter = Value
        End Set
    End Property

    ''' <summary>
    ''' File imported at the end of Load, after the layout is built and any caller flags have been
    ''' painted.
    ''' </summary>
    Public Property XmlToImport() As String
        Get
            Return mXmlToImport
        End Get
        Set(ByVal value As String)
            mXmlToImport = value
        End Set
    End Property

    ''' <summary>
    ''' Unattended send. Load hides the interactive buttons, clicks Send, optionally clicks Save
    ''' &amp; Exit, and closes the form.
    ''' </summary>
    Public Property SendAfterLoad() As Boolean
        Get
            Return mSendAfterLoad
        End Get
        Set(ByVal value As Boolean)
            mSendAfterLoad = value
        End Set
    End Property

    ''' <summary>
    ''' When set together with SendAfterLoad, Save &amp; Exit runs after the send without the
    ''' confirmation question.
    ''' </summary>
    Public Property SaveAfterSend() As Boolean
        Get
            Return mSaveAfterSend
        End Get
        Set(ByVal value As Boolean)
            mSaveAfterSend = value
        End Set
    End Property

    Public Property EnterSetup() As Boolean
        Get
            Return mEnterSetup
        End Get
        Set(ByVal value As Boolean)
            mEnterSetup = value
        End Set
    End Property

    ''' <summary>
    ''' Passed as the fourth argument of ScanPort.Verify_Port, and only by the Send button.
    ''' </summary>
    Public Property AskRelf() As Boolean
        Get
            Return mAskRelf
        End Get
        Set(ByVal value As Boolean)
            mAskRelf = value
        End Set
    End Property

    ''' <summary>
    ''' Unattended read. Load clicks Get, then runs SaveSetup whatever the read returned, and
    ''' closes.
    ''' </summary>
    Public Property ReadAfterLoad() As Boolean
        Get
            Return mReadAfterLoad
        End Get
        Set(ByVal value As Boolean)
            mReadAfterLoad = value
        End Set
    End Property

    ''' <summary>
    ''' Result of WriteSetup in the last Send. It stays False when Send stopped before writing.
    ''' </summary>
    Public ReadOnly Property SendSuccess() As Boolean
        Get
            Return mSendSuccess
        End Get
    End Property

    ''' <summary>
    ''' Result of ReadSetup in the last Get.
    ''' </summary>
    Public ReadOnly Property LastReadOk() As Boolean
        Get
            Return mLastReadOk
        End Get
    End Property

    ''' <summary>
    ''' The &amp;H200 class style (CS_NOCLOSE) disables the window's Close command and its title-bar
    ''' button.
    ''' </summary>
    Protected Overrides ReadOnly Property CreateParams() As CreateParams
        Get
            Dim myCP As CreateParams = MyBase.CreateParams
            myCP.ClassStyle = &H200 'CS_NOCLOSE
            Return (myCP)
        End Get
    End Property

    ''' <summary>
    ''' Stores the scale and optional setup, sizes the form, and shows it modally. It returns True
    ''' only if SaveSetup ran. A Nothing SetupToEdit keeps the current TSetup, so one must already
    ''' be set.
    ''' </summary>
    Public Function EDIT(ByVal sc As Scale, Optional ByVal SetupToEdit As Setup = Nothing, Optional ByVal new_params As SetupElements = Nothing) As Boolean
        m_Scale = sc
        If Not m_Scale Is Nothing Then
            ' Read once here and reused for every field built in the layout pass.
            m_CodePage = m_Scale.GetCodePage
        End If
        If SetupToEdit IsNot Nothing Then
            TSetup = SetupToEdit
        End If
        Width = Screen.PrimaryScreen.WorkingArea.Width
        Height = Screen.PrimaryScreen.WorkingArea.Height - 35
        Top = Screen.PrimaryScreen.WorkingArea.Top
        mNewParams = new_params
        ' ShowDialog blocks until the form is hidden or closed. All loading, communication and
        ' automatic actions run inside that call, from the Load handler and the buttons.
        Me.ShowDialog()
        Me.Close()
        Return bFlag
    End Function

    Private Sub Fsetup_Load(ByVal sender As System.Object, ByVal e As EventArgs) Handles MyBase.Load
        ' Overrides the working-area size set by EDIT with the full screen bounds, less 50 pixels.
        Me.Width = Screen.PrimaryScreen.Bounds.Width
        Me.Height = Screen.PrimaryScreen.Bounds.Height - 50
        LoadLanguage()
        ' The configuration is deserialised on each load. Only EnumerateSetupSteps is taken from
        ' it here.
        Dim config_ser As Configuration = Configuration.DeSerializeConfiguration()
        mEnumerateSteps = config_ser.EnumerateSetupSteps
        ' Unattended sends hide every button a user could press while Load drives the form.
        If mSendAfterLoad Then
            Me.cmdGet.Visible = False
            Me.cmdImport.Visible = False
            Me.cmdExport.Visible = False
            Me.btnTool.Visible = False
            Me.btnExportValues.Visible = False
            Me.cmdOk.Visible = False
            Me.cmdCancel.Visible = False
        End If

        If Not TSetup Is Nothing Then
            ' Firmware_Release is compared as a string. Hardware "02" with release "02" gives
            ' bOldDFW and bDFW both True, and release "05" gives only bDFW. A firmware name
            ' starting with DFW06 or DFWKR06 forces the newer variant (bDFW True, bOldDFW False)
            ' whenever bDFW was False or bOldDFW was True.
            bOldDFW = (TSetup.Scale.Version.Hardware_Version = "02" And TSetup.Scale.Version.Firmware_Release < "03")
            bDFW = (TSetup.Scale.Version.Hardware_Version = "02")
            If Not bDFW Or bOldDFW Then
                If Mid(TSetup.Scale.Version.Firmware_Name, 1, 5) = "DFW06" Or Mid(TSetup.Scale.Version.Firmware_Name, 1, 7) = "DFWKR06" Then
                    bDFW = True
                    bOldDFW = False
                End If
            End If
        End If
        ' Tab's setup
        Me.TabControl1.TabPages.RemoveAt(1)
        ' Each RemoveAt shifts later pages left. Starting from designer pages P0..P3, the first
        ' call removes P1 and this call removes P3, leaving P0, P2. Unless the firmware is the old
        ' variant, P2 is also removed.
        Me.TabControl1.TabPages.RemoveAt(2)
        If Not bOldDFW Then
            Me.TabControl1.TabPages.RemoveAt(1)
        End If
        'Fill data
        Me.txtName.Text = TSetup.Name
        Me.txtNotes.Text = TSetup.Notes
        Me.TabControl1.SelectedTab = Me.TabControl1.TabPages.Item(0)

        ' Shows the form and pumps messages so the window is painted before the long decoding and
        ' layout below.
        MyBase.Show()
        Application.DoEvents()
        EnableKeys(False)
        SetCursor(Cursors.WaitCursor)
        ' The stored value is kept in lval. The setup is reset to "0" with SetDefault on and
        ' SetupString empty; these shared SetupElement flags are set before the layout pass and
        ' read back after it.
        Dim lval As String = TSetup.Value
        SetupElement.SetDefault = True
        TSetup.Value = "0"
        SetupElement.SetupString = ""

        ' Writing txtValue raises TextChanged synchronously, and the first nonempty text builds
        ' all the tabs. A NotVailableSetupException from that pass closes the form silently; any
        ' other exception is reported as an XML error before closing.
        Try
            Me.TabControl1.SuspendLayout()
            Me.txtValue.Text = TSetup.Value
            Me.TabControl1.ResumeLayout()
        Catch exc As NotVailableSetupException
            Me.Close()
            Exit Sub
        Catch exc As Exception
            Dim msg As String = FMain.Dictionary.GetText("TXT_XML_ERROR", DTXT_XML_ERROR)
            msg += " (" & exc.Message & ")"
            MessageBox.Show(Me, msg, Product.ProductName, MessageBoxButtons.OK, MessageBoxIcon.Error)
            Me.Close()
            Exit Sub

        End Try
        'Popola la maschera con i parametri ricevuti
        If Not mOnlyStore Then
            If SetupElement.SetDefault Then
                Dim setupstr As String = SetupElement.SetupString
                TSetup.MakeMot(setupstr, TSetup.Elements.SetupFlashAreaSize)
                SetupElement.SetupString = ""
                Me.TabControl1.SuspendLayout()
                Me.txtValue.Text = TSetup.Value
                Me.TabControl1.ResumeLayout()
                SetupElement.SetDefault = False
            End If
            If Not IsNothing(lval) AndAlso Not lval = "" Then
                TSetup.ImportMot(lval)
                SetupElement.SetupString = ""
                Me.TabControl1.SuspendLayout()
                Me.txtValue.Text = TSetup.Value
                Me.TabControl1.ResumeLayout()
            End If
        Else
            ' Only-store mode: the raw value is put back unchanged, because there are no fields to
            ' rebuild it from.
            TSetup.Value = lval
        End If

        ' Baseline for the "modified" note in SaveSetup. It is taken after defaults and the stored
        ' value have been applied.
        m_OrigSetup = TSetup.Value
        m_SetupSaved = False
        ' The raw editor page is fed only for the newer non-DFW variant whose COM_Data has "1" as
        ' its fourth character. The length test keeps Substring(3, 1) in range. m_Scale must be
        ' present when both DFW flags are False.
        If Not bOldDFW AndAlso Not bDFW AndAlso m_Scale.Version.COM_Data.Length >= 4 AndAlso m_Scale.Version.COM_Data.Substring(3, 1) = "1" Then
            Me.USetupEditor1.Value = TSetup.Value.ToString
        End If

        SetCursor(Cursors.Default)
        EnableKeys(True)
        ' Loading itself raised change events, so Save is switched off again. Only real edits,
        ' name or notes changes, or a differing read re-enable it.
        Me.cmdOk.Enabled = False

        ' Copies the caller's flags element by element (same index in both collections). They are
        ' then painted without a message box.
        If Not mNewParams Is Nothing Then
            For y As Integer = 0 To TSetup.Elements.Count - 1
                If mNewParams.Item(y).NotFound = True Then
                    TSetup.Elements.Item(y).NotFound = True
                End If
                If mNewParams.Item(y).NotFoundValue = True Then
                    TSetup.Elements.Item(y).NotFoundValue = True
                End If
                If mNewParams.Item(y).ChangedInterval = True Then
                    TSetup.Elements.Item(y).ChangedInterval = True
                End If
            Next y
            CheckNotFoundSetupElements(True)
        End If

        If Not mOnlyStore AndAlso MMain.Mode = MMain.ModeFunction.Supervisor Then
            btnExportValues.Visible = True
        End If

        cmdHelp.Visible = Not mOnlyStore

        ' Imported after the flags above so that its own not-found colours and message follow
        ' them.
        If Not mXmlToImport Is Nothing AndAlso mXmlToImport <> "" Then
            Import(mXmlToImport)
        End If


        ' Send's click handler runs synchronously. By the time Close is called, the write (and the
        ' save-and-restart when requested) has finished; Exit Sub skips the interactive checks
        ' below.
        If mSendAfterLoad Then
            Application.DoEvents()
            cmdSend.PerformClick()
            If mSaveAfterSend Then
                btnSaveExit.PerformClick()
            End If
            Me.Close()
            Exit Sub
        ElseIf mReadAfterLoad Then
            Application.DoEvents()
            cmdGet.PerformClick()
            SaveSetup()
            Me.Close()
            Exit Sub
        End If

        ' A new default setup with no stored value is read from the scale at once. If that read
        ' fails the form closes; if it succeeds the later save gets a "created" note.
        If TSetup.Name = "Setup #1" Then
            If lval Is Nothing OrElse lval = "" Then
                cmdGet.PerformClick()
                If mLastReadOk Then
                    mForceRead = True
                Else
                    Me.Close()

                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Reads the setup from the scale: waits out the inter-transfer gap, finds the port, checks
    ''' OIML state, commits the fields, then reads.
    ''' </summary>
    Private Sub cmdGet_Click(ByVal sender As System.Object, ByVal e As EventArgs) Handles cmdGet.Click
        MMain.CommunicationFlag = True
        Dim scan As New ScanPort
        EnableKeys(False)
        Me.Cursor = Cursors.WaitCursor
        ' Polls every 100 ms until WAIT_BETWEEN_RXTX seconds have passed since the last transfer.
        ' For example, a Get 1 s after a send waits about 1.5 s more.
        If m_LastTxRx >= 0 Then
            While Math.Abs(DateAndTime.Timer - m_LastTxRx) < WAIT_BETWEEN_RXTX
                Threading.Thread.Sleep(100)
            End While
        End If
        If scan.Verify_Port(TSetup.Scale.Version, True, False, False) Then
            m_SerialPort = scan.FoundSerialPort

            ' Runs before the read so AddressWriteSetup and the OIML marks on the fields are
            ' current when the read's value is spread over them.
            CheckOiml()
            ' A setup with no value gets "0" first, so SaveElement and the read start from a
            ' defined value.
            If IsNothing(TSetup.Value) OrElse TSetup.Value = "" Then
                TSetup.Value = "0"
                txtValue.Text = TSetup.Value
            End If
            ' The fields are committed into TSetup.Value before reading, and the result is
            ' mirrored into txtValue, so the read starts from what the screen shows.
            TSetup.SaveElement(True)
            txtValue.Text = TSetup.Value
            System.Threading.Thread.Sleep(100) 'prima di inviare un comando seguente ad una readTwoWire,da problemi improbabili sullo strumento
            mLastReadOk = ReadSetup()
            ReadParameter = True
            ' Taken only after a successful port check. A failed Verify_Port leaves the previous
            ' timestamp.
            m_LastTxRx = DateAndTime.Timer
        End If
        Me.Cursor = Cursors.Default
        EnableKeys(True)
        ' The port is closed only when ScanPort found it closed, so a port the caller keeps open
        ' stays open.
        If scan.WasOpen = False Then scan.FoundSerialPort.Close()
        MMain.CommunicationFlag = False
    End Sub

    ''' <summary>
    ''' Reads the setup into TSetup and returns the last Read result. After a failure with
    ''' LastException 3, IsScaleInSetupEnvironment is asked: if the scale is now in setup the read
    ''' is repeated, otherwise (not in setup or communication error) the loop ends with False. Any
    ''' other failure shows the communication error once and ends. The port is closed at the end
    ''' only if this method opened it.
    ''' </summary>
    Private Function ReadSetup() As Boolean
        Dim portbak As Dallaza.Communication.SerialPort
        Dim WasOpen As Boolean
        Dim ret As Boolean
        Dim exit_loop As Integer = 0
        portbak = m_SerialPort
        ' WasOpen holds whether the port was already open; the port is closed at the end only if
        ' this method opened it.
        WasOpen = m_SerialPort.IsOpen
        If Not portbak.IsOpen Then portbak.Open()
        If portbak.IsOpen Then

            Do
                'Legge dallo strumento precedentemente connesso
                ret = TSetup.Read(portbak)
                If ret Then
                    exit_loop = 0
                    ' A read during the OIML-only pass, or one that returns what is already shown,
                    ' does not enable Save. Writing txtValue still runs TextChanged and so
                    ' UpdateElements with the current mode flags.
                    Dim updated As Boolean = (Not mReadOimlParameters AndAlso txtValue.Text <> TSetup.Value)
                    txtValue.Text = TSetup.Value
                    If updated Then
                        setup_changed()
                    End If
                Else
                    If (TSetup.LastException = 3) Then
                        Select Case IsScaleInSetupEnvironment(True, m_SerialPort, False)
                            Case INSETUP_ANSWER.SCALE_COMM_ERROR
                                MessageBox.Show(Me, FMain.Dictionary.GetText("TXT_SETUP_COM_ERROR", DTXT_SETUP_COM_ERROR), FMain.Dictionary.GetText("TXT_COMMUNICATION_ERROR", DTXT_COMMUNICATION_ERROR), MessageBoxButtons.OK, MessageBoxIcon.Error)
                                exit_loop = 0
                            Case INSETUP_ANSWER.SCALE_IN_SETUP
                                exit_loop = 1
                            Case INSETUP_ANSWER.SCALE_NON_IN_SETUP
                                exit_loop = 0
                        End Select
                    Else
                        exit_loop = 0
                        MessageBox.Show(Me, FMain.Dictionary.GetText("TXT_SETUP_COM_ERROR", DTXT_SETUP_COM_ERROR), FMain.Dictionary.GetText("TXT_COMMUNICATION_ERROR", DTXT_COMMUNICATION_ERROR), MessageBoxButtons.OK, MessageBoxIcon.Error)
                    End If
                End If
            Loop While exit_loop > 0

        End If
        If WasOpen = False Then portbak.Close()
        Return ret
    End Function

    ''' <summary>
    ''' cmdSend follows whether any setup text exists, regardless of Mode. For example, an empty
    ''' txtValue keeps Send disabled even when Save is enabled.
    ''' </summary>
    Private Sub EnableSave(ByVal Mode As Boolean)
        cmdOk.Enabled = Mode
        If txtValue.Text.Length > 0 Then
            cmdSend.Enabled = True
        Else
            cmdSend.Enabled = False
        End If

    End Sub

    ''' <summary>
    ''' Disabling the keys also shows the progress bar from 0, so every long operation wrapped in
    ''' EnableKeys(False)/(True) shows progress.
    ''' </summary>
    Private Sub EnableKeys(ByVal Mode As Boolean)
        cmdSend.Enabled = Mode
        cmdGet.Enabled = Mode
        cmdCancel.Enabled = Mode
        ProgressBar1.Value = 0
        ProgressBar1.Visible = Not Mode
    End Sub

    ''' <summary>
    ''' Has two roles. The first nonempty text builds every tab and field from the setup elements;
    ''' later texts only push the value into the existing fields through UpdateElements. Writes made
    ''' with bOnSave set, and all writes in only-store mode, are ignored.
    ''' </summary>
    Private Sub txtValue_TextChanged(ByVal sender As System.Object, ByVal e As EventArgs) Handles txtValue.TextChanged
        If bOnSave = False AndAlso Not mOnlyStore Then
            ' During the read before a partial send the value changes but the user has not edited
            ' anything, so Save stays as it was.
            If mReadNotSelectedParameters = False Then EnableSave(True)
            SetCursor(Cursors.WaitCursor)
            If txtValue.Text.Length > 0 Then
                If bFormLoaded Then
                    TSetup.UpdateElements(mReadOimlParameters, AddressWriteSetup, mReadNotSelectedParameters)
                Else
                    ' Set before the layout starts, so txtValue writes made while building are
                    ' treated as plain updates and do not start a second layout.
                    bFormLoaded = True  'avoid double update of setup fields
                    TabControl1.Visible = False
                    Me.pnlWait.Visible = True
                    ' Centres the wait panel in the form while the tab control is hidden during
                    ' the build.
                    pnlWait.Left = (Me.Width - pnlWait.Width) \ 2
                    pnlWait.Top = (Me.Height - pnlWait.Height) \ 2
                    System.Windows.Forms.Application.DoEvents()
                    ProgressBar1.Value = 0
                    ProgressBar1.Visible = True
                    ' A False result means no element definitions exist. A stored setup (ID > 0)
                    ' silently switches to only-store mode; otherwise the user is asked, and
                    ' refusing throws NotVailableSetupException to Load.
                    Dim load_state As Boolean = TSetup.LoadElement()
                    ProgressBar1.Visible = False
                    If load_state = False Then
                        pnlWait.Visible = False
                        TabControl1.Visible = True

                        If Not TSetup Is Nothing AndAlso TSetup.ID > 0 Then
                            mOnlyStore = True
                            Exit Sub
                        ElseIf MessageBox.Show(FMain.Dictionary.GetText("TXT_SETUP_NOT_AVAILABLE", DTXT_SETUP_NOT_AVAILABLE), Product.ProductName, MessageBoxButtons.YesNo, MessageBoxIcon.Question) = Windows.Forms.DialogResult.Yes Then
                            mOnlyStore = True
                            Exit Sub
                        Else
                            Throw New NotVailableSetupException()
                        End If


                    End If

                    Dim SetupElements As SetupElements = TSetup.Elements
                    Dim element As SetupElement
                    Dim UField As UFieldSetup
                    Dim USeparator As UFieldSeparator
                    Dim field_top As Integer = TOP_LINE
                    Dim cat_name, position As String
                    Dim precedent_category As String = ""
                    Dim precedent_position As String = ""
                    Dim bCategoryAdded As Boolean
                    Dim Tab As TabPage = Nothing
                    Dim tabIsPresent As Boolean
                    Dim i As Integer
                    Dim ctl As Control
                    Dim arrcode, arrpos As String()
                    Dim catrows As Integer = -1
                    Dim catcoloumn As Integer = -1
                    Dim catwidth As Integer = -1
                    Dim catalign As SetupElement.TextAlign = SetupElement.TextAlign.ALIGN_LEFT
                    Dim notes_tab As TabPage = Nothing
                    ' These column-layout variables are declared once, so their values carry from
                    ' one tab to the next. Only max_left is reset at the start of each tab's
                    ' column pass.
                    Dim prev_col As Integer,
                    left_base As Integer,
                    prevleft As Integer,
                    max_col As Integer,
                    max_left As Integer
                    If Not SetupElements Is Nothing Then
                        ' Starts as an empty page and is replaced by the designer notes tab when
                        ' one has the notes caption. If none matches, an empty page is appended as
                        ' the last tab.
                        notes_tab = New TabPage 'for keep the last
                        For Each ctab As TabPage In TabControl1.TabPages
                            If ctab.Text = notes_text Then
                                notes_tab = ctab
                                Exit For
                            End If
                        Next ctab
                        ' All pages are removed and rebuilt from the elements. The notes page
                        ' survives only through notes_tab.
                        TabControl1.TabPages.Clear()
                        ProgressBar1.Value = 0
                        ProgressBar1.Visible = True

                        ' Each element is handled inside its own Try with an empty Catch, so an
                        ' element that fails (for example a non-numeric position) is skipped and
                        ' the layout goes on.
                        For Each element In SetupElements
                            Try
                                i += 1
                                ' Percent of elements processed. For example, element 25 of 200
                                ' gives 25·100 \ 200 = 12.
                                ProgressBar1.Value = (i * 100) \ SetupElements.Count
                                ' Dummy, checksum and invisible elements get no field. They still
                                ' count for the progress bar.
                                If element.Description = "dummy" OrElse element.Description = "CHECKSUM" OrElse Not element.Visible Then Continue For
                                cat_name = element.Category.ToString
                                position = element.CatPosition.ToString
                                catrows = element.CatRows
                                catcoloumn = element.CatColoumns
                                catwidth = element.CatWidth
                                catalign = element.CatAlign
                                '''''''''''''''''''''
                                '   Separator stuff
                                '''''''''''''''''''''
                                bCategoryAdded = False
                                ' The category is split on "\": part 1 is the tab caption and part
                                ' 2 is a separator group. Part 0 is ignored. For a category
                                ' "x\Scale\Zero", the tab is "Scale" and the group is "Zero". A
                                ' separator is wanted only when the group differs from the
                                ' previous element's group.
                                arrcode = cat_name.Split("\"c)
                                If arrcode.Length > 1 Then
                                    cat_name = arrcode(1).Trim
                                    If arrcode.Length > 2 Then
                                        If precedent_category <> arrcode(2) Then
                                            precedent_category = arrcode(2)
                                            bCategoryAdded = True
                                        End If
                                    Else
                                        precedent_category = ""
                                    End If
                                Else
                                    precedent_category = ""
                                End If

                                ' CatPosition follows the same pattern: part 1 becomes the tab's
                                ' order code (first value in Tab.Tag) and part 2 the separator's
                                ' position, used for ordering separators and for tab indices.
                                arrpos = position.Split("\"c)
                                If arrpos.Length > 1 Then
                                    position = arrpos(1).Trim
                                    If arrpos.Length > 2 Then
                                        If precedent_position <> arrpos(2).Trim Then
                                            precedent_position = arrpos(2).Trim
                                        End If
                                    Else
                                        precedent_position = ""
                                    End If
                                Else
                                    precedent_position = ""
                                End If
                                tabIsPresent = False
                                Dim it_is_reinserted_separator As Boolean = False
                                Dim reinserted_top As Boolean = False
                                Dim reinserted_separator_top As Integer
                                Dim old_separator_top As Integer
                                field_top = TOP_LINE
                                ' Tabs are matched by caption, so two categories with the same
                                ' part 1 share one page.
                                For Each Tab In TabControl1.TabPages
                                    If Tab.Text = cat_name Then
                                        tabIsPresent = True
                                        Exit For
                                    End If
                                Next Tab

                                If Not tabIsPresent Then
                                    ' A new page records "order,rows,columns" in Tag, for example
                                    ' "2,12,3". These values drive the tab ordering and the column
                                    ' layout later. A new page whose element has a group always
                                    ' starts with a separator.
                                    Tab = New TabPage(cat_name)
                                    Tab.AutoScroll = True
                                    Tab.SetAutoScrollMargin(5, 5)
                                    Tab.Tag = position & "," & catrows & "," & catcoloumn
                                    TabControl1.TabPages.Add(Tab)
                                    If precedent_category.Length > 0 Then
                                        bCategoryAdded = True
                                    End If
                                Else
                                    ' On an existing page, the scan finds the lowest control's Top
                                    ' and any separator already carrying this group. When there is
                                    ' one, it also finds the nearest separator below it, where the
                                    ' new field will be inserted.
                                    old_separator_top = TOP_LINE
                                    For Each ctl In Tab.Controls
                                        If ctl.Name = "UFieldSeparator" Then
                                            USeparator = DirectCast(ctl, UFieldSeparator)
                                            If precedent_category.ToString <> "" Then
                                                If USeparator.Label1.Text = precedent_category.ToString Then
                                                    it_is_reinserted_separator = True
                                                    old_separator_top = USeparator.Top
                                                End If
                                            End If
                                        End If
                                        If it_is_reinserted_separator Then
                                            If ctl.Name = "UFieldSeparator" Then
                                                USeparator = DirectCast(ctl, UFieldSeparator)
                                                If precedent_category.ToString <> "" Then
                                                    If USeparator.Label1.Text <> precedent_category.ToString Then
                                                        If USeparator.Top > old_separator_top Then
                                                            If Not reinserted_top OrElse USeparator.Top < reinserted_separator_top Then
                                                                reinserted_top = True
                                                                reinserted_separator_top = USeparator.Top
                                                            End If
                                                        End If
                                                    End If
                                                End If
                                            End If
                                        End If
                                        If field_top < ctl.Top Then field_top = ctl.Top
                                    Next ctl
                                    ' Places the new row 24 pixels under the lowest existing
                                    ' control.
                                    If Tab.Controls.Count > 0 Then field_top += 24
                                End If
                                If bCategoryAdded AndAlso Not it_is_reinserted_separator Then
                                    USeparator = New UFieldSeparator(precedent_category.ToString, precedent_position.ToString, catwidth, catalign)
                                    USeparator.Element = element
                                    USeparator.Top = field_top
                                    old_separator_top = field_top
                                    field_top += 24
                                    Tab.Controls.Add(USeparator)
                                Else
                                    ' A group that already exists on the page gets its field
                                    ' inside that group. Every control at or below the next
                                    ' separator moves down 24 pixels, and the field takes the
                                    ' freed slot. For example, with group A at 10, fields at 34
                                    ' and 58, and group B at 82, a new A field goes to 82 and B
                                    ' moves to 106.
                                    If it_is_reinserted_separator Then
                                        If reinserted_top Then
                                            For Each ctl In Tab.Controls
                                                If ctl.Top >= reinserted_separator_top Then
                                                    ctl.Top += 24
                                                End If
                                            Next ctl
                                            field_top = reinserted_separator_top
                                        End If
                                    End If
                                End If

                                '''''''''''''''''''''
                                '   Field Setup stuff
                                '''''''''''''''''''''
                                UField = New UFieldSetup(element, m_CodePage, FMain.Dictionary.Language, mEnumerateSteps)
                                AddHandler UField.SelectionChanged, AddressOf FieldSelectionChangedHandler
                                element.SetupField = UField
                                ' The tab index combines the separator position and the element
                                ' position. With separator position 2 and Position 7 the index is
                                ' 2·50 + 7 = 107. A negative Position leaves the default index.
                                If element.Position >= 0 Then
                                    Dim tab_no As Integer = 0
                                    If precedent_position <> "" Then
                                        If Integer.Parse(precedent_position) >= 0 Then
                                            tab_no = Integer.Parse(precedent_position)
                                        End If
                                    End If
                                    UField.TabIndex = (tab_no * 50) + element.Position
                                End If
                                UField.Father = Me
                                UField.Top = field_top
                                UField.FieldTabPage = Tab
                                Tab.Controls.Add(UField)
                                ' ordinamento dei campi all interno delle righe create da separatore
                                Dim RowField() As UFieldSetup = Nothing
                                Dim rfidx As Integer = 0
                                Dim rfadd As Boolean = False
                                Dim min_top As Integer = -1
                                For Each ctl In Tab.Controls
                                    If ctl.Name = "UFieldSetup" And ctl.Top >= old_separator_top And (Not reinserted_top OrElse ctl.Top <= reinserted_separator_top) Then
                                        UField = DirectCast(ctl, UFieldSetup)
                                        If UField.Element.Position >= 0 Then
                                            rfadd = True
                                            ReDim Preserve RowField(rfidx)
                                            RowField(rfidx) = UField
                                            rfidx += 1
                                            If min_top < 0 OrElse UField.Top < min_top Then
                                                min_top = UField.Top
                                            End If
                                        Else
                                            rfadd = False
                                            Exit For
                                        End If
                                    End If

                                Next ctl
                                ' aggiorna l ordine dei campi dopo che sono stati caricati tutti
                                If rfadd Then
                                    Array.Sort(Of UFieldSetup)(RowField)
                                    For rf As Integer = 0 To RowField.Length - 1
                                        If Not IsNothing(RowField(rf)) Then
                                            RowField(rf).Top = min_top
                                            min_top += 24
                                        End If
                                    Next
                                End If

                            Catch exc As Exception
                            End Try
                        Next element

                        ' aggiorna l ordine dei separatori nelle singole tab
                        For kt As Integer = 0 To TabControl1.TabPages.Count - 1
                            ' Second pass per tab, run only when some separator has a numeric
                            ' position. The blocks (a separator and the controls beneath it up to
                            ' the next separator) are re-emitted in position order and stacked
                            ' again from TOP_LINE.
                            Dim SepArr() As CSeparator = Nothing    ' array contenitore separatori localizzato sulla tab
                            Dim cont_seps As Integer = 0            ' contatore separatori localizzati sulla tab
                            Dim created_container As Boolean = False
                            Tab = TabControl1.TabPages(kt)
                            For Each ctl In Tab.Controls
                                If ctl.Name = "UFieldSeparator" Then
                                    USeparator = DirectCast(ctl, UFieldSeparator)
                                    Dim separator_pos As Integer
                                    If USeparator.Position <> "" Then
                                        separator_pos = Integer.Parse(USeparator.Position)
                                        created_container = True
                                    Else
                                        separator_pos = -1
                                    End If
                                    Dim csep As CSeparator = New CSeparator(USeparator, separator_pos, USeparator.Top, cont_seps)
                                    ReDim Preserve SepArr(cont_seps)
                                    SepArr(cont_seps) = csep
                                    cont_seps += 1
                                End If
                            Next ctl
                            If created_container Then
                                ' After sorting, each CSeparator's Index is set to its slot. The
                                ' code below treats slot k+1 as the separator that ends block k.
                                Array.Sort(Of CSeparator)(SepArr)
                                For cc = 0 To cont_seps - 1
                                    SepArr(cc).Index = cc
                                Next
                                Dim SortSepArr() As CSeparator
                                SortSepArr = DirectCast(SepArr.Clone(), CSeparator())
                                ' A copy ordered by position decides the order in which the blocks
                                ' are emitted.
                                Array.Sort(SortSepArr, New CSeparator.SortByPosition)
                                Dim CompVect() As Control = Nothing
                                Dim cvidx As Integer = 0
                                Dim lowerlimit As Integer = TOP_LINE
                                For cc = 0 To cont_seps - 1
                                    Dim CompVectHelp() As Control = Nothing
                                    Dim cvhidx As Integer = 0
                                    Dim ssi As Integer
                                    For Each ctl In Tab.Controls
                                        Dim usf As UFieldSetup
                                        If ctl.Name = "UFieldSetup" Then
                                            usf = ctl
                                        End If
                                        ssi = SortSepArr(cc).Index
                                        ' A control belongs to a block when its Top lies from the
                                        ' block's separator up to, but not including, the next
                                        ' separator's Top. The last separator's block runs to the
                                        ' bottom of the page.
                                        If ctl.Top >= SepArr(ssi).Toppos Then
                                            If ssi >= cont_seps - 1 OrElse ctl.Top < SepArr(ssi + 1).Toppos Then
                                                cvidx += 1
                                                ReDim Preserve CompVectHelp(cvhidx)
                                                CompVectHelp(cvhidx) = ctl
                                                cvhidx += 1
                                            End If
                                        End If
                                    Next
                                    If cvhidx > 0 Then
                                        Array.Sort(CompVectHelp, New ControlComparer())
                                    End If
                                    Dim original_size As Integer
                                    If IsNothing(CompVect) Then
                                        original_size = 0
                                    Else
                                        original_size = CompVect.Length
                                    End If
                                    ' CompVect grows to the running total cvidx, and the sorted
                                    ' block is appended after the entries already collected.
                                    ReDim Preserve CompVect(cvidx - 1)
                                    For H = 0 To cvhidx - 1
                                        CompVect(original_size) = CompVectHelp(H)
                                        original_size += 1
                                    Next H
                                Next cc
                                ' The page is rebuilt from the collected controls, 24 pixels apart
                                ' from TOP_LINE. Each field's FieldTabPage is set again because it
                                ' was removed from and re-added to the page.
                                Tab.Controls.Clear()
                                For j = 0 To cvidx - 1
                                    CompVect(j).Top = lowerlimit
                                    If TypeOf CompVect(j) Is UFieldSetup Then
                                        DirectCast(CompVect(j), UFieldSetup).FieldTabPage = Tab
                                    End If

                                    lowerlimit += 24
                                    Tab.Controls.Add(CompVect(j))
                                Next j
                            End If

                            ' adattamento layout su colonne
                            Dim colonne() As String = DirectCast(Tab.Tag, String).Split(","c)
                            If colonne.Length > 1 Then catrows = Integer.Parse(colonne(1)) Else catrows = -1
                            If colonne.Length > 2 Then catcoloumn = Integer.Parse(colonne(2)) Else catcoloumn = -1

                            If catrows > 0 AndAlso Tab.Controls.Count > catrows Then
                                ' crea le colonne
                                Dim lencol As Integer = catrows
                                max_left = 0
                                Dim shift As Integer = 0
                                Dim catcontrols As List(Of CControl) = New List(Of CControl)
                                For Each Component As Control In Tab.Controls
                                    Dim c As New CControl
                                    c.Field = Component
                                    catcontrols.Add(c)
                                Next
                                catcontrols.Sort()
                                For Each ctrl_item As CControl In catcontrols
                                    Dim Component As Control = ctrl_item.Field
                                    Dim precedent_catcol As Integer = -1
                                    If Component.Name = "UFieldSeparator" Then
                                        Dim usep As UFieldSeparator = Component
                                        precedent_catcol = usep.Element.CatRow
                                        If precedent_catcol >= 0 Then
                                            shift += precedent_catcol
                                        End If
                                    End If
                                    ' Row number from the control's Top, plus the accumulated
                                    ' separator shift. For example, Top 250 gives (250 − 10) \ 24
                                    ' = 10.
                                    Dim indx As Integer = (Component.Top - TOP_LINE) \ 24
                                    indx += shift
                                    ' With 10 rows per column, row 23 goes to column 2 at row 3,
                                    ' so Top = 10 + 3·24 = 82. When a positive column count is
                                    ' reached (for example 2 with rows 20..29), those rows wrap
                                    ' back under the first column (left prevleft, rows 10..19)
                                    ' instead of opening a new column.
                                    If indx >= lencol Then
                                        Dim colonna As Integer = indx \ lencol
                                        If colonna <> prev_col Then
                                            If catcoloumn > 0 AndAlso colonna = catcoloumn Then
                                                prev_col = colonna
                                                left_base = prevleft
                                                max_col += 1
                                                max_left = Component.Left + Component.Width + TOP_LINE
                                            Else
                                                prev_col = colonna
                                                left_base = max_left
                                                max_left = max_left + Component.Width + TOP_LINE
                                            End If
                                        End If
                                        indx = indx - (lencol * colonna - max_col * lencol)
                                        ' aggiorna la colonna
                                        Component.Top = TOP_LINE + (indx * 24)
                                        Component.Left = left_base
                                        If Component.Left + Component.Width > max_left Then max_left = Component.Left + Component.Width
                                    Else
                                        If Component.Left + Component.Width > max_left Then max_left = Component.Left + Component.Width
                                        prevleft = Component.Left
                                        prev_col = 0
                                        max_col = 0
                                    End If
                                Next
                                catcontrols.Clear()
                            End If
                        Next kt

                        ProgressBar1.Visible = False
                    End If

                    ' Pages are moved to a scratch control and re-added in order of their order
                    ' code (first value in Tag): 0, 1, 2… up to the original page count. For each
                    ' code, only the first match is taken. Pages whose code is missing or outside
                    ' that range follow in their previous order, and the notes page goes last.
                    Dim TabTemp As New TabControl
                    Dim isp As Integer = TabControl1.TabPages.Count
                    Dim j1 As Integer = 0
                    While TabControl1.TabPages.Count > 0
                        TabTemp.TabPages.Add(TabControl1.TabPages.Item(0))
                    End While
                    TabControl1.TabPages.Clear()

                    While TabTemp.TabPages.Count > 0 AndAlso j1 <= isp
                        Dim tabfound As Boolean = False
                        Dim i1 As Integer = 0
                        Dim codestr As String = j1.ToString
                        Dim code As String
                        For i1 = 0 To TabTemp.TabPages.Count - 1
                            Dim arr As String = TabTemp.TabPages(i1).Tag
                            If Not arr = "" Then code = arr.Split(CChar(","))(0) Else code = ""
                            If code = codestr Then
                                tabfound = True
                                Exit For
                            End If
                        Next i1
                        If tabfound Then
                            TabControl1.TabPages.Add(TabTemp.TabPages(i1))
                        End If
                        j1 += 1
                    End While

                    While TabTemp.TabPages.Count > 0
                        TabControl1.TabPages.Add(TabTemp.TabPages(0))
                    End While

                    If Not IsNothing(notes_tab) Then
                        TabControl1.TabPages.Add(notes_tab)
                    End If

                    ' Tab indices start at 1000 and grow by whatever each field's SetTabIndex
                    ' returns. Within each page, fields are visited column by column, top to
                    ' bottom.
                    Dim next_tab_index As Integer = 1000

                    For indtab As Integer = 0 To TabControl1.TabPages.Count - 1
                        Dim SortFieldArr As New List(Of CField)
                        For Each ctl In TabControl1.TabPages(indtab).Controls
                            If ctl.Name = "UFieldSetup" Then
                                Dim ufs As UFieldSetup = ctl
                                Dim cf As New CField
                                cf.Field = ufs
                                cf.Location = ctl.Location
                                SortFieldArr.Add(cf)
                            End If
                        Next ctl
                        SortFieldArr.Sort()
                        Dim Enumeration As Integer = 1
                        For Each fi As CField In SortFieldArr
                            If mEnumerateSteps Then
                                fi.Field.EnumerationIndex = Enumeration.ToString
                                Enumeration += 1
                            End If
                            next_tab_index += fi.Field.SetTabIndex(next_tab_index)
                        Next fi
                    Next indtab

                    pnlWait.Visible = False
                    TabControl1.Visible = True
                End If
            End If
            SetCursor(Cursors.Default)
        End If
    End Sub

    ''' <summary>
    ''' Public so code holding a reference to the form can flag a change. It does nothing during the
    ''' read before a partial send.
    ''' </summary>
    Public Sub setup_changed()
        If mReadNotSelectedParameters = False Then cmdOk.Enabled = True
    End Sub
    ''' <summary>
    ''' Finds the first field whose TextBox1.Tag is True and whose box is yellow, selects its tab
    ''' and focuses it. Send and Save use the True result to ask whether to go on with invalid
    ''' values.
    ''' </summary>
    Private Function CheckWrongValues() As Boolean
        For ts As Integer = 0 To TabControl1.TabCount - 1
            For Each c In TabControl1.TabPages(ts).Controls
                If TypeOf c Is UFieldSetup Then
                    Dim UF As UFieldSetup = DirectCast(c, UFieldSetup)
                    If UF.TextBox1.Tag IsNot Nothing AndAlso CBool(UF.TextBox1.Tag) AndAlso UF.TextBox1.BackColor = Color.Yellow Then
                        TabControl1.SelectedTab = TabControl1.TabPages.Item(ts)
                        UF.TextBox1.Focus()
                        Return True
                    End If
                End If
            Next c
        Next ts
        Return False
    End Function

    ''' <summary>
    ''' Writes the setup to the scale. It checks values and selection, waits out the transfer gap,
    ''' finds the port, checks OIML, and makes sure the scale is in setup. It may read first, then
    ''' writes, and records the time of the transfer.
    ''' </summary>
    Private Sub cmdSend_Click(ByVal sender As System.Object, ByVal e As EventArgs) Handles cmdSend.Click
        If CheckWrongValues() Then
            If MessageBox.Show(FMain.Dictionary.GetText("TXT_SUWRONG", DTXT_SUWRONG), Product.ProductName, MessageBoxButtons.YesNo, MessageBoxIcon.Question) = Windows.Forms.DialogResult.No Then
                Exit Sub
            End If
        End If

        ' In selection mode at least one tab must have some selected field, or there is nothing to
        ' send.
        If Not CheckPartialSetup() Then 'devono essere selezionati dei campi
            MessageBox.Show(FMain.Dictionary.GetText("TXT_NO_SELECTION", DTXT_NO_SELECTION), Product.ProductName, MessageBoxButtons.OK, MessageBoxIcon.Error)
            Exit Sub
        End If
        MMain.CommunicationFlag = True
        mSendSuccess = False

        Dim scan As New ScanPort
        EnableKeys(False)
        Me.Cursor = Cursors.WaitCursor
        If m_LastTxRx >= 0 Then
            While Math.Abs(DateAndTime.Timer - m_LastTxRx) < WAIT_BETWEEN_RXTX
                Threading.Thread.Sleep(100)
            End While
        End If

        If scan.Verify_Port(TSetup.Scale.Version, True, False, mAskRelf) Then
            ' Found and connected
            m_SerialPort = scan.FoundSerialPort
            CheckOiml()
            ' Any answer other than SCALE_IN_SETUP aborts the send. EnterSetup suppresses the
            ' question and enters setup directly.
            Dim in_setup As INSETUP_ANSWER = IsScaleInSetupEnvironment(True, m_SerialPort, mEnterSetup)
            If in_setup <> INSETUP_ANSWER.SCALE_IN_SETUP Then
                Me.Cursor = Cursors.Default
                If in_setup = INSETUP_ANSWER.SCALE_COMM_ERROR Then
                    MessageBox.Show(Me, FMain.Dictionary.GetText("TXT_SETUP_COM_ERROR", DTXT_SETUP_COM_ERROR), FMain.Dictionary.GetText("TXT_COMMUNICATION_ERROR", DTXT_COMMUNICATION_ERROR), MessageBoxButtons.OK, MessageBoxIcon.Error)
                End If
                EnableKeys(True)
                MMain.CommunicationFlag = False
                Exit Sub
            End If
            TSetup.SaveElement(True)
            txtValue.Text = TSetup.Value
            Dim ReadSuccess As Boolean = True
            ' For a partial send, the scale's current values are read first so fields that are not
            ' selected carry the scale's values into the write. The mode flag keeps Save disabled
            ' and is passed to UpdateElements for that read.
            If chkSelect.Checked Then
                mReadNotSelectedParameters = True
                ReadSuccess = ReadSetup()
                If ReadSuccess Then
                    ReadParameter = True
                    TSetup.SaveElement(True)
                End If
                mReadNotSelectedParameters = False
            End If
            ' A legally protected scale (nonzero write address) needs a read before writing. When
            ' the scale supports it, only the OIML parameters are read here; otherwise the user is
            ' told to Get first and nothing is written.
            If AddressWriteSetup <> 0 AndAlso Not ReadParameter Then
                If True = m_Scale.OimlParametersSupport() Then
                    mReadOimlParameters = True
                    ReadSuccess = ReadSetup()
                    If ReadSuccess Then
                        ReadParameter = True
                        TSetup.SaveElement(True)
                    End If
                    mReadOimlParameters = False
                Else
                    MessageBox.Show(Me, FMain.Dictionary.GetText("TXT_SUP_MUSTGET", DTXT_SUP_MUSTGET), FMain.Dictionary.GetText("TXT_SUP_PROCERROR", DTXT_SUP_PROCERROR), MessageBoxButtons.OK, MessageBoxIcon.Error)
                    ReadSuccess = False
                End If
            End If
            ' Nothing is written after a failed read, and mSendSuccess then stays False.
            If ReadSuccess Then
                mSendSuccess = WriteSetup()
                m_LastTxRx = DateAndTime.Timer
            End If
        End If
        EnableKeys(True)
        Me.Cursor = Cursors.Default
        If scan.WasOpen = False Then scan.FoundSerialPort.Close()
        MMain.CommunicationFlag = False
    End Sub

    ''' <summary>
    ''' Asks the scale for its OIML state and write address, with up to 3 attempts of 2000 ms each,
    ''' pumping messages while waiting. If every attempt fails, the result is False and
    ''' AddressWriteSetup keeps its previous value. The "legal" notice appears only while cmdGet has
    ''' no image yet, so it is shown once; the image set below marks the legal state.
    ''' </summary>
    Function CheckOiml() As Boolean
        Dim Flag As Boolean = False
        Dim port As Dallaza.Communication.SerialPort = m_SerialPort

        Dim loop_count As Integer = 3
        Dim Answer As Dallaza.Instruments.CommCommandCheckOiml
        Do
            Answer = New Dallaza.Instruments.CommCommandCheckOiml(port)
            Answer.Start(2000)
            While Answer.Done = False
                Application.DoEvents()
            End While
            loop_count -= 1
        Loop While Answer.LastException.Number <> 0 AndAlso loop_count > 0

        If Answer.LastException.Number = 0 Then
            Flag = Answer.IsOiml
            AddressWriteSetup = Answer.WriteAddress
            Answer = Nothing
        End If

        If Flag Then  'OIML
            If cmdGet.Image Is Nothing Then
                MessageBox.Show(Me, FMain.Dictionary.GetText("TXT_SUP_LEGAL", DTXT_SUP_LEGAL), FMain.Dictionary.GetText("TXT_SUP_SETUP", DTXT_SUP_SETUP), MessageBoxButtons.OK, MessageBoxIcon.Information)
            End If
            cmdGet.TextAlign = ContentAlignment.MiddleLeft
            cmdSend.TextAlign = ContentAlignment.MiddleLeft
            btnTool.TextAlign = ContentAlignment.MiddleLeft
            cmdGet.Image = ImageList1.Images.Item(0)
            cmdSend.Image = ImageList1.Images.Item(0)
            btnTool.Image = ImageList1.Images.Item(0)
            OIMLParameters(True)

        Else 'Non legale (strumento montato dopo piombo
            cmdGet.TextAlign = ContentAlignment.MiddleCenter
            cmdSend.TextAlign = ContentAlignment.MiddleCenter
            btnTool.TextAlign = ContentAlignment.MiddleCenter
            cmdGet.Image = Nothing
            cmdSend.Image = Nothing
            btnTool.Image = Nothing
            OIMLParameters(False)
        End If
        Return Flag

    End Function

    ''' <summary>
    ''' Writes TSetup to m_SerialPort and returns the result. A closed port returns False without a
    ''' message; the error box appears only when the write itself fails.
    ''' </summary>
    Function WriteSetup() As Boolean
        Dim Flag As Boolean = False
        Dim port As Dallaza.Communication.SerialPort

        port = m_SerialPort
        If port.IsOpen Then

            Flag = TSetup.Write(port)
            If Flag = False Then
                MessageBox.Show(Me, FMain.Dictionary.GetText("TXT_SETUP_COM_ERROR", DTXT_SETUP_COM_ERROR), FMain.Dictionary.GetText("TXT_COMMUNICATION_ERROR", DTXT_COMMUNICATION_ERROR), MessageBoxButtons.OK, MessageBoxIcon.Error)
            End If
        End If
        Return Flag
    End Function

    ''' <summary>
    ''' After the form's own disposal, the setup is reloaded.
    ''' </summary>
    Public Overloads Sub Dispose()
        Dispose(True)
        GC.SuppressFinalize(Me)
        TSetup.Reload()
    End Sub

    ''' <summary>
    ''' Raw-editor changes go straight into txtValue with bOnSave set, so the fields are not
    ''' reparsed. On the old variant the editor is ignored.
    ''' </summary>
    Private Sub USetupEditor1_ValueChanged() Handles USetupEditor1.ValueChanged
        bOnSave = True
        If Not bOldDFW Then
            Me.txtValue.Text = USetupEditor1.Value
        End If
        bOnSave = False
    End Sub

    Private Sub txtNotes_TextChanged(ByVal sender As System.Object, ByVal e As EventArgs) Handles txtNotes.TextChanged
        cmdOk.Enabled = True
    End Sub

    Private Sub txtName_TextChanged(ByVal sender As System.Object, ByVal e As EventArgs) Handles txtName.TextChanged
        cmdOk.Enabled = True
    End Sub

    ''' <summary>
    ''' The progress text is read with Val, so a non-numeric message sets the bar to 0.
    ''' </summary>
    Private Sub TSetup_OnProgress(ByVal Message As String) Handles TSetup.OnProgress
        Me.ProgressBar1.Value = CInt(Val(Message))
        System.Windows.Forms.Application.DoEvents()
    End Sub

    ''' <summary>
    ''' Commits the fields, refreshes the raw views without reparsing, stamps the notes, sets the
    ''' scale key, and stores the setup. It then sets bFlag and disables Save, which only further
    ''' edits enable again.
    ''' </summary>
    Protected Sub SaveSetup()
        TSetup.Name = txtName.Text
        EnableKeys(False)
        ProgressBar1.Value = 0
        ProgressBar1.Visible = True
        TSetup.SaveElement(True)
        ProgressBar1.Visible = False
        EnableKeys(True)
        bOnSave = True
        Me.txtValue.Text = TSetup.Value
        If Not bOldDFW AndAlso Not bDFW Then
            If m_Scale.Version.COM_Data.Length >= 4 AndAlso m_Scale.Version.COM_Data.Substring(3, 1) = "1" Then

                Me.USetupEditor1.Value = TSetup.Value.ToString
            End If
        End If
        bOnSave = False

        TSetup.Notes = txtNotes.Text
        Dim config_ser As Configuration = Configuration.DeSerializeConfiguration
        ' With the configuration's date option on, a never-stored setup (ID 0) or one just read at
        ' startup gets a "created" note. Otherwise a "modified" note is added once per session
        ' when the value differs from m_OrigSetup. Notes are prepended in brackets as day, full
        ' month name, four-digit year and 24-hour time, followed by a line break.
        If Not config_ser Is Nothing AndAlso config_ser.SaveSetupDate Then
            If TSetup.ID = 0 Or mForceRead Then
                Dim nota As String = "[" & FMain.Dictionary.GetText("TXT_SETUP_CREATED", DTXT_SETUP_CREATED) & " " & _
                                Format(DateTime.Now, "d MMMM yyyy") & " " & Format(DateTime.Now, "HH:mm") & "]" & vbCrLf

                TSetup.Notes = nota & TSetup.Notes
                txtNotes.Text = TSetup.Notes
                mForceRead = False
            Else
                If TSetup.Value <> m_OrigSetup AndAlso Not m_SetupSaved Then
                    Dim nota As String = "[" & FMain.Dictionary.GetText("TXT_SETUP_MODIFIED", DTXT_SETUP_MODIFIED) & " " & _
                                    Format(DateTime.Now, "d MMMM yyyy") & " " & Format(DateTime.Now, "HH:mm") & "]" & vbCrLf

                    TSetup.Notes = nota & TSetup.Notes
                    txtNotes.Text = TSetup.Notes
                    m_SetupSaved = True
                End If
            End If
        End If
        ' Joins characters 10–17 and 4–9 of the version's ay string, so ay needs at least 18
        ' characters. For example, "abcdefghijklmnopqr" gives "klmnopqr" + "efghij".
        Dim setupk_key As String = m_Scale.Version.ay.Substring(10, 8) + m_Scale.Version.ay.Substring(4, 6)
        TSetup.SetupScale = setupk_key
        TSetup.Save()
        bFlag = True
        EnableSave(False)
    End Sub

    ''' <summary>
    ''' The Save button stores the setup but always keeps the dialog open (e.Cancel True). Any other
    ''' close while Save is enabled asks Yes/No/Cancel: Yes saves when a name is present and the
    ''' user accepts any invalid values, then closes; No closes without saving; Cancel stays.
    ''' </summary>
    Protected Overrides Sub OnAccepted(ByVal sender As Object, ByVal e As FormSimpleDialog.SimpleDialogEventArgs)
        If sender Is cmdOk Then

            If txtName.Text = "" Then
                MessageBox.Show(FMain.Dictionary.GetText("TXT_SUP_INSNAME", DTXT_SUP_INSNAME), Product.ProductName, MessageBoxButtons.OK, MessageBoxIcon.Error)
            Else
                If CheckWrongValues() Then
                    If MessageBox.Show(FMain.Dictionary.GetText("TXT_SUWRONG", DTXT_SUWRONG), Product.ProductName, MessageBoxButtons.YesNo, MessageBoxIcon.Question) = Windows.Forms.DialogResult.No Then
                        e.Cancel = True
                        Exit Sub
                    End If
                End If
                SaveSetup()
            End If
            e.Cancel = True
        ElseIf cmdOk.Enabled Then
            Dim risp As MsgBoxResult = MsgBox(FMain.Dictionary.GetText("TXT_SU_ASK_SAVE", DTXT_SU_ASK_SAVE), MsgBoxStyle.YesNoCancel, Product.ProductName)
            If risp = vbYes Then
                If txtName.Text = "" Then
                    MessageBox.Show(FMain.Dictionary.GetText("TXT_SUP_INSNAME", DTXT_SUP_INSNAME), Product.ProductName, MessageBoxButtons.OK, MessageBoxIcon.Error)
                    e.Cancel = True
                    Exit Sub
                Else
                    If CheckWrongValues() Then
                        If MessageBox.Show(FMain.Dictionary.GetText("TXT_SUWRONG", DTXT_SUWRONG), Product.ProductName, MessageBoxButtons.YesNo, MessageBoxIcon.Question) = Windows.Forms.DialogResult.No Then
                            e.Cancel = True
                            Exit Sub
                        End If
                    End If
                End If
                SaveSetup()
            ElseIf risp = vbCancel Then
                e.Cancel = True
            End If
        End If
    End Sub

    Private Function FilterFileName(ByVal file_name As String) As String
        Dim filtered As String = ""
        Dim cartofil As String = "\/?<>:" & Chr(34) & "*|"
        For index = 0 To file_name.Length - 1
            Dim c As Char = file_name(index)
            Dim found As Boolean = False
            For ind = 0 To cartofil.Length - 1
                If c = cartofil(ind) Then
                    found = True
                    Exit For
                End If
            Next ind
            If Not found Then
                filtered += c
            End If
        Next index
        Return filtered
    End Function

    ''' <summary>
    ''' Returns False only when selection mode is on and every tab is SELECTED_NONE.
    ''' </summary>
    Private Function CheckPartialSetup() As Boolean
        Dim go_ahead As Boolean = True
        Dim allpagefalse As Boolean = True
        If chkSelect.Checked Then
            For rg As Integer = 0 To m_SelectionRange.Length - 1
                If Not m_SelectionRange(rg) = SELECTION_RANGE.SELECTED_NONE Then
                    allpagefalse = False
                    Exit For
                End If
            Next
            If allpagefalse Then
                go_ahead = False
            End If
        End If
        Return go_ahead
    End Function

    ''' <summary>
    ''' Exports the setup to .xml or .mot; in selection mode only the selected fields are exported.
    ''' </summary>
    Private Sub cmdExport_Click(ByVal sender As System.Object, ByVal e As EventArgs) Handles cmdExport.Click
        If Not CheckPartialSetup() Then 'devono essere selezionati dei campi
            MessageBox.Show(FMain.Dictionary.GetText("TXT_NO_SELECTION", DTXT_NO_SELECTION), Product.ProductName, MessageBoxButtons.OK, MessageBoxIcon.Error)
            Exit Sub
        End If
        Dim save_enable_state As Boolean = cmdOk.Enabled
        ' Fields are committed, then txtValue is set to "0" and back so TextChanged refreshes the
        ' fields even when the value did not change. The Save state saved above is restored
        ' because these writes enable it.
        TSetup.SaveElement(True)
        txtValue.Text = "0"
        Application.DoEvents()
        txtValue.Text = TSetup.Value
        Application.DoEvents()
        cmdOk.Enabled = save_enable_state
        With CDS
            .CheckFileExists = False
            If Not mOnlyStore Then
                .Filter = "XML File (*.xml)|*.xml|Motorola File (*.mot)|*.mot"
            Else
                .Filter = "Motorola File (*.mot)|*.mot"
            End If
            .Title = FMain.Dictionary.GetText("TXT_SETUP_EXPORT", DTXT_SETUP_EXPORT)
            If TSetup.Name <> "" Then
                .FileName = FilterFileName(TSetup.Name)
            End If
            If .ShowDialog = System.Windows.Forms.DialogResult.OK Then
                Dim fn As String = .FileName
                If fn <> "" Then
                    Me.Enabled = False
                    TSetup.SaveElement(True)
                    TSetup.Export(fn, m_Scale.GetCodePage, False, chkSelect.Checked)
                    Me.Enabled = True
                End If
            End If
        End With
    End Sub

    ''' <summary>
    ''' Loads a setup file over the current one after committing the fields. Only for .xml files
    ''' (last three letters, any case) are the results painted. New keys turn on selection mode with
    ''' the imported selection kept; otherwise missing or changed parameters are coloured and
    ''' reported. ReadParameter is cleared, so a protected scale needs a new read before a send.
    ''' </summary>
    Private Sub Import(ByVal fromfile As String)
        If fromfile <> "" Then
            If IsNothing(TSetup.Value) OrElse TSetup.Value = "" Then
                EnableKeys(False)
                TSetup.Value = "0"
                txtValue.Text = TSetup.Value
            End If
            TSetup.SaveElement(True)
            txtValue.Text = TSetup.Value
            EnableKeys(False)
            Me.Enabled = False
            Dim NewKeyPresent As Boolean = False
            If TSetup.Import(fromfile, m_Scale.GetCodePage, NewKeyPresent) AndAlso UCase(Microsoft.VisualBasic.Right(fromfile, 3)) = "XML" Then
                If NewKeyPresent Then
                    ' check selected multi key
                    mPreserveSelection = True
                    chkSelect.Checked = True
                    mPreserveSelection = False
                    CheckSelectedSetupElements()
                Else
                    CheckNotFoundSetupElements(False)
                End If
            End If
            ReadParameter = False
            Me.Enabled = True
            EnableKeys(True)
            txtValue.Text = TSetup.Value
        End If

    End Sub

    Private Sub cmdImport_Click(ByVal sender As System.Object, ByVal e As EventArgs) Handles cmdImport.Click
        With CD
            .CheckFileExists = True
            .ShowReadOnly = True
            If Not mOnlyStore Then
                .Filter = "XML File (*.xml)|*.xml|Motorola File (*.mot)|*.mot"
            Else
                .Filter = "Motorola File (*.mot)|*.mot"
            End If
            .Title = FMain.Dictionary.GetText("TXT_SETUP_IMPORT", DTXT_SETUP_IMPORT)
            If .ShowDialog = System.Windows.Forms.DialogResult.OK Then
                Dim fn As String = .FileName
                Import(fn)
            End If
        End With
    End Sub

    ''' <summary>
    ''' Recomputes each tab's selection state from its fields. For example, 3 of 5 selected gives
    ''' PARTIAL, and a tab with no fields counts as NONE. The headers are then redrawn.
    ''' </summary>
    Private Sub CheckSelectedSetupElements()
        Dim i As Integer = 0
        ReDim m_SelectionRange(TabControl1.TabPages.Count - 1)
        For i = 0 To TabControl1.TabPages.Count - 1
            Dim total_count As Integer = 0
            Dim active_count As Integer = 0
            For Each c As Control In TabControl1.TabPages(i).Controls
                If TypeOf c Is UFieldSetup Then
                    total_count += 1
                    If DirectCast(c, UFieldSetup).IsSelected Then
                        active_count += 1
                    End If
                End If
            Next c
            If active_count = 0 Then
                m_SelectionRange(i) = SELECTION_RANGE.SELECTED_NONE
            ElseIf active_count = total_count Then
                m_SelectionRange(i) = SELECTION_RANGE.SELECTED_ALL
            Else
                m_SelectionRange(i) = SELECTION_RANGE.SELECTED_PARTIAL
            End If
        Next
        TabControl1.Refresh()
    End Sub
    ''' <summary>
    ''' Colours every field from its element's flags, then derives per-tab flags for the headers.
    ''' Unless mute is set, one message lists which of the three kinds (missing, wrong value,
    ''' changed min/max) occur, each on its own line.
    ''' </summary>
    Private Sub CheckNotFoundSetupElements(Optional ByVal mute As Boolean = False)
        Dim element As SetupElement
        Dim c As Object
        Dim i As Integer
        For Each element In TSetup.Elements
            If element.SetupField IsNot Nothing Then
                element.SetupField.SetNotFoundColour(element.NotFound)
                element.SetupField.SetNotFoundValue(element.NotFoundValue)
                element.SetupField.SetChangedIntervalValue(element.ChangedInterval)
            End If
        Next element
        Dim setup_new_parameters As Boolean = False
        Dim setup_new_values As Boolean = False
        Dim setup_minmax_changed As Boolean = False
        For i = 0 To TabControl1.TabCount - 1
            Dim notfound As Boolean = False
            Dim notfoundvalue As Boolean = False
            Dim minmaxmoved As Boolean = False
            For Each c In TabControl1.TabPages(i).Controls
                If TypeOf c Is UFieldSetup Then
                    Dim UF As UFieldSetup = DirectCast(c, UFieldSetup)
                    If UF.Element.NotFound Then
                        notfound = True
                        setup_new_parameters = True
                    End If
                    If UF.Element.NotFoundValue Then
                        notfoundvalue = True
                        setup_new_values = True
                    End If
                    If UF.Element.ChangedInterval Then
                        minmaxmoved = True
                        setup_minmax_changed = True
                    End If
                End If
            Next c
            ' The arrays are resized to i + 1 on every pass, so after the loop their length equals
            ' the current tab count.
            ReDim Preserve m_NotFoundTabs(i), m_NotFoundValues(i), m_MinMaxChanged(i)
            If notfound Then
                m_NotFoundTabs(i) = True
            Else
                m_NotFoundTabs(i) = False
            End If
            If notfoundvalue Then
                m_NotFoundValues(i) = True
            Else
                m_NotFoundValues(i) = False
            End If
            If minmaxmoved Then
                m_MinMaxChanged(i) = True
            Else
                m_MinMaxChanged(i) = False
            End If
        Next
        TabControl1.Refresh()
        If Not mute Then
            Dim there_are_to_tell_something As Boolean = False
            Dim msg_to_tell As String = ""
            If setup_new_parameters Then
                msg_to_tell += (FMain.Dictionary.GetText("TXT_NEW_ELEMENTS", DTXT_NEW_ELEMENTS))
                there_are_to_tell_something = True
            End If
            If setup_new_values Then
                If msg_to_tell <> "" Then msg_to_tell += vbCrLf
                msg_to_tell += (FMain.Dictionary.GetText("TXT_NO_VALUES", DTXT_NO_VALUES))
                there_are_to_tell_something = True
            End If
            If setup_minmax_changed Then
                If msg_to_tell <> "" Then msg_to_tell += vbCrLf
                msg_to_tell += (FMain.Dictionary.GetText("TXT_MINMAX_CHANGED", DTXT_MINMAX_CHANGED))
                there_are_to_tell_something = True
            End If
            If there_are_to_tell_something Then
                MessageBox.Show(msg_to_tell, Product.ProductName, MessageBoxButtons.OK, MessageBoxIcon.Information)
            End If
        End If
    End Sub


    ''' <summary>
    ''' Runs the calibration program on the current setup. With a scale found, the form checks OIML
    ''' and setup state first; without one, it passes -T to calib.exe. The setup goes out and comes
    ''' back through the "SharedMem" mapping, and the form stays disabled until the program exits.
    ''' </summary>
    Private Sub btnTool_Click(ByVal sender As System.Object, ByVal e As EventArgs) Handles btnTool.Click
        If Not System.IO.File.Exists(Application.StartupPath & "\Calib.exe") AndAlso _
           Not System.IO.File.Exists(Application.StartupPath & "\calibII\CalibrationTool.exe") Then
            MessageBox.Show(FMain.Dictionary.GetText("TXT_NO_APPLICATION", DTXT_NO_APPLICATION), Product.ProductName, MessageBoxButtons.OK, MessageBoxIcon.Error)
            Exit Sub
        End If

        Dim myWorkingDir As String = Application.StartupPath

        Dim OldMem As IntPtr
        Dim errClose As Integer
        Dim hSharedMem As Integer
        Dim SecurityAttributes As SECURITY_ATTRIBUTES

        Dim VarAsm As New Process
        Dim Sharedstring As String = ""
        Dim nllen As Integer
        Dim setupfromscale As String = ""
        Dim evolution As Boolean = False

        Dim lp_pname As String

        Dim sc As New ScanPort
        lp_pname = ""
        MMain.CommunicationFlag = True
        Dim do_reread As Boolean = False
        Dim In_Setup As INSETUP_ANSWER

        ' Verify_Port is called with False as its second argument here, unlike Get and Send. A
        ' failure does not abort: it switches to the mode without a scale.
        If sc.Verify_Port(TSetup.Scale.Version, False, False, False) Then
            m_SerialPort = sc.FoundSerialPort

            EnableKeys(False)
            CheckOiml()
            Me.Cursor = Cursors.WaitCursor
            Application.DoEvents()
            In_Setup = IsScaleInSetupEnvironment(True, m_SerialPort, False)
            ' Failing to enter setup is only reported here. The hand-off below still runs.
            If In_Setup <> INSETUP_ANSWER.SCALE_IN_SETUP Then
                If In_Setup = INSETUP_ANSWER.SCALE_COMM_ERROR Then
                    MessageBox.Show(Me, FMain.Dictionary.GetText("TXT_SETUP_COM_ERROR", DTXT_SETUP_COM_ERROR), FMain.Dictionary.GetText("TXT_COMMUNICATION_ERROR", DTXT_COMMUNICATION_ERROR), MessageBoxButtons.OK, MessageBoxIcon.Error)
                End If
            End If
            TSetup.SaveElement(True)
            Me.Cursor = Cursors.Default
            EnableKeys(True)
            ' A protected scale that has not been read stops the hand-off, and the port is
            ' released first.
            If AddressWriteSetup <> 0 AndAlso Not ReadParameter Then
                MessageBox.Show(Me, FMain.Dictionary.GetText("TXT_SUP_CONTINUE", DTXT_SUP_CONTINUE), FMain.Dictionary.GetText("TXT_SUP_PROCERROR", DTXT_SUP_PROCERROR), MessageBoxButtons.OK, MessageBoxIcon.Error)
                If sc.WasOpen = False Then sc.FoundSerialPort.Close()
                MMain.CommunicationFlag = False
                Exit Sub
            End If
            If Mid(TSetup.Scale.Version.Firmware_Name, 1, 6) = "DFWATX" Then
                lp_pname = " -L"
            End If
        Else

            If Mid(TSetup.Scale.Version.Firmware_Name, 1, 6) = "DFWATX" Then
                lp_pname = " -L"
            End If
            lp_pname += " -T"
            evolution = True
        End If

        TSetup.SaveElement(True)

        '-----------------
        'Open Shared Memory
        '-----------------
        SecurityAttributes.nLength = Marshal.SizeOf(SecurityAttributes)
        ' The mapping name below must match the name passed with -S to the program.
        SecurityAttributes.bInheritHandle = 0
        SecurityAttributes.lpSecurityDescriptor = 0

        hSharedMem = CreateFileMapping(INVALID_HANDLE_VALUE, SecurityAttributes, PAGE_READWRITE, 0, SHAREDMEM_SIZE, "SharedMem")

        If Not hSharedMem = 0 Then
            OldMem = MapViewOfFile(hSharedMem, SECTION_MAP_WRITE, 0, 0, 0)

            If Not IsDBNull(OldMem) Then
                If IsNothing(TSetup) Then
                    TSetup = New Setup()
                Else
                    ' The shared block is the two characters "10" followed by the setup value,
                    ' made exactly 2498 characters long. A 100-character value is padded with 2398
                    ' "0" characters. A value of 3000 characters gives 3002, so the first 2498 go
                    ' out and the last 504 are kept in setupfromscale to be re-appended on return.
                    Sharedstring = "10" & TSetup.Value
                End If

                If Sharedstring.Length > 2497 Then
                    setupfromscale = Sharedstring.Substring(2498)
                    Sharedstring = Sharedstring.Substring(0, 2498)
                End If

                For nllen = Sharedstring.Length To 2497
                    Sharedstring += "0"
                Next

                Dim Shared_len As Integer = Sharedstring.Length
                CopyMemory(OldMem, Sharedstring, Shared_len)
                Dim port_open As Boolean = False
                Dim port_created As Boolean = False
                ' Without a found port, one is created from Port.xml. Otherwise its open state is
                ' remembered so it can be restored after the program exits.
                If m_SerialPort Is Nothing Then
                    m_SerialPort = New Dallaza.Communication.SerialPort(Dallaza.Communication.Rs232.DeSerializePort("Port.xml"))
                    port_created = True
                Else
                    port_open = m_SerialPort.IsOpen
                End If
                Dim port_p As Rs232 = m_SerialPort.Port232
                Dim port_num As Integer = port_p.Port
                ' calib.exe is the default. A firmware name found in ScaleModels with Weight06 set
                ' switches to calibII\CalibrationTool.exe, run in that folder with no arguments.
                VarAsm.StartInfo.FileName = Application.StartupPath & "\calib.exe"

                Dim scale_exe As String = TSetup.Scale.Version.Firmware_Name
                Dim scalesm As New ScaleModels(True, False)
                Dim weighter As Boolean = False
                If scalesm.Models.Length > 0 Then
                    For Each modi As ScaleModels.SModel In scalesm.Models
                        If modi.Name = scale_exe Then
                            weighter = modi.Weight06
                            Exit For
                        End If
                    Next
                End If

                If weighter Then
                    VarAsm.StartInfo.FileName = IO.Path.Combine(Application.StartupPath, "calibII", "CalibrationTool.exe")
                    myWorkingDir = IO.Path.Combine(Application.StartupPath, "calibII")
                ElseIf evolution Then
                    VarAsm.StartInfo.Arguments = "-S SharedMem -D " & lp_pname
                Else
                    ' A COM number above 0 is passed as is (port 3 gives -C3). Otherwise the
                    ' network address and port are joined with ";" for UDP or ":" for TCP.
                    Dim portname As String
                    If port_num > 0 Then
                        portname = port_num.ToString
                    Else
                        If port_p.Udp Then
                            portname = port_p.IPAddress & ";" & port_p.TCPPort.ToString
                        Else
                            portname = port_p.IPAddress & ":" & port_p.TCPPort.ToString
                        End If
                    End If
                    VarAsm.StartInfo.Arguments = "-S SharedMem -D -C" & portname & " -O" & lp_pname
                End If
                ' The port is closed before starting so the external program can open it. The form
                ' is disabled and pumps messages until the process exits.
                Me.Enabled = False
                m_SerialPort.Close()
                VarAsm.StartInfo.WorkingDirectory = myWorkingDir
                Dim started As Boolean = True
                Try
                    VarAsm.Start()
                Catch exc As Exception
                    started = False
                    MessageBox.Show(FMain.Dictionary.GetText("TXT_NO_APPLICATION", DTXT_NO_APPLICATION), Product.ProductName, MessageBoxButtons.OK, MessageBoxIcon.Error)
                End Try
                While started AndAlso VarAsm.HasExited = False
                    Application.DoEvents()
                End While
                ' Reopens the port only when it was open before the hand-off. A port created here,
                ' or one that was closed, stays closed.
                If port_created OrElse port_open = False Then
                    m_SerialPort.Close()
                ElseIf port_open Then
                    m_SerialPort.Open()
                End If
                Me.Enabled = True
                ' Toggling TopMost brings the form back in front of other windows after the
                ' external program closes.
                Me.TopMost = True
                Me.Focus()
                Me.TopMost = False


                ' Only a block starting with "11" is taken back. The text after the prefix, with
                ' any saved overflow appended, becomes the new setup and is spread over the fields
                ' via txtValue. The CalibrationTool path ignores the block and reads the scale
                ' again instead.
                CopyMemoryStr(Sharedstring, OldMem, 2498)
                errClose = UnmapViewOfFile(OldMem)
                If weighter Then
                    do_reread = True
                Else
                    If Sharedstring.Substring(0, 2) = "11" Then
                        Sharedstring = Sharedstring & setupfromscale
                        TSetup.Value = Sharedstring.Substring(2)
                        txtValue.Text = TSetup.Value
                    End If
                End If
            Else
                Dim errr As Integer = GetLastError()
            End If
            ' Closing the last handle releases the mapping, so each click creates a fresh block.
            errClose = CloseHandle(hSharedMem)

            Me.Focus()
        End If
        If sc.WasOpen = False Then sc.FoundSerialPort.Close()
        MMain.CommunicationFlag = False
        If do_reread Then
            cmdGet.PerformClick()
        End If
    End Sub

    ''' <summary>
    ''' Marks fields read-only for a legal scale. A field is marked when its OIML state is forced
    ''' True, or when it is in the default state, lies in flash and sits below AddressWriteSetup.
    ''' For example, with write address 200, a default flash field at 150 is marked and one at 250
    ''' is not. On a non-legal scale every mark is cleared.
    ''' </summary>
    Private Sub OIMLParameters(ByVal legal_scale As Boolean)
        Dim c As Object
        Dim i As Integer
        For i = 0 To TabControl1.TabCount - 1
            For Each c In TabControl1.TabPages(i).Controls
                If TypeOf c Is UFieldSetup Then
                    Dim UF As UFieldSetup = DirectCast(c, UFieldSetup)
                    ' A field is marked when the scale is legal and the field is either forced by
                    ' its OIML state, or has the default state, lies in the flash area and sits below the
                    ' write address.
                    If legal_scale AndAlso _
                       ((UF.Element.AreaLocation = SetupElements.SETUP_AREA_LOCATION.SETUP_FLASH AndAlso _
                        UF.Element.Location < AddressWriteSetup AndAlso _
                        UF.Element.Oiml = SetupElement.OIML_STATE.OIML_DEFAULT) _
                        Or UF.Element.Oiml = SetupElement.OIML_STATE.OIML_TRUE) Then

                        Call UF.SetOiml(True, ImageList1.Images.Item(0))
                    Else
                        Call UF.SetOiml(False, Nothing)
                    End If
                End If
            Next c
        Next i
    End Sub

    ''' <summary>
    ''' Applies the dictionary texts to every caption. notes_text is kept because the layout pass
    ''' finds the notes page by this caption.
    ''' </summary>
    Private Sub LoadLanguage()
        cmdOk.Text = FMain.Dictionary.GetText("TXT_TABLE_SAVE", DTXT_TABLE_SAVE)
        cmdCancel.Text = FMain.Dictionary.GetText("TXT_TABLE_EXIT", DTXT_TABLE_EXIT)
        Me.Text = FMain.Dictionary.GetText("TXT_SETUP_MANAGEMENT", DTXT_SETUP_MANAGEMENT)
        If Not Me.TSetup Is Nothing Then
            Me.Text += " - " + TSetup.Scale.Version.Obfuscated_Version
        End If
        lblName.Text = FMain.Dictionary.GetText("TXT_DB_NAME", DTXT_DB_NAME)
        TabPage1.Text = FMain.Dictionary.GetText("TXT_SUP_VALUE", DTXT_SUP_VALUE)
        tbpElements.Text = FMain.Dictionary.GetText("TXT_SUP_ELEMENT", DTXT_SUP_ELEMENT)
        tbpIntestazioni.Text = FMain.Dictionary.GetText("TXT_SUP_HEADERS", DTXT_SUP_HEADERS)
        cmdSend.Text = FMain.Dictionary.GetText("TXT_TABLE_SEND", DTXT_TABLE_SEND)
        cmdGet.Text = FMain.Dictionary.GetText("TXT_TABLE_GET", DTXT_TABLE_GET)
        cmdExport.Text = FMain.Dictionary.GetText("TXT_SUP_EXPORT", DTXT_SUP_EXPORT)
        cmdImport.Text = FMain.Dictionary.GetText("TXT_SUP_IMPORT", DTXT_SUP_IMPORT)
        btnTool.Text = FMain.Dictionary.GetText("TXT_CALIB", DTXT_CALIB)
        btnSaveExit.Text = FMain.Dictionary.GetText("TXT_SAVEEXIT", DTXT_SAVEEXIT)
        Label1.Text = FMain.Dictionary.GetText("TXT_WAIT_LOAD", DTXT_WAIT_LOAD)
        lblOutRange.Text = FMain.Dictionary.GetText("TXT_OUT_OF_RANGE_VALUE", DTXT_OUT_OF_RANGE_VALUE)
        lblUnion.Text = FMain.Dictionary.GetText("TXT_SHARED_VALUE_MODIFIED", DTXT_SHARED_VALUE_MODIFIED)
        lblNotFound.Text = FMain.Dictionary.GetText("TXT_NEW_ELEMENT", DTXT_NEW_ELEMENT)
        lblNotValueFound.Text = FMain.Dictionary.GetText("TXT_NOT_FOUND_VALUE", DTXT_NOT_FOUND_VALUE)
        lblChangedMinMax.Text = FMain.Dictionary.GetText("TXT_CHANGED_MINMAX", DTXT_CHANGED_MINMAX)
        chkSelect.Text = FMain.Dictionary.GetText("TXT_SELECT_FIELDS", DTXT_SELECT_FIELDS)
        btnSearch.Text = FMain.Dictionary.GetText("TXT_SEARCH_REC", DTXT_SEARCH_REC)
        lblFounfText.Text = FMain.Dictionary.GetText("TXT_FOUND_TEXT", DTXT_FOUND_TEXT)
        Dim tooltip As New System.Windows.Forms.ToolTip
        tooltip.SetToolTip(btnClearSearch, FMain.Dictionary.GetText("TXT_CLEAR_FOUND_TEXT", DTXT_CLEAR_FOUND_TEXT))

        notes_text = FMain.Dictionary.GetText("TXT_DB_NOTES", DTXT_DB_NOTES)
        Me.TabPage3.Text = notes_text
    End Sub

    ''' <summary>
    ''' Probes the scale with up to 3 version requests, at 9600 baud unless the baud rate is locked.
    ''' The timeout is 300 ms on a numbered serial port and 2000 ms otherwise. A reply means
    ''' SCALE_IN_SETUP. If there is no reply and try_goto_setup is set, the scale is driven into
    ''' setup (asking unless enter_setup), confirmed with further version requests, and the original
    ''' baud rate is restored at the end.
    ''' </summary>
    Public Shared Function IsScaleInSetupEnvironment(ByVal try_goto_setup As Boolean, ByVal m_port As Dallaza.Communication.SerialPort, Optional ByVal enter_setup As Boolean = False) As INSETUP_ANSWER
        Dim answer As Dallaza.Instruments.CommCommandVers
        Dim loop_count As Integer = 3
        Dim last_baud As Integer
        Dim ret As INSETUP_ANSWER
        last_baud = m_port.Port232.BaudRate
        If Not m_port.Port232.LockBaudRate Then
            m_port.SetBaudRate(9600)
        End If
        Do
            answer = New Dallaza.Instruments.CommCommandVers(m_port)
            If m_port.Port > 0 Then
                answer.Start(300)
            Else
                answer.Start(2000)
            End If
            While answer.Done = False
                Threading.Thread.Sleep(50)
            End While
            loop_count -= 1
        Loop While answer.LastException.Number <> 0 AndAlso loop_count > 0
        ' IIf returns Object, so the enum value is converted back on assignment.
        ret = IIf(answer.LastException.Number = 0, INSETUP_ANSWER.SCALE_IN_SETUP, INSETUP_ANSWER.SCALE_NON_IN_SETUP)
        If ret = INSETUP_ANSWER.SCALE_NON_IN_SETUP Then
            If try_goto_setup Then
                If enter_setup OrElse MessageBox.Show(FMain.Dictionary.GetText("TXT_TRY_GOTOSETUP", DTXT_TRY_GOTOSETUP), Product.ProductName, MessageBoxButtons.YesNo, MessageBoxIcon.Question) = Windows.Forms.DialogResult.Yes Then
                    Application.DoEvents()
                    Dim success As Boolean = False
                    If Not m_port.Port232.LockBaudRate Then
                        m_port.SetBaudRate(last_baud)
                    End If
                    Dim command_setup As CommCommandGotoSetup
                    ' The first attempt sends "0" as the password at the original baud rate. A -1
                    ' result is retried once; 0 and 3 count as entered, followed by a 1 s pause.
                    command_setup = New CommCommandGotoSetup(m_port, m_port.Port232.LockBaudRate, "0")
                    command_setup.Start(1000)
                    While command_setup.Done = False
                        Threading.Thread.Sleep(200)
                    End While
                    If command_setup.LastException.Number = -1 Then ' retry
                        command_setup = New CommCommandGotoSetup(m_port, m_port.Port232.LockBaudRate, "0")
                        command_setup.Start(1000)
                        While command_setup.Done = False
                            Threading.Thread.Sleep(200)
                        End While
                    End If
                    If command_setup.LastException.Number = 0 OrElse command_setup.LastException.Number = 3 Then ' Entered into setup
                        success = True
                        Threading.Thread.Sleep(1000)
                    ElseIf command_setup.LastException.Number = -1 Then
                        ret = INSETUP_ANSWER.SCALE_COMM_ERROR
                    ElseIf command_setup.LastException.Number = 7 Then
                        Dim password As String = ""
                        Dim frm As New FText(Product.ProductName, FMain.Dictionary.GetText("TXT_SETUP_PW", DTXT_SETUP_PW), "")
                        If frm.Execute AndAlso frm.Value <> "" Then
                            password = frm.Value
                        Else
                            password = ""
                        End If
                        If password <> "" Then
                            command_setup = New CommCommandGotoSetup(m_port, m_port.Port232.LockBaudRate, password)
                            command_setup.Start(1000)
                            While command_setup.Done = False
                                Threading.Thread.Sleep(200)
                            End While
                            If command_setup.LastException.Number = 0 Then ' Entered into setup
                                success = True
                                Threading.Thread.Sleep(1000)
                            ElseIf command_setup.LastException.Number = -1 Then
                                ret = INSETUP_ANSWER.SCALE_COMM_ERROR
                            Else
                                ret = INSETUP_ANSWER.SCALE_COMM_ERROR
                            End If
                        Else
                            ret = INSETUP_ANSWER.SCALE_NON_IN_SETUP
                        End If

                    Else
                        ' Any other result resets the scale. It then polls the setup command at
                        ' 9600 baud up to 50 times, 400 ms each, until it answers 0 or 3. A failed
                        ' reset gives SCALE_COMM_ERROR.
                        Dim reset_command As Dallaza.Instruments.CommCommandReset = New Dallaza.Instruments.CommCommandReset(m_port)
                        reset_command.Start(500)
                        While reset_command.Done = False
                            Threading.Thread.Sleep(200)
                        End While
                        If reset_command.LastException.Number = 0 Then ' Entered into setup
                            loop_count = 50
                            If Not m_port.Port232.LockBaudRate Then
                                m_port.SetBaudRate(9600)
                            End If
                            Dim answer_setup As Dallaza.Instruments.CommCommandGotoSetup
                            Do
                                answer_setup = New Dallaza.Instruments.CommCommandGotoSetup(m_port)
                                answer_setup.Start(400)
                                While answer_setup.Done = False
                                    Threading.Thread.Sleep(10)
                                End While
                                loop_count -= 1
                            Loop While answer_setup.LastException.Number <> 0 AndAlso answer_setup.LastException.Number <> 3 AndAlso loop_count > 0
                            If answer_setup.LastException.Number = 0 OrElse answer_setup.LastException.Number = 3 Then ' Entered into setup
                                success = True
                            End If
                        Else
                            ret = INSETUP_ANSWER.SCALE_COMM_ERROR
                        End If

                    End If
                    ' Entering setup is confirmed by up to 50 version requests of 2000 ms each. On
                    ' success there is a further 3 s pause before returning SCALE_IN_SETUP.
                    If success Then
                        If Not m_port.Port232.LockBaudRate Then
                            m_port.SetBaudRate(9600)
                        End If
                        loop_count = 50
                        Do
                            answer = New Dallaza.Instruments.CommCommandVers(m_port)
                            answer.Start(2000)
                            While answer.Done = False
                                Threading.Thread.Sleep(250)
                            End While
                            loop_count -= 1
                        Loop While answer.LastException.Number <> 0 AndAlso loop_count > 0
                        If answer.LastException.Number = 0 Then
                            ret = INSETUP_ANSWER.SCALE_IN_SETUP
                            Threading.Thread.Sleep(3000)
                        Else
                            ret = INSETUP_ANSWER.SCALE_COMM_ERROR
                        End If
                    End If
                End If
            End If
        End If
        If Not m_port.Port232.LockBaudRate Then
            m_port.SetBaudRate(last_baud)
        End If
        Return ret
    End Function

    ''' <summary>
    ''' Draws each tab header. The first matching state wins: missing parameter, wrong value,
    ''' changed min/max, selection state (only while chkSelect is checked), then search hit.
    ''' Coloured headers draw their text in the RGB inverse, so (255,0,0) gives (0,255,255). The
    ''' selected tab is first cleared with the page colour and then filled over its tab rectangle.
    ''' </summary>
    Private Sub TabControl1_DrawItem(ByVal sender As System.Object, ByVal e As System.Windows.Forms.DrawItemEventArgs) Handles TabControl1.DrawItem
        Dim tab_bounds As Rectangle = e.Bounds
        Dim txtbrush As Brush = System.Drawing.Brushes.Black
        Dim base_brush As New SolidBrush(TabControl1.TabPages(0).BackColor)
        ' Each array is checked for Nothing and for length, because the arrays may be shorter than
        ' the current tab count.
        If Not m_NotFoundTabs Is Nothing AndAlso e.Index < m_NotFoundTabs.Length AndAlso m_NotFoundTabs(e.Index) Then
            Dim tab_color As Brush = New SolidBrush(UFieldSetup.NOT_FOUND_PARAM_COLOR)
            If e.Index = TabControl1.SelectedIndex Then
                e.Graphics.FillRectangle(base_brush, tab_bounds)
                e.Graphics.FillRectangle(tab_color, TabControl1.GetTabRect(e.Index))
            Else
                e.Graphics.FillRectangle(tab_color, tab_bounds)
            End If
            Dim col As Color = UFieldSetup.NOT_FOUND_PARAM_COLOR
            txtbrush = New SolidBrush(Color.FromArgb(col.A, col.R Xor 255, col.G Xor 255, col.B Xor 255))
        ElseIf Not m_NotFoundValues Is Nothing AndAlso e.Index < m_NotFoundValues.Length AndAlso m_NotFoundValues(e.Index) Then
            Dim tab_color As Brush = New SolidBrush(UFieldSetup.NOT_FOUND_PARAM_VALUE_COLOR)
            If e.Index = TabControl1.SelectedIndex Then
                e.Graphics.FillRectangle(base_brush, tab_bounds)
                e.Graphics.FillRectangle(tab_color, TabControl1.GetTabRect(e.Index))
            Else
                e.Graphics.FillRectangle(tab_color, tab_bounds)
            End If
            Dim col As Color = UFieldSetup.NOT_FOUND_PARAM_VALUE_COLOR
            txtbrush = New SolidBrush(Color.FromArgb(col.A, col.R Xor 255, col.G Xor 255, col.B Xor 255))
        ElseIf Not m_MinMaxChanged Is Nothing AndAlso e.Index < m_MinMaxChanged.Length AndAlso m_MinMaxChanged(e.Index) Then
            Dim tab_color As Brush = New SolidBrush(UFieldSetup.CHANGED_VALUE_INTERVAL_COLOR)
            If e.Index = TabControl1.SelectedIndex Then
                e.Graphics.FillRectangle(base_brush, tab_bounds)
                e.Graphics.FillRectangle(tab_color, TabControl1.GetTabRect(e.Index))
            Else
                e.Graphics.FillRectangle(tab_color, tab_bounds)
            End If
            Dim col As Color = UFieldSetup.CHANGED_VALUE_INTERVAL_COLOR
            txtbrush = New SolidBrush(Color.FromArgb(col.A, col.R Xor 255, col.G Xor 255, col.B Xor 255))
        ElseIf chkSelect.Checked AndAlso Not m_SelectionRange Is Nothing AndAlso e.Index < m_SelectionRange.Length Then
            ' NONE and DISABLED keep the page colour, PARTIAL is aqua, and ALL uses the field
            ' selection colour. The text stays black in this branch.
            Dim tab_color As Brush = base_brush
            Select Case m_SelectionRange(e.Index)
                Case SELECTION_RANGE.SELECTED_PARTIAL
                    tab_color = New SolidBrush(Color.Aqua)
                Case SELECTION_RANGE.SELECTED_ALL
                    tab_color = New SolidBrush(UFieldSetup.SELECTED_COLOR)
            End Select
            If e.Index = TabControl1.SelectedIndex Then
                e.Graphics.FillRectangle(base_brush, tab_bounds)
                e.Graphics.FillRectangle(tab_color, TabControl1.GetTabRect(e.Index))
            Else
                e.Graphics.FillRectangle(tab_color, tab_bounds)
            End If
        ElseIf Not m_SearchTextTabs Is Nothing AndAlso e.Index < m_SearchTextTabs.Length AndAlso m_SearchTextTabs(e.Index) Then
            Dim tab_color As Brush = New SolidBrush(UFieldSetup.FOUND_TEXT_COLOR)
            If e.Index = TabControl1.SelectedIndex Then
                e.Graphics.FillRectangle(base_brush, tab_bounds)
                e.Graphics.FillRectangle(tab_color, TabControl1.GetTabRect(e.Index))
            Else
                e.Graphics.FillRectangle(tab_color, tab_bounds)
            End If
            Dim col As Color = UFieldSetup.FOUND_TEXT_COLOR
            txtbrush = New SolidBrush(Color.FromArgb(col.A, col.R Xor 255, col.G Xor 255, col.B Xor 255))
        Else
            e.Graphics.FillRectangle(base_brush, tab_bounds)
        End If
        e.Graphics.DrawString(TabControl1.TabPages(e.Index).Text, TabControl1.Font, txtbrush, tab_bounds.Location.X + 2, tab_bounds.Location.Y + 2)
    End Sub

    ''' <summary>
    ''' Supervisor-only export to XML. It calls Export with True as the third argument and no
    ''' partial selection.
    ''' </summary>
    Private Sub btnExportValues_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnExportValues.Click
        With CDS
            .CheckFileExists = False
            .Filter = "XML File (*.xml)|*.xml"
            .Title = FMain.Dictionary.GetText("TXT_SETUP_EXPORT", DTXT_SETUP_EXPORT)
            If .ShowDialog = System.Windows.Forms.DialogResult.OK Then
                Dim fn As String = .FileName
                If fn <> "" Then
                    Me.Enabled = False
                    TSetup.SaveElement(True)
                    TSetup.Export(fn, m_Scale.GetCodePage, True, False)
                    Me.Enabled = True
                End If
            End If
        End With
    End Sub

    ''' <summary>
    ''' A left click shows the path of the XML definition file. A right click in supervisor mode
    ''' opens that file with the program associated with .txt files.
    ''' </summary>
    Private Sub cmdHelp_MouseUp(ByVal sender As System.Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles cmdHelp.MouseUp
        If e.Button = Windows.Forms.MouseButtons.Left Then
            MessageBox.Show("XML file: " & TSetup.XmlSetupFile, Product.ProductName, MessageBoxButtons.OK, MessageBoxIcon.Information)
        ElseIf e.Button = Windows.Forms.MouseButtons.Right AndAlso MMain.Mode = MMain.ModeFunction.Supervisor Then
            Dim ed_path As String = FMain.FindFileAssociation("TXT")
            If ed_path <> "" Then
                Dim prog As New System.Diagnostics.Process
                prog.StartInfo.FileName = ed_path
                prog.StartInfo.Arguments = Chr(34) & TSetup.XmlSetupFile & Chr(34)
                prog.Start()
            Else
                MessageBox.Show("No editor application found", "ERROR", MessageBoxButtons.OK, MessageBoxIcon.Error)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Tells the scale to store its setup (5 s timeout), waits 1 s, then resets it (5 s timeout). A
    ''' failure of either step shows the same error. The question is skipped for unattended
    ''' save-after-send.
    ''' </summary>
    Private Sub btnSaveExit_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnSaveExit.Click
        If mSaveAfterSend OrElse MessageBox.Show(FMain.Dictionary.GetText("TXT_ASK_SAVEEXIT", DTXT_ASK_SAVEEXIT), Product.ProductName, MessageBoxButtons.YesNo, MessageBoxIcon.Question) = Windows.Forms.DialogResult.Yes Then
            MMain.CommunicationFlag = True
            Dim scan As New ScanPort
            If scan.Verify_Port(TSetup.Scale.Version, True, True, False) Then
                m_SerialPort = scan.FoundSerialPort
                Dim WasOpen As Boolean = m_SerialPort.IsOpen
                If WasOpen = False Then
                    m_SerialPort.Open()
                End If
                If m_SerialPort.IsOpen Then
                    Dim command_op As CommCommandSaveSetup
                    command_op = New CommCommandSaveSetup(m_SerialPort)
                    command_op.Start(5000)
                    While command_op.Done = False
                        Threading.Thread.Sleep(100)
                    End While
                    If command_op.LastException.Number = 0 Then
                        Threading.Thread.Sleep(1000)
                        Dim command_res As CommCommandReset
                        command_res = New CommCommandReset(m_SerialPort)
                        command_res.Start(5000)
                        While command_res.Done = False
                            Threading.Thread.Sleep(100)
                        End While
                        If command_res.LastException.Number <> 0 Then
                            MessageBox.Show(FMain.Dictionary.GetText("TXT_SAVEEXIT_ERROR", DTXT_SAVEEXIT_ERROR), Product.ProductName, MessageBoxButtons.OK, MessageBoxIcon.Error)
                        End If
                    Else
                        MessageBox.Show(FMain.Dictionary.GetText("TXT_SAVEEXIT_ERROR", DTXT_SAVEEXIT_ERROR), Product.ProductName, MessageBoxButtons.OK, MessageBoxIcon.Error)
                    End If

                End If
                If WasOpen = False Then
                    m_SerialPort.Close()
                End If
            End If
            MMain.CommunicationFlag = False
        End If
    End Sub

    ''' <summary>
    ''' Turns per-field selection on or off for every field, and attaches the right-click header
    ''' handler only while selection mode is on. Every tab is then reset to NONE (mode on) or
    ''' DISABLED (mode off), so callers that keep selections recompute the ranges afterwards.
    ''' </summary>
    Private Sub chkSelect_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles chkSelect.CheckedChanged
        For Each pag As TabPage In TabControl1.TabPages
            For Each co As Control In pag.Controls
                If TypeOf co Is UFieldSetup Then
                    Dim ufs As UFieldSetup = DirectCast(co, UFieldSetup)
                    Dim current_setted As Boolean = ufs.Element.IsSelected
                    ufs.SelectionEnabled = chkSelect.Checked
                    ' Changing SelectionEnabled may alter a field's selection, so the element's
                    ' previous IsSelected is read first and put back when it is to be preserved.
                    If mPreserveSelection Then
                        ufs.IsSelected = current_setted
                    End If
                End If
            Next co
        Next pag
        If chkSelect.Checked Then
            AddHandler TabControl1.Click, AddressOf TabPage_Click
        Else
            RemoveHandler TabControl1.Click, AddressOf TabPage_Click
        End If
        ReDim m_SelectionRange(TabControl1.TabPages.Count - 1)
        Dim defsel As SELECTION_RANGE
        If chkSelect.Checked Then
            defsel = SELECTION_RANGE.SELECTED_NONE
        Else
            defsel = SELECTION_RANGE.SELECTED_DISABLED
        End If
        For i As Integer = 0 To TabControl1.TabPages.Count - 1
            m_SelectionRange(i) = defsel
        Next
        TabControl1.Refresh()
    End Sub

    ''' <summary>
    ''' Selects or clears every field on the page, then reports the state that actually results. A
    ''' page without fields reports NONE, and fields that keep a different state yield PARTIAL.
    ''' </summary>
    Private Function SetFieldSelection(ByVal pag As TabPage, ByVal selected As Boolean) As SELECTION_RANGE
        Dim nr_fields As Integer = 0
        Dim active_count As Integer = 0
        For Each co As Control In pag.Controls
            If TypeOf co Is UFieldSetup Then
                nr_fields += 1
                Dim UF As UFieldSetup = DirectCast(co, UFieldSetup)
                UF.IsSelected = selected
                If UF.IsSelected Then
                    active_count += 1
                End If
            End If
        Next
        Dim ret_value As SELECTION_RANGE
        If active_count = 0 Then
            ret_value = SELECTION_RANGE.SELECTED_NONE
        ElseIf active_count = nr_fields Then
            ret_value = SELECTION_RANGE.SELECTED_ALL
        Else
            ret_value = SELECTION_RANGE.SELECTED_PARTIAL
        End If
        Return ret_value
    End Function
    ''' <summary>
    ''' A right click on a tab header toggles the whole tab: NONE or PARTIAL go to ALL, and ALL goes
    ''' to NONE. If the fields end up different from the target, the result is kept when starting
    ''' from NONE, and otherwise the tab is cleared to NONE. For example, with 5 fields of which 2
    ''' refuse, the first click gives PARTIAL and the next click clears the tab.
    ''' </summary>
    Private Sub TabPage_Click(ByVal Sender As System.Object, ByVal e As System.EventArgs)
        If chkSelect.Checked Then
            Dim Mouse As MouseEventArgs = DirectCast(e, MouseEventArgs)
            If Mouse.Button = Windows.Forms.MouseButtons.Right Then
                For i As Integer = 0 To TabControl1.TabPages.Count - 1
                    Dim TabRectangle As Rectangle = TabControl1.GetTabRect(i)
                    ' The click position is tested against each header rectangle, edges included,
                    ' to find which tab was hit.
                    If Mouse.X >= TabRectangle.Location.X AndAlso Mouse.X <= TabRectangle.Location.X + TabRectangle.Size.Width AndAlso Mouse.Y >= TabRectangle.Location.Y AndAlso Mouse.Y <= TabRectangle.Location.Y + TabRectangle.Size.Height Then
                        Dim SelectionRangeStart As SELECTION_RANGE = m_SelectionRange(i)
                        Dim SelectionRangeCalculated As SELECTION_RANGE

                        Select Case m_SelectionRange(i)
                            Case SELECTION_RANGE.SELECTED_NONE, SELECTION_RANGE.SELECTED_PARTIAL
                                m_SelectionRange(i) = SELECTION_RANGE.SELECTED_ALL
                            Case SELECTION_RANGE.SELECTED_ALL
                                m_SelectionRange(i) = SELECTION_RANGE.SELECTED_NONE
                        End Select
                        SelectionRangeCalculated = SetFieldSelection(TabControl1.TabPages(i), IIf(m_SelectionRange(i) = SELECTION_RANGE.SELECTED_ALL, True, False))

                        If SelectionRangeCalculated = m_SelectionRange(i) Then Exit For
                        'Inconsistency in selection
                        If SelectionRangeStart <> SELECTION_RANGE.SELECTED_NONE Then
                            m_SelectionRange(i) = SELECTION_RANGE.SELECTED_NONE
                            SetFieldSelection(TabControl1.TabPages(i), False)
                            Exit For
                        End If

                        m_SelectionRange(i) = SelectionRangeCalculated
                        Exit For
                    End If
                Next
                TabControl1.Refresh()
            End If
        End If
    End Sub

    ''' <summary>
    ''' Recounts the selected fields on the tab that owns the changed field and stores the resulting
    ''' range for that tab. This relies on m_SelectionRange already being sized to the tabs.
    ''' </summary>
    Private Sub FieldSelectionChangedHandler(ByVal Sender As System.Object, ByVal selected As Boolean)
        Dim tab As TabPage = DirectCast(Sender, UFieldSetup).FieldTabPage
        Dim active_count As Integer = 0
        Dim nr_fields As Integer = 0
        For Each co As Control In tab.Controls
            If TypeOf co Is UFieldSetup Then
                nr_fields += 1
                Dim UF As UFieldSetup = DirectCast(co, UFieldSetup)
                If UF.IsSelected Then
                    active_count += 1
                End If
            End If
        Next
        Dim SelectionRangeCalculated As SELECTION_RANGE = SELECTION_RANGE.SELECTED_NONE
        If active_count > 0 Then
            If active_count < nr_fields Then
                SelectionRangeCalculated = SELECTION_RANGE.SELECTED_PARTIAL
            Else
                SelectionRangeCalculated = SELECTION_RANGE.SELECTED_ALL
            End If
        End If
        For i As Integer = 0 To TabControl1.TabPages.Count - 1
            If TabControl1.TabPages(i) Is tab Then
                m_SelectionRange(i) = SelectionRangeCalculated
                Exit For
            End If
        Next
        TabControl1.Refresh()
    End Sub


    ''' <summary>
    ''' Case-insensitive (invariant culture) substring search over tab captions and field labels.
    ''' Matching fields are highlighted and their tabs flagged. An empty search text clears all
    ''' highlights instead.
    ''' </summary>
    Private Sub btnSearch_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnSearch.Click
        Dim search_text As String = txtSearch.Text
        If search_text = "" Then
            btnClearSearch.PerformClick()
            Exit Sub
        End If
        search_text = search_text.ToLower(CultureInfo.InvariantCulture)
        Dim found_text As Boolean
        For i As Integer = 0 To TabControl1.TabCount - 1
            found_text = False
            If TabControl1.TabPages(i).Text.ToLower(CultureInfo.InvariantCulture).IndexOf(search_text) >= 0 Then
                found_text = True
            End If
            For Each c In TabControl1.TabPages(i).Controls
                If TypeOf c Is UFieldSetup Then
                    Dim UF As UFieldSetup = DirectCast(c, UFieldSetup)
                    If UF.Label1.Text.ToLower(CultureInfo.InvariantCulture).IndexOf(search_text) >= 0 Then
                        found_text = True
                        UF.SetFoundTextColour(True)
                    Else
                        UF.SetFoundTextColour(False)
                    End If
                End If
            Next c
            ' Grows the hit array to i + 1 on each pass, so it ends with one flag per current tab.
            ReDim Preserve m_SearchTextTabs(i)
            If found_text Then
                m_SearchTextTabs(i) = True
            Else
                m_SearchTextTabs(i) = False
            End If
        Next
        TabControl1.Invalidate()
    End Sub

    ''' <summary>
    ''' Empties the search box, removes every field highlight and drops the tab hit flags, so
    ''' TabControl1_DrawItem stops colouring the headers for search.
    ''' </summary>
    Private Sub btnClearSearch_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnClearSearch.Click
        txtSearch.Text = ""
        Dim i As Integer, c As Object
        For i = 0 To TabControl1.TabCount - 1
            For Each c In TabControl1.TabPages(i).Controls
                If TypeOf c Is UFieldSetup Then
                    Dim UF As UFieldSetup = DirectCast(c, UFieldSetup)
                    UF.SetFoundTextColour(False)
                End If
            Next c
        Next i
        m_SearchTextTabs = Nothing
        TabControl1.Invalidate()
    End Sub
End Class
