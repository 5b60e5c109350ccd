' Part of the UData user control that handles the record editing, transfer and preview commands.
' Menu handlers act on mSelectedObject, mSelectedObjects and mParentSelectedObject. Each one that
' changes a record first asks Table.Orphans whether other tables reference it, then saves the
' record and redraws the list through ShowLVData. Cut and copy share one clipboard slot,
' mCopiedRecord, which PasteRecord reads. The preview side rewrites and recolours RTFData while
' repainting is suspended. A timer asks for a preview only after typing pauses, and mLastPlot
' prevents unchanged text from being plotted again. The Load routines fill the macro,
' display-format and character lists used while editing a print vector.
Imports System.Linq
Imports Dallaza.Dictionary
Imports Dallaza.FileTypes
Imports ScintillaNET

Partial Public Class UData
    Inherits System.Windows.Forms.UserControl

    ''' <summary>
    ''' Each DTXT_ constant is the default text passed to FMain.Dictionary.GetText. Its key is the
    ''' same name without the leading D, for example TXT_TABLE_ASK_DELETE.
    ''' </summary>
    Private Const DTXT_TABLE_ASK_DELETE As String = "The operation will clear the selected records on the PC. Do you wish to go on?"
    Private Const DTXT_TABLE_DELRECORD As String = "Delete record(s)"
    Private Const DTXT_TABLE_ASK_DELETE_REFRECS As String = "Some of the selected records are referenced by other tables." & vbCrLf & "Do you wish to go on?"
    Private Const DTXT_TABLE_SCALE_RECCLEAR As String = "The operation will clear the selected records on the scale. Do you wish to go on?"
    Private Const DTXT_TABLE_TXRECORD As String = "Transmit record(s)"
    Private Const DTXT_TABLE_ASK_CLEAR_SELECTED As String = "The operation will clear the selected records. Do you wish to go on?"
    Private Const DTXT_TABLE_RXRECORD As String = "Receive record(s)"
    Private Const DTXT_REFERENCED_RECORD_PREV As String = "Either the selected record or the previous one is referenced by another table. Continue?"
    Private Const DTXT_REFERENCED_RECORD_NEXT As String = "Either the selected record or the following one is referenced by another table. Continue?"
    Private Const DTXT_REFERENCED_RECORD As String = "The selected record is referenced by another table. Continue?"




#Region "Copy/Cut/Paste"

    ''' <summary>
    ''' Keeps the record object exactly as given. CutRecord passes a clone, while the copy menu
    ''' passes the live selected record, so later edits to that record will appear when it is
    ''' pasted.
    ''' </summary>
    Private Sub CopyRecord(ByVal rec As Record)
        mCopiedRecord = rec
    End Sub

    Private Sub MNUCutSelectedRecord_Click(sender As Object, e As EventArgs) Handles MNUCutSelectedRecord.Click
        ' The selected object is taken as a Record. The cut, copy and paste items are expected to
        ' be offered only when a record is selected.
        Dim rec As Record = mSelectedObject
        CutRecord(rec)
    End Sub

    Private Sub MNUCopySelectedRecord_Click(sender As Object, e As EventArgs) Handles MNUCopySelectedRecord.Click
        Dim rec As Record = mSelectedObject
        CopyRecord(rec)
    End Sub

    Private Sub CutRecord(ByVal rec As Record)
        ' OrElse short-circuits, so the dialog appears only when the record is referenced. Any
        ' answer other than No lets the cut go ahead.
        If Not IsReferenced(rec, rec.Table) OrElse MessageBox.Show(FMain.Dictionary.GetText("TXT_REFERENCED_RECORD", DTXT_REFERENCED_RECORD), Dallaza.Product.ProductName, MessageBoxButtons.YesNo, MessageBoxIcon.Question) <> DialogResult.No Then
            ' The clone, not rec, goes into the clipboard slot, because rec's Value is set to
            ' "NULL" right below and the copied value must survive that.
            Dim newrec As Record = rec.Clone()
            CopyRecord(newrec)
            rec.Value = "NULL"
            rec.Save()
            ShowLVData(rec.Index)
            ' The list is redrawn at the cut record's index, then the owning table's customer date
            ' is updated because the table content changed.
            rec.Table.UpdateCustomerDate()
        End If
    End Sub

    Private Sub PasteRecord(ByVal dstrec As Record)
        If Not mCopiedRecord Is Nothing Then
            ' Pasting a record onto itself, recognised by the same ID, does nothing.
            If mCopiedRecord.ID <> dstrec.ID Then
                If Not IsReferenced(dstrec, dstrec.Table) OrElse MessageBox.Show(FMain.Dictionary.GetText("TXT_REFERENCED_RECORD", DTXT_REFERENCED_RECORD), Dallaza.Product.ProductName, MessageBoxButtons.YesNo, MessageBoxIcon.Question) <> DialogResult.No Then
                    ' Only Value is copied across. The destination keeps its own ID and Index, and
                    ' it is saved before the table date and the list are refreshed.
                    dstrec.Value = mCopiedRecord.Value
                    dstrec.Save()
                    dstrec.Table.UpdateCustomerDate()
                    ShowLVData(dstrec.Index)
                End If
            End If
        End If
    End Sub

    Private Sub MNUPasteSelectedRecord_Click(sender As Object, e As EventArgs) Handles MNUPasteSelectedRecord.Click
        Dim rec As Record = mSelectedObject
        PasteRecord(rec)
    End Sub

    ''' <summary>
    ''' Builds a reference-count array with one slot per record of tbl and lets Table.Orphans fill
    ''' it. The record counts as referenced when its slot is above zero. rec.Index must lie between
    ''' 0 and Records.Count - 1. The whole table is scanned on every call.
    ''' </summary>
    Private Function IsReferenced(ByVal rec As Record, ByVal tbl As Table) As Boolean
        Dim reflist(tbl.Records.Count - 1) As Integer
        Table.Orphans(tbl.IDDatabase, tbl.IDScale, tbl, reflist)

        Dim ref As Boolean = False
        If reflist(rec.Index) > 0 Then
            ref = True
        End If

        Return ref
    End Function

#End Region


    Private Sub MNUUpSelectedRecord_Click(ByVal Sender As Object, ByVal e As System.EventArgs) Handles MNUUpSelectedRecord.Click
        ' The record's position is read from the text in the first column and parsed as an
        ' integer. Moving up swaps the record with the one at index - 1.
        Dim oldindex = Integer.Parse(mSelectedObject(Nothing).SubItems(0).Text)
        Dim newindex = oldindex - 1

        Dim rec As Record = mSelectedObject
        Dim parentTable As Table = rec.Table
        Dim ref1 As Boolean = IsReferenced(rec, parentTable)
        Dim reclower As Record = parentTable.Records.Item(newindex)
        Dim ref2 As Boolean = IsReferenced(reclower, parentTable)

        ' AndAlso binds tighter than OrElse. The swap happens silently when neither record is
        ' referenced; otherwise it happens only if the user answers Yes. Both records are checked
        ' because both change position.
        If Not ref1 AndAlso Not ref2 OrElse MessageBox.Show(FMain.Dictionary.GetText("TXT_REFERENCED_RECORD_PREV", DTXT_REFERENCED_RECORD_PREV), Dallaza.Product.ProductName, MessageBoxButtons.YesNo, MessageBoxIcon.Question) = DialogResult.Yes Then
            parentTable.ExchangeRecords(oldindex, newindex)
            ' The list is redrawn at newindex, which is where the moved record now sits.
            ShowLVData(newindex)
        End If
    End Sub


    Private Sub MNUDownSelectedRecord_Click(ByVal Sender As Object, ByVal e As System.EventArgs) Handles MNUDownSelectedRecord.Click
        ' Same as the move-up handler, but the record is swapped with the one at index + 1.
        Dim oldindex = Integer.Parse(mSelectedObject(Nothing).SubItems(0).Text)
        Dim newindex = oldindex + 1

        Dim rec As Record = mSelectedObject
        Dim parentTable As Table = rec.Table
        Dim ref1 As Boolean = IsReferenced(rec, parentTable)
        Dim recupper As Record = parentTable.Records.Item(newindex)
        Dim ref2 As Boolean = IsReferenced(recupper, parentTable)

        If Not ref1 AndAlso Not ref2 OrElse MessageBox.Show(FMain.Dictionary.GetText("TXT_REFERENCED_RECORD_NEXT", DTXT_REFERENCED_RECORD_NEXT), Dallaza.Product.ProductName, MessageBoxButtons.YesNo, MessageBoxIcon.Question) = DialogResult.Yes Then
            parentTable.ExchangeRecords(oldindex, newindex)
            ShowLVData(newindex)
        End If
    End Sub


    ''' <summary>
    ''' Clears every selected record of the parent table after one confirmation. The reference
    ''' counts are computed once for the whole table rather than per record.
    ''' </summary>
    Private Sub MNUClearSelectedRecords_Click(sender As Object, e As EventArgs) Handles MNUClearSelectedRecords.Click
        Dim rec As Record
        rec = mSelectedObjects(1)
        Dim parentTable As Table
        parentTable = mParentSelectedObject

        Dim reflist(parentTable.Records.Count - 1) As Integer
        Table.Orphans(parentTable.IDDatabase, parentTable.IDScale, parentTable, reflist)

        Dim ref As Boolean = False
        ' mSelectedObjects is indexed from 1. The first referenced record found is enough to
        ' switch to the stronger warning, so the loop stops there.
        For i As Integer = 1 To mSelectedObjects.Count
            Dim index As Integer = mSelectedObjects(i).Index
            If reflist(index) > 0 Then
                ref = True
                Exit For
            End If
        Next

        Dim msg = FMain.Dictionary.GetText("TXT_TABLE_ASK_DELETE", DTXT_TABLE_ASK_DELETE)
        If ref Then
            msg = FMain.Dictionary.GetText("TXT_TABLE_ASK_DELETE_REFRECS", DTXT_TABLE_ASK_DELETE_REFRECS)
        End If

        ' The Error icon is shown on both the plain and the referenced-records message.
        If MessageBox.Show(Me, msg, FMain.Dictionary.GetText("TXT_TABLE_DELRECORD", DTXT_TABLE_DELRECORD), MessageBoxButtons.YesNo, MessageBoxIcon.Error) = DialogResult.Yes Then
            ' Indices are collected before the list is rebuilt, because ShowLVData() drops the
            ' current selection.
            Dim affected As New List(Of Integer)
            ' Write all changes on database
            For Each rec In mSelectedObjects
                affected.Add(rec.Index)
                ' A record is cleared by setting Value to "NULL" and saving it. Its slot in the
                ' table stays, so its index remains valid for the re-selection below.
                rec.Value = "NULL"
                rec.Save()
            Next
            ' The customer date is updated once for the batch rather than once per record.
            parentTable.UpdateCustomerDate()
            ' Assume that all items are on same table
            rec = mSelectedObjects(1)
            ShowLVData()
            ' Re-select objects
            For Each item As Integer In affected
                ' LVData items are indexed by record index, so each stored index selects the same
                ' row again after the rebuild.
                LVData.Items(item).Selected = True
            Next
        End If
    End Sub

    ''' <summary>
    ''' Public so it can be called from outside the menu. It does nothing unless at least one object
    ''' is selected and the parent is a Table. The selection is copied into an ArrayList and handed
    ''' to Table.SendItem together with the broadcast flag.
    ''' </summary>
    Public Sub SendSelectedRecords(Optional ByVal broadcast As Boolean = False)
        If Not mSelectedObjects Is Nothing AndAlso mSelectedObjects.Count > 0 AndAlso Not mParentSelectedObject Is Nothing AndAlso TypeOf mParentSelectedObject Is Table Then
            If MessageBox.Show(Me, FMain.Dictionary.GetText("TXT_TABLE_SCALE_RECCLEAR", DTXT_TABLE_SCALE_RECCLEAR), FMain.Dictionary.GetText("TXT_TABLE_TXRECORD", DTXT_TABLE_TXRECORD), MessageBoxButtons.YesNo, MessageBoxIcon.Question) = DialogResult.Yes Then
                Dim parentTable As Table = mParentSelectedObject
                ' Obtain selected items
                Dim records As New ArrayList()
                For Each rec As Record In mSelectedObjects
                    records.Add(rec)
                Next

                parentTable.SendItem(records, broadcast)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Sends without broadcast. The broadcast menu item below calls the same routine with True.
    ''' </summary>
    Private Sub MNUTxSelectedRecords_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles MNUTxSelectedRecords.Click
        SendSelectedRecords()
    End Sub

    Private Sub MNUTxSelectedRecordsBroadcast_Click(sender As Object, e As EventArgs) Handles MNUTxSelectedRecordsBroadcast.Click
        SendSelectedRecords(True)
    End Sub

    ''' <summary>
    ''' Uses the same guard and copying as SendSelectedRecords. After confirmation,
    ''' Table.ReceiveItem gets the records, and the list is redrawn from index 0 only when that call
    ''' returns True.
    ''' </summary>
    Public Sub ReceiveSelectedRecords()
        If Not mSelectedObjects Is Nothing AndAlso mSelectedObjects.Count > 0 AndAlso Not mParentSelectedObject Is Nothing AndAlso TypeOf mParentSelectedObject Is Table Then
            If MessageBox.Show(Me, FMain.Dictionary.GetText("TXT_TABLE_ASK_CLEAR_SELECTED", DTXT_TABLE_ASK_CLEAR_SELECTED), FMain.Dictionary.GetText("TXT_TABLE_RXRECORD", DTXT_TABLE_RXRECORD), MessageBoxButtons.YesNo, MessageBoxIcon.Question) = DialogResult.Yes Then
                Dim parentTable As Table = mParentSelectedObject
                ' Obtain selected items
                Dim records As New ArrayList()
                For Each rec As Record In mSelectedObjects
                    records.Add(rec)
                Next

                If parentTable.ReceiveItem(records) Then
                    ShowLVData(0)
                End If
            End If
        End If
    End Sub

    Private Sub MNURxSelectedRecords_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles MNURxSelectedRecords.Click
        ReceiveSelectedRecords()
    End Sub

    ''' <summary>
    ''' Every selected object is taken as a Table and the parent as a Database. An FTable is built
    ''' for the database's scale, and the tables are sent under the database name.
    ''' </summary>
    Private Sub SendSelectedTables(ByVal broadcast As Boolean)
        Dim tables As New ArrayList()
        Dim tbl As Table
        For Each tbl In mSelectedObjects
            tables.Add(tbl)
        Next
        Dim db As Database = mParentSelectedObject
        Dim ct As New FTable(db.IDScale)
        ct.SendTables(db.Name, tables, Nothing, broadcast)
    End Sub

    Private Sub MNUTxSelectedTables_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles MNUTxSelectedTables.Click
        SendSelectedTables(False)
    End Sub

    Private Sub MNUTxSelectedTablesBroadcast_Click(sender As Object, e As EventArgs) Handles MNUTxSelectedTablesBroadcast.Click
        SendSelectedTables(True)
    End Sub

    ''' <summary>
    ''' Mirror of SendSelectedTables for receiving. It passes the database name, the collected
    ''' tables and the fixed arguments True and Nothing to FTable.ReceiveTables.
    ''' </summary>
    Private Sub MNURxSelectedTables_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles MNURxSelectedTables.Click
        Dim tables As New ArrayList()
        Dim tbl As Table
        For Each tbl In mSelectedObjects
            tables.Add(tbl)
        Next
        Dim db As Database = mParentSelectedObject
        Dim ct As New FTable(db.IDScale)
        ct.ReceiveTables(db.Name, tables, True, Nothing)
    End Sub

#Region "Preview (Macro + Special Chars)"

#Region "Macro Preview"

    ''' <summary>
    ''' Suspends layout and sends WM_SETREDRAW with zero so that the many selection changes made
    ''' while colouring are not painted one by one. It must always be followed by StartRefreshRtf,
    ''' or the box stays frozen.
    ''' </summary>
    Private Sub StopRefreshRTf()
        RTFData.SuspendLayout()
        SendMessage(RTFData.Handle, WM_SETREDRAW, IntPtr.Zero, IntPtr.Zero)
    End Sub

    ''' <summary>
    ''' Resumes layout, turns redraw back on with wParam 1, and forces a Refresh so that the changes
    ''' made while painting was off become visible.
    ''' </summary>
    Private Sub StartRefreshRtf()
        RTFData.ResumeLayout()
        Dim wpParam = New IntPtr(1)
        SendMessage(RTFData.Handle, WM_SETREDRAW, wpParam, IntPtr.Zero)
        RTFData.Refresh()
    End Sub

    ' this procedure must be only called when printvector.havemacros
    ' returns true. It has been inserted to be called from print
    ' procedures
    Private Sub HighlightRtfMacros()

        ' First everything is reset to plain text colour, background and regular font, so colours
        ' left by an earlier pass do not linger. Empty text skips this step.
        If RTFData.Text.Length > 0 Then
            RTFData.SelectionStart = 0
            RTFData.SelectionLength = RTFData.Text.Length
            RTFData.SelectionColor = COLOR_TEXT
            RTFData.SelectionBackColor = RTFData.BackColor
            RTFData.SelectionFont = New Font(RTFData.Font, FontStyle.Regular)
            RTFData.SelectionLength = 0
            RTFData.SelectionStart = 0
        End If

        InitProgress(RTFData.Text.Length)
        ' Macro IDs are checked against the selected print vector's scale, so mSelectedObject must
        ' be a PrintVector here.
        Dim pv As PrintVector = mSelectedObject

        Dim data As String = RTFData.Text
        Dim start As Integer = 0

        ' Each pass finds the next "@[" and the first "]" after start, both as 1-based InStr
        ' offsets into data.Substring(start). The scan stops when either is missing or the "]"
        ' comes before the "@[". Example: data "ab@[12]cd", start 0 gives macrostart 3 and
        ' macroend 7. The selection then covers positions 2 to 6, "@[12]", macroFound is "12", and
        ' start moves to 7.
        While start < data.Length
            ' find macro
            Dim macrostart = InStr(data.Substring(start), "@[")
            If macrostart <= 0 Then
                Exit While
            End If
            RTFData.SelectionStart = start + macrostart - 1

            Dim macroend = InStr(data.Substring(start), "]")
            If macroend <= 0 OrElse macroend <= macrostart Then
                Exit While
            End If
            RTFData.SelectionLength = macroend - macrostart + 1
            Dim alterColor As Boolean = True

            ' The substring skips the two opening characters and drops the closing bracket,
            ' leaving only the macro body. In the "@[12]" example that is Substring(4, 2) = "12".
            Dim macroFound As String = data.Substring(start + macrostart + 1, macroend - macrostart - 2)

            Dim macrodot = InStr(macroFound, ";")
            Dim selectionColor As Color
            If macrodot > 0 Then
                ' macro with parameters
                Dim macronumber As Integer
                Dim macroparam As Integer
                ' A parameterised macro such as "12;5" has its ";" at macrodot 3. That gives
                ' number "12" from Substring(0, 2) and parameter "5" from Substring(3). Both parts
                ' must parse as integers and the ";" must not be the last character; otherwise the
                ' macro is coloured as wrong.
                If Integer.TryParse(macroFound.Substring(0, macrodot - 1), macronumber) AndAlso macrodot < macroFound.Length AndAlso Integer.TryParse(macroFound.Substring(macrodot), macroparam) Then
                    ' Check that exists on macro list and change color
                    Dim exists As Boolean = False
                    ' The macro number alone decides the colour: a number known in the scale's
                    ' macro list gets the parameter colour, and an unknown one gets the unknown
                    ' colour. The parameter value itself is not checked.
                    For Each mac As Macro In pv.Scale.Macros
                        If mac.ID = macronumber Then
                            exists = True
                            Exit For
                        End If
                    Next
                    If exists Then
                        selectionColor = COLOR_MACRO_PARAM
                    Else
                        selectionColor = COLOR_MACRO_UNKNOWN
                    End If
                Else
                    selectionColor = COLOR_MACRO_WRONG
                End If

            Else
                Dim macronumber As Integer
                ' macro without parameters
                If Integer.TryParse(macroFound, macronumber) Then
                    ' macro value minor than 300 can not be position of blocks
                    If macronumber < 300 Then
                        selectionColor = COLOR_CAR_LT_32
                    Else
                        ' Check that exists on macro list and change color
                        Dim exists As Boolean = False
                        For Each mac As Macro In pv.Scale.Macros
                            If mac.ID = macronumber Then
                                exists = True
                                Exit For
                            End If
                        Next
                        If exists Then
                            selectionColor = COLOR_MACRO
                        Else
                            selectionColor = COLOR_MACRO_UNKNOWN
                        End If
                    End If
                Else
                    selectionColor = COLOR_MACRO_WRONG
                End If
            End If

            ' After colouring the macro, everything from just past its "]" to the end is set back
            ' to text colour and the default background. Each macro is therefore coloured against
            ' plain text, and nothing bleeds into the following characters.
            If alterColor Then
                RTFData.SelectionColor = selectionColor
                RTFData.SelectionStart = start + macroend
                RTFData.SelectionLength = RTFData.Text.Length - RTFData.SelectionStart
                RTFData.SelectionColor = COLOR_TEXT
                RTFData.SelectionBackColor = RTFData.BackColor
            End If
            start += macroend
            ' Progress moves one step per macro found, although InitProgress was sized to the text
            ' length.
            ManageProgress(1)
        End While


        EndProgress()
    End Sub

    ''' <summary>
    ''' mFireChanged is off while highlighting runs so that colour changes are not treated as edits,
    ''' for example by the preview timer, which checks the flag. It is set back to True afterwards,
    ''' not to its earlier value.
    ''' </summary>
    Public Sub HighlighMacrosNoChange()
        mFireChanged = False
        HighlightMacros()
        mFireChanged = True
    End Sub

    ' Macro highlight process
    Public Sub HighlightMacros()
        ' Double buffering is switched on once and left on to reduce flicker. The macro colouring
        ' runs only between the redraw stop and start calls.
        If Not Me.DoubleBuffered Then
            Me.DoubleBuffered = True
        End If
        StopRefreshRTf()
        HighlightRtfMacros()
        StartRefreshRtf()
    End Sub

#End Region

#Region "Special Chars"
    ''' <summary>
    ''' Turns the print vector's data into a readable form in which every control character becomes
    ''' a two-character token. CR and LF become "CR" and "LF"; any other control character becomes
    ''' its code as two hex digits, for example tab becomes "09". Real line breaks are added
    ''' according to pv.Term. Each token is then shown in bold white on black.
    ''' </summary>
    Private Sub HighlightSpecialChars()
        Dim visibleText As String = ""
        Dim i As Integer
        Dim startlist As New List(Of Integer)
        Dim lengthlist As New List(Of Integer)
        Dim selstart As Integer = RTFData.SelectionStart
        Dim lastc As String = ""
        Dim pv As PrintVector = mSelectedObject

        ' The untouched box text is saved first, because PreviewExe compares this text, not the
        ' token form, with mLastPlot when special characters are shown.
        mOriginalRtfText = RTFData.Text

        InitProgress(RTFData.Text.Length)

        Dim rtf As String = pv.RtfData

        ' Change pv term to CRLF when is NULL
        rtf = ReplaceCrlfBlocks(rtf)
        Dim term As String = pv.Term

        For i = 0 To rtf.Length - 1
            Dim c As Char = rtf.Chars(i)
            ' The token's start in visibleText and its length, always 2 because a code below 32
            ' needs at most two hex digits, are stored for the styling pass after the text is
            ' replaced.
            If c < " "c Then
                startlist.Add(visibleText.Length)
                lengthlist.Add(2)

                If (c = vbCr) Then
                    visibleText &= "CR"
                    ' A CR gets a visible line break when the terminator is CR, or when the
                    ' terminator is NONE and the CR is not followed by LF. With NONE, a CR LF pair
                    ' therefore breaks once, after the LF.
                    If term = "CR" OrElse (term = "NONE" AndAlso (i = rtf.Length - 1 OrElse rtf.Substring(i + 1, 1) <> vbLf)) Then
                        visibleText &= vbLf
                    End If
                ElseIf c = vbLf Then
                    visibleText &= "LF"
                    ' Example for a CRLF terminator: "A" CR LF "B" becomes "ACRLF", a line break,
                    ' then "B". The LF follows a CR, so only it adds the break, and the tokens
                    ' start at 1 and 3.
                    If term = "LF" OrElse term = "NONE" OrElse (term = "CRLF" AndAlso lastc = vbCr) Then
                        visibleText &= vbLf
                    End If
                Else
                    visibleText &= Hex(AscW(c)).PadLeft(2, "0"c)
                End If
            Else
                visibleText &= c
            End If
            lastc = c
            ManageProgress(1)
        Next

        ' Redraw stays suspended from here to StartRefreshRtf, covering the text swap, the
        ' optional macro pass and the token styling.
        StopRefreshRTf()

        RTFData.Clear()
        RTFData.Text = visibleText
        RTFData.SelectionStart = 0
        RTFData.SelectionLength = RTFData.Text.Length
        RTFData.SelectionColor = COLOR_TEXT
        RTFData.SelectionBackColor = RTFData.BackColor
        RTFData.SelectionFont = New Font(RTFData.Font, FontStyle.Regular)
        RTFData.SelectionLength = 0
        RTFData.SelectionStart = 0

        If MacrosManaged() Then
            ' The preview progress handler is detached before the macro pass, which drives its own
            ' progress through InitProgress and EndProgress.
            RemoveHandler pv.OnPreviewProgress, AddressOf ManageProgress
            HighlightRtfMacros()
        End If

        For i = 0 To startlist.Count - 1
            RTFData.SelectionStart = startlist(i)
            RTFData.SelectionLength = lengthlist(i)
            RTFData.SelectionFont = New Font(RTFData.Font, FontStyle.Bold)
            RTFData.SelectionBackColor = Color.Black
            RTFData.SelectionColor = Color.White
            ' Adjust cursor position
            If selstart >= startlist(i) Then
                selstart += lengthlist(i)
            End If
        Next
        RTFData.SelectionLength = 0
        ' Put cursor on last postion
        RTFData.SelectionStart = selstart
        RTFData.SelectionFont = New Font(RTFData.Font, FontStyle.Regular)
        RTFData.SelectionBackColor = RTFData.BackColor
        RTFData.SelectionColor = COLOR_TEXT
        StartRefreshRtf()

        EndProgress()
    End Sub
    ''' <summary>
    ''' Typing always continues in plain text colour, even right after a coloured macro. The time in
    ''' seconds since midnight is recorded so the preview timer can wait for a pause.
    ''' </summary>
    Private Sub RTFData_KeyPress_1(sender As Object, e As KeyPressEventArgs) Handles RTFData.KeyPress
        RTFData.SelectionColor = COLOR_TEXT
        mLastKeyPressTime = DateAndTime.Timer
    End Sub
#End Region

    Private Sub PreviewExe()
        If TypeOf mSelectedObject Is PrintVector Then
            ' Ensure that object has changed
            If (Not mSpecialCharsEnabled AndAlso RTFData.Text <> mLastPlot) OrElse (mSpecialCharsEnabled AndAlso mOriginalRtfText <> mLastPlot) Then
                PrintPreview(True)
                If mSpecialCharsEnabled Then
                    mLastPlot = mOriginalRtfText
                Else
                    mLastPlot = RTFData.Text
                End If
            End If
        ElseIf TypeOf mSelectedObject Is Header Then
            ' A header is compared by its string value, so a header preview is also redrawn only
            ' after a change.
            Dim headerText As String = CType(mSelectedObject, Header).StringValue()
            ' Ensure that object has changed
            If headerText <> mLastPlot Then
                PrintPreview(True)
                mLastPlot = headerText
            End If

        End If
    End Sub

    ''' <summary>
    ''' The handler runs on a timer thread. The timer is disabled during the tick so ticks cannot
    ''' overlap, and the preview is marshalled to the UI thread through Invoke. The preview needs
    ''' the print panel open, change firing on, a PrintVector or Header selected, and more than 3
    ''' seconds since the last key press. If anything throws, the timer is disposed and no further
    ''' previews run.
    ''' </summary>
    Private Sub PreviewTimer_Tick(ByVal sender As Object, ByVal e As System.Timers.ElapsedEventArgs)
        Try
            mPreviewTimer.Enabled = False
            If Not scPrint.Panel2Collapsed AndAlso mFireChanged Then
                If TypeOf mSelectedObject Is PrintVector OrElse TypeOf mSelectedObject Is Header Then
                    ' Preview only for printvector text data is changed
                    If Math.Abs(DateAndTime.Timer - mLastKeyPressTime) > 3 Then
                        Me.Invoke(mPreviewDelegate)
                    End If
                End If
            End If
            mPreviewTimer.Enabled = True
        Catch
            mPreviewTimer.Enabled = False
            mPreviewTimer.Dispose()
        End Try
    End Sub

#End Region

#Region "Macros Load"
    ' Loads searching blocks according variable search
    ' data and/or parameters

    Private Sub LoadData()
        ' Load variable data (no param)
        LoadVariableData()
        ' Load variable data (with param)
        LoadVariableDataWithParameter()
        ' Load display format
        LoadDisplayFormat()
        ' Load ascii
        LoadAscii()
        ' Load Basic
        LoadBasic("")
        ' Load Tokens
        LoadTokens("")

    End Sub

    ''' <summary>
    ''' Lists the scale's plain macros whose name contains search_text, ignoring case, or all of
    ''' them when the search is empty. These are macros with IDs from PrintBlocksStart up to, but
    ''' not including, ParameterPrintBlocksStart; a zero ParameterPrintBlocksStart means there is no
    ''' upper bound. Example: with starts 300 and 500, IDs 300 to 499 are listed. When the scale is
    ''' missing or PrintBlocksStart is not positive, the list is only cleared and mTabVisible(1) is
    ''' left unchanged.
    ''' </summary>
    Private Sub LoadVariableData(Optional ByVal search_text As String = "")
        ' compare table search contents with variable data items
        ' (first and second columns)
        ' Items will be displayed if seach data is found or
        ' if is empty
        lstVarData.Items.Clear()

        Dim sc As Scale = mEditingPrintVector.Scale

        If Not sc Is Nothing AndAlso sc.PrintBlocksStart > 0 Then
            lstVarData.BeginUpdate()
            sc.LoadMacros()
            Dim count As Integer = 0
            For Each mc As Macro In sc.Macros
                If mc.ID >= sc.PrintBlocksStart Then
                    If sc.ParameterPrintBlocksStart = 0 OrElse mc.ID < sc.ParameterPrintBlocksStart Then
                        If InStr(mc.Name.ToUpper(Globalization.CultureInfo.InvariantCulture), search_text.ToUpper(Globalization.CultureInfo.InvariantCulture)) > 0 OrElse search_text = "" Then
                            Dim suffix As String = ""
                            If mc.Terminator Then
                                suffix = " + T"
                            End If
                            Dim lvi As ListViewItem = lstVarData.Items.Add(mc.ID.ToString)
                            lvi.SubItems.Add(mc.Name + suffix)
                            ' The tag holds the macro's preview text. Macros flagged as
                            ' terminators get " + T" appended to both the name and the tag.
                            lvi.Tag = mc.Preview + suffix
                            count += 1
                        End If
                    End If
                End If
            Next
            ' The tab is shown only when at least one macro matched.
            If count > 0 Then
                mTabVisible(1) = True
            Else
                mTabVisible(1) = False
            End If
            lstVarData.EndUpdate()
            lstVarData.Refresh()
        End If
    End Sub
    ''' <summary>
    ''' Drops everything from each "&lt;" to the next "&gt;" and writes a CR for every "&gt;", so
    ''' tag boundaries become line breaks. Example: "&lt;b&gt;x&lt;/b&gt;" becomes CR, x, CR. A
    ''' "&gt;" with no matching "&lt;" also yields a CR.
    ''' </summary>
    Private Function RemoveHtmlTags(ByVal html As String) As String
        Dim result As String = ""
        Dim marked As Boolean = False

        For i As Integer = 0 To html.Length - 1
            If html.Chars(i) = "<" Then
                marked = True
            ElseIf html.Chars(i) = ">" Then
                marked = False
                result &= vbCr
            Else
                If Not marked Then
                    result &= html.Chars(i)
                End If
            End If
        Next

        Return result
    End Function

    ''' <summary>
    ''' Lists named macros with IDs at or above ParameterPrintBlocksStart. A macro is shown when its
    ''' name contains search_text, when the search is empty, or, if search_in_help is set, when its
    ''' help text contains the search. All of these matches ignore case.
    ''' </summary>
    Private Sub LoadVariableDataWithParameter(Optional ByVal search_text As String = "", Optional ByVal search_in_help As Boolean = False)
        ' compare table search contents with variable data items
        ' (first and second columns)
        ' also searches on macro help (html data)
        ' Items will be displayed if seach data is found or
        ' if is empty
        lstVarDataParam.Items.Clear()

        If Not mEditingPrintVector Is Nothing AndAlso Not mEditingPrintVector.Scale Is Nothing AndAlso mEditingPrintVector.Scale.ParameterPrintBlocksStart > 0 Then
            Dim sc As Scale = mEditingPrintVector.Scale

            sc.LoadMacros()

            lstVarDataParam.BeginUpdate()
            For Each mc As Macro In sc.Macros
                If mc.ID >= sc.ParameterPrintBlocksStart Then
                    If mc.Name <> "" Then
                        Dim description As String
                        Dim text_description As String
                        ' HTML help takes priority over the plain parameter description. Its tags
                        ' are stripped from "<body" onward, or from the start if there is no body
                        ' tag, to get searchable text. The item's tag keeps the unstripped
                        ' description.
                        If mc.HtmlParameterDescription <> "" Then
                            description = mc.HtmlParameterDescription
                            Dim start As Integer = description.ToLower().IndexOf("<body")
                            If start < 0 Then start = 0
                            text_description = description.Substring(start)
                            text_description = RemoveHtmlTags(text_description)
                        Else
                            description = mc.ParamaterDescription
                            text_description = description
                        End If
                        If InStr(mc.Name.ToUpper(Globalization.CultureInfo.InvariantCulture), search_text.ToUpper(Globalization.CultureInfo.InvariantCulture)) > 0 OrElse search_text = "" OrElse (search_in_help AndAlso InStr(text_description.ToLower(), search_text.ToLower()) > 0) Then
                            Dim lvi As ListViewItem = lstVarDataParam.Items.Add(mc.ID.ToString)
                            lvi.SubItems.Add(LTrim(mc.Name))
                            lvi.Tag = description
                        End If
                    End If
                End If
            Next
            lstVarDataParam.EndUpdate()
            lstVarDataParam.Refresh()
        End If
    End Sub

    ''' <summary>
    ''' Fills the display-format list only when the scale reports a non-empty display format and its
    ''' display commands load. Matching is on the description only. In every other case
    ''' mTabVisible(3) is set to False and the previous items are left in the list. This routine
    ''' never sets that flag to True.
    ''' </summary>
    Private Sub LoadDisplayFormat(Optional ByVal search_text As String = "")
        ' compare table search contents with displayformat data items
        ' (first and second columns)
        ' Items will be displayed if seach data is found or
        ' if is empty

        If Not mEditingPrintVector Is Nothing AndAlso Not mEditingPrintVector.Scale Is Nothing Then
            Dim sc As Scale = mEditingPrintVector.Scale
            If sc IsNot Nothing Then
                Dim dcform As List(Of Integer) = sc.DisplayFormat()
                If Not dcform Is Nothing AndAlso dcform.Count > 0 Then
                    sc.LoadDisplayFormatCommands()
                    If Not sc.DisplayCommands Is Nothing AndAlso sc.DisplayCommands.Count > 0 Then
                        lstDisplayFormat.Items.Clear()
                        lstDisplayFormat.BeginUpdate()
                        For Each df As DisplayCommand In sc.DisplayCommands
                            Dim idx As Integer = df.Index
                            Dim value As String = df.Description
                            If InStr(value.ToUpper(Globalization.CultureInfo.InvariantCulture), search_text.ToUpper(Globalization.CultureInfo.InvariantCulture)) > 0 OrElse search_text = "" Then
                                Dim lvi As ListViewItem
                                ' Command index 0 is listed as "W"; all others show their index.
                                ' The tag holds the DisplayCommand itself.
                                If df.Index = 0 Then
                                    lvi = lstDisplayFormat.Items.Add("W")
                                Else
                                    lvi = lstDisplayFormat.Items.Add(df.Index.ToString)
                                End If
                                lvi.SubItems.Add(value)
                                lvi.Tag = df
                            End If
                        Next
                        lstDisplayFormat.EndUpdate()
                        lstDisplayFormat.Refresh()
                    Else
                        mTabVisible(3) = False
                    End If
                Else
                    mTabVisible(3) = False
                End If
            Else
                mTabVisible(3) = False
            End If
        Else
            mTabVisible(3) = False
        End If

    End Sub

    Private Sub LoadAscii()
        ' Printers whose name contains the standard ASCII name, ignoring case, get a fixed table
        ' of codes 0 to 127. Every row shows the character, its decimal code and its unpadded hex
        ' code.
        If mEditingPrintVector.PrinterObj.Name.ToUpper(Globalization.CultureInfo.InvariantCulture).Contains(Printer.STANDARD_ASCII.ToUpper(Globalization.CultureInfo.InvariantCulture)) Then
            ' Standard ascii
            lstAscii.Items.Clear()
            For i As Integer = 0 To 127
                Dim car As Integer = i
                Dim char_value As String = Chr(car)
                Dim lvi As ListViewItem = lstAscii.Items.Add(char_value)
                lvi.Font = New Font("Arial Unicode MS", 11)
                lvi.SubItems.Add(car.ToString)
                lvi.SubItems.Add(Hex(car))
            Next
        Else
            ' Other printers get 256 characters rendered through the printer's ViewString. On page
            ' 1 the codes are offset by mAsciiFirstPageValue * 256; for example, a first-page
            ' value of 129 gives codes 33024 to 33279.
            Dim enc As System.Text.Encoding = System.Text.Encoding.GetEncoding(mEditingPrintVector.PrinterObj.CodePage)
            lstAscii.Items.Clear()
            For i As Integer = 0 To 255
                Dim car As Integer = i
                If mAsciiPage = 1 Then
                    car = mAsciiFirstPageValue * 256 + car
                End If
                Dim char_value As String = mEditingPrintVector.PrinterObj.ViewString(ChrW(car))
                If mAsciiPage = 0 Then
                    ' On page 0 of a multibyte code page, codes above 127 that render as "?" are
                    ' marked "MB". On page 1 any "?" is shown blank.
                    If Not enc.IsSingleByte AndAlso i > 127 AndAlso char_value = "?" Then char_value = "MB"
                Else
                    If char_value = "?" Then char_value = ""
                End If
                Dim lvi As ListViewItem = lstAscii.Items.Add(char_value)
                lvi.Font = New Font("Arial Unicode MS", 11)
                lvi.SubItems.Add(car.ToString)
                lvi.SubItems.Add(Hex(car))
            Next
        End If
    End Sub
#End Region
End Class
