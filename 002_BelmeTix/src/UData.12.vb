' Reacts to edits in a print-format editor and exposes its clipboard, search and replace commands
' to the hosting form. The field and option handlers share the flags mFireChanged and mChanged.
' While mFireChanged is set, a change marks the control dirty, many handlers reset mLastPlot to
' empty, and PrintFormatChanged is raised with the selected object. Printer and terminator changes
' rebuild PrinterObj or rewrite the editor text, then refresh highlighting, ruler and tabs.
' Clipboard and search commands go to the Scintilla editor, the rich text box, the record list or
' the node tree, depending on what is visible, focused or selected, and the replace dialog calls
' back into the same text search.
Imports System.Drawing.Printing
Imports System.Windows.Forms
Imports Dallaza
Imports Dallaza.Instruments
Imports Dallaza.Communication
Imports Dallaza.Dictionary
Imports System.IO
Imports System.Text
Imports ScintillaNET

Partial Public Class UData
    Inherits System.Windows.Forms.UserControl


#Region "Events"


    ''' <summary>
    ''' Builds an HTML help page listing the scale's print formats, writes it to help.html in the
    ''' startup folder, shows it in FHtmlHelp and copies the dialog's Selected value into txtNumber.
    ''' Without a scale or formats, the page has only the heading, help text and function title,
    ''' with no table.
    ''' </summary>
    Private Sub btnFormatHelp_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnFormatHelp.Click
        Dim hd As String = FMain.Dictionary.GetText("TXT_PRN_FORMATS_HELP", DTXT_PRN_FORMATS_HELP)
        Dim ct As String = ""
        ' n caps the table at 10 rows; further formats flow into extra columns.
        Dim n As Integer = 10
        Dim styles As String = ""
        If mEditingPrintVector.Scale IsNot Nothing AndAlso _
            mEditingPrintVector.Scale.PrintFormats IsNot Nothing AndAlso _
            mEditingPrintVector.Scale.PrintFormats.Count > 0 Then
            styles = "<style type=""text/css"">table {border-collapse:collapse;border:1px solid black;font-size:x-small;}th, td {border:1px solid black;padding:3px}h1 {margin-bottom:0px;}h2 {margin-bottom:0px;}</style>"
            ct = "<table>"
            ' nn is the number of rows used and mm the number of columns, ceil(count / n). For
            ' example, 23 formats give nn = 10 and mm = 2 + 1 = 3, while 7 formats give nn = 7 and
            ' mm = 1.
            Dim nn As Integer = If(mEditingPrintVector.Scale.PrintFormats.Count > n, n, mEditingPrintVector.Scale.PrintFormats.Count)
            Dim mm As Integer = mEditingPrintVector.Scale.PrintFormats.Count \ n
            If mm * n < mEditingPrintVector.Scale.PrintFormats.Count Then
                mm += 1
            End If
            For i As Integer = 0 To nn - 1
                ct += "<tr>"
                For j As Integer = 0 To mm - 1
                    ' Cells are filled in column-major order, so row i, column j shows format
                    ' nn*j+i. With 23 formats, row 0 shows 0, 10 and 20, and row 3 shows 3 and 13,
                    ' because k = 23 is past the end and produces no cell.
                    Dim k As Integer = nn * j + i
                    If k < mEditingPrintVector.Scale.PrintFormats.Count() Then
                        ' Entries whose Index equals PrintVector.BASIC_VECTOR are left out without
                        ' an empty cell, so that row has one cell fewer.
                        If mEditingPrintVector.Scale.PrintFormats(k).Index <> PrintVector.BASIC_VECTOR Then
                            ' The index is zero-padded to three digits (7 becomes "007") and
                            ' followed by the description.
                            Dim t1 As String = mEditingPrintVector.Scale.PrintFormats(k).Index.ToString("D3") + " " + _
                                mEditingPrintVector.Scale.PrintFormats(k).Description
                            ' Each entry is wrapped in an anchor that carries the format index in
                            ' a value attribute. Its onclick returns false, so clicking does not
                            ' navigate to "insert".
                            Dim ti As String = String.Format("<A href=""insert"" value=""{0}"" class=""insert"" onclick=""return false;"">", mEditingPrintVector.Scale.PrintFormats(k).Index)
                            ct += "<td>" + ti + t1 + "</A></td>"
                        End If
                    End If
                Next
                ct += "</tr>"
            Next i
            ct += "</table>"
        End If

        Dim t As String = "<h1>" + FMain.Dictionary.GetText("TXT_PRN_FORMAT_NO", DTXT_PRN_FORMAT_NO) + "</h1>"
        Dim f As String = "<h2>" + FMain.Dictionary.GetText("TXT_PRN_FUNCTION", DTXT_PRN_FUNCTION) + "</h2>"
        ' CrLf pairs in the dictionary help text become <br/>, so its line breaks survive in HTML.
        Dim html As String = "<html><body>" + styles + t + hd.Replace(ControlChars.CrLf, "<br/>") + "<br/><br/>" + f + ct + "</body></html>"
        Dim fn As String = Application.StartupPath + "\help.html"
        ' The page is regenerated on every click, replacing any earlier help.html, so it reflects
        ' the scale currently being edited.
        If File.Exists(fn) Then
            File.Delete(fn)
        End If

        File.WriteAllText(fn, html, Encoding.Unicode)
        Dim uri As String = "file:///" + fn
        uri = uri.Replace("\", "/")
        Dim fh As New FHtmlHelp(FMain.Dictionary.GetText("TXT_PRN_FORMAT_NO", DTXT_PRN_FORMAT_NO), uri)
        fh.ShowDialog()
        Dim res As String = fh.Selected
        ' An empty Selected value leaves the current number untouched.
        If res <> "" Then
            txtNumber.Text = res
        End If
    End Sub


    ''' <summary>
    ''' The four text handlers share one pattern. They act only while mFireChanged is set, so text
    ''' written while it is cleared (as during the terminator reload below) is not counted as an
    ''' edit. Any exception thrown by a PrintFormatChanged listener is caught here, so it does not
    ''' escape the text-change event.
    ''' </summary>
    Private Sub txtName_TextChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles txtName.TextChanged
        If mFireChanged Then
            mChanged = True
            Try
                RaiseEvent PrintFormatChanged(mSelectedObject)
            Catch ex As Exception
            End Try
        End If
    End Sub


    ''' <summary>
    ''' Same dirty-and-notify pattern as txtName_TextChanged.
    ''' </summary>
    Private Sub txtNumber_TextChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles txtNumber.TextChanged
        If mFireChanged Then
            mChanged = True
            Try
                RaiseEvent PrintFormatChanged(mSelectedObject)
            Catch ex As Exception
            End Try
        End If
    End Sub


    ''' <summary>
    ''' Fires for typed printer names as well as list picks. The printer object itself is rebuilt
    ''' only in cboPrinter_SelectedIndexChanged.
    ''' </summary>
    Private Sub cboPrinter_TextChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles cboPrinter.TextChanged
        If mFireChanged Then
            mChanged = True
            Try
                RaiseEvent PrintFormatChanged(mSelectedObject)
            Catch ex As Exception
            End Try
        End If
    End Sub


    ''' <summary>
    ''' Same dirty-and-notify pattern as txtName_TextChanged.
    ''' </summary>
    Private Sub txtNotes_TextChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles txtNotes.TextChanged
        If mFireChanged Then
            mChanged = True
            Try
                RaiseEvent PrintFormatChanged(mSelectedObject)
            Catch ex As Exception
            End Try
        End If
    End Sub


    ''' <summary>
    ''' Inserts the header of the printer command selected in lstPrinterCommands as a chain of @[n]
    ''' macros, one per UTF-16 character code, coloured as macro text. A two-character header with
    ''' codes 27 and 64 becomes "@[27]@[64]". The item's Tag must be a valid index into
    ''' PrinterCommands. With no selection or an empty header, nothing is inserted.
    ''' </summary>
    Private Sub btnInsertCommand_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnInsertCommand.Click
        If lstPrinterCommands.SelectedItems.Count > 0 Then
            Dim id As Integer = lstPrinterCommands.SelectedItems(0).Tag
            Dim hdr As String = mEditingPrintVector.PrinterObj.PrinterCommands(id).Header
            Dim s As String = ""
            If hdr.Length > 0 Then
                For i As Integer = 0 To hdr.Length - 1
                    Dim v As Integer = AscW(hdr.Substring(i, 1))
                    s += "@[" + v.ToString + "]"
                Next
                InsertToRtf(COLOR_MACRO, s)
            End If
        End If

    End Sub


    ''' <summary>
    ''' Copies the numeric column count from the combo into PrinterObj.PresentColumns; non-numeric
    ''' text is ignored. cboPrinter_SelectedIndexChanged also calls this handler directly with
    ''' Nothing arguments, to apply the current value to a freshly created printer object.
    ''' </summary>
    Private Sub cboPrinterColumns_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cboPrinterColumns.SelectedIndexChanged
        Dim columns As Integer
        If mFireChanged AndAlso Integer.TryParse(cboPrinterColumns.Text, columns) Then
            mEditingPrintVector.PrinterObj.PresentColumns = columns
            mLastPlot = ""
            mChanged = True
            RaiseEvent PrintFormatChanged(mSelectedObject)
        End If

    End Sub


    Private Sub cboTerminator_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cboTerminator.SelectedIndexChanged
        If mFireChanged Then
            mChanged = True
            Try
                ' Every item except the last is a terminator name; the last item means no
                ' terminator and is stored as "NONE".
                mTerminator = IIf(cboTerminator.SelectedIndex < cboTerminator.Items.Count - 1, cboTerminator.Text, "NONE")
                Dim ask_replace As Boolean = False
                ' The user is asked only when the stored terminator differs from the new one and
                ' is not NONE. Term still holds the old value here because it is assigned just
                ' afterwards. The format arguments are an empty string, then the old and the new
                ' terminator.
                If mEditingPrintVector.Term <> mTerminator AndAlso
                    mEditingPrintVector.Term.ToUpper(Globalization.CultureInfo.InvariantCulture) <> "NONE" AndAlso
                    MessageBox.Show(String.Format(mDictionary.GetText("TXT_ASK_CHANGE_PRNTERM", DTXT_ASK_CHANGE_PRNTERM), "", mEditingPrintVector.Term, mTerminator),
                                    Product.ProductName, MessageBoxButtons.YesNo, MessageBoxIcon.Question) = Windows.Forms.DialogResult.Yes Then
                    ask_replace = True
                End If
                mEditingPrintVector.Term = mTerminator
                ' When MacrosManaged returns true, the editor text is rewritten. Each Lf held by
                ' the box is expanded to the previous terminator's text, and @[13] and @[10]
                ' macros become literal CR and LF characters. If the user agreed, each occurrence
                ' of the old terminator text is then replaced by the new one before ToRtf reloads
                ' the box.
                If MacrosManaged() Then
                    Dim txt As String = RTFData.Text.Replace(ControlChars.Lf, GetTerminator(mPrevTerminator))
                    txt = ReplaceCrlfBlocks(txt)
                    If ask_replace Then
                        Dim t1 As String = GetTerminator(mPrevTerminator)
                        Dim t2 As String = GetTerminator(mTerminator)
                        txt = txt.Replace(t1, t2)
                    End If
                    ' mFireChanged is cleared around the reload, so handlers guarded by it do not
                    ' treat the rewrite as a user edit. It must be set again afterwards, or later
                    ' edits would no longer mark the control changed.
                    mFireChanged = False
                    RTFData.Clear()
                    RTFData.Text = ToRtf(txt, True)
                    HighlightMacros()
                    mFireChanged = True
                    ' Caret returns to the start and the ruler is rebuilt for the reloaded text.
                    RTFData.SelectionStart = 0
                    RTFData.SelectionLength = 0
                    RTFSetPosition(0)
                    CreateRuler()
                End If
                mLastPlot = ""
                ' mPrevTerminator records which terminator the current text uses, so the next
                ' change converts from the right one.
                mPrevTerminator = mTerminator
                RaiseEvent PrintFormatChanged(mSelectedObject)
            Catch ex As Exception
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Walks through "@[...]" macros from left to right. Only @[13] and @[10] are replaced, by a
    ''' literal CR or LF; other macros and text are copied unchanged. For example,
    ''' "A@[13]@[10]B@[27]" becomes "A" + CR + LF + "B@[27]". A macro with no closing bracket ends
    ''' the scan, and the remainder is appended as is.
    ''' </summary>
    Private Function ReplaceCrlfBlocks(ByVal txt As String) As String
        Dim res As String = ""
        Do
            Dim n As Integer = txt.IndexOf("@[")
            ' Scanning ends when no "@[" is left or the remaining text is shorter than four
            ' characters.
            If n >= 0 AndAlso txt.Length >= 4 Then
                ' m is the distance from just after "@[" to the first "]", the length of the macro
                ' body; -1 means there is no closing bracket.
                Dim m As Integer = txt.Substring(n + 2).IndexOf("]")
                If m > 0 Then
                    Dim i As Integer
                    If Integer.TryParse(txt.Substring(n + 2, m), i) Then
                        If i = 13 OrElse i = 10 Then
                            ' convert macro to text
                            res += txt.Substring(0, n)
                            res += ChrW(i)
                            ' Consumes "@[", the m body characters and "]". With n = 1 and m = 2,
                            ' six characters of "A@[13]..." are consumed.
                            txt = txt.Substring(n + 2 + m + 1)
                        Else
                            ' not modifier key
                            res += txt.Substring(0, n + 2 + m + 1)
                            txt = txt.Substring(n + 2 + m + 1)
                        End If
                    Else
                        ' A non-numeric body such as "@[x]" is kept whole.
                        res += txt.Substring(0, n + 2 + m + 1)
                        txt = txt.Substring(n + 2 + m + 1)
                    End If
                ElseIf m = 0 Then
                    ' "@[]" has an empty body; it is copied verbatim and the scan moves three
                    ' characters past its start.
                    res += txt.Substring(0, n + 3)
                    txt = txt.Substring(n + 3)
                Else
                    Exit Do
                End If
            Else
                Exit Do
            End If
        Loop
        res += txt
        Return res
    End Function


    ''' <summary>
    ''' Sets the enabled state of the first NewLineChars entry whose value is CR from the check box.
    ''' If the printer has no such entry, nothing changes and no event is raised.
    ''' </summary>
    Private Sub chkCR_CheckedChanged(ByVal sender As System.Object,
                                     ByVal e As System.EventArgs) _
                                     Handles chkCR.CheckedChanged
        If mFireChanged Then
            Dim s As String = ControlChars.Cr
            For i As Integer = 0 To mEditingPrintVector.PrinterObj.NewLineChars.Length - 1
                If mEditingPrintVector.PrinterObj.NewLineChars(i).value = s Then
                    mEditingPrintVector.PrinterObj.NewLineChars(i).enabled = chkCR.Checked
                    mLastPlot = ""
                    mChanged = True
                    RaiseEvent PrintFormatChanged(mSelectedObject)
                    Exit For
                End If
            Next
        End If
    End Sub


    ''' <summary>
    ''' LF counterpart of chkCR_CheckedChanged, with the same first-match rule.
    ''' </summary>
    Private Sub chkLF_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles chkLF.CheckedChanged
        If mFireChanged Then
            Dim s As String = ControlChars.Lf
            For i As Integer = 0 To mEditingPrintVector.PrinterObj.NewLineChars.Length - 1
                If mEditingPrintVector.PrinterObj.NewLineChars(i).value = s Then
                    mEditingPrintVector.PrinterObj.NewLineChars(i).enabled = chkLF.Checked
                    mLastPlot = ""
                    mChanged = True
                    RaiseEvent PrintFormatChanged(mSelectedObject)
                    Exit For
                End If
            Next
        End If
    End Sub


    ''' <summary>
    ''' Paints the ruler bitmap mRuler prepared by CreateRuler. Resizing the control and scrolling
    ''' RTFData horizontally both rebuild it, so it moves with the text.
    ''' </summary>
    Private Sub picRuler_Paint(ByVal sender As System.Object, ByVal e As System.Windows.Forms.PaintEventArgs) Handles picRuler.Paint
        If mRuler IsNot Nothing Then
            e.Graphics.DrawImage(mRuler, 0, 0)
        End If
    End Sub


    Private Sub UData_Resize(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Resize
        CreateRuler()
    End Sub


    ''' <summary>
    ''' Polled on each timer tick. Zoom is forced back to 1, so a zoom change lasts only until the
    ''' next tick. Undo and redo availability comes from SciEditor when the edited vector is Basic
    ''' and from RTFData otherwise, and UndoEnable and RedoEnable are raised on every tick, even
    ''' when nothing changed.
    ''' </summary>
    Private Sub trmRTBox_Tick(ByVal sender As Object, ByVal e As EventArgs) Handles trmRTBox.Tick

        If RTFData.ZoomFactor <> 1 Then
            RTFData.ZoomFactor = 1
        End If
        If mEditingPrintVector IsNot Nothing Then
            Dim can_undo As Boolean
            Dim can_redo As Boolean
            If TypeOf mEditingPrintVector Is Basic Then
                can_undo = SciEditor.UndoRedo.CanUndo
                can_redo = SciEditor.UndoRedo.CanRedo
            Else
                can_undo = RTFData.CanUndo
                can_redo = RTFData.CanRedo
            End If
            RaiseEvent UndoEnable(can_undo)
            RaiseEvent RedoEnable(can_redo)
        End If

    End Sub


    Private Sub RTFData_HScroll(ByVal sender As Object, ByVal e As EventArgs) Handles RTFData.HScroll
        CreateRuler()
    End Sub


    ''' <summary>
    ''' Rebuilds the printer object after a printer choice. For "GENERIC", compared trimmed and
    ''' case-insensitively, the name is the uppercased name of the GenericPrinter selected in
    ''' cboLanguage, and the language combo is enabled. Any other text is used directly as the name.
    ''' The vector's options are reapplied to the new object through ManagePrinterOptions.
    ''' </summary>
    Private Sub cboPrinter_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cboPrinter.SelectedIndexChanged
        If mFireChanged Then
            If cboPrinter.Text.Trim.ToUpper(Globalization.CultureInfo.InvariantCulture) = "GENERIC" Then
                mEditingPrintVector.Printer = CType(cboLanguage.SelectedItem, Printer.GenericPrinter).Name.ToUpper(Globalization.CultureInfo.InvariantCulture)
                cboLanguage.Enabled = True
            Else
                mEditingPrintVector.Printer = cboPrinter.Text
                cboLanguage.Enabled = False
            End If
            mEditingPrintVector.PrinterObj = New Printer(mEditingPrintVector.Printer)
            mEditingPrintVector.PrinterObj.ManagePrinterOptions(mEditingPrintVector.Options)

            ' Printers with a Columns definition get the preview pane and tab 5; for other
            ' printers both are hidden.
            If mEditingPrintVector.PrinterObj.Columns IsNot Nothing Then

                scPrint.Panel2Collapsed = False
                lblPreview.Text = mDictionary.GetText("TXT_PRN_PPREVIEW", DTXT_PRN_PPREVIEW) ' Preview lines as segmented by scale
                lblPreview.Visible = True
                scPrint.IsSplitterFixed = False
                ' A nearly closed splitter, at 5 or less, is moved to 200 when the preview is
                ' shown.
                If scPrint.SplitterDistance <= 5 Then
                    scPrint.SplitterDistance = 200
                End If
                ' Calling the column handler applies the combo's column count to the new
                ' PrinterObj, which has replaced the object it was previously set on.
                cboPrinterColumns_SelectedIndexChanged(Nothing, Nothing)
                mTabVisible(5) = True
                LoadPrinter()
                mLastPlot = ""
                mPreviewTimer.Enabled = True
            Else
                scPrint.Panel2Collapsed = True
                lblPreview.Visible = False
                mTabVisible(5) = False
            End If
            ' For either kind of printer, SetTabPrintVisibility then applies mTabVisible and
            ' LoadAscii runs.
            SetTabPrintVisibility()
            LoadAscii()
        End If
    End Sub


    ''' <summary>
    ''' When raw mode is checked, the whole text is recoloured COLOR_TEXT and the selection
    ''' collapsed; when unchecked, HighlightMacros restores macro colouring. The preview plot is
    ''' reset only while the preview pane is shown.
    ''' </summary>
    Private Sub chkRaw_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles chkRaw.CheckedChanged
        If mFireChanged Then
            mChanged = True
            If Not chkRaw.Checked Then
                HighlightMacros()
            Else
                If RTFData.Text.Length > 0 Then
                    RTFData.SelectionStart = 0
                    RTFData.SelectionLength = RTFData.Text.Length
                    RTFData.SelectionColor = COLOR_TEXT
                    RTFData.SelectionLength = 0
                End If
            End If

            If Not scPrint.Panel2Collapsed Then
                mLastPlot = ""
            End If
            RaiseEvent PrintFormatChanged(mSelectedObject)
        End If
    End Sub


#End Region


#Region "Exported"

    ''' <summary>
    ''' Clipboard commands choose a target. With a PrintVector selected, they use SciEditor if it is
    ''' visible and RTFData otherwise. Otherwise they need exactly one selected LVData item whose
    ''' Tag is a Record; SetSelectedObjects runs first, and mSelectedObject is then cast to Record
    ''' and linked to mParentSelectedObject before CutRecord.
    ''' </summary>
    Public Sub Cut()
        If mSelectedObject IsNot Nothing AndAlso TypeOf mSelectedObject Is PrintVector Then
            If SciEditor.Visible Then
                If SciEditor.Clipboard.CanCut Then
                    SciEditor.Clipboard.Cut()
                End If
            Else
                RTFData.Cut()
            End If
        ElseIf LVData.SelectedItems.Count = 1 Then
            Dim obj As Object = LVData.SelectedItems(0).Tag
            If obj IsNot Nothing AndAlso TypeOf obj Is Record Then
                SetSelectedObjects()
                Dim rec As Record = CType(mSelectedObject, Record)
                ' Forzar asignación de tabla
                rec.Table = CType(mParentSelectedObject, Table)
                CutRecord(rec)
            End If
        End If

    End Sub

    ''' <summary>
    ''' Same target selection as Cut, ending in CopyRecord for records.
    ''' </summary>
    Public Sub Copy()
        If mSelectedObject IsNot Nothing AndAlso TypeOf mSelectedObject Is PrintVector Then
            If SciEditor.Visible Then
                SciEditor.Clipboard.Copy()
            Else
                RTFData.Copy()
            End If
        ElseIf LVData.SelectedItems.Count = 1 Then
            Dim obj As Object = LVData.SelectedItems(0).Tag
            If obj IsNot Nothing AndAlso TypeOf obj Is Record Then
                SetSelectedObjects()
                Dim rec As Record = CType(mSelectedObject, Record)
                ' Forzar asignación de tabla
                rec.Table = CType(mParentSelectedObject, Table)
                CopyRecord(rec)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Text pasted into a print vector goes into RTFData through InsertToRtf in COLOR_TEXT,
    ''' whichever editor is visible.
    ''' </summary>
    Public Sub Paste()
        If mSelectedObject IsNot Nothing AndAlso TypeOf mSelectedObject Is PrintVector Then
            ' Plain text makes a round trip through the printer's encoding: it is encoded with
            ' PrinterObj.Encoding, converted to UTF-16 and decoded. Characters that encoding
            ' cannot represent come back as whatever its fallback yields. The UnicodeText branch
            ' runs only when no plain-text format is offered.
            If Clipboard.ContainsText(TextDataFormat.Text) Then
                Dim ec As Encoding = mEditingPrintVector.PrinterObj.Encoding
                Dim ef As Encoding = Encoding.Unicode
                Dim s As String = CStr(Clipboard.GetData(DataFormats.StringFormat))
                Dim t1 As Byte() = ec.GetBytes(s)
                Dim t2 As Byte() = Encoding.Convert(ec, ef, t1)
                Dim txt As String = ef.GetString(t2)
                InsertToRtf(COLOR_TEXT, txt)
            ElseIf Clipboard.ContainsText(TextDataFormat.UnicodeText) Then
                Dim s As String = CStr(Clipboard.GetData(DataFormats.UnicodeText))
                InsertToRtf(COLOR_TEXT, s)
            End If
        ElseIf LVData.SelectedItems.Count = 1 Then
            Dim obj As Object = LVData.SelectedItems(0).Tag
            If obj IsNot Nothing AndAlso TypeOf obj Is Record Then
                SetSelectedObjects()
                Dim rec As Record = CType(mSelectedObject, Record)
                ' Forzar asignación de tabla
                rec.Table = CType(mParentSelectedObject, Table)
                PasteRecord(rec)
            End If
        End If
    End Sub

    ''' <summary>
    ''' FSearch is created on first use and reused, keeping its last text and options for SearchNext
    ''' and SearchPrevious. mNewSearch marks a fresh search, so SearchNode starts from the selected
    ''' node itself.
    ''' </summary>
    Public Sub Search()
        If mFSearch Is Nothing Then
            mFSearch = New FSearch
        End If
        If mFSearch.Execute() Then
            mNewSearch = True
            SearchText(mFSearch.SearchText, mFSearch.MatchCase, Not mFSearch.Up, True)
        End If
    End Sub

    ''' <summary>
    ''' Does nothing until Search has created the dialog. Repeats the last search backwards and
    ''' offers to wrap around when nothing is found.
    ''' </summary>
    Public Sub SearchPrevious()
        If mFSearch IsNot Nothing Then
            SearchText(mFSearch.SearchText, mFSearch.MatchCase, False, True)
        End If
    End Sub

    Public Sub SearchNext()
        If mFSearch IsNot Nothing Then
            SearchText(mFSearch.SearchText, mFSearch.MatchCase, True, True)
        End If
    End Sub

    ''' <summary>
    ''' Dispatches by view. SciEditor is searched when visible and either focused or a print vector
    ''' is being edited; RTFData follows the same rule; LVData is searched when visible and focused;
    ''' the tree is searched otherwise. With prompt False, a miss in either editor shows no message.
    ''' </summary>
    Public Sub SearchText(ByVal search_text As String, ByVal match_case As Boolean, ByVal search_next As Boolean, Optional prompt As Boolean = False)

        If SciEditor.Visible AndAlso (SciEditor.Focused OrElse mEditingPrintVector IsNot Nothing) Then
            ' searching in SciEditor
            Dim sear As SearchFlags = IIf(match_case, SearchFlags.MatchCase, SearchFlags.Empty)
            Dim again As Boolean
            Dim again_all As Boolean = False
            Dim r As Range

            Dim start_pos_all As Integer
            ' At most two passes. On a miss with prompt, the user is offered a wrap to the start
            ' (forward) or the end (backward), unless the selection is already there. On Yes, the
            ' position is saved in start_pos_all and the search repeats once; a second miss
            ' restores that position and reports not found.
            Do
                again = False
                If search_next Then
                    ' forward
                    r = SciEditor.FindReplace.FindNext(search_text, False, sear)
                Else
                    'backward
                    r = SciEditor.FindReplace.FindPrevious(search_text, False, sear)
                End If
                If r IsNot Nothing AndAlso r.Length > 0 Then
                    r.Select()
                Else
                    Dim t As String = FMain.Dictionary.GetText("TXT_SEARCH_NOT_FOUND", DTXT_SEARCH_NOT_FOUND)
                    Dim m As String = String.Format(t, search_text)
                    If prompt AndAlso Not again_all Then
                        ' not found,wait for searching from beginning/end
                        If (search_next AndAlso SciEditor.Selection.Start > 0) OrElse (Not search_next AndAlso SciEditor.Selection.Start < SciEditor.Text.Length) Then
                            If search_next Then
                                t = FMain.Dictionary.GetText("TXT_SEARCH_FROM_BEGIN", DTXT_SEARCH_FROM_BEGIN)
                            Else
                                t = FMain.Dictionary.GetText("TXT_SEARCH_FROM_END", DTXT_SEARCH_FROM_END)
                            End If
                            m = String.Format(t, search_text)
                            If MessageBox.Show(m, Application.ProductName, MessageBoxButtons.YesNo, MessageBoxIcon.Question) = System.Windows.Forms.DialogResult.Yes Then
                                again = True
                                again_all = True
                                start_pos_all = SciEditor.Selection.Start
                                If search_next Then
                                    ' search from beginning
                                    SciEditor.Selection.Start = 0
                                Else
                                    ' search from end
                                    SciEditor.Selection.Start = SciEditor.Text.Length
                                End If
                                SciEditor.Selection.Length = 0
                            End If
                        Else
                            ' not found, at the end of the text, and searching from here
                            MessageBox.Show(m, Application.ProductName, MessageBoxButtons.OK, MessageBoxIcon.Error)
                        End If
                    ElseIf again_all Then
                        SciEditor.Selection.Start = start_pos_all
                        SciEditor.Selection.Length = 0
                        MessageBox.Show(m, Application.ProductName, MessageBoxButtons.OK, MessageBoxIcon.Error)
                    End If


                End If
            Loop While again
        ElseIf RTFData.Visible AndAlso (RTFData.Focused OrElse mEditingPrintVector IsNot Nothing) Then
            If search_text = "" OrElse RTFData.Text = "" Then
                Exit Sub
            End If
            RTFData.Focus()
            Dim n As Integer = -1
            Dim s As String = RTFData.Text
            ' Case-insensitive search lowercases both the copy s and search_text. Indexes found in
            ' s are then used as positions in RTFData.
            If Not match_case Then
                s = s.ToLower
                search_text = search_text.ToLower
            End If
            Dim again As Boolean
            Dim again_all As Boolean = False
            Dim start_pos_all As Integer
            Do
                again = False
                If search_next Then
                    ' Forward search starts at the end of the current selection, so the current
                    ' match is skipped.
                    n = s.IndexOf(search_text, RTFData.SelectionStart + RTFData.SelectionLength)
                Else
                    ' Backward search finds the last match that ends at or before SelectionStart.
                    ' It scans forward within [n3, SelectionStart) and keeps the latest hit. For
                    ' "abcabcabc" searched for "abc" with SelectionStart 6, it finds 0, then 3,
                    ' then nothing in an empty range, so n = 3.
                    Dim n3 As Integer = 0
                    Dim n4 As Integer = -1
                    Do
                        Dim n2 As Integer = s.IndexOf(search_text, n3, RTFData.SelectionStart - n3)
                        If n2 < 0 Then
                            Exit Do
                        Else
                            n4 = n2
                            n3 = n2 + search_text.Length
                        End If
                    Loop
                    n = n4
                End If
                If n >= 0 Then
                    RTFData.SelectionStart = n
                    RTFData.SelectionLength = search_text.Length
                Else
                    ' On a forward miss, the caret moves past the old selection and the selection
                    ' collapses. That leaves SelectionLength 0, which FReplaceReplaceAll_Click
                    ' tests to stop.
                    If search_next Then
                        RTFData.SelectionStart += RTFData.SelectionLength
                    End If
                    RTFData.SelectionLength = 0
                    Dim t As String = FMain.Dictionary.GetText("TXT_SEARCH_NOT_FOUND", DTXT_SEARCH_NOT_FOUND)
                    Dim m As String = String.Format(t, search_text)
                    If prompt AndAlso Not again_all Then
                        ' not found,wait for searching from beginning/end
                        If (search_next AndAlso RTFData.SelectionStart > 0) OrElse (Not search_next AndAlso RTFData.SelectionStart < s.Length) Then
                            If search_next Then
                                t = FMain.Dictionary.GetText("TXT_SEARCH_FROM_BEGIN", DTXT_SEARCH_FROM_BEGIN)
                            Else
                                t = FMain.Dictionary.GetText("TXT_SEARCH_FROM_END", DTXT_SEARCH_FROM_END)
                            End If
                            m = String.Format(t, search_text)
                            If MessageBox.Show(m, Application.ProductName, MessageBoxButtons.YesNo, MessageBoxIcon.Question) = System.Windows.Forms.DialogResult.Yes Then
                                again = True
                                again_all = True
                                start_pos_all = RTFData.SelectionStart
                                If search_next Then
                                    ' search from beginning
                                    RTFData.SelectionStart = 0
                                Else
                                    ' search from end
                                    RTFData.SelectionStart = s.Length
                                End If
                            End If
                        Else
                            ' not found, at the end of the text, and searching from here
                            MessageBox.Show(m, Application.ProductName, MessageBoxButtons.OK, MessageBoxIcon.Error)
                        End If
                    ElseIf again_all Then
                        RTFData.SelectionStart = start_pos_all
                        MessageBox.Show(m, Application.ProductName, MessageBoxButtons.OK, MessageBoxIcon.Error)
                    End If
                End If
            Loop While again
        ElseIf LVData.Visible AndAlso LVData.Focused Then

            SearchRecord(search_text, match_case, search_next, prompt)
        Else
            SearchNode(search_text, match_case, search_next, prompt)
        End If

    End Sub

    ''' <summary>
    ''' Searches one tree level only. The first call after Search scans the selected node's own
    ''' children from the first. Later calls scan the selected node's siblings, starting just after
    ''' it (forward) or just before it (backward). Matching is a substring test, made
    ''' case-insensitive by invariant uppercasing; there is no wrap-around, prompt is unused, and a
    ''' miss leaves the selection unchanged.
    ''' </summary>
    Public Sub SearchNode(ByVal search_text As String, ByVal match_case As Boolean, ByVal search_next As Boolean, Optional prompt As Boolean = False)
        Dim n1 As Integer
        Dim nodo As TreeNode
        If TVData.SelectedNode Is Nothing Then
            Exit Sub
        End If

        If mNewSearch Then
            ' First search, takes actual node
            mNewSearch = False
            nodo = TVData.SelectedNode
        Else
            If TVData.SelectedNode.Parent IsNot Nothing Then
                ' iterative search starts in parent
                nodo = TVData.SelectedNode.Parent
            Else
                nodo = TVData.SelectedNode
            End If
        End If


        If nodo.Nodes.Count > 0 Then
            Dim n0 As Integer = 0
            Dim n2 As Integer = nodo.Nodes.Count - 1
            Dim inc As Integer = 1
            Dim pos As Integer = -1

            Dim j As Integer = 0
            For Each k As TreeNode In nodo.Nodes
                If k Is TVData.SelectedNode Then
                    pos = j
                    Exit For
                End If
                j += 1
            Next

            ' If the selected node is the third sibling (pos 2), forward scans 3 to the last
            ' sibling and backward scans 1 then 0. If pos is 0, backward gives n0 = -1 and n2 = 0,
            ' so the loop does not run. If the selected node is not among nodo's children, pos
            ' stays -1 and all children are scanned upward, even for a backward search.
            If pos >= 0 Then
                ' search node position inside collection and start iterative search here
                n0 = pos
                If search_next Then
                    n0 = pos + 1
                Else
                    n0 = pos - 1
                    n2 = 0
                    inc = -1
                End If
            End If
            For n1 = n0 To n2 Step inc
                Dim child As TreeNode = nodo.Nodes(n1)
                Dim s As String = child.Text
                Dim st As String = search_text
                If Not match_case Then
                    st = st.ToUpper(Globalization.CultureInfo.InvariantCulture)
                    s = s.ToUpper(Globalization.CultureInfo.InvariantCulture)
                End If
                If s.Contains(st) Then
                    TVData.SelectedNode = child
                    Exit For
                End If
            Next

        End If

    End Sub


    ''' <summary>
    ''' Finds the next or previous LVData row where any subitem text, including the first column,
    ''' starts with search_text. Scanning begins one row after or before the first selected index,
    ''' or at the first or last row when nothing is selected. A match replaces the selection and is
    ''' scrolled into view; there is no wrap-around and prompt is unused.
    ''' </summary>
    Public Sub SearchRecord(ByVal search_text As String, ByVal match_case As Boolean, ByVal search_next As Boolean, Optional prompt As Boolean = False)

        ' Searching in LVData
        If LVData.Items.Count > 0 Then
            ' search in LVData
            Dim n0, n2, n1, increment As Integer
            Dim item As ListViewItem
            If search_next Then
                If LVData.SelectedIndices.Count > 0 Then
                    n0 = LVData.SelectedIndices(0) + 1
                Else
                    n0 = 0
                End If
                n2 = LVData.Items.Count - 1
                increment = 1
            Else
                If LVData.SelectedIndices.Count > 0 Then
                    n0 = LVData.SelectedIndices(0) - 1
                Else
                    n0 = LVData.Items.Count - 1
                End If
                n2 = 0
                increment = -1
            End If
            For n1 = n0 To n2 Step increment
                item = LVData.Items(n1)
                For Each subitem As ListViewItem.ListViewSubItem In item.SubItems
                    Dim s As String = subitem.Text
                    Dim rs = search_text
                    If Not match_case Then
                        rs = rs.ToUpper(Globalization.CultureInfo.InvariantCulture)
                        s = s.ToUpper(Globalization.CultureInfo.InvariantCulture)
                    End If

                    If s.StartsWith(rs) Then
                        LVData.SelectedItems.Clear()
                        item.Selected = True
                        item.EnsureVisible()
                        Exit Sub
                    End If
                Next
            Next

        End If

    End Sub


    ''' <summary>
    ''' With SciEditor focused, its own find panel opens. Otherwise a single modeless FReplace is
    ''' created, tracked by mFReplaceVisible, so further requests do nothing while it is open. The
    ''' status saved when it last closed is passed in, so its settings carry over between openings.
    ''' </summary>
    Public Sub Replace()
        If SciEditor.Visible AndAlso SciEditor.Focused Then
            SciEditor.FindReplace.ShowFind()
        Else
            ' replace unavailable in RtFilter, Propertygrid and ListView
            If Not mFReplaceVisible Then
                ' let's start replace dialog
                mFReplace = New FReplace(mReplaceStatus)
                AddHandler mFReplace.FindNext, AddressOf FReplaceFindNext_Click
                AddHandler mFReplace.Replace, AddressOf FReplaceReplace_Click
                AddHandler mFReplace.ReplaceAll, AddressOf FReplaceReplaceAll_Click
                AddHandler mFReplace.CloseForm, AddressOf FReplaceCloseForm
                mFReplaceVisible = True
                mFReplace.Show()
            End If
        End If
    End Sub

    ''' <summary>
    ''' The search runs without prompt, so a miss shows no message; focus then returns to RTFData.
    ''' </summary>
    Private Sub FReplaceFindNext_Click(ByVal text As String, ByVal match_case As Boolean)
        SearchText(text, match_case, True)
        RTFData.Focus()
    End Sub

    ''' <summary>
    ''' Replaces only an existing selection, normally the match left by a previous Find Next. With
    ''' nothing selected, the click only refocuses RTFData.
    ''' </summary>
    Private Sub FReplaceReplace_Click(ByVal text As String)
        If RTFData.SelectionLength > 0 Then
            RTFData.SelectedText = text
        End If
        RTFData.Focus()
    End Sub

    ''' <summary>
    ''' Starts at the beginning of RTFData and alternates silent forward searches with replacing the
    ''' selected match, until a search leaves no selection. An empty search string does nothing.
    ''' </summary>
    Private Sub FReplaceReplaceAll_Click(ByVal toreplace As String, ByVal replace_text As String, ByVal match_case As Boolean)
        If toreplace <> "" Then
            RTFData.SelectionStart = 0
            RTFData.SelectionLength = 0
            Do
                SearchText(toreplace, match_case, True)
                If RTFData.SelectionLength > 0 Then
                    RTFData.SelectedText = replace_text
                Else
                    Exit Do
                End If
            Loop
            RTFData.Focus()
        End If
    End Sub


    ''' <summary>
    ''' Runs when the dialog closes. It clears the open flag, so Replace can create a new dialog,
    ''' and keeps the dialog's status for that next one.
    ''' </summary>
    Private Sub FReplaceCloseForm(ByVal status As FReplace.CReplaceStatus)
        mFReplaceVisible = False
        mReplaceStatus = status    ' save status
    End Sub

    ''' <summary>
    ''' RTFData.Line holds the column of the vertical guide line; 0 is written when the line is
    ''' hidden.
    ''' </summary>
    Public Sub ShowVerticalLine(ByVal show As Boolean, ByVal col As Integer)
        If show Then
            RTFData.Line = col
        Else
            RTFData.Line = 0
        End If
    End Sub


    ''' <summary>
    ''' True only when scPrint is visible, the selected object (if any) can be saved, and the
    ''' preview pane is either collapsed or has a movable splitter.
    ''' </summary>
    Public Function IsRtfDataVisible() As Boolean
        Dim vis As Boolean = True
        If mSelectedObject IsNot Nothing Then
            vis = mSelectedObject.CanSave
        End If

        Return scPrint.Visible AndAlso vis AndAlso (scPrint.Panel2Collapsed OrElse Not scPrint.IsSplitterFixed)
    End Function

    ''' <summary>
    ''' mChanged is the dirty flag set by the edit handlers above; the host resets it through
    ''' SetTextChanged.
    ''' </summary>
    Public Function IsTextChanged() As Boolean
        Return mChanged
    End Function

    Public Sub SetTextChanged(ByVal changed As Boolean)
        mChanged = changed
    End Sub


    Public Function IsLVFocused() As Boolean
        Return LVData.Focused
    End Function

    Public Sub EnableVline(ByVal enable As Boolean)
        RTFData.LineEnabled = enable
    End Sub


#End Region


End Class
