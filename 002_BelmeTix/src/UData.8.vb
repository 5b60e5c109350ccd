' Validates and saves the print format being edited, converts its text to the printer's encoding,
' deletes the selected items, and keeps the tree view in step with the add, copy and delete events
' raised by mSelectedObject. SaveItem runs CheckPrinterData first, writes the form fields back
' into the PrintVector, regenerates the RTF, refreshes the editor that shows it, and finally
' raises PrintFormatEdit. The tree handlers work in one of two modes. When mLVSelectedItem is
' Nothing they work on TVData.SelectedNode directly. Otherwise they work on the child of that node
' whose Tag has the same type and id as mLVSelectedItem. DeleteItem depends on this, because it
' sets mLVSelectedItem and swaps mSelectedObject to the parent before deleting.
Imports System.Data.OleDb
Imports System.Text
Imports Dallaza
Imports Dallaza.Printing
Imports Dallaza.Communication
Imports Dallaza.Instruments
Imports System.ComponentModel
Partial Public Class UData
    Inherits System.Windows.Forms.UserControl


#Region " Private methods "

    ''' <summary>
    ''' Returns False at the first rule that fails, after showing a message. The name and the text
    ''' in txtNumber are checked first. Each entry of mNumFormats is then checked against the
    ''' printer settings. A True result can also mean the user accepted the suggested settings, in
    ''' which case the controls have already been changed.
    ''' </summary>
    Private Function CheckPrinterData(Optional ByVal check_name As Boolean = True, Optional ByVal basic_allowed As Boolean = True, Optional ByVal dispformat_allowed As Boolean = True) As Boolean
        Dim i As Integer
        If check_name AndAlso txtName.Text = "" Then
            MessageBox.Show(FMain.Dictionary.GetText("TXT_NO_FORMAT_NAME", DTXT_NO_FORMAT_NAME), Product.ProductName, MessageBoxButtons.OK, MessageBoxIcon.Error)
            Return False
        End If
        ' The loop below reads mNumFormats, so this check must accept txtNumber before any entry
        ' is examined.
        If Not PrintVector.CheckNumFormats(txtNumber.Text, mNumFormats) Then
            MessageBox.Show(FMain.Dictionary.GetText("TXT_PRN_FORMAT_ERROR", DTXT_PRN_FORMAT_ERROR), Product.ProductName, MessageBoxButtons.OK, MessageBoxIcon.Error)
            Return False
        End If

        ' The display formats come from the selected vector's scale. They stay Nothing for other
        ' objects, which turns off the terminator check further down.
        Dim pvector_disp As List(Of Integer) = Nothing
        If mSelectedObject IsNot Nothing AndAlso TypeOf mSelectedObject Is PrintVector Then
            pvector_disp = CType(mSelectedObject, PrintVector).Scale.DisplayFormat
        End If

        For i = 0 To mNumFormats.Length - 1
            If mNumFormats(i) = PrintVector.BASIC_VECTOR Then

                If Not basic_allowed Then
                    MessageBox.Show(FMain.Dictionary.GetText("TXT_WRONG_FMTNUM", DTXT_WRONG_FMTNUM), Product.ProductName, MessageBoxButtons.OK, MessageBoxIcon.Error)
                    Return False
                End If

                Dim printer_text As String = cboPrinter.Text.ToUpper(System.Globalization.CultureInfo.InvariantCulture)
                Dim language As String = cboLanguage.Text.ToUpper(System.Globalization.CultureInfo.InvariantCulture)
                ' A BASIC_VECTOR entry needs all three of these: the GENERIC printer, the default
                ' BASIC terminator and raw mode. Any one mismatch triggers the question.
                If printer_text <> "GENERIC" OrElse _
                   cboTerminator.Text <> PrintVector.BASIC_DEFAULT_TERMINATOR OrElse _
                    Not chkRaw.Checked Then
                    ' On Yes, the first printer item whose uppercase text is GENERIC is selected
                    ' and the other settings are forced. The method then returns True at once, so
                    ' later entries in mNumFormats are not checked. On No it returns False.
                    If MessageBox.Show(String.Format(FMain.Dictionary.GetText("TXT_CHECK_BASIC_FORMAT", DTXT_CHECK_BASIC_FORMAT), PrintVector.BASIC_VECTOR, "GENERIC", Printer.STANDARD_ASCII, PrintVector.BASIC_DEFAULT_TERMINATOR, chkRaw.Text), Product.ProductName, MessageBoxButtons.YesNo, MessageBoxIcon.Question) = Windows.Forms.DialogResult.Yes Then
                        Dim j As Integer
                        For j = 0 To cboPrinter.Items.Count - 1
                            If cboPrinter.Items.Item(j).ToString.ToUpper(System.Globalization.CultureInfo.InvariantCulture) = "GENERIC" Then
                                cboPrinter.SelectedIndex = j
                                Exit For
                            End If
                        Next
                        cboLanguage.Text = Printer.STANDARD_ASCII
                        cboTerminator.Text = PrintVector.BASIC_DEFAULT_TERMINATOR
                        chkRaw.Checked = True
                        Return True
                    End If
                    Return False
                End If
                ' When a BASIC entry already has the right settings, the loop stops here, so any
                ' entries after it are never validated.
                Exit For

            ElseIf mNumFormats(i) = PrintVector.DISPLAY_VECTOR Then
                If Not dispformat_allowed Then
                    MessageBox.Show(FMain.Dictionary.GetText("TXT_WRONG_FMTNUM", DTXT_WRONG_FMTNUM), Product.ProductName, MessageBoxButtons.OK, MessageBoxIcon.Error)
                    Return False
                End If
            Else

                ' An entry listed in the scale's display formats must use
                ' DISPLAY_VECTOR_TERMINATOR. For example, with display formats {3, 5} and
                ' mNumFormats {5}, a different terminator triggers the question. Yes fixes the
                ' terminator and returns True; No returns False.
                If pvector_disp IsNot Nothing AndAlso pvector_disp.Count > 0 Then
                    Dim k As Integer
                    For k = 0 To pvector_disp.Count - 1
                        If mNumFormats(i) = pvector_disp(k) Then
                            If cboTerminator.Text <> PrintVector.DISPLAY_VECTOR_TERMINATOR Then
                                If MessageBox.Show(String.Format(FMain.Dictionary.GetText("TXT_CHECK_FORMAT", DTXT_CHECK_FORMAT), pvector_disp(k), PrintVector.DISPLAY_VECTOR_TERMINATOR), Product.ProductName, MessageBoxButtons.YesNo, MessageBoxIcon.Question) = Windows.Forms.DialogResult.Yes Then
                                    cboTerminator.Text = PrintVector.DISPLAY_VECTOR_TERMINATOR
                                    Return True
                                End If
                                Return False
                            End If
                        End If
                    Next
                End If

            End If
        Next
        Return True
    End Function

#End Region

#Region " Public methods "

    ''' <summary>
    ''' Only PrintVector objects go through validation and field copying. Every object type then has
    ''' its RTF regenerated and its editor reset to a clean, unchanged state. After that the backup
    ''' vector is refreshed, PrintFormatEdit is raised and the block count is reported.
    ''' </summary>
    Public Sub SaveItem(Optional ByVal printername As String = "")

        Dim item As Base = CType(mSelectedObject, Base)

        Dim rtf_text As String
        ' recreate Printing Vector from 'Editing Printing Vector'
        Dim header_allowed As Boolean = True
        ' The flag is cleared for the save and set back to True at the end. It is also restored
        ' before the early exit on failed validation, so a rejected save does not leave it off.
        mFireChanged = False
        If TypeOf mSelectedObject Is PrintVector Then
            mFireChanged = True

            header_allowed = True
            Dim tpv As PrintVector = CType(mSelectedObject, PrintVector)
            ' A scale that has display formats allows the DISPLAY_VECTOR number only when the
            ' vector being edited is a DisplayFormat. The result is passed as dispformat_allowed.
            If tpv.Scale.DisplayFormat IsNot Nothing AndAlso tpv.Scale.DisplayFormat.Count > 0 Then
                If Not TypeOf mEditingPrintVector Is DisplayFormat Then
                    header_allowed = False
                End If
            End If

            ' BASIC_VECTOR is only accepted when the selected object is a Basic item.
            If Not CheckPrinterData(True, TypeOf mSelectedObject Is Basic, header_allowed) Then
                mFireChanged = True
                Exit Sub
            End If
            mFireChanged = False

            Dim ppv As PrintVector = CType(mSelectedObject, PrintVector)
            ppv.Name = txtName.Text
            ppv.Notes = txtNotes.Text
            ' For a GENERIC printer the stored name is the uppercase name of the selected language
            ' item, not the printer combo text.
            If cboPrinter.Text.Trim.ToUpper(System.Globalization.CultureInfo.InvariantCulture) = "GENERIC" Then
                ppv.Printer = CType(cboLanguage.SelectedItem, Printer.GenericPrinter).Name.ToUpper(System.Globalization.CultureInfo.InvariantCulture)
            Else
                ppv.Printer = cboPrinter.Text
            End If
            cboLanguage.BackColor = SystemColors.Window
            ' The last terminator entry means no terminator and is stored as "NONE". Any lower
            ' index stores its text. For example, with 4 items, index 3 gives "NONE" and index 1
            ' gives that item's text. A typed value (index -1) is stored as typed.
            ppv.Term = IIf(cboTerminator.SelectedIndex < cboTerminator.Items.Count - 1, cboTerminator.Text, "NONE")
            ' Several formats are stored as the original interval text plus the parsed list, with
            ' Number set to -1. A single format is stored as a number, so "7" becomes 7.
            If mNumFormats.Length > 1 Then
                ppv.Intervals = txtNumber.Text
                ppv.Number = -1
                ppv.Numbers = mNumFormats
            Else
                ppv.Number = CInt(txtNumber.Text)
            End If
            ppv.Raw = chkRaw.Checked
            ' header_allowed is reused here for ToRtf below. Raw vectors are rendered without a
            ' header.
            header_allowed = Not ppv.Raw

        End If
        mSelectedObject.RtfData = ConvertRtf()

        ' ConvertRtf's output holds the unmasked special characters. ReplaceCrlfBlocks turns them
        ' back into masked form before the text is kept in mRtfText.
        rtf_text = mSelectedObject.RtfData
        ' the "rtf_text" variable will contain all the unmasked special characters
        ' make sure the rtfdata contains the masked characters instead
        rtf_text = ReplaceCrlfBlocks(rtf_text)

        mRtfText = rtf_text
        ' Basic items are edited in SciEditor. Clearing mChanged and the undo buffer makes the
        ' saved text the new baseline.
        If TypeOf mSelectedObject Is Basic Then

            mChanged = False
            SciEditor.UndoRedo.EmptyUndoBuffer()


        Else

            ' refresh RTF data
            RTFData.Clear()

            ' Objects that are not a PrintVector keep header_allowed as True, so their text is
            ' rendered with a header.
            RTFData.Text = ToRtf(rtf_text, header_allowed)
            ' reset RTF format to default
            RTFData.SelectionStart = 0
            RTFData.SelectionLength = 0
            ' The caret goes to the start before the ruler is drawn. HighlightMacros moves the
            ' selection, so the caret is reset again after it.
            RTFSetPosition(0)

            ' print ruler
            CreateRuler()

            ' if raw mode is not active, highlight macros and reset RTF position
            If Not chkRaw.Checked Then
                HighlightMacros()

                RTFData.SelectionStart = 0
                RTFData.SelectionLength = 0
                RTFSetPosition(0)
            End If

            ' mLastRtfData is taken after highlighting, so it matches exactly what the box now
            ' shows.
            mLastRtfData = RTFData.Text
            mLastPlot = ""


            ' disable change flag
            mChanged = False

            ' enable RTF editing (format strings)
            If mEditingPrintVector IsNot Nothing Then
                RTFData.ReadOnly = False
                RTFData.BackColor = RTFBACKCOLOR_ENABLED
            End If

            ' Clearing undo stops the user from undoing back past the saved content.
            RTFData.ClearUndo()

        End If
        cboPrinter.BackColor = SystemColors.Window
        cboLanguage.BackColor = SystemColors.Window

        mFireChanged = True

        ' remark: since the object has been saved, the backup object (mOriginalPrintVector)
        ' must be updated too
        If mEditingPrintVector IsNot Nothing Then
            ' The backup becomes a copy of the saved vector, so later comparisons or reverts start
            ' from this save.
            mOriginalPrintVector = mEditingPrintVector.Clone
        End If


        ' notify that the format has been saved
        RaiseEvent PrintFormatEdit()
        ' Raw vectors report their DataSize. Others report how many print rows they have, passed
        ' as text.
        If TypeOf mSelectedObject Is PrintVector Then
            Dim ppv As PrintVector = CType(mSelectedObject, PrintVector)
            If ppv.Raw Then
                OnPrintBlocksNo(ppv.DataSize)
            Else
                ' number of blocks (REMARK: DOESN'T WORK WITH CONT. VECTORS)
                OnPrintBlocksNo(ppv.PrintRows.Count.ToString)
            End If
        End If


    End Sub

    ''' <summary>
    ''' Returns the format text re-encoded for the target printer. The text is converted from UTF-16
    ''' bytes into the printer's encoding and decoded back. With the default fallback, characters
    ''' that encoding cannot hold come back as its replacement character. enc receives the encoding
    ''' only when the caller passes a non-Nothing value.
    ''' </summary>
    Public Function GetCodedRtf(ByRef enc As System.Text.Encoding, Optional ByVal convert_end As Boolean = True) As String

        Dim uc As New UnicodeEncoding
        Dim bbuf() As Byte
        Dim dbuf() As Byte
        Dim enc1 As Encoding = System.Text.Encoding.Default

        Dim s As String
        ' When special characters are enabled, the text comes from mOriginalRtfText instead of the
        ' editor contents.
        If mSpecialCharsEnabled Then
            s = ConvertRtf(mOriginalRtfText)
        Else
            s = ConvertRtf()
        End If


        ' The encoding is chosen in this order: the editing vector's printer object, then a
        ' Printer built from the selected vector's printer name, then Encoding.Default.
        If mEditingPrintVector IsNot Nothing AndAlso mEditingPrintVector.PrinterObj IsNot Nothing Then
            enc1 = mEditingPrintVector.PrinterObj.Encoding
        ElseIf TypeOf mSelectedObject Is PrintVector Then
            Dim tpv As PrintVector = CType(mSelectedObject, PrintVector)
            If tpv.Printer <> "" Then
                Dim p As New Printer(tpv.Printer)
                enc1 = p.Encoding
            End If
        End If

        bbuf = uc.GetBytes(s)
        dbuf = System.Text.Encoding.Convert(uc, enc1, bbuf)

        s = enc1.GetString(dbuf)

        If enc IsNot Nothing Then
            enc = enc1
        End If
        Return s


    End Function

    ''' <summary>
    ''' While a vector is open for editing, the checkbox is read, because it may hold a raw setting
    ''' that has not been saved yet. Otherwise the stored Raw flag is used, which assumes
    ''' mSelectedObject is a PrintVector.
    ''' </summary>
    Public Function MacrosManaged() As Boolean
        If mEditingPrintVector Is Nothing Then
            Return Not CType(mSelectedObject, PrintVector).Raw
        End If
        Return Not chkRaw.Checked
    End Function

    Public Sub DeleteItem()
        ' Read before the question: on Mono the focus does not come back to the list when it closes.
        Dim lv_focused As Boolean = LVData.Focused
        If MessageBox.Show(Me, FMain.Dictionary.GetText("TXT_ASK_DELETE_ITEMS", DTXT_ASK_DELETE_ITEMS), _
                          FMain.Dictionary.GetText("TXT_DELITEM", DTXT_DELITEM), MessageBoxButtons.YesNo, _
                           MessageBoxIcon.Question, MessageBoxDefaultButton.Button2) = Windows.Forms.DialogResult.Yes Then
            ' If the list had focus, its selection is deleted, and nothing is deleted if the
            ' selection is empty. Otherwise only the current object is deleted.
            Try
                If lv_focused Then
                    If LVData.SelectedItems.Count > 0 Then
                        SetSelectedObjects()
                    Else
                        Exit Sub
                    End If
                Else
                    If mSelectedObjects Is Nothing Then
                        mSelectedObjects = New Collection
                    Else
                        mSelectedObjects.Clear()
                    End If
                    mSelectedObjects.Add(mSelectedObject)
                End If

                ' mSelectedObject is WithEvents, so after this swap the parent's AfterDelete
                ' events reach this control's handler. The Customers cast below also relies on the
                ' parent being the collection.
                mSelectedObject = mParentSelectedObject
                Dim obj As Base
                ' The Collection is 1-based. Each pass handles the first item and then removes it
                ' until none are left. An exception stops the loop and leaves the rest of the
                ' items in place.
                Do While mSelectedObjects.Count > 0

                    obj = mSelectedObjects(1)
                    ' In list mode, mLVSelectedItem is pointed at the item being deleted so that
                    ' mSelectedObject_AfterDelete can find its tree node.
                    If mLVSelectedItem IsNot Nothing Then
                        mLVSelectedItem = obj
                    End If

                    Dim deleted_item As Boolean = True
                    If TypeOf obj Is Customer Then
                        ' While synchronized, a customer is only marked as deleted through its
                        ' collection, so its record survives.
                        If nFMain.IsSynchronized Then
                            deleted_item = False
                            CType(mSelectedObject, Customers).SetAsDeleted(obj.IDChild, Nothing)
                        End If
                    End If

                    If deleted_item Then
                        mParentSelectedObject.DeleteItem(obj.IDChild, True)
                    End If

                    mSelectedObjects.Remove(1)
                Loop


            Catch ex As Exception
                MessageBox.Show(ex.Message, Product.ProductName, MessageBoxButtons.OK, MessageBoxIcon.Error)
            End Try
        End If

    End Sub

#End Region

#Region " Event handlers "

    ''' <summary>
    ''' Each view menu changes the list view mode and then asks mMyFather to use the same mode.
    ''' </summary>
    Private Sub mnuDetails_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuDetails.Click

        Details()
        mMyFather.SyncIconsView(LVData.View)

    End Sub


    Private Sub mnuBig_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuBig.Click

        Big()
        mMyFather.SyncIconsView(LVData.View)

    End Sub


    Private Sub mnuIcons_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuIcons.Click

        Icon()
        mMyFather.SyncIconsView(LVData.View)
    End Sub


    ''' <summary>
    ''' Programmatic moves can set mDisableSplitterSave to avoid saving the position. The ruler is
    ''' redrawn because the editor width has changed.
    ''' </summary>
    Private Sub Splitter1_SplitterMoved(ByVal sender As Object, ByVal e As System.Windows.Forms.SplitterEventArgs) Handles scMain.SplitterMoved
        If Not mDisableSplitterSave Then
            Dim ccg As Configuration = Configuration.DeSerializeConfiguration
            ccg.SplitterX = e.SplitX.ToString
            ccg.SerializeConfiguration()
            CreateRuler()
        End If
    End Sub


    ''' <summary>
    ''' Backspace moves up to the parent object, but only while the print editor is hidden. The root
    ''' nodes are tried in turn until SelectNode finds and selects the parent.
    ''' </summary>
    Private Sub LVData_KeyPress(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyPressEventArgs) Handles LVData.KeyPress
        Dim c As Integer = AscW(e.KeyChar)

        If Not scPrint.Visible Then
            If c = Keys.Back Then
                If mParentSelectedObject IsNot Nothing Then
                    mSelectedObject = mParentSelectedObject
                    For Each node As TreeNode In TVData.Nodes
                        If SelectNode(mSelectedObject, node) Then
                            Exit For
                        End If
                    Next
                End If
            End If
        End If

    End Sub


    ''' <summary>
    ''' Forwarded so that Backspace in the text box follows the same rule.
    ''' </summary>
    Private Sub RTFData_KeyPress(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyPressEventArgs) Handles RTFData.KeyPress
        LVData_KeyPress(sender, e)
    End Sub


    ''' <summary>
    ''' Adds the new item's node and its subtree. In tree mode it goes under the selected node; in
    ''' list mode it goes under the child that matches mLVSelectedItem. The new node is selected. A
    ''' new PrintVector is then opened for editing.
    ''' </summary>
    Private Sub mSelectedObject_AfterAdd(ByVal Item As IBase) Handles mSelectedObject.AfterAdd

        Dim mSelected_CN As TreeNode
        Dim Selected_CN As TreeNode
        Dim open_new As Boolean = False

        If mLVSelectedItem Is Nothing Then

            mSelected_CN = TVData.SelectedNode
            Selected_CN = Item.Node


            ' attachments: add image
            If TypeOf Selected_CN.Tag Is Attachment Then
                If Selected_CN.ImageIndex < 0 Then
                    Dim att As Attachment = CType(Selected_CN.Tag, Attachment)
                    Dim att_type As String = att.Type
                    Dim img_index As Integer = -1

                    ' Attachment icons are cached by type. The image index is the count of ImgList
                    ' images when the first attachment appeared, plus the type's position in
                    ' mAttIconTypes. For example, with a base of 20, the second type gets 21. This
                    ' only holds while images are appended in step here.
                    If mAttIconTypes Is Nothing Then
                        mAttIconTypes = New List(Of String)
                        mLastListImageIndex = ImgList.Images.Count
                    ElseIf mAttIconTypes.Contains(att.Type) Then
                        img_index = mLastListImageIndex + mAttIconTypes.IndexOf(att.Type)
                    End If

                    If img_index < 0 Then
                        mAttIconTypes.Add(att.Type)
                        ' Small and big icons are added together so that both image lists keep the
                        ' same index for each type.
                        ImgList.Images.Add(att.SmallIcon.ToBitmap)
                        ImgBig.Images.Add(att.BigIcon.ToBitmap)
                        img_index = ImgList.Images.Count - 1
                    End If

                    Selected_CN.ImageIndex = img_index
                    Selected_CN.SelectedImageIndex = img_index
                End If


            ElseIf TypeOf Selected_CN.Tag Is PrintVector Then
                open_new = True

            ElseIf TypeOf Selected_CN.Tag Is Scale AndAlso mModelsInfo IsNot Nothing AndAlso mModelsInfo.Count > 0 Then
                For Each mi As ModelInfo In mModelsInfo
                    If mi.ModelName = Selected_CN.Tag.Version.Firmware_Name Then
                        Selected_CN.ImageIndex = mi.ModelImageIndex
                        Selected_CN.SelectedImageIndex = mi.ModelImageIndex
                        Exit For
                    End If
                Next

            End If


            mSelected_CN.Nodes.Add(Selected_CN)
            RecursiveTreeNode(Item, Selected_CN)

            TVData.SelectedNode = Selected_CN

        Else
            ' The matching child must have the same runtime type and the same id. If reading id
            ' throws, that child is treated as the match.
            For Each node As TreeNode In TVData.SelectedNode.Nodes
                Dim Type1 As Type = node.Tag.GetType
                Dim Type2 As Type = mLVSelectedItem.GetType
                If Type1 Is Type2 Then
                    Dim add_node As Boolean = False
                    Try
                        If node.Tag.id = mLVSelectedItem.id Then add_node = True
                    Catch ex As Exception
                        add_node = True
                    End Try
                    If add_node Then
                        Selected_CN = Item.Node
                        node.Nodes.Add(Selected_CN)
                        RecursiveTreeNode(Item, Selected_CN)
                        TVData.SelectedNode = Selected_CN
                        If TypeOf Selected_CN.Tag Is PrintVector Then
                            open_new = True
                        End If

                        Exit For
                    End If
                End If
            Next
        End If

        ' If the selected item is a PVEctor, automatically open it for editing (available only
        ' if the selection comes from a LV menu (mLVMenu = False) or if the LV is not visible)
        If open_new Then
            ' mLVMenu is cleared before calling the edit handler, so the handler runs as if the
            ' call came from outside the list menu.
            mLVMenu = False
            MNUEditPrintVector_Click(Nothing, Nothing)
        End If

    End Sub


    ''' <summary>
    ''' Works like AfterAdd for each item, but does not set icons or open anything. At the end it
    ''' selects the parent that was used, which in list mode is the last same-type child that was
    ''' examined.
    ''' </summary>
    Private Sub mSelectedObject_AfterMultiAdd(ByVal Items As Collection) Handles mSelectedObject.AfterMultiAdd

        Dim mSelected_CN As TreeNode = Nothing
        Dim Selected_CN As TreeNode

        Dim item As IBase

        For Each item In Items

            If mLVSelectedItem Is Nothing Then

                mSelected_CN = TVData.SelectedNode
                Selected_CN = item.Node
                mSelected_CN.Nodes.Add(Selected_CN)
                RecursiveTreeNode(item, Selected_CN)

            Else
                For Each node As TreeNode In TVData.SelectedNode.Nodes
                    Dim Type1 As Type = node.Tag.GetType
                    Dim Type2 As Type = mLVSelectedItem.GetType
                    If Type1 Is Type2 Then
                        Dim add_node As Boolean = False
                        Try
                            If node.Tag.id = mLVSelectedItem.id Then add_node = True
                        Catch ex As Exception
                            add_node = True
                        End Try
                        mSelected_CN = node
                        If add_node Then
                            Selected_CN = item.Node
                            node.Nodes.Add(Selected_CN)
                            RecursiveTreeNode(item, Selected_CN)
                            Exit For
                        End If
                    End If
                Next
            End If

        Next

        If mSelected_CN IsNot Nothing Then TVData.SelectedNode = mSelected_CN

    End Sub

    ''' <summary>
    ''' Finds the deleted item's node in the same way as the add handlers and exits if list mode
    ''' finds nothing. Root nodes are never removed. The parent of a removed node is selected, and
    ''' the list is redrawn in list mode.
    ''' </summary>
    Private Sub mSelectedObject_AfterDelete() Handles mSelectedObject.AfterDelete

        Dim item_node As TreeNode = Nothing
        Dim node As TreeNode

        If mLVSelectedItem Is Nothing Then
            item_node = TVData.SelectedNode
        Else
            Dim found As Boolean = False
            For Each node In TVData.SelectedNode.Nodes
                Dim Type1 As Type = node.Tag.GetType
                Dim Type2 As Type = mLVSelectedItem.GetType
                If Type1 Is Type2 Then
                    If node.Tag.id = mLVSelectedItem.id Then
                        item_node = node
                        found = True
                        Exit For
                    End If
                End If
            Next
            If Not found Then Exit Sub
        End If

        Dim cn As TreeNode = Nothing

        If item_node IsNot Nothing Then
            If item_node.Parent IsNot Nothing Then

                Dim delete_item As Boolean = True
                If TypeOf item_node.Tag Is Customer Then
                    Dim c As Customer = CType(item_node.Tag, Customer)
                    ' A synchronized customer that is marked as deleted stays in the tree and only
                    ' gets image 14.
                    If nFMain.IsSynchronized AndAlso c.Deleted Then
                        delete_item = False
                        item_node.ImageIndex = 14
                        item_node.SelectedImageIndex = 14
                    End If
                End If

                If delete_item Then
                    cn = item_node.Parent
                    Dim i As Integer = item_node.Index
                    item_node.Nodes.Clear()
                    item_node.Remove()
                End If
            End If
        End If

        ' select the parent of the deleted node
        If item_node IsNot Nothing AndAlso cn IsNot Nothing Then TVData.SelectedNode = cn

        If mLVSelectedItem IsNot Nothing Then
            ShowLVData(0)
        End If

    End Sub

    ''' <summary>
    ''' Returns the previous cursor so the caller can restore it. Refresh and DoEvents make the new
    ''' cursor show before the calling code goes on working on the UI thread.
    ''' </summary>
    Private Function SetCursor(ByVal NewCursor As Cursor) As Cursor
        Dim ToReturn As Cursor

        ToReturn = Me.Cursor
        RecursiveSetCursor(NewCursor, Me)

        Me.Refresh()
        Application.DoEvents()

        Return ToReturn
    End Function

    ''' <summary>
    ''' Container is late-bound, so any object with a Controls collection is walked. Errors are
    ''' ignored at every level.
    ''' </summary>
    Private Sub RecursiveSetCursor(ByVal NewCursor As Cursor, ByVal Container As Object)

        Dim C As Control

        Try

            Try
                CType(Container, Control).Cursor = NewCursor
            Catch ex As Exception
            End Try

            For Each C In Container.Controls
                RecursiveSetCursor(NewCursor, C)
            Next

        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Copied customers are added to gCustomers. The copy is placed as a sibling of the source:
    ''' under the selected node's parent in tree mode, or under the selected node in list mode.
    ''' </summary>
    Private Sub mSelectedObject_AfterCopy(ByVal Item As IBase) Handles mSelectedObject.AfterCopy

        If Item.ObjectType = "BelmeTix.Customer" Then
            gCustomers.Add(CType(Item, Customer))
        End If

        Dim Selected_CN As TreeNode
        If mLVSelectedItem Is Nothing Then

            Selected_CN = Item.Node
            TVData.SelectedNode.Parent.Nodes.Add(Selected_CN)
            RecursiveTreeNode(Item, Selected_CN)
            TVData.SelectedNode = Selected_CN

        Else
            For Each node As TreeNode In TVData.SelectedNode.Nodes
                Dim Type1 As Type = node.Tag.GetType
                Dim Type2 As Type = mLVSelectedItem.GetType
                If Type1 Is Type2 Then
                    Dim add_node As Boolean = False
                    Try
                        If node.Tag.id = mLVSelectedItem.id Then add_node = True
                    Catch ex As Exception
                        add_node = True
                    End Try
                    If add_node Then
                        Selected_CN = Item.Node
                        node.Parent.Nodes.Add(Selected_CN)
                        RecursiveTreeNode(Item, Selected_CN)
                        TVData.SelectedNode = Selected_CN
                        Exit For
                    End If
                End If
            Next
        End If

    End Sub


    Private Sub mSelectedObject_AfterCopyOtherParent(ByVal Item As IBase, ByVal ParentID As Integer) Handles mSelectedObject.AfterCopyOtherParent

        If Item.ObjectType = "BelmeTix.Customer" Then
            gCustomers.Add(CType(Item, Customer))
        End If

        ' The target parent is searched for from the first root node. If it is not found, nothing
        ' happens.
        Dim node As TreeNode = Me.RecursiveTreeNodeSearch(TVData.Nodes(0), ParentID)
        If node IsNot Nothing Then

            SelectNode(node.Tag, node.Parent)

            ' Check if the node has already been inserted
            Dim tn As TreeNode
            Dim node_found As Boolean = False
            ' If a child with the copied item's id is already present, that child is selected
            ' instead of adding a duplicate.
            For Each tn In node.Nodes
                If tn.Tag.id = Item.IDChild Then
                    SelectNode(tn.Tag, node)
                    node_found = True
                    Exit For
                End If
            Next

            If Not node_found Then
                tn = Item.Node
                node.Nodes.Add(tn)
                RecursiveTreeNode(Item, tn)
                TVData.SelectedNode = tn
            End If
        End If

    End Sub

    ''' <summary>
    ''' A depth-first search that returns the first node whose Tag id equals objID, or Nothing.
    ''' Nodes tagged with the listed collection types are not returned. The test for a node with
    ''' children excludes Customers, while the test for a leaf excludes Attachments instead.
    ''' </summary>
    Private Function RecursiveTreeNodeSearch(ByVal fromnode As TreeNode, ByVal objID As Integer) As TreeNode

        If Not TypeOf fromnode.Tag Is Customers AndAlso _
           Not TypeOf fromnode.Tag Is PrintVectors AndAlso _
           Not TypeOf fromnode.Tag Is Databases AndAlso _
           Not TypeOf fromnode.Tag Is Setups AndAlso _
           Not TypeOf fromnode.Tag Is Headers AndAlso _
           fromnode.Tag.id = objID Then
            Return fromnode
        Else
            For Each no As TreeNode In fromnode.Nodes
                If no.Nodes.Count > 0 Then
                    Dim tn As TreeNode = RecursiveTreeNodeSearch(no, objID)
                    If tn IsNot Nothing Then
                        Return tn
                    End If
                Else
                    If Not TypeOf no.Tag Is PrintVectors AndAlso _
                       Not TypeOf no.Tag Is Databases AndAlso _
                       Not TypeOf no.Tag Is Setups AndAlso _
                       Not TypeOf no.Tag Is Headers AndAlso _
                       Not TypeOf no.Tag Is Attachments AndAlso _
                       no.Tag.id = objID Then

                        Return no
                    End If
                End If
            Next

        End If

        Return Nothing

    End Function

    ''' <summary>
    ''' Acts only when the node is not yet expanded and no selection update is in progress. It
    ''' expands the node and then edits the item, using the print editor for a PrintVector. Any
    ''' error is ignored.
    ''' </summary>
    Private Sub TVData_DoubleClick(ByVal sender As Object, ByVal e As System.EventArgs) Handles TVData.DoubleClick
        If Not mSelectionUpdating Then
            Try
                Dim itm As IBase = CType(TVData.SelectedNode.Tag, IBase)

                If Not IsNothing(itm) Then
                    If Not TVData.SelectedNode.IsExpanded Then
                        TVData.SelectedNode.Expand()
                        If TypeOf itm Is PrintVector Then
                            mLVMenu = False
                            MNUEditPrintVector_Click(Nothing, Nothing)
                        Else
                            itm.EditItem()
                        End If
                    End If
                End If
            Catch ex As Exception

            End Try
        End If
    End Sub

    Private Sub mnuEditCut_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles mnuEditCut.Click
        RTFData.Cut()
    End Sub


    Private Sub mnuEditCopy_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles mnuEditCopy.Click
        RTFData.Copy()
    End Sub


    Private Sub mnuEditPaste_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles MnuEditPaste.Click
        ' Pastes only when the clipboard holds text, so other formats never enter the box.
        If Clipboard.GetDataObject.GetDataPresent(DataFormats.Text) Then
            RTFData.Paste()
        End If
    End Sub

    ''' <summary>
    ''' Redo goes to whichever editor is visible: SciEditor for Basic items, RTFData otherwise.
    ''' </summary>
    Public Sub Redo()
        If SciEditor.Visible Then
            If SciEditor.UndoRedo.CanRedo Then
                SciEditor.UndoRedo.Redo()
            End If
        Else
            If RTFData.CanRedo Then
                RTFData.Redo()
            End If
        End If
    End Sub

    Private Sub mnuEditRedo_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles mnuEditRedo.Click
        Redo()
    End Sub

#End Region
End Class
