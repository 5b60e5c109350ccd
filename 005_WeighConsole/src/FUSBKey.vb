Option Strict On

Imports Dallaza.Dictionary
Imports Dallaza.Communication
Imports Dallaza.Instruments
Imports System.IO
Imports System.Threading
Imports System.Text.RegularExpressions

''' <summary>
''' Presents a form for browsing and managing files on a storage device reached through the scale's
''' communication port, either through a bridge mode on the scale or directly over fixed network
''' ports. A timer-driven state machine in tmrManageUsb_Tick steps from bridge query, bridge switch,
''' command mode and version read to the root listing and Work, and it enters error states that
''' retry after a few seconds. Button, drag-and-drop and menu handlers act only in Work, call a
''' shared SethUsb instance for the device operations, and report the outcome to the state machine
''' through SetState. mState, mPath and the port settings are shared by every handler, and both
''' closing and changing device first run the RootDirClose sequence, wait, and restore the baud rate
''' and TCP port. A weights export copies Printer.txt locally, runs an external exporter and waits
''' for it to exit.
''' </summary>
Public Class FUSBKey
#Region " costanti pubbliche"

    ''' <summary>
    ''' Default English texts for the form; each is passed as the fallback argument of
    ''' mDictionary.GetText together with the TXT_ key of the same suffix.
    ''' </summary>
    Const DTXT_WC_MNU_USBKEY As String = "USB drive management"
    Const DTXT_WC_FILE_NAME As String = "Name"
    Const DTXT_WC_FILE_SIZE As String = "Size"
    Const DTXT_WC_FILE_DATETIME As String = "Last change date"
    Const DTXT_WC_CLOSE As String = "Close"
    Const DTXT_WC_CANCEL As String = "Cancel"
    Const DTXT_WC_COPYTO As String = "Save ..."
    Const DTXT_WC_DELETE As String = "Delete"
    Const DTXT_WC_ASK_DELETE As String = "Delete selected element(s)?"
    Const DTXT_WC_DELETE_FILE_DENIED As String = "It is not allowed delete the file '{0}'"
    Const DTXT_WC_DELETE_DIR_DENIED As String = "It is not allowed delete the folder '{0}'." & vbCrLf & "Check it is empty."
    Const DTXT_WC_ASK_FOLDER_NAME As String = "New folder name (only 8.3 DOS format allowed)"
    Const DTXT_WC_DIR_EXIST As String = "A folder with the same name already exists"
    Const DTXT_WC_INVALID_NAME As String = "Invalid name"
    Const DTXT_WC_WRITE_ERROR As String = "File write error"
    Const DTXT_WC_COPYFROM As String = "Copy from ..."
    Const DTXT_WC_NEW_FOLDER As String = "New folder"
    Const DTXT_WC_FILE_EXISTS As String = "File already existing. Save with a new name?"
    Const DTXT_WC_NEW_NAME As String = "New file name"
    Const DTXT_WC_NO_USB_DEVICE As String = "Storage device not found"
    Const DTXT_WC_NO_SCALE As String = "Scale not found"
    Const DTXT_WC_INSERT_USB_KEY As String = "Insert storage device"
    Const DTXT_WC_NO_FILE As String = "File not found"
    Const DTXT_WC_COPYFILE As String = "Copying file ..."
    Const DTXT_WC_OPENFILE As String = "Open file ..."
    Const DTXT_WC_BACK As String = "Up one level"
    Const DTXT_WC_PATH As String = "Path"
    Const DTXT_WC_WAIT As String = "Wait ..."
    Const DTXT_WC_SET_TIME As String = "Set date"
    Const DTXT_WC_SET_TIME_VALUE As String = "Set date time {0}"
    Const DTXT_WC_CONNECTION As String = "Connecting ..."
    Const DTXT_WC_EXPORT_WEIGHS As String = "Export weighs"
    Const DTXT_WC_NO_WEIGHS_EXPORT As String = "File 'Printer.txt' missing or empty. Weighs export not allowed."
    Const DTXT_WC_WAIT_EXPORT As String = "Wait export ..."
    Const DTXT_WC_STORAGE_DEVICE As String = "Storage device"
    Const DTXT_WC_STORAGE_DEVICE_PRINTER_PORT As String = "USBC printer port"
    Const DTXT_WC_STORAGE_DEVICE_AUX_PORT As String = "USBC AUX port"
    Const DTXT_WC_STORAGE_DEVICE_USK_KEY As String = "USB key"
    Const DTXT_WC_STORAGE_DEVICE_SD_CARD As String = "SD card"
    Const DTXT_WC_STORAGE_DEVICE_USK_KEY_DIRECT As String = "USB key direct"
    Const DTXT_WC_STORAGE_DEVICE_SD_CARD_DIRECT As String = "SD card direct"

#End Region

#Region " costanti private"

    ''' <summary>
    ''' Pairs a dictionary key with its fallback text so the list-view column headers can be
    ''' translated in one loop.
    ''' </summary>
    Private Class CFileColumns
        Public Head As String
        Public DefaultHead As String
        Public Sub New(ByVal hd As String, ByVal defhd As String)
            Head = hd
            DefaultHead = defhd
        End Sub
    End Class

    ''' <summary>
    ''' The order must match the list-view columns and the si array built in ReadKeyDirectory: name,
    ''' size, then date and time.
    ''' </summary>
    Private HEADING() As CFileColumns = New CFileColumns() {New CFileColumns("TXT_WC_FILE_NAME", DTXT_WC_FILE_NAME), _
                                                           New CFileColumns("TXT_WC_FILE_SIZE", DTXT_WC_FILE_SIZE), _
                                                           New CFileColumns("TXT_WC_FILE_DATETIME", DTXT_WC_FILE_DATETIME)}

    ''' <summary>
    ''' The delays below are in seconds and are compared against differences of the VB Timer value.
    ''' </summary>
    Private Const DELAY As Double = 1.0#
    Private Const SET_TIME_MSG_DELAY As Double = 3.0#
    ''' <summary>
    ''' Half period of the blinking status text, and also the step between the growing dots in
    ''' ShowState.
    ''' </summary>
    Private Const BLINK_ON_TIME As Double = 0.25#
    Private Const COM_ERROR__MSG_DELAY As Double = 3.0#
    ''' <summary>
    ''' Receive timeouts chosen by communication medium, both in the constructor and again in
    ''' mnuitm_Click.
    ''' </summary>
    Private Const RX_TIMEOUT_SERIAL As Double = 2.0#
    Private Const RX_TIMEOUT_NETWORK As Double = 3.0#
    Private Const RX_TIMEOUT_PIPE As Double = 3.0#
    ''' <summary>
    ''' Block sizes handed to SethUsb.BlockSize: the smaller one for bridged devices and the larger
    ''' one for the direct USB key and SD card choices, unless the caller fixed a size.
    ''' </summary>
    Private Const BLOCK_SIZE_BRIDGED As Integer = 120
    Private Const BLOCK_SIZE_DIRECT As Integer = 500

#End Region

#Region " tipi di dati pubblici"


    ''' <summary>
    ''' States of the machine run by tmrManageUsb_Tick; SetState records when each one began and
    ''' adjusts the controls for some of them.
    ''' </summary>
    Public Enum UsbState As Integer
        Idle
        BridgeQuery
        ToBridegMode
        Work
        ReadVersion
        CommunicationError
        UsbDeviceNotFound
        ScaleNotFound
        NoUsbKey
        NoFile
        SwitchToCommandOn
        SwitchToCommandOff
        ReadDir
        RootDir
        RootDirClose
        ChangeDir
        DeleteFiles
        CopyFile
        OpenFile
        SetTime
        SetTimeOk
        WaitProcess
        StartExport
        ExportNotAllowed
    End Enum

#End Region

#Region " variabili private"

    ''' <summary>
    ''' Version text last read from the device, shown in the status line while in Work.
    ''' </summary>
    Private mVersion As String

    Private mDictionary As Dictionary
    Private mPort As CommPort
    ''' <summary>
    ''' Starts as the caller's choice, but it is switched to True for the direct device choices and
    ''' back to False for bridged ones.
    ''' </summary>
    Private mNoBridge As Boolean
    Private mExportWeighsOnly As Boolean
    ''' <summary>
    ''' The single current state; every user action checks that it is Work before doing anything.
    ''' </summary>
    Private mState As UsbState = UsbState.Idle
    Private mSethUsb As SethUsb
    ''' <summary>
    ''' Timer value at the last SetState, used for the timed retries and for the waits before
    ''' closing or changing device.
    ''' </summary>
    Private mChangeStateTime As Double
    Private mBlinkTimer As Double
    Private mDotTimer As Double
    ''' <summary>
    ''' Dot count from 0 to 3 for the animated status text, and the left padding in spaces, which is
    ''' measured only when the count is 0.
    ''' </summary>
    Private mDots As Integer
    Private mSpaces As Integer
    Private mBlink As Boolean
    ''' <summary>
    ''' Folder stack behind the shown path: the first entry is "\" for the root and later entries
    ''' are subfolder names; it is Nothing after an error.
    ''' </summary>
    Private mPath As List(Of String)
    ''' <summary>
    ''' Set while a timer tick is running, so that a tick raised by DoEvents inside the handler
    ''' returns at once instead of re-entering the state machine.
    ''' </summary>
    Private mInTimer As Boolean
    Private mSetTime As DateTime
    ''' <summary>
    ''' External exporter started by btnExportWeighs_Click and polled in the WaitProcess state.
    ''' </summary>
    Private mWaitingProcess As Process
    ''' <summary>
    ''' mExportAllowed is recomputed at each directory read; mExportStarted makes sure the
    ''' export-only mode starts the export just once.
    ''' </summary>
    Private mExportAllowed As Boolean
    Private mExportStarted As Boolean
    ''' <summary>
    ''' Selected device; its numeric value minus one is the index into the storage device menu and
    ''' into mStorageDevice.
    ''' </summary>
    Private mBridgePort As HotKeyConfig.BridgePort = HotKeyConfig.BridgePort.PrinterPort
    Private mInstance As Integer
    Private mNoSwitchToCommandMode As Boolean
    Private mStorageDeviceText As String
    Private mStorageDevice As List(Of String)
    ''' <summary>
    ''' Baud rate in use before it was raised for a device; 0 means it was never raised, so nothing
    ''' is restored.
    ''' </summary>
    Private mPortBaud As Integer
    Private mBlockSize As Integer = -1
    Private mLastComRes As SethUsb.SETHUSB_LAST_RESULT
    ''' <summary>
    ''' TCP port of the network connection at construction, used to return to the bridged connection
    ''' after a direct device.
    ''' </summary>
    Private mNetport As Integer

    ''' <summary>
    ''' The caller's original settings, kept because mNoBridge, mNoSwitchToCommandMode and
    ''' mBlockSize change with the chosen device; a nonzero mBlockSizeSet means the caller fixed the
    ''' block size, and it is then never recomputed.
    ''' </summary>
    Private mNoBridgeSet As Boolean = False
    Private mNoSwitchToCommandModeSet As Boolean = False
    Private mBlockSizeSet As Integer = 0

#End Region

#Region " costanti private"

    ''' <summary>
    ''' Status text colours: normal operation, connection retry, and errors.
    ''' </summary>
    Private Shared COLOR_OK As Drawing.Color = Drawing.Color.Lime
    Private Shared COLOR_RETRY As Drawing.Color = Drawing.Color.Yellow
    Private Shared COLOR_ERROR As Drawing.Color = Drawing.Color.Orange

#End Region


    ''' <summary>
    ''' Stores the options, wraps the port in a SethUsb, and picks the block size and receive
    ''' timeout; the port must be a SerialPort, because it is cast to one without a check.
    ''' </summary>
    <CLSCompliant(False)> _
    Public Sub New(ByVal dict As Dictionary, ByVal port As CommPort, ByVal nobridge As Boolean, ByVal export_weighs_only As Boolean, ByVal ninstance As Integer, ByVal nocommandmode As Boolean, ByVal default_blocksize As Integer, ByVal save_log As Boolean)

        ' Chiamata richiesta da Progettazione Windows Form.
        InitializeComponent()

        ' Aggiungere le eventuali istruzioni di inizializzazione dopo la chiamata a InitializeComponent().
        mDictionary = dict
        mPort = port
        mNoBridge = nobridge
        mExportWeighsOnly = export_weighs_only
        mInstance = ninstance
        mNoSwitchToCommandMode = nocommandmode
        mBlockSize = default_blocksize

        mNoBridgeSet = mNoBridge
        mNoSwitchToCommandModeSet = mNoSwitchToCommandMode


        ' Port 0 is the network case handled through TCPPort; the starting TCP port is saved so it
        ' can be restored later.
        If CType(port, SerialPort).Port = 0 Then
            mNetport = CType(port, SerialPort).Port232.TCPPort
        End If

        ' All device operations go through this SethUsb, and its OnProgress events are routed to
        ' OnProgressManager below.
        mSethUsb = New SethUsb(mPort)
        ' A positive default_blocksize from the caller wins and is remembered in mBlockSizeSet;
        ' otherwise the size follows the device.
        If mBlockSize > 0 Then
            mSethUsb.BlockSize = mBlockSize
            mBlockSizeSet = mBlockSize
        Else
            ' At construction mBridgePort still holds its initial PrinterPort value, so this picks
            ' the bridged size; Load recomputes it once the saved device is known.
            If mBridgePort = HotKeyConfig.BridgePort.UsbPortDirect OrElse mBridgePort = HotKeyConfig.BridgePort.SdPortDirect Then
                mSethUsb.BlockSize = BLOCK_SIZE_DIRECT
            Else
                mSethUsb.BlockSize = BLOCK_SIZE_BRIDGED
            End If

        End If
        ' ----------- set rx timeout relative to communication media
        If CType(port, SerialPort).CommunicationMedia = Dallaza.Communication.Rs232.ComMedia.Com_Serial_port Then
            ' Serial links get the shortest timeout; sockets and any other medium get the longer
            ' ones.
            mSethUsb.RxTimeout = RX_TIMEOUT_SERIAL
        ElseIf CType(port, SerialPort).CommunicationMedia = Dallaza.Communication.Rs232.ComMedia.Com_Socket Then
            mSethUsb.RxTimeout = RX_TIMEOUT_NETWORK
        Else
            mSethUsb.RxTimeout = RX_TIMEOUT_PIPE
        End If
        ' -------------------------------------------------------

        AddHandler mSethUsb.OnProgress, AddressOf OnProgressManager
        ' When logging is requested, it is switched on in the underlying port with character code
        ' 3 as its log terminator.
        If save_log Then
            With CType(port, SerialPort)
                .Port232.Log = True
                .Port232.LogTerm = Chr(3)
            End With
        End If

    End Sub

    ''' <summary>
    ''' Turns a progress report into a percentage: val 45 of totval 60 gives 75. The value is capped
    ''' at 100, and a negative val or a zero total hides the bar. DoEvents lets the bar repaint
    ''' during long blocking transfers.
    ''' </summary>
    Private Sub OnProgressManager(ByVal val As Integer, ByVal totval As Integer)
        Dim per As Double
        Dim value As Integer

        If val >= 0 AndAlso totval > 0 Then
            per = val / totval
            per *= 100.0#
            value = CInt(per)
            If value > 100 Then
                value = 100
            End If
            pgbProgress.Value = value
            If Not pgbProgress.Visible Then
                pgbProgress.Visible = True
            End If
            System.Windows.Forms.Application.DoEvents()
        Else
            pgbProgress.Visible = False
        End If

    End Sub

    ''' <summary>
    ''' Translates the form, restores the saved device for this instance, adapts the menu and the
    ''' network port to it, sets the block size, and starts the state machine.
    ''' </summary>
    Private Sub FUSBKey_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Dim ind As Integer
        Dim txt As String
        Dim hkconfig As HotKeyConfig

        Me.Text = mDictionary.GetText("TXT_WC_MNU_USBKEY", DTXT_WC_MNU_USBKEY)

        lblState.Text = ""
        ' The controls stay disabled until the state machine reaches Work.
        EnabDisab(False)

        If Not mNoBridge Then
            ' The configuration file is per instance and numbered from one, so instance 0 reads
            ' HotKeyConfig1.xml.
            hkconfig = HotKeyConfig.DeSerializeConfiguration("HotKeyConfig" + (mInstance + 1).ToString + ".xml")
            mBridgePort = hkconfig.BridgePortValue
        End If


        If Not Dallaza.Product.WCIcon Is Nothing Then
            Me.Icon = Dallaza.Product.WCIcon
        Else
            Me.Icon = My.Resources.IconaDallaza32
        End If

        For ind = 0 To HEADING.Length - 1
            txt = mDictionary.GetText(HEADING(ind).Head, HEADING(ind).DefaultHead)
            lsvFile.Columns(ind).Text = txt
        Next ind

        btnClose.Text = mDictionary.GetText("TXT_WC_CLOSE", DTXT_WC_CLOSE)
        btnCopyTo.Text = mDictionary.GetText("TXT_WC_COPYTO", DTXT_WC_COPYTO)
        btnCopyFrom.Text = mDictionary.GetText("TXT_WC_COPYFROM", DTXT_WC_COPYFROM)
        btnNewFolder.Text = mDictionary.GetText("TXT_WC_NEW_FOLDER", DTXT_WC_NEW_FOLDER)
        btnDelete.Text = mDictionary.GetText("TXT_WC_DELETE", DTXT_WC_DELETE)
        btnBack.Text = mDictionary.GetText("TXT_WC_BACK", DTXT_WC_BACK)
        btnExportWeighs.Text = mDictionary.GetText("TXT_WC_EXPORT_WEIGHS", DTXT_WC_EXPORT_WEIGHS)
        lblPath.Text = mDictionary.GetText("TXT_WC_PATH", DTXT_WC_PATH)

        mStorageDeviceText = mDictionary.GetText("TXT_WC_STORAGE_DEVICE", DTXT_WC_STORAGE_DEVICE)

        mnuitmStorageDevice.Text = mStorageDeviceText

        ' Same order as the storage device menu items, so mStorageDevice(mBridgePort - 1) names
        ' the selected device.
        mStorageDevice = New List(Of String)
        mStorageDevice.Add(mDictionary.GetText("TXT_WC_STORAGE_DEVICE_PRINTER_PORT", DTXT_WC_STORAGE_DEVICE_PRINTER_PORT))
        mStorageDevice.Add(mDictionary.GetText("TXT_WC_STORAGE_DEVICE_AUX_PORT", DTXT_WC_STORAGE_DEVICE_AUX_PORT))
        mStorageDevice.Add(mDictionary.GetText("TXT_WC_STORAGE_DEVICE_USK_KEY", DTXT_WC_STORAGE_DEVICE_USK_KEY))
        mStorageDevice.Add(mDictionary.GetText("TXT_WC_STORAGE_DEVICE_SD_CARD", DTXT_WC_STORAGE_DEVICE_SD_CARD))
        mStorageDevice.Add(mDictionary.GetText("TXT_WC_STORAGE_DEVICE_USK_KEY_DIRECT", DTXT_WC_STORAGE_DEVICE_USK_KEY_DIRECT))
        mStorageDevice.Add(mDictionary.GetText("TXT_WC_STORAGE_DEVICE_SD_CARD_DIRECT", DTXT_WC_STORAGE_DEVICE_SD_CARD_DIRECT))

        mnuitmPrinterPort.Text = mDictionary.GetText("TXT_WC_STORAGE_DEVICE_PRINTER_PORT", DTXT_WC_STORAGE_DEVICE_PRINTER_PORT)
        mnuitmAuxPort.Text = mDictionary.GetText("TXT_WC_STORAGE_DEVICE_AUX_PORT", DTXT_WC_STORAGE_DEVICE_AUX_PORT)
        mnuitmUsbKey.Text = mDictionary.GetText("TXT_WC_STORAGE_DEVICE_USK_KEY", DTXT_WC_STORAGE_DEVICE_USK_KEY)
        mnuitmSdCard.Text = mDictionary.GetText("TXT_WC_STORAGE_DEVICE_SD_CARD", DTXT_WC_STORAGE_DEVICE_SD_CARD)
        mnuitmUsbKeyDirect.Text = mDictionary.GetText("TXT_WC_STORAGE_DEVICE_USK_KEY_DIRECT", DTXT_WC_STORAGE_DEVICE_USK_KEY_DIRECT)
        mnuitmSdCardDirect.Text = mDictionary.GetText("TXT_WC_STORAGE_DEVICE_SD_CARD_DIRECT", DTXT_WC_STORAGE_DEVICE_SD_CARD_DIRECT)

        ' Without bridging, the device menu is hidden. On a physical serial port (Port above 0)
        ' the direct choices are hidden, because they work by changing TCPPort.
        If mNoBridge Then
            mnuitmStorageDevice.Visible = False
        Else
            If CType(mPort, Dallaza.Communication.SerialPort).Port > 0 Then
                mnuitmUsbKeyDirect.Visible = False
                mnuitmSdCardDirect.Visible = False
            Else
                Dim netport As Integer = 0
                Dim newport As Integer = 0
                If CType(mPort, Dallaza.Communication.SerialPort).Port = 0 Then
                    netport = CType(mPort, Dallaza.Communication.SerialPort).TCPPort
                End If
                ' The direct choices bypass both the bridge and command mode and talk on fixed TCP
                ' ports, with one pair for UDP links and another for TCP links.
                If mBridgePort = HotKeyConfig.BridgePort.UsbPortDirect OrElse mBridgePort = HotKeyConfig.BridgePort.SdPortDirect Then
                    mNoBridge = True
                    mNoSwitchToCommandMode = True
                    If CType(mPort, Dallaza.Communication.SerialPort).Port232.Udp Then
                        If mBridgePort = HotKeyConfig.BridgePort.UsbPortDirect Then
                            newport = 60
                        Else
                            newport = 61
                        End If
                    Else
                        If mBridgePort = HotKeyConfig.BridgePort.UsbPortDirect Then
                            newport = 30
                        Else
                            newport = 31
                        End If
                    End If
                ElseIf CType(mPort, Dallaza.Communication.SerialPort).Port = 0 Then
                    ' The bridged choices on a network link use the TCP port captured at
                    ' construction.
                    newport = mNetport
                End If
                ' The connection is reopened only when the target port differs from the current
                ' one, with a one second pause between close and open.
                If CType(mPort, Dallaza.Communication.SerialPort).Port = 0 Then
                    If newport <> netport Then
                        mPort.Close()
                        Thread.Sleep(1000)
                        CType(mPort, Dallaza.Communication.SerialPort).TCPPort = newport
                        mPort.Open()
                    End If
                End If

            End If
            ' The menu caption shows the chosen device, for example "Storage device: SD card".
            mnuitmStorageDevice.Text = mStorageDeviceText + ": " + mStorageDevice(CInt(mBridgePort - 1))
        End If

        ' The block size follows the device only when the caller did not fix it.
        If mBlockSizeSet = 0 Then

            If mBridgePort = HotKeyConfig.BridgePort.UsbPortDirect OrElse mBridgePort = HotKeyConfig.BridgePort.SdPortDirect Then
                mBlockSize = BLOCK_SIZE_DIRECT
            Else
                mBlockSize = BLOCK_SIZE_BRIDGED
            End If
            mSethUsb.BlockSize = mBlockSize
        End If

        ' Marks the restored device in the menu; this relies on the enum value being the menu
        ' position plus one.
        CType(mnuitmStorageDevice.DropDownItems(CInt(mBridgePort - 1)), ToolStripMenuItem).Checked = True


        ' The first state depends on bridging and command mode; the timer then drives every later
        ' step.
        SetStartState()


        tmrManageUsb.Enabled = True


        Me.BringToFront()
    End Sub


    ''' <summary>
    ''' Ends the device session before the form goes away, waits if needed, restores the baud rate
    ''' and TCP port, and saves the chosen device.
    ''' </summary>
    Private Sub FUSBKey_FormClosing(ByVal sender As Object, ByVal e As System.Windows.Forms.FormClosingEventArgs) Handles Me.FormClosing
        Dim sec As Single = 0
        Dim ts As Double
        Dim hkconfig As HotKeyConfig

        ' RootDirClose is processed by timer ticks, so messages are pumped until the tick handler
        ' has moved through SwitchToCommandOff to Idle. This is skipped in the two states where
        ' the device never answered.
        If Not mNoSwitchToCommandMode Then
            If Not (mState = UsbState.UsbDeviceNotFound) AndAlso Not (mState = UsbState.ScaleNotFound) Then
                SetState(UsbState.RootDirClose)
                While mState <> UsbState.Idle
                    Application.DoEvents()
                End While
            End If
        End If
        ' Bridged devices get a wait before the port is reused: a full 11 seconds after an active
        ' session, or otherwise whatever is left of 11 seconds since the last state change, for
        ' example 7 seconds if the error state began 4 seconds ago.
        If Not mNoBridge Then

            If Not (mState = UsbState.UsbDeviceNotFound) AndAlso Not (mState = UsbState.ScaleNotFound) Then
                sec = 11.0#
            Else
                ts = Microsoft.VisualBasic.DateAndTime.Timer()
                If Math.Abs(ts - mChangeStateTime) < 11.0# Then
                    sec = CSng(11.0# - Math.Abs(ts - mChangeStateTime))
                End If
            End If
        End If


        ' The timer stops here so that no state step runs while the port is reconfigured.
        tmrManageUsb.Enabled = False

        ' Only a physical serial port that this form raised to 115200 (so mPortBaud is set) is put
        ' back to its earlier rate.
        If CType(mPort, SerialPort).Port > 0 AndAlso CType(mPort, SerialPort).Port232.BaudRate = 115200 AndAlso mPortBaud > 0 Then
            CType(mPort, SerialPort).Port232.SetBaudRate(mPortBaud)
        End If


        ' A busy wait that keeps the status line and progress bar moving: after 3 of 11 seconds
        ' the bar shows 27 percent.
        If sec > 0 Then
            EnabDisab(False)
            btnClose.Enabled = False
            Me.Cursor = Cursors.WaitCursor
            ts = Microsoft.VisualBasic.DateAndTime.Timer()
            While Math.Abs(Microsoft.VisualBasic.DateAndTime.Timer - ts) < sec
                Me.ShowState(mDictionary.GetText("TXT_WC_WAIT", DTXT_WC_WAIT), False, COLOR_OK, True)
                Dim per As Double = Math.Abs(Microsoft.VisualBasic.DateAndTime.Timer - ts)
                per /= sec
                per *= 100.0#
                Dim value As Integer = CInt(per)
                If value > 100 Then
                    value = 100
                End If
                OnProgressManager(value, 100)
                Thread.Sleep(100)
            End While
            Me.Cursor = Cursors.Default
        End If

        ' A network link moved to a direct device's TCP port is moved back to the port saved at
        ' construction.
        If CType(mPort, SerialPort).Port = 0 Then
            If CType(mPort, SerialPort).TCPPort <> mNetport Then
                mPort.Close()
                CType(mPort, SerialPort).TCPPort = mNetport
                Thread.Sleep(1000)
                mPort.Open()
            End If
        End If

        ' The device choice is saved only when the caller enabled bridging, in the same
        ' per-instance file that Load reads.
        If Not mNoBridgeSet Then
            hkconfig = HotKeyConfig.DeSerializeConfiguration("HotKeyConfig" + (mInstance + 1).ToString + ".xml")

            hkconfig.BridgePortValue = mBridgePort
            hkconfig.SerializeConfiguration("HotKeyConfig" + (mInstance + 1).ToString + ".xml")
        End If

    End Sub


    ''' <summary>
    ''' Entry state for a new session: BridgeQuery when a bridge is used, otherwise straight to
    ''' command mode or, for the direct choices, to ReadVersion.
    ''' </summary>
    Private Sub SetStartState()
        If mNoBridge Then
            If mNoSwitchToCommandMode Then
                SetState(UsbState.ReadVersion)
            Else
                SetState(UsbState.SwitchToCommandOn)
            End If
        Else
            SetState(UsbState.BridgeQuery)
        End If

    End Sub

    ''' <summary>
    ''' Accepts 8.3 names: 1 to 8 characters without \ / : ? " &lt; &gt; | or whitespace, optionally
    ''' followed by a dot and 1 to 3 such characters. "LOGS.TXT" passes, while "LONGFOLDER" with 10
    ''' characters fails.
    ''' </summary>
    Private Function IsDOSFormatName(ByVal name As String) As Boolean

        Dim re As New Regex("^[^\\/:\?""\<\>\|\s]{1,8}(\.[^\\/:\?""\<\>\|\s]{1,3})?$")
        Dim m As Match = re.Match(name)

        Return m.Success
    End Function

    ''' <summary>
    ''' Each failed exchange uses up one of three retries, while a successful one restores the count
    ''' to three. The result is True once the device reports the mode that was asked for, and False
    ''' after three failures in a row.
    ''' </summary>
    Private Function SwitchSethToCommandMode(ByVal onstate As Boolean) As Boolean
        Dim cmd As CommCommandSwitchSeth
        Dim retr As Integer = 3
        Dim res As Boolean = False
        While retr > 0 AndAlso Not res
            cmd = New CommCommandSwitchSeth(mPort)
            cmd.Start(1000)
            While Not cmd.Done
                Thread.Sleep(100)
            End While
            If cmd.LastException.Number <> 0 Then
                retr -= 1
            Else
                retr = 3
                If onstate = cmd.CommandState Then
                    res = True
                End If
            End If

        End While
        SwitchSethToCommandMode = res

    End Function

    ''' <summary>
    ''' Reads and sorts the current folder, fills the list view, moves the state machine to Work or
    ''' to an error state, and decides whether the weights export is offered.
    ''' </summary>
    Private Function ReadKeyDirectory() As Boolean
        Dim files As List(Of SethUsb.CFile)
        Dim res As SethUsb.SETHUSB_RESULT
        Dim it As SethUsb.CFile
        Dim lvi As ListViewItem
        Dim si(2) As String
        Dim one_printertxt As Boolean = False


        Me.Cursor = Cursors.WaitCursor

        files = mSethUsb.ReadDirectory(res)
        If Not files Is Nothing Then
            If files.Count > 0 Then
                files.Sort()
            End If
        End If


        ReadKeyDirectory = False

        lsvFile.Items.Clear()

        ' A missing disk or a communication error leaves the list empty; any other result shows
        ' what was read and enters Work.
        If res = SethUsb.SETHUSB_RESULT.RES_COMMUNICATION_ERROR Then
            SetState(UsbState.CommunicationError)
        ElseIf res = SethUsb.SETHUSB_RESULT.RES_NO_DISK Then
            SetState(UsbState.NoUsbKey)
        Else
            SetState(UsbState.Work)
            If Not files Is Nothing Then
                If files.Count > 0 Then
                    For Each it In files
                        ' Directory entries named "." are skipped, so ".." stays in the list as
                        ' the way up.
                        If Not it.AttribDirectory OrElse it.Name <> "." Then
                            Dim imageindex As Integer = 1
                            Dim s As String
                            If it.AttribDirectory Then
                                imageindex = 0
                                s = ""
                            Else
                                Dim sz As Integer
                                sz = it.Size

                                ' Sizes above 10240 bytes are rounded to the nearest KB, so 15000
                                ' becomes (15000 + 512) \ 1024 = 15 KB; sizes of 10240 and below
                                ' are shown in bytes.
                                If sz > 10 * 1024 Then
                                    sz = sz + 512
                                    sz \= 1024
                                    s = sz.ToString() & " KB"
                                Else
                                    s = sz.ToString() & " B"
                                End If

                            End If
                            si(0) = it.Name
                            si(1) = s
                            si(2) = it.FileDateTime.ToShortDateString & " " & it.FileDateTime.ToShortTimeString
                            lvi = New ListViewItem(si, imageindex)
                            ' The CFile kept in Tag is what the other handlers read back for the
                            ' name, size and directory flag.
                            lvi.Tag = it

                            lsvFile.Items.Add(lvi)

                            ' The export needs a non-empty Printer.txt, matched
                            ' case-insensitively.
                            If it.Name.ToLower(System.Globalization.CultureInfo.InvariantCulture) = "printer.txt" AndAlso it.Size > 0 Then
                                one_printertxt = True
                            End If

                        End If
                    Next it

                End If

            End If
        End If
        Me.Cursor = Cursors.Default
        ' The export is offered only at the root (a single path entry) and only when the local
        ' exporter and its settings file exist.
        If one_printertxt AndAlso Not mPath Is Nothing AndAlso mPath.Count = 1 AndAlso PrintExportAllowed() Then
            btnExportWeighs.Enabled = True
            mExportAllowed = True
        Else
            btnExportWeighs.Enabled = False
            mExportAllowed = False
        End If

        ' True only for a fully successful read, even though the list may have been filled for
        ' other results.
        If res = SethUsb.SETHUSB_RESULT.RES_OK Then
            ReadKeyDirectory = True

        End If

    End Function

    ''' <summary>
    ''' Stores the reported version in mVersion; the same call serves as the periodic link check in
    ''' Work and WaitProcess.
    ''' </summary>
    Private Function GetVersion() As Boolean
        Dim ver As String = ""
        Dim res As SethUsb.SETHUSB_RESULT

        res = mSethUsb.GetVersion(ver)
        If res = SethUsb.SETHUSB_RESULT.RES_OK Then
            mVersion = ver
            GetVersion = True
        Else
            GetVersion = False

        End If
    End Function

    ''' <summary>
    ''' Joins mPath into the shown path without adding a separator right after the root, so "\",
    ''' "DATA", "LOG" gives "\DATA\LOG". The back button is usable only below the root.
    ''' </summary>
    Private Sub ShowPath()
        Dim pa As String
        Dim it As String

        If Not mPath Is Nothing AndAlso mPath.Count > 0 Then
            pa = ""
            For Each it In mPath
                If pa <> "" AndAlso pa <> "\" Then
                    pa += "\"
                End If
                pa += it

            Next it
            txtpath.Text = pa
            If mPath.Count > 1 Then
                btnBack.Enabled = True
            Else
                btnBack.Enabled = False
            End If
        Else
            txtpath.Text = ""
            btnBack.Enabled = False
        End If

    End Sub

    ''' <summary>
    ''' This re-enables the storage device menu together with the other controls but never disables
    ''' it; the states that must lock the menu do so themselves.
    ''' </summary>
    Private Sub EnabDisab(ByVal enable As Boolean)
        btnCopyTo.Enabled = enable
        btnCopyFrom.Enabled = enable
        btnDelete.Enabled = enable
        btnNewFolder.Enabled = enable
        btnBack.Enabled = enable
        btnExportWeighs.Enabled = enable

        lsvFile.Enabled = enable
        If enable Then
            mnuStorageDevice.Enabled = enable
        End If
    End Sub

    ''' <summary>
    ''' Records the new state and its start time, restarts the blink and dot animation, and sets the
    ''' controls that the state needs; the timer performs the state's work on its next tick.
    ''' </summary>
    Private Sub SetState(ByVal st As UsbState)

        mState = st
        mChangeStateTime = Microsoft.VisualBasic.DateAndTime.Timer()
        mBlink = True
        mDots = 0
        mDotTimer = Microsoft.VisualBasic.DateAndTime.Timer()

        Select Case mState
            ' During a transfer the close button becomes a cancel button, which btnClose_Click
            ' turns into a stop request.
            Case UsbState.CopyFile, UsbState.OpenFile
                btnClose.Text = mDictionary.GetText("TXT_WC_CANCEL", DTXT_WC_CANCEL)
                EnabDisab(False)
                mnuStorageDevice.Enabled = False

            Case UsbState.Work
                EnabDisab(True)
                ShowPath()
                btnClose.Text = mDictionary.GetText("TXT_WC_CLOSE", DTXT_WC_CLOSE)

            ' Error states drop the folder stack and the listing, so recovery always starts again
            ' from the root.
            Case UsbState.CommunicationError, UsbState.UsbDeviceNotFound, UsbState.NoUsbKey, UsbState.NoFile
                mPath = Nothing
                EnabDisab(False)
                ShowPath()
                lsvFile.Items.Clear()
                btnClose.Text = mDictionary.GetText("TXT_WC_CLOSE", DTXT_WC_CLOSE)

            Case UsbState.WaitProcess
                EnabDisab(False)
                mnuStorageDevice.Enabled = False

            Case UsbState.ReadVersion

            Case UsbState.ScaleNotFound

            Case UsbState.SwitchToCommandOn

            Case UsbState.SwitchToCommandOff

        End Select
    End Sub

    ''' <summary>
    ''' Writes a centred status text that can blink or show animated dots; it must be called on
    ''' every tick for the animation to advance.
    ''' </summary>
    Private Sub ShowState(ByVal txt As String, ByVal blinking As Boolean, ByVal colour As Drawing.Color, Optional ByVal dots As Boolean = False)
        Dim blabla As String
        Dim local_dots As Integer

        ' While the form is minimized, nothing is drawn and the animation timers are not advanced.
        If Me.WindowState = FormWindowState.Minimized Then
            Return
        End If


        local_dots = mDots
        ' Blinking alternates between the text and an empty label every BLINK_ON_TIME seconds.
        If blinking Then
            If mBlink Then
                blabla = txt
            Else
                blabla = ""
            End If
            If Math.Abs(Microsoft.VisualBasic.DateAndTime.Timer - mBlinkTimer) > BLINK_ON_TIME Then
                mBlink = Not mBlink
                mBlinkTimer = Microsoft.VisualBasic.DateAndTime.Timer()
            End If
        Else
            blabla = txt
            ' The animation blanks the last 3 - mDots characters, so "Wait ..." with mDots 1 shows
            ' "Wait .  ", and mDots cycles from 0 to 3 every quarter second; texts passed with
            ' dots end in the three dots that get blanked.
            If dots Then
                Dim ind As Integer
                For ind = 0 To 3 - mDots - 1
                    Mid(blabla, blabla.Length - ind, 1) = " "
                Next ind
                If Math.Abs(Microsoft.VisualBasic.DateAndTime.Timer - mDotTimer) > BLINK_ON_TIME Then
                    mDotTimer = Microsoft.VisualBasic.DateAndTime.Timer()
                    mDots += 1
                    If mDots > 3 Then
                        mDots = 0
                    End If
                End If
            End If
        End If


        ' The left padding in spaces centres the text: a 400 pixel label, 200 pixel text and 4
        ' pixel space give 25 spaces.
        Dim lblWidth As Integer = lblState.Width
        Dim g As Drawing.Graphics = Drawing.Graphics.FromHwnd(lblState.Handle)
        Dim textSize As Integer = CInt(g.MeasureString(blabla, lblState.Font).Width)
        Dim spaceSize As Integer = CInt(g.MeasureString(" ", lblState.Font).Width)
        Dim numSpaces As Integer = CInt((lblWidth - textSize) / spaceSize / 2)
        g.Dispose()


        ' The padding is measured only when no dots are hidden, so the text does not shift while
        ' the dots grow.
        If local_dots = 0 Then
            mSpaces = numSpaces
        End If

        blabla = New String(" "c, mSpaces) & blabla
        lblState.Text = blabla

        lblState.ForeColor = colour

    End Sub

    ''' <summary>
    ''' Sends the bridge command with -1 to ask how many bridge ports the device has. It returns -1
    ''' if three attempts fail or no count is reported, and it pauses 750 ms afterwards in every
    ''' case.
    ''' </summary>
    Private Function GetMaxBridgePorts() As Integer
        Dim retr As Integer = 3
        Dim ok As Boolean = False
        Dim cmd As CommCommandToBridegmode
        Dim n As Integer = -1

        While retr > 0 AndAlso Not ok
            cmd = New CommCommandToBridegmode(mPort, -1)
            cmd.Start(1000)
            While Not cmd.Done
                Thread.Sleep(100)
            End While
            If cmd.LastException.Number <> 0 Then
                retr -= 1
            Else
                If cmd.BridgePorts >= 0 Then
                    n = cmd.BridgePorts
                End If
                ok = True
            End If

        End While

        Thread.Sleep(750)

        GetMaxBridgePorts = n
    End Function

    ''' <summary>
    ''' Asks the device to bridge to the given BridgePort value. The result is True once any of
    ''' three attempts is answered, and the same 750 ms pause follows.
    ''' </summary>
    Private Function SwitchToBridgemode(ByVal comport As Integer) As Boolean
        Dim retr As Integer = 3
        Dim ok As Boolean = False
        Dim cmd As CommCommandToBridegmode

        While retr > 0 AndAlso Not ok
            cmd = New CommCommandToBridegmode(mPort, comport)
            cmd.Start(1000)
            While Not cmd.Done
                Thread.Sleep(100)
            End While
            If cmd.LastException.Number <> 0 Then
                retr -= 1
            Else
                ok = True
            End If

        End While

        Thread.Sleep(750)

        SwitchToBridgemode = ok

    End Function

    ''' <summary>
    ''' Performs one step of the state machine per tick; the steps that talk to the device block the
    ''' UI thread until they return.
    ''' </summary>
    Private Sub tmrManageUsb_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles tmrManageUsb.Tick
        Dim txt As String
        Dim res As Boolean
        Dim n As Integer

        ' Guards against re-entry, since the long steps call DoEvents through the progress
        ' handler.
        If mInTimer Then
            Return
        End If
        mInTimer = True

        Select Case mState
            Case UsbState.Idle

            Case UsbState.BridgeQuery

                ' A selection beyond the reported number of ports, or no answer at all, falls back
                ' to the printer port; with one or two ports the menu is locked.
                n = GetMaxBridgePorts()

                If n >= 0 Then
                    If mBridgePort > n Then
                        mBridgePort = HotKeyConfig.BridgePort.PrinterPort
                    End If
                Else
                    mBridgePort = HotKeyConfig.BridgePort.PrinterPort
                End If
                CType(mnuitmStorageDevice.DropDownItems(CInt(mBridgePort - 1)), ToolStripMenuItem).Checked = True
                BridgePortCheck(mnuitmStorageDevice.DropDownItems(CInt(mBridgePort - 1)))

                If n > 0 AndAlso n <= 2 Then
                    mnuitmStorageDevice.Enabled = False
                End If

                SetState(UsbState.ToBridegMode)
            Case UsbState.ToBridegMode

                ' For device values from 3 upward, on a physical serial port whose rate is not
                ' locked, the old rate is remembered in mPortBaud and the link is raised through
                ' SetHighBaudRate before bridging.
                If mBridgePort >= 3 AndAlso CType(mPort, SerialPort).Port > 0 AndAlso Not CType(mPort, SerialPort).Port232.LockBaudRate Then
                    mPortBaud = CType(mPort, SerialPort).Port232.BaudRate

                    SetHighBaudRate(CType(mPort, SerialPort))
                End If

                res = SwitchToBridgemode(CInt(mBridgePort))
                If res Then
                    If mNoSwitchToCommandMode Then
                        SetState(UsbState.ReadVersion)
                    Else
                        SetState(UsbState.SwitchToCommandOn)
                    End If
                Else
                    SetState(UsbState.UsbDeviceNotFound)
                End If

            Case UsbState.SwitchToCommandOn
                res = SwitchSethToCommandMode(True)
                If res Then
                    SetState(UsbState.ReadVersion)
                Else

                    SetState(UsbState.UsbDeviceNotFound)
                End If

            Case UsbState.ReadVersion
                If GetVersion() Then
                    SetState(UsbState.RootDir)
                Else
                    SetState(UsbState.CommunicationError)
                End If

            ' RootDir goes through ChangeDir, which resets mPath and leads to ReadDir and then to
            ' Work.
            Case UsbState.RootDir
                ChangeDir("/")
            ' Closing sequence used by FormClosing and mnuitm_Click: return to the root, then
            ' leave command mode if it was entered, and end in Idle, which those callers wait for.
            Case UsbState.RootDirClose
                mSethUsb.ChangeDir("/")
                If Not mNoSwitchToCommandMode Then
                    SetState(UsbState.SwitchToCommandOff)
                Else
                    SetState(UsbState.Idle)
                End If


            Case UsbState.SwitchToCommandOff
                SwitchSethToCommandMode(False)
                SetState(UsbState.Idle)

            ' The not-found states only show a blinking message and never move on from here, so
            ' leaving them takes a device choice from the menu or closing the form.
            Case UsbState.UsbDeviceNotFound
                txt = mDictionary.GetText("TXT_WC_NO_USB_DEVICE", DTXT_WC_NO_USB_DEVICE)


                ShowState(txt, True, COLOR_ERROR, False)

            Case UsbState.ScaleNotFound

                ' On a physical serial port, the device menu is locked once the scale is missing.
                If mnuitmStorageDevice.Visible AndAlso CType(mPort, SerialPort).Port > 0 Then
                    mnuitmStorageDevice.Enabled = False
                End If

                txt = mDictionary.GetText("TXT_WC_NO_SCALE", DTXT_WC_NO_SCALE)


                ShowState(txt, True, COLOR_ERROR, False)

            Case UsbState.NoUsbKey
                txt = mDictionary.GetText("TXT_WC_INSERT_USB_KEY", DTXT_WC_INSERT_USB_KEY)


                ShowState(txt, True, COLOR_ERROR, False)

                ' A missing disk is checked again every 3 seconds by going back to the root.
                If Math.Abs(Microsoft.VisualBasic.DateAndTime.Timer() - mChangeStateTime) > 3 Then
                    SetState(UsbState.RootDir)
                End If

            Case UsbState.CommunicationError
                txt = mDictionary.GetText("TXT_WC_CONNECTION", DTXT_WC_CONNECTION)


                ShowState(txt, False, COLOR_RETRY, True)

                ' After 3 seconds the session restarts from the step that matches the mode:
                ' command mode if it is used, otherwise the not-found state for bridged links or a
                ' new version read for direct ones. Network links are also closed and reopened.
                If Math.Abs(Microsoft.VisualBasic.DateAndTime.Timer() - mChangeStateTime) > 3 Then
                    If Not mNoSwitchToCommandMode Then
                        SetState(UsbState.SwitchToCommandOn)
                    Else
                        If Not mNoBridge Then
                            SetState(UsbState.UsbDeviceNotFound)
                        Else
                            SetState(UsbState.ReadVersion)
                        End If
                    End If
                    If CType(mPort, SerialPort).Port = 0 Then
                        mPort.Close()
                        Thread.Sleep(500)
                        mPort.Open()
                    End If
                End If

            Case UsbState.NoFile
                txt = mDictionary.GetText("TXT_WC_NO_FILE", DTXT_WC_NO_FILE)


                ShowState(txt, False, COLOR_ERROR, False)
                ' After one second the browser restarts at the root.
                If Math.Abs(Microsoft.VisualBasic.DateAndTime.Timer() - mChangeStateTime) > 1 Then
                    SetState(UsbState.RootDir)
                End If
            Case UsbState.ReadDir
                ReadKeyDirectory()
            Case UsbState.Work
                ' Export-only mode starts the export once; otherwise the version is read every
                ' second while in Work, to detect a lost link.
                If mExportWeighsOnly AndAlso Not mExportStarted Then
                    SetState(UsbState.StartExport)
                Else

                    ShowState("Ver. " + mVersion, False, COLOR_OK, False)

                    If Math.Abs(Microsoft.VisualBasic.DateAndTime.Timer() - mChangeStateTime) > 1 Then
                        mChangeStateTime = Microsoft.VisualBasic.DateAndTime.Timer()
                        If Not GetVersion() Then
                            SetState(UsbState.CommunicationError)
                        End If
                    End If
                End If
            Case UsbState.WaitProcess

                txt = mDictionary.GetText("TXT_WC_WAIT_EXPORT", DTXT_WC_WAIT_EXPORT)


                ShowState(txt, False, COLOR_OK, True)

                ' When the exporter ends, Work resumes. In export-only mode the close is posted
                ' with BeginInvoke, so it runs after this tick has finished and cleared mInTimer.
                If mWaitingProcess.HasExited Then
                    mWaitingProcess.Dispose()
                    SetState(UsbState.Work)
                    If mExportWeighsOnly Then
                        btnClose.BeginInvoke(New ClickEventDelegate(AddressOf btnClose_Click), New Object() {btnClose, New EventArgs()})
                    End If
                Else
                    ' While the exporter runs, the link is still checked every second.
                    If Math.Abs(Microsoft.VisualBasic.DateAndTime.Timer() - mChangeStateTime) > 1 Then
                        mChangeStateTime = Microsoft.VisualBasic.DateAndTime.Timer()
                        If Not GetVersion() Then
                            SetState(UsbState.CommunicationError)
                        End If
                    End If
                End If
            Case UsbState.CopyFile
                txt = mDictionary.GetText("TXT_WC_COPYFILE", DTXT_WC_COPYFILE)


                ShowState(txt, False, COLOR_OK, True)
            Case UsbState.OpenFile
                txt = mDictionary.GetText("TXT_WC_OPENFILE", DTXT_WC_OPENFILE)


                ShowState(txt, False, COLOR_OK, True)

            Case UsbState.SetTimeOk

                ' The set-time confirmation stays for SET_TIME_MSG_DELAY seconds before the form
                ' returns to Work.
                If Math.Abs(Microsoft.VisualBasic.DateAndTime.Timer() - mChangeStateTime) > SET_TIME_MSG_DELAY Then
                    SetState(UsbState.Work)
                Else
                    Dim frm As String = mDictionary.GetText("TXT_WC_SET_TIME_VALUE", DTXT_WC_SET_TIME_VALUE)
                    Dim ttxt = String.Format(frm, mSetTime.ToShortDateString + " " + mSetTime.ToShortTimeString)

                    ShowState(ttxt, False, COLOR_OK, False)


                End If
            Case UsbState.StartExport
                ' The export click is posted rather than called directly, so it runs outside this
                ' tick; mExportStarted keeps Work from requesting it again.
                If mExportAllowed Then
                    mExportStarted = True
                    btnExportWeighs.BeginInvoke(New ClickEventDelegate(AddressOf btnExportWeighs_Click), New Object() {btnExportWeighs, New EventArgs()})
                Else
                    SetState(UsbState.ExportNotAllowed)
                End If
            Case UsbState.ExportNotAllowed
                txt = mDictionary.GetText("TXT_WC_NO_WEIGHS_EXPORT", DTXT_WC_NO_WEIGHS_EXPORT)
                ShowState(txt, True, COLOR_ERROR, False)

        End Select

        mInTimer = False
    End Sub


    ''' <summary>
    ''' During a transfer this only sets SethUsb.StopProcess to cancel it; otherwise the form
    ''' closes, which runs FormClosing.
    ''' </summary>
    Private Sub btnClose_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnClose.Click
        If mState = UsbState.CopyFile OrElse mState = UsbState.OpenFile Then
            mSethUsb.StopProcess = True
        Else
            Me.Close()
        End If
    End Sub

    ''' <summary>
    ''' Copies a device file to a local path while showing OpenFile or CopyFile, then maps the
    ''' result onto the next state; callers check for Work afterwards to learn whether it succeeded.
    ''' </summary>
    Private Sub CopyFileTo(ByVal filename As String, ByVal dest As String, ByVal size As Integer, ByVal to_open As Boolean)
        Dim res As SethUsb.SETHUSB_RESULT

        If to_open Then
            SetState(UsbState.OpenFile)
        Else
            SetState(UsbState.CopyFile)
        End If
        Me.Cursor = Cursors.WaitCursor
        res = mSethUsb.CopyFileTo(filename, dest, size)
        Me.Cursor = Cursors.Default

        Select Case res
            Case SethUsb.SETHUSB_RESULT.RES_OK
                SetState(UsbState.Work)
            Case SethUsb.SETHUSB_RESULT.RES_NO_DISK
                SetState(UsbState.NoUsbKey)
            Case SethUsb.SETHUSB_RESULT.RES_NO_FILE
                SetState(UsbState.NoFile)
            Case SethUsb.SETHUSB_RESULT.RES_COMMUNICATION_ERROR
                SetState(UsbState.CommunicationError)

        End Select

    End Sub

    ''' <summary>
    ''' Copies a local file into the current device folder, looping while the user supplies a new
    ''' name for a file that already exists. It returns True only on success, and the caller then
    ''' rereads the folder.
    ''' </summary>
    Private Function CopyFileFrom(ByVal full_filename As String) As Boolean
        Dim ask As Boolean
        Dim res As SethUsb.SETHUSB_RESULT
        Dim new_filename As String
        Dim ok As Boolean
        Dim copy As Boolean


        ask = False
        new_filename = ""


        Do
            ask = False
            SetState(UsbState.CopyFile)
            Me.Cursor = Cursors.WaitCursor
            ' new_filename is empty on the first attempt and holds the user's new name on retries.
            res = mSethUsb.CopyFileFrom(full_filename, new_filename)
            Me.Cursor = Cursors.Default

            Select Case res
                Case SethUsb.SETHUSB_RESULT.RES_OK
                    ok = True

                Case SethUsb.SETHUSB_RESULT.RES_NO_DISK
                    SetState(UsbState.NoUsbKey)
                Case SethUsb.SETHUSB_RESULT.RES_NO_FILE
                    SetState(UsbState.NoFile)
                Case SethUsb.SETHUSB_RESULT.RES_WRITE_ACCESS_DENIED
                    MessageBox.Show(mDictionary.GetText("TXT_WC_WRITE_ERROR", DTXT_WC_WRITE_ERROR), Dallaza.Product.WCName, MessageBoxButtons.OK, MessageBoxIcon.Error)
                    SetState(UsbState.ReadDir)
                Case SethUsb.SETHUSB_RESULT.RES_INVALID_NAME
                    MessageBox.Show(mDictionary.GetText("TXT_WC_INVALID_NAME", DTXT_WC_INVALID_NAME), Dallaza.Product.WCName, MessageBoxButtons.OK, MessageBoxIcon.Error)
                    SetState(UsbState.ReadDir)
                Case SethUsb.SETHUSB_RESULT.RES_COMMUNICATION_ERROR
                    SetState(UsbState.CommunicationError)
                Case SethUsb.SETHUSB_RESULT.RES_FILE_EXISTING
                    SetState(UsbState.Work)
                    ' After a name clash the controls return to Work while the user is asked
                    ' whether to save under a new name.
                    copy = MessageBox.Show(mDictionary.GetText("TXT_WC_FILE_EXISTS", DTXT_WC_FILE_EXISTS), Dallaza.Product.WCName, MessageBoxButtons.YesNo, MessageBoxIcon.Question) = DialogResult.Yes
                    If copy Then
                        Dim fi As New System.IO.FileInfo(full_filename)
                        Dim pre As String
                        Dim sresult As String


                        pre = fi.Name
                        ' The suggested name is the local file name; an empty answer, as when the
                        ' user cancels, abandons the copy.
                        sresult = InputBox(mDictionary.GetText("TXT_WC_NEW_NAME", DTXT_WC_NEW_NAME), Dallaza.Product.ProductName, pre)

                        If sresult <> "" Then
                            ask = True
                            new_filename = sresult
                            SetState(UsbState.CopyFile)
                        Else
                            SetState(UsbState.ReadDir)
                        End If
                    Else
                        SetState(UsbState.ReadDir)
                    End If
            End Select
        Loop While ask

        CopyFileFrom = ok
    End Function

    ''' <summary>
    ''' Changes the device folder and mirrors the change in mPath: ".." pops the last entry, "/"
    ''' resets the stack to the root entry "\", and any other name is pushed with forward slashes
    ''' turned into backslashes.
    ''' </summary>
    Private Sub ChangeDir(ByVal dirname As String)
        Dim res As SethUsb.SETHUSB_RESULT

        SetState(UsbState.ChangeDir)

        res = mSethUsb.ChangeDir(dirname)
        If res = SethUsb.SETHUSB_RESULT.RES_OK Then

            If mPath Is Nothing Then
                mPath = New List(Of String)
            End If

            If dirname = ".." Then
                ' btnBack_Click sends ".." only when at least two entries exist, so the root entry
                ' is never removed.
                mPath.RemoveAt(mPath.Count - 1)
            ElseIf dirname = "/" Then
                mPath.Clear()
                mPath.Add("\")

            Else
                mPath.Add(dirname.Replace("/", "\"))
            End If

            SetState(UsbState.ReadDir)

        Else
            Select Case res
                Case SethUsb.SETHUSB_RESULT.RES_NO_DISK
                    SetState(UsbState.NoUsbKey)
                Case SethUsb.SETHUSB_RESULT.RES_NO_FILE
                    SetState(UsbState.NoFile)
                Case SethUsb.SETHUSB_RESULT.RES_COMMUNICATION_ERROR
                    SetState(UsbState.CommunicationError)
            End Select
        End If
    End Sub

    ''' <summary>
    ''' Deletes the selected entries one by one and stops at the first failure. A refused delete is
    ''' reported by name and still leads to a folder reread; other failures go to their error state.
    ''' </summary>
    Private Sub DeleteElements(ByVal todelete As List(Of SethUsb.CFile))
        Dim it As SethUsb.CFile
        Dim res As SethUsb.SETHUSB_RESULT
        Dim txtfrm As String
        Dim txt As String

        SetState(UsbState.DeleteFiles)
        For Each it In todelete
            res = mSethUsb.DeleteElement(it)
            If res <> SethUsb.SETHUSB_RESULT.RES_OK Then
                If res = SethUsb.SETHUSB_RESULT.RES_WRITE_ACCESS_DENIED Then
                    If it.AttribDirectory Then
                        txtfrm = mDictionary.GetText("TXT_WC_DELETE_DIR_DENIED", DTXT_WC_DELETE_DIR_DENIED)
                    Else
                        txtfrm = mDictionary.GetText("TXT_WC_DELETE_FILE_DENIED", DTXT_WC_DELETE_FILE_DENIED)
                    End If
                    txt = String.Format(txtfrm, it.Name)
                    MessageBox.Show(txt, Dallaza.Product.WCName, MessageBoxButtons.OK, MessageBoxIcon.Error)

                End If
                Exit For
            End If
        Next it

        If res = SethUsb.SETHUSB_RESULT.RES_OK OrElse res = SethUsb.SETHUSB_RESULT.RES_WRITE_ACCESS_DENIED Then
            SetState(UsbState.ReadDir)
        Else
            Select Case res
                Case SethUsb.SETHUSB_RESULT.RES_NO_DISK
                    SetState(UsbState.NoUsbKey)
                Case SethUsb.SETHUSB_RESULT.RES_NO_FILE
                    SetState(UsbState.NoFile)
                Case SethUsb.SETHUSB_RESULT.RES_COMMUNICATION_ERROR
                    SetState(UsbState.CommunicationError)
            End Select
        End If

    End Sub

    ''' <summary>
    ''' An existing or invalid name only shows a message and leaves the state as it was; success
    ''' rereads the folder.
    ''' </summary>
    Private Sub CreateDirectory(ByVal dirname As String)
        Dim res As SethUsb.SETHUSB_RESULT

        res = mSethUsb.CreateDirectory(dirname)

        If res = SethUsb.SETHUSB_RESULT.RES_OK Then
            SetState(UsbState.ReadDir)
        Else
            Select Case res
                Case SethUsb.SETHUSB_RESULT.RES_FILE_EXISTING
                    MessageBox.Show(mDictionary.GetText("TXT_WC_DIR_EXIST", DTXT_WC_DIR_EXIST), Dallaza.Product.WCName, MessageBoxButtons.OK, MessageBoxIcon.Error)
                Case SethUsb.SETHUSB_RESULT.RES_INVALID_NAME
                    MessageBox.Show(mDictionary.GetText("TXT_WC_INVALID_NAME", DTXT_WC_INVALID_NAME), Dallaza.Product.WCName, MessageBoxButtons.OK, MessageBoxIcon.Error)
                Case SethUsb.SETHUSB_RESULT.RES_NO_DISK
                    SetState(UsbState.NoUsbKey)
                Case SethUsb.SETHUSB_RESULT.RES_NO_FILE
                    SetState(UsbState.NoFile)
                Case SethUsb.SETHUSB_RESULT.RES_COMMUNICATION_ERROR
                    SetState(UsbState.CommunicationError)
            End Select
        End If
    End Sub

    ''' <summary>
    ''' Sends the given time to the device, and any failure is treated as a communication error.
    ''' </summary>
    Private Sub SetTime(ByVal dt As DateTime)
        Dim res As SethUsb.SETHUSB_RESULT

        SetState(UsbState.SetTime)

        res = mSethUsb.SetTime(dt)

        If res = SethUsb.SETHUSB_RESULT.RES_OK Then
            mSetTime = dt
            SetState(UsbState.SetTimeOk)
        Else
            SetState(UsbState.CommunicationError)
        End If
    End Sub

    ''' <summary>
    ''' A double-clicked folder is entered. A file is copied to the temporary folder and opened with
    ''' its associated program, but only when the copy ended in Work and the file exists.
    ''' </summary>
    Private Sub lsvFile_DoubleClick(ByVal sender As Object, ByVal e As System.EventArgs) Handles lsvFile.DoubleClick
        Dim sel As ListViewItem
        Dim finfo As SethUsb.CFile
        If mState <> UsbState.Work Then
            Return
        End If
        If lsvFile.SelectedItems.Count <> 1 Then
            Return
        End If
        sel = lsvFile.SelectedItems(0)
        finfo = DirectCast(sel.Tag, SethUsb.CFile)
        If finfo.AttribDirectory Then
            Dim dname As String = finfo.Name
            ChangeDir(dname)
        Else
            Dim fname As String = finfo.Name
            ' Path.GetTempPath ends with a separator, so plain concatenation gives a full path.
            Dim tmpfile As String = Path.GetTempPath + fname


            CopyFileTo(fname, tmpfile, finfo.Size, True)

            If mState = UsbState.Work And File.Exists(tmpfile) Then
                Try
                    Process.Start(tmpfile)
                Catch ex As Exception
                    MessageBox.Show(ex.Message, Dallaza.Product.WCName, MessageBoxButtons.OK, MessageBoxIcon.Error)
                End Try
            End If

        End If
    End Sub

    ''' <summary>
    ''' Saves exactly one selected file, never a folder, to a place chosen by the user; the dialog
    ''' asks before overwriting.
    ''' </summary>
    Private Sub btnCopyTo_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnCopyTo.Click
        Dim sfd As SaveFileDialog
        Dim sel As ListViewItem
        Dim finfo As SethUsb.CFile

        If mState <> UsbState.Work Then
            Return
        End If
        If lsvFile.SelectedItems.Count <> 1 Then
            Return
        End If
        sel = lsvFile.SelectedItems(0)
        finfo = DirectCast(sel.Tag, SethUsb.CFile)
        If finfo.AttribDirectory Then
            Exit Sub
        End If

        Dim fname As String = finfo.Name

        sfd = New SaveFileDialog

        sfd.Filter = ""
        sfd.OverwritePrompt = True
        sfd.CheckPathExists = True
        sfd.FileName = fname


        If sfd.ShowDialog() <> DialogResult.OK Then
            Return
        End If

        Dim fullPath As String = sfd.FileName
        CopyFileTo(fname, fullPath, finfo.Size, False)

    End Sub


    ''' <summary>
    ''' Goes up one level, but only from below the root.
    ''' </summary>
    Private Sub btnBack_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnBack.Click
        If mState <> UsbState.Work OrElse mPath Is Nothing OrElse mPath.Count < 2 Then
            Return
        End If

        ChangeDir("..")
    End Sub

    ''' <summary>
    ''' Collects every selected entry, files and folders alike, and deletes them after confirmation.
    ''' </summary>
    Private Sub btnDelete_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnDelete.Click
        Dim it As ListViewItem
        Dim finfo As SethUsb.CFile
        Dim todel As List(Of SethUsb.CFile)

        If mState <> UsbState.Work Then
            Return
        End If
        If lsvFile.SelectedItems.Count < 1 Then
            Return
        End If
        todel = New List(Of SethUsb.CFile)

        For Each it In lsvFile.SelectedItems
            finfo = DirectCast(it.Tag, SethUsb.CFile)
            todel.Add(finfo)
        Next it

        If todel.Count <= 0 Then
            Return
        End If

        If MessageBox.Show(mDictionary.GetText("TXT_WC_ASK_DELETE", DTXT_WC_ASK_DELETE), Dallaza.Product.WCName, MessageBoxButtons.YesNo, MessageBoxIcon.Question) = DialogResult.Yes Then
            DeleteElements(todel)
        End If

    End Sub

    ''' <summary>
    ''' The name is checked locally against the 8.3 rule before it is sent; the device may still
    ''' refuse it in CreateDirectory.
    ''' </summary>
    Private Sub btnNewFolder_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnNewFolder.Click
        Dim result As String
        If mState <> UsbState.Work Then
            Return
        End If

        result = InputBox(mDictionary.GetText("TXT_WC_ASK_FOLDER_NAME", DTXT_WC_ASK_FOLDER_NAME), Dallaza.Product.WCName, "")

        If result = "" Then
            Return
        End If

        If Not IsDOSFormatName(result) Then
            MessageBox.Show("nome errato", Dallaza.Product.WCName, MessageBoxButtons.OK, MessageBoxIcon.Error)
            Return
        End If

        CreateDirectory(result)

    End Sub

    ''' <summary>
    ''' Copies one chosen local file into the current device folder and rereads the folder on
    ''' success.
    ''' </summary>
    Private Sub btnCopyFrom_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnCopyFrom.Click
        Dim ofd As OpenFileDialog
        Dim result As String
        Dim copy As Boolean


        If mState <> UsbState.Work Then
            Return
        End If
        ofd = New OpenFileDialog

        ofd.Filter = ""
        result = ""

        If ofd.ShowDialog() <> DialogResult.OK Then
            Return
        End If

        result = ofd.FileName
        copy = CopyFileFrom(result)

        If copy Then
            SetState(UsbState.ReadDir)
        End If
    End Sub

    Private Sub lsvFile_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles lsvFile.MouseDown

    End Sub

    ''' <summary>
    ''' Drops are accepted only in Work and only for file lists.
    ''' </summary>
    Private Sub lsvFile_DragEnter(ByVal sender As Object, ByVal e As System.Windows.Forms.DragEventArgs) Handles lsvFile.DragEnter
        If mState = UsbState.Work Then
            If e.Data.GetDataPresent(DataFormats.FileDrop) Then
                e.Effect = DragDropEffects.Copy
            Else
                e.Effect = DragDropEffects.None
            End If

        Else
            e.Effect = DragDropEffects.None
        End If

    End Sub

    ''' <summary>
    ''' Copies each dropped path that is an existing file, so folders are skipped. The first failed
    ''' copy stops the rest, and a folder reread follows only if all copies succeeded.
    ''' </summary>
    Private Sub lsvFile_DragDrop(ByVal sender As Object, ByVal e As System.Windows.Forms.DragEventArgs) Handles lsvFile.DragDrop
        Dim files() As String
        Dim one_file As String
        Dim copy As Boolean


        If e.Data.GetDataPresent(DataFormats.FileDrop) Then
            files = CType(e.Data.GetData(DataFormats.FileDrop), String())

            copy = True

            For Each one_file In files
                If File.Exists(one_file) Then
                    If Not CopyFileFrom(one_file) Then
                        copy = False
                        Exit For
                    End If
                End If
            Next one_file

            If copy Then
                SetState(UsbState.ReadDir)
            End If

        End If
    End Sub

    ''' <summary>
    ''' Sends the PC's current local time to the device.
    ''' </summary>
    Private Sub btnSetTime_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnSetTime.Click
        If mState <> UsbState.Work Then
            Return
        End If

        SetTime(DateTime.Now)
    End Sub

    ''' <summary>
    ''' Matches the Click handler signature, so the handlers can be posted with BeginInvoke.
    ''' </summary>
    Private Delegate Sub ClickEventDelegate(ByVal sender As Object, ByVal e As System.EventArgs)


    ''' <summary>
    ''' The export is possible only when both the exporter program and its Printer.ini exist in the
    ''' PrintExport folder under the application folder.
    ''' </summary>
    Private Function PrintExportAllowed() As Boolean
        If File.Exists(PRINTEREXE_FILE) AndAlso File.Exists(PRINTERINI_FILE) Then
            Return True
        End If
        Return False
    End Function

    ''' <summary>
    ''' Copies Printer.txt from the current listing into the PrintExport folder, starts the exporter
    ''' there, and then lets WaitProcess watch it.
    ''' </summary>
    Private Sub btnExportWeighs_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnExportWeighs.Click
        Dim finfo As SethUsb.CFile = Nothing
        Dim it As ListViewItem
        For Each it In lsvFile.Items
            If it.Text.ToLower = "printer.txt" Then
                finfo = CType(it.Tag, SethUsb.CFile)
                Exit For
            End If
        Next it

        If Not finfo Is Nothing Then
            ' The old local copy is deleted first, so the file existing after CopyFileTo shows
            ' that this copy succeeded.
            If File.Exists(PRINTERTXT_FILE) Then
                File.Delete(PRINTERTXT_FILE)
            End If

            ' Copies by the fixed name Printer.txt, using the size from the listing.
            CopyFileTo(PRINTERTXT_FILENAME, PRINTERTXT_FILE, finfo.Size, False)

            If File.Exists(PRINTERTXT_FILE) Then
                mWaitingProcess = New Process
                mWaitingProcess.StartInfo.FileName = PRINTEREXE_FILE
                ' The working directory is the PrintExport folder, where the exporter's
                ' Printer.txt and Printer.ini are placed.
                mWaitingProcess.StartInfo.WorkingDirectory = PRINTEXPORT_PATH
                mWaitingProcess.Start()


                SetState(UsbState.WaitProcess)
            End If
        End If

    End Sub

#Region "Sethusb test"

    ''' <summary>
    ''' Locations of the weights export tool and its files under the application folder; as field
    ''' initializers they are set before the constructor body runs.
    ''' </summary>
    Private PRINTEREXE_FILE As String = System.Windows.Forms.Application.StartupPath + "\PrintExport\PrintExport.exe"
    Private PRINTERINI_FILE As String = System.Windows.Forms.Application.StartupPath + "\PrintExport\Printer.ini"
    Private PRINTERTXT_FILENAME As String = "Printer.txt"
    Private PRINTERTXT_FILE As String = System.Windows.Forms.Application.StartupPath + "\PrintExport\" + PRINTERTXT_FILENAME
    Private PRINTEXPORT_PATH As String = System.Windows.Forms.Application.StartupPath + "\PrintExport"


#End Region

    ''' <summary>
    ''' Every storage device menu item is routed to mnuitm_Click.
    ''' </summary>
    Private Sub mnuitmUsbc_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles mnuitmPrinterPort.Click
        mnuitm_Click(sender)
    End Sub

    Private Sub mnuitmAuxPort_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles mnuitmAuxPort.Click
        mnuitm_Click(sender)
    End Sub

    Private Sub mnuitmUsbKey_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles mnuitmUsbKey.Click
        mnuitm_Click(sender)
    End Sub

    Private Sub mnuitmSdCard_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles mnuitmSdCard.Click
        mnuitm_Click(sender)
    End Sub

    ''' <summary>
    ''' Switches to the clicked storage device: ends the current session, waits, restores the baud
    ''' rate, reconfigures bridging and the TCP port for the new device, restarts the state machine,
    ''' and resets the block size and receive timeout.
    ''' </summary>
    Private Sub mnuitm_Click(ByVal sender As Object)

        Dim sec As Double

        ' Checks the clicked item and updates mBridgePort and the menu caption before anything
        ' else.
        BridgePortCheck(sender)

        sec = 0

        ' Uses the same end-of-session steps and 11 second rule as FormClosing.
        If mState <> UsbState.UsbDeviceNotFound AndAlso Not mState = UsbState.ScaleNotFound Then
            SetState(UsbState.RootDirClose)
            While mState <> UsbState.Idle
                Application.DoEvents()
            End While

            sec = 11.0#
        Else
            Dim ts As Double
            ts = Microsoft.VisualBasic.DateAndTime.Timer()
            If Math.Abs(ts - mChangeStateTime) < 11.0# Then
                sec = CSng(11.0# - Math.Abs(ts - mChangeStateTime))
            End If
        End If


        If CType(mPort, SerialPort).Port > 0 AndAlso CType(mPort, SerialPort).Port232.BaudRate = 115200 AndAlso mPortBaud > 0 Then
            CType(mPort, SerialPort).Port232.SetBaudRate(mPortBaud)
        End If

        ' mNoBridge still describes the previous device here, so the wait happens only when
        ' leaving a bridged device; the timer is stopped during the wait so no state step runs.
        If Not mNoBridge Then
            If sec > 0 Then
                tmrManageUsb.Enabled = False

                EnabDisab(False)
                btnClose.Enabled = False
                Dim ts As Double
                Me.Cursor = Cursors.WaitCursor
                ts = Microsoft.VisualBasic.DateAndTime.Timer()
                While Math.Abs(Microsoft.VisualBasic.DateAndTime.Timer - ts) < sec
                    Me.ShowState(mDictionary.GetText("TXT_WC_WAIT", DTXT_WC_WAIT), False, COLOR_OK, True)
                    Dim per As Double = Math.Abs(Microsoft.VisualBasic.DateAndTime.Timer - ts)
                    per /= sec
                    per *= 100.0#
                    Dim value As Integer = CInt(per)
                    If value > 100 Then
                        value = 100
                    End If
                    OnProgressManager(value, 100)
                    Thread.Sleep(100)
                End While
                Me.Cursor = Cursors.Default
                btnClose.Enabled = True
                ' Sets the bar to zero after the wait.
                OnProgressManager(0, 100)
                tmrManageUsb.Enabled = True

            End If
        End If

        ' TCP port before the change, compared later to decide whether the link must be reopened.
        Dim netport As Integer = 0
        If CType(mPort, SerialPort).Port = 0 Then
            netport = CType(mPort, SerialPort).TCPPort
        End If

        Dim mnuipm As ToolStripMenuItem = CType(sender, ToolStripMenuItem)
        ' The menu position plus one gives the BridgePort value, the same mapping that
        ' BridgePortCheck uses.
        mBridgePort = CType(mnuitmStorageDevice.DropDownItems.IndexOf(mnuipm) + 1, HotKeyConfig.BridgePort)
        ' Direct choices turn off bridge and command mode and move a network link to their fixed
        ' TCP port. Bridged choices turn both back on and return a network link to the port saved
        ' at construction.
        If mBridgePort = HotKeyConfig.BridgePort.UsbPortDirect OrElse mBridgePort = HotKeyConfig.BridgePort.SdPortDirect Then
            mNoBridge = True
            mNoSwitchToCommandMode = True
            If CType(mPort, SerialPort).Port232.Udp Then
                If mBridgePort = HotKeyConfig.BridgePort.UsbPortDirect Then
                    CType(mPort, SerialPort).TCPPort = 60
                Else
                    CType(mPort, SerialPort).TCPPort = 61
                End If
            Else
                If mBridgePort = HotKeyConfig.BridgePort.UsbPortDirect Then
                    CType(mPort, SerialPort).TCPPort = 30
                Else
                    CType(mPort, SerialPort).TCPPort = 31
                End If
            End If
        Else
            mNoBridge = False
            mNoSwitchToCommandMode = False
            If CType(mPort, SerialPort).Port = 0 Then
                CType(mPort, SerialPort).TCPPort = mNetport
            End If
        End If

        ' The connection is closed and reopened only when the TCP port changed.
        If CType(mPort, SerialPort).Port = 0 Then
            If CType(mPort, SerialPort).TCPPort <> netport Then
                mPort.Close()
                Thread.Sleep(1000)
                mPort.Open()
            End If
        End If

        ' The new session starts from the state that matches the new flags.
        SetStartState()


        ' Unless the caller fixed it, the direct choices get the larger block size and the bridged
        ' ones the smaller.
        If mBlockSizeSet = 0 Then


            If mNoBridge Then
                mBlockSize = BLOCK_SIZE_DIRECT

            Else
                mBlockSize = BLOCK_SIZE_BRIDGED
            End If

            mSethUsb.BlockSize = mBlockSize
        End If


        ' ----------- set rx timeout relative to communication media
        If CType(mPort, SerialPort).CommunicationMedia = Dallaza.Communication.Rs232.ComMedia.Com_Serial_port Then
            ' The receive timeout is set again by medium, as in the constructor.
            mSethUsb.RxTimeout = RX_TIMEOUT_SERIAL
        ElseIf CType(mPort, SerialPort).CommunicationMedia = Dallaza.Communication.Rs232.ComMedia.Com_Socket Then
            mSethUsb.RxTimeout = RX_TIMEOUT_NETWORK
        Else
            mSethUsb.RxTimeout = RX_TIMEOUT_PIPE
        End If
        ' -------------------------------------------------------

    End Sub

    ''' <summary>
    ''' Unchecks every other item of the storage device menu. For the clicked item it sets
    ''' mBridgePort from the item's position and shows the device name in the menu caption, but
    ''' leaves the item's own check mark unchanged.
    ''' </summary>
    Private Sub BridgePortCheck(ByVal sender As Object)
        Dim el As Object

        For Each el In mnuitmStorageDevice.DropDownItems
            If el IsNot sender Then
                Dim mnuipm As ToolStripMenuItem = CType(el, ToolStripMenuItem)
                mnuipm.Checked = False
            Else
                Dim mnuipm As ToolStripMenuItem = CType(el, ToolStripMenuItem)
                mBridgePort = CType(mnuitmStorageDevice.DropDownItems.IndexOf(mnuipm) + 1, HotKeyConfig.BridgePort)
                mnuitmStorageDevice.Text = mStorageDeviceText + ": " + mStorageDevice(CInt(mBridgePort - 1))
            End If

        Next el

    End Sub


    ''' <summary>
    ''' Checks that the scale answers a version query, first at 115200 if the port already runs at
    ''' that rate, otherwise at the rate saved in Port.xml with repeated attempts, and optionally
    ''' raises the link to 115200 afterwards. It returns whether an answer was received.
    ''' </summary>
    Public Shared Function WaitScaleReady(ByVal comport As SerialPort, Optional ByVal hi_baudrate As Boolean = False) As Boolean
        ' rr is copied from nretr before the serial override below, so it starts at 10 on both
        ' link types.
        Dim nretr As Integer = 10
        Dim cmd As CommCommandVer
        Dim rr As Integer = nretr
        Dim connected As Boolean
        Dim timeout As Integer = 2000

        Dim portbackup As New SerialPort("Port.xml")

        Dim portbaud As Integer = portbackup.Port232.BaudRate

        ' Physical serial ports use shorter timeouts for each attempt.
        If comport.Port > 0 Then
            nretr = 3
            timeout = 1000
        End If

        If comport.Port232.BaudRate = 115200 Then
            cmd = New CommCommandVer(comport)
            cmd.Start(2000)
            While Not cmd.Done
                Thread.Sleep(100)
            End While
            If cmd.LastException.Number = 0 Then
                connected = True
            End If

        End If

        If Not connected Then
            If comport.Port232.BaudRate <> portbaud Then
                comport.SetBaudRate(portbaud)
            End If
            Do
                ' Network links are closed and reopened on each attempt. With both counts at 10,
                ' the first two attempts run back to back and each later one is preceded by a 2.5
                ' second pause.
                If comport.Port = 0 Then
                    comport.Close()
                End If
                If rr < nretr - 2 Then
                    Thread.Sleep(2500)
                End If
                If comport.Port = 0 Then
                    comport.Open()
                End If

                connected = False
                If comport.Port > 0 OrElse comport.IsOpen Then
                    cmd = New CommCommandVer(comport)
                    cmd.Start(timeout)
                    While Not cmd.Done
                        Thread.Sleep(100)
                    End While
                    If cmd.LastException.Number = 0 Then
                        connected = True
                    End If
                End If
                rr -= 1
                Application.DoEvents()
            Loop While Not connected AndAlso rr > 0
            ' When the high-rate request is answered, the local port follows to 115200; when it
            ' fails, the code spins for 3 seconds and keeps the current rate.
            If connected AndAlso hi_baudrate Then
                Dim scmd As New CommCommandSetHighBaudRate(comport)
                scmd.Start()
                While Not scmd.Done
                    Thread.Sleep(100)
                End While
                If scmd.LastException.Number <> 0 Then
                    Dim ts As Double
                    ts = Microsoft.VisualBasic.DateAndTime.Timer()
                    While Math.Abs(Microsoft.VisualBasic.DateAndTime.Timer - ts) < 3.0#

                    End While
                Else
                    comport.SetBaudRate(115200)
                End If
            End If

        End If

        WaitScaleReady = connected

    End Function

    ''' <summary>
    ''' Sends a quick 500 ms version query at the present rate. If it goes unanswered,
    ''' WaitScaleReady runs without raising the rate and falls back to the rate in Port.xml when no
    ''' answer comes at 115200.
    ''' </summary>
    Public Shared Sub CheckHighBaudRate(ByVal comport As SerialPort)
        Dim cmd As New CommCommandVer(comport)
        cmd.Start(500)
        While Not cmd.Done
            Thread.Sleep(100)
        End While
        If cmd.LastException.Number <> 0 Then
            WaitScaleReady(comport, False)
        End If


    End Sub

    ''' <summary>
    ''' Tries to raise a physical serial port whose rate is not locked to 115200. It returns True
    ''' when the port ends up at 115200, including when it was already at that rate.
    ''' </summary>
    Public Function SetHighBaudRate(ByVal Serial As SerialPort) As Boolean
        Dim skip As Boolean = False
        If Serial.Port232.BaudRate = 115200 Then
            skip = True
        End If

        If Serial.Port > 0 AndAlso Not Serial.Port232.LockBaudRate AndAlso Serial.Port232.BaudRate < 115200 Then
            If WaitScaleReady(Serial, True) Then
                CheckHighBaudRate(Serial)
            End If
            If Serial.Port232.BaudRate = 115200 Then
                skip = True
            End If
        End If

        SetHighBaudRate = skip

    End Function

    ''' <summary>
    ''' Reads the whole of a chosen file and hands its bytes to mSethUsb.TestFrame.
    ''' </summary>
    Private Sub btnTest_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnTest.Click

        Dim ofd As New OpenFileDialog
        Dim fname As String
        Dim buffer() As Byte
        Dim ok As Boolean

        ofd.Filter = "*.* (*.*)|*.*"

        If ofd.ShowDialog() = DialogResult.OK Then
            fname = ofd.FileName

            buffer = File.ReadAllBytes(fname)
            ok = mSethUsb.TestFrame(buffer)
        End If


    End Sub

    ''' <summary>
    ''' The direct USB key and SD card items use the same switching path as the bridged ones.
    ''' </summary>
    Private Sub mnuitmUsbKeyDirect_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles mnuitmUsbKeyDirect.Click
        mnuitm_Click(sender)
    End Sub

    Private Sub mnuitmSdCardDirect_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles mnuitmSdCardDirect.Click
        mnuitm_Click(sender)
    End Sub

End Class
