' Part of the UData user control that moves print vectors to and from a device, loads imported
' format text into either the Scintilla editor or the RTF box, and drives the two HTML help panes,
' the character-table paging and nested progress reporting. Much of it branches on
' mEditingPrintVector: when it is Nothing the selection from LVData or mSelectedObject is acted
' on, otherwise the form fields describe the vector being edited. mFireChanged is cleared while
' text and controls are filled programmatically so the change handlers stay quiet, and is set
' again afterwards. Help pages flow from SetParameterHelp or SetDisplayFormatHelp into the
' WebBrowser controls, whose DocumentCompleted handlers hook every link so clicks load linked help
' or insert text. MacroPos and BasicFunPos are small state machines that pick out the macro or
' Basic identifier around a caret position.
Imports Dallaza.Communication
Imports System.Globalization
Imports System.Text

Imports DIDASTRUCTURES
Imports Dallaza.Dictionary
Partial Public Class UData
    Inherits System.Windows.Forms.UserControl

#Region "Event"
#End Region

    ''' <summary>
    ''' Attribute read from each A element in JumpToRequestedAnchor when looking for the anchor that
    ''' btnFindDisplay_Click writes around a match.
    ''' </summary>
    Private Const DTXT_DB_NAME As String = "Name"

    ''' <summary>
    ''' Sends either the selected vectors or the one being edited. Outside edit mode it rebuilds
    ''' mSelectedObjects and reuses the menu handler that transmits selected vectors. That is the
    ''' whole multi-selection when LVData has focus with more than one row, otherwise just
    ''' mSelectedObject. In edit mode it sends a clone built from the current form, so unsaved edits
    ''' go out without being written into mEditingPrintVector.
    ''' </summary>
    Public Sub SendPrintVector()
        ' Se l'oggetto in esame non è in modifica
        If mEditingPrintVector Is Nothing Then

            ' Controllo che la listview che dispone il focus abbia ragione di inviare dati
            If (LVData.Focused AndAlso LVData.SelectedItems.Count > 1) Then
                ' Setto la selezione multipla
                mLVSelectedItem = Nothing
                SetSelectedObjects()
            Else
                ' Cancello tutti gli oggetti selezionati
                If mSelectedObjects Is Nothing Then
                    mSelectedObjects = New Collection
                Else
                    mSelectedObjects.Clear()
                End If
                ' Inserisco solo l'oggetto selezionato
                mSelectedObjects.Add(mSelectedObject, Nothing, Nothing, Nothing)
            End If

            ' The menu handler is called directly with Nothing arguments, so it must not depend on
            ' sender or e.
            MNUTxSelectedPrintVectors_Click(Nothing, Nothing)
        Else
            ' Nothing is sent if CheckPrinterData rejects the form; its first argument is False
            ' here but True in ReceivePrintVector.
            If CheckPrinterData(False, True, True) Then
                ' Viene ricreato un nuovo oggetto al fine di non alterare quello originale durante la formattazione del campo rtf
                Dim uP As PrintVector = mEditingPrintVector.Clone()
                ' More than one numbering format means the number box holds intervals: Number is
                ' set to -1 and the text and formats are stored instead. With one format the box
                ' must hold a plain integer, or CInt throws.
                If mNumFormats.Length > 1 Then
                    uP.Intervals = txtNumber.Text
                    uP.Number = -1
                    uP.Numbers = mNumFormats
                Else
                    uP.Number = CInt(txtNumber.Text)
                End If
                ' Rows come from the current editor text through ConvertRtf, not from the stored
                ' vector, so the transmitted clone reflects unsaved edits.
                uP.SetRows(ConvertRtf(Nothing))
                ' Modifico la collection dell'oggetto in modo da utilizzare la metodica dell'interface
                Dim c As New Collection
                c.Add(uP, Nothing, Nothing, Nothing)
                TransmitPrintVectors(c)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Receiving counterpart of SendPrintVector. With a multi-selection the edit state is not
    ''' consulted at all. With a single object, edit mode first copies the form fields into
    ''' mEditingPrintVector. The first argument of ReceivePrintVectors is True for the selection
    ''' paths and False for the edit path.
    ''' </summary>
    Public Sub ReceivePrintVector()
        ' Controllo che la listview che dispone il focus abbia ragione di inviare dati
        If (LVData.Focused AndAlso LVData.SelectedItems.Count > 1) Then
            ' Setto la selezione multipla
            mLVSelectedItem = Nothing
            SetSelectedObjects()

            ReceivePrintVectors(True, Nothing)
        Else
            ' Cancello tutti gli oggetti selezionati
            If mSelectedObjects Is Nothing Then
                mSelectedObjects = New Collection
            Else
                mSelectedObjects.Clear()
            End If
            ' Inserisco solo l'oggetto selezionato
            mSelectedObjects.Add(mSelectedObject, Nothing, Nothing, Nothing)

            If mEditingPrintVector Is Nothing Then
                ReceivePrintVectors(True, Nothing)
            Else
                If CheckPrinterData(True, True, True) Then
                    ' uP is the same reference as mEditingPrintVector, not a clone, so each
                    ' assignment below changes the edited object directly.
                    Dim uP As PrintVector = mEditingPrintVector
                    uP.Name = txtName.Text
                    uP.Notes = txtNotes.Text
                    ' A printer named GENERIC, compared after trimming and upper-casing, takes its
                    ' real name from the selected language entry, upper-cased the same way
                    ' cboLanguage_SelectedIndexChanged does.
                    If (cboPrinter.Text.Trim.ToUpper(CultureInfo.InvariantCulture) = "GENERIC") Then
                        uP.Printer = DirectCast(cboLanguage.SelectedItem, Printer.GenericPrinter).Name.ToUpper(CultureInfo.InvariantCulture)
                    Else
                        uP.Printer = cboPrinter.Text
                    End If
                    ' The last entry of cboTerminator is stored as NONE and any earlier entry as
                    ' its text. With four entries, index 3 gives NONE and indexes 0 to 2 give
                    ' their text; with no selection (index -1) the text is stored.
                    uP.Term = CType(IIf(cboTerminator.SelectedIndex < cboTerminator.Items.Count - 1, _
                                        cboTerminator.Text, "NONE"), String)
                    If mNumFormats.Length > 1 Then
                        uP.Intervals = txtNumber.Text
                        uP.Number = -1
                        uP.Numbers = mNumFormats
                    Else
                        uP.Number = CInt(txtNumber.Text)
                    End If
                    uP.Raw = chkRaw.Checked
                    ReceivePrintVectors(False, Nothing)
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Decodes raw format bytes from the selected vector's printer code page into a .NET string via
    ''' a UTF-16 byte conversion, then hands it to ImportAndSavePrintVactor. Does nothing unless
    ''' mSelectedObject is a PrintVector. Its PrinterObj.CodePage must be a code page that
    ''' Encoding.GetEncoding accepts.
    ''' </summary>
    Public Sub ImportAndSavePrintVactorFromBytes(ByVal format() As Byte)
        If Not mSelectedObject Is Nothing AndAlso TypeOf mSelectedObject Is PrintVector Then
            Dim ascii As Encoding = Encoding.GetEncoding(DirectCast(mSelectedObject, PrintVector).PrinterObj.CodePage)
            Dim UTF16 As New UnicodeEncoding()

            Dim aConverted() As Byte = Encoding.Convert(ascii, UTF16, format)
            Dim unicodeString As String = UTF16.GetString(aConverted)
            ImportAndSavePrintVactor(unicodeString)
        End If
    End Sub

    ''' <summary>
    ''' Loads imported format text into the editor. Outside edit mode the text is first stored in
    ''' the selected vector's RtfData and read back, so whatever that property keeps is what gets
    ''' displayed. In edit mode the text is only shown and the vector is left untouched. Basic
    ''' vectors go to the Scintilla editor and all others to the RTF box.
    ''' </summary>
    Public Sub ImportAndSavePrintVactor(ByVal format As String)
        If Not mSelectedObject Is Nothing AndAlso TypeOf mSelectedObject Is PrintVector Then
            Dim uP As PrintVector = CType(mSelectedObject, PrintVector)
            Dim rtfData As String
            If (mEditingPrintVector Is Nothing) Then
                uP.RtfData = format
                rtfData = uP.RtfData
            Else
                rtfData = format

            End If
            ' Change handlers are muted while the editor is refilled so loading does not count as
            ' a user edit.
            mFireChanged = False
            mRtfText = rtfData
            ' In this branch mFireChanged is restored before ManageScite, so changes ManageScite
            ' makes are reported. Undo history is kept only in edit mode.
            If TypeOf uP Is Basic Then
                Dim preserveUndo As Boolean = True
                If mEditingPrintVector Is Nothing Then
                    preserveUndo = False
                End If
                mFireChanged = True
                ManageScite(True, preserveUndo, False)
            Else
                ' Il texbox della grafica viene riempito con i dati opportunamente formattati
                Me.RTFData.Text = ToRtf(rtfData, MacrosManaged())
                Me.RTFData.SelectionStart = 0
                Me.RTFData.SelectionLength = 0
                RTFSetPosition(0)
                ' Viene creato un oggetto RULER di supporto per indicare la posizione in pollici nel rtfbox
                CreateRuler()
                ' Special-character highlighting takes precedence; macros are highlighted only
                ' when it is off.
                If mSpecialCharsEnabled Then
                    HighlightSpecialChars()
                ElseIf MacrosManaged() Then
                    HighlightMacros()
                End If

                mFireChanged = True
                ' The loaded text is remembered in mLastRtfData and mLastPlot is emptied, as
                ' cboLanguage_SelectedIndexChanged also does before enabling the preview timer.
                mLastRtfData = Me.RTFData.Text
                mLastPlot = ""
            End If
            ' A fresh load clears the undo buffer so the user cannot undo back to the previous
            ' vector's text. An import during editing instead marks the form changed and raises
            ' PrintFormatEdit.
            If mEditingPrintVector Is Nothing Then
                If TypeOf uP Is Basic Then
                    SciEditor.UndoRedo.EmptyUndoBuffer()
                Else
                    Me.RTFData.ClearUndo()
                End If
            Else
                mChanged = True
                RaiseEvent PrintFormatEdit()
            End If
        End If
    End Sub

    ''' <summary>
    ''' Shows or hides special characters. The Scintilla editor has native whitespace and
    ''' end-of-line display, while the RTF box highlights them instead. Turning them off rebuilds
    ''' the box from mOriginalRtfText with uniform colour, background and regular font, then
    ''' reapplies macro highlighting. The choice is kept in mSpecialCharsEnabled, which
    ''' ImportAndSavePrintVactor consults on the next load.
    ''' </summary>
    Public Sub SpecialChars(ByVal enable As Boolean)
        mSpecialCharsEnabled = enable
        mFireChanged = False

        If SciEditor.Visible Then
            SciEditor.EndOfLine.IsVisible = enable
            If enable Then
                SciEditor.Whitespace.Mode = ScintillaNET.WhitespaceMode.VisibleAlways
            Else
                SciEditor.Whitespace.Mode = ScintillaNET.WhitespaceMode.Invisible
            End If
        Else
            If enable Then
                HighlightSpecialChars()
            Else
                StopRefreshRTf()
                RTFData.Clear()
                RTFData.Text = mOriginalRtfText
                RTFData.SelectionStart = 0
                ' Selecting the whole text lets one set of Selection properties clear the
                ' formatting left by earlier highlighting; the selection is collapsed back to the
                ' start afterwards.
                RTFData.SelectionLength = RTFData.Text.Length
                RTFData.SelectionColor = COLOR_TEXT
                RTFData.SelectionBackColor = RTFData.BackColor
                RTFData.SelectionFont = New Font(RTFData.Font, FontStyle.Regular)
                RTFData.SelectionLength = 0
                RTFData.SelectionStart = 0
                If MacrosManaged() Then
                    HighlightRtfMacros()
                End If
                StartRefreshRtf()
            End If
        End If
        mFireChanged = True
    End Sub


    ''' <summary>
    ''' Progress calls can nest: a counter in mProgress tracks open operations. Only the outermost
    ''' InitProgress sets the end value, zeroes the value and reports 0. Nested calls just increment
    ''' the counter, so their endvalue is ignored and their steps add to the outer total.
    ''' ManageProgress divides by EndValue, so the outermost endvalue must not be zero.
    ''' </summary>
    Private Sub InitProgress(ByVal endvalue As Integer)
        If mProgress.NumManagements = 0 Then
            mProgress.EndValue = endvalue
            mProgress.Value = 0
            RaiseEvent OnProgress(0)
        End If
        mProgress.NumManagements += 1
    End Sub

    ''' <summary>
    ''' Each InitProgress needs one matching EndProgress; when the counter returns to zero,
    ''' OnProgress(-1) signals the end.
    ''' </summary>
    Private Sub EndProgress()
        mProgress.NumManagements -= 1
        If mProgress.NumManagements = 0 Then
            RaiseEvent OnProgress(-1)
        End If
    End Sub

    ''' <summary>
    ''' Steps are ignored when no operation is open. Integer division gives the percentage, capped
    ''' at 100: with EndValue 200 and Value reaching 45 it reports 4500 \ 200 = 22.
    ''' </summary>
    Private Sub ManageProgress(ByVal addvalue As Integer)
        If (mProgress.NumManagements > 0) Then
            mProgress.Value += addvalue
            Dim perc As Integer = mProgress.Value * 100 \ mProgress.EndValue
            If (perc > 100) Then perc = 100
            RaiseEvent OnProgress(perc)
        End If
    End Sub


    ''' <summary>
    ''' Adds vlink="blue" to the first body tag when that tag has no vlink. The tag is located on a
    ''' lower-cased copy but cut from the original, and its closing &gt; is rebuilt after the new
    ''' attribute. For example, &lt;body bgcolor="x"&gt; becomes &lt;body bgcolor="x"
    ''' vlink="blue"&gt;. Without a body tag, or without a &gt; after it, the HTML is returned
    ''' unchanged.
    ''' </summary>
    Private Function SetVlinkColor(ByVal html As String) As String
        Dim myhtml As String = html
        Dim pos As Integer = html.ToLower().IndexOf("<body")
        If pos >= 0 Then
            Dim pos2 As Integer = html.IndexOf(">", pos)
            If pos2 > 0 Then
                Dim bodytag As String = html.Substring(pos, pos2 - pos)
                If bodytag.ToLower().IndexOf("vlink") < 0 Then
                    bodytag = bodytag & " vlink=""blue"">"
                    myhtml = html.Substring(0, pos) + bodytag + html.Substring(pos2 + 1)
                End If
            End If
        End If
        Return myhtml
    End Function
    ''' <summary>
    ''' Shows a page in the parameter help browser; an empty string gives a blank page in the help
    ''' background colour. $(APPPATH) and $(XMLHELPPATH) become the startup folder and its
    ''' setups\help subfolder. The final HTML is also kept in Tag.
    ''' </summary>
    Private Sub SetParameterHelp(ByVal toload As String)
        Dim myhtml As String = "<html><body bgcolor=""#FFFFE1""></body></html>"
        If toload <> "" Then myhtml = toload

        ' set vlink color 'blue'
        myhtml = SetVlinkColor(myhtml)

        Dim mp As String = Application.StartupPath
        myhtml = myhtml.Replace("$(APPPATH)", mp)
        myhtml = myhtml.Replace("$(XMLHELPPATH)", mp + "\setups\help")
        wbrParameterHelp.DocumentText = myhtml
        wbrParameterHelp.Tag = myhtml
    End Sub

    ''' <summary>
    ''' Same preparation for the display-format pane. Tag holds the unhighlighted HTML that
    ''' btnFindDisplay_Click searches. mHtmlSearchIndex is reset so each new page is searched from
    ''' its start.
    ''' </summary>
    Private Sub SetDisplayFormatHelp(ByVal toload As String)
        Dim myhtml As String = "<html><body bgcolor=""#FFFFE1""></body></html>"
        If toload <> "" Then myhtml = toload

        ' set vlink color 'blue'
        myhtml = SetVlinkColor(myhtml)

        Dim mp As String = Application.StartupPath
        myhtml = myhtml.Replace("$(APPPATH)", mp)
        myhtml = myhtml.Replace("$(XMLHELPPATH)", mp + "\setups\help")
        wbrDisplayHelp.DocumentText = myhtml
        wbrDisplayHelp.Tag = myhtml
        mHtmlSearchIndex = 0
    End Sub

    ''' <summary>
    ''' Applies a newly chosen language to the vector being edited; it is ignored while controls are
    ''' filled programmatically, and needs mEditingPrintVector set otherwise. A fresh Printer is
    ''' built from the upper-cased name, and the vector's options are applied to it before its
    ''' Columns are checked. A printer with columns gets the preview pane, tab 5 and the preview
    ''' timer; one without has them hidden. LoadAscii then rebuilds the character table for the new
    ''' printer.
    ''' </summary>
    Private Sub cboLanguage_SelectedIndexChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles cboLanguage.SelectedIndexChanged
        If (mFireChanged) Then
            mEditingPrintVector.Printer = DirectCast(cboLanguage.SelectedItem, Printer.GenericPrinter).Name.ToUpper(CultureInfo.InvariantCulture)

            cboLanguage.Enabled = True

            mEditingPrintVector.PrinterObj = New Printer(mEditingPrintVector.Printer)
            mEditingPrintVector.PrinterObj.ManagePrinterOptions(mEditingPrintVector.Options)

            If (Not mEditingPrintVector.PrinterObj.Columns Is Nothing) Then
                scPrint.Panel2Collapsed = False
                lblPreview.Text = mDictionary.GetText("TXT_PRN_PPREVIEW", DTXT_PRN_PPREVIEW)
                lblPreview.Visible = True
                scPrint.IsSplitterFixed = False
                ' The column handler is run directly with Nothing arguments, so it must not rely
                ' on sender or e.
                cboPrinterColumns_SelectedIndexChanged(Nothing, Nothing)
                mTabVisible.Item(5) = True
                LoadPrinter()
                mLastPlot = ""
                mPreviewTimer.Enabled = True
            Else
                scPrint.Panel2Collapsed = True
                lblPreview.Visible = False
                mTabVisible.Item(5) = False
            End If

            SetTabPrintVisibility()
            LoadAscii()
            mChanged = True
            RaiseEvent PrintFormatChanged(mSelectedObject)
        End If
    End Sub

    ''' <summary>
    ''' Typing in the combo text marks the form changed. Any exception from PrintFormatChanged
    ''' subscribers is swallowed here, unlike in the SelectedIndexChanged handler.
    ''' </summary>
    Private Sub cboLanguage_TextChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cboLanguage.TextChanged
        If (mFireChanged) Then
            mChanged = True
            Try
                RaiseEvent PrintFormatChanged(mSelectedObject)
            Catch ex As Exception

            End Try
        End If
    End Sub

    Private Sub OnPrintBlocksNo(ByVal blocks As String)
        RaiseEvent PrintBlocksNo(blocks)
    End Sub

    ''' <summary>
    ''' Accepts a percentage string with or without a trailing %: "45%" raises OnProgress(45). Text
    ''' that Integer.Parse rejects is silently dropped.
    ''' </summary>
    Private Sub ShowProgress(ByVal val As String)
        If val.EndsWith("%") Then val = val.Substring(0, val.Length - 1)
        Try
            Dim i As Integer = Integer.Parse(val)
            RaiseEvent OnProgress(i)
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Turns a count into a capped percentage and reports it through the string overload. The
    ''' division here is floating point, rounded by CInt: 1 of 3 gives 33 and 2 of 3 gives 67. A
    ''' total of zero or less reports 0.
    ''' </summary>
    Private Sub ShowProgress(ByVal val As Integer, ByVal total As Integer)
        Dim percentage As Integer = 0
        If (total > 0) Then
            percentage = CInt(CSng(val / total) * 100)
            If percentage > 100 Then percentage = 100
        End If
        ShowProgress(percentage.ToString)
    End Sub


    ''' <summary>
    ''' On the first page of a multibyte code page, selecting the row labelled MB shows the button
    ''' that opens the second page, and any other single selection hides it. Single-byte code pages
    ''' and the second page leave the button as it is.
    ''' </summary>
    Private Sub lstAscii_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles lstAscii.SelectedIndexChanged
        If lstAscii.SelectedItems.Count = 1 AndAlso Not Encoding.GetEncoding(mEditingPrintVector.PrinterObj.CodePage).IsSingleByte AndAlso mAsciiPage = 0 Then
            If lstAscii.SelectedItems(0).Text = "MB" Then
                btnNextAsciiPage.Visible = True
            Else
                btnNextAsciiPage.Visible = False
            End If
        End If

    End Sub

    ''' <summary>
    ''' Stores the selected row's index in mAsciiFirstPageValue so btnPrevAsciiPage_Click can
    ''' reselect it. Then it sets page 1 before LoadAscii, which reads that page number.
    ''' </summary>
    Private Sub btnNextAsciiPage_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnNextAsciiPage.Click
        If lstAscii.SelectedItems.Count = 1 Then
            mAsciiPage = 1
            mAsciiFirstPageValue = lstAscii.SelectedItems.Item(0).Index
            LoadAscii()
            btnPrevAsciiPage.Visible = True
            btnNextAsciiPage.Visible = False
        End If
    End Sub

    ''' <summary>
    ''' Returns to page 0 and reselects the row remembered on the way forward. LoadAscii must
    ''' rebuild page 0 with the same rows for that index to point at the same entry.
    ''' </summary>
    Private Sub btnPrevAsciiPage_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnPrevAsciiPage.Click
        mAsciiPage = 0
        LoadAscii()
        lstAscii.Items(mAsciiFirstPageValue).Selected = True
        lstAscii.SelectedItems(0).EnsureVisible()
        btnPrevAsciiPage.Visible = False
        btnNextAsciiPage.Visible = True
    End Sub

    ''' <summary>
    ''' Replaces the RTF box's own Ctrl+V. The key is always marked handled, so outside edit mode
    ''' nothing is pasted, and pasted text is inserted in COLOR_TEXT without clipboard formatting.
    ''' Plain text is checked first and is round-tripped through the printer's encoding, so
    ''' characters that encoding cannot hold come back as its fallback characters. Unicode text is
    ''' used only when no plain text is offered.
    ''' </summary>
    Private Sub RTFData_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles RTFData.KeyDown
        If e.Control AndAlso e.KeyCode = Keys.V Then
            If Not mEditingPrintVector Is Nothing Then
                If Clipboard.ContainsText(TextDataFormat.Text) Then
                    Dim ascii As Encoding = mEditingPrintVector.PrinterObj.Encoding
                    Dim UTF16 As Encoding = Encoding.Unicode

                    Dim tocopystring As String = CStr(Clipboard.GetData(DataFormats.StringFormat))

                    Dim toTransform() As Byte = ascii.GetBytes(tocopystring)

                    Dim aConverted() As Byte = Encoding.Convert(ascii, UTF16, toTransform)
                    Dim unicodeString As String = UTF16.GetString(aConverted)

                    InsertToRtf(COLOR_TEXT, unicodeString)
                ElseIf Clipboard.ContainsText(TextDataFormat.UnicodeText) Then
                    Dim tocopystring As String = CStr(Clipboard.GetData(DataFormats.UnicodeText))
                    InsertToRtf(COLOR_TEXT, tocopystring)
                End If
            End If
            e.Handled = True
        End If
    End Sub

    ''' <summary>
    ''' Scrolls to each A element whose Name attribute equals anchor; with several matches the last
    ''' one ends up in view.
    ''' </summary>
    Private Sub JumpToRequestedAnchor(ByVal anchor As String)
        Dim aes As HtmlElementCollection = wbrDisplayHelp.Document.GetElementsByTagName("A")

        For Each ae As HtmlElement In aes
            If ae.GetAttribute(DTXT_DB_NAME) = anchor Then
                ae.ScrollIntoView(True)
            End If
        Next
    End Sub

    ''' <summary>
    ''' Case-insensitive find-next over the HTML kept in Tag. Each hit rebuilds the page with the
    ''' match wrapped in a green-highlighted anchor named found. It then moves mHtmlSearchIndex past
    ''' the match and sets mJumpToFoundElement so the DocumentCompleted handler scrolls there once
    ''' the page has loaded. The search runs over the HTML source, so text inside tags can match
    ''' too.
    ''' </summary>
    Private Sub btnFindDisplay_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnFindDisplay.Click
        If wbrDisplayHelp.DocumentText.Length > 0 AndAlso txtSearchDisplay.Text <> "" Then
            Dim maxloops As Integer = 1
            Dim fine As Boolean
            Dim foundAgain As Boolean = False
            ' A search that starts mid-page gets one retry from the start on a miss, but one that
            ' starts at 0 does not. Example: index 500 and no match after it, so the index resets
            ' to 0, maxloops becomes 2 and the loop runs again. A second miss restores the plain
            ' page.
            If mHtmlSearchIndex = 0 Then
                maxloops = 2
            End If
            Do
                fine = False
                Dim t As String = txtSearchDisplay.Text
                Dim testo As String = CStr(wbrDisplayHelp.Tag)
                Dim trovato As Integer = testo.ToLower.IndexOf(t.ToLower, mHtmlSearchIndex)
                If trovato >= 0 Then
                    Dim t1 As String = testo.Substring(0, trovato)
                    Dim t2 As String = testo.Substring(trovato, t.Length)
                    Dim t3 As String = testo.Substring(trovato + t.Length)
                    Dim ris As String = t1 & "<FONT style=""BACKGROUND-COLOR: #80FF80""><a name=""found"">" & t2 & "</a></FONT>" & t3
                    wbrDisplayHelp.DocumentText = ris
                    mHtmlSearchIndex = trovato + t.Length
                    foundAgain = True
                Else
                    mHtmlSearchIndex = 0
                    If maxloops < 2 Then
                        maxloops += 1
                        fine = True
                    Else
                        wbrDisplayHelp.DocumentText = testo
                    End If
                End If
            Loop While fine
            ' mJumpToFoundElement stays False when nothing matched, so the restored page is not
            ' scrolled.
            mJumpToFoundElement = foundAgain
        End If
    End Sub
    ''' <summary>
    ''' Inserts the Format text of the DisplayCommand stored in the first selected row's Tag.
    ''' </summary>
    Private Sub btnInsertDisplay_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnInsertDisplay.Click
        If lstDisplayFormat.SelectedItems.Count > 0 Then
            Dim str As String = CType(lstDisplayFormat.SelectedItems.Item(0).Tag, DisplayCommand).Format
            InsertToRtf(COLOR_TEXT, str)
        End If
    End Sub

    ''' <summary>
    ''' Fragments are wrapped in a page with the help background colour, while text already starting
    ''' with &lt;html, in any case, is used as is.
    ''' </summary>
    Private Sub ShowDisplayCommandHelp()
        If lstDisplayFormat.SelectedItems.Count > 0 Then
            Dim DispData As DisplayCommand = CType(lstDisplayFormat.SelectedItems.Item(0).Tag, DisplayCommand)
            Dim str As String = DispData.HtmlParameterDescription
            If Not str.ToLower.StartsWith("<html") Then
                str = "<html><body bgcolor=""#FFFFE1"">" & str & "</body></html>"
            End If
            SetDisplayFormatHelp(str)
        End If
    End Sub

    Private Sub lstDisplayFormat_SelectedIndexChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles lstDisplayFormat.SelectedIndexChanged
        ShowDisplayCommandHelp()
    End Sub

    ''' <summary>
    ''' Link handlers are attached on every completed load because each assignment to DocumentText
    ''' creates new elements. The pending jump is consumed here, after the load, since the found
    ''' anchor exists only in the new document.
    ''' </summary>
    Private Sub wbrDisplayHelp_DocumentCompleted(ByVal sender As Object, ByVal e As System.Windows.Forms.WebBrowserDocumentCompletedEventArgs) Handles wbrDisplayHelp.DocumentCompleted
        Dim ls As HtmlElementCollection = wbrDisplayHelp.Document.Links
        Dim l As HtmlElement
        For Each l In ls
            l.AttachEventHandler("onclick", AddressOf LinkClicked)
        Next

        If mJumpToFoundElement Then
            mJumpToFoundElement = False
            JumpToRequestedAnchor("found")
        End If
    End Sub

    ''' <summary>
    ''' Handles a click on a display-help link. The link name is the last piece of its href split on
    ''' / and :, so about:Units gives Units. It is compared case-insensitively with the Scale's
    ''' DisplayLinks, and the first match's HTML replaces the pane; no match leaves the page
    ''' unchanged. mEditingPrintVector must be set, since its Scale is read.
    ''' </summary>
    Private Sub LinkClicked(ByVal sender As Object, ByVal e As System.EventArgs)
        ' Via onclick
        Dim h As HtmlElement = wbrDisplayHelp.Document.ActiveElement
        Dim attr As String = h.GetAttribute("href")
        Dim lname As String = ""


        Dim t() As String = attr.Split(New Char() {"/"c, ":"c})
        If t.Length > 0 Then
            lname = t(t.Length - 1)
        End If

        If lname <> "" Then
            Dim backScale As Scale = mEditingPrintVector.Scale
            If Not backScale Is Nothing Then
                Dim hps As List(Of Scale.HtmlLink) = backScale.DisplayLinks
                If Not hps Is Nothing AndAlso hps.Count > 0 Then
                    For Each hp As Scale.HtmlLink In hps
                        If hp.Name.ToUpper(CultureInfo.InvariantCulture) = lname.ToUpper(CultureInfo.InvariantCulture) Then
                            Dim myhtml As String = "<html><body bgcolor=""#FFFFE1"">"
                            myhtml &= hp.Value & "</body></html>"
                            SetDisplayFormatHelp(myhtml)
                            Exit For
                        End If
                    Next
                End If
            End If

        End If
    End Sub

    ''' <summary>
    ''' Same link hooking for the parameter pane, with ParamBlockLinkClicked as the handler.
    ''' </summary>
    Private Sub wbrParameterHelp_DocumentCompleted(ByVal sender As Object, ByVal e As System.Windows.Forms.WebBrowserDocumentCompletedEventArgs) Handles wbrParameterHelp.DocumentCompleted
        Dim ls As HtmlElementCollection = wbrParameterHelp.Document.Links
        Dim l As HtmlElement
        For Each l In ls
            l.AttachEventHandler("onclick", AddressOf ParamBlockLinkClicked)
        Next
    End Sub

    ''' <summary>
    ''' Handles a click in the parameter pane. A link named insert carries its text in the value
    ''' attribute, which is passed to InsertMacroParam. Any other name is looked up in the Scale's
    ''' PrintBlockLinks as LinkClicked does. A linked value starting with &lt;html&gt; is shown as a
    ''' full page; anything else is wrapped in the default body.
    ''' </summary>
    Private Sub ParamBlockLinkClicked(ByVal sender As Object, ByVal e As System.EventArgs)
        ' Via onclick
        Dim h As HtmlElement = wbrParameterHelp.Document.ActiveElement
        Dim attr As String = h.GetAttribute("href")
        Dim lname As String = ""


        Dim t() As String = attr.Split(New Char() {"/"c, ":"c})
        If t.Length > 0 Then
            lname = t(t.Length - 1)
        End If

        If lname <> "" Then
            If lname.ToLower = "insert" Then
                Dim tocopy As String = h.GetAttribute("value")
                InsertMacroParam(tocopy)
            Else
                Dim backScale As Scale = mEditingPrintVector.Scale
                If Not backScale Is Nothing Then
                    Dim hps As List(Of Scale.HtmlLink) = backScale.PrintBlockLinks
                    If Not hps Is Nothing AndAlso hps.Count > 0 Then
                        For Each hp As Scale.HtmlLink In hps
                            If hp.Name.ToUpper(CultureInfo.InvariantCulture) = lname.ToUpper(CultureInfo.InvariantCulture) Then
                                Dim myhtml As String = "<html><body bgcolor=""#FFFFE1"">"
                                If Not hp.Value.ToLower.StartsWith("<html>") Then
                                    myhtml &= hp.Value & "</body></html>"
                                Else
                                    myhtml = hp.Value
                                End If
                                SetParameterHelp(myhtml)
                                Exit For
                            End If
                        Next
                    End If
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Double-click goes through the button so the insertion logic stays in its Click handler.
    ''' </summary>
    Private Sub lstVarDataParam_MouseDoubleClick(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles lstVarDataParam.MouseDoubleClick
        btnInsertPar.PerformClick()
    End Sub

    Private Sub lstDisplayFormat_MouseDoubleClick(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles lstDisplayFormat.MouseDoubleClick
        btnInsertDisplay.PerformClick()
    End Sub

    Private Sub lstVarDataParam_MouseClick(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles lstVarDataParam.MouseClick
        ShowDataParamHelp()
    End Sub

    ''' <summary>
    ''' Typing refilters the list only while the filter box is checked, clearing the help pane
    ''' first.
    ''' </summary>
    Private Sub txtSearchPar_TextChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles txtSearchPar.TextChanged
        If chkFilterDataPar.Checked Then
            SetParameterHelp("")
            LoadVariableDataWithParameter(txtSearchPar.Text, True)
        End If
    End Sub

    ''' <summary>
    ''' Unchecking reloads the full list with an empty filter and False; checking applies the
    ''' current search text.
    ''' </summary>
    Private Sub chkFilter_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles chkFilterDataPar.CheckedChanged
        SetParameterHelp("")
        If chkFilterDataPar.Checked Then
            LoadVariableDataWithParameter(txtSearchPar.Text, True)
        Else
            LoadVariableDataWithParameter("", False)
        End If
    End Sub

    ''' <summary>
    ''' Same pattern for the variable-data list, clearing the example box instead of the help pane.
    ''' </summary>
    Private Sub txtSearch_TextChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles txtSearch.TextChanged
        If chkFilterData.Checked Then
            txtExample.Text = ""
            LoadVariableData(txtSearch.Text)
        End If
    End Sub

    Private Sub chkFilterData_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles chkFilterData.CheckedChanged
        txtExample.Text = ""
        If chkFilterData.Checked Then
            LoadVariableData(txtSearch.Text)
        Else
            LoadVariableData("")
        End If
    End Sub

    Private Sub lstDisplayFormat_MouseClick(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles lstDisplayFormat.MouseClick
        ShowDisplayCommandHelp()
    End Sub

    Private Sub lstVarData_DoubleClick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles lstVarData.DoubleClick
        btnInsert.PerformClick()
    End Sub

    ''' <summary>
    ''' Returns the macro of the form @[digits] or @[digits;digits] that contains or directly
    ''' precedes curpos, or an empty string. From a start that is not @ it walks left over digits,
    ''' brackets and semicolons until it finds @. Then it reads forward: [, digits, an optional ;
    ''' with digits, then ]. Example: in ab@[12;3]cd with curpos 5 it rewinds to the @ at 2 and
    ''' succeeds at the ] at 8, returning Substring(2, 7) = @[12;3].
    ''' </summary>
    Private Function MacroPos(ByVal txt As String, ByVal curpos As Integer) As String
        Dim stt As MACROSTATE = MACROSTATE.START
        Dim pos As Integer = curpos
        Dim ris As String = ""
        Dim macstart As Integer = -1

        If (txt <> "") Then
            Do While stt <> MACROSTATE.OK AndAlso stt <> MACROSTATE.KO
                If pos >= 0 AndAlso pos < txt.Length Then
                    Select Case stt
                        ' START tests the character under curpos only for @, so a caret just after
                        ' the closing ] (curpos 9 in the example) still finds the macro.
                        Case MACROSTATE.START
                            If txt.Chars(pos) = "@"c Then
                                macstart = pos
                                stt = MACROSTATE.DC
                                pos += 1
                            Else
                                stt = MACROSTATE.REW
                                pos -= 1
                            End If
                        Case MACROSTATE.DC
                            If txt.Chars(pos) = "["c Then
                                stt = MACROSTATE.INV
                                pos += 1
                            Else
                                stt = MACROSTATE.KO
                            End If
                        Case MACROSTATE.INV
                            If txt.Chars(pos) = ";"c Then
                                stt = MACROSTATE.INP
                                pos += 1
                            ElseIf txt.Chars(pos) = "]"c Then
                                ' No digits are required, so @[] is accepted as well as @[12].
                                stt = MACROSTATE.OK
                            ElseIf txt.Chars(pos) < "0"c OrElse txt.Chars(pos) > "9"c Then
                                stt = MACROSTATE.KO
                            Else
                                pos += 1
                            End If
                        Case MACROSTATE.INP
                            If txt.Chars(pos) = "]"c Then
                                stt = MACROSTATE.OK
                            ElseIf txt.Chars(pos) < "0"c OrElse txt.Chars(pos) > "9"c Then
                                stt = MACROSTATE.KO
                            Else
                                pos += 1
                            End If
                        ' Rewinding fails on any character outside @, [, ], ; and digits, and
                        ' running off either end of the text fails too.
                        Case MACROSTATE.REW
                            If txt.Chars(pos) = "@"c Then
                                macstart = pos
                                stt = MACROSTATE.DC
                                pos += 1
                            ElseIf txt.Chars(pos) <> "["c AndAlso _
                                    txt.Chars(pos) <> "]"c AndAlso _
                                    txt.Chars(pos) <> ";"c AndAlso _
                                    (txt.Chars(pos) < "0"c OrElse txt.Chars(pos) > "9"c) Then
                                stt = MACROSTATE.KO
                            Else
                                pos -= 1
                            End If
                    End Select
                Else
                    stt = MACROSTATE.KO
                End If
            Loop
        End If
        ' pos rests on the closing ], so the length is pos - macstart + 1.
        If stt = MACROSTATE.OK Then
            ris = txt.Substring(macstart, pos - macstart + 1)
        End If
        Return ris
    End Function

    ''' <summary>
    ''' Returns the Basic identifier under curpos, or an empty string: a letter followed by letters
    ''' or digits, plus a trailing $ if present. Characters are tested upper-cased so lower case
    ''' counts, but the result is cut from the original text. Example: in X = LEFT$(A) with curpos 6
    ''' on F, it rewinds to L at 4 and reads forward to the $ at 8, returning LEFT$.
    ''' </summary>
    Private Function BasicFunPos(ByVal txt As String, ByVal curpos As Integer) As String
        Dim stt As BASICSTATE = BASICSTATE.START
        Dim pos As Integer = curpos
        Dim ris As String = ""
        Dim macstart As Integer = -1
        Dim c As Char
        If (txt <> "") Then
            Do While stt <> BASICSTATE.OK AndAlso stt <> BASICSTATE.KO
                If pos >= 0 AndAlso pos < txt.Length Then
                    c = txt.ToUpper(CultureInfo.InvariantCulture).Chars(pos)
                    Select Case stt
                        Case BASICSTATE.START
                            If (c >= "A"c AndAlso c <= "Z"c) OrElse (c >= "0"c AndAlso c <= "9"c) OrElse c = "$"c Then
                                stt = BASICSTATE.REW
                                ' A caret on the $ steps back one so the rewind starts on the name
                                ' before it.
                                If c = "$"c Then
                                    pos -= 1
                                End If
                            Else
                                stt = BASICSTATE.KO
                            End If
                        Case BASICSTATE.REW
                            ' At index 0 the rewind stops on an alphanumeric character; ST1 then
                            ' rejects it if it is not a letter.
                            If (pos = 0) AndAlso ((c >= "A"c AndAlso c <= "Z"c) OrElse (c >= "0"c AndAlso c <= "9"c)) Then
                                stt = BASICSTATE.ST1
                                macstart = pos
                            ElseIf (c >= "A"c AndAlso c <= "Z"c) OrElse (c >= "0"c AndAlso c <= "9"c) Then
                                pos -= 1
                            Else
                                ' The first character to the left that is not a letter or digit
                                ' ends the rewind, and the name starts one place to its right.
                                stt = BASICSTATE.ST1
                                pos += 1
                                macstart = pos
                            End If
                        Case BASICSTATE.ST1
                            If (c >= "A"c AndAlso c <= "Z"c) Then
                                stt = BASICSTATE.ST2
                                pos += 1
                            Else
                                stt = BASICSTATE.KO
                            End If
                        Case BASICSTATE.ST2
                            If (c >= "A"c AndAlso c <= "Z"c) OrElse (c >= "0"c AndAlso c <= "9"c) Then
                                pos += 1
                            Else
                                ' A $ ending the name is kept by leaving pos on it; any other stop
                                ' character is excluded by stepping back.
                                If c <> "$"c Then
                                    pos -= 1
                                End If
                                stt = BASICSTATE.OK
                            End If
                    End Select
                Else
                    ' A name that reaches the end of the text ends on its last character.
                    If stt = BASICSTATE.ST1 OrElse stt = BASICSTATE.ST2 Then
                        pos -= 1
                        stt = BASICSTATE.OK
                    Else
                        stt = BASICSTATE.KO
                    End If
                End If
            Loop
        End If
        If stt = BASICSTATE.OK Then
            ris = txt.Substring(macstart, pos - macstart + 1)
        End If
        Return ris
    End Function
End Class
