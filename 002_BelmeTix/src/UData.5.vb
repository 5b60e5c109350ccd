' Builds a tree of objects rooted at gCustomers, fills a list view with the selected node's
' children, and shows the selected object's text in an editor with an optional print preview.
' RecursiveTreeNode turns IBase items into tree nodes and skips kinds that the configuration
' hides. In fast mode it builds only one level, and a node's children are loaded when that node is
' selected. RefreshTVData rebuilds the tree and finds the old selection again through SelectNode,
' and changing TVData.SelectedNode drives TVData_AfterSelect. The methods share mSelectedObject,
' mParentSelectedObject, the attachment icon cache and the bOnRefresh and mFireChanged guard
' flags.
Imports Dallaza.Communication
Imports Dallaza.Dictionary

Partial Public Class UData
    Inherits System.Windows.Forms.UserControl

#Region "Definizioni Costanti"
    ''' <summary>
    ''' Fallback caption for the preview label, used when the dictionary has no entry for the key
    ''' TXT_PRN_PPREVIEW.
    ''' </summary>
    Private Const DTXT_PRN_PPREVIEW As String = "Preview"
#End Region

#Region "Variabili di Ambiente"
#End Region

#Region "Eventi"

#End Region

#Region "Properties"

#End Region

#Region "Funzioni Private"
    ''' <summary>
    ''' Adds the visible children of Item under a tree node and returns the node they were added to.
    ''' With ParentNode = Nothing, Item's own node is first added as a root. In fast mode only one
    ''' level is built, and TVData_AfterSelect later calls this again with the selected node to fill
    ''' it.
    ''' </summary>
    Private Function RecursiveTreeNode(ByVal Item As IBase, ByVal ParentNode As TreeNode) As TreeNode
        Dim Obj As IBase
        Dim NewNode As TreeNode
        Dim MyNode As TreeNode

        ' A root call adds Item's node itself; a call with a parent only appends the children to
        ' the node it is given.
        If ParentNode Is Nothing Then
            NewNode = Item.Node
            TVData.Nodes.Add(NewNode)
            MyNode = NewNode
        Else
            MyNode = ParentNode
        End If

        Try
            ' A child whose Node is Nothing is skipped, and so is a child of a kind whose matching
            ' configuration Show flag is off.
            For Each Obj In Item.Items
                NewNode = Obj.Node

                If Not NewNode Is Nothing Then
                    If Not TypeOf Obj Is Databases OrElse mConfiguration.ShowArchive Then
                        If Not TypeOf Obj Is PrintVectors OrElse mConfiguration.ShowPrint Then
                            If Not TypeOf Obj Is Setups OrElse mConfiguration.ShowSetup Then
                                ' This is the same filter as the other levels, written as a
                                ' negation: Headers are dropped only when ShowHeading is False.
                                If Not (TypeOf Obj Is Headers And Not mConfiguration.ShowHeading) Then
                                    If Not TypeOf Obj Is Attachments OrElse mConfiguration.ShowAttachment Then
                                        If Not TypeOf Obj Is Basics OrElse mConfiguration.ShowBasic Then
                                            If Not TypeOf Obj Is DisplayFormats OrElse mConfiguration.ShowDisplayFormats Then

                                                ' Attachments without an image get an icon per
                                                ' distinct attachment Type. The icon is cached in
                                                ' ImgList and ImgBig so that the two image lists
                                                ' keep the same indexes.
                                                If NewNode.ImageIndex < 0 AndAlso TypeOf Obj Is Attachment Then
                                                    Dim oAttachment As Attachment = DirectCast(Obj, Attachment)
                                                    Dim dummyPath As String = oAttachment.Type
                                                    Dim dummyImgIndex As Integer = -1

                                                    ' On first use the cache records the index at which
                                                    ' the first attachment icon will land. Example: if
                                                    ' ImgList holds 12 images, the first new Type gets
                                                    ' 12 and the second gets 13, so a later item of the
                                                    ' first Type resolves to 12 + 0.
                                                    If mAttIconTypes Is Nothing Then
                                                        mAttIconTypes = New List(Of String)
                                                        mLastListImageIndex = ImgList.Images.Count
                                                    ElseIf mAttIconTypes.Contains(oAttachment.Type) Then
                                                        ' This lookup is only correct while nothing but
                                                        ' attachment icons is appended to ImgList after the
                                                        ' cache starts, because it relies on icons being
                                                        ' added in the same order as the types.
                                                        dummyImgIndex = mLastListImageIndex + mAttIconTypes.IndexOf(oAttachment.Type)
                                                    End If

                                                    ' An unknown Type, or the very first attachment
                                                    ' seen, appends a new small and large icon and uses
                                                    ' the new last index.
                                                    If dummyImgIndex < 0 Then

                                                        mAttIconTypes.Add(oAttachment.Type)

                                                        ImgList.Images.Add(oAttachment.SmallIcon.ToBitmap)
                                                        ImgBig.Images.Add(oAttachment.BigIcon.ToBitmap)
                                                        dummyImgIndex = ImgList.Images.Count - 1
                                                    End If
                                                    NewNode.ImageIndex = dummyImgIndex
                                                    NewNode.SelectedImageIndex = dummyImgIndex
                                                End If

                                                ' A Scale node takes the image of the first model
                                                ' entry whose ModelName equals the scale's firmware
                                                ' name. With no match, the node keeps the image it
                                                ' came with.
                                                If TypeOf Obj Is Scale Then
                                                    If mModelsInfo IsNot Nothing AndAlso mModelsInfo.Count > 0 Then
                                                        For Each modelInfo In mModelsInfo
                                                            If modelInfo.ModelName = (DirectCast(Obj, Scale)).Version.Firmware_Name Then
                                                                NewNode.ImageIndex = modelInfo.ModelImageIndex
                                                                NewNode.SelectedImageIndex = modelInfo.ModelImageIndex
                                                                Exit For
                                                            End If
                                                        Next
                                                    End If
                                                End If

                                                ' The child is added before any recursion, so its
                                                ' own children are attached to a node that is
                                                ' already in the tree.
                                                MyNode.Nodes.Add(NewNode)
                                                ' In fast mode the recursion is skipped and the
                                                ' child stays empty until it is selected.
                                                If Not bFastMode Then
                                                    RecursiveTreeNode(Obj, NewNode)
                                                End If
                                            End If
                                        End If
                                    End If
                                End If
                            End If
                        End If
                    End If
                End If
            Next
        Catch ex As Exception

        End Try
        ' If an exception occurs, the loop stops and the nodes added so far stay in the tree; the
        ' node is still returned.
        Return MyNode
    End Function
#End Region

#Region "Funzioni pubbliche"
    ''' <summary>
    ''' Rebuilds the whole tree from gCustomers, restores the earlier selection where possible, and
    ''' refreshes the right-hand panels. force_no_fastmode only keeps the old selection state;
    ''' bFastMode still follows the configuration.
    ''' </summary>
    Public Sub RefreshTVData(Optional ByVal force_no_fastmode As Boolean = False)
        Dim iNode As TreeNode
        Dim oSelectedObject As Object = Nothing

        ' The configuration is read again on every refresh, so a change to FastLoadTreeView
        ' applies at the next rebuild.
        Dim cfg As Configuration = Configuration.DeSerializeConfiguration
        bFastMode = cfg.FastLoadTreeView
        ' In fast mode, unless the caller forces otherwise, the old selection is dropped, so the
        ' first root node gets selected below.
        If bFastMode AndAlso Not force_no_fastmode Then
            mSelectedObject = Nothing
            mParentSelectedObject = Nothing
            mSelectedObjects = Nothing

            mLVSelectedItem = Nothing
        End If

        SetCursor(Cursors.WaitCursor)
        TVData.BeginUpdate()
        LVData.BeginUpdate()
        Try
            oSelectedObject = mSelectedObject
        Catch ex As Exception

        End Try
        Windows.Forms.Application.DoEvents() 'serve per visualizzare le icone (vuote) prima di inizare la visualizzazione
        ' While bOnRefresh is True, the AfterSelect events caused by clearing the nodes return at
        ' once instead of loading data for nodes that are being removed.
        bOnRefresh = True
        TVData.Nodes.Clear()
        bOnRefresh = False
        ' The returned root is expanded so that its first level shows at once.
        iNode = RecursiveTreeNode(gCustomers, Nothing)
        iNode.Expand()

        'Ripristino il nodo che è stato selezionato
        If Not oSelectedObject Is Nothing Then
            ' Each root is searched in turn, and the search stops at the first tree that holds a
            ' node matching the saved object.
            For Each iNode In TVData.Nodes
                If SelectNode(oSelectedObject, iNode) Then
                    Exit For
                End If
            Next
        Else
            ' With nothing to restore, the first root becomes the selection. This assumes the
            ' rebuild produced at least one root node.
            TVData.SelectedNode = TVData.Nodes(0)
        End If

        ' The handler reads TVData.SelectedNode rather than the event argument, so this direct
        ' call reloads the panels for whatever node is now selected.
        TVData_AfterSelect(TVData, New TreeViewEventArgs(iNode))

        LVData.EndUpdate()
        TVData.EndUpdate()
        SetCursor(Cursors.Default)
    End Sub

    ''' <summary>
    ''' Searches below ParentNode for the node whose Tag matches oObject, then selects and reveals
    ''' it. It returns True on a match. The key that decides a match depends on the object's full
    ''' type name string, so renaming one of these classes changes how they are matched.
    ''' </summary>
    Private Function SelectNode(ByVal oObject As Object, ByVal ParentNode As TreeNode) As Boolean
        Dim mNode As TreeNode
        Dim bFound As Boolean

        If Not ParentNode Is Nothing Then
            ' These container kinds are matched by type alone, so the first node of that type
            ' found in the tree is selected.
            Select Case ParentNode.Tag.GetType.ToString
                Case "BelmeTix.Customers", "BelmeTix.Softwares", "BelmeTix.SpecialMacros"
                    Try
                        If ParentNode.Tag.GetType Is oObject.GetType Then
                            ParentNode.EnsureVisible()
                            ParentNode.Expand()
                            TVData.SelectedNode = ParentNode
                            mSelectedObject = DirectCast(ParentNode.Tag, IBase)
                            mParentSelectedObject = Nothing
                            Return True
                        End If
                    Catch ex As Exception
                        ' An exception in this type check also ends the search as a success.
                        Return True
                    End Try
            End Select

            ' A child of the same type is compared by key, and a child of a different type is
            ' searched recursively. A same-type child whose key differs is not descended into.
            For Each mNode In ParentNode.Nodes
                If mNode.Tag.GetType Is oObject.GetType Then
                    bFound = False
                    Select Case oObject.GetType.ToString
                        ' Per-scale collections are told apart by their owning scale: the object's
                        ' scale id is compared late-bound with the id of the candidate node's
                        ' parent Tag.
                        Case "BelmeTix.Firmwares", "BelmeTix.Setups", "BelmeTix.Headers", "BelmeTix.Basics", "BelmeTix.DisplayFormats", "BelmeTix.PrintVectors"
                            If oObject.scale.id = mNode.Parent.Tag.id Then bFound = True
                        ' A table is identified by its database ID together with its name, so
                        ' tables with the same name in different databases do not match.
                        Case "BelmeTix.Table"
                            If DirectCast(mNode.Tag, Table).IDDatabase = DirectCast(oObject, Table).IDDatabase AndAlso DirectCast(mNode.Tag, Table).Name = DirectCast(oObject, Table).Name Then
                                bFound = True
                            End If
                        Case "BelmeTix.Databases"
                            If DirectCast(mNode.Tag, Databases).IDScale = DirectCast(oObject, Databases).IDScale Then
                                bFound = True
                            End If
                        Case "BelmeTix.Database"
                            If DirectCast(mNode.Tag, Database).IDScale = DirectCast(oObject, Database).IDScale AndAlso DirectCast(mNode.Tag, Database).ID = DirectCast(oObject, Database).ID Then
                                bFound = True
                            End If
                        Case "BelmeTix.Attachments"
                            If DirectCast(mNode.Tag, Attachments).Scale.ID = DirectCast(oObject, Attachments).Scale.ID Then
                                bFound = True
                            End If
                        ' Every other type is compared late-bound by its id member.
                        Case Else
                            If mNode.Tag.id = oObject.id Then
                                bFound = True
                            End If
                    End Select
                    If bFound Then
                        mNode.EnsureVisible()
                        ' The node expands only when it was not already expanded and the last
                        ' click was a left click.
                        If Not mWasExpanded AndAlso mLastMouseButton = MouseButtons.Left Then 'Aggiunto oggi 19/05/2009
                            mNode.Expand()
                        End If
                        ' Setting SelectedNode raises AfterSelect, which reloads the panels for
                        ' this node.
                        TVData.SelectedNode = mNode
                        mSelectedObject = DirectCast(mNode.Tag, IBase)
                        mParentSelectedObject = DirectCast(mNode.Parent.Tag, IBase)
                        Return True
                    End If
                Else
                    ' The recursion returns as soon as any deeper level reports a match.
                    If SelectNode(oObject, mNode) Then
                        Return True
                    End If
                End If
            Next
        End If
        Return False
    End Function

    ''' <summary>
    ''' Reacts to a tree selection. A node whose object lists data is shown in the list view; any
    ''' other node loads its text into the editor and sets up the preview split. The handler then
    ''' lazily fills the node's children, reports the scale port linked to the selection, and raises
    ''' SelectionChanged.
    ''' </summary>
    Private Sub TVData_AfterSelect(ByVal sender As Object, ByVal e As System.Windows.Forms.TreeViewEventArgs) Handles TVData.AfterSelect
        If bOnRefresh Then
            'Io semplicemente non faccio nulla, l'albero è in corso di aggiornamento
            mSelectionUpdating = False
            Return
        End If

        Dim rList As Collection
        Dim iHeader As IBase
        Dim AlternateBackColor As Drawing.Color
        Dim iRecord As Record
        Dim x As Integer
        Dim xx As Integer
        Dim rColumn As String
        Dim dForeColor As Drawing.Color
        Dim oTable As Table
        Dim nCol As Integer
        Dim iErr As Integer
        Dim iFldErr As Integer
        Dim iRecErr As Integer
        Dim hint_for_no_import_fields As String
        Dim hint_for_omitted_fields As String
        Dim hint_for_empty_fields As String
        Dim hint_for_hidden_fields As String
        Dim hint_for_fields_to_show As String
        Dim RecordSelected As Record
        Dim DataSize As Integer
        Dim NeedBlock As Boolean
        Dim sText As String
        Dim IsRaw As Boolean
        Dim ShowSplitter As Boolean

        Dim nextGenericPrinters() As Printer.GenericPrinter

        Dim bBlockText As String

        Dim bBeginChecked As Boolean
        Dim bShowSpecialChars As Boolean

        Dim myManagePlotNotAllowed As Boolean

        Dim oScale As Scale
        Dim dLinkedScalePort As Dallaza.Communication.SerialPort

        ' mSelectionUpdating stays True while the panels reload and is cleared at the end on every
        ' path, including the early return above.
        mSelectionUpdating = True

        ' The preview timer is stopped while the new object loads and is restarted further down
        ' only if the preview panel is visible.
        mPreviewTimer.Enabled = False
        ' A root node has no parent, so the exception path leaves mParentSelectedObject as
        ' Nothing.
        Try
            mParentSelectedObject = DirectCast(TVData.SelectedNode.Parent.Tag, IBase)
        Catch
            mParentSelectedObject = Nothing
        End Try

        Try
            mSelectedObject = DirectCast(TVData.SelectedNode.Tag, IBase)

            ' Objects that list data switch to the list view; the preview panel is hidden and the
            ' print block count is cleared.
            If mSelectedObject.ListData Then
                LVData.Visible = True
                scPrint.Visible = False

                ShowLVData()
                OnPrintBlocksNo("")
            Else
                bBeginChecked = False

                scPrint.Visible = True
                bShowSpecialChars = False
                If TypeOf mSelectedObject Is PrintVector Then
                    Dim iPrint As PrintVector = DirectCast(mSelectedObject, PrintVector)
                    ' The block count is the data size for raw print vectors and the number of
                    ' print rows otherwise. The progress handler is attached only while PrintRows
                    ' is read, and OnProgress(-1) signals the end of progress.
                    If iPrint.Raw Then
                        OnPrintBlocksNo(CStr(iPrint.DataSize))
                    Else
                        AddHandler iPrint.OnProgress, AddressOf ShowProgress
                        OnPrintBlocksNo(iPrint.PrintRows.Count.ToString)
                        RemoveHandler iPrint.OnProgress, AddressOf ShowProgress
                        RaiseEvent OnProgress(-1)
                    End If

                    ' mPrevTerminator starts equal to mTerminator, so a later comparison between
                    ' the two can detect an edit.
                    mTerminator = iPrint.Term
                    mPrevTerminator = mTerminator
                    ' Special characters are made visible only for print vectors that are not raw.
                    bShowSpecialChars = Not iPrint.Raw

                    ' A DisplayFormat whose printer name does not start with GENERIC, compared in
                    ' upper case with the invariant culture, is moved to a generic printer and
                    ' saved at once.
                    If TypeOf mSelectedObject Is DisplayFormat Then
                        If Not iPrint.PrinterObj.Name.ToUpper(Globalization.CultureInfo.InvariantCulture).StartsWith("GENERIC") Then
                            Dim gPrinter As Printer
                            Dim genericPrinters() As Printer.GenericPrinter
                            Dim genericOK As Boolean
                            Dim x1 As Integer

                            ' The scale's language printer is used if its name appears among the
                            ' generic printers; otherwise the first generic printer is used.
                            genericPrinters = Printer.GetGenericPrinters()
                            genericOK = False
                            If iPrint.Scale.Language <> "" Then
                                gPrinter = New Printer(iPrint.Scale.Language)

                                For Each x2 As Printer.GenericPrinter In genericPrinters
                                    If gPrinter.Name = x2.Name Then
                                        genericOK = True 'Tutto regolare, il DisplayFormat che si stava cercando di caricare appartiene ad una stampante generica conosciuta
                                        Exit For
                                    End If
                                Next
                            End If


                            If genericOK Then
                                Dim currentPrinter As New Printer(iPrint.Scale.Language)
                                iPrint.PrinterObj = New Printer(currentPrinter.Name)
                            Else
                                Dim currentPrinter As New Printer(genericPrinters(0).Name)
                                iPrint.PrinterObj = New Printer(currentPrinter.Name)
                            End If

                            iPrint.Save(Nothing, True, False)
                        End If

                    End If
                    If iPrint.Printer.Trim <> "" Then
                        If iPrint.PrinterObj Is Nothing Then
                            iPrint.PrinterObj = New Printer(iPrint.Printer)
                        End If

                        ' The preview half of the split opens only when the printer defines
                        ' Columns. A splitter that was pushed to 5 pixels or less is reset to 200
                        ' so the editor stays usable.
                        iPrint.PrinterObj.ManagePrinterOptions(iPrint.Options)
                        If Not (iPrint.PrinterObj.Columns Is Nothing) Then
                            scPrint.Panel2Collapsed = False
                            lblPreview.Text = mDictionary.GetText("TXT_PRN_PPREVIEW", DTXT_PRN_PPREVIEW)
                            lblPreview.Visible = True
                            scPrint.IsSplitterFixed = False
                            If scPrint.SplitterDistance <= 5 Then
                                scPrint.SplitterDistance = 200
                            End If
                        Else
                            scPrint.Panel2Collapsed = True
                            lblPreview.Visible = False
                        End If
                    Else
                        scPrint.Panel2Collapsed = True
                        lblPreview.Visible = False
                    End If

                    ' Print vectors with more than 100 rows show a wait cursor while their text is
                    ' formatted.
                    If iPrint.PrintRows.Count > 100 Then
                        bBeginChecked = True
                    End If
                ElseIf TypeOf mSelectedObject Is Header Then
                    OnPrintBlocksNo("")
                    Dim iHead As Header = DirectCast(mSelectedObject, Header)
                    If iHead.Printer.Trim <> "" Then
                        Dim objPr As Printer = New Printer(iHead.Printer.Trim)
                        If Not (objPr.Columns Is Nothing) Then
                            ' Headers get a fixed splitter at 5 pixels, so the preview takes
                            ' almost the whole split.
                            scPrint.Panel1MinSize = 5
                            scPrint.SplitterDistance = 5
                            scPrint.Panel2Collapsed = False
                            lblPreview.Text = mDictionary.GetText("TXT_PRN_PPREVIEW", DTXT_PRN_PPREVIEW)
                            lblPreview.Visible = True
                            scPrint.IsSplitterFixed = True
                        Else
                            scPrint.Panel2Collapsed = True
                            lblPreview.Visible = False
                        End If
                    Else
                        scPrint.Panel2Collapsed = True
                        lblPreview.Visible = False
                    End If
                    ManageScite(False, False, True)
                Else
                    OnPrintBlocksNo("")
                    scPrint.Panel1Collapsed = False
                    scPrint.Panel2Collapsed = True
                    lblPreview.Visible = False
                    ManageScite(False, False, True)
                End If
                LVData.Visible = False

                If bBeginChecked Then
                    SetCursor(Cursors.WaitCursor)
                End If

                ' The unprocessed text is kept in mRtfText before the line-block replacement.
                ' mFireChanged is False during loading so that filling the box is not treated as
                ' an edit.
                sText = mSelectedObject.RtfData()
                mRtfText = sText
                sText = ReplaceCrlfBlocks(sText)
                mFireChanged = False
                RTFData.Clear()
                RTFData.Text = ToRtf(sText, bShowSpecialChars)

                RTFData.SelectionStart = 0
                RTFData.SelectionLength = 0
                RTFSetPosition(0)

                mFireChanged = True

                ' Basic print vectors are edited in the Scintilla editor, and its end-of-line and
                ' whitespace marks follow mSpecialCharsEnabled. Other print vectors stay in the
                ' rich text box with a ruler.
                If TypeOf mSelectedObject Is PrintVector Then
                    If TypeOf mSelectedObject Is Basic Then
                        HideRuler()
                        ManageScite(True, False, True)
                        SciEditor.EndOfLine.IsVisible = mSpecialCharsEnabled
                        If mSpecialCharsEnabled Then
                            SciEditor.Whitespace.Mode = ScintillaNET.WhitespaceMode.VisibleAlways
                        Else
                            SciEditor.Whitespace.Mode = ScintillaNET.WhitespaceMode.Invisible
                        End If
                    Else
                        ManageScite(False, False, True)
                        CreateRuler()

                        ' Highlighting goes in this order: special characters first, then macro
                        ' placeholders, and otherwise the whole text is reset to regular font and
                        ' default colours. The unhighlighted text is kept in mOriginalRtfText
                        ' before special characters are marked.
                        If mSpecialCharsEnabled Then
                            mOriginalRtfText = RTFData.Text

                            HighlightSpecialChars()
                        ElseIf MacrosManaged() Then 'Ricerca dei placeholder da evidenziare
                            mFireChanged = False
                            HighlightMacros()
                            mFireChanged = True

                        ElseIf RTFData.Text.Length > 0 Then
                            StopRefreshRTf()
                            mFireChanged = False

                            RTFData.SelectionStart = 0
                            RTFData.SelectionLength = RTFData.Text.Length

                            RTFData.SelectionColor = COLOR_TEXT
                            RTFData.SelectionBackColor = RTFData.BackColor
                            RTFData.SelectionFont = New Drawing.Font(RTFData.Font, FontStyle.Regular)

                            RTFData.SelectionStart = 0
                            RTFData.SelectionLength = 0
                            mFireChanged = True

                            StartRefreshRtf()
                        End If

                        ' When mManagePlotNotAllowed is False, the text box becomes read-only and
                        ' shows the disabled background colour.
                        If Not mManagePlotNotAllowed Then
                            RTFData.ReadOnly = True
                            Me.RTFData.BackColor = RTFBACKCOLOR_DISABLED
                        End If
                    End If
                    Windows.Forms.Application.DoEvents()
                ElseIf TypeOf mSelectedObject Is Setup Then
                    HideRuler()
                    RTFData.ReadOnly = True
                    RTFData.BackColor = RTFBACKCOLOR_DISABLED
                    If RTFData.Text.Length > 0 Then
                        RTFData.SelectionStart = 0
                        RTFData.SelectionLength = RTFData.Text.Length

                        RTFData.SelectionColor = COLOR_TEXT
                        RTFData.SelectionBackColor = RTFData.BackColor
                        RTFData.SelectionFont = New Drawing.Font(RTFData.Font, FontStyle.Regular)

                        RTFData.SelectionLength = 0
                    End If
                ElseIf TypeOf mSelectedObject Is Header Then
                    ' The header's string value is saved in mLastHeader when the node is loaded.
                    CreateRuler()
                    Dim iHead As Header = DirectCast(mSelectedObject, Header)
                    mLastHeader = iHead.StringValue()
                Else
                    HideRuler()
                End If

                ' The preview timer restarts only when the preview panel is open. mLastPlot is
                ' cleared first unless mManagePlotNotAllowed is set.
                If Not scPrint.Panel2Collapsed Then
                    If Not mManagePlotNotAllowed Then
                        mLastPlot = ""
                    End If
                    Try
                        mPreviewTimer.Enabled = True
                    Catch ex As Exception
                    End Try
                End If
                SetCursor(Cursors.Default)

                ' mLastRtfData keeps the text as displayed right after loading.
                mLastRtfData = RTFData.Text
                RTFData.SelectionLength = 0
                RTFData.SelectionStart = 0
            End If

            ' A node that has no children yet, as in fast mode, gets its next level built here.
            ' Nodes that already have children are not rebuilt.
            If TVData.SelectedNode.Nodes.Count = 0 Then
                TVData.BeginUpdate()
                RecursiveTreeNode(mSelectedObject, TVData.SelectedNode)
                TVData.EndUpdate()
            End If
            If Not mWasExpanded AndAlso mLastMouseButton = MouseButtons.Left Then
                TVData.SelectedNode.Expand()
            End If

            ' mCopiedRecord is cleared on every selection change. When mManagePlotNotAllowed is
            ' False, the preview picture is collapsed to zero size and marked invalid.
            mCopiedRecord = Nothing
            If Not mManagePlotNotAllowed Then
                Me.picPreview.Size = New Size(0, 0)
                mValid = False

            End If

            If Not mSelectedObject Is Nothing Then
                Dim ldr As Dallaza.Communication.SerialPort = Nothing
                Dim iPar As TreeNode

                ' A Scale reports its own LinkedPort, and Customer and Customers report Nothing.
                ' Any other object reports the LinkedPort of the nearest Scale above it.
                If TypeOf mSelectedObject Is Scale Then
                    ldr = DirectCast(mSelectedObject, Scale).LinkedPort
                ElseIf Not TypeOf mSelectedObject Is Customer AndAlso Not TypeOf mSelectedObject Is Customers Then
                    iPar = TVData.SelectedNode.Parent
                    ' The walk stops past the root or at the first ancestor whose Tag is Nothing or a Scale.
                    Do While iPar IsNot Nothing AndAlso iPar.Tag IsNot Nothing AndAlso Not TypeOf iPar.Tag Is Scale
                        iPar = iPar.Parent
                    Loop

                    If iPar IsNot Nothing AndAlso Not iPar.Tag Is Nothing AndAlso TypeOf iPar.Tag Is Scale Then 'Quindi ho trovato uno scale
                        ldr = DirectCast(iPar.Tag, Scale).LinkedPort
                    End If
                End If

                ' ScaleComLinked is raised with Nothing when no Scale is found.
                RaiseEvent ScaleComLinked(ldr)
            End If


        Catch ex As Exception

        End Try

        Try
            ' SelectionChanged is raised even when loading failed above, carrying whatever
            ' mSelectedObject now holds.
            RaiseEvent SelectionChanged(mSelectedObject, False, False)
        Catch ex As Exception

        End Try

        mSelectionUpdating = False

    End Sub

    ''' <summary>
    ''' Fills the list view with the visible children of the selected tree node and selects the item
    ''' at index selected. An index that is negative or out of range leaves nothing selected.
    ''' </summary>
    Public Sub ShowLVData(Optional ByVal selected As Integer = 0)
        Dim iNode As TreeNode
        Dim iParentBase As IBase
        Dim lBase As ListViewItem
        Dim iList As ListViewItem()
        Dim xx As Integer

        Dim i As Integer
        Dim MyProg As Integer
        Dim LastMyProg As Integer
        Dim oScale As Scale


        Dim dummyImgIndex As Integer
        Dim dummyPath As String
        Dim oAttachment As Attachment

        Dim dummyBackColor As Drawing.Color
        Dim dummyColor As Drawing.Color

        Dim Bmp As Bitmap
        Dim BmpBig As Bitmap

        SetCursor(Cursors.WaitCursor)
        Try
            If Not TVData.SelectedNode Is Nothing Then
                Me.DoubleBuffered = True
                LVData.BeginUpdate()

                If Not TVData.SelectedNode.Tag Is Nothing Then
                    iNode = TVData.SelectedNode
                    iParentBase = DirectCast(iNode.Tag, IBase)

                    LVData.Items.Clear()

                    ' The selected object defines the list view's columns before the items are
                    ' added.
                    iParentBase.CompileColumnHeader(LVData)

                    ' For a Scale, the first column header is replaced with a version string taken
                    ' from that scale.
                    If iParentBase.ObjectType = "BelmeTix.Scale" Then
                        oScale = DirectCast(iParentBase, Scale)
                        LVData.Columns(0).Text = oScale.ObfuscatedVersion
                        oScale = Nothing
                    End If

                    ' The array is sized for all children and trimmed afterwards. With zero
                    ' children both ReDim calls give an empty array, so AddRange adds nothing.
                    ReDim iList(iParentBase.Items.Count - 1)

                    i = 0
                    LastMyProg = -1

                    For Each oBase As IBase In iParentBase.Items
                        ' This uses the same Show filters as the tree, except that Basics and
                        ' DisplayFormats are not filtered here.
                        If Not TypeOf oBase Is Databases OrElse mConfiguration.ShowArchive Then
                            If Not TypeOf oBase Is PrintVectors OrElse mConfiguration.ShowPrint Then
                                If Not TypeOf oBase Is Setups OrElse mConfiguration.ShowSetup Then
                                    If Not (TypeOf oBase Is Headers And Not mConfiguration.ShowHeading) Then
                                        If Not TypeOf oBase Is Attachments OrElse mConfiguration.ShowAttachment Then
                                            lBase = oBase.Item(iParentBase)

                                            ' This shares the attachment icon cache with
                                            ' RecursiveTreeNode, so an attachment type has the
                                            ' same image index in the tree and in the list.
                                            If lBase.ImageIndex < 0 AndAlso TypeOf oBase Is Attachment Then
                                                oAttachment = DirectCast(oBase, Attachment)
                                                dummyPath = oAttachment.Type
                                                dummyImgIndex = -1

                                                If mAttIconTypes Is Nothing Then
                                                    mAttIconTypes = New List(Of String)
                                                    mLastListImageIndex = ImgList.Images.Count
                                                ElseIf mAttIconTypes.Contains(oAttachment.Type) Then
                                                    dummyImgIndex = mLastListImageIndex + mAttIconTypes.IndexOf(oAttachment.Type)
                                                End If

                                                If dummyImgIndex < 0 Then
                                                    mAttIconTypes.Add(oAttachment.Type)
                                                    Bmp = oAttachment.SmallIcon.ToBitmap
                                                    ImgList.Images.Add(Bmp)

                                                    BmpBig = oAttachment.BigIcon.ToBitmap
                                                    ImgBig.Images.Add(BmpBig)

                                                    dummyImgIndex = ImgList.Images.Count - 1
                                                End If

                                                lBase.ImageIndex = dummyImgIndex
                                            End If


                                            ' A Scale item takes the image of the first model
                                            ' whose name matches its firmware name.
                                            If TypeOf oBase Is Scale Then
                                                If mModelsInfo IsNot Nothing AndAlso mModelsInfo.Count > 0 Then
                                                    For Each modelInfo In mModelsInfo
                                                        If modelInfo.ModelName = (DirectCast(oBase, Scale)).Version.Firmware_Name Then
                                                            lBase.ImageIndex = modelInfo.ModelImageIndex
                                                            Exit For
                                                        End If
                                                    Next
                                                End If
                                            End If


                                            iList(i) = lBase
                                            i += 1

                                            ' Progress is raised at each multiple of 10 percent,
                                            ' once per value. Example: with 25 children, item 5
                                            ' gives 20 and is raised, item 6 gives 24 and is
                                            ' skipped, item 10 gives 40. Because i counts only
                                            ' kept items, progress can end below 100 when items
                                            ' are filtered out.
                                            MyProg = (i * 100) \ iParentBase.Items.Count
                                            If MyProg Mod 10 = 0 AndAlso Not MyProg = LastMyProg Then
                                                RaiseEvent OnProgress(MyProg)
                                                LastMyProg = MyProg
                                            End If
                                        End If
                                    End If
                                End If
                            End If
                        End If
                    Next

                    ' OnProgress(-1) marks the end of progress.
                    RaiseEvent OnProgress(-1)

                    ' The array is trimmed to the i items actually kept.
                    ReDim Preserve iList(i - 1)

                    LVData.Items.AddRange(iList)

                    If LVData.Items.Count > 0 AndAlso selected >= 0 AndAlso selected < LVData.Items.Count Then
                        LVData.Items(selected).Selected = True
                        LVData.FocusedItem = LVData.Items(selected)
                    End If
                End If
                LVData.EndUpdate()
            End If
        Catch ex As Exception

        End Try

        SetCursor(Cursors.Default)
    End Sub

    ''' <summary>
    ''' Lets other code run the double-click action; the handler ignores its sender.
    ''' </summary>
    Public Sub RaiseLVDoubleClick()
        LVData_DoubleClick(Nothing, New EventArgs())
    End Sub

    ''' <summary>
    ''' Opens the first selected list item by selecting its node in the tree, then shows its edit
    ''' window unless it is a print vector, table, database, customer or scale.
    ''' </summary>
    Private Sub LVData_DoubleClick(sender As Object, e As EventArgs) Handles LVData.DoubleClick
        Dim iNode As TreeNode

        If LVData.SelectedItems.Count > 0 Then
            SetSelectedObjects()


            ' Only the first selected item is opened.
            mSelectedObject = DirectCast(LVData.SelectedItems(0).Tag, IBase)


            ' SelectNode also sets mParentSelectedObject, which the Record branch below relies on.
            For Each iNode In TVData.Nodes
                If SelectNode(mSelectedObject, iNode) Then
                    Exit For
                End If
            Next

            If Not mSelectedObject Is Nothing Then
                Dim oSelected As IBase = mSelectedObject
                ' A record is linked to the table that owns its tree node before it is edited.
                If TypeOf oSelected Is Record Then
                    DirectCast(mSelectedObject, Record).Table = DirectCast(mParentSelectedObject, Table)
                End If
                If oSelected IsNot Nothing AndAlso Not TypeOf oSelected Is PrintVector AndAlso Not TypeOf oSelected Is Table AndAlso Not TypeOf oSelected Is Database AndAlso Not TypeOf oSelected Is Customer AndAlso Not TypeOf oSelected Is Scale Then
                    'Visualizzo la finestra di modifica:
                    oSelected.EditItem()
                End If

            End If

        End If
    End Sub
#End Region

End Class
