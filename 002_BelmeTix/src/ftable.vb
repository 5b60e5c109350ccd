' Dialog that lists one scale table's records and moves them between the local table and the scale
' over a serial port, or transfers several tables in one run. EDIT, Send, Receive, SendTables and
' ReceiveTables set mode flags and then call ShowDialog. FTable_Load reads those flags to hide
' buttons and, in the four transfer modes, starts tmrTxRx, whose single tick performs the transfer
' and closes the form. Each transfer gets its port from ScanPort.Verify_Port and closes it
' afterwards only when WasOpen is false. Application.DoEvents during transfers lets OnAccepted
' stop them through OnStop or mStop.
Imports Dallaza.Communication

Public Class FTable
#Region "Declaration"
    ''' <summary>
    ''' English texts passed to FMain.Dictionary.GetText as the second argument, next to a lookup
    ''' key, so each caption and prompt is looked up by its key.
    ''' </summary>
    Private Const DTXT_TABLE_MANAGEMENT As String = "Table management"
    Private Const DTXT_SELECTION As String = "Selection"
    Private Const DTXT_TABLE_SAVE As String = "&Save"
    Private Const DTXT_TABLE_EXIT As String = "&Exit"
    Private Const DTXT_TABLE_SEND As String = "Send"
    Private Const DTXT_TABLE_GET As String = "Get"
    Private Const DTXT_TABLE_PRINT As String = "Print"
    Private Const DTXT_TABLE_EDIT_RECORD As String = "Edit record"
    Private Const DTXT_TABLE_CLEAR_RECORD As String = "clear selected"
    Private Const DTXT_TABLE_GET_RECORD As String = "Get selected"
    Private Const DTXT_TABLE_SEND_RECORD As String = "Send selected"
    Private Const DTXT_TABLE_ASK_CLEAR As String  = "The operation will clear all records on the scale. Do you wish to go on?" 
    Private Const DTXT_TABLE_DELRECORD As String    = "Delete record(s)"
    Private Const DTXT_TABLE_RXRECORD As String    = "Receive record(s)"
    Private Const DTXT_TABLE_TXRECORD As String    = "Transmit record(s)"
    Private Const DTXT_TABLE_WRITTEN As String    = "Table written"
    Private Const DTXT_TABLE_WRITING As String    = "Writing Table"
    Private Const DTXT_TABLE_ASK_LOCAL_CLEAR As String    = "The operation will clear all records. Do you wish to go on?"
    Private Const DTXT_TABLE_READ As String    = "Table read"
    Private Const DTXT_TABLE_READING As String    = "Reading table"
    Private Const DTXT_TABLE_ASK_DELETE As String  = "The operation will clear the selected records on the PC. Do you wish to go on?"
    Private Const DTXT_TABLE_ASK_CLEAR_SELECTED As String  = "The operation will clear the selected records. Do you wish to go on?"
    Private Const DTXT_TABLE_SCALE_RECCLEAR As String  = "The operation will clear the selected records on the scale. Do you wish to go on?"
    Private Const DTXT_DB_TIMEOUT As String  = "Time Out elapsed!!"
    Private Const DTXT_DB_READ As String    = "Read archive"
    Private Const DTXT_DB_WRITE As String    = "Write archive"
    Private Const DTXT_RECEIVING_RECORD As String = "Receiving record:"
    Private Const DTXT_TRANSMITTING_RECORD As String = "Transmitting record:"
    Private Const DTXT_SAVING_RECORD As String = "Saving record:" 
    Private Const DTXT_TABLE_STOP As String = "Stop" 
    Private Const DTXT_REMAINING_TIME As String = "Remaining time:" 
    Private Const DTXT_OK As String = "Ok" 
    Private Const DTXT_CANCEL As String = "Cancel" 
    Private Const DTXT_TABLE_MAKE_COMAPCT As String = "Make compact" 
    ''' <summary>
    ''' The {0} placeholder is filled by String.Format in cmdCompact_Click with the orphan count, so
    ''' 3 gives "There are 3 not referenced records."; the singular text below is used when the
    ''' count is exactly 1.
    ''' </summary>
    Private Const dtxt_not_referenceds As String = "There are {0} not referenced records." & ControlChars.CrLf & "Remove them?"
    Private Const dtxt_not_referenced As String = "There is 1 not referenced record." & ControlChars.CrLf & "Remove it?"
    Private Const dtxt_no_orphans As String = "There aren't non referenced records"
    Private Const dtxt_copy_record As String = "Copy record"
    Private Const dtxt_paste_record As String = "Paste record"
    Private Const dtxt_table_ask_delete_refrecs As String = "Some of the selected records are referenced by other tables." & ControlChars.CrLf & "Do you wish to go on?"
    Private Const dtxt_txall_successfully As String = "Transmission successfully!"
    Private Const dtxt_rxall_successfully As String = "Receptionion successfully!"
    Private Const dtxt_table As String = "Table"
    Private Const dtxt_send_tables As String = "Send tables"
    Private Const dtxt_receive_tables As String = "Receive tables"
    Private Const dtxt_import_table As String = "Import table"
    Private Const dtxt_export_table As String = "Export table"
    Private Const dtxt_different_fields As String = "Some of the fields of the file are different from the table fields." & _
                                                     ControlChars.CrLf & "Link the missing fields to the desired file fields (named 'New fields' in the next window)." 
    Private Const dtxt_db_notallowed As String = "Not allowed operation!!"
    Private Const dtxt_search_rec As String = "Search" 

    ''' <summary>
    ''' Identifies the scale. It builds the Scale objects that supply the version for Verify_Port
    ''' and the code page for single-record transfers, and it is passed to Table.Orphans and to
    ''' printing.
    ''' </summary>
    Private m_IDScale As Integer
    ''' <summary>
    ''' Set by EDIT before ShowDialog. True turns the form into a picker: editing buttons are
    ''' hidden, a search box is added, and OK returns true only when a row is selected.
    ''' </summary>
    Private mSelect As Boolean 
    ''' <summary>
    ''' Kind of the last operation. VisProgressLabel reads it to choose the progress prefix and to
    ''' decide whether a remaining-time estimate is shown.
    ''' </summary>
    Private Enum TLastDir
        DIRECTION_RX
        DIRECTION_TX
        SAVING
        EXPORTING
        IMPORTING
    End Enum
    ''' <summary>
    ''' Result returned by EDIT. OkPressed sets it after a save in management mode, or when a row is
    ''' selected in selection mode.
    ''' </summary>
    Private bFlag As Boolean  
    ''' <summary>
    ''' Source and target positions for the Up and Down buttons; mvItem receives them through these
    ''' fields.
    ''' </summary>
    Private indexFrom, indexTo As Integer
    ''' <summary>
    ''' Declared WithEvents so TTable_OnProgress receives the table's OnProgress calls. In the
    ''' multi-table modes tmrTxRx_Tick reassigns it to each table in turn, and the handler follows
    ''' the new instance.
    ''' </summary>
    Private WithEvents TTable As Table
    Private mLastDir As TLastDir
    ''' <summary>
    ''' mStopEnabled routes a Stop press to OnStop, which stops a whole-table transfer inside Table.
    ''' mStopSingleEnabled instead sets mStop, which the record-by-record loops check at the top of
    ''' each pass.
    ''' </summary>
    Private mStopEnabled, mStopSingleEnabled, mStop As Boolean 
    ''' <summary>
    ''' Timer value, in seconds since midnight, stamped at the first record of a transfer.
    ''' VisProgressLabel divides the time elapsed since then by the records done to estimate the
    ''' rest.
    ''' </summary>
    Private mLastTxRxTime As Double
    ''' <summary>
    ''' Index into TTable.Records of the row chosen with Copy; it stays -1 until a copy is made.
    ''' </summary>
    Private mCopiedRecord As Integer = -1
    ''' <summary>
    ''' Mode flags set by Send and Receive. Together with mSendTables and mReceiveTables they decide
    ''' which branch tmrTxRx_Tick runs.
    ''' </summary>
    Private mSend As Boolean = False
    Private mReceive As Boolean = False
    ''' <summary>
    ''' Records passed to Send or Receive. When this list is non-empty, UpdateListview shows only
    ''' these records, and the Receive branch then reads only the listed rows.
    ''' </summary>
    Private mToinsert As ArrayList
    ''' <summary>
    ''' Outcome returned by Send, Receive, SendTables and ReceiveTables. It is cleared at the start
    ''' of tmrTxRx_Tick and set true only on the success paths there.
    ''' </summary>
    Private mTxRxOk As Boolean
    Private mDbName As String
    ''' <summary>
    ''' Tables transferred in order by SendTables or ReceiveTables. Each table is one row in the
    ''' list, so a table's list position equals its position here.
    ''' </summary>
    Private mTables As ArrayList
    Private mSendTables, mReceiveTables As Boolean
    ''' <summary>
    ''' Position of the table being transferred. It is -1 before a multi-table run; after that,
    ''' ListView1_MouseClick keeps the selection on this row.
    ''' </summary>
    Private mRxTxIndex As Integer = -1
    ''' <summary>
    ''' False only when ReceiveTables is called with ask_clear false; it suppresses the success
    ''' message boxes.
    ''' </summary>
    Private mPrompt As Boolean = True
    ''' <summary>
    ''' Passed to Verify_Port in tmrTxRx_Tick. SendTables and ReceiveTables clear it because they
    ''' have already verified the port before showing the form.
    ''' </summary>
    Private mCheckFwVersion As Boolean = True
    ''' <summary>
    ''' The search controls are created in FTable_Load only in selection mode, so they stay Nothing
    ''' otherwise.
    ''' </summary>
    Private mSearchTextBox As TextBox
    Private mSearchButton As Button
    Private mSearchPrevButton As Button
    Private mSearchNextButton As Button
    ''' <summary>
    ''' When true, the send paths switch the port to its broadcast address before writing and
    ''' restore the address afterwards.
    ''' </summary>
    Private mBroadcast As Boolean
#End Region

#Region " Costruttori "

    ''' <summary>
    ''' The scale id is stored only after InitializeComponent. The mode and the table are supplied
    ''' later by the public entry method that shows the dialog.
    ''' </summary>
    Public Sub New(ByVal IDScale As Integer)
        MyBase.New()

        'This call is required by the Windows Form Designer.
        InitializeComponent()

        'Add any initialization after the InitializeComponent() call
        m_IDScale = IDScale
    End Sub
#End Region

#Region " gestione tabella "

    ''' <summary>
    ''' Runs when ShowDialog displays the form, after the entry method has set the mode flags, so
    ''' those flags decide the layout here.
    ''' </summary>
    Private Sub FTable_Load(ByVal sender As Object, ByVal e As EventArgs) Handles MyBase.Load
        'carico lingua
        Me.LoadLanguage()

        'disabilito i pulsanti
        Me.EnableButton(True,False)
        Me.EnableSave(False)
        ' Any mode other than plain management hides the editing and transfer buttons. Only OK and
        ' Cancel remain, or just a Stop button during transfers.
        If mSelect OrElse mSend OrElse mReceive OrElse mSendTables OrElse mReceiveTables Then
            Me.CMDRead.Visible = False
            Me.cmdWrite.Visible = False
            Me.CMDPrint.Visible = False
            Me.cmdEdit.Visible = False
            Me.cmdDelete.Visible = False
            Me.cmdReadSingle.Visible = False
            Me.cmdWriteSingle.Visible = False
            Me.cmdUp.Visible = False
            Me.cmdDown.Visible = False
            Me.cmdOk.Enabled = True
            Me.cmdCompact.Visible = False
            Me.btnCopyRecord.Visible = False
            Me.btnPasteRecord.Visible = False
            Me.btnImport.Visible = False
            Me.btnExport.Visible = False
            If Not mSend AndAlso Not mReceive AndAlso Not mSendTables AndAlso Not mReceiveTables Then
                Me.cmdOk.Text = FMain.Dictionary.GetText("TXT_OK", DTXT_OK)
                Me.cmdCancel.Text = FMain.Dictionary.GetText("TXT_CANCEL", DTXT_CANCEL)
            Else
                Me.cmdOk.Visible = False
                Me.cmdCancel.Text = FMain.Dictionary.GetText("TXT_TABLE_STOP", DTXT_TABLE_STOP)
                Me.cmdCancel.Visible = False
            End If
            If mSelect Then
                ' The search box sits at the progress bar's left edge, level with OK. The search
                ' button is placed after it, using the same gap that separates OK from Cancel.
                mSearchTextBox = New TextBox
                mSearchTextBox.Font = New Font("Courier New", 12, FontStyle.Regular)
                mSearchTextBox.Location = New Point(ProgressBar1.Location.X, cmdOk.Location.Y - 3)
                mSearchTextBox.Width = 350
                Me.Controls.Add(mSearchTextBox)
                mSearchButton = New Button
                mSearchButton.Size = Me.cmdOk.Size
                mSearchButton.Text = FMain.Dictionary.GetText("TXT_SEARCH_REC", dtxt_search_rec)
                mSearchButton.Location = New Point(mSearchTextBox.Location.X + mSearchTextBox.Width + Me.cmdCancel.Location.X - Me.cmdOk.Location.X - Me.cmdOk.Width, cmdOk.Location.Y)
                AddHandler mSearchButton.Click, AddressOf SearchButton_Click
                Me.Controls.Add(mSearchButton)
            End If
        End If
        ' In the multi-table modes the list holds one row per table name instead of records, and
        ' the title is replaced rather than appended to.
        If mSendTables OrElse mReceiveTables Then
            If mSendTables Then
                Me.Text = FMain.Dictionary.GetText("TXT_SEND_TABLES", dtxt_send_tables) & " - " & mDbName
            Else
                Me.Text = FMain.Dictionary.GetText("TXT_RECEIVE_TABLES", dtxt_receive_tables) & " - " & mDbName
            End If
            Me.ListView1.Columns.Clear()
            Me.ListView1.Columns.Add(FMain.Dictionary.GetText("TXT_TABLE", dtxt_table), Me.ListView1.Size.Width - 10, HorizontalAlignment.Left)
            Dim item As ListViewItem
            For Each tab As Table In mTables
                item = New ListViewItem
                item.Text = tab.Name
                Me.ListView1.Items.Add(item)
            Next
        Else
            ' Single-table modes need TTable set before the form loads, because its name, column
            ' headers and records are read here.
            Me.Text += " - " & Me.TTable.Name
            Me.TTable.CompileColumnHeader(Me.ListView1)

            Me.UpdateListview()
        End If


        ' The transfer modes start the timer so the transfer begins only after the form is on
        ' screen. Management and selection modes never start it.
        If Not mSend AndAlso Not mReceive AndAlso Not mSendTables AndAlso Not mReceiveTables Then
            Me.cmdDown.Visible = False
            Me.cmdUp.Visible = False
            Me.cmdCompact.Visible = False
        Else
            Me.tmrTxRx.Enabled = True
        End If

    End Sub

    ''' <summary>
    ''' Shows the form modally for TTable, or for TableToEdit when one is given. With toselect true
    ''' the form acts as a picker, and GetSelected can read the chosen rows after this returns.
    ''' </summary>
    Public Function EDIT(Optional ByVal TableToEdit As Table = Nothing, Optional ByVal toselect As Boolean = False) As Boolean
        mSelect = toselect
        If TableToEdit IsNot Nothing Then Me.TTable = TableToEdit
        Me.ShowDialog()
        Return bFlag
    End Function

    ''' <summary>
    ''' Shows the form in send mode. The transfer runs from tmrTxRx_Tick, and itemstosend decides
    ''' which rows are listed and is passed to TTable.Write.
    ''' </summary>
    Public Function Send(ByVal tabletosend As Table, ByVal itemstosend As ArrayList, Optional ByVal broadcast As Boolean = False) As Boolean
        Me.TTable = tabletosend
        Me.mSend = True
        mToinsert = itemstosend
        mBroadcast = broadcast
        Me.ShowDialog()
        Return mTxRxOk
    End Function
    Public Function Receive(ByVal tabletoreceive As Table, ByVal itemstoreceive As ArrayList) As Boolean
        Me.TTable = tabletoreceive
        Me.mReceive = True
        mToinsert = itemstoreceive
        Me.ShowDialog()
        Return mTxRxOk
    End Function
    ''' <summary>
    ''' Asks once, verifies the port before the dialog opens, and afterwards closes the port only if
    ''' WasOpen is false, so a port the caller already had open stays open. Declining returns false
    ''' without showing the form.
    ''' </summary>
    Public Function SendTables(ByVal dbname As String, ByVal tablestosend As ArrayList, Optional ByVal father As Form = Nothing, Optional ByVal broadcast As Boolean = False) As Boolean
        Dim father2 As Form = father
        If father2 Is Nothing Then father2 = Me
        If MessageBox.Show(father2, FMain.Dictionary.GetText("TXT_TABLE_ASK_CLEAR", DTXT_TABLE_ASK_CLEAR), FMain.Dictionary.GetText("TXT_TABLE_TXRECORD", DTXT_TABLE_TXRECORD), MessageBoxButtons.YesNo, MessageBoxIcon.Question) = DialogResult.Yes Then
            Dim wScanPort As New ScanPort
            Dim m As New Scale(m_IDScale)
            ' On failure the port is closed only if it was not open before, and the shared
            ' communication flag is cleared.
            If Not wScanPort.Verify_Port(m.Version, True, False) Then
                If wScanPort.WasOpen = False Then wScanPort.FoundSerialPort.Close()
                MMain.CommunicationFlag = False
                Return False
            End If
            mDbName = dbname
            mTables = tablestosend
            mSendTables = True
            mCheckFwVersion = False
            mBroadcast = broadcast
            Me.ShowDialog()
            If Not wScanPort.WasOpen Then wScanPort.FoundSerialPort.Close()
            Return mTxRxOk
        End If
        Return False
    End Function
    ''' <summary>
    ''' ask_clear false skips the question and also sets mPrompt false, so no success message
    ''' appears. The result is still reported through mTxRxOk.
    ''' </summary>
    Public Function ReceiveTables(ByVal dbname As String, ByVal tablestosend As ArrayList, Optional ByVal ask_clear As Boolean = True, Optional ByVal father As Form = Nothing) As Boolean
        Dim father2 As Form = father
        If father2 Is Nothing Then father2 = Me
        If Not ask_clear OrElse MessageBox.Show(father2, FMain.Dictionary.GetText("TXT_TABLE_ASK_LOCAL_CLEAR", DTXT_TABLE_ASK_LOCAL_CLEAR), FMain.Dictionary.GetText("TXT_TABLE_RXRECORD", DTXT_TABLE_RXRECORD), MessageBoxButtons.YesNo, MessageBoxIcon.Question) = DialogResult.Yes Then
            Dim wScanPort As New ScanPort
            Dim m As New Scale(m_IDScale)
            If Not wScanPort.Verify_Port(m.Version, True, False) Then
                If wScanPort.WasOpen = False Then wScanPort.FoundSerialPort.Close()
                MMain.CommunicationFlag = False
                Return False
            End If
            mDbName = dbname
            mTables = tablestosend
            mReceiveTables = True
            mPrompt = ask_clear
            Me.mCheckFwVersion = False
            Me.ShowDialog()
            If Not wScanPort.WasOpen Then wScanPort.FoundSerialPort.Close()
            Return mTxRxOk
        End If
        Return False
    End Function

    ''' <summary>
    ''' Value false locks all action buttons and, with visbar true, shows the progress bar and label
    ''' from a zero start; Value true enables the buttons again. Enabling also enables cmdOk, so
    ''' callers that track the Save state restore it afterwards, as cmdWrite_Click does with
    ''' AbilitaOkMode.
    ''' </summary>
    Private Sub EnableButton(ByVal Value As Boolean,ByVal visbar As Boolean)
        Me.ProgressBar1.Value = 0
        Me.ProgressBar1.Visible = Not Value And visbar
        Me.lblProgress.Text = ""
        Me.lblProgress.Visible = Me.ProgressBar1.Visible

        Me.cmdCancel.Enabled = Value
        Me.cmdOk.Enabled = Value

        Me.CMDRead.Enabled = Value
        Me.cmdDelete.Enabled = Value
        Me.CMDPrint.Enabled = Value
        Me.cmdEdit.Enabled = Value
        Me.cmdReadSingle.Enabled = Value
        Me.cmdWriteSingle.Enabled = Value
        Me.cmdDown.Enabled = Value
        Me.cmdUp.Enabled = Value
        Me.cmdCompact.Enabled = Value

        Me.btnCopyRecord.Enabled = Value
        Me.btnPasteRecord.Enabled = Value
        Me.btnImport.Enabled = Value
        Me.btnExport.Enabled = Value

        If Value Then
            ' cmdWrite is enabled only when there is at least one row to send.
            Call ListView1_SelectedIndexChanged(Me, New EventArgs)
            If Me.ListView1.Items.Count > 0 Then
                Me.cmdWrite.Enabled = True
            End If
        Else
            Me.cmdWrite.Enabled = False
        End If
    End Sub

    ''' <summary>
    ''' Sends the whole table to the scale. CommunicationFlag is set first and cleared on both exit
    ''' paths below.
    ''' </summary>
    Private Sub cmdWrite_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdWrite.Click

        'trasmissione dati
        MMain.CommunicationFlag = True
        Dim wScanPort As New ScanPort
        Dim m As New Scale(m_IDScale)
        If Not wScanPort.Verify_Port(m.Version,False) Then
            If wScanPort.WasOpen = False Then wScanPort.FoundSerialPort.Close()
            MMain.CommunicationFlag = False
            Exit Sub
        End If
        Dim wSerialPort As SerialPort = wScanPort.FoundSerialPort
        If MessageBox.Show(Me, FMain.Dictionary.GetText("TXT_TABLE_ASK_CLEAR", DTXT_TABLE_ASK_CLEAR), FMain.Dictionary.GetText("TXT_TABLE_TXRECORD", DTXT_TABLE_TXRECORD), MessageBoxButtons.YesNo, MessageBoxIcon.Question) = DialogResult.Yes Then
            Dim AbilitaOkMode As Boolean = cmdOk.Enabled
            mLastDir = TLastDir.DIRECTION_TX
            EnableButton(False, True)
            ' The Cancel caption is saved so it can be restored after the Stop phase. mStopEnabled
            ' makes a press during Write raise OnStop, which calls TTable.StopRxTx.
            Dim TitleBreak As String = cmdCancel.Text
            cmdCancel.Text = FMain.Dictionary.GetText("TXT_TABLE_STOP", DTXT_TABLE_STOP)
            cmdCancel.Enabled = True
            mStopEnabled = True

            ' The success message is skipped when the write was stopped, even if Write returned
            ' true.
            If TTable.Write(wSerialPort, Nothing) AndAlso Not TTable.Stopped Then
                MessageBox.Show(Me, FMain.Dictionary.GetText("TXT_TABLE_WRITTEN", DTXT_TABLE_WRITTEN), FMain.Dictionary.GetText("TXT_TABLE_WRITING", DTXT_TABLE_WRITING), MessageBoxButtons.OK, MessageBoxIcon.Information)
            End If

            cmdCancel.Text = TitleBreak
            mStopEnabled = False
            EnableButton(True, True)
            cmdOk.Enabled = AbilitaOkMode
        End If
        If Not wScanPort.WasOpen Then wScanPort.FoundSerialPort.Close()
        MMain.CommunicationFlag = False
    End Sub

    ''' <summary>
    ''' Rebuilds the list from TTable.Records, making each row through the record's default member
    ''' called with Nothing. The row's Tag holds the Record, which other handlers cast back.
    ''' </summary>
    Public Sub UpdateListview()
        Dim item As Record
        Try
            Me.ListView1.Items.Clear()
            For Each item In Me.TTable.Records
                If mToinsert IsNot Nothing AndAlso mToinsert.Count > 0 Then
                    If mToinsert.Contains(item) Then Me.ListView1.Items.Add(item(Nothing))
                Else
                    Me.ListView1.Items.Add(item(Nothing))
                End If
            Next
            ' Selecting row 0 throws when the list is empty, and the inner Try keeps that from
            ' reaching the error box. Send and Receive modes leave the selection alone.
            Try
                If Not mSend AndAlso Not mReceive Then
                    Me.ListView1.Items(0).Selected = True
                End If
            Catch ex As Exception

            End Try
        Catch ex As Exception
            MessageBox.Show(Me, ex.Message, "ERROR", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try

    End Sub

    ''' <summary>
    ''' Reads the whole table from the scale, replacing the local records. The list is rebuilt
    ''' whether Read returned true or false.
    ''' </summary>
    Private Sub CMDRead_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles CMDRead.Click
        MMain.CommunicationFlag = True
        Dim wScanPort As New ScanPort
        Dim m As New Scale(m_IDScale)
        If Not wScanPort.Verify_Port(m.Version,False) Then
            If wScanPort.WasOpen = False Then wScanPort.FoundSerialPort.Close()
            MMain.CommunicationFlag = False
            Exit Sub
        End If

        Dim wSerialPort As SerialPort = wScanPort.FoundSerialPort

        If MessageBox.Show(Me, FMain.Dictionary.GetText("TXT_TABLE_ASK_LOCAL_CLEAR", DTXT_TABLE_ASK_LOCAL_CLEAR), FMain.Dictionary.GetText("TXT_TABLE_RXRECORD", DTXT_TABLE_RXRECORD), MessageBoxButtons.YesNo, MessageBoxIcon.Question) = DialogResult.Yes Then
            mLastDir = TLastDir.DIRECTION_RX
            EnableButton(False, True)
            Dim TitleBreak As String = cmdCancel.Text
            cmdCancel.Text = FMain.Dictionary.GetText("TXT_TABLE_STOP", DTXT_TABLE_STOP)
            cmdCancel.Enabled = True
            mStopEnabled = True
            If TTable.Read(wSerialPort) Then
                If Not TTable.Stopped Then MessageBox.Show(Me, FMain.Dictionary.GetText("TXT_TABLE_READ", DTXT_TABLE_READ), FMain.Dictionary.GetText("TXT_TABLE_READING", DTXT_TABLE_READING), MessageBoxButtons.OK, MessageBoxIcon.Information)
                Me.UpdateListview()
            Else
                Me.UpdateListview()
            End If
            cmdCancel.Text = TitleBreak
            mStopEnabled = False
            EnableButton(True, True)
        End If
        If Not wScanPort.WasOpen Then wScanPort.FoundSerialPort.Close()
        MMain.CommunicationFlag = False
    End Sub

    ''' <summary>
    ''' Opens FRecord on the selected row's Record. A non-Nothing result carries the edited Value,
    ''' which is copied into TTable.Records at the result's Index before the row is replaced. Saving
    ''' waits for OK.
    ''' </summary>
    Private Sub cmdEdit_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdEdit.Click
        Dim Index As Integer
        Dim NewItem As Record

        If Me.ListView1.SelectedItems.Count > 0 Then
            Me.EnableButton(False,False)
            Index = Me.ListView1.SelectedItems(0).Index
            Dim wFRecord As New FRecord
            NewItem = wFRecord.Edit(Me.ListView1.SelectedItems(0).Tag, Me.TTable, Me)
            If Not NewItem Is Nothing Then
                Me.TTable.Records(NewItem.Index).Value = NewItem.Value ' Correzione salvataggio tabella
                Me.ListView1.Items(Index) = Me.TTable.Records(NewItem.Index)(Nothing)
                ' UpdateListview selected row 0, so that row is deselected to leave only the
                ' edited row selected.
                Me.ListView1.Items(0).Selected = False
                Me.ListView1.Items(Index).Selected = True
                Me.ListView1.Items(Index).EnsureVisible()
                Me.EnableSave(True)
            End If
            Me.EnableButton(True, False)
        End If
    End Sub

    Private Sub EnableSave(ByVal Mode As Boolean)
        Me.cmdOk.Enabled = Mode
    End Sub

    ''' <summary>
    ''' Clears the selected records locally by setting their Value to the text "NULL". The change is
    ''' written only when OK triggers TTable.Save.
    ''' </summary>
    Private Sub cmdDelete_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdDelete.Click
        Dim item As Record
        Dim TForm As ListViewItem

        If Me.ListView1.SelectedItems.Count > 0 Then
            ' One slot per record, filled by Table.Orphans. The list row index is used as the slot
            ' index, and any positive entry among the selected rows swaps the prompt for the one
            ' warning about records referenced by other tables.
            Dim wOrphans(Me.TTable.Records.Count - 1) As Integer
            Table.Orphans(Me.TTable.IDDatabase, m_IDScale, Me.TTable, wOrphans)
            Dim ter As Boolean = False
            For x As Integer = 0 To Me.ListView1.SelectedItems.Count - 1
                Dim index As Integer = Me.ListView1.SelectedItems(x).Index
                If wOrphans(index) > 0 Then
                    ter = True
                    Exit For
                End If
            Next
            Dim prompt As String = FMain.Dictionary.GetText("TXT_TABLE_ASK_DELETE", DTXT_TABLE_ASK_DELETE)
            If ter Then
                prompt = FMain.Dictionary.GetText("TXT_TABLE_ASK_DELETE_REFRECS", DTXT_TABLE_ASK_DELETE_REFRECS)
            End If
            If MessageBox.Show(Me, prompt, FMain.Dictionary.GetText("TXT_TABLE_DELRECORD", DTXT_TABLE_DELRECORD), MessageBoxButtons.YesNo, MessageBoxIcon.Question) = DialogResult.Yes Then
                Me.EnableButton(False,False)
                For Each TForm In Me.ListView1.SelectedItems
                    Dim Index As Integer = TForm.Index
                    ' The record is found by the ID of the Record in the row's Tag, and the row is
                    ' then replaced with a fresh item built from the cleared record.
                    item = Me.TTable.Records.SeekItem(DirectCast(TForm.Tag(), Record).ID)
                    item.Value() = "NULL"
                    Me.ListView1.Items(Index) = item(Nothing)
                Next
                Me.EnableButton(True, False)
                Me.EnableSave(True)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Handles TTable's OnProgress. The label is given Index + 1 and RecordCount + 1, so Index 0 of
    ''' 10 shows 1/11. DoEvents lets a Stop click be handled while the transfer is still running.
    ''' </summary>
    Private Sub TTable_OnProgress(ByVal Index As Integer, ByVal RecordCount As Integer) Handles TTable.OnProgress
        ProgressBar1.Maximum = RecordCount
        ProgressBar1.Value() = Index
        VisProgressLabel(Index + 1, RecordCount + 1)
        Application.DoEvents()
    End Sub

    ''' <summary>
    ''' In selection mode this only records whether a row is chosen. Otherwise it saves the table
    ''' and then sets Cancel on e so the dialog stays open; e is Nothing when cmdCompact_Click calls
    ''' it directly.
    ''' </summary>
    Private Sub OkPressed(ByVal sender As System.Object, ByVal e As SimpleDialogEventArgs)
        If mSelect Then
            If Me.ListView1.SelectedItems.Count > 0 Then
                bFlag = True
            End If
        Else
            EnableButton(False, True) 'disabilita i Button
            Me.SetCursor(Cursors.WaitCursor)
            mLastDir = TLastDir.SAVING
            Me.TTable.Save()
            bFlag = True
            If Not e Is Nothing Then e.Cancel = True
            EnableButton(True, True) 'abilita i Button
            EnableSave(False)
            Me.SetCursor(Cursors.Default)
        End If
    End Sub


    ''' <summary>
    ''' OK goes to OkPressed. During a transfer, any other sender turns into a stop request: OnStop
    ''' for whole-table transfers, mStop for record loops. Both cases cancel the acceptance so the
    ''' form stays open.
    ''' </summary>
    Protected Overrides Sub OnAccepted(ByVal sender As Object, ByVal e As SimpleDialogEventArgs)

        If sender Is cmdOk Then
            OkPressed(sender, e)
        ElseIf mStopEnabled Then
            RaiseEvent OnStop()
            e.Cancel = True
        ElseIf mStopSingleEnabled Then
            mStop = True
            e.Cancel = True
        End If

    End Sub

    Private Sub ListView1_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ListView1.SelectedIndexChanged

    End Sub

    Private Sub ListView1_DoubleClick(ByVal sender As Object, ByVal e As System.EventArgs) Handles ListView1.DoubleClick
        If cmdEdit.Enabled Then cmdEdit.PerformClick()
    End Sub

    ''' <summary>
    ''' Reads only the selected records, one at a time, so the progress bar maximum is the selection
    ''' count.
    ''' </summary>
    Private Sub cmdReadSingle_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdReadSingle.Click
        If Me.ListView1.SelectedItems.Count > 0 Then
            Dim wScanPort As New ScanPort
            Dim m As New Scale(m_IDScale)
            If Not wScanPort.Verify_Port(m.Version,False) Then
                If wScanPort.WasOpen = False Then wScanPort.FoundSerialPort.Close()
                MMain.CommunicationFlag = False
                Exit Sub
            End If

            Dim wSerialPort As SerialPort = wScanPort.FoundSerialPort
            If MessageBox.Show(Me, FMain.Dictionary.GetText("TXT_TABLE_ASK_CLEAR_SELECTED", DTXT_TABLE_ASK_CLEAR_SELECTED), FMain.Dictionary.GetText("TXT_TABLE_RXRECORD", DTXT_TABLE_RXRECORD), MessageBoxButtons.YesNo, MessageBoxIcon.Question) = DialogResult.Yes Then
                mLastDir = TLastDir.DIRECTION_RX
                MMain.CommunicationFlag = True
                ProgressBar1.Maximum = Me.ListView1.SelectedItems.Count
                ProgressBar1.Value() = 0
                EnableButton(False, True)
                Dim TitleBreak As String = cmdCancel.Text
                cmdCancel.Text = FMain.Dictionary.GetText("TXT_TABLE_STOP", DTXT_TABLE_STOP)
                cmdCancel.Enabled = True
                mStopSingleEnabled = True
                Dim c As Record
                mStop = False
                Dim CodePage As Integer = m.GetCodePage()
                Dim recnum As Integer = Me.ListView1.SelectedItems.Count
                Dim op As Integer = 1
                ' OnAccepted sets mStop while DoEvents runs inside the loop, and the flag is
                ' checked before each record.
                For Each TForm As ListViewItem In Me.ListView1.SelectedItems
                    If mStop Then Exit For
                    VisProgressLabel(op, recnum)
                    op = op + 1
                    c = TTable.Records.SeekItem(DirectCast(TForm.Tag(), Record).ID)
                    ' Each record gets one attempt plus up to three retries, waiting for the scale
                    ' between them. A fourth failure shows a timeout and ends the whole loop.
                    Dim retrycount As Integer = 3
                    Dim retry As Boolean = False
                    Do
                        If c.Read(TTable.Index, wSerialPort, CodePage) Then
                            retry = False
                            Me.ListView1.Items(TForm.Index) = c(Nothing)
                            ProgressBar1.Value() += 1
                            Application.DoEvents()
                            ' When the port number is 0, a 10 ms pause follows each record.
                            If wSerialPort.Port232.Port = 0 Then
                                System.Threading.Thread.Sleep(10)
                            End If
                        Else
                            If (retrycount > 0) Then
                                retrycount = retrycount - 1
                                retry = True
                                BelmeTix.Scale.WaitScaleReady(wSerialPort)
                            Else
                                MessageBox.Show(Me, FMain.Dictionary.GetText("TXT_DB_TIMEOUT", DTXT_DB_TIMEOUT), FMain.Dictionary.GetText("TXT_DB_READ", DTXT_DB_READ), MessageBoxButtons.OK, MessageBoxIcon.Error)
                                Exit For
                            End If
                        End If
                    Loop While retry
                Next
                cmdCancel.Text = TitleBreak
                mStopSingleEnabled = False
                EnableButton(True, True)

            End If
            If Not wScanPort.WasOpen Then wScanPort.FoundSerialPort.Close()
            MMain.CommunicationFlag = False
        End If
    End Sub

    ''' <summary>
    ''' Builds the progress text. For RX and TX the first call only stamps the start time, and later
    ''' calls add an estimate. With rec_index 5, tot_records 20 and 8 s elapsed, 4 records are done
    ''' and 16 remain, giving 8 / 4 * 16 = 32 s, shown as 0:32. SAVING shows only the counter;
    ''' EXPORTING and IMPORTING leave the label as it is.
    ''' </summary>
    Private Sub VisProgressLabel(ByVal rec_index As Integer, ByVal tot_records As Integer)
        Dim prefix As String = ""
        If mLastDir = TLastDir.DIRECTION_RX Then
            prefix = FMain.Dictionary.GetText("TXT_RECEIVING_RECORD", DTXT_RECEIVING_RECORD) & ControlChars.CrLf
        ElseIf mLastDir = TLastDir.DIRECTION_TX Then
            prefix = FMain.Dictionary.GetText("TXT_TRANSMITTING_RECORD", DTXT_TRANSMITTING_RECORD) & ControlChars.CrLf
        ElseIf mLastDir = TLastDir.SAVING Then
            prefix = " " & ControlChars.CrLf & " " & ControlChars.CrLf & FMain.Dictionary.GetText("TXT_SAVING_RECORD", DTXT_SAVING_RECORD) & ControlChars.CrLf
            lblProgress.Text = prefix & rec_index.ToString & "/" & tot_records.ToString
        End If
        If mLastDir = TLastDir.DIRECTION_RX OrElse mLastDir = TLastDir.DIRECTION_TX Then
            Dim record_txed As Integer
            Dim remaining_records As Integer
            Dim expected_time As Integer
            Dim minutes, seconds As Integer
            If rec_index = 1 Then
                mLastTxRxTime = DateAndTime.Timer
            Else
                record_txed = rec_index - 1
                remaining_records = tot_records - record_txed
                expected_time = CInt((DateAndTime.Timer - mLastTxRxTime) / record_txed * remaining_records)
                minutes = expected_time \ 60
                seconds = expected_time Mod 60
                lblProgress.Text = prefix & rec_index.ToString & "/" & tot_records.ToString
                lblProgress.Text += ControlChars.CrLf
                lblProgress.Text += FMain.Dictionary.GetText("TXT_REMAINING_TIME", DTXT_REMAINING_TIME) & ControlChars.CrLf & minutes.ToString & ":" & Format(seconds, "00")
            End If
        End If
    End Sub

    ''' <summary>
    ''' Same loop as cmdReadSingle_Click, but writing. On the final failure, LastExeption 3 shows
    ''' the not-allowed message and any other value shows a timeout.
    ''' </summary>
    Private Sub cmdWriteSingle_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdWriteSingle.Click
        If Me.ListView1.SelectedItems.Count > 0 Then
            Dim wScanPort As New ScanPort
            Dim m As New Scale(m_IDScale)
            If Not wScanPort.Verify_Port(m.Version,False) Then
                If wScanPort.WasOpen = False Then wScanPort.FoundSerialPort.Close()
                Exit Sub
            End If

            Dim wSerialPort As SerialPort = wScanPort.FoundSerialPort
            If MessageBox.Show(Me, FMain.Dictionary.GetText("TXT_TABLE_SCALE_RECCLEAR", DTXT_TABLE_SCALE_RECCLEAR), FMain.Dictionary.GetText("TXT_TABLE_TXRECORD", DTXT_TABLE_TXRECORD), MessageBoxButtons.YesNo, MessageBoxIcon.Question) = DialogResult.Yes Then
                mLastDir = TLastDir.DIRECTION_TX
                MMain.CommunicationFlag = True
                ProgressBar1.Maximum = Me.ListView1.SelectedItems.Count
                ProgressBar1.Value() = 0
                EnableButton(False, True)
                Dim TitleBreak As String = cmdCancel.Text
                cmdCancel.Text = FMain.Dictionary.GetText("TXT_TABLE_STOP", DTXT_TABLE_STOP)
                cmdCancel.Enabled = True
                mStopSingleEnabled = True
                Dim c As Record
                mStop = False
                Dim CodePage As Integer = m.GetCodePage()
                Dim recnum As Integer = Me.ListView1.SelectedItems.Count
                Dim op As Integer = 1
                For Each TForm As ListViewItem In Me.ListView1.SelectedItems
                    If mStop Then Exit For
                    c = TTable.Records.SeekItem(DirectCast(TForm.Tag(), Record).ID)
                    VisProgressLabel(op, recnum)
                    op = op + 1
                    Dim retrycount As Integer = 3
                    Dim retry As Boolean = False
                    Do
                        If c.Write(TTable.Index, wSerialPort, CodePage, False) Then
                            retry = False
                            ProgressBar1.Value() += 1
                            Application.DoEvents()
                            If wSerialPort.Port232.Port = 0 Then
                                System.Threading.Thread.Sleep(10)
                            End If
                        Else
                            If (retrycount > 0) Then
                                retrycount = retrycount - 1
                                retry = True
                                BelmeTix.Scale.WaitScaleReady(wSerialPort)
                            Else
                                If c.LastExeption = 3 Then
                                    MessageBox.Show(FMain.Dictionary.GetText("TXT_DB_NOTALLOWED", DTXT_DB_NOTALLOWED), FMain.Dictionary.GetText("TXT_DB_WRITE", DTXT_DB_WRITE), MessageBoxButtons.OK, MessageBoxIcon.Error)
                                Else
                                    MessageBox.Show(FMain.Dictionary.GetText("TXT_DB_TIMEOUT", DTXT_DB_TIMEOUT), FMain.Dictionary.GetText("TXT_DB_WRITE", DTXT_DB_WRITE), MessageBoxButtons.OK, MessageBoxIcon.Error)
                                End If
                                Exit For
                            End If
                        End If
                    Loop While retry
                Next
                cmdCancel.Text = TitleBreak
                mStopSingleEnabled = False
                EnableButton(True, True)

            End If
            If Not wScanPort.WasOpen Then wScanPort.FoundSerialPort.Close()
            MMain.CommunicationFlag = False

        End If
    End Sub

    ''' <summary>
    ''' Hands TTable to PrintTable; the selection only decides whether printing runs.
    ''' </summary>
    Private Sub CMDPrint_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles CMDPrint.Click
        If Me.ListView1.SelectedItems.Count > 0 Then
            Me.EnableButton(False,False)
            Dim TPrintTable As New PrintTable(Me.TTable)
            TPrintTable.printArchive(m_IDScale)
            Me.EnableButton(True, False)
        End If
    End Sub


    ''' <summary>
    ''' Sets the target one row above indexFrom and hands over to mvItem; cmdDown_Click does the
    ''' same one row below.
    ''' </summary>
    Private Sub cmdUp_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdUp.Click
        Me.EnableButton(False,False)
        indexTo = indexFrom - 1
        Call mvItem()
        Me.EnableButton(True, False)

    End Sub

    Private Sub cmdDown_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdDown.Click
        Me.EnableButton(False,False)
        indexTo = indexFrom + 1
        Call mvItem()
        Me.EnableButton(True, False)

    End Sub

    Private Sub mvItem()

    End Sub

    ''' <summary>
    ''' The title depends on the mode. FTable_Load later appends the table name, or replaces the
    ''' title entirely in the multi-table modes.
    ''' </summary>
    Private Sub LoadLanguage()
        If mSelect Then
            Me.Text = FMain.Dictionary.GetText("TXT_SELECTION", DTXT_SELECTION)
        ElseIf mReceive Then
            Me.Text = FMain.Dictionary.GetText("TXT_TABLE_READING", DTXT_TABLE_READING)
        ElseIf mSend Then
            Me.Text = FMain.Dictionary.GetText("TXT_TABLE_WRITING", DTXT_TABLE_WRITING)
        Else
            Me.Text = FMain.Dictionary.GetText("TXT_TABLE_MANAGEMENT", DTXT_TABLE_MANAGEMENT)
        End If
        Me.cmdOk.Text = FMain.Dictionary.GetText("TXT_TABLE_SAVE", DTXT_TABLE_SAVE)
        Me.cmdCancel.Text = FMain.Dictionary.GetText("TXT_TABLE_EXIT", DTXT_TABLE_EXIT)
        Me.cmdWrite.Text = FMain.Dictionary.GetText("TXT_TABLE_SEND", DTXT_TABLE_SEND)
        Me.CMDRead.Text = FMain.Dictionary.GetText("TXT_TABLE_GET", DTXT_TABLE_GET)
        Me.CMDPrint.Text = FMain.Dictionary.GetText("TXT_TABLE_PRINT", DTXT_TABLE_PRINT)
        Me.cmdEdit.Text = FMain.Dictionary.GetText("TXT_TABLE_EDIT_RECORD", DTXT_TABLE_EDIT_RECORD)
        Me.cmdDelete.Text = FMain.Dictionary.GetText("TXT_TABLE_CLEAR_RECORD", DTXT_TABLE_CLEAR_RECORD)
        Me.cmdReadSingle.Text = FMain.Dictionary.GetText("TXT_TABLE_GET_RECORD", DTXT_TABLE_GET_RECORD)
        Me.cmdWriteSingle.Text = FMain.Dictionary.GetText("TXT_TABLE_SEND_RECORD", DTXT_TABLE_SEND_RECORD)
        Me.cmdCompact.Text = FMain.Dictionary.GetText("TXT_TABLE_MAKE_COMAPCT", DTXT_TABLE_MAKE_COMAPCT)
        Me.btnCopyRecord.Text = FMain.Dictionary.GetText("TXT_COPY_RECORD", dtxt_copy_record)
        Me.btnPasteRecord.Text = FMain.Dictionary.GetText("TXT_PASTE_RECORD", dtxt_paste_record)
        Me.btnImport.Text = FMain.Dictionary.GetText("TXT_IMPORT_TABLE", dtxt_import_table)
        Me.btnExport.Text = FMain.Dictionary.GetText("TXT_EXPORT_TABLE", dtxt_export_table)
    End Sub


    ''' <summary>
    ''' Private event used to reach StopRxTx from OnAccepted.
    ''' </summary>
    Private Event OnStop()

    Private Sub StopRxTx() Handles MyClass.OnStop
        TTable.StopRxTx()
    End Sub

    ''' <summary>
    ''' Returns the Records of the selected rows in list order, growing the array by one slot per
    ''' row. With no selection it returns Nothing rather than an empty array.
    ''' </summary>
    Public Function GetSelected() As Record()
        Dim wRecords As Record() = Nothing
        Dim c As Integer = 0
        For Each item As ListViewItem In Me.ListView1.SelectedItems
            Dim r As Record = DirectCast(item.Tag, Record)
            If wRecords Is Nothing Then
                ReDim wRecords(0)
            Else
                ReDim Preserve wRecords(c)
            End If
            wRecords(c) = r
            c += 1
        Next
        Return wRecords
    End Function

    ''' <summary>
    ''' Finds records that no other table references (zero entries from Table.Orphans) and, after
    ''' confirmation, sets each one not already "NULL" to "NULL". If anything changed, the list is
    ''' rebuilt and the table is saved at once through OkPressed.
    ''' </summary>
    Private Sub cmdCompact_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdCompact.Click
        Dim wOrphans(Me.TTable.Records.Count - 1) As Integer
        Dim Number As Integer = Table.Orphans(Me.TTable.IDDatabase, m_IDScale, Me.TTable, wOrphans)
        If Number > 0 Then
            Dim prompt As String
            If Number > 1 Then
                prompt = String.Format(FMain.Dictionary.GetText("TXT_NOT_REFERENCEDS", dtxt_not_referenceds), Number.ToString)
            Else
                prompt = FMain.Dictionary.GetText("TXT_NOT_REFERENCED", dtxt_not_referenced)
            End If
            If MessageBox.Show(prompt, Dallaza.Product.ProductName, MessageBoxButtons.YesNo, MessageBoxIcon.Question) = DialogResult.Yes Then
                Dim ter As Boolean = False
                For x As Integer = 0 To wOrphans.Length - 1
                    If wOrphans(x) = 0 AndAlso Me.TTable.Records(x).Value <> "NULL" Then
                        Me.TTable.Records(x).Value = "NULL"
                        ter = True
                    End If
                Next
                If ter Then
                    UpdateListview()
                    OkPressed(Nothing, Nothing)
                End If
            End If
        Else
            MessageBox.Show(FMain.Dictionary.GetText("TXT_NO_ORPHANS", dtxt_no_orphans), Dallaza.Product.ProductName, MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
        End If
    End Sub

    ''' <summary>
    ''' Runs once per form: the timer is disabled first so the long transfer below cannot tick
    ''' again. On a port failure the form closes with mTxRxOk still false.
    ''' </summary>
    Private Sub tmrTxRx_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles tmrTxRx.Tick
        Dim wSerialPort As SerialPort
        Dim wScanPort As New ScanPort
        tmrTxRx.Enabled = False
        mTxRxOk = False
        Dim m As New Scale(m_IDScale)
        If Not wScanPort.Verify_Port(m.Version, True, mCheckFwVersion, False) Then
            If wScanPort.WasOpen = False Then wScanPort.FoundSerialPort.Close()
            Me.Close()
            Exit Sub
        End If
        Me.lblProgress.Text = ""
        Me.ProgressBar1.Visible = True
        Me.lblProgress.Visible = True
        wSerialPort = wScanPort.FoundSerialPort
        Dim reopenPort As Boolean = False
        ' For broadcast sends the port is closed, switched to the broadcast address and reopened.
        ' reopenPort tells the cleanup to restore the address.
        If mSendTables OrElse mSend Then
            If mBroadcast Then
                wSerialPort.Close()
                wSerialPort.Port232.SetBroadcastAddress()
                wSerialPort.Open()
                reopenPort = True
            End If
        End If
        cmdCancel.Visible = True
        If mSendTables Then
            mLastDir = TLastDir.DIRECTION_TX
            mStopEnabled = True
            mRxTxIndex = 0
            Dim tab As Table
            Dim result As Boolean = True
            ' Each table is selected in the list as it is sent and becomes TTable, so progress
            ' events come from it. A failed write or a stop ends the run, and result and Stopped
            ' from the last table handled decide the success message.
            For Each tab In mTables
                For taxin As Integer = 0 To ListView1.Items.Count - 1
                    ListView1.Items(taxin).Selected = False
                Next
                ListView1.Items(mRxTxIndex).Selected = True
                TTable = tab
                result = TTable.Write(wSerialPort, Nothing, mBroadcast)
                If Not result Then
                    Exit For
                End If
                If TTable.Stopped Then Exit For
                mRxTxIndex += 1
            Next
            cmdCancel.Visible = False
            lblProgress.Text = ""
            Me.ProgressBar1.Visible = False
            If result AndAlso Not TTable.Stopped AndAlso mPrompt Then
                MessageBox.Show(Me, FMain.Dictionary.GetText("TXT_TXALL_SUCCESSFULLY", dtxt_txall_successfully), FMain.Dictionary.GetText("TXT_TABLE_WRITING", DTXT_TABLE_WRITING), MessageBoxButtons.OK, MessageBoxIcon.Information)
                mTxRxOk = True
            End If
        ElseIf mReceiveTables Then
            mLastDir = TLastDir.DIRECTION_RX
            mStopEnabled = True
            mRxTxIndex = 0
            Dim tab As Table
            Dim result As Boolean = True
            ' Same pattern as sending, using Read for each table.
            For Each tab In mTables
                For taxin As Integer = 0 To ListView1.Items.Count - 1
                    ListView1.Items(taxin).Selected = False
                Next
                ListView1.Items(mRxTxIndex).Selected = True
                TTable = tab
                result = TTable.Read(wSerialPort)
                If Not result Then Exit For
                If TTable.Stopped Then Exit For
                mRxTxIndex += 1
            Next
            cmdCancel.Visible = False
            lblProgress.Text = ""
            Me.ProgressBar1.Visible = False
            If result AndAlso Not TTable.Stopped Then
                If mPrompt Then MessageBox.Show(Me, FMain.Dictionary.GetText("TXT_RXALL_SUCCESSFULLY", dtxt_rxall_successfully), FMain.Dictionary.GetText("TXT_TABLE_READING", DTXT_TABLE_READING), MessageBoxButtons.OK, MessageBoxIcon.Information)
                mTxRxOk = True
            End If
        ElseIf mSend Then
            mLastDir = TLastDir.DIRECTION_TX
            mStopEnabled = True
            ' Passes mToinsert as the records to write, together with the broadcast flag.
            If TTable.Write(wSerialPort, mToinsert, mBroadcast) Then
                cmdCancel.Visible = False
                lblProgress.Text = ""
                Me.ProgressBar1.Visible = False
                If Not TTable.Stopped AndAlso mPrompt Then
                    MessageBox.Show(Me, FMain.Dictionary.GetText("TXT_TXALL_SUCCESSFULLY", dtxt_txall_successfully), FMain.Dictionary.GetText("TXT_TABLE_WRITING", DTXT_TABLE_WRITING), MessageBoxButtons.OK, MessageBoxIcon.Information)
                    mTxRxOk = True
                End If
            End If
        Else
            ' Receive mode reads each listed record one by one and saves each as soon as it
            ' arrives. This path uses mStop, not OnStop.
            MMain.CommunicationFlag = True
            mLastDir = TLastDir.DIRECTION_RX
            mStopSingleEnabled = True
            Dim op As Integer = 1
            Dim recnum As Integer = ListView1.Items.Count
            ProgressBar1.Maximum = recnum
            Dim c As Record
            Dim ContinuePrompt As Boolean = True
            Dim CodePage As Integer = m.GetCodePage()
            Dim recCounter As Integer = 0
            For Each TForm As ListViewItem In Me.ListView1.Items
                If mStop Then
                    ContinuePrompt = False
                    Exit For
                End If
                VisProgressLabel(op, recnum)
                op = op + 1
                c = TTable.Records(DirectCast(TForm.Tag, Record).Index)
                Dim retrycount As Integer = 3
                Dim retry As Boolean = False
                Do
                    ' On success the record is saved and counted. mTxRxOk becomes true after any
                    ' success, but it is cleared again at the end if the loop was stopped or timed
                    ' out.
                    If c.Read(TTable.Index, wSerialPort, CodePage) Then
                        c.Save()
                        recCounter += 1
                        retry = False
                        ListView1.Items(TForm.Index) = c(Nothing)
                        ProgressBar1.Value() += 1
                        Application.DoEvents()
                        If wSerialPort.Port232.Port = 0 Then
                            System.Threading.Thread.Sleep(10)
                        End If
                        mTxRxOk = True
                    Else
                        If (retrycount > 0) Then
                            retrycount = retrycount - 1
                            retry = True
                            BelmeTix.Scale.WaitScaleReady(wSerialPort)
                        Else
                            MessageBox.Show(Me, FMain.Dictionary.GetText("TXT_DB_TIMEOUT", DTXT_DB_TIMEOUT), FMain.Dictionary.GetText("TXT_DB_READ", DTXT_DB_READ), MessageBoxButtons.OK, MessageBoxIcon.Error)
                            ContinuePrompt = False
                            Exit For
                        End If
                    End If
                Loop While retry
            Next
            If Not ContinuePrompt Then mTxRxOk = False
            ' UpdateCustomerDate is called only when at least one record was received and saved.
            If recCounter > 0 Then
                TTable.UpdateCustomerDate()
            End If
            cmdCancel.Visible = False
            lblProgress.Text = ""
            Me.ProgressBar1.Visible = False
            If ContinuePrompt AndAlso mPrompt Then
                MessageBox.Show(Me, FMain.Dictionary.GetText("TXT_RXALL_SUCCESSFULLY", dtxt_rxall_successfully), FMain.Dictionary.GetText("TXT_TABLE_READING", DTXT_TABLE_READING), MessageBoxButtons.OK, MessageBoxIcon.Information)
            End If
            MMain.CommunicationFlag = False
        End If


        ' The flag is held while the port is restored. After a broadcast send the address is
        ' reverted and the port reopened only if it was open before; otherwise the port is closed
        ' if WasOpen is false.
        MMain.CommunicationFlag = True
        If reopenPort Then
            wSerialPort.Close()
            wSerialPort.Port232.RestoreIPAddress()
            If wScanPort.WasOpen Then wSerialPort.Open()
        Else
            If Not wScanPort.WasOpen Then
                wScanPort.FoundSerialPort.Close()
            End If
        End If
        MMain.CommunicationFlag = False
        Me.Close()
    End Sub

    ''' <summary>
    ''' During a multi-table run a user click would move the selection, so this puts it back on the
    ''' table being transferred.
    ''' </summary>
    Private Sub ListView1_MouseClick(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles ListView1.MouseClick
        If mSendTables OrElse mReceiveTables Then
            If mRxTxIndex >= 0 Then
                For taxin As Integer = 0 To ListView1.Items.Count - 1
                    ListView1.Items(taxin).Selected = False
                Next
                ListView1.Items(mRxTxIndex).Selected = True
            End If
        End If
    End Sub

    ''' <summary>
    ''' Copy accepts exactly one selected row and stores its list index, which paste uses as an
    ''' index into Records.
    ''' </summary>
    Private Sub btnCopyRecord_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnCopyRecord.Click
        If Me.ListView1.SelectedItems.Count = 1 Then
            mCopiedRecord = ListView1.SelectedItems(0).Index
        End If
    End Sub

    ''' <summary>
    ''' Pasting writes the copied Value into the selected record and saves that record and the
    ''' customer date immediately, unlike edits, which wait for OK. Pasting a record onto itself
    ''' does nothing.
    ''' </summary>
    Private Sub btnPasteRecord_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnPasteRecord.Click
        If Me.ListView1.SelectedItems.Count = 1 Then
            Dim toCopy As Record = Me.TTable.Records(mCopiedRecord)
            Dim toexc As Record = DirectCast(ListView1.SelectedItems(0).Tag, Record)
            If toCopy.Index <> toexc.Index Then
                Me.TTable.Records(toexc.Index).Value = toCopy.Value
                Me.TTable.Records(toexc.Index).Save()
                Me.TTable.UpdateCustomerDate()
                ListView1.Items(ListView1.SelectedIndices(0)) = Me.TTable.Records(toexc.Index)(Nothing)
                EnableSave(True)
            End If
        End If
    End Sub

    ''' <summary>
    ''' A name that does not end in .csv or .xml, in any letter case, gets .csv appended: "data"
    ''' becomes "data.csv", while "list.XML" stays as it is and is exported as XML.
    ''' </summary>
    Private Sub btnExport_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnExport.Click
        If Me.dlgSave.ShowDialog() = DialogResult.OK Then
            Dim fName As String = dlgSave.FileName
            If fName.Length < 4 OrElse (fName.Substring(fName.Length - 4, 4).ToUpper(Globalization.CultureInfo.InvariantCulture) <> ".CSV" AndAlso fName.Substring(fName.Length - 4, 4).ToUpper(Globalization.CultureInfo.InvariantCulture) <> ".XML") Then
                fName += ".csv"
            End If
            EnableButton(False, True)
            ProgressBar1.Maximum = TTable.Records.Count
            ProgressBar1.Value = 0
            mLastDir = TLastDir.EXPORTING
            If fName.Substring(fName.Length - 4, 4).ToUpper(Globalization.CultureInfo.InvariantCulture) = ".CSV" Then
                TTable.ExportCsv(fName)
            Else
                TTable.ExportXml(fName)
            End If
            EnableButton(True, False)
        End If
    End Sub

    ''' <summary>
    ''' Asks before the file dialog because importing replaces local records. If SearchHeadings
    ''' returns Nothing, the import stops and nothing changes.
    ''' </summary>
    Private Sub btnImport_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnImport.Click
        If MessageBox.Show(FMain.Dictionary.GetText("TXT_TABLE_ASK_LOCAL_CLEAR", DTXT_TABLE_ASK_LOCAL_CLEAR), Dallaza.Product.ProductName, MessageBoxButtons.YesNo, MessageBoxIcon.Question) = DialogResult.Yes Then
            Dim fn As String
            Dim fields() As String = Nothing
            If Me.dlgOpen.ShowDialog() = DialogResult.OK Then
                fn = dlgOpen.FileName
                fields = TTable.SearchHeadings(fn)
                If fields IsNot Nothing Then
                    EnableButton(False, True)
                    ProgressBar1.Maximum = TTable.Records.Count
                    ProgressBar1.Value = 0
                    mLastDir = TLastDir.IMPORTING
                    TTable.ImportCsv(fn, fields)
                    UpdateListview()
                    EnableButton(True, False)
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Case-insensitive prefix search on the second column. It scans from the row after the
    ''' selection to the end, then wraps to the start through the selected row: with 10 rows and row
    ''' 3 selected it checks rows 4 to 9, then 0 to 3. With no selection, or with the last row
    ''' selected, it starts after row 0.
    ''' </summary>
    Private Sub SearchButton_Click(ByVal Sender As Object, ByVal e As EventArgs)
        Dim targetname As String = mSearchTextBox.Text.ToLower(System.Globalization.CultureInfo.InvariantCulture)
        If targetname <> "" Then
            Dim currentselected As Integer = -1
            If ListView1.SelectedItems.Count > 0 Then currentselected = Me.ListView1.SelectedIndices(0)
            If currentselected < 0 OrElse currentselected >= ListView1.Items.Count - 1 Then
                currentselected = 0
            End If
            For ty As Integer = currentselected + 1 To ListView1.Items.Count - 1
                If ListView1.Items(ty).SubItems(1).Text.ToLower(Globalization.CultureInfo.InvariantCulture).StartsWith(targetname) Then
                    ListView1.SelectedItems.Clear()
                    ListView1.Items(ty).Selected = True
                    ListView1.Items(ty).EnsureVisible()
                    ListView1.FocusedItem = ListView1.Items(ty)
                    ListView1.Focus()
                    Return
                End If
            Next
            If currentselected >= 0 AndAlso ListView1.Items.Count > 0 Then
                For ty As Integer = 0 To currentselected
                    If ListView1.Items(ty).SubItems(1).Text.ToLower(Globalization.CultureInfo.InvariantCulture).StartsWith(targetname) Then
                        ListView1.SelectedItems.Clear()
                        ListView1.Items(ty).Selected = True
                        ListView1.Items(ty).EnsureVisible()
                        ListView1.FocusedItem = ListView1.Items(ty)
                        ListView1.Focus()
                        Return
                    End If
                Next
            End If
            ' When nothing matches, the selection is cleared and focus moves to the first row.
            ListView1.SelectedItems.Clear()
            ListView1.FocusedItem = ListView1.Items(0)
        End If
    End Sub

#End Region
End Class
