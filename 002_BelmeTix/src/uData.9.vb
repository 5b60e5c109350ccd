' UData is a user control that edits printer format text in one of two editors: SciEditor when it
' is visible, otherwise RTFData. It also draws a preview of how the format will print. ToRtf turns
' raw format text into editable text by writing control characters as @[code] markers, and
' ConvertRtf turns editor line feeds back into the configured terminator. For the preview,
' PrintPreview passes that text through FilterMacro, which expands the markers, then through
' Printer.FilterCommands, and finally to VisPreview, which renders into mBitmap for
' picPreview_Paint to draw. mTerminator, mSelectedObject, mBitmap and mValid are shared across
' these steps. The keyboard handlers build fake mouse events so that the Apps and Enter keys reuse
' the mouse handlers, and LoadLanguage sets all visible captions from the dictionaries.
Imports System.Drawing
Imports ScaleTools.Configuration
Imports ScaleTools.PrinterEditorTools
Imports System.Text.RegularExpressions
Imports ScaleTools.Printer
Imports Dallaza
Imports FCTB
Imports Dallaza.ExportTools
Imports System.Runtime.InteropServices
Imports ScaleTools.Utility
Imports System.ComponentModel
Imports Ionic.Zip
Partial Public Class UData
  Inherits System.Windows.Forms.UserControl

  ''' <summary>
  ''' Undo acts only on the visible editor. SciEditor is checked first and RTFData is used
  ''' otherwise, and nothing happens if that editor has nothing to undo.
  ''' </summary>
  Sub Undo()
    If SciEditor.Visible Then
      If SciEditor.UndoRedo.CanUndo Then
        SciEditor.UndoRedo.Undo()
      End If
    Else
      If RTFData.CanUndo Then
        RTFData.Undo()
      End If
    End If
  End Sub
  Private Sub mnuEditUndo_Click(sender As Object, e As EventArgs) Handles mnuEditUndo.Click
    Undo()
  End Sub
  ''' <summary>
  ''' This only reacts when mFireChanged is set and a print vector is being edited. mChanged follows
  ''' CanUndo, so undoing every edit clears the changed flag again. Any exception thrown by a
  ''' listener of RtfChangeChanged is swallowed here.
  ''' </summary>
  Private Sub RTFData_TextChanged(sender As Object, e As EventArgs) Handles RTFData.TextChanged
    If mFireChanged Then
      If mEditingPrintVector IsNot Nothing Then
        mChanged = RTFData.CanUndo
        Try
          RaiseEvent RtfChangeChanged(mSelectedObject)
        Catch ex As Exception

        End Try
      End If

    End If
  End Sub
#Region "PANELDATA"
  ''' <summary>
  ''' GetTerminator maps a terminator name to its characters. A non-empty term overrides
  ''' mTerminator, and any unknown name, such as "NONE" or "", gives an empty string. For example,
  ''' with mTerminator "CRLF" and no argument the result is vbCrLf.
  ''' </summary>
  Private Function GetTerminator(Optional term As String = "") As String
    Dim res As String = ""
    Dim tt As String = mTerminator
    If term <> "" Then
      tt = term
    End If
    Select Case tt
      Case "CR"
        res = vbCr
      Case "CRLF"
        res = vbCrLf
      Case "LF"
        res = vbLf
    End Select
    Return res
  End Function
  ''' <summary>
  ''' GetTerminatorString is the reverse of GetTerminator, and any other sequence, including "",
  ''' maps to "NONE". GetTerminator("NONE") in turn returns "", so the two round-trip.
  ''' </summary>
  Private Function GetTerminatorString(term As String) As String
    Dim res As String
    Select Case term
      Case vbCr
        res = "CR"
      Case vbLf
        res = "LF"
      Case vbCrLf
        res = "CRLF"
      Case Else
        res = "NONE"
    End Select
    Return res
  End Function
  ''' <summary>
  ''' ToRtf returns txt unchanged when manage_macros is False. Otherwise each character below code
  ''' 32 becomes an @[code] marker, and FilterMacro later turns these back into characters. For
  ''' example, with terminator CRLF, "A"&amp;Chr(27)&amp;"B"&amp;vbCrLf&amp;"C" becomes
  ''' "A@[27]B"&amp;vbCrLf&amp;"C", because the terminator itself stays literal.
  ''' </summary>
  Function ToRtf(txt As String, manage_macros As Boolean) As String
    Dim res As String = ""
    Dim test As String = txt
    Dim terminator As String = GetTerminator()
    If manage_macros Then
      Dim pos, pos2 As Integer
      Dim tmp As String
      Dim asc As Integer
      Dim ch As String
      ' With a terminator, the text is cut at each terminator occurrence. Each piece is encoded
      ' and then the terminator is appended again, so the line structure survives while control
      ' characters inside a line are escaped.
      If terminator.Length > 0 Then
        Do
          pos2 = test.IndexOf(terminator)
          If pos2 >= 0 Then
            tmp = test.Substring(0, pos2)
            test = test.Substring(pos2 + terminator.Length)
            For pos = 0 To tmp.Length - 1
              ch = tmp.Substring(pos, 1)
              asc = AscW(ch)
              If asc < 32 Then
                res &= "@[" & asc.ToString & "]"
              Else
                res &= ch
              End If
            Next
            res &= terminator
          Else
            Exit Do
          End If
        Loop
        ' Whatever follows the last terminator is encoded without a terminator being added, so
        ' text with no trailing terminator does not gain one.
        If test.Length > 0 Then
          For pos = 0 To test.Length - 1
            ch = test.Substring(pos, 1)
            asc = AscW(ch)
            If asc < 32 Then
              res &= "@[" & asc.ToString & "]"
            Else
              res &= ch
            End If
          Next
        End If
      Else
        ' With no terminator, every control character is encoded, CR and LF included, and line
        ' feeds are added only so the editor still shows lines. "A"&vbCr&"B" gives
        ' "A@[13]"&vbLf&"B", vbCrLf gives "@[13]@[10]"&vbLf, and a tab gives just "@[9]" with no
        ' break.
        For pos = 0 To test.Length - 1
          ch = test.Substring(pos, 1)
          asc = AscW(ch)
          If asc < 32 Then
            res &= "@[" & asc.ToString & "]"
            ' A CR followed by an LF adds no break of its own, because the LF that follows adds
            ' one; a CR elsewhere, including at the end of the text, adds one LF.
            If ch = vbCr Then
              If pos <> test.Length - 1 Then
                If test.Substring(pos + 1, 1) <> vbLf Then

                  res &= vbLf
                End If
              Else
                res &= vbLf
              End If
            ElseIf ch = vbLf Then
              res &= ch
            End If
          Else
            res &= ch
          End If
        Next
      End If
    Else
      res = txt
    End If
    Return res
  End Function
  ''' <summary>
  ''' ConvertRtf reads the visible editor and removes SciEditor's CRs, so the lines are separated
  ''' only by LF. A non-Nothing toconvert replaces the editor text entirely. Every LF then becomes
  ''' the current terminator, for example "A"&amp;vbLf&amp;"B" with "CRLF" gives
  ''' "A"&amp;vbCrLf&amp;"B", and with no terminator the line feeds are simply removed.
  ''' </summary>
  Function ConvertRtf(Optional toconvert As String = Nothing) As String
    Dim test As String
    If SciEditor.Visible Then
      test = SciEditor.Text
      test = test.Replace(vbCr, "")
    Else
      test = RTFData.Text
    End If
    If toconvert IsNot Nothing Then
      test = toconvert
    End If
    Return test.Replace(vbLf, GetTerminator())
  End Function
#End Region

#Region "PANELVARDATA"
  ''' <summary>
  ''' The Static counter keeps its value between clicks, so clicks alternate between descending (the
  ''' first click) and ascending. Which column was clicked is not looked at here.
  ''' </summary>
  Private Sub LVData_ColumnClick(sender As Object, e As ColumnClickEventArgs) Handles LVData.ColumnClick
    Static LVSortOrient As Integer = 0
    If LVSortOrient = 0 Then
      LVData.Sorting = SortOrder.Descending
      LVSortOrient = 1
    Else
      LVData.Sorting = SortOrder.Ascending
      LVSortOrient = 0
    End If
    LVData.Sort()
  End Sub
#End Region

#Region "MENU"
  ''' <summary>
  ''' Each caption is looked up by key, and the second argument is the text used when the key is
  ''' missing. The context menu items are created as new MenuItem objects on every call, while
  ''' designer controls only have their Text replaced. The edit menu and view items read from
  ''' mDictionary, and everything else reads from FMain.Dictionary.
  ''' </summary>
  Private Sub LoadLanguage()

    MNUDelete = New MenuItem(FMain.Dictionary.GetText("TXT_DELETE_ITEMS", DTXT_DELETE_ITEMS))

    MNUTxSelectedPrintVectors = New MenuItem(FMain.Dictionary.GetText("TXT_PRN_TXSELECTED", DTXT_PRN_TXSELECTED))
    MNURxSelectedPrintVectors = New MenuItem(FMain.Dictionary.GetText("TXT_PRN_RXSELECTED", DTXT_PRN_RXSELECTED))

    MNUEditPrintVector = New MenuItem(FMain.Dictionary.GetText("TXT_PRN_EDIT", DTXT_PRN_EDIT))
    MNUChangeSelectedPrintVectors = New MenuItem(FMain.Dictionary.GetText("TXT_PRN_CHANGE_SELECTED", DTXT_PRN_CHANGE_SELECTED))
    MNUUpdatePrintVectors = New MenuItem(FMain.Dictionary.GetText("TXT_PRN_UPDATE", DTXT_PRN_UPDATE))

    MNUEditBasic = New MenuItem(FMain.Dictionary.GetText("TXT_BASIC_EDIT", DTXT_BASIC_EDIT))
    MNUTxSelectedBasic = New MenuItem(FMain.Dictionary.GetText("TXT_BASIC_TXSELECTED", DTXT_BASIC_TXSELECTED))
    MNURxSelectedBasic = New MenuItem(FMain.Dictionary.GetText("TXT_BASIC_RXSELECTED", DTXT_BASIC_RXSELECTED))

    MNUEditDisplayFormat = New MenuItem(FMain.Dictionary.GetText("TXT_DISPLAYFORMAT_EDIT", DTXT_DISPLAYFORMAT_EDIT))
    MNUTxSelectedDisplayFormat = New MenuItem(FMain.Dictionary.GetText("TXT_DISPLAYFORMAT_TXSELECTED", DTXT_DISPLAYFORMAT_TXSELECTED))
    MNURxSelectedDisplayFormat = New MenuItem(FMain.Dictionary.GetText("TXT_DISPLAYFORMAT_RXSELECTED", DTXT_DISPLAYFORMAT_RXSELECTED))

    MNUExportSelectedCustomers = New MenuItem(FMain.Dictionary.GetText("TXT_EXPORT_CUSTOMERS", DTXT_EXPORT_CUSTOMERS))

    mnuDetails.Text = mDictionary.GetText("TXT_MENU_VIEW_DETAILS", DTXT_MENU_VIEW_DETAILS)
    mnuBig.Text = mDictionary.GetText("TXT_MENU_VIEW_ICONS", DTXT_MENU_VIEW_ICONS)
    mnuIcons.Text = mDictionary.GetText("TXT_MENU_VIEW_SMALLICONS", DTXT_MENU_VIEW_SMALLICONS)
    lblPreview.Text = mDictionary.GetText("TXT_PRN_PPREVIEW", DTXT_PRN_PPREVIEW)
    mnuEditUndo.Text = mDictionary.GetText("TXT_MNUPRN_UNDO", DTXT_MNUPRN_UNDO)
    mnuEditRedo.Text = mDictionary.GetText("TXT_MNUPRN_REDO", DTXT_MNUPRN_REDO)
    mnuEditCut.Text = mDictionary.GetText("TXT_MNUPRN_CUT", DTXT_MNUPRN_CUT)
    mnuEditCopy.Text = mDictionary.GetText("TXT_MNUPRN_COPY", DTXT_MNUPRN_COPY)
    MnuEditPaste.Text = mDictionary.GetText("TXT_MNUPRN_PASTE", DTXT_MNUPRN_PASTE)
    mnuEditSelectAll.Text = mDictionary.GetText("TXT_MNUPRN_SELALL", DTXT_MNUPRN_SELALL)
    ' These record-level menu items are recreated here as well, so anything that holds the old
    ' instances will not see the new captions.
    MNUCutSelectedRecord = New MenuItem(FMain.Dictionary.GetText("TXT_CUT_RECORD", DTXT_CUT_RECORD))
    MNUCopySelectedRecord = New MenuItem(FMain.Dictionary.GetText("TXT_COPY_RECORD", DTXT_COPY_RECORD))
    MNUPasteSelectedRecord = New MenuItem(FMain.Dictionary.GetText("TXT_PASTE_RECORD", DTXT_PASTE_RECORD))
    MNUUpSelectedRecord = New MenuItem(FMain.Dictionary.GetText("TXT_UP_RECORD", DTXT_UP_RECORD))
    MNUDownSelectedRecord = New MenuItem(FMain.Dictionary.GetText("TXT_DOWN_RECORD", DTXT_DOWN_RECORD))
    MNUClearSelectedRecords = New MenuItem(FMain.Dictionary.GetText("TXT_REC_CLEAR_SELECTED", DTXT_REC_CLEAR_SELECTED))
    MNUTxSelectedRecords = New MenuItem(FMain.Dictionary.GetText("TXT_REC_SEND_SELECTED", DTXT_REC_SEND_SELECTED))
    MNUTxSelectedRecordsBroadcast = New MenuItem(FMain.Dictionary.GetText("TXT_REC_SEND_SELECTED_TO_ALL", DTXT_REC_SEND_SELECTED_TO_ALL))
    MNURxSelectedRecords = New MenuItem(FMain.Dictionary.GetText("TXT_REC_GET_SELECTED", DTXT_REC_GET_SELECTED))
    MNUTxSelectedTables = New MenuItem(FMain.Dictionary.GetText("TXT_TBL_SEND_SELECTED", DTXT_TBL_SEND_SELECTED))
    MNUTxSelectedTablesBroadcast = New MenuItem(FMain.Dictionary.GetText("TXT_TBL_SEND_SELECTED_TO_ALL", DTXT_TBL_SEND_SELECTED_TO_ALL))
    MNURxSelectedTables = New MenuItem(FMain.Dictionary.GetText("TXT_TBL_GET_SELECTED", DTXT_TBL_GET_SELECTED))

    lstVarData.Columns(0).Text = FMain.Dictionary.GetText("TXT_SUP_VALUE", DTXT_SUP_VALUE)
    lstVarData.Columns(1).Text = FMain.Dictionary.GetText("TXT_SCALE_DESCRIPTION", "Description")

    lstVarDataParam.Columns(0).Text = FMain.Dictionary.GetText("TXT_SUP_VALUE", DTXT_SUP_VALUE)
    lstVarDataParam.Columns(1).Text = FMain.Dictionary.GetText("TXT_SCALE_DESCRIPTION", "Description")

    lstAscii.Columns(0).Text = FMain.Dictionary.GetText("TXT_CHARACTER", DTXT_CHARACTER)
    lstAscii.Columns(1).Text = FMain.Dictionary.GetText("TXT_DECIMAL_VALUE", DTXT_DECIMAL_VALUE)
    lstAscii.Columns(2).Text = FMain.Dictionary.GetText("TXT_HEX_VALUE", DTXT_HEX_VALUE)

    btnInsertAscii.Text = FMain.Dictionary.GetText("TXT_INSERT_VD", DTXT_INSERT_VD)
    lblExample.Text = FMain.Dictionary.GetText("TXT_EXAMPLE", DTXT_EXAMPLE)
    btnInsert.Text = FMain.Dictionary.GetText("TXT_INSERT_VD", DTXT_INSERT_VD)
    chkFilterData.Text = FMain.Dictionary.GetText("TXT_FILTER_DATA", DTXT_FILTER_DATA)
    btnFind.Text = FMain.Dictionary.GetText("TXT_FIND", DTXT_FIND)
    btnPrintData.Text = FMain.Dictionary.GetText("TXT_TABLE_PRINT", DTXT_TABLE_PRINT)
    btnPrintDataVariables.Text = FMain.Dictionary.GetText("TXT_TABLE_PRINT", DTXT_TABLE_PRINT)

    btnPrintBasic.Text = FMain.Dictionary.GetText("TXT_TABLE_PRINT", DTXT_TABLE_PRINT)
    btnInsertPar.Text = FMain.Dictionary.GetText("TXT_INSERT_VD", DTXT_INSERT_VD)
    chkFilterDataPar.Text = FMain.Dictionary.GetText("TXT_FILTER_DATA", DTXT_FILTER_DATA)
    btnFindPar.Text = FMain.Dictionary.GetText("TXT_FIND", DTXT_FIND)

    lblParameter.Text = FMain.Dictionary.GetText("TXT_PARAMETER", DTXT_PARAMETER)
    lblParameterHelp.Text = FMain.Dictionary.GetText("TXT_PARAMETER_VALUE", DTXT_PARAMETER_VALUE)
    tabFormat.Text = FMain.Dictionary.GetText("TXT_PROPERTY", DTXT_PROPERTY)
    tabVariable.Text = FMain.Dictionary.GetText("TXT_VARIABLE_DATA", DTXT_VARIABLE_DATA)
    tabParameter.Text = FMain.Dictionary.GetText("TXT_VARIABLE_PARAM_DATA", DTXT_VARIABLE_PARAM_DATA)
    tabDisplayFormat.Text = FMain.Dictionary.GetText("TXT_DISPLAY_COMMAND_DATA", DTXT_DISPLAY_COMMAND_DATA)
    tabPrinter.Text = FMain.Dictionary.GetText("TXT_PRN_PRINTER", DTXT_PRN_PRINTER)
    lstDisplayFormat.Columns(0).Text = FMain.Dictionary.GetText("TXT_DISPLAY_COMMAND", DTXT_DISPLAY_COMMAND)
    lstDisplayFormat.Columns(1).Text = FMain.Dictionary.GetText("TXT_SCALE_DESCRIPTION", "Description")
    btnInsertDisplay.Text = FMain.Dictionary.GetText("TXT_INSERT_VD", DTXT_INSERT_VD)
    lblSearchDisplay.Text = FMain.Dictionary.GetText("TXT_SEARCH_HELP", DTXT_SEARCH_HELP)
    btnFindDisplay.Text = FMain.Dictionary.GetText("TXT_FIND", DTXT_FIND)
    lblDisplayHelp.Text = FMain.Dictionary.GetText("TXT_HELP", DTXT_HELP)

    lstPrinterCommands.Columns(0).Text = FMain.Dictionary.GetText("TXT_PRN_COMMANDS", DTXT_PRN_COMMANDS)
    lstPrinterCommands.Columns(1).Text = FMain.Dictionary.GetText("TXT_PRN_CMD_FORMAT", DTXT_PRN_CMD_FORMAT)
    btnInsertCommand.Text = FMain.Dictionary.GetText("TXT_INSERT_VD", DTXT_INSERT_VD)

    tabBasic.Text = FMain.Dictionary.GetText("TXT_BASIC_FUNCTIONS_TAB", DTXT_BASIC_FUNCTIONS_TAB)
    lstBasic.Columns(0).Text = FMain.Dictionary.GetText("TXT_BASIC_FUNCTIONS", DTXT_BASIC_FUNCTIONS)
    btnInsertBasic.Text = FMain.Dictionary.GetText("TXT_INSERT_VD", DTXT_INSERT_VD)
    chkBasicFilter.Text = FMain.Dictionary.GetText("TXT_FILTER_DATA", DTXT_FILTER_DATA)
    lblBasicHelp.Text = FMain.Dictionary.GetText("TXT_HELP", DTXT_HELP)
    btnBasicManual.Text = FMain.Dictionary.GetText("TXT_BASIC_MANUAL", DTXT_BASIC_MANUAL)
    lblIncompatible.Text = FMain.Dictionary.GetText("TXT_BASIC_INCOMPATIBLE", DTXT_BASIC_INCOMPATIBLE)

    grpPrinterFeatures.Text = FMain.Dictionary.GetText("TXT_PRINTER_FEATURES", DTXT_PRINTER_FEATURES)
    lblDPI.Text = FMain.Dictionary.GetText("TXT_PRN_DPI", DTXT_PRN_DPI)
    lblPaperWidth.Text = FMain.Dictionary.GetText("TXT_PRN_PAPER_WIDTH", DTXT_PRN_PAPER_WIDTH)
    lblColumns.Text = FMain.Dictionary.GetText("TXT_PRN_COLUMNS", DTXT_PRN_COLUMNS)
    lblNewLineChars.Text = FMain.Dictionary.GetText("TXT_PRN_TERM_CHARS", DTXT_PRN_TERM_CHARS)
    lblName.Text = FMain.Dictionary.GetText("TXT_DB_NAME", DTXT_DB_NAME)
    lblFormatNo.Text = FMain.Dictionary.GetText("TXT_PRN_FORMAT_NO", DTXT_PRN_FORMAT_NO)
    lblNotes.Text = FMain.Dictionary.GetText("TXT_DB_NOTES", DTXT_DB_NOTES)
    lblPrinter.Text = FMain.Dictionary.GetText("TXT_PRN_PRINTER", DTXT_PRN_PRINTER)
    lblLanguage.Text = FMain.Dictionary.GetText("TXT_CHARSET", DTXT_CHARSET)
    chkRaw.Text = FMain.Dictionary.GetText("TXT_PRN_NO_VARDATA", DTXT_PRN_NO_VARDATA)
    lblTerm.Text = FMain.Dictionary.GetText("TXT_PRN_TERMINATOR", DTXT_PRN_TERMINATOR)
    btnCloseEditFormat.Text = FMain.Dictionary.GetText("TXT_EXIT_NO_SHORTCUT", DTXT_EXIT_NO_SHORTCUT)

    lstTokens.Columns(0).Text = FMain.Dictionary.GetText("TXT_TOKEN", DTXT_TOKEN)
    lstTokens.Columns(1).Text = FMain.Dictionary.GetText("TXT_TOKEN_DESCRIPTION", "Description")
  End Sub
#End Region
  Property MyFather() As FMain
    Get
      Return mMyFather
    End Get
    Set(value As FMain)
      mMyFather = value
    End Set
  End Property
  ''' <summary>
  ''' The value is a terminator name understood by GetTerminator, such as "CR", "CRLF" or "LF".
  ''' Setting it also copies the same name into mPrevTerminator, so both fields agree after
  ''' assignment.
  ''' </summary>
  Public Property Terminator As String
    Get
      Return mTerminator
    End Get
    Set(value As String)
      mTerminator = value
      mPrevTerminator = mTerminator
    End Set
  End Property
  ''' <summary>
  ''' When this is True, PrintPreview previews mOriginalRtfText converted through ConvertRtf instead
  ''' of the current editor text.
  ''' </summary>
  Public Property SpecialCharsEnable As Boolean
    Get
      Return mSpecialCharsEnabled
    End Get
    Set(value As Boolean)
      mSpecialCharsEnabled = value
    End Set
  End Property
#Region "TREEVIEW"

  ''' <summary>
  ''' This records the node under the pointer and whether it was expanded before the click's default
  ''' handling, along with the button, so later tree mouse handlers can use them. A click on empty
  ''' space leaves mMouseDownNode at its previous node but still updates mLastMouseButton.
  ''' </summary>
  Private Sub TVData_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles TVData.MouseDown
    Dim pos As New Drawing.Point(e.X, e.Y)
    Dim selnode As TreeNode = TVData.GetNodeAt(pos)
    If selnode IsNot Nothing Then
      mWasExpanded = selnode.IsExpanded
      mMouseDownNode = selnode
    End If
    mLastMouseButton = e.Button
  End Sub

#End Region


#Region "Listviews"

  ''' <summary>
  ''' For Delete, SetSelectedObjects fills mSelectedObjects, which is indexed from 1. Only the first
  ''' selected object's CanDelete decides whether DeleteItem runs.
  ''' </summary>
  Private Sub LVData_KeyDown(sender As Object, e As KeyEventArgs)
    If e.KeyCode = Keys.Delete Then
      If LVData.SelectedItems.Count > 0 Then
        SetSelectedObjects()
        If mSelectedObjects.Count > 0 AndAlso DirectCast(mSelectedObjects(1), IBase).CanDelete Then
          DeleteItem()
        End If
      End If
    ElseIf e.KeyCode = Keys.Apps Then
      If LVData.SelectedItems.Count > 0 Then
        ' The fake click point is 5 pixels inside the bottom-right corner of the last selected
        ' item. For example, bounds Left 10, Width 100, Top 40, Height 20 give (105, 55).
        Dim xx As Integer = LVData.SelectedItems(LVData.SelectedItems.Count - 1).Bounds.Left + LVData.SelectedItems(LVData.SelectedItems.Count - 1).Bounds.Width - 5
        Dim yy As Integer = LVData.SelectedItems(LVData.SelectedItems.Count - 1).Bounds.Top + LVData.SelectedItems(LVData.SelectedItems.Count - 1).Bounds.Height - 5
        ' mLastMouseButton is cleared before the synthesized right click is passed to
        ' LVData_MouseUp, so the state left by a real mouse press is not carried into the keyboard
        ' path.
        mLastMouseButton = MouseButtons.None

        Dim ee As New MouseEventArgs(MouseButtons.Right, 1, xx, yy, 0)
        LVData_MouseUp(sender, ee)
      End If

    ElseIf e.KeyCode = Keys.Enter Then
      If LVData.SelectedItems.Count > 0 Then
        Dim xx As Integer = LVData.SelectedItems(LVData.SelectedItems.Count - 1).Bounds.Left + LVData.SelectedItems(LVData.SelectedItems.Count - 1).Bounds.Width - 5
        Dim yy As Integer = LVData.SelectedItems(LVData.SelectedItems.Count - 1).Bounds.Top + LVData.SelectedItems(LVData.SelectedItems.Count - 1).Bounds.Height - 5

        ' Enter is handled as a left double-click at the same computed point, so it follows the
        ' same path as LVData_DoubleClick.
        mLastMouseButton = MouseButtons.None
        Dim ee As New MouseEventArgs(MouseButtons.Left, 1, xx, yy, 0)
        LVData_DoubleClick(sender, ee)

      End If


    End If
  End Sub

  ''' <summary>
  ''' mLastMouseButton is cleared for every key, even keys that are not handled, and nothing else
  ''' happens when no node is selected. Apps and Enter become a right mouse-up or a left
  ''' double-click at a point 5 pixels inside the selected node's bottom-right corner.
  ''' </summary>
  Private Sub TVData_KeyDown(sender As Object, e As KeyEventArgs) Handles TVData.KeyDown
    mLastMouseButton = MouseButtons.None
    If TVData.SelectedNode Is Nothing Then
      Exit Sub
    End If
    Dim xx As Integer = TVData.SelectedNode.Bounds.Left + TVData.SelectedNode.Bounds.Width - 5
    Dim yy As Integer = TVData.SelectedNode.Bounds.Top + TVData.SelectedNode.Bounds.Height - 5
    If e.KeyCode = Keys.Apps Then
      Dim ee As New MouseEventArgs(MouseButtons.Right, 1, xx, yy, 0)
      TVData_MouseUp(sender, ee)
    ElseIf e.KeyCode = Keys.Enter Then
      Dim ee As New MouseEventArgs(MouseButtons.Left, 1, xx, yy, 0)
      TVData_DoubleClick(sender, ee)


    End If
  End Sub

#End Region
  ''' <summary>
  ''' When the product supplies a custom icon, it replaces image 0 of ImgList, so every node or item
  ''' that uses index 0 shows it.
  ''' </summary>
  Private Sub LoadIcons()
    Dim icon As Icon = Product.CustIcon
    If icon IsNot Nothing Then

      ImgList.Images(0) = icon.ToBitmap()
    End If
  End Sub
#Region "PREVIEW"
  ''' <summary>
  ''' Nothing is drawn unless VisPreview has left a valid bitmap. The picture is centred again on
  ''' every paint so it stays centred when scPrint is resized; for example, scPrint 500 wide with a
  ''' 300-wide picture gives Left 100, and a picture wider than scPrint is pinned at 0.
  ''' </summary>
  Private Sub picPreview_Paint(ByVal sender As Object, ByVal e As System.Windows.Forms.PaintEventArgs) Handles picPreview.Paint
    If mValid Then
      If picPreview.Width <= scPrint.Width Then
        picPreview.Left = (scPrint.Width - picPreview.Width) \ 2
      Else
        picPreview.Left = 0
      End If
      e.Graphics.DrawImage(mBitmap, 0, 0)
    End If

  End Sub

  ''' <summary>
  ''' For a PrintVector, a Printer is created and given the vector's options only once, then cached
  ''' on PrinterObj for reuse. When preview_rtf is True the text comes from the editor (or from
  ''' mOriginalRtfText when special characters are enabled); otherwise the stored RtfData is used.
  ''' Selected objects of any other type leave the preview unchanged.
  ''' </summary>
  Public Sub PrintPreview(ByVal preview_rtf As Boolean)
    Dim pv As Base = mSelectedObject
    If TypeOf mSelectedObject Is PrintVector Then
      Dim pva As PrintVector = mSelectedObject
      Dim p As Printer
      If pva.PrinterObj Is Nothing Then
        p = New Printer(pva.Printer)
        p.ManagePrinterOptions(pva.Options)
        pva.PrinterObj = p
      Else
        p = pva.PrinterObj
      End If
      Dim test As String = ""
      If preview_rtf Then
        If mSpecialCharsEnabled Then
          test = ConvertRtf(mOriginalRtfText)
        Else
          test = ConvertRtf()
        End If
      Else
        test = pva.RtfData
      End If
      Dim test2 As String = test
      ' mm and mlm stay False when macros are not managed, so the label then shows no warning
      ' suffix.
      Dim mm, mlm As Boolean
      If MacrosManaged() Then
        mm = False
        mlm = False

        test2 = FilterMacro(test2, pva.Scale, GetTerminator(), mm, mlm)
      End If

      Dim pbl() As Printer.Block = p.FilterCommands(test2)
      VisPreview(pbl, p)
      ' A missing macro takes priority over a language-only gap when the label suffix is chosen.
      If mm Then
        lblPreview.Text = mDictionary.GetText("TXT_PRN_PPREVIEW", DTXT_PRN_PPREVIEW) & ControlChars.CrLf & "(" & mDictionary.GetText("TXT_NOFULLPREVIEW", DTXT_NOFULLPREVIEW) & ")"
      ElseIf mlm Then
        lblPreview.Text = mDictionary.GetText("TXT_PRN_PPREVIEW", DTXT_PRN_PPREVIEW) & ControlChars.CrLf & "(" & mDictionary.GetText("TXT_NOFULLPREVIEWLANG", DTXT_NOFULLPREVIEWLANG) & ")"
      Else
        lblPreview.Text = mDictionary.GetText("TXT_PRN_PPREVIEW", DTXT_PRN_PPREVIEW)
      End If
    ElseIf TypeOf mSelectedObject Is Header Then
      Dim conf As Configuration = Configuration.DeSerializeConfiguration()
      Dim hh As Header = mSelectedObject
      ' For a Header, a new Printer with default columns is built on each call, and the header
      ' lines, numbered from 1 to Number, are joined with the terminator. Each line is prefixed
      ' with Chr(4) when its Font is 1 and with Chr(2) otherwise.
      Dim p As New Printer(hh.Printer)
      p.SetDefaultColumns()
      Dim test As String = ""
      For k As Integer = 1 To hh.Number

        If CInt(hh(k).Font) = 1 Then
          test &= "" + Chr(4)
        Else
          test &= "" + Chr(2)
        End If

        test &= Header.FilterText(hh(k).Text) + GetTerminator()
      Next
      Dim pbl() As Printer.Block = p.FilterCommands(test)
      VisPreview(pbl, p)
    End If
  End Sub
  ''' <summary>
  ''' VisPreview parses the blocks into the printer and adds PREVIEW_UNIT_SIZE to both printout
  ''' dimensions. Because ratio is fixed at 1, the scale transform changes nothing and the bitmap is
  ''' drawn at printout size, shifted right by PREVIEW_UNIT_SIZE.
  ''' </summary>
  Private Sub VisPreview(ByVal pblocks() As Printer.Block, ByVal mprinter As Printer)
    If pblocks IsNot Nothing AndAlso pblocks.Length > 0 Then
      mprinter.ParseBlocks(pblocks)
      Dim siz As Size = mprinter.PrintoutSize

      siz.Width += PREVIEW_UNIT_SIZE
      siz.Height += PREVIEW_UNIT_SIZE
      Dim ratio As Double = 1
      Dim previewWidth As Integer = CInt(siz.Width * ratio)
      Dim previewHeight As Integer = CInt(siz.Height * ratio)
      Dim leftOffset As Integer = CInt(PREVIEW_UNIT_SIZE * ratio)
      ' A zero-sized result leaves the previous bitmap and mValid untouched.
      If previewWidth > 0 AndAlso previewHeight > 0 Then
        Dim bmp As New Bitmap(previewWidth, previewHeight)
        Dim g As Graphics = Graphics.FromImage(bmp)
        g.ScaleTransform(ratio, ratio)
        mprinter.Preview(g, leftOffset)
        g.Dispose()
        mValid = True
        ' The old bitmap is disposed only after the new one is fully drawn, so picPreview_Paint
        ' never sees a disposed image while mValid is True.
        If mBitmap IsNot Nothing Then
          mBitmap.Dispose()
        End If
        mBitmap = bmp
        picPreview.Size = New Size(previewWidth, previewHeight)
        If previewWidth <= scPrint.Width Then
          picPreview.Left = (scPrint.Width - previewWidth) \ 2
        Else
          picPreview.Left = 0
        End If

        picPreview.Invalidate()
      End If
    Else
      ' With no blocks, the picture is shrunk to 0x0 and pending messages are pumped so the
      ' repaint happens now. mValid is then cleared so later paints draw nothing.
      picPreview.Size = New Size(0, 0)
      picPreview.Invalidate()
      Application.DoEvents()
      mValid = False
    End If
  End Sub
  ''' <summary>
  ''' ratio must lie within pgbPreview's Minimum to Maximum range, or the ProgressBar throws
  ''' ArgumentOutOfRangeException.
  ''' </summary>
  Private Sub PreviewProgress(ByVal ratio As Integer)
    pgbPreview.Value = ratio

  End Sub
  ''' <summary>
  ''' FilterMacro copies format character by character, and macros are reloaded from the scale on
  ''' every call. A matched marker below 256 becomes that single character, while larger numbers are
  ''' expanded by sc.MacroPreview with the parameter, or -1 when there is none. For example,
  ''' "X@[27]Y" gives "X"&amp;Chr(27)&amp;"Y", "@[300;2]" calls MacroPreview(300, 2, ...), and
  ''' "@[ab]" or an "@" with no "]" is copied unchanged.
  ''' </summary>
  Private Function FilterMacro(ByVal format As String, ByVal sc As Scale, ByVal term As String, ByRef missing_macros As Boolean, ByRef missing_macros_language As Boolean) As String
    Dim pp As Integer = 0

    Dim test As String = ""
    sc.LoadMacros()
    Dim is_lang_resp As Boolean = False
    missing_macros = False
    ' missing_macros_language starts as True and ends True only when at least one marker matched
    ' and no macro of 256 or above returned anything but the bare terminator (number 300
    ' excepted). It is reset to False when no marker matched at all.
    missing_macros_language = True
    Dim macro_found As Boolean
    Do While pp < format.Length
      Dim ch As String = format.Substring(pp, 1)
      If ch = "@" Then
        ' InStr is 1-based, so pos is both the position of the first "]" after the "@" and the
        ' length of the candidate marker. For example, "@[27]…" gives pos 5 and mm "@[27]".
        Dim pos As Integer = InStr(format.Substring(pp), "]")
        If pos > 0 Then
          Dim mm As String = format.Substring(pp, pos)
          ' The whole candidate must match: "@[", digits, an optional ";digits" part, and "]".
          ' Anything else is treated as a plain "@".
          Dim mre As New Regex("^@\[(?<value>\d+)(;(?<param>\d+))?\]$")

          Dim mme As Match = mre.Match(mm)
          If mme.Success Then
            is_lang_resp = True
            Dim mm1 As String = mme.Groups("value").Value
            Dim mm2 As String = mme.Groups("param").Value

            ' A run of digits too long for an Integer makes CInt throw OverflowException.
            Dim nn As Integer = CInt(mm1)
            If nn < 256 Then
              test &= Chr(nn)
            Else
              Dim nn2 As Integer = -1
              If mm2 = "" OrElse Not Integer.TryParse(mm2, nn2) Then
                nn2 = -1
              End If
              Dim t2 As String = sc.MacroPreview(nn, nn2, term, macro_found)
              test &= t2
              If macro_found = False Then
                missing_macros = True
              End If
              ' A macro that expands to more than just the terminator, or macro 300, shows that a
              ' language response exists.
              If t2 <> term OrElse nn = 300 Then
                missing_macros_language = False

              End If
            End If

            ' After a match, scanning continues just past the "]"; otherwise only the "@" is
            ' consumed and the rest is scanned normally.
            pp += pos

          Else
            test &= ch
            pp += 1
          End If
        Else
          test &= ch
          pp += 1
        End If
      Else
        test &= ch
        pp += 1
      End If
    Loop
    If is_lang_resp = False Then
      missing_macros_language = False
    End If
    Return test
  End Function
#End Region

  ''' <summary>
  ''' Selection changes made while LVData lacks focus raise nothing. Otherwise the first selected
  ''' item's Tag is passed as IBase, together with whether more than one item is selected.
  ''' </summary>
  Private Sub LVData_ItemSelectionChanged(sender As Object, e As System.Windows.Forms.ListViewItemSelectionChangedEventArgs) Handles LVData.ItemSelectionChanged
    If LVData.Focused AndAlso LVData.SelectedItems.Count > 0 Then
      RaiseEvent SelectionChanged(DirectCast(LVData.SelectedItems(0).Tag, IBase), True, LVData.SelectedItems.Count > 1)
    End If
  End Sub

  Private Sub TVData_Enter(sender As Object, e As EventArgs) Handles TVData.Enter
  End Sub

  ''' <summary>
  ''' Select All acts only on RTFData, whichever editor is visible, and does nothing when RTFData is
  ''' empty.
  ''' </summary>
  Private Sub mnuEditSelectAll_Click(sender As System.Object, e As System.EventArgs) Handles mnuEditSelectAll.Click
    If RTFData.Text <> "" Then
      RTFData.Focus()
      RTFData.SelectAll()
    End If
  End Sub


End Class
