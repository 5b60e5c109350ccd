' Declares the state, events, user-facing texts, designer controls and native imports of a Windows
' Forms user control. Its controls include a data list view with details and icon views, and a
' print-format tab control with format, variable data, parameter, display format and token pages.
' It also has a preview picture with a ruler and progress bar, and rich-text edit context menus.
' Events such as SelectionChanged, PrintFormatChanged and OnProgress let a host form react to the
' control. The user32 and kernel32 imports give access to scroll-bar state, raw window messages
' and library loading.
Imports System.Runtime.InteropServices 'SCROLLINFO iDispatch
Imports BelmeTix.Dictionary
Imports BelmeTix.Communication
Imports BelmeTix.Data
Imports BelmeTix.Configuration
Imports BelmeTix.FileTypes
Imports System.Windows.Forms
Imports System.Drawing.Printing
Imports System.Drawing.Imaging
Imports System.Drawing.Drawing2D
Imports System.Drawing
Imports ScintillaNET
Imports System.Data.Odbc

Partial Public Class UData
    Inherits System.Windows.Forms.UserControl

    ''' <summary>
    ''' Win32 message code for switching a window's repainting off and on. Sent through SendMessage
    ''' with wParam IntPtr.Zero, it stops drawing; with a nonzero wParam, drawing resumes. The
    ''' window must then be invalidated for the skipped painting to appear.
    ''' </summary>
    Const WM_SETREDRAW As Integer = &HB

    Const PREVIEW_UNIT_SIZE As Integer = 35
    ''' <summary>
    ''' Like every reference field here, this starts as Nothing, so any code that reads it must
    ''' allow for no record having been stored yet.
    ''' </summary>
    Private mCopiedRecord As Record

    ''' <summary>
    ''' Qualified with Dallaza, as mDictionary is below, so the type is named explicitly next to the
    ''' imported BelmeTix.Configuration namespace.
    ''' </summary>
    Private mConfiguration As Dallaza.Configuration

    Private gCustomers As Customers

    ''' <summary>
    ''' Microsoft.VisualBasic.Collection, whose indexes start at 1, not 0, so a loop over it runs
    ''' from 1 to Count.
    ''' </summary>
    Private mSelectedObjects As Collection
    ''' <summary>
    ''' Boolean fields start as False until some code sets them.
    ''' </summary>
    Private bOnRefresh As Boolean
    Private bFastMode As Boolean

    ''' <summary>
    ''' Events the host form can subscribe to. RaiseEvent on any of them does nothing when no
    ''' handler is attached, so the control also works with no listener.
    ''' </summary>
    Public Event SelectionChanged As SelectionChangedEventHandler
    Public Event RtfChangeChanged As RtfChangeChangedEventHandler

    Public Event PrintFormatChanged As PrintFormatChangedEventHandler

    Public Event PrintFormatEdit As PrintFormatEditEventHandler

    Public Event PrintFormatEndEdit As PrintFormatEndEditEventHandler

    Public Event OnProgress As OnProgressEventHandler

    Public Event PrintBlocksNo As PrintBlocksNoEventHandler

    Public Event UndoEnable As UndoEnableEventHandler

    Public Event RedoEnable As RedoEnableEventHandler

    Public Event ScaleComLinked As ScaleComLinkedEventHandler

    ''' <summary>
    ''' Typed Object, so readers must cast to whatever was stored, and a wrong cast fails only at
    ''' run time.
    ''' </summary>
    Private mLVSelectedItem As Object

    ''' <summary>
    ''' Written with the full namespace, so the name Dictionary is not resolved through the imported
    ''' BelmeTix.Dictionary namespace.
    ''' </summary>
    Private mDictionary As Dallaza.Dictionary.Dictionary
    ''' <summary>
    ''' Typed as FMain, so this control can be tied only to that form type, not to any container.
    ''' </summary>
    Private mMyFather As FMain
    Private mMouseDownNode As TreeNode
    Private mLastMouseButton As MouseButtons
    Private mLastRtfData As String

    Private mLastHeader As String

    Private mValid As Boolean

    Private mBitmap As System.Drawing.Bitmap
    Private mRuler As System.Drawing.Bitmap

    ''' <summary>
    ''' DTXT_DIFFERENT_TERM shows a previous terminator in {0} and a new one in {1}, the order its
    ''' String.Format arguments must follow.
    ''' </summary>
    Private mTerminator As String
    Private mPrevTerminator As String

    Private mSplitterDistance As Integer

    Private mZoomPreview As Double

    Private mAttIconTypes As List(Of String)

    Private mLastListImageIndex As Integer

    Private mPreviewDelegate As PreviewDelegate
    Private mLastKeyPressTime As Double

    Private mChanged As Boolean

    Private mEditingPrintVector As PrintVector
    Private mOriginalPrintVector As PrintVector
    Private mNumFormats As Integer()

    Private mTabList As List(Of TabPage)
    Private mTabVisible As List(Of Boolean)

    Private mLVMenu As Boolean

    Private mFSearch As FSearch
    Private mFReplace As FReplace
    Private mFReplaceVisible As Boolean
    ''' <summary>
    ''' Status type nested inside the FReplace form class.
    ''' </summary>
    Private mReplaceStatus As FReplace.CReplaceStatus
    Private mNewSearch As Boolean
    Private mSpecialCharsEnabled As Boolean

    Private mOriginalRtfText As String

    Private mManagePlotNotAllowed As Boolean
    Private mCloseButtonInserted As Boolean

    Private mAsciiPage As Integer
    Private mAsciiFirstPageValue As Integer

    Private mRtfText As String

    Private mWebBrowserState As EWEBBROWSER_STATE

    Private mModelsInfo As List(Of ModelInfo)

    ''' <summary>
    ''' English texts shown to the user. Several are composite format strings for String.Format.
    ''' Each {n} needs an argument, and a call with fewer arguments than the highest index plus one
    ''' throws FormatException.
    ''' </summary>
    Const DTXT_MENU_VIEW_DETAILS As String = "Details"
    Const DTXT_MENU_VIEW_ICONS = "Icons"
    ''' <summary>
    ''' Designer-created menu item declared among the constants. WithEvents lets handler methods
    ''' attach to it with a Handles clause.
    ''' </summary>
    Friend WithEvents mnuIcons As System.Windows.Forms.MenuItem
    Const DTXT_MENU_VIEW_SMALLICONS = "Small icons"
    Const DTXT_DELETE_ITEMS As String = "Delete selected items"
    Const DTXT_ASK_DELETE_ITEMS As String = "The operation will delete the selected items. Do you wish to go on?"
    Const DTXT_DELITEM As String = "DELETE ITEM"
    Const DTXT_PRN_TXSELECTED As String = "Transmit selected print formats"
    Const DTXT_PRN_RXSELECTED As String = "Receive selected print formats"
    Const DTXT_PRN_UPDATE As String = "Receive all existing print vectors"
    Const DTXT_PRN_EDIT As String = "Edit selected print format"
    Const DTXT_EXPORT_CUSTOMERS As String = "Export selected customers"
    Const DTXT_PRN_FORMATS As String = "PRINT FORMATS"
    Const DTXT_PRN_FORMAT_INDEX As String = "Print format"
    ''' <summary>
    ''' Each {0} here takes the number of the format being sent or received; for example,
    ''' String.Format(DTXT_TRANSMITTING_FORMAT, 3) gives "Transmitting print format 3...".
    ''' </summary>
    Const DTXT_TRANSMITTING_FORMAT As String = "Transmitting print format {0}..."
    Const DTXT_PRINTFORMAT_NO As String = "PRINT FORMAT {0}"
    Const DTXT_RECEIVING_FORMAT As String = "Receiving print format {0}..."
    Const DTXT_PRN_CHANGE_SELECTED As String = "Change selected formats settings"

    'it is necessary to alert the user, not all previews are correct
    Const DTXT_NOFULLPREVIEW As String = "not fully supported for this scale version"
    Friend WithEvents MenuItem1 As System.Windows.Forms.MenuItem
    Friend WithEvents mnuEditSelectAll As System.Windows.Forms.MenuItem
    Const DTXT_NOFULLPREVIEWLANG As String = "not fully supported for this scale language"
    Const DTXT_MNUPRN_UNDO As String = "Undo"
    Const DTXT_MNUPRN_REDO As String = "Redo"
    Const DTXT_MNUPRN_CUT As String = "Cut"
    Const DTXT_MNUPRN_COPY As String = "Copy"
    Const DTXT_MNUPRN_PASTE As String = "Paste"
    Const DTXT_MNUPRN_SELALL As String = "Select all"
    Const DTXT_COPY_RECORD As String = "Copy record"
    Const DTXT_PASTE_RECORD As String = "Paste record"
    Const DTXT_REC_CLEAR_SELECTED As String = "Clear selected records"
    Const DTXT_REC_SEND_SELECTED As String = "Send selected records"
    Const DTXT_REC_SEND_SELECTED_TO_ALL As String = "Send selected records to all the scales on the net"
    Const DTXT_REC_GET_SELECTED As String = "Get selected records"
    Const DTXT_TBL_SEND_SELECTED As String = "Send selcted tables"
    Const DTXT_TBL_SEND_SELECTED_TO_ALL As String = "Send selcted tables to all the scales on the net"
    Const DTXT_TBL_GET_SELECTED As String = "Get selcted tables"
    ''' <summary>
    ''' {0} takes the previous printer name and {1} the new one, and vbCrLf splits the message into
    ''' two lines.
    ''' </summary>
    Const DTXT_CHANGED_PRINTER As String = "The printer '{0}' has been renamed in '{1}'." & vbCrLf & "Check if it is appropriate for your use."
    Const DTXT_UP_RECORD As String = "Move up"
    Const DTXT_DOWN_RECORD As String = "Move down"
    Const DTXT_CUT_RECORD As String = "Cut record"
    Const DTXT_DIFFERENT_TERM As String = "The present print format had the '{0}' terminator." & vbCrLf & "Change it to '{1}'?"
    Const DTXT_MIXED_TERMS As String = "Mixed"
    Const DTXT_SUP_VALUE As String = "Value"
    Const DTXT_SCALE_DESCRIPTION As String = "Description"
    Const DTXT_EXAMPLE As String = "Example"
    Const DTXT_SEARCH_DESC As String = "Search in description"
    Const DTXT_SEARCH_HELP As String = "Search in the help text"
    Const DTXT_TABLE_PRINT As String = "Print"
    Const DTXT_INSERT_VD As String = "Insert -->"
    Const DTXT_FILTER_DATA As String = "Filter"
    Const DTXT_FIND As String = "Find"
    Const DTXT_MISSING_PARAMETER As String = "Missing parameter"
    Const DTXT_VARIABLE_DATA As String = "Variable data"
    Const DTXT_VARIABLE_PARAM_DATA As String = "Data with parameter"
    Const DTXT_PARAMETER_VALUE As String = "Parameter value"
    Const DTXT_PROPERTY As String = "Property"
    Const DTXT_CHARACTER As String = "Character"
    Const DTXT_DECIMAL_VALUE As String = "Decimal value"
    Const DTXT_HEX_VALUE As String = "Hex value"
    Const DTXT_DB_NOTES As String = "Notes"
    Const DTXT_PRN_FORMAT_NO As String = "Print format number(s)"
    Const DTXT_PRN_PRINTER As String = "Printer"
    Const DTXT_LANGUAGE As String = "Language"
    Const DTXT_CHARSET As String = "Character set"
    Const DTXT_PRN_NO_VARDATA As String = "No variable data management"
    Const DTXT_PRN_TERMINATOR As String = "Print terminator"
    ''' <summary>
    ''' Help text for the format number field. By its rules, '1-3,8,12-15' stands for formats 1, 2,
    ''' 3, 8, 12, 13, 14 and 15: a hyphen gives an inclusive range and commas join the parts.
    ''' </summary>
    Const DTXT_PRN_FORMATS_HELP As String = "Sintax:" & vbCrLf & "single format, i.e. '1'" & vbCrLf & "interval of formats with the first and the last one separated by a hyphen, i.e. '1-5'" & vbCrLf & "concatenation of single formats and intervals separated by commas," & vbCrLf & "i.e. '1-3,8,12-15'"
    Const DTXT_PRN_FUNCTION As String = "Print function"
    Const DTXT_PRN_FORMAT_ERROR As String = "Wrong print format number(s)"
    Const DTXT_NO_FORMAT_NAME As String = "Insert the format name"
    ''' <summary>
    ''' {0} takes the name of the printer that is no longer available.
    ''' </summary>
    Const DTXT_CHECK_PRINTER As String = "The selected printer is '{0}' and it is no more available." & vbCrLf & "Check the printer."
    Const DTXT_PRN_COMMANDS As String = "Commands"
    Const DTXT_PRN_CMD_FORMAT As String = "Format"
    Const DTXT_PRN_NOTERMINATOR As String = "None"
    Const DTXT_PRINTER_FEATURES As String = "Printer features"
    Const DTXT_PRN_DPI As String = "DPI (dots per inch)"
    Const DTXT_PRN_PAPER_WIDTH As String = "Paper width"
    Const DTXT_PRN_COLUMNS As String = "Columns"
    Const DTXT_PRN_TERM_CHARS As String = "New line characters"
    Const DTXT_PRN_ASK_SAVE As String = "Save changes to the print format?"
    Const DTXT_PRN_ASK_SAVEEXIT As String = "Save changes to the print format before close the application?"
    ''' <summary>
    ''' Unlike most of the texts, these are declared without an As clause. In each of these three
    ''' messages, {0} takes the text that was searched for.
    ''' </summary>
    Const DTXT_SEARCH_FROM_BEGIN = "Text '{0}' not found." & vbCrLf & "Search again from the beginning?"
    Const DTXT_SEARCH_FROM_END = "Text '{0}' not found." & vbCrLf & "Search again from the end?"
    Const DTXT_SEARCH_NOT_FOUND = "Text '{0}' not found."
    Const DTXT_EXIT_NO_SHORTCUT = "Exit"
    Const DTXT_TOKEN = "Token"
    Const DTXT_TOKEN_DESCRIPTION = "Description"
    ''' <summary>
    ''' Needs five arguments: {0} format, {1} printer, {2} character set, {3} print terminator and
    ''' {4} one further line. A call passing only four throws FormatException.
    ''' </summary>
    Const DTXT_CHECK_BASIC_FORMAT = "For the format {0} the following settings must take place:" & vbCrLf & "Printer: {1}" & vbCrLf & "Character set: {2}" & vbCrLf & "Print terminator: {3}" & vbCrLf & "{4}" & vbCrLf & "Set them?"
    ''' <summary>
    ''' Two arguments: the format in {0} and the terminator in {1}.
    ''' </summary>
    Const DTXT_CHECK_FORMAT = "For the format {0} the following setting must take place:" & vbCrLf & "Print terminator: {1}" & vbCrLf & "Set it?"
    Const DTXT_DISPLAY_COMMAND_DATA As String = "Display commands"
    Const DTXT_DISPLAY_COMMAND As String = "Command"
    Const DTXT_HELP As String = "Help"
    Const DTXT_BASIC_MANUAL As String = "Basic Manual"
    ''' <summary>
    ''' Three arguments: the format in {0}, the text being replaced in {1} and its replacement in
    ''' {2}.
    ''' </summary>
    Const DTXT_ASK_CHANGE_PRNTERM As String = "Replace in the format {0} '{1}' with '{2}'?"
    Const DTXT_YES As String = "Yes"
    Const DTXT_YES_ALL As String = "Yes to all"
    Const DTXT_NO As String = "No"
    Const DTXT_NO_ALL As String = "No to all"

    Const DTXT_BASIC_EDIT As String = "Edit selected Basic App"
    Const DTXT_BASIC_TXSELECTED As String = "Transmit selected Basic App"
    Const DTXT_BASIC_RXSELECTED As String = "Receive selected Basic App"
    Const DTXT_BASICAPP As String = "BASIC APP"
    ''' <summary>
    ''' Unlike the numbered display-format texts below, the Basic App transfer texts carry no {0},
    ''' so String.Format ignores any argument passed with them.
    ''' </summary>
    Const DTXT_TRANSMITTING_BASICAPP As String = "Transmitting Basic App"
    Const DTXT_RECEIVING_BASICAPP As String = "Receiving Basic App"
    Const DTXT_BASIC_FUNCTIONS_TAB As String = "Basic functions"
    Const DTXT_BASIC_FUNCTIONS As String = "Functions"
    Const DTXT_WRONG_FMTNUM As String = "Wrong print format number"
    Const DTXT_BASIC_VERSION As String = "Scale's Basic interpreter version"
    Const DTXT_BASIC_INCOMPATIBLE As String = "Partially incompatible with previous versions"

    'DISPLAY FORMAT
    Const DTXT_DISPLAYFORMAT As String = "DISPLAY FORMAT"
    Const DTXT_TRANSMITTING_DISPLAYFORMAT As String = "Transmitting Display Format"
    Const DTXT_RECEIVING_DISPLAYFORMAT As String = "Receiving Display Format"
    Const DTXT_DISPLAYFORMAT_EDIT As String = "Edit selected Display Fromat"
    Const DTXT_DISPLAYFORMAT_TXSELECTED As String = "Transmit selected Display Format"
    Const DTXT_DISPLAYFORMAT_RXSELECTED As String = "Receive selected Display Format"
    ''' <summary>
    ''' {0} takes the display format number, as in the matching transmit text below.
    ''' </summary>
    Const DTXT_RECEIVING_DISPLAYFORMAT_NO As String = "Receiving display format {0}..."
    Const DTXT_TRANSMITTING_DISPLAYFORMAT_NO As String = "Transmitting display format {0}..."

    Const DTXT_DATA_NOT_FOUND As String = "Data not found"

    ''' <summary>
    ''' Controls created by the designer code. With WithEvents, assigning a new instance to one of
    ''' these fields moves its Handles-clause handlers to the new object.
    ''' </summary>
    Friend WithEvents imlAscii As System.Windows.Forms.ImageList
    Friend WithEvents scMain As System.Windows.Forms.SplitContainer
    Friend WithEvents Panel2 As System.Windows.Forms.Panel
    Friend WithEvents tabPrint As System.Windows.Forms.TabControl
    Friend WithEvents tabFormat As System.Windows.Forms.TabPage
    Friend WithEvents cboLanguage As System.Windows.Forms.ComboBox
    Friend WithEvents lblLanguage As System.Windows.Forms.Label
    Friend WithEvents chkRaw As System.Windows.Forms.CheckBox
    Friend WithEvents cboTerminator As System.Windows.Forms.ComboBox
    Friend WithEvents lblTerm As System.Windows.Forms.Label
    Friend WithEvents btnFormatHelp As System.Windows.Forms.Button
    Friend WithEvents cboPrinter As System.Windows.Forms.ComboBox
    Friend WithEvents lblPrinter As System.Windows.Forms.Label
    Friend WithEvents txtNumber As System.Windows.Forms.TextBox
    Friend WithEvents lblFormatNo As System.Windows.Forms.Label
    Friend WithEvents txtNotes As System.Windows.Forms.TextBox
    Friend WithEvents txtName As System.Windows.Forms.TextBox
    Friend WithEvents lblNotes As System.Windows.Forms.Label
    Friend WithEvents lblName As System.Windows.Forms.Label
    Friend WithEvents tabVariable As System.Windows.Forms.TabPage
    Friend WithEvents chkFilterData As System.Windows.Forms.CheckBox
    Friend WithEvents btnInsert As System.Windows.Forms.Button
    Friend WithEvents btnFind As System.Windows.Forms.Button
    Friend WithEvents txtSearch As System.Windows.Forms.TextBox
    Friend WithEvents txtExample As System.Windows.Forms.TextBox
    Friend WithEvents lblExample As System.Windows.Forms.Label
    Friend WithEvents lstVarData As System.Windows.Forms.ListView
    Friend WithEvents colValue As System.Windows.Forms.ColumnHeader
    Friend WithEvents colDescription As System.Windows.Forms.ColumnHeader
    Friend WithEvents tabParameter As System.Windows.Forms.TabPage
    Friend WithEvents chkFilterDataPar As System.Windows.Forms.CheckBox
    Friend WithEvents wbrParameterHelp As System.Windows.Forms.WebBrowser
    Friend WithEvents btnInsertPar As System.Windows.Forms.Button
    Friend WithEvents lblParameterHelp As System.Windows.Forms.Label
    Friend WithEvents txtParameter As System.Windows.Forms.TextBox
    Friend WithEvents lblParameter As System.Windows.Forms.Label
    Friend WithEvents btnFindPar As System.Windows.Forms.Button
    Friend WithEvents txtSearchPar As System.Windows.Forms.TextBox
    Friend WithEvents lstVarDataParam As System.Windows.Forms.ListView
    Friend WithEvents ColumnHeader1 As System.Windows.Forms.ColumnHeader
    Friend WithEvents ColumnHeader2 As System.Windows.Forms.ColumnHeader
    Friend WithEvents tabDisplayFormat As System.Windows.Forms.TabPage
    Friend WithEvents wbrDisplayHelp As System.Windows.Forms.WebBrowser
    Friend WithEvents pgbPreview As System.Windows.Forms.ProgressBar
    Friend WithEvents picPreview As System.Windows.Forms.PictureBox
    Friend WithEvents LVData As System.Windows.Forms.ListView
    Friend WithEvents picRuler As System.Windows.Forms.PictureBox
    Friend WithEvents lblBasicVersion As System.Windows.Forms.Label
    Friend WithEvents btnBasicManual As System.Windows.Forms.Button
    Friend WithEvents lblIncompatible As System.Windows.Forms.Label
    Friend WithEvents btnPrintDataVariables As System.Windows.Forms.Button
    Friend WithEvents btnPrintData As System.Windows.Forms.Button
    Friend WithEvents btnPrintBasic As System.Windows.Forms.Button
    ''' <summary>
    ''' These use the short names TabPage, WebBrowser, Button, ListView and ColumnHeader, resolved
    ''' through Imports System.Windows.Forms, where the fields above spell out the full namespace.
    ''' </summary>
    Friend WithEvents tabTokens As TabPage
    Friend WithEvents wbrTokenHelp As WebBrowser
    Friend WithEvents btnInsertToken As Button
    Friend WithEvents lstTokens As ListView
    Friend WithEvents ColumnHeader6 As ColumnHeader
    Friend WithEvents ColumnHeader7 As ColumnHeader
    Friend WithEvents trmRTBox As Timer

    ''' <summary>
    ''' Designer container that collects components so they can be disposed together with the
    ''' control.
    ''' </summary>
    Private components As System.ComponentModel.IContainer
    ''' <summary>
    ''' ContextMenu and MenuItem are the older WinForms menu classes, not ContextMenuStrip and
    ''' ToolStripMenuItem.
    ''' </summary>
    Friend WithEvents MNU As System.Windows.Forms.ContextMenu
    Friend WithEvents ImgList As System.Windows.Forms.ImageList
    Friend WithEvents ImgBig As System.Windows.Forms.ImageList
    Friend WithEvents MNUView As System.Windows.Forms.ContextMenu
    Friend WithEvents mnuDetails As System.Windows.Forms.MenuItem
    Friend WithEvents mnuBig As System.Windows.Forms.MenuItem
    Friend WithEvents mnuEditUndo As System.Windows.Forms.MenuItem
    Friend WithEvents mnuEditRedo As System.Windows.Forms.MenuItem
    Friend WithEvents MenuItem2 As System.Windows.Forms.MenuItem
    Friend WithEvents mnuEditCut As System.Windows.Forms.MenuItem
    Friend WithEvents mnuEditCopy As System.Windows.Forms.MenuItem
    Friend WithEvents MnuEditPaste As System.Windows.Forms.MenuItem
    Friend WithEvents mnuEditRich As System.Windows.Forms.ContextMenu

    ''' <summary>
    ''' Fills the SCROLLINFO passed ByRef for the bar chosen by fnBar. Per Win32, the caller sets
    ''' cbSize and fMask first, and a zero result means the call failed.
    ''' </summary>
    <DllImport("user32.dll", EntryPoint:="GetScrollInfo")>
    Private Shared Function GetScrollInfo(ByVal hWnd As IntPtr, ByVal fnBar As ScrollBarDirection, ByRef lpsi As SCROLLINFO) As Integer
    End Function

    ''' <summary>
    ''' Writes the lpsi fields selected by fMask to the scroll bar and returns the current thumb
    ''' position. With bRepaint True, the bar is redrawn at once.
    ''' </summary>
    <DllImport("user32.dll", EntryPoint:="SetScrollInfo")>
    Private Shared Function SetScrollInfo(ByVal hWnd As IntPtr, ByVal fnBar As ScrollBarDirection, ByRef lpsi As SCROLLINFO, ByVal bRepaint As Boolean) As Integer
    End Function

    ''' <summary>
    ''' General window-message sender, the kind of call WM_SETREDRAW needs. CharSet.Auto binds to
    ''' the Unicode SendMessageW on current Windows, and SetLastError lets Marshal.GetLastWin32Error
    ''' read the failure code after the call.
    ''' </summary>
    <DllImport("user32.dll", EntryPoint:="SendMessage", CharSet:=CharSet.Auto, SetLastError:=True)>
    Private Shared Function SendMessage(ByVal hWnd As IntPtr, ByVal Msg As UInteger, ByVal wParam As IntPtr, ByVal lParam As IntPtr) As IntPtr
    End Function

    ''' <summary>
    ''' Public and Shared, so other classes can call it without an instance. It returns IntPtr.Zero
    ''' when the library cannot be loaded, and because SetLastError is True,
    ''' Marshal.GetLastWin32Error then gives the reason. With no CharSet given, the path is
    ''' marshaled as ANSI text.
    ''' </summary>
    <DllImport("kernel32.dll", EntryPoint:="LoadLibrary", SetLastError:=True)>
    Public Shared Function LoadLibrary(ByVal lpFileName As String) As IntPtr
    End Function

End Class
