' Shows a modal dialog that either receives print formats from a scale into a list or transmits a
' collection of them over a serial port, with a progress bar and a status label. The caller sets
' Printer and Terminator, then calls ReceiveAll, ReceiveSelected or TransmitAll. Each of these
' stores the collection and mode flags before ShowDialog. Load fills or prepares the list and arms
' a timer, and the timer tick performs the transfer after the window is up. During a receive,
' callbacks from the collection add rows, which the user may edit or delete, and OK copies them
' back into the collection. Cancel during a transmit raises StopWorking, which TxAll routes to
' StopTx to halt the current write.
Imports Dallaza.Instruments

Public Class FRxTxAll

#Region "Enumerations"

    ''' <summary>
    ''' Outcome of TxAll; the tick handler shows one message per value, and TXALL_NO_MESSAGE matches
    ''' no Case, so the dialog closes without a message.
    ''' </summary>
    Public Enum TXALL_RESULT
        TXALL_RESULT_OK
        TXALL_RESULT_NO_FORMAT
        TXALL_RESULT_NOT_ALLOWED
        TXALL_RESULT_ERROR
        TXALL_NO_MESSAGE
    End Enum 'TXALL_RESULT

#End Region

#Region "Events"

    ''' <summary>
    ''' Raised by Cancel while mWorking is set; only TxAll attaches a handler (StopTx), so in this
    ''' class it has an effect only during a transmit.
    ''' </summary>
    Public Event StopWorking()

#End Region

#Region "Constants"

    Private Const DTXT_DB_NAME As String = "Name"
    Private Const DTXT_DB_NOTES As String = "Notes"
    Private Const DTXT_TXALL_SUCCESSFULLY As String = "Transmission successfully!"
    Private Const DTXT_TXALL_STOPPED As String = "Transmission interrupted by user"
    Private Const DTXT_TXALL_ERROR As String = "Transmission error"
    Private Const DTXT_TXALL_SAME_VECTOR As String = "Print formats '{0}' and '{1}'" & vbCrLf & "have the same format number ({2})." & vbCrLf & "Continue?"
    Private Const DTXT_PRN_EDITV As String = "Edit"
    Private Const DTXT_PRN_DELETE As String = "Delete"
    Private Const DTXT_ASK_DELETE_ITEMS As String = "The operation will delete the selected items. Do you wish to go on?"
    ''' <summary>
    ''' {0} receives the comma-separated list of repeated numbers built in SortCollection.
    ''' </summary>
    Private Const DTXT_TXALL_DUPLICATED_VECTORS As String = "The following format numbers are duplicated: {0}." & vbCrLf & "Continue?"
    Private Const DTXT_PRN_NO_FORMAT As String = "The format number {0} doesn't exist!"
    Private Const DTXT_PRN_EXC_3 As String = "Operation not allowed"
    Private Const DTXT_EXIT_ERROR As String = "Exit failed"
    Private Const DTXT_ASK_EXIT_SETUP As String = "Exit from the scale setup environment?"

#End Region

#Region "Private Members"

    ''' <summary>
    ''' Late-bound collection from the caller; members such as ReceiveAll, ReceivedItem, AddReceived
    ''' and RemoveItem are resolved by name at run time, so the object must expose them.
    ''' </summary>
    Private mObjectCollection As Object
    ''' <summary>
    ''' One-based Collection of the transmit items ordered by firstnumber, built by SortCollection;
    ''' Load fills the list from it in that order.
    ''' </summary>
    Private mSortedCollection As Collection
    ''' <summary>
    ''' True for receive, False for transmit; it selects the branch taken in Load, the timer tick
    ''' and OnAccepted.
    ''' </summary>
    Private mRx As Boolean
    ''' <summary>
    ''' Set in Load and cleared when the tick's transfer returns; while it is True, Cancel raises
    ''' StopWorking and the close is cancelled.
    ''' </summary>
    Private mWorking As Boolean
    Private mSelected As Boolean
    ''' <summary>
    ''' When False, OK after a receive closes without writing the received items back to the
    ''' collection.
    ''' </summary>
    Private mSave As Boolean
    Private mSaveAndClose As Boolean
    ''' <summary>
    ''' Header of the index column; when it is empty, index cells are left blank, and a blank cell
    ''' leaves Number untouched on save and hides the index in the edit dialog.
    ''' </summary>
    Private mIndexText As String
    Private mDefaultIndexedName As String
    ''' <summary>
    ''' Format string with one placeholder, filled with the current format number for lblState.
    ''' </summary>
    Private mIndexedIO As String
    Private mSingleItem As String
    ''' <summary>
    ''' Item currently being written by TxAll; StopTx stops it, and the tick reads its Scale after a
    ''' successful transmit.
    ''' </summary>
    Private mPv As PrintVector
    ''' <summary>
    ''' Set by StopTx; the TxAll loop tests it before taking the next row, and the tick uses it to
    ''' show the interrupted message instead of success.
    ''' </summary>
    Private mStopWorking As Boolean
    Private mPrinter As String = ""
    ''' <summary>
    ''' Number last passed to Write, shown in the "doesn't exist" message when TxAll returns
    ''' TXALL_RESULT_NO_FORMAT.
    ''' </summary>
    Private mLastTxFormat As Integer
    Private mTerm As String = ""
    Private mPressedOk As Boolean
    ''' <summary>
    ''' Count of vectors received so far; in selected mode it is the index passed to the
    ''' collection's Item to fetch the name for the next row.
    ''' </summary>
    Private mRxIndex As Integer = 0
    ''' <summary>
    ''' Optional list of format numbers for ReceiveAll; when it is non-empty, its first entry is
    ''' shown as the initial status, otherwise "1" is shown.
    ''' </summary>
    Private mRxIndexes As List(Of Integer)
    Private mRxDisplay As Boolean

#End Region

#Region "Construction"

    Public Sub New(ByVal title As String, ByVal index_text As String, ByVal default_name As String, ByVal rx_text As String, ByVal single_item As String, Optional ByVal save As Boolean = True)
        MyBase.New(FMain.Dictionary.Language, False)
        InitializeComponent()
        Me.Text = title
        mIndexText = index_text
        mDefaultIndexedName = default_name
        mIndexedIO = rx_text
        mSingleItem = single_item
        mSave = save
    End Sub

#End Region

#Region "Properties"

    Public Property Printer() As String
        Get
            Return mPrinter
        End Get
        Set(ByVal Value As String)
            mPrinter = Value
        End Set
    End Property 'Printer()

    Public Property Terminator() As String
        Get
            Return mTerm
        End Get
        Set(ByVal Value As String)
            mTerm = Value
        End Set
    End Property 'Terminator()

    Public Property SaveAndClose() As Boolean
        Get
            Return mSaveAndClose
        End Get
        Set(ByVal Value As Boolean)
            mSaveAndClose = Value
        End Set
    End Property

    Public Property RxDisplay() As Boolean
        Get
            Return mRxDisplay
        End Get
        Set(ByVal value As Boolean)
            mRxDisplay = value
        End Set
    End Property

#End Region

#Region "Rx functions"

    ''' <summary>
    ''' Prepares the dialog for the chosen mode and starts the timer, so the transfer runs only
    ''' after the form has been shown.
    ''' </summary>
    Private Sub FRxTxAll_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        colIndex.Text = mIndexText
        colName.Text = FMain.Dictionary.GetText("TXT_DB_NAME", DTXT_DB_NAME)
        colNotes.Text = FMain.Dictionary.GetText("TXT_DB_NOTES", DTXT_DB_NOTES)
        If (mRx) Then
            btnEdit.Text = FMain.Dictionary.GetText("TXT_PRN_EDITV", DTXT_PRN_EDITV)
            btnDelete.Text = FMain.Dictionary.GetText("TXT_PRN_DELETE", DTXT_PRN_DELETE)
            ' OK, Edit and Delete stay disabled until the tick's receive finishes and enables
            ' them.
            cmdOk.Enabled = False
            btnEdit.Enabled = False
            btnDelete.Enabled = False
            mWorking = True
            If (mSelected) Then
                lblState.Text = ""
            Else
                If (Not mRxIndexes Is Nothing AndAlso mRxIndexes.Count > 0) Then
                    lblState.Text = String.Format(mIndexedIO, mRxIndexes(0).ToString)
                Else
                    lblState.Text = String.Format(mIndexedIO, "1")
                End If
            End If
            lblState.Visible = True
            pgbProgress.Value = 0
            pgbProgress.Visible = True
            tmrRxAll.Enabled = True
        Else
            btnEdit.Visible = False
            btnDelete.Visible = False
            btnDelete.Enabled = False
            ' SortCollection returns False when there is nothing to send or the user declines the
            ' duplicate warning, so the dialog closes without transmitting.
            If (Not SortCollection()) Then
                Me.Close()
                Exit Sub
            End If
            lstItems.BeginUpdate()
            For Each pv As Object In mSortedCollection
                Dim num As Integer = CInt(pv.firstNumber)
                Dim name As String = pv.Name
                Dim notes As String = pv.notes
                Dim lv As ListViewItem
                Dim index As String = pv.firstnumber.ToString
                ' A negative number marks an item that covers several format numbers (its Numbers
                ' array in TxAll), so the index column shows its intervals text instead of a
                ' single number.
                If (pv.number < 0) Then
                    index = CStr(pv.intervals)
                End If
                If (mIndexText = "") Then
                    lv = lstItems.Items.Add("")
                Else
                    lv = lstItems.Items.Add(index)
                End If
                lv.SubItems.Add(name)
                lv.SubItems.Add(notes)
                lv.Tag = pv
            Next
            lstItems.EndUpdate()
            cmdOk.Visible = False
            mWorking = True
            ' Item(1) is the first element of the one-based Collection; SortCollection returned
            ' True only when Count > 0.
            lblState.Text = String.Format(mIndexedIO, mSortedCollection.Item(1).firstnumber)
            lblState.Visible = True
            pgbProgress.Value = 0
            pgbProgress.Visible = True
            tmrRxAll.Enabled = True
        End If
    End Sub

    ''' <summary>
    ''' Runs the transfer once the dialog shows: a receive fills the list and enables OK (saved
    ''' and closed at once with SaveAndClose), a transmit shows its result and closes.
    ''' </summary>
    Private Sub tmrRxAll_Tick(ByVal sender As Object, ByVal e As System.EventArgs) Handles tmrRxAll.Tick
        ' Disabled first so the handler runs once per dialog even though the transfer below blocks
        ' for a long time.
        tmrRxAll.Enabled = False
        If (mRx) Then
            ' The collection calls these back: OnProgress moves the bar, ChangeVector updates the
            ' label for the next number, and ReceivedVector appends a row.
            Dim onprog As PrintVector.OnProgressEventHandler = New PrintVector.OnProgressEventHandler(AddressOf OnProgress)
            Dim chgvec As PrintVectors.ChangeVectorEventHandler = New PrintVectors.ChangeVectorEventHandler(AddressOf ChangeVector)
            Dim rxvec As PrintVectors.ReceivedVectorEventHandler = New PrintVectors.ReceivedVectorEventHandler(AddressOf ReceivedVector)
            If (mSelected) Then
                mObjectCollection.ReceiveSelected(onprog, chgvec, rxvec)
            Else
                mObjectCollection.ReceiveAll(onprog, chgvec, rxvec, mPrinter, mRxIndexes, mRxDisplay)
            End If
            mWorking = False
            cmdOk.Enabled = True
            ' Edit and Delete are offered only when at least one row arrived; Delete mirrors Edit.
            btnEdit.Enabled = (lstItems.Items.Count > 0)
            btnDelete.Enabled = btnEdit.Enabled
            If (mSaveAndClose) Then
                ' PerformClick goes through OnAccepted exactly like a user click, so the received
                ' items are saved before the dialog closes.
                cmdOk.PerformClick()
            End If
        Else
            ' Runs synchronously on the UI thread; the DoEvents calls inside TxAll and OnProgress
            ' let the Cancel click reach OnAccepted meanwhile.
            Dim result As TXALL_RESULT = TxAll()
            mWorking = False
            Select Case result
                Case TXALL_RESULT.TXALL_RESULT_OK
                    If (mStopWorking) Then
                        MessageBox.Show(FMain.Dictionary.GetText("TXT_TXALL_STOPPED", DTXT_TXALL_STOPPED), Dallaza.Product.ProductName, MessageBoxButtons.OK, MessageBoxIcon.Warning)
                    Else
                        MessageBox.Show(FMain.Dictionary.GetText("TXT_TXALL_SUCCESSFULLY", DTXT_TXALL_SUCCESSFULLY), Dallaza.Product.ProductName, MessageBoxButtons.OK, MessageBoxIcon.Information)
                    End If
                    ' Only the formats of a scale with Motorola support are written in setup mode.
                    If (mPv.Scale.MotorolaSupport AndAlso MessageBox.Show(FMain.Dictionary.GetText("TXT_ASK_EXIT_SETUP", DTXT_ASK_EXIT_SETUP), Dallaza.Product.ProductName, MessageBoxButtons.YesNo, MessageBoxIcon.Question) = Windows.Forms.DialogResult.Yes) Then
                        ExitSetup()
                    End If
                Case TXALL_RESULT.TXALL_RESULT_NO_FORMAT
                    MessageBox.Show(String.Format(FMain.Dictionary.GetText("TXT_PRN_NO_FORMAT", DTXT_PRN_NO_FORMAT), mLastTxFormat), Dallaza.Product.ProductName, MessageBoxButtons.OK, MessageBoxIcon.Error)
                Case TXALL_RESULT.TXALL_RESULT_NOT_ALLOWED
                    MessageBox.Show(FMain.Dictionary.GetText("TXT_PRN_EXC_3", DTXT_PRN_EXC_3), Dallaza.Product.ProductName, MessageBoxButtons.OK, MessageBoxIcon.Error)
                Case TXALL_RESULT.TXALL_RESULT_ERROR
                    MessageBox.Show(FMain.Dictionary.GetText("TXT_TXALL_ERROR", DTXT_TXALL_ERROR), Dallaza.Product.ProductName, MessageBoxButtons.OK, MessageBoxIcon.Error)
            End Select
            ' The dialog closes whatever the result; rows that were not sent are discarded with
            ' it.
            Me.Close()
        End If
    End Sub

    ''' <summary>
    ''' Blocks in ShowDialog until the dialog closes; the caller reads the outcome from the
    ''' collection, since nothing is returned.
    ''' </summary>
    Public Sub ReceiveAll(ByVal objcollection As Object, ByVal rx_indexes As List(Of Integer))
        mObjectCollection = objcollection
        mRx = True
        mSelected = False
        mRxIndexes = rx_indexes
        ShowDialog()
    End Sub 'ReceiveAll

    ''' <summary>
    ''' Returns True only when the dialog was closed through OK, after SaveReceived has run when
    ''' saving is enabled.
    ''' </summary>
    Public Function ReceiveSelected(ByVal objcollection As Object) As Boolean
        mObjectCollection = objcollection
        mRx = True
        mSelected = True
        ShowDialog()
        Return mPressedOk
    End Function 'ReceiveSelected

    ''' <summary>
    ''' Sends the leave-setup sequence: a clear command, then a version query, and a fixed command
    ''' is written only when characters 9 to 11 of the reply match a fixed code. CommunicationFlag
    ''' is held True for the whole exchange, and the port is closed again only if it was closed
    ''' beforehand.
    ''' </summary>
    Private Sub ExitSetup()
        MMain.CommunicationFlag = True
        Dim sp As ScanPort = New ScanPort
        If (sp.Verify_Port(True, False)) Then
            Dim p As Dallaza.Communication.SerialPort = sp.FoundSerialPort
            Dim was_open As Boolean = p.IsOpen
            If (Not (was_open)) Then
                p.Open()
            End If
            If (p.IsOpen) Then
                Dim ccc As CommCommandClear = New CommCommandClear(p)
                ccc.Start()
                ' Each command runs on its own and is polled every 100 ms until Done; the UI
                ' thread is blocked while it waits.
                Do Until (ccc.Done)
                    Threading.Thread.Sleep(100)
                Loop
                If (ccc.LastException.Number <> 0) Then
                    MessageBox.Show(FMain.Dictionary.GetText("TXT_EXIT_ERROR", DTXT_EXIT_ERROR), Dallaza.Product.ProductName, MessageBoxButtons.OK, MessageBoxIcon.Error)
                Else
                    Dim ccv As CommCommandVer = New CommCommandVer(p)
                    ccv.Start()
                    Do Until ccv.Done
                        Threading.Thread.Sleep(100)
                    Loop
                    If (ccv.LastException.Number = 0) Then
                        Dim ver As String = ccv.Response
                        ' The length test guarantees Substring(8, 3) exists; a reply of exactly 11
                        ' characters gives indexes 8 to 10.
                        If ver.Length >= 11 AndAlso ver.Substring(8, 3).ToUpper(Globalization.CultureInfo.InvariantCulture) = "EGT" Then
                            Dim msg As String = "KEYP0E" & vbCrLf
                            p.Write(msg)
                        End If
                    End If
                End If
            End If
            If (Not (was_open)) Then
                p.Close()
            End If
        End If
        MMain.CommunicationFlag = False
    End Sub 'ExitSetup

    ''' <summary>
    ''' Msg carries a percentage as text; Val reads its leading number, so "42%" gives 42 and "abc"
    ''' gives 0, and the result is clamped to 0..100, so "150" shows 100.
    ''' </summary>
    Private Sub OnProgress(ByVal Msg As String)
        pgbProgress.Maximum = 100
        Dim pos As Integer
        Try
            pos = Val(Msg)
        Catch exc As Exception
            pos = 0
        End Try
        If (pos < 0) Then
            pos = 0
        ElseIf (pos > 100) Then
            pos = 100
        End If
        pgbProgress.Value = pos
        pgbProgress.Refresh()
        ' Lets the form repaint and process a Cancel click while the caller is still inside its
        ' transfer loop.
        Windows.Forms.Application.DoEvents()
    End Sub 'OnProgress()

    ''' <summary>
    ''' Called when the collection moves to the next format number; it resets the bar for that
    ''' number.
    ''' </summary>
    Private Sub ChangeVector(ByVal vectorno As Integer)
        lblState.Text = String.Format(mIndexedIO, vectorno.ToString)
        pgbProgress.Value = 0
    End Sub 'ChangeVector()

    ''' <summary>
    ''' Appends one row per received vector. In selected mode the name comes from the collection
    ''' item at mRxIndex. Otherwise it is built from the scale: number 7 with description "Label"
    ''' gives "007 (Label)", no description gives "007", and a description starting with "display"
    ''' on a scale that has display formats gives "Display".
    ''' </summary>
    Private Sub ReceivedVector(ByVal vectorno As Integer, ByVal sc As Scale)
        pgbProgress.Value = 100
        lstItems.BeginUpdate()
        Dim lvi As ListViewItem
        If (mIndexText <> "") Then
            lvi = lstItems.Items.Add(vectorno.ToString)
        Else
            lvi = lstItems.Items.Add("")
        End If
        Dim name As String
        If (mSelected) Then
            Dim p As Object = mObjectCollection.Item(mRxIndex)
            name = p.Name
        Else
            Dim description As String = sc.GetPrintFormatDescription(vectorno)
            If (description <> "") Then
                If (Not sc.DisplayFormat Is Nothing AndAlso sc.DisplayFormat.Count > 0 AndAlso description.ToLower(Globalization.CultureInfo.InvariantCulture).StartsWith("display")) Then
                    name = "Display"
                Else
                    name = Format(vectorno, "000") & " (" & description & ")"
                End If
            Else
                name = Format(vectorno, "000")
            End If
        End If
        lvi.SubItems.Add(name)
        lvi.SubItems.Add("")
        lstItems.EndUpdate()
        ' Auto-scroll: rows that fit = (client height - row height) \ row height, e.g. (200 - 20)
        ' \ 20 = 9; beyond that the top row advances by one so the newest row stays in view.
        Dim rc As Rectangle = lstItems.GetItemRect(0)
        Dim item_height As Integer = rc.Height
        rc = lstItems.ClientRectangle
        Dim num_items As Integer = (rc.Height - item_height) \ item_height
        If (lstItems.Items.Count > num_items) Then
            lstItems.TopItem = lstItems.Items(lstItems.TopItem.Index + 1)
        End If
        mRxIndex += 1
    End Sub

    ''' <summary>
    ''' OK in receive mode saves the received items before accepting; any other sender counts as
    ''' cancel.
    ''' </summary>
    Protected Overrides Sub OnAccepted(ByVal sender As Object, ByVal e As Dallaza.FormSimpleDialog.SimpleDialogEventArgs)
        If (sender Is cmdOk) Then
            If (mRx) Then
                cmdOk.Enabled = False
                Windows.Forms.Application.DoEvents()
                If (mSave) Then
                    If (mSelected) Then
                        pgbProgress.Value = 0
                        pgbProgress.Visible = True
                        mObjectCollection.SaveReceived(New PrintVectors.OnProgressEventHandler(AddressOf OnProgress))
                        pgbProgress.Value = 100
                        ' Holds the full bar on screen for half a second before the dialog closes.
                        Threading.Thread.Sleep(500)
                    Else
                        ' ReceivedItem is one-based and row i - 1 belongs to item i, since
                        ' DeleteItems removes both in step; the loop ends at the first index that
                        ' returns Nothing.
                        Dim i As Integer = 1
                        Dim t As Object
                        Do
                            t = mObjectCollection.ReceivedItem(i)
                            If (Not t Is Nothing) Then
                                ' A blank index cell keeps the item's received Number; otherwise
                                ' the edited cell text replaces it.
                                If (lstItems.Items(i - 1).SubItems(0).Text <> "") Then
                                    t.Number = CInt(lstItems.Items(i - 1).SubItems(0).Text)
                                End If
                                t.name = lstItems.Items(i - 1).SubItems(1).Text
                                t.notes = lstItems.Items(i - 1).SubItems(2).Text
                                ' Every saved item takes the dialog's Printer and Terminator
                                ' values.
                                t.printer = mPrinter
                                t.Term = mTerm
                            End If
                            i += 1
                        Loop While (Not t Is Nothing)
                        pgbProgress.Value = 0
                        pgbProgress.Visible = True
                        mObjectCollection.AddReceived(New PrintVectors.OnProgressEventHandler(AddressOf OnProgress))
                        pgbProgress.Value = 100
                        Threading.Thread.Sleep(500)
                    End If
                End If
            End If
            mPressedOk = True
        Else
            ' While a transfer runs, Cancel only asks it to stop and keeps the dialog open; the
            ' tick closes it once TxAll returns.
            If (mWorking) Then
                RaiseEvent StopWorking()
                e.Cancel = True
            End If
            mPressedOk = False
        End If

    End Sub

#End Region

#Region "Tx functions"

    Private Sub lstItems_DoubleClick(ByVal sender As Object, ByVal e As System.EventArgs) Handles lstItems.DoubleClick
        EditItem()
    End Sub

    ''' <summary>
    ''' Blocks in ShowDialog; Load sorts and lists the items and the timer tick transmits them.
    ''' </summary>
    Public Sub TransmitAll(ByVal objcollection As Object)
        mObjectCollection = objcollection
        mRx = False
        ShowDialog()
    End Sub 'TransmitAll

    ''' <summary>
    ''' Writes list rows from the top, each to one or more format numbers, removing a row only after
    ''' all its numbers were written, so a failure or Cancel leaves the unsent rows in the list.
    ''' Write failures map LastException.Number 2 to NO_FORMAT, 3 to NOT_ALLOWED and others to
    ''' ERROR; a failure without an exception gives TXALL_NO_MESSAGE. A port that cannot be found
    ''' gives ERROR.
    ''' </summary>
    Private Function TxAll() As TXALL_RESULT
        Dim result As TXALL_RESULT = TXALL_RESULT.TXALL_RESULT_OK
        Dim sp As ScanPort = New ScanPort
        MMain.CommunicationFlag = True
        If (sp.Verify_Port(True, False)) Then
            AddHandler StopWorking, AddressOf StopTx
            mStopWorking = False
            Dim p As Dallaza.Communication.SerialPort = sp.FoundSerialPort
            Dim copies As Boolean = True
            ' Baud rate before any write; it is passed to each Write and restored afterwards if a
            ' write changed it.
            Dim old_baud As Integer = sp.FoundSerialPort.Port232.BaudRate
            Dim ex As Boolean
            Dim nums() As Integer = Nothing
            Dim vectorno As Integer
            Do While (lstItems.Items.Count > 0 AndAlso Not (mStopWorking))
                mPv = CType(lstItems.Items(0).Tag, PrintVector)
                ' A negative Number means the item lists its targets in Numbers, e.g. {3, 4, 5}
                ' gives three writes of the same item.
                If (mPv.Number < 0) Then
                    nums = mPv.Numbers
                Else
                    ReDim nums(0)
                    nums(0) = mPv.Number
                End If
                For Each vectorno In nums
                    lblState.Text = String.Format(mIndexedIO, vectorno)
                    pgbProgress.Value = 0
                    Windows.Forms.Application.DoEvents()
                    Threading.Thread.Sleep(100)
                    Dim onprog As PrintVector.OnProgressEventHandler = New PrintVector.OnProgressEventHandler(AddressOf OnProgress)
                    ' The progress handler is attached only for the duration of this one Write.
                    AddHandler mPv.OnProgress, onprog
                    mLastTxFormat = vectorno
                    Dim written As Boolean = mPv.Write(p, vectorno, copies, False, ex, old_baud)
                    RemoveHandler mPv.OnProgress, onprog
                    If (Not (written)) Then
                        If (ex) Then
                            If (mPv.LastException.Number = 2) Then
                                result = TXALL_RESULT.TXALL_RESULT_NO_FORMAT
                            ElseIf (mPv.LastException.Number = 3) Then
                                result = TXALL_RESULT.TXALL_RESULT_NOT_ALLOWED
                            Else
                                result = TXALL_RESULT.TXALL_RESULT_ERROR
                            End If
                        Else
                            result = TXALL_RESULT.TXALL_NO_MESSAGE
                        End If
                        ' Leaves the outer loop at once, so the failing row stays in the list and
                        ' later rows are not attempted.
                        Exit Do
                    End If
                    pgbProgress.Value = 100
                    Windows.Forms.Application.DoEvents()
                    Threading.Thread.Sleep(100)
                Next
                lstItems.Items(0).Remove()
                ' Only the first row is written with copies = True.
                copies = False
            Loop
            If (p.Port232.BaudRate <> old_baud) Then
                p.SetBaudRate(old_baud)
            End If
        Else
            result = TXALL_RESULT.TXALL_RESULT_ERROR
        End If
        If (Not (sp.WasOpen)) Then
            sp.FoundSerialPort.Close()
        End If
        MMain.CommunicationFlag = False
        Return result
    End Function 'TxAll()

    ''' <summary>
    ''' Stops the item being written, or the whole collection when no item has started yet; the flag
    ''' then ends the TxAll loop before the next row.
    ''' </summary>
    Private Sub StopTx()
        If (Not mPv Is Nothing) Then
            mPv.StopWorking()
        Else
            If (Not mObjectCollection Is Nothing AndAlso TypeOf (mObjectCollection) Is PrintVectors) Then
                CType(mObjectCollection, PrintVectors).StopWorking()
            End If
        End If
        mStopWorking = True
    End Sub

#End Region

#Region "Controls functions"

    ''' <summary>
    ''' Insertion sort by firstnumber into mSortedCollection; an item equal to an earlier one is
    ''' placed before it. It then counts every format number, warns about repeats and returns False
    ''' on No or when nothing was collected.
    ''' </summary>
    Private Function SortCollection() As Boolean
        Dim result As Boolean
        mSortedCollection = New Collection
        If (Not mObjectCollection Is Nothing) Then
            For Each pv As Object In mObjectCollection
                ' Items larger than the current last one are appended directly, so already sorted
                ' input never scans the collection.
                If (mSortedCollection.Count = 0 OrElse pv.firstnumber > mSortedCollection.Item(mSortedCollection.Count).firstnumber) Then
                    mSortedCollection.Add(pv)
                Else
                    Dim i As Integer = 1
                    Dim inserted As Boolean = False
                    While (i <= mSortedCollection.Count AndAlso Not (inserted))
                        If (pv.firstnumber < mSortedCollection.Item(i).firstnumber) Then
                            mSortedCollection.Add(pv, , i)
                            inserted = True
                        ElseIf (pv.firstnumber = mSortedCollection.Item(i).firstnumber) Then
                            mSortedCollection.Add(pv, , i)
                            inserted = True
                        End If
                        i += 1
                    End While
                    If (Not (inserted)) Then
                        mSortedCollection.Add(pv)
                    End If
                End If
            Next
        End If
        If (mSortedCollection.Count > 0) Then
            ' find for duplicated numbers
            Dim nums() As Integer = Nothing
            Dim pv As Object
            For Each pv In mSortedCollection
                ' A positive number counts once; otherwise each entry of numbers is counted.
                If (pv.number > 0) Then
                    Dim num As Integer = pv.number
                    InsertNum(num, nums)
                Else
                    Dim num As Integer
                    For Each num In pv.numbers
                        InsertNum(num, nums)
                    Next
                End If
            Next
            ' find for duplicated
            If Not (nums Is Nothing OrElse nums.Length = 0) Then
                Dim dupnums() As Integer = Nothing
                Dim count As Integer = 0
                ' nums(k) is how many items target number k, e.g. numbers 3, 5, 3 give nums =
                ' {0,0,0,2,0,1} and dupnums = {3}; index 0 is never reported.
                For i As Integer = 1 To nums.Length - 1
                    If nums(i) > 1 Then
                        ReDim Preserve dupnums(count)
                        dupnums(count) = i
                        count += 1
                    End If
                Next
                ' warn about duplicated formats
                If (Not dupnums Is Nothing AndAlso dupnums.Length > 0) Then
                    Dim msg As String = FMain.Dictionary.GetText("TXT_TXALL_DUPLICATED_VECTORS", DTXT_TXALL_DUPLICATED_VECTORS)
                    Dim ss As String = ""
                    For i As Integer = 0 To dupnums.Length - 1
                        ss &= dupnums(i).ToString
                        If i < dupnums.Length - 1 Then
                            ss &= ", "
                        End If
                    Next
                    If (MessageBox.Show(String.Format(msg, ss), Dallaza.Product.ProductName, MessageBoxButtons.YesNo, MessageBoxIcon.Question) = Windows.Forms.DialogResult.No) Then
                        result = False
                        Return result
                    End If
                End If
            End If
        End If
        result = (mSortedCollection.Count > 0)
        Return result
    End Function 'SortCollection()

    ''' <summary>
    ''' Keeps a count per number in an array indexed by the number itself, growing it with ReDim
    ''' Preserve up to num when needed.
    ''' </summary>
    Private Sub InsertNum(ByVal num As Integer, ByRef numbers() As Integer)
        If (numbers Is Nothing OrElse num > UBound(numbers)) Then
            ReDim Preserve numbers(num)
            numbers(num) = 1
        Else
            numbers(num) += 1
        End If
    End Sub

    Private Sub btnEdit_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnEdit.Click
        EditItem()
    End Sub

    ''' <summary>
    ''' Edits the first selected row through FItem and writes the accepted values back to the row
    ''' only; in receive-all mode OnAccepted later copies them into the items.
    ''' </summary>
    Private Sub EditItem()
        If (lstItems.SelectedItems.Count > 0) Then
            Dim fdr As FItem
            Dim i As Integer = 0
            Dim has_index As Boolean = (lstItems.SelectedItems(0).Text <> "")
            If (has_index) Then
                ' The index cell is converted only when it is not blank; has_index also tells
                ' FItem whether to show the index.
                i = CInt(lstItems.SelectedItems(0).Text)
            End If
            Dim name As String = lstItems.SelectedItems(0).SubItems(1).Text
            Dim notes As String = lstItems.SelectedItems(0).SubItems(2).Text
            fdr = New FItem(mSingleItem, colIndex.Text, colName.Text, colNotes.Text, i, name, notes, has_index)
            If (fdr.Execute()) Then
                i = fdr.Index
                name = fdr.NameValue
                notes = fdr.Notes
                If (has_index) Then
                    lstItems.SelectedItems(0).Text = i.ToString
                End If
                lstItems.SelectedItems(0).SubItems(1).Text = name
                lstItems.SelectedItems(0).SubItems(2).Text = notes
            End If
        End If
    End Sub

    ''' <summary>
    ''' After confirmation, removes each selected row and its collection item together; RemoveItem
    ''' takes a one-based position, hence i + 1, and SelectedItems(0) is re-read because each
    ''' removal shrinks the selection.
    ''' </summary>
    Private Sub DeleteItems()
        If (lstItems.SelectedItems.Count > 0) Then
            If (MessageBox.Show(FMain.Dictionary.GetText("TXT_ASK_DELETE_ITEMS", DTXT_ASK_DELETE_ITEMS), Dallaza.Product.ProductName, MessageBoxButtons.YesNo, MessageBoxIcon.Question) = Windows.Forms.DialogResult.Yes) Then
                While (lstItems.SelectedItems.Count > 0)
                    Dim lvi As ListViewItem = lstItems.SelectedItems(0)
                    Dim i As Integer = lvi.Index
                    mObjectCollection.RemoveItem(i + 1)
                    lvi.Remove()
                End While
                ' With no rows left, Edit and Delete are disabled, which also turns off the Delete
                ' key.
                If (lstItems.Items.Count = 0) Then
                    btnEdit.Enabled = False
                    btnDelete.Enabled = False
                End If
            End If
        End If
    End Sub

    Private Sub btnDelete_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnDelete.Click
        DeleteItems()
    End Sub

    Private Sub lstItems_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles lstItems.KeyDown
        ' The Delete key follows the button state, so it works only after a receive that produced
        ' rows.
        If (e.KeyCode = Keys.Delete AndAlso btnDelete.Enabled) Then
            DeleteItems()
        End If
    End Sub

#End Region

End Class
