' Keeps a scale's print formats (or display formats, via a subclass) as PrintVector items: it
' loads them from the VECTORS table, adds and deletes them, and builds their tree node, list item
' and context menu. Receiving from the device has two phases. ReceiveAll or ReceiveSelected reads
' formats over the serial port into the mReceivedFormats staging collection, raising ChangeVector
' and ReceivedVector as each format starts and arrives. AddReceived or SaveReceived then writes
' the staged formats to the database. Bulk transfers are handed to an FRxTxAll form whose
' StopWorking event is hooked here, so the user can interrupt a read in progress.
' MMain.communicationflag stays True for the whole of each reception.
Imports System.Globalization
Imports System.Threading
Imports System.Text.RegularExpressions


''' <summary>
''' The base collection's InnerList holds the PrintVector items, and the DeleteItem/Node/Menu
''' overrides fit this class into the tree UI.
''' </summary>
Public Class PrintVectors
    Inherits BaseCollection
    '-----------------------------------------------------------------------------
    Protected m_Scale As Scale
    ''' <summary>
    ''' VB Collection used to stage formats between a receive call and AddReceived/SaveReceived;
    ''' being a VB Collection it is 1-based, so ReceivedItem and RemoveItem accept 1..Count.
    ''' </summary>
    Protected mReceivedFormats As Collection
    ''' <summary>
    ''' The vector currently being read, kept so StopWorking can interrupt its Read.
    ''' </summary>
    Private mPv As PrintVector
    ''' <summary>
    ''' Set by StopWorking and polled once per loop pass in ReceiveAll and ReceiveSelected; both
    ''' reset it to False on entry.
    ''' </summary>
    Private mStopWorking As Boolean

    ''' <summary>
    ''' Raised with the format number just before each read attempt, through the handler passed to
    ''' ReceiveAll/ReceiveSelected.
    ''' </summary>
    Public Event ChangeVector(ByVal vectorno As Integer)
    ''' <summary>
    ''' Raised after a successful read with the number read and the owning scale.
    ''' </summary>
    Public Event ReceivedVector(ByVal vectorno As Integer, ByVal sc As Scale)
    ''' <summary>
    ''' Raised by AddReceived and SaveReceived with a percentage text such as "33%".
    ''' </summary>
    Public Event OnProgress(ByVal Msg As String)

    ''' <summary>
    ''' Each DTXT_ constant is the fallback text passed to FMain.Dictionary.GetText together with
    ''' its lookup key.
    ''' </summary>
    Private Const DTXT_DB_NAME As String = "Name"
    Private Const DTXT_DB_NOTES As String = "Notes"
    Private Const DTXT_PRN_FORMAT As String = "PRINT FORMAT"
    Private Const DTXT_PRN_FORMATS As String = "PRINT FORMATS"
    Private Const DTXT_PRN_NEW As String = "New print format"
    Private Const DTXT_PRN_RXALL As String = "Receive all print formats"
    Private Const DTXT_PRN_TXALL As String = "Transmit all print formats"
    Private Const DTXT_PRN_RXALL_DEFINED As String = "Receive print formats with function"
    Private Const DTXT_PRN_CHANGE_ALL As String = "Change print formats settings"
    Private Const DTXT_PRN_FORMAT_INDEX As String = "Print format"
    Private Const DTXT_RECEIVING_FORMAT As String = "Receiving print format {0}..."
    Private Const DTXT_PRINTFORMAT_NO As String = "PRINT FORMAT {0}"
    Private Const DTXT_PRINTER_SELECTION As String = "Printer selection"
    Private Const DTXT_SELECT_PRINTER As String = "Select which of the following printers|associate to the received print formats."
    Private Const DTXT_PRN_NONE As String = "Not in list"
    Private Const DTXT_TRANSMITTING_FORMAT As String = "Transmitting print format {0}..."
    Private Const DTXT_NO_PRN_FORMAT_END As String = "No print format terminator found in the format {0}." & vbCrLf & "Continue receiving the remaining formats?"
    Private Const DTXT_RX_ERROR As String = "Reception error"
    Private Const DTXT_PRN_NO_FORMAT As String = "The format number {0} doesn't exist!"
    Private Const DTXT_ASK_CHANGE_PRNTERM As String = "Replace in the format {0} '{1}' with '{2}'?"
    Private Const DTXT_YES As String = "Yes"
    Private Const DTXT_YES_ALL As String = "Yes to all"
    Private Const DTXT_NO As String = "No"
    Private Const DTXT_NO_ALL As String = "No to all"
    Private Const DTXT_DISPLAYFORMATS As String = "DISPLAY FORMATs"
    Private Const DTXT_DISPLAYFORMAT_INDEX As String = "Display format"
    Private Const DTXT_DISPLAYFORMAT_NO As String = "DISPLAY FORMAT {0}"
    Private Const DTXT_TRANSMITTING_DISPLAYFORMAT_NO As String = "Transmitting display format {0}..."
    Private Const DTXT_RECEIVING_DISPLAYFORMAT_NO As String = "Receiving display format {0}..."
    Private Const DTXT_DISPLAY_FORMAT_INDEX As String = "Display format"
#Region " Exposed Properties "
    '-----------------------------------------------------------------------------
    Default Public Property Item(ByVal Index As Integer) As PrintVector
        Get
            ' Plain cast of the positional entry, so a non-PrintVector entry would fail the CType.
            Return CType(InnerList(Index), PrintVector)
        End Get
        Set(ByVal Value As PrintVector)
            InnerList(Index) = Value
        End Set
    End Property
    '-----------------------------------------------------------------------------
    Public Function SeekItem(ByVal IDToSeek As Integer) As PrintVector
        ' Linear search by database ID; returns Nothing when no item matches, for example for ID
        ' 0.
        For Each item As PrintVector In InnerList
            If item.ID = IDToSeek Then
                Return item
            End If
        Next
        Return Nothing
    End Function

#End Region
#Region " Exposed Methods "
    '-----------------------------------------------------------------------------
    Public Sub Add(ByVal Name As String, ByVal Notes As String, ByVal Number As Integer, ByVal Scale As Scale, ByVal prn As String, Optional ByVal ID As Integer = 0, Optional ByVal intervals As String = "", _
                           Optional ByVal term As String = "", Optional ByVal options As String = "", Optional ByVal raw As Boolean = False, Optional ByVal datasize As Integer = 0, Optional ByVal data As String = "")
        ' Builds a vector from stored column values; the constructor calls this with the record's
        ' ID, so no save happens for loaded rows.
        Dim Value As PrintVector = New PrintVector
        Value.Name = Name
        Value.Scale = Scale
        Value.Notes = Notes
        Value.Number = Number
        Value.ID = ID
        Value.Printer = prn
        Value.Term = term
        Value.Options = options
        Value.Raw = raw
        Value.DataSize = datasize
        Value.Data = data
        ' A valid intervals string replaces the single number: CheckNumFormats fills Numbers, and
        ' Number becomes -1, which ReceiveSelected later reads as "use Numbers(0)".
        If intervals <> "" Then
            If PrintVector.CheckNumFormats(intervals, Value.Numbers) Then
                Value.Intervals = intervals
                Value.Number = -1
            End If
        End If
        ' With no separate data size, the RtfData setter is re-run on its own value while
        ' DisableMainOnSave is forced False, and the caller's flag is restored afterwards.
        If datasize = 0 Then
            If Value.PrintRows.Count > 0 Then
                Dim disablemain As Boolean = Value.DisableMainOnSave
                Value.DisableMainOnSave = False
                Value.RtfData = Value.RtfData
                Value.DisableMainOnSave = disablemain
            End If
        End If
        ' ID 0 marks a vector not yet in the database, so it is saved before it joins the list.
        If ID = 0 Then
            Value.Save(Nothing, True, True)
        End If
        InnerList.Add(Value)
        Value = Nothing

    End Sub
    '-----------------------------------------------------------------------------
    Public Sub Add(ByVal Value As PrintVector)
        ' Same rule as the other overload: only an unsaved vector (ID 0) is persisted before
        ' insertion.
        If Value.ID = 0 Then
            Value.Save(Nothing, True, True)
        End If
        InnerList.Add(Value)
    End Sub
    '-----------------------------------------------------------------------------
    Public Overrides Sub CompileColumnHeader(ByVal LV As ListView)
        ' Two columns, name 150 px and notes 300 px, each titled through the dictionary.
        LV.Columns.Clear()
        LV.Columns.Add(FMain.Dictionary.GetText("TXT_DB_NAME", DTXT_DB_NAME), 150, HorizontalAlignment.Left)
        LV.Columns.Add(FMain.Dictionary.GetText("TXT_DB_NOTES", DTXT_DB_NOTES), 300, HorizontalAlignment.Left)
    End Sub
    '-----------------------------------------------------------------------------
    Public Overrides ReadOnly Property ListItem(Optional ByVal objroot As Object = Nothing) As ListViewItem
        Get
            ' The list entry tags the whole collection, so selecting it yields this object rather
            ' than a single format.
            Dim item As ListViewItem = New ListViewItem
            item.Text = FMain.Dictionary.GetText("TXT_PRN_FORMAT", DTXT_PRN_FORMAT)
            item.ImageIndex = 5
            item.Tag = Me
            Return item
        End Get
    End Property

    '-----------------------------------------------------------------------------
    Public Overrides ReadOnly Property Menu(Optional ByVal multi As Boolean = False) As ContextMenu
        Get
            ' Menu entries depend on state: "new" and "receive all" are always present, and the
            ' other entries are added only when their preconditions hold.
            Dim mnu As ContextMenu = New ContextMenu
            mnu.MenuItems.Add(FMain.Dictionary.GetText("TXT_PRN_NEW", DTXT_PRN_NEW), AddressOf Me.m_MenuNew_Click)
            mnu.MenuItems.Add(FMain.Dictionary.GetText("TXT_PRN_RXALL", DTXT_PRN_RXALL), AddressOf Me.m_MenuReceiveAll_Click)
            ' Receiving only the defined formats needs the scale's PrintFormats list to be
            ' non-empty, because the click handler reads its indexes.
            If Not m_Scale Is Nothing AndAlso Not m_Scale.PrintFormats Is Nothing AndAlso m_Scale.PrintFormats.Count > 0 Then
                mnu.MenuItems.Add(FMain.Dictionary.GetText("TXT_PRN_RXALL_DEFINED", DTXT_PRN_RXALL_DEFINED), AddressOf Me.m_MenuReceiveAllDefined_Click)
            End If
            ' Transmit-all and change-all both read InnerList.Item(0), so they are offered only
            ' when at least one format exists.
            If InnerList.Count > 0 Then
                mnu.MenuItems.Add(FMain.Dictionary.GetText("TXT_PRN_TXALL", DTXT_PRN_TXALL), AddressOf Me.m_MenuTransmitAll_Click)
                mnu.MenuItems.Add(FMain.Dictionary.GetText("TXT_PRN_CHANGE_ALL", DTXT_PRN_CHANGE_ALL), AddressOf Me.m_MenuChangeSelected_Click)
            End If
            Return mnu
        End Get
    End Property
    '-----------------------------------------------------------------------------
    Private Sub m_MenuNew_Click(ByVal sender As Object, ByVal e As EventArgs)
        NewItem()
    End Sub
    '-----------------------------------------------------------------------------
    Public Sub ReceiveAllFormats(Optional ByVal save_and_close As Boolean = False)
        FReceiveAll(save_and_close)
    End Sub
    '-----------------------------------------------------------------------------
    Private Sub m_MenuReceiveAll_Click(ByVal sender As Object, ByVal e As EventArgs)
        ReceiveAllFormats()
    End Sub
    Private Sub m_MenuReceiveAllDefined_Click(ByVal sender As Object, ByVal e As EventArgs)
        ' Collects the Index of every format defined on the scale; ReceiveAll then reads exactly
        ' these numbers in this order.
        Dim indexes As New List(Of Integer)
        For i As Integer = 0 To m_Scale.PrintFormats.Count - 1
            indexes.Add(m_Scale.PrintFormats(i).Index)
        Next
        ' save_and_close is left at its default, and the index list restricts reception.
        FReceiveAll(, indexes)
    End Sub
    '-----------------------------------------------------------------------------
    Public Sub TransmitAll()
        Dim f As FRxTxAll
        ' The first item's type decides whether display or print format captions are used, which
        ' is why TransmitAll needs a non-empty list.
        If TypeOf InnerList.Item(0) Is DisplayFormat Then
            f = New FRxTxAll(FMain.Dictionary.GetText("TXT_DISPLAYFORMATS", DTXT_DISPLAYFORMATS), FMain.Dictionary.GetText("TXT_DISPLAYFORMAT_INDEX", DTXT_DISPLAYFORMAT_INDEX), FMain.Dictionary.GetText("DTXT_DISPLAYFORMAT_NO", DTXT_DISPLAYFORMAT_NO), _
                                  FMain.Dictionary.GetText("TXT_TRANSMITTING_DISPLAYFORMAT", DTXT_TRANSMITTING_DISPLAYFORMAT_NO), FMain.Dictionary.GetText("TXT_DISPLAY_FORMAT_INDEX", DTXT_DISPLAY_FORMAT_INDEX), True)
        Else
            f = New FRxTxAll(FMain.Dictionary.GetText("TXT_PRN_FORMATS", DTXT_PRN_FORMATS), FMain.Dictionary.GetText("TXT_PRN_FORMAT_INDEX", DTXT_PRN_FORMAT_INDEX), FMain.Dictionary.GetText("DTXT_PRINTFORMAT_NO", DTXT_PRINTFORMAT_NO), _
                                  FMain.Dictionary.GetText("TXT_TRANSMITTING_FORMAT", DTXT_TRANSMITTING_FORMAT), FMain.Dictionary.GetText("TXT_PRN_FORMAT_INDEX", DTXT_PRN_FORMAT_INDEX), True)
        End If
        ' The form's stop request is routed to StopWorkingTx rather than to StopWorking.
        Dim sw As New FRxTxAll.StopWorkingEventHandler(AddressOf StopWorkingTx)
        AddHandler f.StopWorking, sw
        f.TransmitAll(InnerList)
    End Sub
    '-----------------------------------------------------------------------------
    Private Sub m_MenuTransmitAll_Click(ByVal sender As Object, ByVal e As EventArgs)
        TransmitAll()
    End Sub
    '-----------------------------------------------------------------------------
    Private Sub m_MenuChangeSelected_Click(ByVal sender As Object, ByVal e As EventArgs)
        ' The first format is cloned as a template, so cancelling the dialog leaves every stored
        ' format untouched.
        Dim pv As PrintVector = CType(InnerList.Item(0), PrintVector).Clone
        Dim pf As FVectorParams = New FVectorParams(pv)
        ' When the dialog is confirmed, the template's Printer, Term and Raw are copied onto every
        ' format, and each one is re-saved.
        If pf.Execute Then
            pv = pf.PrintFormat
            ' The main form is disabled while the loop runs, including the period when replacement
            ' prompts are shown, and is enabled again afterwards.
            MMain.nFMain.Enabled = False
            Dim mChangeAll As Boolean = False
            Dim mDontChangeAll As Boolean = False
            For Each p As PrintVector In InnerList
                p.Printer = pv.Printer
                ' A replacement prompt appears only when a format's terminator differs from the
                ' new one and its current terminator is not "NONE" (compared in invariant upper
                ' case).
                If p.Term <> pv.Term AndAlso p.Term.ToUpper(CultureInfo.InvariantCulture) <> "NONE" Then
                    If Not mDontChangeAll Then
                        Dim b As Boolean = False
                        If mChangeAll Then
                            b = True
                        Else
                            Dim MyAsk As FAsk = New FAsk(String.Format(FMain.Dictionary.GetText("TXT_ASK_CHANGE_PRNTERM", DTXT_ASK_CHANGE_PRNTERM), p.Number.ToString, p.Term, pv.Term), FMain.Dictionary.GetText("TXT_YES", DTXT_YES), FMain.Dictionary.GetText("TXT_YES_ALL", DTXT_YES_ALL), FMain.Dictionary.GetText("TXT_NO", DTXT_NO), FMain.Dictionary.GetText("TXT_NO_ALL", DTXT_NO_ALL))
                            MyAsk.ShowDialog()
                            ' Clicked follows the order in which the four captions are passed: 4
                            ' stops all further replacements, 3 skips only this format, and 2
                            ' replaces here and in every later format without asking. Any other
                            ' value replaces in this format only.
                            If MyAsk.Clicked = 4 Then
                                mDontChangeAll = True
                            ElseIf MyAsk.Clicked = 3 Then

                            Else
                                If MyAsk.Clicked = 2 Then
                                    mChangeAll = True
                                End If
                                b = True
                            End If
                        End If
                        If b Then
                            p.ReplaceTerm(pv.Term)
                        End If
                    End If
                End If
                ' The Term property is overwritten whether or not ReplaceTerm ran, so "No" skips
                ' only the ReplaceTerm call.
                p.Term = pv.Term
                p.Raw = pv.Raw
                ' A fresh Printer object is built from the possibly changed printer name before
                ' the save.
                p.PrinterObj = New Printer(p.Printer)
                p.Save(Nothing, False, True)
            Next
            MMain.nFMain.Enabled = True
        End If

    End Sub
    '-----------------------------------------------------------------------------
    '-----------------------------------------------------------------------------
    Public Overrides Function NewItem() As IBase
        ' New formats take the configured terminator, start as number 1 and get the default name.
        Dim term As String = Configuration.DeSerializeConfiguration.Terminator
        Dim pv As PrintVector = New PrintVector
        pv.Scale = m_Scale
        pv.Name = PrintVector.NEW_VECTOR_NAME
        pv.Number = 1

        pv.Term = term
        ' The printer comes from the scale's language when one is set; otherwise the literal "TPR"
        ' is used, the same fallback as FReceiveAll.
        If m_Scale.Language <> "" Then
            Dim prn As Printer = New Printer(m_Scale.Language)
            pv.Printer = prn.Name
        Else
            pv.Printer = "TPR"
        End If
        pv.PrinterObj = New Printer(pv.Printer)
        ' Add saves the vector because its ID is still 0, and OnAfterAdd then notifies the UI.
        Add(pv)
        OnAfterAdd(pv)
        Return pv
    End Function
    '-----------------------------------------------------------------------------
    Protected Sub FReceiveAll(Optional ByVal save_and_close As Boolean = False, Optional ByVal rx_indexes As List(Of Integer) = Nothing)
        Dim prn As Printer
        ' The printer and terminator chosen here are passed to the form, which uses them for every
        ' received format.
        If m_Scale.Language <> "" Then
            prn = New Printer(m_Scale.Language)
        Else
            prn = New Printer("TPR")
        End If
        Dim term As String = Configuration.DeSerializeConfiguration.Terminator

        Dim f As FRxTxAll
        ' Display formats swap in the display terminator and display captions; print formats keep
        ' the configured terminator.
        If TypeOf Me Is DisplayFormats Then
            term = PrintVector.DISPLAY_VECTOR_TERMINATOR
            f = New FRxTxAll(FMain.Dictionary.GetText("TXT_DISPLAYFORMATS", DTXT_DISPLAYFORMATS), FMain.Dictionary.GetText("TXT_DISPLAYFORMAT_INDEX", DTXT_DISPLAYFORMAT_INDEX), FMain.Dictionary.GetText("DTXT_DISPLAYFORMAT_NO", DTXT_DISPLAYFORMAT_NO), _
                                   FMain.Dictionary.GetText("TXT_RECEIVING_DISPLAYFORMAT_NO", DTXT_RECEIVING_DISPLAYFORMAT_NO), FMain.Dictionary.GetText("TXT_DISPLAY_FORMAT_INDEX", DTXT_DISPLAY_FORMAT_INDEX), True)
        Else
            f = New FRxTxAll(FMain.Dictionary.GetText("TXT_PRN_FORMATS", DTXT_PRN_FORMATS), FMain.Dictionary.GetText("TXT_PRN_FORMAT_INDEX", DTXT_PRN_FORMAT_INDEX), FMain.Dictionary.GetText("DTXT_PRINTFORMAT_NO", DTXT_PRINTFORMAT_NO), _
                                  FMain.Dictionary.GetText("TXT_RECEIVING_FORMAT", DTXT_RECEIVING_FORMAT), FMain.Dictionary.GetText("TXT_PRN_FORMAT_INDEX", DTXT_PRN_FORMAT_INDEX), True)
            ' When the scale has no display formats, the form is asked to receive display formats
            ' too (RxDisplay).
            If m_Scale.DisplayFormat Is Nothing OrElse m_Scale.DisplayFormat.Count = 0 Then
                f.RxDisplay = True
            End If
        End If
        f.Printer = prn.Name
        f.Terminator = term
        f.SaveAndClose = save_and_close
        ' Lets the form's stop button reach StopWorking, which sets mStopWorking and stops the
        ' current vector.
        Dim sw As New FRxTxAll.StopWorkingEventHandler(AddressOf StopWorking)
        AddHandler f.StopWorking, sw
        f.ReceiveAll(Me, rx_indexes)
    End Sub
    '-----------------------------------------------------------------------------
    Public Function ReceiveAll(ByVal progress_evhandler As PrintVector.OnProgressEventHandler, ByVal chgvec As PrintVectors.ChangeVectorEventHandler, ByVal rxvec As PrintVectors.ReceivedVectorEventHandler, ByVal printername As String, ByVal rx_indexes As List(Of Integer), Optional ByVal rx_display As Boolean = False) As Integer
        ' Any previous staging is discarded, so a fresh receive always starts from an empty
        ' staging collection.
        If mReceivedFormats Is Nothing Then
            mReceivedFormats = New Collection
        Else
            mReceivedFormats.Clear()
        End If

        Dim index As Integer = 0
        Dim cnt As Integer = 0
        MMain.communicationflag = True
        mStopWorking = False
        ' The baud rate is captured before Verify_Port, because reads may change it; it is
        ' restored on exit unless Port232.LockBaudRate is set.
        Dim p As ScanPort = New ScanPort()
        Dim baud As Integer = p.FoundSerialPort.Port232.BaudRate
        Dim not_exist As Boolean
        Dim generic_error As Boolean
        ' If the port can't be verified, nothing is read, an error box is shown, and the function
        ' returns 0.
        If p.Verify_Port(True, False) Then
            Dim firstdetail As Boolean = True
            AddHandler ChangeVector, chgvec
            AddHandler ReceivedVector, rxvec
            ' Passed True only to the first Read; it is set False at the end of each loop pass.
            Dim skippcvector As Boolean = True
            Dim disp_vector = m_Scale.DisplayFormat
            ' Without rx_indexes, the loop walks format numbers upward from 1, with index holding
            ' the count of the last number reached. With rx_indexes, index is reloaded from the
            ' list on every pass.
            Do While Not mStopWorking
                mPv = New PrintVector
                mPv.Scale = m_Scale
                If rx_indexes IsNot Nothing Then
                    ' Reading stops once the list is used up or at the first entry at or above
                    ' BASIC_VECTOR, so later entries in the list are never read.
                    If cnt >= rx_indexes.Count OrElse rx_indexes(cnt) >= PrintVector.BASIC_VECTOR Then
                        Exit Do
                    End If
                    index = rx_indexes(cnt) - 1
                    cnt += 1
                End If
                ' A received vector always carries a single number; Intervals is cleared.
                mPv.Number = index + 1
                mPv.Intervals = ""

                AddHandler mPv.OnProgress, progress_evhandler
                RaiseEvent ChangeVector(index + 1)
                ' DoEvents keeps the progress UI responsive, and the pause spaces out successive
                ' requests to the device.
                Application.DoEvents()
                Thread.Sleep(300)
                ' not_exist and generic_error are filled by Read; only not_exist steers the
                ' fallback below.
                If mPv.Read(p.FoundSerialPort, index + 1, printername, skippcvector, False, not_exist, generic_error, baud) Then
                    mReceivedFormats.Add(mPv)
                    RemoveHandler mPv.OnProgress, progress_evhandler
                    ' After a success, index equals the number just read, e.g. reading 5 leaves
                    ' index 5, so the next pass asks for 6.
                    index += 1
                    RaiseEvent ReceivedVector(index, m_Scale)
                    ' If the last row's Value is not 300, the user is prompted once, on the first
                    ' such format. "No" stops the whole reception, while "Yes" suppresses the
                    ' prompt for the rest of the run.
                    If mPv.PrintRows.Count > 0 Then
                        If mPv.PrintRows(mPv.PrintRows.Count - 1).Value <> 300 Then
                            If firstdetail Then
                                If MessageBox.Show(String.Format(FMain.Dictionary.GetText("TXT_NO_PRN_FORMAT_END", DTXT_NO_PRN_FORMAT_END), index), Dallaza.Product.ProductName, MessageBoxButtons.YesNo, MessageBoxIcon.Question) = Windows.Forms.DialogResult.No Then
                                    Exit Do
                                Else
                                    firstdetail = False
                                End If
                            End If
                        End If
                    End If
                    Application.DoEvents()
                    Thread.Sleep(300)
                Else
                    ' Failures are handled only in sequential mode; in list mode the loop simply
                    ' moves on to the next listed number.
                    If rx_indexes Is Nothing Then
                        ' A failure that isn't "does not exist", while the port's rate has drifted
                        ' from the saved one, restores the rate, waits 2 s and retries the same
                        ' number, because index is unchanged.
                        If Not not_exist AndAlso p.FoundSerialPort.Port232.BaudRate <> baud Then
                            p.FoundSerialPort.Port232.SetBaudRate(baud)
                            Thread.Sleep(2000)
                        ElseIf rx_display AndAlso index < PrintVector.DISPLAY_VECTOR - 1 Then
                            index = PrintVector.DISPLAY_VECTOR - 1
                        Else
                            ' Otherwise the scan jumps to format 100, and a failure at or beyond
                            ' it ends the scan. Example: formats 1-5 exist and 6 is missing, so
                            ' index becomes 99; if 100 is also missing, the loop exits.
                            If index >= 99 Then
                                Exit Do
                            Else
                                index = 99
                            End If
                        End If
                    End If
                End If
                ' Cleared after every pass, so only the very first Read gets skippcvector True.
                skippcvector = False
            Loop
            RemoveHandler ChangeVector, chgvec
            RemoveHandler ReceivedVector, rxvec

        Else
            MessageBox.Show(FMain.Dictionary.GetText("TXT_RX_ERROR", DTXT_RX_ERROR), Dallaza.Product.ProductName, MessageBoxButtons.OK, MessageBoxIcon.Error)
        End If
        ' A locked baud rate is left as the device read it; otherwise the pre-receive rate is put
        ' back.
        If Not p.FoundSerialPort.Port232.LockBaudRate Then
            p.FoundSerialPort.SetBaudRate(baud)
        End If
        ' The port is closed only if ScanPort found it closed, so a port the caller already had
        ' open stays open.
        If Not p.WasOpen Then
            p.FoundSerialPort.Close()
        End If
        MMain.communicationflag = False
        ' Returns the last index reached: in sequential mode, the highest number read or jumped
        ' to.
        Return index
    End Function
    '-----------------------------------------------------------------------------
    Public Function ReceiveSelected(ByVal progress_evhandler As PrintVector.OnProgressEventHandler, ByVal chgvec As PrintVectors.ChangeVectorEventHandler, ByVal rxvec As PrintVectors.ReceivedVectorEventHandler) As Integer
        If mReceivedFormats Is Nothing Then
            mReceivedFormats = New Collection
        Else
            mReceivedFormats.Clear()
        End If

        Dim cnt As Integer = 0
        MMain.communicationflag = True
        mStopWorking = False
        Dim p As ScanPort = New ScanPort()
        Dim baud As Integer = p.FoundSerialPort.Port232.BaudRate
        If p.Verify_Port(True, False) Then
            Dim firstdetail As Boolean = True
            AddHandler ChangeVector, chgvec
            AddHandler ReceivedVector, rxvec
            Dim skippcvector As Boolean = True
            ' Re-reads each existing format in list order, stopping on a stop request, on the
            ' first failure, or on a "No" answer.
            For Each pv As PrintVector In InnerList
                If mStopWorking Then
                    Exit For
                End If
                ' Works on a cleared clone, so the stored format keeps its content until
                ' SaveReceived writes the staged copy.
                mPv = pv.Clone
                mPv.Clear()
                Dim index As Integer
                ' A negative Number marks a multi-number format (set by Add), and its first number
                ' is the one requested.
                If mPv.Number >= 0 Then
                    index = mPv.Number
                Else
                    index = mPv.Numbers(0)
                End If
                AddHandler mPv.OnProgress, progress_evhandler
                RaiseEvent ChangeVector(index)
                Application.DoEvents()
                Thread.Sleep(300)
                Dim not_exist As Boolean = False
                Dim generic_error As Boolean = False
                ' Unlike ReceiveAll, an empty printer name is passed, and not_exist/generic_error
                ' are reset for each format.
                If mPv.Read(p.FoundSerialPort, index, "", skippcvector, False, not_exist, generic_error, baud) Then
                    mReceivedFormats.Add(mPv)
                    RemoveHandler mPv.OnProgress, progress_evhandler
                    cnt += 1
                    RaiseEvent ReceivedVector(index, m_Scale)
                    ' Raw formats skip the end-row check; for others, the same one-time prompt as
                    ' ReceiveAll uses the count received so far as its {0}.
                    If Not mPv.Raw AndAlso mPv.PrintRows.Count > 0 AndAlso (mPv.PrintRows(mPv.PrintRows.Count - 1).Value <> 300) Then 'controllo se non sono arrivato al fondo
                        If firstdetail Then
                            If MessageBox.Show(String.Format(FMain.Dictionary.GetText("TXT_NO_PRN_FORMAT_END", DTXT_NO_PRN_FORMAT_END), cnt), Dallaza.Product.ProductName, MessageBoxButtons.YesNo, MessageBoxIcon.Question) = Windows.Forms.DialogResult.No Then
                                Exit For
                            Else
                                firstdetail = False
                            End If
                        End If
                    End If
                    Application.DoEvents()
                    Thread.Sleep(300)
                Else
                    ' Error details are shown only when a single format was requested; with
                    ' several, the loop stops silently at the first failure.
                    If InnerList.Count = 1 Then
                        If not_exist Then
                            MessageBox.Show(String.Format(FMain.Dictionary.GetText("TXT_PRN_NO_FORMAT", DTXT_PRN_NO_FORMAT), index), Dallaza.Product.ProductName, MessageBoxButtons.OK, MessageBoxIcon.Error)
                        ElseIf generic_error Then
                            MessageBox.Show(mPv.LastException.Description, Dallaza.Product.ProductName, MessageBoxButtons.OK, MessageBoxIcon.Error)
                        End If
                    End If
                    ' Any failure ends the loop, so formats after a failed one are never
                    ' requested.
                    Exit For
                End If
                skippcvector = False
            Next
            RemoveHandler ChangeVector, chgvec
            RemoveHandler ReceivedVector, rxvec
        Else
            MessageBox.Show(FMain.Dictionary.GetText("TXT_RX_ERROR", DTXT_RX_ERROR), Dallaza.Product.ProductName, MessageBoxButtons.OK, MessageBoxIcon.Error)
        End If
        ' Here the saved baud rate is restored whenever it differs, without consulting
        ' LockBaudRate.
        If p.FoundSerialPort.Port232.BaudRate <> baud Then
            p.FoundSerialPort.SetBaudRate(baud)
        End If
        If Not p.WasOpen Then
            p.FoundSerialPort.Close()
        End If
        MMain.communicationflag = False
        ' Returns how many formats were received and staged.
        Return cnt
    End Function
    '-----------------------------------------------------------------------------
    Public Sub StopWorking()
        ' Stops the vector being read first, then sets the flag the receive loops poll; the
        ' current Read can end before the loop notices.
        If Not mPv Is Nothing Then
            mPv.StopWorking()
        End If
        mStopWorking = True
    End Sub
    '-----------------------------------------------------------------------------
    Private Sub StopWorkingTx()

    End Sub
    '-----------------------------------------------------------------------------
    Public Overridable Sub AddReceived(ByVal progress_evhandler As PrintVectors.OnProgressEventHandler)
        ' Turns each staged format into a new stored format, renaming it when the name collides,
        ' and then refreshes the view once.
        If Not mReceivedFormats Is Nothing AndAlso mReceivedFormats.Count > 0 Then

            AddHandler OnProgress, progress_evhandler
            MMain.nFMain.Enabled = False
            For j As Integer = 1 To mReceivedFormats.Count
                Dim pv As PrintVector = CType(mReceivedFormats.Item(j), PrintVector)
                ' Any number of the received format (other than PC_VECTOR) that is listed among
                ' the scale's display formats makes it take the display terminator.
                For i As Integer = 0 To pv.Numbers.Length - 1
                    If pv.Numbers(i) <> PrintVector.PC_VECTOR Then
                        If Not m_Scale.DisplayFormat Is Nothing AndAlso m_Scale.DisplayFormat.Count > 0 Then
                            For k7 As Integer = 0 To m_Scale.DisplayFormat.Count - 1
                                If pv.Numbers(i) = m_Scale.DisplayFormat.Item(k7) Then
                                    pv.Term = PrintVector.DISPLAY_VECTOR_TERMINATOR
                                    Exit For
                                End If
                            Next
                        End If
                    End If
                Next

                ' couldadd counts existing formats with the same base name, and max_idx holds the
                ' highest " #n" suffix among them.
                Dim couldadd As Integer = 0
                Dim max_idx As Integer = 0

                ' Splits "Name #n" into the base name and an optional numeric suffix; names with
                ' any other '#' don't match and are ignored.
                Dim regexp As Regex = New Regex("^(?<name>[^\#]+)(\s+\#(?<idx>\d+))?$")
                If Me.InnerList.Count > 0 Then
                    For Each sp As PrintVector In Me.InnerList
                        Dim regmatch As Match = regexp.Match(sp.Name)
                        If regmatch.Success Then
                            Dim n1 As String = regmatch.Groups("name").Value
                            Dim idx As Integer = 0
                            If regmatch.Groups("idx").Value <> "" Then
                                idx = CInt(regmatch.Groups("idx").Value)
                            End If
                            ' Base names are compared case-insensitively against the whole
                            ' received name.
                            If n1.ToLower = pv.Name.ToLower Then
                                couldadd += 1
                                If idx > max_idx Then
                                    max_idx = idx
                                End If
                            End If
                        End If
                    Next
                End If
                ' Examples: existing "Label" and "Label #3" give couldadd 2 and max_idx 3, so the
                ' new one is "Label #4"; "Label" alone gives couldadd 1 and max_idx 0, so it
                ' becomes "Label #2".
                If couldadd > 0 Then

                    If max_idx > 0 Then
                        pv.Name &= " #" & (max_idx + 1).ToString
                    Else
                        pv.Name &= " #" & (couldadd + 1).ToString
                    End If
                End If
                ' Rows are written separately, pointing at the vector's ID, unless vectors are
                ' stored raw.
                pv.Save(Nothing, False, True)
                ' Save is called before the rows are written and before the vector is added, so
                ' each row's IdVector is taken from pv.ID only after the vector has been saved.
                If Not PrintVector.SAVE_AS_RAW Then
                    For Each pr As PrintRow In pv.PrintRows
                        pr.IdVector = pv.ID
                        pr.Save()
                    Next
                End If
                ' Added after saving, so Add takes the no-save path if Save assigned an ID.
                Add(pv)
                ' Integer percentage, e.g. format 2 of 3 gives (200 \ 3) = "66%".
                RaiseEvent OnProgress((j * 100) \ mReceivedFormats.Count & "%")
            Next
            MMain.nFMain.Enabled = True
            RemoveHandler OnProgress, progress_evhandler
            ' A single multi-add notification and refresh follow the loop, rather than one per
            ' format.
            OnAfterMultiAdd(mReceivedFormats)
            OnRefresh()
        End If
    End Sub
    '-----------------------------------------------------------------------------
    Public Sub SaveReceived(ByVal progress_evhandler As PrintVectors.OnProgressEventHandler)
        If Not mReceivedFormats Is Nothing AndAlso mReceivedFormats.Count > 0 Then
            AddHandler OnProgress, progress_evhandler
            MMain.nFMain.Enabled = False
            For j As Integer = 1 To mReceivedFormats.Count
                Dim pv As PrintVector = CType(mReceivedFormats.Item(j), PrintVector)
                ' Overwrites stored formats: old rows are deleted before the staged copy and its
                ' rows are saved.
                pv.DeleteRows()
                ' A failure in one format is reported and the loop continues with the next one, so
                ' progress still reaches 100%.
                Try
                    pv.Save(Nothing, False, True)
                    If Not PrintVector.SAVE_AS_RAW Then
                        For Each pr As PrintRow In pv.PrintRows
                            pr.IdVector = pv.ID
                            pr.Save()
                        Next
                    End If
                Catch ex As Exception
                    MessageBox.Show(ex.Message, Dallaza.Product.ProductName, MessageBoxButtons.OK, MessageBoxIcon.Error)
                End Try
                RaiseEvent OnProgress((j * 100) \ mReceivedFormats.Count & "%")
            Next
            MMain.nFMain.Enabled = True
            RemoveHandler OnProgress, progress_evhandler
        End If
    End Sub
    '-----------------------------------------------------------------------------
    Public Overridable ReadOnly Property ReceivedItem(ByVal index As Integer) As PrintVector
        Get
            ' The index is 1-based like the Collection; out-of-range or empty staging returns
            ' Nothing.
            If Not mReceivedFormats Is Nothing AndAlso mReceivedFormats.Count > 0 Then

                If index > 0 AndAlso index <= mReceivedFormats.Count Then
                    Return CType(mReceivedFormats.Item(index), PrintVector)
                End If
            End If
            Return Nothing
        End Get
    End Property
    '-----------------------------------------------------------------------------
    Public Sub RemoveItem(ByVal index As Integer)
        ' Removes a staged format (1-based) before AddReceived/SaveReceived; out-of-range indexes
        ' are ignored.
        If Not mReceivedFormats Is Nothing AndAlso mReceivedFormats.Count > 0 Then
            If index > 0 AndAlso index <= mReceivedFormats.Count Then
                mReceivedFormats.Remove(index)
            End If
        End If
    End Sub
    '-----------------------------------------------------------------------------

#End Region
#Region " Constructors "

    '-----------------------------------------------------------------------------
    '-----------------------------------------------------------------------------
    Public Sub New()


    End Sub
    '-----------------------------------------------------------------------------
    Public Sub New(ByVal Scale As Scale)
        Dim reader As OleDb.OleDbDataReader
        Dim mgr As DataManager = DataManager.getSingletonDataManager
        m_Scale = Scale
        Dim str As String = ""


        ' Builds an extra filter excluding every display format number, so only print formats are
        ' loaded here.
        If m_Scale.DisplayFormat() IsNot Nothing AndAlso m_Scale.DisplayFormat.Count > 0 Then
            For Each d As Integer In m_Scale.DisplayFormat
                str &= " AND VEC_NUMBER <> " & d.ToString
            Next
        End If


        ' Loads the scale's vectors except BASIC_VECTOR and the display numbers, sorted by name;
        ' each row becomes an item through Add with its record ID.
        reader = mgr.ExecuteQuery("SELECT * From VECTORS WHERE ID_SCL  = " & Scale.ID & " AND VEC_NUMBER <> " & PrintVector.BASIC_VECTOR.ToString & str & " Order by  VEC_NAME")
        While reader.Read
            Dim printer As String = ""
            Dim vec_str As String = ""
            Dim term As String = ""
            Dim options As String = ""
            Dim raw As Boolean = False
            Dim datasize As Integer = 0
            Dim data As String = ""

            ' Any error while reading a row skips that row only; the remaining rows still load.
            Try
                reader.Item("VEC_NAME").ToString()
                If Not IsDBNull(reader.Item("PRINTER")) Then
                    printer = CType(reader.Item("PRINTER"), String)
                End If
                If Not IsDBNull(reader.Item("VEC_NUMBERS")) Then
                    vec_str = CType(reader.Item("VEC_NUMBERS"), String)
                End If

                ' A stored terminator is normalised through CheckTerminatorString; a NULL one is
                ' taken from a fully loaded vector instead.
                If Not IsDBNull(reader.Item("VEC_TERM")) Then
                    term = CType(reader.Item("VEC_TERM"), String)
                    term = PrintVector.CheckTerminatorString(term)
                Else
                    ' A NULL terminator column makes the full vector load so its Term can be used.
                    Dim vec As PrintVector = New PrintVector With {.ID = CInt(reader.Item("ID"))}
                    vec.Load(Nothing, False)
                    term = vec.Term
                End If
                If Not IsDBNull(reader.Item("VEC_OPTIONS")) Then
                    options = CType(reader.Item("VEC_OPTIONS"), String)
                End If
                If Not IsDBNull(reader.Item("VEC_RAW")) Then
                    raw = CType(reader.Item("VEC_RAW"), Boolean)
                End If
                If Not IsDBNull(reader.Item("VEC_DATASIZE")) Then
                    datasize = CType(reader.Item("VEC_DATASIZE"), Integer)
                End If

                ' Raw or sized data isn't in this query's columns, so the full vector is loaded to
                ' obtain Data.
                If raw OrElse datasize > 0 Then
                    Dim vec As PrintVector = New PrintVector With {.ID = CInt(reader.Item("ID"))}
                    vec.Load(Nothing, False)
                    data = vec.Data
                End If

                ' Name and notes go through CText.FromUnicode before use.
                Add(CText.FromUnicode(reader.Item("VEC_NAME").ToString), CText.FromUnicode(reader.Item("VEC_NOTES").ToString), CInt(reader.Item("VEC_NUMBER")), Scale, printer, CInt(reader.Item("ID")), vec_str, term, options, raw, datasize, data)
            Catch ex As Exception

            End Try
        End While
        reader.Close()
    End Sub
    '-----------------------------------------------------------------------------
#End Region
#Region " IBase Implementation "
    '-----------------------------------------------------------------------------
    Public Overrides ReadOnly Property IDChild() As Integer
        Get
            Return 0
        End Get
    End Property
    '-----------------------------------------------------------------------------
    Public Overrides Function DeleteItem(ByVal IDChild As Integer, Optional ByVal raise_delete As Boolean = True) As Boolean
        Dim mgrObj As DataManager = DataManager.getSingletonDataManager
        ' The in-memory item is removed only after the database delete succeeds; otherwise the
        ' function ends without a Return and yields False.
        If mgrObj.ExecuteCommand("DELETE * From VECTORS WHERE ID = " & IDChild.ToString & " ") Then
            ' SeekItem finds the object by ID, and the scale's customer date is updated after
            ' every successful delete.
            InnerList.Remove(SeekItem(IDChild))
            m_Scale.UpdateCustomerDate()
            If raise_delete Then
                OnAfterDelete()
            End If
            Return True
        End If
    End Function
    '-----------------------------------------------------------------------------
    Public ReadOnly Property Scale() As Scale
        Get
            Return m_Scale
        End Get
    End Property
    '-----------------------------------------------------------------------------
    Public Overrides ReadOnly Property CanDelete() As Boolean
        Get
            ' The collection node itself can't be deleted, saved or updated; those actions apply
            ' to individual formats.
            Return False
        End Get
    End Property
    '-----------------------------------------------------------------------------
    Public Overrides ReadOnly Property CanSave() As Boolean
        Get
            Return False
        End Get
    End Property
    '-----------------------------------------------------------------------------
    Public Overrides ReadOnly Property IsUpdatable() As Boolean
        Get
            Return False
        End Get
    End Property
    '-----------------------------------------------------------------------------
    Public Overrides ReadOnly Property Node() As TreeNode
        Get
            ' The tree node tags this collection and always uses the print-formats caption and
            ' image 5.
            Dim obj As TreeNode
            obj = New TreeNode(FMain.Dictionary.GetText("TXT_PRN_FORMATS", DTXT_PRN_FORMATS))
            obj.Tag = Me
            obj.ImageIndex = 5
            obj.SelectedImageIndex = 5
            Return obj
        End Get
    End Property
#End Region

End Class
