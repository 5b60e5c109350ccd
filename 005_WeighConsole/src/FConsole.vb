' Runs a tray-resident console for a weighing scale: it shows the latest weight over a skin image
' and, on a global hotkey, types that weight into whichever application has focus, either once or
' repeatedly on a timer. Readings arrive from a WeighManagement object through GotResponse and are
' passed with Invoke to VisWeightProc, which updates the label, the tray icon's blink state and
' the pending send. Sending goes through SendData and PrintData; an alibi-ID request comes back
' through GotPID instead. Zero, tare and close requests made while the send timer runs are held in
' flags and carried out by tmrSend_Tick. Each running copy gets an instance number that selects
' its own numbered configuration, port and hotkey files.
Imports Dallaza
Imports Dallaza.Communication
Imports Dallaza.Dictionary
Imports System.Text.RegularExpressions
Imports System.ComponentModel
Imports System.Text
Imports System.Runtime.InteropServices


Public Class FConsole

    ''' <summary>
    ''' Lower bound in milliseconds for the repeat-send interval; a smaller configured interval is
    ''' raised to this value and written back to the hotkey file in HotKeyLstn_HotKeyMatch.
    ''' </summary>
    Public Shared MIN_INTERVAL_TIME As Integer = 1000
    ''' <summary>
    ''' Zero for the first running copy, otherwise the number of other copies found by
    ''' CheckInstance; a value n selects files with the suffix n+1, so NumInstance = 2 reads
    ''' Configuration3.xml, Port3.xml and HotKeyConfig3.xml and adds " (3)" to the title.
    ''' </summary>
    Public Shared NumInstance As Integer = 0
    ''' <summary>
    ''' One typeable symbol with the scan code and virtual-key code that PrintData and SendAsciiCar
    ''' pass to keybd_event.
    ''' </summary>
    Private Class CKey
        Public Symbol As String
        Public Scancode1 As Integer
        Public VirtualKey As Integer
        Public Sub New(ByVal sym As String, ByVal code As Integer, ByVal vkey As Integer)
            Symbol = sym
            Scancode1 = code
            VirtualKey = vkey
        End Sub
    End Class
    ''' <summary>
    ''' Lookup table for PrintData: a symbol found here is typed with its own key codes, and a zero
    ''' VirtualKey means the virtual key is derived from the scan code with MapVirtualKeyEx.
    ''' SendAsciiCar relies on the first ten entries being the digits "0" to "9" in order.
    ''' </summary>
    Private Shared KEYCODE() As CKey = {New CKey("0", 82, 96), _
            New CKey("1", 79, 97), New CKey("2", 80, 98), New CKey("3", 81, 99), New CKey("4", 75, 100), _
            New CKey("5", 76, 101), New CKey("6", 77, 102), New CKey("7", 71, 103), New CKey("8", 72, 104), _
            New CKey("9", 73, 105), New CKey(" ", 57, 0), New CKey(".", 83, &H6E), New CKey("-", 74, 109)}
    Private Shared LSHIFT_SCANCODE1 As Integer = 42
    Private Shared VK_LSHIFT As Integer = &HA0
    Private Shared RSHIFT_SCANCODE1 As Integer = 54
    Private Shared VK_RSHIFT As Integer = &HA1
    Private Shared LCTRL_SCANCODE1 As Integer = 29
    Private Shared VK_LCONTROL As Integer = &HA2
    Private Shared RCTRL_SCANCODE1 As Integer = 29
    Private Shared VK_RCONTROL As Integer = &HA3
    Private Shared LALT_SCANCODE1 As Integer = 56
    Private Shared VK_LALT As Integer = &HA4
    Private Shared RALT_SCANCODE1 As Integer = 56
    Private Shared VK_RALT As Integer = &HA5
    Private Shared NUMLOCK_SCANCODE1 As Integer = 69
    Private Shared CAPSLOCK_SCANCODE1 As Integer = 58

    Private Const SHIFT_KEY As Integer = 16
    Private Const CTRL_KEY As Integer = 17
    Private Const ALT_KEY As Integer = 18

    Private Const FRAME_WIDTH As Integer = 2
    ''' <summary>
    ''' The three clickable regions drawn on the skin, each calling its handler through RaiseClick;
    ''' their order must match KEY_INDEX, and FConsole_Load may move or resize each one from the
    ''' Product skin values.
    ''' </summary>
    Private BUTTON() As ScaleButton = {New ScaleButton("ZERO", New Point(60, 188), New Size(43, 48), _
        New ScaleButton.ClickEventHandler(AddressOf ZeroFunction)), _
        New ScaleButton("TARE", New Point(129, 188), New Size(43, 48), _
        New ScaleButton.ClickEventHandler(AddressOf TareFunction)), _
        New ScaleButton("C", New Point(337, 188), New Size(43, 48), _
        New ScaleButton.ClickEventHandler(AddressOf CFunction))}
    ''' <summary>
    ''' Indexes into BUTTON, so these values follow the order of the array entries.
    ''' </summary>
    Public Enum KEY_INDEX As Integer
        KEY_ZERO = 0
        KEY_TARE = 1
        KEY_C = 2
    End Enum
    Private m_Serial As SerialPort
    Private WithEvents manageW As WeighManagement
    Private WithEvents HotKeyLstn As GlobalHotKeyListener
    Private SerialConf As HotKeyConfig
    Private mUseSendKeys As Boolean
    Private mShiftDigits As Boolean
    Private mApplicationArguments() As String
    Private mNoAskOtherInstance As Boolean
    Private mNoBridge As Boolean
    Private mNoSwitchToCommandMode As Boolean
    Private mExportWeighsOnly As Boolean
    ''' <summary>
    ''' Stays -1 unless a valid "-S" argument between 1 and 512 is given; the value is handed to the
    ''' USB drive dialog unchanged.
    ''' </summary>
    Private mTransferSize As Integer = -1
    Private mDebugMessage As Boolean = False
    Private mSkinCheck As Boolean
    ''' <summary>
    ''' An X below zero means the skin-check measuring frame is not shown; MouseClick, MouseMove,
    ''' Paint and MouseWheelManager all test this.
    ''' </summary>
    Private mButtonFrameLoc As Point = New Point(-1, -1)
    Private mButtonFrameSize As Size
    ''' <summary>
    ''' Guards FConsole_Resize against re-entering itself when it sets the form height.
    ''' </summary>
    Private mResizing As Boolean = False
    Private mStartWidth As Integer
    Private mStartHeight As Integer
    Private mSkinStartWidth As Integer
    Private mSkinStartHeight As Integer
    Private mWeightStartLocation As Point
    Private mWeightStartSize As Size
    Private mFontStartSize As Single
    ''' <summary>
    ''' Index of the button pressed in MouseDown and drawn with a red frame, or -1 for none; MouseUp
    ''' clicks only when the release lands on this same button.
    ''' </summary>
    Private mShowKeyFrame As Integer = -1
    Private mWeight As String
    Private mStable As Boolean
    Private mVisWeightDelegate As VisWeightDelegate
    Private Shared mDictionary As Dallaza.Dictionary.Dictionary

    Private mAskClose As Boolean = True
    Private mMyText As String
    ''' <summary>
    ''' True from the moment a "WEIGHLIST" reading arrives until the weigh list dialog closes, so
    ''' further such readings do not open a second dialog.
    ''' </summary>
    Private mManagingWeighList As Boolean
    Private mNumBlinks As Integer
    Private mBlinkRed As Boolean
    Private mScaleConnected As Boolean
    ''' <summary>
    ''' Re-entrancy guard set around close, configuration, weigh list and USB drive actions so tray
    ''' menu clicks are ignored while one of them is in progress.
    ''' </summary>
    Private mMenuActive As Boolean
    ''' <summary>
    ''' Set by the hotkey or by tmrSend_Tick and consumed by the next VisWeightProc, so each send
    ''' uses the weight that has just been shown.
    ''' </summary>
    Private mSend As Boolean
    Private mCloseRequest As Boolean
    Private mZeroRequest As Boolean
    Private mTareRequest As Boolean
    Private mTrayIcon As Icon
    Private mRedTrayIcon As Icon
    ''' <summary>
    ''' Repeat-send state: RUNNING while tmrSend fires, STOPPING after a stop request until the next
    ''' tick, STOPPED once that tick turns the timer off.
    ''' </summary>
    Private mSendTimer As SEND_TIMER_STATE
    Private mUsbDeviceState As UsbSerialFtdi.USB_DEVICE_STATE
    Private mUsbPort As String
    Private mAppName As String = "Weigh Console"

    Private Const DTXT_WC_ASK_CLOSE As String = "Close application?"
    Private Const DTXT_WC_SHOW As String = "Show"
    Private Const DTXT_WC_CONFIGURE As String = "Config"
    Private Const DTXT_WC_CLOSE As String = "Close"
    Private Const DTXT_WC_ASK_RESTART As String = "The selected language will be active the next time the application starts." & _
        " Restart the application right now?"
    Private Const DTXT_WC_WEIGH_LIST As String = "Weigh List"
    Private Const DTXT_EXE_AS_ADMIN As String = "The application should run with administrator privileges." & ControlChars.CrLf & _
        "Right click on the application icon and click on 'Run as administrator'." & ControlChars.CrLf & _
        "To permanently run the application as administrator right click on the application icon, click on Properties," & _
        ControlChars.CrLf & _
        "select the Shortcut tab, click on Advanced and check 'Run as administrator'." & ControlChars.CrLf & _
        "Click Ok, close the Properties page and start the application again." & ControlChars.CrLf & _
        "Continue to run the application with lower than administrator privileges?"
    Private Const DTXT_WC_ASK_NEW_INSTANCE As String = "WeighConsole is already running, launch" & ControlChars.CrLf & _
        "another instance of the application?"
    Private Const DTXT_WC_MNU_USBKEY As String = "USB drive management"
    Private Const DTXT_ACTIVE_USB_PORT As String = "Active USB port"

#Region "Windows DLL declarations"
    ''' <summary>
    ''' The class name is passed as IntPtr so that IntPtr.Zero can be given, making FindWindow match
    ''' on the window title alone.
    ''' </summary>
    Private Declare Auto Function FindWindow Lib "user32.dll" (ByVal lpClassName As IntPtr, ByVal lpWindowName As String) As IntPtr


    Private Const WM_SYSCOMMAND As Integer = &H112
    Private Const SC_MAXIMIZE As Integer = &HF030, SC_RESTORE As Integer = &HF120
    Private Const SW_SHOWNORMAL As Integer = 1
    Private Const SW_SHOWMINIMIZED As Integer = 2


    Public Declare Auto Function SendMessage Lib "user32.dll" Alias "SendMessage" (ByVal hwnd As IntPtr, _
                                ByVal wMsg As Integer, _
                                ByVal wParam As Integer, _
                                ByVal lParam As IntPtr) As IntPtr
    <System.Runtime.InteropServices.DllImportAttribute("kernel32.dll", EntryPoint:="GetLastError", CharSet:=CharSet.Ansi, SetLastError:=True, ExactSpelling:=True, CallingConvention:=System.Runtime.InteropServices.CallingConvention.StdCall)> _
    Public Shared Function GetLastError() As Integer
    End Function
#End Region

#Region "SetWindowsPositionAPI"

    Private Shared HWND_TOPMOST As IntPtr = New IntPtr(-1)
    Private Shared HWND_NOTOPMOST As IntPtr = New IntPtr(-2)
    Private Shared ReadOnly SWP_NOSIZE As UInt32 = Convert.ToUInt32(1)
    Private Shared ReadOnly SWP_NOMOVE As UInt32 = Convert.ToUInt32(2)
    Private Shared ReadOnly SWP_SHOWWINDOW As UInt32 = Convert.ToUInt32(64)

    Private Declare Function SetWindowPos Lib "user32.dll" (ByVal hWnd As IntPtr, ByVal hWndInsertAfter As IntPtr, _
ByVal X As Integer, ByVal Y As Integer, ByVal cx As Integer, ByVal cy As Integer, ByVal uFlags As UInt32) As Boolean
    Private Declare Function SetForegroundWindow Lib "user32" Alias "SetForegroundWindow" (ByVal hwnd As IntPtr) As Integer
    Private Declare Function BringWindowToTop Lib "user32" Alias "BringWindowToTop" (ByVal hwnd As IntPtr) As Boolean
#End Region

#Region "GetSetWindowsPlacement"
    Private Declare Function GetWindowPlacement Lib "user32.dll" (ByVal hWnd As IntPtr, ByRef lpwndpl As WINDOWPLACEMENT) As Boolean
    Private Declare Function SetWindowPlacement Lib "user32.dll" (ByVal hWnd As IntPtr, ByRef lpwndpl As WINDOWPLACEMENT) As Boolean

    <StructLayout(LayoutKind.Sequential)> _
    Private Structure POINTAPI
        Public x As Integer
        Public y As Integer
    End Structure

    <StructLayout(LayoutKind.Sequential)> _
    Private Structure RECT
        Public Left As Integer
        Public Top As Integer
        Public Right As Integer
        Public Bottom As Integer
    End Structure

    <StructLayout(LayoutKind.Sequential)> _
    Private Structure WINDOWPLACEMENT
        Public Length As Integer
        Public flags As Integer
        Public showCmd As Integer
        Public ptMinPosition As POINTAPI
        Public ptMaxPosition As POINTAPI
        Public rcNormalPosition As RECT
    End Structure

#End Region


    Private Declare Function GetKeyState Lib "user32.dll" (ByVal keyCode As Short) As Short

    Private Declare Function MapVirtualKeyEx Lib "user32.dll" Alias "MapVirtualKeyExA" (ByVal uCode As Integer, ByVal uMapType As Integer, _
        ByVal dwKeybLayOut As Integer) As Integer
    Private Declare Sub keybd_event Lib "user32.dll" (ByVal bVk As Byte, ByVal bScan As Byte, ByVal dwFlags As Integer, ByVal dwExtraInfo As Integer)
    Private Const KEYEVENTF_KEYUP As Integer = &H2
    Private Const KEYEVENTF_EXTENDEDKEY As Integer = &H1
    Private Const MAPVK_VK_TO_VSC As Integer = &H0
    Private Const MAPVK_VSC_TO_VK As Integer = &H1
    Private Const MAPVK_VK_TO_CHAR As Integer = &H2
    Private Const MAPVK_VSC_TO_VK_EX As Integer = &H3
    Private Const MAPVK_VK_TO_VSC_EX As Integer = &H4
    Private Declare Function GetKeyboardLayout Lib "user32.dll" (ByVal thread_id As Integer) As Integer

#Region "Windows.Form events"
    Private Declare Function Beep Lib "kernel32.dll" Alias "Beep" (ByVal dwFreq As Integer, ByVal dwDuration As Int32) As Boolean
#End Region

    Public Sub New()
        MyBase.New()
        InitializeComponent()
    End Sub

#Region "Windows Form"
    Private Sub FConsole_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load

        ' Each skin value below is applied only when it is set; a negative X or width keeps the
        ' designer's placement.
        If Product.WCSkin IsNot Nothing Then
            PictureBox1.Image = Product.WCSkin
        End If

        If Product.WCIcon IsNot Nothing Then
            mTrayIcon = Product.WCIcon
        Else
            mTrayIcon = My.Resources.IconaDallaza32
        End If

        If Product.WCName <> "" Then
            mAppName = Product.WCName
        End If
        ntfTray.Icon = mTrayIcon


        If Product.WCWeightLabelLocation.X >= 0 Then
            LabelW.Location = Product.WCWeightLabelLocation
        End If

        If Product.WCWeightLabelSize.Width >= 0 Then
            LabelW.Size = New Size(Product.WCWeightLabelSize.Width, Product.WCWeightLabelSize.Height)
        End If

        If Product.WCZeroKeyLocation.X >= 0 Then
            ' Both the start and the current geometry are set, because FConsole_Resize scales
            ' buttons from their start values.
            BUTTON(KEY_INDEX.KEY_ZERO).StartLocation = New Point(Product.WCZeroKeyLocation.X, Product.WCZeroKeyLocation.Y)
            BUTTON(KEY_INDEX.KEY_ZERO).Location = New Point(Product.WCZeroKeyLocation.X, Product.WCZeroKeyLocation.Y)
        End If

        If Product.WCZeroKeySize.Width >= 0 Then
            BUTTON(KEY_INDEX.KEY_ZERO).StartButtonSize = New Size(Product.WCZeroKeySize.Width, Product.WCZeroKeySize.Height)
            BUTTON(KEY_INDEX.KEY_ZERO).ButtonSize = New Size(Product.WCZeroKeySize.Width, Product.WCZeroKeySize.Height)
        End If

        If Product.WCTareKeyLocation.X >= 0 Then
            BUTTON(KEY_INDEX.KEY_TARE).StartLocation = New Point(Product.WCTareKeyLocation.X, Product.WCTareKeyLocation.Y)
            BUTTON(KEY_INDEX.KEY_TARE).Location = New Point(Product.WCTareKeyLocation.X, Product.WCTareKeyLocation.Y)
        End If

        If Product.WCTareKeySize.Width >= 0 Then
            BUTTON(KEY_INDEX.KEY_TARE).StartButtonSize = New Size(Product.WCTareKeySize.Width, Product.WCTareKeySize.Height)
            BUTTON(KEY_INDEX.KEY_TARE).ButtonSize = New Size(Product.WCTareKeySize.Width, Product.WCTareKeySize.Height)
        End If

        If Product.WCCKeyLocation.X >= 0 Then
            BUTTON(KEY_INDEX.KEY_C).StartLocation = New Point(Product.WCCKeyLocation.X, Product.WCCKeyLocation.Y)
            BUTTON(KEY_INDEX.KEY_C).Location = New Point(Product.WCCKeyLocation.X, Product.WCCKeyLocation.Y)
        End If

        If Product.WCCKeySize.Width >= 0 Then
            BUTTON(KEY_INDEX.KEY_C).StartButtonSize = New Size(Product.WCCKeySize.Width, Product.WCCKeySize.Height)
            BUTTON(KEY_INDEX.KEY_C).ButtonSize = New Size(Product.WCCKeySize.Width, Product.WCCKeySize.Height)
        End If

        ' Sizes at load time are the base that FConsole_Resize scales from, so they must be
        ' captured after the skin values above are applied.
        mStartWidth = MyBase.Width
        mStartHeight = MyBase.Height
        mSkinStartWidth = PictureBox1.Width
        mSkinStartHeight = PictureBox1.Height
        mWeightStartLocation = LabelW.Location
        mWeightStartSize = LabelW.Size
        mFontStartSize = LabelW.Font.Size

        Dim bmp As Bitmap = PictureBox1.Image
        ' The label background takes the skin's colour 50 pixels right of and below the label's
        ' top-left corner; GetPixel throws if that point lies outside the bitmap.
        Dim col As Color = bmp.GetPixel(LabelW.Location.X + 50, LabelW.Location.Y + 50)
        LabelW.BackColor = col

        CreateRedIcon()

        Dim ver As Version
        ' Each part is left-padded with zeros and then cut to its last characters: version 1.2.3
        ' gives "01", "002" and "003", shown as " v.1.02.03"; a major of 12 gives "012", cut to
        ' "12".
        Dim CompactMajor As New System.Text.StringBuilder("0")
        Dim CompactMinor As New System.Text.StringBuilder("00")
        Dim CompactBuild As New System.Text.StringBuilder("00")
        ver = New Version(System.Windows.Forms.Application.ProductVersion)
        CompactMajor.Append(ver.Major.ToString)
        CompactMinor.Append(ver.Minor.ToString)
        CompactBuild.Append(ver.Build.ToString)

        MyBase.Text = mAppName
        MyBase.Text &= " v." & IIf(ver.Major < 10, Strings.Right(CompactMajor.ToString, 1), Strings.Right(CompactMajor.ToString, 2)) & "." & _
        Strings.Right(CompactMinor.ToString, 2) & "." & Strings.Right(CompactBuild.ToString, 2)

        mMyText = MyBase.Text

        mVisWeightDelegate = AddressOf VisWeightProc
        ' The unnumbered configuration is read first because CheckInstance needs the dictionary to
        ' ask its question; a later copy reloads its own numbered file afterwards.
        Dim cfg As Configuration = Configuration.DeSerializeConfiguration("Configuration.xml")
        mDictionary = New Dallaza.Dictionary.Dictionary(Application.StartupPath & "\Language\" & cfg.Language & ".ini", cfg.Language)

        ' ApplicationArguments must be set before the form loads for these switches to take
        ' effect; an unknown argument is ignored.
        If mApplicationArguments IsNot Nothing Then
            If mApplicationArguments.Length > 0 Then
                For Each arg As String In mApplicationArguments
                    If arg = "CHECKSKIN" Then
                        Me.mSkinCheck = True
                        lblLoc.Text = ""
                        lblLoc.Visible = True
                        AddHandler MyBase.MouseWheel, AddressOf Me.MouseWheelManager
                    Else
                        If arg = "-N" Then
                            Me.mNoAskOtherInstance = True
                        ElseIf arg = "-B" Then
                            Me.mNoBridge = True
                        ElseIf arg = "-C" Then
                            Me.mNoSwitchToCommandMode = True
                        ElseIf arg = "-E" Then
                            Me.mExportWeighsOnly = True
                        ElseIf arg.StartsWith("-S") Then
                            Dim Val As String = arg.Substring(2)
                            Dim Num As Integer = 0
                            If Integer.TryParse(Val, Num) Then
                                If Num > 0 AndAlso Num <= 512 Then
                                    Me.mTransferSize = Num
                                End If
                            End If
                        ElseIf arg = "-L" Then
                            Me.mDebugMessage = True
                        End If
                    End If
                Next
            End If
        End If

        ' True means the user chose not to start another copy, so the form closes without the
        ' close question.
        If CheckInstance() Then
            mAskClose = False
            MyBase.Close()
        Else
            If NumInstance > 0 Then
                cfg = Configuration.DeSerializeConfiguration("Configuration" & (NumInstance + 1).ToString & ".xml")
                mDictionary = New Dallaza.Dictionary.Dictionary(Application.StartupPath & "\Language\" & cfg.Language & ".ini", cfg.Language)
                mMyText &= " (" & (NumInstance + 1).ToString & ")"
                ntfTray.Text &= " (" & (NumInstance + 1).ToString & ")"
            End If

            MyBase.Text = mMyText

            mnuShow.Text = mDictionary.GetText("TXT_WC_SHOW", "Show")
            mnuConfig.Text = mDictionary.GetText("TXT_WC_CONFIGURE", "Config")
            mnuClose.Text = mDictionary.GetText("TXT_WC_CLOSE", "Close")
            mnuWeighList.Text = mDictionary.GetText("TXT_WC_WEIGH_LIST", "Weigh List")
            mnuUsbKey.Text = mDictionary.GetText("TXT_WC_MNU_USBKEY", "USB drive management")

            If NumInstance > 0 Then
                m_Serial = New SerialPort("Port" & (NumInstance + 1).ToString & ".xml")
            Else
                m_Serial = New SerialPort("Port.xml")
            End If
            ' With "-E" the program only runs the USB drive dialog and then closes, never creating
            ' the weight manager or the hotkey listener.
            If Me.mExportWeighsOnly Then
                ExportWeighs()
                Me.mAskClose = False
                MyBase.Close()
            Else
                m_Serial.Port232.Log = True
                manageW = New WeighManagement(m_Serial)

                ' Must be assigned before any reading or hotkey can call ActionError, which
                ' invokes this delegate.
                ActionErrorExe = AddressOf ActionErrorFun
                ActiveKeyListener()
                If SerialConf IsNot Nothing AndAlso SerialConf.StartIconized Then
                    MyBase.WindowState = FormWindowState.Minimized
                End If
                If SerialConf IsNot Nothing Then
                    mUseSendKeys = SerialConf.UseSendKey
                    mShiftDigits = Me.SerialConf.ShiftDigits
                End If
                HideForm()

            End If
        End If

    End Sub
    ''' <summary>
    ''' Builds the alert tray icon by painting every fully transparent pixel of the normal icon red
    ''' while leaving visible pixels unchanged.
    ''' </summary>
    Private Sub CreateRedIcon()
        Dim bmp As Bitmap = mTrayIcon.ToBitmap
        Dim w As Integer
        Dim h As Integer
        For w = 0 To bmp.Width - 1
            For h = 0 To bmp.Height - 1
                Dim col As Color = bmp.GetPixel(w, h)
                If col.A = 0 Then
                    bmp.SetPixel(w, h, Color.Red)
                End If
            Next
        Next
        Dim p As IntPtr = bmp.GetHicon
        mRedTrayIcon = Icon.FromHandle(p)
    End Sub
    ''' <summary>
    ''' Returns True only when another copy is running and the user declined to start a new one; in
    ''' that case the other copy's window is restored and brought forward. The check is tried up to
    ''' three times, 500 ms apart, and ends early with False as soon as no other process with this
    ''' name is found. A "Yes" answer, or the "-N" switch, sets NumInstance to the number of other
    ''' copies.
    ''' </summary>
    Private Function CheckInstance() As Boolean
        Dim NumRetries As Integer = 3
        Dim ret As Boolean = False
        Dim alredyAsked As Boolean = False
        Dim resp As DialogResult
        Do While NumRetries > 0
            Dim procName As String = "WeighConsole"
            Dim objArray() As System.Diagnostics.Process
            Dim Rc As System.Diagnostics.Process = Nothing
            Dim Count As Integer = 0

            ' The result includes this process, so more than one entry means at least one other
            ' copy exists.
            objArray = System.Diagnostics.Process.GetProcessesByName(procName)
            Count = objArray.Length

            If objArray.Length > 1 Then

                Dim El As Integer
                Dim CurProc As Integer = Process.GetCurrentProcess.Id

                For El = 0 To objArray.Length - 1
                    If objArray(El).Id <> CurProc Then
                        Rc = objArray(El)
                        Exit For
                    End If
                Next

                If Rc IsNot Nothing Then
                    If Me.mNoAskOtherInstance Then
                        resp = DialogResult.Yes
                        NumInstance = Count - 1
                    ElseIf Not alredyAsked Then
                        Dim txt As String = mDictionary.GetText("TXT_WC_ASK_NEW_INSTANCE", _
                            "WeighConsole is already running, launch" & ControlChars.CrLf & _
                            "another instance of the application?")
                        resp = MessageBox.Show(txt, Application.ProductName, _
                            MessageBoxButtons.YesNo, MessageBoxIcon.Question)
                        alredyAsked = True
                        If resp = DialogResult.Yes Then
                            NumInstance = Count - 1
                        End If
                    End If

                    ' While another copy remains, a "No" answer only acts on the last try; earlier
                    ' tries wait so the loop can find the other copy gone.
                    If resp = DialogResult.No Then
                        If NumRetries = 1 Then
                            Dim windowName As String = Rc.MainWindowTitle
                            Dim otherWindow As System.IntPtr = FindWindow(System.IntPtr.Zero, windowName)
                            If otherWindow <> System.IntPtr.Zero Then
                                SendMessage(otherWindow, WM_SYSCOMMAND, SC_RESTORE, System.IntPtr.Zero)
                                SetForegroundWindow(otherWindow)
                                BringWindowToTop(otherWindow)
                            End If
                            ret = True
                        Else
                            System.Threading.Thread.Sleep(500)
                        End If
                    Else
                        ret = False
                    End If

                Else
                    ret = False
                    Exit Do
                End If
            Else
                ret = False
                Exit Do
            End If
            NumRetries -= 1
        Loop
        CheckInstance = ret
    End Function

    Private Sub FConsole_Disposed(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Disposed
        If m_Serial IsNot Nothing Then
            m_Serial.Close()
        End If
    End Sub
    Public ReadOnly Property WeightManager() As WeighManagement
        Get
            WeightManager = manageW
        End Get
    End Property
    Public Property ApplicationArguments() As String()
        Get
            ApplicationArguments = Me.mApplicationArguments
        End Get
        Set(ByVal Value As String())
            Me.mApplicationArguments = Value
        End Set
    End Property

    ''' <summary>
    ''' Runs on the UI thread through Invoke from manageW_GotResponse and reads mWeight and mStable
    ''' set just before the call.
    ''' </summary>
    Private Sub VisWeightProc()

        ' "WEIGHLIST" is not shown as a weight; it starts tmrWeighList, which opens the weigh list
        ' dialog in automatic read mode once this method has returned.
        If mWeight = "WEIGHLIST" Then
            If Not mManagingWeighList Then
                mManagingWeighList = True
                tmrWeighList.Enabled = True
            End If
        Else
            LabelW.Text = mWeight
            ' "-" marks a missing reading: the tray icon turns red, and blinking starts only when
            ' the scale was connected before, so a continuing disconnection does not restart it.
            If mWeight = "-" Then
                ntfTray.Icon = mRedTrayIcon
                If mScaleConnected Then
                    mNumBlinks = 0
                    mBlinkRed = True
                    TmrBlink.Interval = 500
                    TmrBlink.Enabled = True
                    mBlinkStatus = TBLINK_STATUS.BLINK_ON
                End If
                mScaleConnected = False
            Else
                mScaleConnected = True
                ' The normal icon is restored only when no blink sequence is running; otherwise
                ' TmrBlink_Tick decides the icon.
                If mBlinkStatus = TBLINK_STATUS.BLINK_OFF Then
                    ntfTray.Icon = mTrayIcon
                    TmrBlink.Enabled = False
                End If
            End If
            ' While minimized, the window title shows the weight itself.
            If Me.WindowState = FormWindowState.Minimized Then
                MyBase.Text = mWeight
            Else
                MyBase.Text = mMyText
            End If
        End If

        ' A pending send is carried out only after the label holds the new weight, because
        ' SendData reads LabelW.Text; with no scale connected it signals an error instead.
        If mSend Then
            mSend = False
            If Not Me.mScaleConnected Then
                ActionError()
            Else
                SendData()
            End If
        End If
    End Sub
    ''' <summary>
    ''' Weight requests are stopped around the version query so that only the query uses the port;
    ''' an empty reply is reported as a timeout.
    ''' </summary>
    Private Sub cmdGetVer_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdGetVer.Click
        Dim Scale As New WeighConsole.Scale
        manageW.StopWeiReq()
        Dim resp As String = Scale.GetVer(m_Serial)
        manageW.StartWeiReq()
        If resp <> "" Then
            WriteResponse(resp)
        Else
            WriteResponse("TIMEOUT ON REQUEST" & vbCrLf)
        End If
    End Sub
    ''' <summary>
    ''' Newest text goes first; when the total passes 32000 characters the oldest tail is cut, so
    ''' 31990 old characters plus 20 new ones keep the 20 new and the first 31980 old.
    ''' </summary>
    Friend Sub WriteResponse(ByVal StringToWrite As String)
        Dim MaxSize As Integer = 32000
        Dim str As New StringBuilder(StringToWrite)
        str.Append(txtBuff.Text.ToString)
        If str.Length > MaxSize Then
            str.Remove(MaxSize, str.Length - MaxSize)
        End If
        txtBuff.Text = str.ToString()
    End Sub

    Private Sub FConsole_Closed(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Closed
        ' The tray icon leaves with the window: under Mono a tray icon still shown at exit keeps
        ' the process from ending.
        ntfTray.Visible = False
        If HotKeyLstn IsNot Nothing Then
            HotKeyLstn.Dispose()
        End If

        If manageW IsNot Nothing Then
            manageW.Dispose()
        End If
    End Sub

    Private Sub FConsole_Resize(ByVal sender As Object, ByVal e As EventArgs) Handles MyBase.Resize
        ' Setting MyBase.Height below raises Resize again; this flag makes that nested call return
        ' at once.
        If mResizing Then Exit Sub
        mResizing = True

        If MyBase.WindowState = FormWindowState.Minimized Then
            HideForm()
        Else
            Dim w As Integer
            ' The form keeps its load-time shape: with a start size of 400 by 300, a new width of
            ' 600 gives a height of 450, rounded on assignment to Integer.
            If mStartHeight > 0 AndAlso mStartWidth > 0 Then
                w = MyBase.Width
                Dim rapp As Double = mStartHeight / mStartWidth
                Dim h As New Integer
                h = rapp * w
                MyBase.Height = h
                ' Label and buttons scale by the picture box's current size against its size at
                ' load, so they follow however the layout sizes the box.
                Dim Wrapp As Double = PictureBox1.Width / mSkinStartWidth
                Dim Hrapp As Double = PictureBox1.Height / mSkinStartHeight

                Dim NewWeightLabelLoc As New Point( _
                   CInt(mWeightStartLocation.X * Wrapp), CInt(mWeightStartLocation.Y * Hrapp))
                LabelW.Location = NewWeightLabelLoc

                ' The font size is rounded to whole points, so a start size of 20 at a height
                ' ratio of 1.5 becomes 30; the old font is disposed after it is replaced.
                Dim NewLabelHeight As Single = CInt(mFontStartSize * Hrapp)
                Dim OldFont As Font = LabelW.Font
                LabelW.Font = New Font(OldFont.FontFamily, NewLabelHeight, OldFont.Style)
                OldFont.Dispose()

                Dim NewWeightLabelSize As New Size( _
                 CInt(mWeightStartSize.Width * Wrapp), CInt(mWeightStartSize.Height * Hrapp))
                LabelW.Size = NewWeightLabelSize

                Dim i As Integer
                For i = 0 To BUTTON.Length - 1
                    BUTTON(i).Resize(Wrapp, Hrapp)
                Next
            End If

        End If
        mResizing = False

    End Sub

    Private Sub HideForm()
        ntfTray.Visible = True


    End Sub

    ''' <summary>
    ''' Loads this copy's hotkey settings, writing a default file when none can be read, and
    ''' replaces any existing hotkey listener. A listener that cannot be created is reported and
    ''' left as Nothing, so no hotkey works until the next successful call.
    ''' </summary>
    Private Sub ActiveKeyListener()
        If NumInstance > 0 Then
            SerialConf = HotKeyConfig.DeSerializeConfiguration("HotKeyConfig" & (NumInstance + 1).ToString & ".xml")
        Else
            SerialConf = HotKeyConfig.DeSerializeConfiguration("HotKeyConfig.xml")
        End If
        If SerialConf Is Nothing Then
            ' create default
            SerialConf = New HotKeyConfig
            If NumInstance > 0 Then
                SerialConf.SerializeConfiguration("HotKeyConfig" & (NumInstance + 1).ToString & ".xml")
            Else
                SerialConf.SerializeConfiguration("HotKeyConfig.xml")
            End If
        End If
        If HotKeyLstn IsNot Nothing Then
            HotKeyLstn.Dispose()
        End If
        Try
            HotKeyLstn = New GlobalHotKeyListener(SerialConf.Modifiers, SerialConf.vkey)
        Catch ex As Exception
            HotKeyLstn = Nothing
            MessageBox.Show(ex.Message, Application.ProductName, MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Sub
    Private Sub Show_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles mnuShow.Click
        If Me.mMenuActive Then
            Exit Sub
        End If
        Activate()
        MyBase.Show()
        MyBase.WindowState = FormWindowState.Normal
        MyBase.Refresh()
    End Sub
    Private Sub Close_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles mnuClose.Click
        If Me.mMenuActive Then
            Exit Sub
        End If
        mMenuActive = True
        MyBase.Close()
        mMenuActive = False
    End Sub
    ''' <summary>
    ''' While the configuration dialog is open, the weight requests, the serial port and the hotkey
    ''' listener are all shut down; afterwards settings are reloaded, the listener is rebuilt and a
    ''' new port object and weight manager are created from the saved port file whether or not the
    ''' dialog was confirmed.
    ''' </summary>
    Private Sub MenuConfig_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuConfig.Click
        If Me.mMenuActive Then
            Exit Sub
        End If
        Me.mMenuActive = True
        mnuShow.Enabled = False
        mnuConfig.Enabled = False
        mnuWeighList.Enabled = False
        mnuUsbKey.Enabled = False
        mnuClose.Enabled = False
        Dim frmCfg As New FConfig(mAppName, NumInstance)
        Dim serCfg As New HotKeyConfig
        manageW.StopWeiReq()
        m_Serial.Close()

        If HotKeyLstn IsNot Nothing Then
            HotKeyLstn.Dispose()
        End If

        If frmCfg.EDIT(Me) Then
            If NumInstance > 0 Then
                serCfg = HotKeyConfig.DeSerializeConfiguration("HotKeyConfig" & (NumInstance + 1).ToString & ".xml")
            Else
                serCfg = HotKeyConfig.DeSerializeConfiguration("HotKeyConfig.xml")
            End If
            mUseSendKeys = serCfg.UseSendKey
            mShiftDigits = serCfg.ShiftDigits


            Dim NewLang As String = frmCfg.Language
            ' A changed or empty language is saved to this copy's configuration file and takes
            ' effect only after a restart; the restart question is asked in the new language.
            If NewLang <> mDictionary.Language OrElse mDictionary.Language = "" Then
                Dim cfg As Configuration
                If NumInstance > 0 Then
                    cfg = Configuration.DeSerializeConfiguration("Configuration" & (NumInstance + 1).ToString & ".xml")
                    cfg.Language = NewLang
                    cfg.SerializeConfiguration("Configuration" & (NumInstance + 1).ToString & ".xml")
                Else
                    cfg = Configuration.DeSerializeConfiguration("Configuration.xml")
                    cfg.Language = NewLang
                    cfg.SerializeConfiguration("Configuration.xml")
                End If

                Dim dict As New Dallaza.Dictionary.Dictionary(Application.StartupPath & "\Language\" & cfg.Language & ".ini", cfg.Language)

                If MessageBox.Show(dict.GetText("TXT_WC_ASK_RESTART", _
                    "The selected language will be active the next time the application starts." & _
                    " Restart the application right now?"), Application.ProductName, MessageBoxButtons.YesNo, MessageBoxIcon.Question) = DialogResult.Yes Then
                    ' Restart closes this form, so the close question is turned off first and
                    ' nothing after this line runs.
                    mAskClose = False
                    Application.Restart()
                    Exit Sub
                End If

            End If
            ActiveKeyListener()

        Else
            ActiveKeyListener()
        End If

        If NumInstance > 0 Then
            m_Serial = New SerialPort("Port" & (NumInstance + 1).ToString & ".xml")
        Else
            m_Serial = New SerialPort("Port.xml")
        End If
        m_Serial.Port232.Log = False
        manageW.Dispose()
        manageW = New WeighManagement(m_Serial)
        mnuShow.Enabled = True
        mnuConfig.Enabled = True
        mnuWeighList.Enabled = True
        mnuUsbKey.Enabled = True
        mnuClose.Enabled = True
        mMenuActive = False

    End Sub
    ''' <summary>
    ''' Stops weight requests, shows "Zero" and waits 1.5 seconds before sending the zero command,
    ''' then resumes requests. The one-shot timer turns itself off after its first elapse, which
    ''' ends the waiting loop; the label is refreshed first because the loop does not let the form
    ''' repaint.
    ''' </summary>
    Private Sub MakeZero()
        Dim scale As New WeighConsole.Scale
        Dim timer As New System.Timers.Timer(1500)
        manageW.StopWeiReq()
        LabelW.Text = "Zero"
        LabelW.Refresh()
        timer.AutoReset = False
        timer.Start()
        Do
        Loop While timer.Enabled
        scale.MakeZero(m_Serial)
        manageW.StartWeiReq()
        timer = Nothing
    End Sub
    ''' <summary>
    ''' While repeat-sending runs, the zero is only queued; tmrSend_Tick carries it out between
    ''' sends.
    ''' </summary>
    Private Sub ZeroFunction()
        If tmrSend.Enabled Then
            mZeroRequest = True
        Else
            MakeZero()
        End If
    End Sub

    Private Sub pctZero_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles pctZero.Click
        ZeroFunction()
    End Sub
    ''' <summary>
    ''' Same sequence as MakeZero, with "Tare" shown and the tare command sent after the 1.5-second
    ''' wait.
    ''' </summary>
    Private Sub MakeTare()
        Dim scale As New WeighConsole.Scale
        Dim timer As New System.Timers.Timer(1500)
        manageW.StopWeiReq()
        LabelW.Text = "Tare"
        LabelW.Refresh()
        timer.AutoReset = False
        timer.Start()
        Do
        Loop While timer.Enabled
        scale.MakeTare(m_Serial)
        manageW.StartWeiReq()
        timer = Nothing
    End Sub
    Private Sub TareFunction()
        If tmrSend.Enabled Then
            mTareRequest = True
        Else
            MakeTare()
        End If
    End Sub
    Private Sub pctTare_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles pctTare.Click
        TareFunction()
    End Sub
    ''' <summary>
    ''' Handler of the "C" skin button; during repeat-sending the close is queued for tmrSend_Tick,
    ''' otherwise the form closes at once.
    ''' </summary>
    Private Sub CFunction()
        If mMenuActive Then
            Exit Sub
        End If
        If tmrSend.Enabled Then
            mCloseRequest = True
        Else
            mMenuActive = True
            Close()
            mMenuActive = False
        End If
    End Sub

    Private Sub pctOff_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles pctOff.Click
        CFunction()
    End Sub


    ''' <summary>
    ''' Closing is refused while the send timer runs and turned into a queued request, so the form
    ''' closes only between two sends. mAskClose is cleared on paths that close without asking, such
    ''' as a declined second copy, export-only mode and a language restart.
    ''' </summary>
    Private Sub FConsole_Closing(ByVal sender As Object, ByVal e As CancelEventArgs) Handles MyBase.Closing
        If tmrSend.Enabled Then
            e.Cancel = True
            mCloseRequest = True
        Else
            mMenuActive = True
            If mAskClose Then
                If MessageBox.Show(mDictionary.GetText("TXT_WC_ASK_CLOSE", "Close application?"), "Weigh Console", _
                MessageBoxButtons.YesNo, MessageBoxIcon.Question) = DialogResult.No Then
                    e.Cancel = True
                    mMenuActive = False
                    Exit Sub
                End If
            End If
            If Not manageW Is Nothing Then
                manageW.StopWeiReq()
            End If
            mMenuActive = False
        End If
    End Sub
#End Region

    ''' <summary>
    ''' Stores the reading and runs VisWeightProc through Invoke; Invoke waits until VisWeightProc
    ''' returns.
    ''' </summary>
    Private Sub manageW_GotResponse(ByVal resp As String, ByVal stable As Boolean) Handles manageW.GotResponse
        mWeight = resp
        mStable = stable
        Invoke(mVisWeightDelegate)
    End Sub
    Private Sub manageW_GotPID(ByVal resp As String) Handles manageW.GotPID
        ' Raised on the timer's thread: the keystrokes and the error signal run on the UI thread.
        If InvokeRequired Then
            Invoke(New Action(Of String)(AddressOf manageW_GotPID), resp)
            Return
        End If
        If resp <> "" Then
            ' The configured footer is appended to the identifier before typing; a value other
            ' than CR, CRLF or TAB adds nothing.
            Select Case SerialConf.Footer
                Case "CR"
                    resp &= ControlChars.Cr
                Case "CRLF"
                    resp &= ControlChars.CrLf
                Case "TAB"
                    resp &= ControlChars.Tab
            End Select
            PrintData(resp)
        Else
            ActionError()
        End If
    End Sub
    ''' <summary>
    ''' With shift_digits set, every digit gets a "+" before it, which SendKeys reads as Shift held
    ''' for that key: "12.5" becomes "+1+2.+5"; other characters pass through unchanged.
    ''' </summary>
    Private Function ParseDigits(ByVal val As String, ByVal shift_digits As Boolean) As String
        Dim ret As String = ""
        If shift_digits Then
            Dim i As Integer
            For i = 0 To val.Length - 1
                Select Case val.Chars(i)
                    Case "0"c To "9"c
                        ret &= "+"
                End Select
                ret &= val.Chars(i)
            Next
        Else
            ret = val
        End If
        Return ret
    End Function
    ''' <summary>
    ''' Types a weight into the focused application. With SendKeys enabled, characters that SendKeys
    ''' treats as commands are first wrapped in braces, so "(" becomes "{(}", and digits are shifted
    ''' if configured. Otherwise each character is sent as synthesized key presses, with 10 ms
    ''' between characters.
    ''' </summary>
    Private Sub PrintData(ByVal weight As String)
        If mUseSendKeys Then
            SendKeys.SendWait(ParseDigits(Regex.Replace(weight, "[+^%~(){}\[\]]", "{$0}"), mShiftDigits))
            Return
        End If

        ' When this key state reads zero, the key is pressed once before typing and once after, so
        ' its state at the end matches the start.
        Dim NumLock As Short = GetKeyState(&H90)

        Dim LangId As Integer = GetKeyboardLayout(0)
        ' The low 16 bits of the keyboard layout handle are passed to MapVirtualKeyEx as the
        ' layout.
        Dim Language As Integer = LangId And 65535
        Dim ScanNumLock As Integer = MapVirtualKeyEx(NUMLOCK_SCANCODE1, MAPVK_VSC_TO_VK, Language)


        If NumLock = 0 Then
            keybd_event(CByte(ScanNumLock), NUMLOCK_SCANCODE1, KEYEVENTF_EXTENDEDKEY, 0)
            keybd_event(CByte(ScanNumLock), NUMLOCK_SCANCODE1, KEYEVENTF_EXTENDEDKEY Or KEYEVENTF_KEYUP, 0)
        End If

        Dim digit As String = ""
        Dim i As Integer
        For i = 0 To weight.Length - 1
            Dim symb As String = weight.Substring(i, 1)
            Dim Key As Integer
            Dim Found As Boolean = False
            ' Characters in KEYCODE are typed through their own key codes; letters, "," and ";" go
            ' through SendAsciiCar; anything else is collected and sent with one SendKeys call
            ' after the loop, so those characters arrive after all the others.
            For Key = 0 To KEYCODE.Length - 1
                If KEYCODE(Key).Symbol = symb Then
                    Dim scan As Integer = KEYCODE(Key).Scancode1
                    Dim vsc As Integer = MapVirtualKeyEx(scan, MAPVK_VSC_TO_VK, Language)
                    If KEYCODE(Key).VirtualKey <> 0 Then
                        vsc = KEYCODE(Key).VirtualKey
                    End If
                    keybd_event(CByte(vsc), CByte(scan), 0, 0)
                    keybd_event(CByte(vsc), CByte(scan), KEYEVENTF_KEYUP, 0)
                    Found = True
                    Exit For
                End If
            Next
            If Not Found Then
                If (Asc(symb) >= 97 AndAlso Asc(symb) <= 122) OrElse (Asc(symb) >= 65 AndAlso Asc(symb) <= 90) OrElse _
                symb = "," OrElse symb = ";" Then
                    SendAsciiCar(symb, Language)
                Else
                    If "+^%~(){}[]".IndexOf(symb) >= 0 Then
                        digit &= "{" & symb & "}"
                    Else
                        digit &= symb
                    End If
                End If
            End If
            System.Threading.Thread.Sleep(10)
        Next
        If digit <> "" Then
            System.Threading.Thread.Sleep(10)
            SendKeys.SendWait(digit)
        End If

        If NumLock = 0 Then
            keybd_event(CByte(ScanNumLock), NUMLOCK_SCANCODE1, KEYEVENTF_EXTENDEDKEY, 0)
            keybd_event(CByte(ScanNumLock), NUMLOCK_SCANCODE1, KEYEVENTF_EXTENDEDKEY Or KEYEVENTF_KEYUP, 0)
        End If
    End Sub
    ''' <summary>
    ''' Set in FConsole_Load to ActionErrorFun; ActionError calls it through Invoke so the error
    ''' signal runs on the UI thread from any caller.
    ''' </summary>
    Private ActionErrorExe As ActionErrorDelegate
    Private Delegate Sub ActionErrorDelegate()
    ''' <summary>
    ''' Error signal: drops any queued close, zero or tare, beeps for 500 ms at 300 Hz and, unless a
    ''' blink is already running, starts a fast 250 ms blink of the tray icon.
    ''' </summary>
    Private Sub ActionErrorFun()
        Me.mCloseRequest = False
        Me.mZeroRequest = False
        Me.mTareRequest = False

        Beep(300, 500)

        If Me.mBlinkStatus = TBLINK_STATUS.BLINK_OFF Then
            mNumBlinks = 0
            TmrBlink.Interval = 250
            TmrBlink.Enabled = True
            mBlinkStatus = TBLINK_STATUS.BLINK_ON
        End If
    End Sub

    Private Sub ActionError()
        Invoke(ActionErrorExe)
    End Sub

    ''' <summary>
    ''' Nothing happens while the weight manager reports weighing disabled. A positive interval
    ''' makes the hotkey a toggle for repeat-sending: the first press starts tmrSend, the next marks
    ''' it STOPPING so its next tick stops it. A zero or negative interval sends once, at the next
    ''' reading.
    ''' </summary>
    Private Sub HotKeyLstn_HotKeyMatch() Handles HotKeyLstn.HotKeyMatch
        If manageW.WeightEnabled Then
            If SerialConf.IntervalTime > 0 Then
                ' An interval of 300 is raised to 1000 and saved to this copy's hotkey file, so
                ' later presses keep the raised value.
                If SerialConf.IntervalTime < MIN_INTERVAL_TIME Then
                    SerialConf.IntervalTime = MIN_INTERVAL_TIME
                    If NumInstance > 0 Then
                        SerialConf.SerializeConfiguration("HotKeyConfig" & (NumInstance + 1).ToString & ".xml")
                    Else
                        SerialConf.SerializeConfiguration("HotKeyConfig.xml")
                    End If
                End If
                Me.mCloseRequest = False
                Me.mZeroRequest = False
                Me.mTareRequest = False
                If mSendTimer = SEND_TIMER_STATE.RUNNING Then
                    mSendTimer = SEND_TIMER_STATE.STOPPING
                Else
                    tmrSend.Interval = SerialConf.IntervalTime
                    tmrSend.Enabled = True
                    mSendTimer = SEND_TIMER_STATE.RUNNING
                End If
            Else
                If Not Me.mScaleConnected Then
                    ActionError()
                Else
                    mSend = True
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' The pattern is not anchored, so any text containing a digit passes: "ST 12,5 kg" matches,
    ''' while "-" or "" do not.
    ''' </summary>
    Private Function IsValidWeight(ByVal value As String) As Boolean
        Dim reg As New Regex("\d+((\.|,)\d+)?(\x20..)?")
        Dim match As Match = reg.Match(value)

        Return match.Success

    End Function

    ''' <summary>
    ''' In alibi mode the manager is asked for an identifier, which returns later through
    ''' manageW_GotPID; otherwise the shown weight is converted by the hotkey settings and typed
    ''' only if it contains digits, and, when stable weights are required, only if the last reading
    ''' was stable.
    ''' </summary>
    Private Sub SendData()
        Dim out As String
        If SerialConf.AlibiPID Then
            manageW.AlibiFields = SerialConf.Fields
            manageW.AskPID = True
        Else
            If Not SerialConf.SendStableWeight OrElse mStable Then
                out = SerialConf.Convert(LabelW.Text)
                If IsValidWeight(out) Then
                    PrintData(out)
                End If
            End If
        End If

    End Sub

    ''' <summary>
    ''' Types one character as Alt plus its decimal code on the keypad digits: "A" has code 65, so
    ''' Alt is held while "6" and "5" are pressed. The digit keys come from the first ten KEYCODE
    ''' entries, and Alt is released after a 20 ms wait.
    ''' </summary>
    Private Sub SendAsciiCar(ByVal car As String, ByVal LCID As Integer)
        Dim value As Integer = Asc(car)
        Dim str As String = ""
        Do While value > 0
            Dim remainder As Integer = value Mod 10
            str = Chr(remainder + &H30) & str
            value = value \ 10
        Loop
        keybd_event(CType(VK_LALT, Byte), CType(LALT_SCANCODE1, Byte), 0, 0)
        Dim i As Integer
        For i = 0 To str.Length - 1
            Dim sym As String = str.Substring(i, 1)
            Dim k As Integer = 0
            Do While k <= 9
                If sym = KEYCODE(k).Symbol Then
                    keybd_event(CType(KEYCODE(k).VirtualKey, Byte), CType(KEYCODE(k).Scancode1, Byte), 0, 0)
                    keybd_event(CType(KEYCODE(k).VirtualKey, Byte), CType(KEYCODE(k).Scancode1, Byte), KEYEVENTF_KEYUP, 0)
                    Exit Do
                End If
                k += 1
            Loop
        Next
        Dim SaveTime As Double = DateAndTime.Timer
        Do While Math.Abs(DateAndTime.Timer - SaveTime) < 0.02
        Loop
        keybd_event(CType(VK_LALT, Byte), CType(LALT_SCANCODE1, Byte), KEYEVENTF_KEYUP, 0)
    End Sub

    ''' <summary>
    ''' Shared so other forms can reach the dictionary loaded by the current console.
    ''' </summary>
    <CLSCompliant(False)> _
    Public Shared ReadOnly Property Dict() As Dallaza.Dictionary.Dictionary
        Get
            Dict = mDictionary
        End Get
    End Property

#Region "WeighListManagement"


    ''' <summary>
    ''' Opens the weigh list dialog modally with all tray menu items disabled; clearing
    ''' mManagingWeighList afterwards lets a later "WEIGHLIST" reading open it again.
    ''' </summary>
    Private Sub ManageWeighList(ByVal autoread As Boolean)
        mManagingWeighList = True
        mnuShow.Enabled = False
        mnuConfig.Enabled = False
        mnuWeighList.Enabled = False
        mnuUsbKey.Enabled = False
        mnuClose.Enabled = False
        Dim WList As New FWeighList(mDictionary, m_Serial, manageW, autoread)
        WList.ShowDialog(Me)
        WList.Dispose()

        mnuShow.Enabled = True
        mnuConfig.Enabled = True
        mnuWeighList.Enabled = True
        mnuUsbKey.Enabled = True
        Me.mManagingWeighList = False
        mnuClose.Enabled = True
    End Sub

    Private Sub mnuWeighList_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuWeighList.Click
        If mMenuActive Then
            Exit Sub
        End If
        mMenuActive = True
        ManageWeighList(False)
        mMenuActive = False
    End Sub

    ''' <summary>
    ''' The timer is switched off before the dialog opens so a single trigger shows the dialog only
    ''' once.
    ''' </summary>
    Private Sub tmrWeighList_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles tmrWeighList.Tick
        tmrWeighList.Enabled = False
        ManageWeighList(True)
    End Sub

#End Region


    ''' <summary>
    ''' Each tick alternates the icon and counts the red phases; after the sixth red phase the next
    ''' tick leaves the red icon showing and ends the blink, so the normal icon comes back only when
    ''' VisWeightProc next sees a reading.
    ''' </summary>
    Private Sub TmrBlink_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles TmrBlink.Tick
        If mNumBlinks > 5 Then
            ntfTray.Icon = mRedTrayIcon
            TmrBlink.Enabled = False
            Me.mBlinkStatus = TBLINK_STATUS.BLINK_OFF
        Else

            mBlinkRed = Not mBlinkRed
            If mBlinkRed Then
                ntfTray.Icon = mRedTrayIcon
                mNumBlinks += 1
            Else
                ntfTray.Icon = mTrayIcon
            End If
        End If
    End Sub

    ''' <summary>
    ''' Each tick does one thing, checked in this order: stop with an error when the scale is
    ''' disconnected, finish a requested stop, carry out a queued close, zero or tare, or else mark
    ''' a send for the next reading.
    ''' </summary>
    Private Sub tmrSend_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles tmrSend.Tick

        If Not mScaleConnected Then
            ActionError()
            tmrSend.Enabled = False
            Me.mSendTimer = SEND_TIMER_STATE.STOPPED
        Else

            If mSendTimer = SEND_TIMER_STATE.STOPPING Then
                tmrSend.Enabled = False
                Me.mSendTimer = SEND_TIMER_STATE.STOPPED
            Else
                If Me.mCloseRequest Then
                    tmrSend.Enabled = False
                    Me.mSendTimer = SEND_TIMER_STATE.STOPPED
                    Me.mCloseRequest = False
                    mMenuActive = True
                    Me.Close()
                    mMenuActive = False
                ElseIf mZeroRequest Then
                    mZeroRequest = False
                    MakeZero()
                ElseIf mTareRequest Then
                    mTareRequest = False
                    MakeTare()
                Else
                    If manageW.WeightEnabled Then
                        mSend = True
                    End If
                End If
            End If
        End If

    End Sub

    Private Enum SEND_TIMER_STATE As Integer
        STOPPED = 0
        RUNNING = 1
        STOPPING = 2
    End Enum

    Public Enum TBLINK_STATUS As Integer
        BLINK_OFF
        BLINK_ON
    End Enum
    Dim mBlinkStatus As TBLINK_STATUS = TBLINK_STATUS.BLINK_OFF

    Private Delegate Sub VisWeightDelegate()

    ''' <summary>
    ''' Before the tray menu opens, a running repeat-send is asked to stop and messages are
    ''' processed until tmrSend_Tick reports STOPPED. The menu then offers the USB port item only
    ''' when the port is not of COM type, a USB serial device exists and the first reported COM port
    ''' name is not empty.
    ''' </summary>
    Private Sub mnuMain_Popup(ByVal sender As Object, ByVal e As System.EventArgs) Handles mnuMain.Popup

        If mSendTimer = SEND_TIMER_STATE.RUNNING Then
            mSendTimer = SEND_TIMER_STATE.STOPPING
            Do While mSendTimer <> SEND_TIMER_STATE.STOPPED
                System.Threading.Thread.Sleep(100)
                Application.DoEvents()
            Loop
        End If

        Dim Port As String = ""
        Me.mUsbDeviceState = UsbSerialFtdi.USB_DEVICE_STATE.NOT_CONNECTED
        If Me.m_Serial.Port <> PortType.COM Then
            Dim num As Integer = UsbSerialFtdi.GetNumDevices
            If num > 0 Then
                Dim ListOfPorts As List(Of String) = UsbSerialFtdi.GetComPorts
                If ListOfPorts.Count > 0 Then
                    Me.mUsbDeviceState = UsbSerialFtdi.USB_DEVICE_STATE.CONNNECTED_NOT_USED
                    Port = ListOfPorts(0)
                    If Port = "" Then
                        Me.mUsbDeviceState = UsbSerialFtdi.USB_DEVICE_STATE.NOT_CONNECTED
                    Else
                        mUsbPort = Port
                    End If
                Else
                    ' Devices are present but none reports a COM port, which is treated as the
                    ' in-use state and hides the menu item.
                    Me.mUsbDeviceState = UsbSerialFtdi.USB_DEVICE_STATE.CONNECTED_USED
                End If
            Else
                Me.mUsbDeviceState = UsbSerialFtdi.USB_DEVICE_STATE.NOT_CONNECTED
            End If
        Else
            Me.mUsbDeviceState = UsbSerialFtdi.USB_DEVICE_STATE.NOT_CONNECTED
        End If
        Select Case Me.mUsbDeviceState
            Case UsbSerialFtdi.USB_DEVICE_STATE.CONNECTED_USED, _
                    UsbSerialFtdi.USB_DEVICE_STATE.NOT_CONNECTED
                mnuUSBPort.Visible = False
            Case UsbSerialFtdi.USB_DEVICE_STATE.CONNNECTED_NOT_USED
                mnuUSBPort.Visible = True
                Me.mnuUSBPort.Text = mDictionary.GetText("TXT_ACTIVE_USB_PORT", "Active USB port") & _
                        " (" & Port & ")"
        End Select

    End Sub

    ''' <summary>
    ''' Any failure while reading the current Windows identity counts as not administrator.
    ''' </summary>
    Private Function IsUserAdministrator() As Boolean
        Try
            Dim user As Security.Principal.WindowsIdentity = Security.Principal.WindowsIdentity.GetCurrent()
            Dim principal As New Security.Principal.WindowsPrincipal(user)
            Return principal.IsInRole( _
              Security.Principal.WindowsBuiltInRole.Administrator)
        Catch ex As Exception
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Returns the index of the first button whose rectangle holds the point, or -1. The right and
    ''' bottom edges are excluded: a button at (60, 188) sized 43 by 48 covers X 60 to 102 and Y 188
    ''' to 235.
    ''' </summary>
    Private Function OnWhichButton(ByVal pnt As Point) As Integer
        Dim ret As Integer = -1
        Dim i As Integer
        For i = 0 To BUTTON.Length - 1
            If pnt.X >= BUTTON(i).Location.X AndAlso pnt.X < BUTTON(i).Location.X + BUTTON(i).ButtonSize.Width _
                AndAlso pnt.Y >= BUTTON(i).Location.Y AndAlso _
                pnt.Y < BUTTON(i).Location.Y + BUTTON(i).ButtonSize.Height Then
                ret = i
                Exit For
            End If
        Next
        Return ret
    End Function
    Private Sub PictureBox1_MouseMove(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles PictureBox1.MouseMove
        Dim pnt As Point = e.Location
        ' In skin-check mode with a measuring frame shown, the frame's corner follows the mouse
        ' and its position and size are written to lblLoc; otherwise the cursor becomes a hand
        ' over buttons.
        If mSkinCheck AndAlso mButtonFrameLoc.X >= 0 Then
            mButtonFrameLoc = pnt
            lblLoc.Text = "(X= " & pnt.X.ToString & ", Y= " & pnt.Y.ToString _
                & ", W= " & mButtonFrameSize.Width.ToString & ", H= " & mButtonFrameSize.Height.ToString & ")"

            PictureBox1.Invalidate()
        Else
            Dim ButtonIndex As Integer = OnWhichButton(pnt)
            If ButtonIndex >= 0 Then
                Me.Cursor = Windows.Forms.Cursors.Hand
            Else
                Me.Cursor = Windows.Forms.Cursors.Default
            End If
            If mSkinCheck Then
                lblLoc.Text = "(" & pnt.X.ToString & ", " & pnt.Y.ToString & ")"
            End If
        End If

    End Sub

    ''' <summary>
    ''' A button fires only when the press in MouseDown and the release land on the same button; the
    ''' press highlight is cleared either way.
    ''' </summary>
    Private Sub PictureBox1_MouseUp(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles PictureBox1.MouseUp
        If mShowKeyFrame >= 0 Then
            Dim pnt As Point = e.Location
            Dim ButtonIndex As Integer = OnWhichButton(pnt)
            If ButtonIndex >= 0 AndAlso ButtonIndex = mShowKeyFrame Then
                BUTTON(ButtonIndex).RaiseClick()
            End If
        End If
        mShowKeyFrame = -1
        PictureBox1.Invalidate()
    End Sub

    ''' <summary>
    ''' Shows the USB drive dialog modally with weight requests stopped and the tray menu disabled;
    ''' "-" is put back on the label until the next reading arrives after requests resume.
    ''' </summary>
    Private Sub ManageUsbKey()
        If manageW IsNot Nothing Then
            manageW.StopWeiReq()
        End If
        mnuShow.Enabled = False
        mnuConfig.Enabled = False
        mnuWeighList.Enabled = False
        mnuUsbKey.Enabled = False
        mnuClose.Enabled = False
        LabelW.Text = "b r i d G E"
        Dim UsbKey As New FUSBKey(mDictionary, m_Serial, Me.mNoBridge, Me.mExportWeighsOnly, NumInstance, _
                Me.mNoSwitchToCommandMode, Me.mTransferSize, Me.mDebugMessage)
        UsbKey.ShowDialog(Me)
        mnuShow.Enabled = True
        mnuConfig.Enabled = True
        mnuWeighList.Enabled = True
        mnuUsbKey.Enabled = True
        mnuClose.Enabled = True
        If manageW IsNot Nothing Then
            manageW.StartWeiReq()
        End If
        LabelW.Text = "-"
    End Sub
    Private Sub mnuUsbKey_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuUsbKey.Click
        If mMenuActive Then
            Exit Sub
        End If
        mMenuActive = True
        ManageUsbKey()
        mMenuActive = False
    End Sub

    Private Sub PictureBox1_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles PictureBox1.MouseDown
        Dim pnt As Point = e.Location
        Dim ButtonIndex As Integer = OnWhichButton(pnt)
        If ButtonIndex >= 0 Then
            mShowKeyFrame = ButtonIndex
            PictureBox1.Invalidate()

        End If



    End Sub

    ''' <summary>
    ''' Draws either the skin-check measuring frame or the frame of the pressed button as a closed
    ''' outline of five points, the last equal to the first.
    ''' </summary>
    Private Sub PictureBox1_Paint(ByVal sender As Object, ByVal e As System.Windows.Forms.PaintEventArgs) Handles PictureBox1.Paint
        Dim R1 As Point
        Dim R2 As Point
        Dim R3 As Point
        Dim R4 As Point
        Dim R5 As Point
        Dim hasToDo As Boolean = False
        If mSkinCheck AndAlso mButtonFrameLoc.X >= 0 Then
            R1 = New Point(mButtonFrameLoc.X, mButtonFrameLoc.Y)
            R2 = New Point(R1.X + mButtonFrameSize.Width, R1.Y)
            R3 = New Point(R2.X, R2.Y + mButtonFrameSize.Height)
            R4 = New Point(R1.X, R3.Y)
            R5 = New Point(R1.X, R1.Y)
            hasToDo = True
        Else
            If mShowKeyFrame >= 0 Then
                R1 = New Point(BUTTON(mShowKeyFrame).Location.X, BUTTON(mShowKeyFrame).Location.Y)
                R2 = New Point(BUTTON(mShowKeyFrame).Location.X + BUTTON(mShowKeyFrame).ButtonSize.Width, _
                    BUTTON(mShowKeyFrame).Location.Y)
                R3 = New Point(BUTTON(mShowKeyFrame).Location.X + BUTTON(mShowKeyFrame).ButtonSize.Width, _
                    BUTTON(mShowKeyFrame).Location.Y + BUTTON(mShowKeyFrame).ButtonSize.Height)
                R4 = New Point(BUTTON(mShowKeyFrame).Location.X, _
                    BUTTON(mShowKeyFrame).Location.Y + BUTTON(mShowKeyFrame).ButtonSize.Height)
                R5 = New Point(BUTTON(mShowKeyFrame).Location.X, BUTTON(mShowKeyFrame).Location.Y)
                hasToDo = True
            End If
        End If

        If hasToDo Then
            Dim pts As Point() = {R1, R2, R3, R4, R5}
            Dim i As Integer
            ' The second pass moves each corner one pixel inward, so the outline is two pixels
            ' thick: a frame from (10, 10) to (60, 60) is drawn again from (11, 11) to (59, 59).
            For i = 0 To 1
                e.Graphics.DrawLines(Pens.Red, pts)
                pts(0).X += 1
                pts(0).Y += 1
                pts(1).X -= 1
                pts(1).Y += 1
                pts(2).X -= 1
                pts(2).Y -= 1
                pts(3).X += 1
                pts(3).Y -= 1
                pts(4).X = pts(0).X
                pts(4).Y = pts(0).Y
            Next
        End If
    End Sub

    ''' <summary>
    ''' In skin-check mode the middle button shows a 50 by 50 measuring frame at the click point, or
    ''' hides the frame if it is already shown.
    ''' </summary>
    Private Sub PictureBox1_MouseClick(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles PictureBox1.MouseClick
        If mSkinCheck Then
            If e.Button = Windows.Forms.MouseButtons.Middle Then
                If mButtonFrameLoc.X < 0 Then
                    mButtonFrameLoc = New Point(e.X, e.Y)
                    mButtonFrameSize = New Size(50, 50)
                    PictureBox1.Invalidate()
                Else
                    mButtonFrameLoc.X = -1
                    PictureBox1.Invalidate()
                End If
            End If
        End If
    End Sub
    ''' <summary>
    ''' Each wheel event changes the measuring frame by one pixel whatever its delta; with only Ctrl
    ''' held the height changes, otherwise the width, and neither goes below 10.
    ''' </summary>
    Private Sub MouseWheelManager(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs)
        If mSkinCheck AndAlso mButtonFrameLoc.X >= 0 Then
            Dim w As Integer = e.Delta
            If w > 0 Then
                w = 1
            Else
                w = -1

            End If
            If Control.ModifierKeys = Windows.Forms.Keys.Control Then
                mButtonFrameSize.Height += w
                If mButtonFrameSize.Height < 10 Then
                    mButtonFrameSize.Height = 10
                End If
            Else
                mButtonFrameSize.Width += w
                If mButtonFrameSize.Width < 10 Then
                    mButtonFrameSize.Width = 10
                End If
            End If
            lblLoc.Text = "(X= " & mButtonFrameLoc.X.ToString & ", Y= " & mButtonFrameLoc.Y.ToString _
                   & ", W= " & mButtonFrameSize.Width.ToString & ", H= " & mButtonFrameSize.Height.ToString & ")"

            PictureBox1.Invalidate()
        End If
    End Sub
    ''' <summary>
    ''' Export-only mode from the "-E" switch: runs the USB drive dialog with the menu guard set,
    ''' after which FConsole_Load closes the form.
    ''' </summary>
    Private Sub ExportWeighs()
        mMenuActive = True
        ManageUsbKey()
        mMenuActive = False


    End Sub

    ''' <summary>
    ''' Switches the serial port to the detected USB COM port: "COM7" gives port number 7, and a
    ''' name without "COM" and a number is ignored. Requests stop and the port closes before the
    ''' number changes; the port settings are saved and a new weight manager is created on the
    ''' changed port.
    ''' </summary>
    Private Sub mnuUSBPort_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuUSBPort.Click
        If Me.mUsbDeviceState = UsbSerialFtdi.USB_DEVICE_STATE.CONNNECTED_NOT_USED Then
            If mUsbPort.Length > 3 AndAlso mUsbPort.ToUpper(System.Globalization.CultureInfo.InvariantCulture).StartsWith("COM") Then
                Dim val As String = mUsbPort.Substring(3)
                Dim num As Integer
                If Integer.TryParse(val, num) Then
                    manageW.StopWeiReq()
                    m_Serial.Close()
                    m_Serial.Port232.Port = num
                    If NumInstance > 0 Then
                        m_Serial.Serialize("Port" & (NumInstance + 1).ToString & ".xml")
                    Else
                        m_Serial.Serialize("")
                    End If
                    manageW.Dispose()
                    manageW = New WeighManagement(m_Serial)
                End If
            End If
        End If
    End Sub
End Class
