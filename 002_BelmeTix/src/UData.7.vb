' Switches the control between a browser of scale objects and a tabbed editor for print vectors,
' display formats and Basic programs. MNUEditPrintVector_Click enters the editor: it picks the
' tabs, fills the printer, language and terminator lists, matches the stored printer against them
' and keeps a clone in mOriginalPrintVector. btnCloseFormat_Click leaves it, asking whether to
' save and then restoring the read-only view. mEditingPrintVector is Nothing outside the editor,
' and PrintFormatEditStatus and IgnoreUnsavedPrintFormat depend on that. The right-click handler
' copies the list selection into mSelectedObject and mSelectedObjects through SetSelectedObjects,
' then builds a menu that depends on the object's type.
Imports Dallaza
Imports Dallaza.Instruments
Imports Dallaza.DryContact
Imports Dallaza.Communication
Imports Dallaza.Communication.WinPcap
Imports Dallaza.WeighingData
Imports Dallaza.Dictionary
Imports Dallaza.Languages
Imports System.Security.Cryptography
Imports com.dnsoftware.dnzip

Partial Public Class UData
	Inherits System.Windows.Forms.UserControl

#Region " Scales' print vectors' editing "

	''' <summary>
	''' Three menu items share this handler, and EditItem calls it too. It works on mSelectedObject,
	''' which must be a PrintVector, and it must run before the close handler, which reads
	''' mEditingPrintVector.
	''' </summary>
	Private Sub MNUEditPrintVector_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MNUEditPrintVector.Click, MNUEditBasic.Click, MNUEditDisplayFormat.Click
		Dim wAux As Integer
		Dim wPrn As String
		Dim bChanged As Boolean = False

		mAsciiPage = 0
		btnPrevAsciiPage.Visible = False
		btnNextAsciiPage.Visible = False

		Dim PV As PrintVector = mSelectedObject
		' Tab 3 shows only for a DisplayFormat or the basic vector, and tab 6 only for the basic
		' vector. Tab 7 shows only when PC_VECTOR <= Number < BASIC_VECTOR, and every other tab
		' always shows. For tab 6 on an ordinary vector, the middle test evaluates to True AndAlso
		' (False OrElse False), which is False, so the Else branch hides it.
		For wAux = 0 To mTabVisible.Count - 1
			If wAux = 3 Then
				If TypeOf PV Is DisplayFormat OrElse PV.Number = PrintVector.BASIC_VECTOR Then
					mTabVisible(wAux) = True
				Else
					mTabVisible(wAux) = False
				End If
			ElseIf wAux <> 7 AndAlso (wAux <> 6 OrElse PV.Number = PrintVector.BASIC_VECTOR) Then
				mTabVisible(wAux) = True
			ElseIf wAux = 7 AndAlso PV.Number >= PrintVector.PC_VECTOR AndAlso PV.Number < PrintVector.BASIC_VECTOR Then
				mTabVisible(wAux) = True
			Else
				mTabVisible(wAux) = False
			End If
		Next

		' mLVMenu is set when LVData_MouseUp shows a menu, so an edit started from that menu runs
		' the list's double-click handler first.
		If mLVMenu Then LVData_DoubleClick(Nothing, Nothing)

		' Basic programs go through ManageScite. Other vectors use the RTF box, which is made
		' editable and recoloured: macros are highlighted unless the vector is raw, and raw text
		' is reset to plain regular text.
		If TypeOf (PV) Is Basic Then
			ManageScite(True, True, True)
		Else
			RTFData.ReadOnly = False
			RTFData.BackColor = RTFBACKCOLOR_ENABLED

			If mSpecialCharsEnabled Then
				SpecialChars(False)
			Else
				If Not PV.Raw Then
					HighlightMacros()
				Else
					RTFData.SelectionStart = 0
					RTFData.SelectionLength = RTFData.Text.Length
					RTFData.SelectionColor = COLOR_TEXT
					RTFData.SelectionBackColor = RTFData.BackColor
					RTFData.SelectionFont = New Font(RTFData.Font, FontStyle.Regular)
				End If
			End If
			RTFData.SelectionLength = 0
			RTFData.SelectionStart = 0
		End If

		Dim sPrinters() As String
		cboPrinter.Items.Clear()
		sPrinters = Printer.GetPrinters()
		For Each wPrn In sPrinters
			cboPrinter.Items.Add(wPrn)
		Next
		' The order of the terminator items matters. Index 3 is the translated "no terminator"
		' entry, so a stored "NONE" is matched by position rather than by text.
		cboPrinter.Items.Add("GENERIC")

		cboLanguage.Items.Clear()
		Dim prs() As Printer.GenericPrinter = Printer.GetGenericPrinters
		For Each gp As Printer.GenericPrinter In prs
			cboLanguage.Items.Add(gp)
		Next

		cboTerminator.Items.Clear()
		cboTerminator.Items.Add("CRLF")
		cboTerminator.Items.Add("CR")
		cboTerminator.Items.Add("LF")
		cboTerminator.Items.Add(FMain.Dictionary.GetText("TXT_PRN_NOTERMINATOR", DTXT_PRN_NOTERMINATOR))

		TVData.Visible = False
		tabPrint.Visible = True
		txtExample.Text = ""
		SetParameterHelp("")
		SetDisplayFormatHelp("")
		SetBasicHelp("")
		SetTokenHelp("")

		' The close button is added to the parent's controls only once and is reused afterwards.
		' It sits 20 px from the parent's right edge and stays anchored top-right.
		If Not mCloseButtonInserted Then
			mCloseButtonInserted = True
			btnCloseEditFormat.Location = New Point(Me.MyFather.Width - btnCloseEditFormat.Width - 20, 3)
			btnCloseEditFormat.Anchor = AnchorStyles.Top Or AnchorStyles.Right
			MyFather.Controls.Add(btnCloseEditFormat)
			btnCloseEditFormat.BringToFront()
		End If
		btnCloseEditFormat.Visible = True
		btnCloseEditFormat.Enabled = True

		mEditingPrintVector = PV


		' A printer name that contains STANDARD_ASCII but is not exactly "GENERIC " plus it is
		' rewritten and saved at once. This runs before the clone below, so mOriginalPrintVector
		' already holds the rewritten name.
		If Not mEditingPrintVector.Printer Is Nothing AndAlso (mEditingPrintVector.Printer.ToUpper(InvariantCulture).Contains(Printer.STANDARD_ASCII.ToUpper(InvariantCulture))) AndAlso Not (mEditingPrintVector.Printer.ToUpper(InvariantCulture) = "GENERIC " + Printer.STANDARD_ASCII.ToUpper(InvariantCulture)) Then
			mEditingPrintVector.Printer = "GENERIC " + Printer.STANDARD_ASCII.ToUpper(InvariantCulture)
			mEditingPrintVector.Save(Nothing, True, True)
		End If

		mOriginalPrintVector = PV.Clone

		LoadData()
		txtExample.Cursor = Cursors.IBeam
		txtSearch.Cursor = Cursors.IBeam
		txtSearchPar.Cursor = Cursors.IBeam
		txtParameter.Cursor = Cursors.IBeam
		txtSearchDisplay.Cursor = Cursors.IBeam
		txtName.Cursor = Cursors.IBeam
		txtNumber.Cursor = Cursors.IBeam
		txtNotes.Cursor = Cursors.IBeam
		txtBasicFilter.Cursor = Cursors.IBeam

		' The scale's Basic version is encoded as major * 100 + minor, so 205 is shown as "2.05".
		' The label and the incompatibility notice appear only above BASIC_DEFAULT_VERSION.
		If PV.Number = PrintVector.BASIC_VECTOR Then
			Dim nVersion As Integer = PV.Scale.BasicVersion


			If nVersion > Basic.BASIC_DEFAULT_VERSION Then
				lblBasicVersion.Visible = True
				lblBasicVersion.Text = FMain.Dictionary.GetText("TXT_BASIC_VERSION", DTXT_BASIC_VERSION) & ": " & (nVersion \ 100).ToString & "." & (nVersion Mod 100).ToString("00")
				lblIncompatible.Visible = True
			Else
				lblBasicVersion.Visible = False
				lblIncompatible.Visible = False
			End If
		End If

		' The fields below are filled with mFireChanged False. It becomes True again near the end
		' of this method, where mChanged is also reset.
		mFireChanged = False

		txtName.Text = mEditingPrintVector.Name
		txtNotes.Text = mEditingPrintVector.Notes
		' A vector with no positive Number shows its Intervals in the number box instead.
		If mEditingPrintVector.Number > 0 Then
			txtNumber.Text = mEditingPrintVector.Number
		Else
			txtNumber.Text = mEditingPrintVector.Intervals
		End If
		' A stored "NONE" selects index 3. Any other value is compared without case against the
		' list items, and an unknown value falls back to index 0 (CRLF).
		If mEditingPrintVector.Term.ToUpper(InvariantCulture) = "NONE" Then
			cboTerminator.SelectedIndex = 3
		Else
			Dim bok As Boolean = False
			For wIndex As Integer = 0 To cboTerminator.Items.Count - 1
				If cboTerminator.Items(wIndex).ToString.ToUpper(InvariantCulture) = mEditingPrintVector.Term.ToUpper(InvariantCulture) Then
					cboTerminator.SelectedIndex = wIndex
					bok = True
					Exit For
				End If
			Next
			If Not bok Then cboTerminator.SelectedIndex = 0
		End If
		mTerminator = mEditingPrintVector.Term
		mPrevTerminator = mTerminator

		If Not TypeOf (mEditingPrintVector) Is Basic Then
			CreateRuler()
		End If


		' A stored GENERIC printer is looked up by name among the languages. If the name is
		' missing, the first language with the same code page is chosen, shown in yellow and
		' reported. If none matches, the box turns red. A named printer missing from the list is
		' replaced by the first one, shown in red and reported. An empty name, or any exception,
		' falls back to GENERIC with the first language.
		Try
			If Not mEditingPrintVector.Printer Is Nothing AndAlso Not mEditingPrintVector.Printer.Trim = "" Then
				If mEditingPrintVector.Printer.Trim.ToUpper(InvariantCulture).StartsWith("GENERIC") Then
					cboPrinter.Text = "GENERIC"
					wPrn = mEditingPrintVector.Printer.Trim.ToUpper(InvariantCulture)
					cboLanguage.Enabled = True
					Dim nIndex As Integer = SetSelectedPriner(wPrn)
					If nIndex < 0 Then
						Dim p As New Printer(mEditingPrintVector.Printer.ToUpper(InvariantCulture))
						Dim nCodePage As Integer
						nCodePage = p.CodePage
						Dim bok As Boolean = False
						For Each gp As Printer.GenericPrinter In cboLanguage.Items
							Dim p1 As New Printer(gp.Name)
							If p1.CodePage = nCodePage Then
								cboLanguage.SelectedItem = gp
								cboLanguage.BackColor = Color.Yellow
								bok = True
								MessageBox.Show(String.Format(FMain.Dictionary.GetText("TXT_CHANGED_PRINTER", DTXT_CHANGED_PRINTER), mEditingPrintVector.Printer.ToUpper(InvariantCulture), "GENERIC " & cboLanguage.Text), Product.ProductName, MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
								bChanged = True
								Exit For
							End If
						Next
						If Not bok Then
							cboLanguage.SelectedText = "0"
							cboLanguage.BackColor = Color.Red

						End If
					Else
						cboLanguage.SelectedIndex = nIndex
						cboLanguage.BackColor = SystemColors.Window
					End If
				Else
					cboPrinter.Text = mEditingPrintVector.Printer.ToUpper(InvariantCulture)
					cboLanguage.SelectedIndex = 0
					cboLanguage.Enabled = False
					cboLanguage.BackColor = SystemColors.Window
					cboPrinter.BackColor = SystemColors.Window
					If cboPrinter.SelectedIndex < 0 Then
						' la impresora no es válida: se selecciona la primera
						cboPrinter.SelectedIndex = 0
						cboPrinter.BackColor = Color.Red
						MessageBox.Show(String.Format(FMain.Dictionary.GetText("TXT_CHANGED_PRINTER", DTXT_CHANGED_PRINTER), mEditingPrintVector.Printer.ToUpper(InvariantCulture), cboPrinter.Text), Product.ProductName, MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
						bChanged = True
					End If
				End If
			Else
				cboPrinter.Text = "GENERIC"
				cboLanguage.SelectedIndex = 0
				cboLanguage.Enabled = True
				cboPrinter.BackColor = SystemColors.Window
				cboLanguage.BackColor = SystemColors.Window
			End If
		Catch ex As Exception
			cboPrinter.Text = "GENERIC"
			cboLanguage.SelectedIndex = 0
			cboLanguage.Enabled = True
			cboPrinter.BackColor = SystemColors.Window
			cboLanguage.BackColor = SystemColors.Window
		End Try
		chkRaw.Checked = mEditingPrintVector.Raw

		' Tab 5 hides when the printer panel is collapsed; otherwise the printer data is loaded.
		' Tabs 1 and 2 hide when the scale's matching block start is 0.
		If scPrint.Panel2Collapsed Then
			mTabVisible(5) = False
		Else
			LoadPrinter()
		End If
		If mEditingPrintVector.Scale.PrintBlocksStart = 0 Then mTabVisible(1) = False
		If mEditingPrintVector.Scale.ParameterPrintBlocksStart = 0 Then mTabVisible(2) = False

		SetTabPrintVisibility()
		Dim bBasic As Boolean = False
		If mEditingPrintVector.Number = PrintVector.BASIC_VECTOR Then bBasic = True
		Dim bDF As Boolean = False
		' bDF is set when the vector's number appears in the scale's DisplayFormat list. Such
		' vectors, like the basic vector, hide the number, printer and terminator fields, and
		' their printer is forced to GENERIC.
		If Not mEditingPrintVector.Scale.DisplayFormat Is Nothing AndAlso mEditingPrintVector.Scale.DisplayFormat.Count > 0 Then
			For Each PN As Integer In mEditingPrintVector.Scale.DisplayFormat
				If mEditingPrintVector.Number = PN Then bDF = True
			Next
		End If
		lblFormatNo.Visible = Not bBasic AndAlso Not bDF
		txtNumber.Visible = Not bBasic AndAlso Not bDF
		btnFormatHelp.Visible = Not bBasic AndAlso Not bDF
		lblPrinter.Visible = Not bBasic AndAlso Not bDF
		cboPrinter.Visible = Not bBasic AndAlso Not bDF

		If bDF Then cboPrinter.Text = "GENERIC"

		lblLanguage.Visible = Not bBasic
		cboLanguage.Visible = Not bBasic
		lblTerm.Visible = Not bBasic AndAlso Not bDF
		cboTerminator.Visible = Not bBasic AndAlso Not bDF
		chkRaw.Visible = Not bBasic


		txtSearch.Text = ""
		chkFilterData.Checked = False
		txtSearchPar.Text = ""
		chkFilterDataPar.Checked = False
		txtBasicFilter.Text = ""
		chkBasicFilter.Checked = False

		mFireChanged = True
		mChanged = False
		mLastPlot = ""
		' Clearing the undo history here makes any later CanUndo mean an edit made since the
		' editor opened; the two status functions read it that way.
		RTFData.ClearUndo()
		RTFData.Cursor = Cursors.IBeam

		RaiseEvent PrintFormatEdit()

		' A printer substitution made above counts as an unsaved change. The change event is
		' raised and mChanged is set, so closing will ask about saving.
		If bChanged Then
			RaiseEvent PrintFormatChanged(mSelectedObject)
			mChanged = True
		End If

	End Sub

	''' <summary>
	''' Returns the 0-based index of the first language item whose name equals sprn without regard
	''' to case, or -1 if there is none.
	''' </summary>
	Private Function SetSelectedPriner(ByVal sprn As String) As Integer
		Dim nIndex As Integer = 0
		Dim nSelected As Integer = -1
		For Each gp As Printer.GenericPrinter In cboLanguage.Items
			If gp.Name.ToUpper(InvariantCulture) = sprn.ToUpper(InvariantCulture) Then
				nSelected = nIndex
				Exit For
			End If
			nIndex += 1
		Next
		Return nSelected
	End Function

	''' <summary>
	''' Page 0 is never removed. The other pages are dropped and re-added from mTabList in index
	''' order wherever mTabVisible is True, so both lists must share the same indexes.
	''' </summary>
	Private Sub SetTabPrintVisibility()
		Dim wIndex As Integer
		While tabPrint.TabPages.Count > 1
			tabPrint.TabPages.RemoveAt(1)
		End While
		For wIndex = 1 To mTabList.Count - 1
			If mTabVisible(wIndex) Then tabPrint.TabPages.Add(mTabList(wIndex))
		Next
	End Sub


	''' <summary>
	''' Each list row shows a command's description and format, and its Tag holds the command's
	''' Index. The list stays empty when the printer has no commands.
	''' </summary>
	Private Sub LoadPrinterCommands()
		Dim p As Printer = mEditingPrintVector.PrinterObj
		Dim item As ListViewItem
		lstPrinterCommands.Items.Clear()
		If Not p.PrinterCommands Is Nothing Then
			For Each cmd As Printer.SCommand In p.PrinterCommands
				item = lstPrinterCommands.Items.Add(cmd.Description)
				item.SubItems.Add(cmd.Format)
				item.Tag = cmd.Index
			Next
		End If
	End Sub

	Private Sub btnCloseFormat_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnCloseEditFormat.Click

		' Cancel leaves the editor open. Yes validates through CheckPrinterData and stays open if
		' that fails; bFormatting is False when the scale has display formats but this vector is
		' not a DisplayFormat. No reloads the vector from its store and re-runs the tree selection
		' to refresh the view.
		If mChanged Then
			Dim rc As DialogResult = MessageBox.Show(FMain.Dictionary.GetText("TXT_PRN_ASK_SAVE", DTXT_PRN_ASK_SAVE), Product.ProductName, MessageBoxButtons.YesNoCancel, MessageBoxIcon.Question)
			If rc = DialogResult.Cancel Then
				Exit Sub
			End If
			If rc = DialogResult.Yes Then
				Dim bFormatting As Boolean = True
				If Not mEditingPrintVector.Scale.DisplayFormat Is Nothing AndAlso mEditingPrintVector.Scale.DisplayFormat.Count > 0 AndAlso Not TypeOf (mEditingPrintVector) Is DisplayFormat Then bFormatting = False
				If Not CheckPrinterData(True, TypeOf (mEditingPrintVector) Is Basic, bFormatting) Then
					Exit Sub
				End If
				btnCloseEditFormat.Enabled = False
				Me.Cursor = Cursors.WaitCursor
				SaveItem("")
				Me.Cursor = Cursors.Default
			Else
				btnCloseEditFormat.Enabled = False
				mEditingPrintVector.Load(Nothing, False)
				TVData_AfterSelect(Nothing, Nothing)
			End If
		End If

		tabPrint.Visible = False
		TVData.Visible = True
		TVData.Width = tabPrint.Width

		' Leaving the editor hides the close button and clears mEditingPrintVector, which the
		' status functions then read as not editing. RTF vectors are made read-only and recoloured
		' with mFireChanged held False, as in the opening step.
		If TypeOf (mEditingPrintVector) Is Basic Then
			ManageScite(True, False, True)
			btnCloseEditFormat.Visible = False
			mEditingPrintVector = Nothing
		Else
			RTFData.ReadOnly = True
			RTFData.BackColor = RTFBACKCOLOR_DISABLED

			btnCloseEditFormat.Visible = False
			If Not mEditingPrintVector.Raw Then
				mFireChanged = False
				HighlightMacros()
				mFireChanged = True
			Else
				mFireChanged = False
				RTFData.SelectionStart = 0
				RTFData.SelectionLength = RTFData.Text.Length
				RTFData.SelectionColor = COLOR_TEXT
				RTFData.SelectionBackColor = RTFData.BackColor
				RTFData.SelectionFont = New Font(RTFData.Font, FontStyle.Regular)
				RTFData.SelectionLength = 0
				RTFData.SelectionStart = 0
				mFireChanged = True
			End If
			mEditingPrintVector = Nothing
			RTFData.SelectionStart = 0
			RTFData.SelectionLength = 0
			RTFSetPosition(0)

			CreateRuler()
			RTFData.Cursor = Cursors.Default
		End If

		RaiseEvent PrintFormatEndEdit()

	End Sub

	''' <summary>
	''' While editing, a vector counts as unsaved when the visible editor can undo. That editor is
	''' SciEditor when it is visible and RTFData otherwise.
	''' </summary>
	Public Function PrintFormatEditStatus() As PRINTFORMAT_EDIT_STATUS
		If mEditingPrintVector Is Nothing Then
			Return PRINTFORMAT_EDIT_STATUS.NOT_EDITING
		End If
		If ((SciEditor.Visible = True) AndAlso (SciEditor.UndoRedo.CanUndo = True)) OrElse ((SciEditor.Visible = False) AndAlso (RTFData.CanUndo = True)) Then
			Return PRINTFORMAT_EDIT_STATUS.EDITING_NOT_SAVED
		Else
			Return PRINTFORMAT_EDIT_STATUS.EDITING_SAVED
		End If
	End Function

	''' <summary>
	''' Returns True when nothing is being edited or there is nothing to undo. Otherwise it asks the
	''' user, returning False on Yes and True on No.
	''' </summary>
	Public Function IgnoreUnsavedPrintFormat() As Boolean
		If mEditingPrintVector Is Nothing Then
			Return True
		End If
		If ((SciEditor.Visible = True) AndAlso (SciEditor.UndoRedo.CanUndo = True)) OrElse ((SciEditor.Visible = False) AndAlso (RTFData.CanUndo = True)) Then
			If MessageBox.Show(FMain.Dictionary.GetText("TXT_PRN_ASK_SAVEEXIT", DTXT_PRN_ASK_SAVEEXIT), Product.ProductName, MessageBoxButtons.YesNo, MessageBoxIcon.Question) = DialogResult.Yes Then
				Return False
			Else
				Return True
			End If
		End If
		Return True
	End Function

#End Region


	Private Sub StopWorking()

	End Sub


	''' <summary>
	''' Exports every object in the current multi-selection.
	''' </summary>
	Private Sub MNUExportSelectedCustomers_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MNUExportSelectedCustomers.Click
		Call Customers.ExportItems(mSelectedObjects)
	End Sub

	Private Sub mParentSelectedObject_Refresh() Handles mParentSelectedObject.Refresh
		RefreshTVData(False)
	End Sub

	''' <summary>
	''' Does nothing when the list has no selection. If mSelectedObject is among the selected items,
	''' it is kept. Otherwise the first item becomes selected, and the old object becomes
	''' mParentSelectedObject when its ObjectType differs from that item's type name.
	''' mSelectedObjects is then rebuilt from all selected tags in list order.
	''' </summary>
	Public Sub SetSelectedObjects()
		If LVData.SelectedItems.Count > 0 Then
			Dim i As Integer
			Dim bUseParent As Boolean = False
			For i = 0 To LVData.SelectedItems.Count - 1
				If mSelectedObject Is LVData.SelectedItems(i).Tag Then
					bUseParent = True
					Exit For
				End If
			Next
			If Not bUseParent Then
				Dim t As Type = LVData.SelectedItems(0).Tag.GetType
				If mSelectedObject.ObjectType = t.ToString Then
				Else
					mParentSelectedObject = mSelectedObject
				End If
				mSelectedObject = LVData.SelectedItems(0).Tag
			End If
			If mSelectedObjects Is Nothing Then
				mSelectedObjects = New Collection
			Else
				mSelectedObjects.Clear()
			End If
			For i = 0 To LVData.SelectedItems.Count - 1
				mSelectedObjects.Add(LVData.SelectedItems(i).Tag)
			Next
			mLVSelectedItem = mSelectedObject
		End If
	End Sub
	''' <summary>
	''' Only a right button click builds a menu, and mLVSelectedItem is cleared first even when no
	''' menu is shown.
	''' </summary>
	Private Sub LVData_MouseUp(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles LVData.MouseUp
		Dim P As New Point(e.X, e.Y)
		mLVSelectedItem = Nothing

		If e.Button = MouseButtons.Right Then
			If LVData.SelectedItems.Count > 0 Then
				SetSelectedObjects()

				If Not mSelectedObject Is Nothing Then
					MNU = mSelectedObject.Menu(mSelectedObjects.Count > 1)

					' Print vectors always get a new menu instead of the object's own. Basic
					' programs and display formats get edit, send and receive items only for a
					' single selection. Other vectors get edit only for a single selection, send
					' and receive always, and bulk change only for several.
					If Not MNU Is Nothing OrElse TypeOf (mSelectedObject) Is PrintVector Then
						If TypeOf (mSelectedObject) Is PrintVector Then
							MNU = New ContextMenu

							If TypeOf (mSelectedObject) Is Basic Then
								If mSelectedObjects.Count = 1 Then
									MNU.MenuItems.Add(MNUEditBasic)
									MNU.MenuItems.Add(MNUTxSelectedBasic)
									MNU.MenuItems.Add(MNURxSelectedBasic)
								End If
							ElseIf TypeOf (mSelectedObject) Is DisplayFormat Then
								If mSelectedObjects.Count = 1 Then
									MNU.MenuItems.Add(MNUEditDisplayFormat)
									MNU.MenuItems.Add(MNUTxSelectedDisplayFormat)
									MNU.MenuItems.Add(MNURxSelectedDisplayFormat)
								End If
							Else
								If mSelectedObjects.Count = 1 Then
									MNU.MenuItems.Add(MNUEditPrintVector)
								End If

								MNU.MenuItems.Add(MNUTxSelectedPrintVectors)
								MNU.MenuItems.Add(MNURxSelectedPrintVectors)
								If mSelectedObjects.Count > 1 Then
									MNU.MenuItems.Add(MNUChangeSelectedPrintVectors)
								End If
							End If
						End If
						If TypeOf (mSelectedObject) Is Customer AndAlso mSelectedObjects.Count > 1 Then
							MNU.MenuItems.Add(MNUExportSelectedCustomers)
						End If
						' A record receives the parent object as its Table, which the down-move
						' limit below reads through NMaxRecords.
						If TypeOf (mSelectedObject) Is Record Then
							CType(mSelectedObject, Record).Table = mParentSelectedObject
						End If
					Else
						MNU = New ContextMenu
					End If

					If mSelectedObject.CanDelete Then
						MNU.MenuItems.Add(MNUDelete)
					End If

					' Cut, copy and paste appear only for a single record, and paste is enabled
					' only after a record has been copied. The record number comes from the item's
					' text. Up needs a number above 0, and down needs one below NMaxRecords - 1,
					' so with 100 records, record 99 gets no down item.
					If TypeOf (mSelectedObject) Is Record Then
						' si el rgistro anterior es válido
						Dim bUpEnabled As Boolean = False
						' si el rgistro siguiente es válido
						Dim bDownEnabled As Boolean = False
						If mSelectedObjects.Count = 1 Then
							MNU.MenuItems.Add(MNUCutSelectedRecord)
							MNU.MenuItems.Add(MNUCopySelectedRecord)
							MNU.MenuItems.Add(MNUPasteSelectedRecord)
							If mCopiedRecord Is Nothing Then
								MNUPasteSelectedRecord.Enabled = False
							Else
								MNUPasteSelectedRecord.Enabled = True
							End If

							Dim nRecord As Integer
							If Integer.TryParse(mSelectedObject(Nothing).Text, nRecord) Then
								If nRecord > 0 Then bUpEnabled = True
								Dim r As Record = mSelectedObject
								If nRecord < r.Table.NMaxRecords - 1 Then bDownEnabled = True
							End If
						End If

						MNU.MenuItems.Add(MNUClearSelectedRecords)
						If bUpEnabled Then
							MNU.MenuItems.Add(MNUUpSelectedRecord)
						End If
						If bDownEnabled Then
							MNU.MenuItems.Add(MNUDownSelectedRecord)
						End If

						MNU.MenuItems.Add(MNUTxSelectedRecords)
						' The broadcast item is added only when the port scan finds PORT_232 with
						' Port232.Udp set.
						Dim sp As SerialPort = (New ScanPort()).FoundSerialPort
						If sp.Port = Ports.PORT_232 AndAlso sp.Port232.Udp Then
							MNU.MenuItems.Add(MNUTxSelectedRecordsBroadcast)
						End If
						MNU.MenuItems.Add(MNURxSelectedRecords)
					End If

					If TypeOf (mSelectedObject) Is Table AndAlso mSelectedObjects.Count > 1 Then
						MNU.MenuItems.Add(MNUTxSelectedTables)
						Dim sp As SerialPort = (New ScanPort()).FoundSerialPort
						If sp.Port = Ports.PORT_232 AndAlso sp.Port232.Udp Then
							MNU.MenuItems.Add(MNUTxSelectedTablesBroadcast)
						End If
						MNU.MenuItems.Add(MNURxSelectedTables)
					End If
				End If
			Else
				MNU = New ContextMenu
			End If

			' A menu with no items is not shown. Showing one sets mLVMenu, which the edit handler
			' checks.
			If Not MNU Is Nothing AndAlso MNU.MenuItems.Count > 0 Then
				mLVMenu = True
				MNU.Show(LVData, P)
			End If
		End If

	End Sub


	Public Sub Big()
		LVData.View = View.LargeIcon
	End Sub
	Public Sub Icon()
		LVData.View = View.SmallIcon
	End Sub
	Public Sub Details()
		LVData.View = View.Details
	End Sub

	Public Sub NewItem()
		mSelectedObject.NewItem()
	End Sub
	''' <summary>
	''' With the list focused, the edit uses the list selection and stops if there is none.
	''' Otherwise the current object alone becomes the selection. Print vectors open this control's
	''' editor, and other objects edit themselves.
	''' </summary>
	Public Sub EditItem()
		If LVData.Focused Then
			If LVData.SelectedItems.Count <= 0 Then Exit Sub
			SetSelectedObjects()
		Else
			If mSelectedObjects Is Nothing Then
				mSelectedObjects = New Collection
			Else
				mSelectedObjects.Clear()
			End If
			mSelectedObjects.Add(mSelectedObject)
		End If
		If TypeOf (mSelectedObject) Is PrintVector Then
			MNUEditPrintVector_Click(Nothing, Nothing)
		Else
			mSelectedObject.EditItem()
		End If
	End Sub

End Class
