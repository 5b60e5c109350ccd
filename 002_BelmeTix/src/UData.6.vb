' This partial class of a Windows Forms user control keeps a data tree (TVData) and list (LVData)
' in step with the objects their nodes and items hold. It builds the right-click menu for a tree
' node, and it sets up icons, tabs, the preview timer and the script editor on load. It draws a
' character ruler above the RTF view and sends or receives print vectors through FRxTxAll. The
' parts share state: mSelectedObject, the 1-based Collection mSelectedObjects, mEditingPrintVector
' and mLVSelectedItem. TVData_MouseUp must fill mSelectedObjects before the menu handlers read its
' first item. The receive path then writes the received objects back into node tags and parent
' collections.
Option Strict Off
Option Explicit On

Imports System.Collections.Generic
Imports System.Windows.Forms
Imports System.Threading
Imports System.IO
Imports System.Globalization
Imports System.Drawing.Printing
Imports System.Runtime.InteropServices

Partial Public Class UData
  Inherits System.Windows.Forms.UserControl

  ''' <summary>
  ''' Runs only while no print vector is being edited. It rebuilds the tree branch of the refreshed
  ''' object, either the selected node or, when a list item is selected, the child node that holds
  ''' that item. Any exception makes it fall back to a full RefreshTVData(False).
  ''' </summary>
  Private Sub mSelectedObject_Refresh() Handles mSelectedObject.Refresh
    If mEditingPrintVector Is Nothing Then
      Try
        Dim refBase As IBase = Nothing
        Dim refNode As TreeNode = Nothing
        If mLVSelectedItem Is Nothing Then
          refBase = mSelectedObject
          refNode = TVData.SelectedNode
        Else
          Dim found_element As Boolean = False
          For Each TN As TreeNode In TVData.SelectedNode.Nodes
            ' A node matches only when its tag has the same runtime type and the same id, so tags
            ' of different classes that share an id are not confused.
            If TN.Tag.GetType Is mLVSelectedItem.GetType AndAlso TN.Tag.id = mLVSelectedItem.id Then
              refNode = TN
              refBase = TN.Tag
              found_element = True
              Exit For
            End If
          Next TN
          If Not found_element Then
            Try
              ' When no child node matches, only the list row is redrawn from the object's current
              ' ListItem. The index is read first because the replaced item is reselected and
              ' refocused by that index. Errors, such as there being no selected index, are
              ' swallowed, and the Return skips the tree rebuild.
              Dim ind As Integer = LVData.SelectedIndices(0)
              LVData.Items(LVData.SelectedIndices(0)) = mLVSelectedItem.ListItem
              LVData.Items(ind).Selected = True
              LVData.FocusedItem = LVData.Items(ind)
            Catch ex As Exception
            End Try
            Return
          End If
        End If
        ' The text is copied from the object's own Node so the tree shows the refreshed name, and
        ' the tag is reset to the refreshed object.
        refNode.Text = refBase.Node.Text
        refNode.Tag = refBase
        Dim cust As Customer = Nothing
        If TypeOf refBase IsNot Customer Then
          Dim par = refNode.Parent
          ' Climbs toward the root and stops at the first node whose tag is a Customer or is
          ' Nothing. cust is set only in the first case.
          While Not par.Tag Is Nothing AndAlso TypeOf par.Tag IsNot Customer
            par = par.Parent
          End While
          If TypeOf par.Tag Is Customer Then cust = par.Tag
        End If

        TVData.BeginUpdate()
        ' Without a list selection the selected node is rebuilt from mSelectedObject. Otherwise
        ' only the matched child node is rebuilt from its own object.
        If mLVSelectedItem Is Nothing Then
          TVData.SelectedNode.Nodes.Clear()
          Me.RecursiveTreeNode(mSelectedObject, TVData.SelectedNode)
        Else
          refNode.Nodes.Clear()
          Me.RecursiveTreeNode(refBase, refNode)
        End If
        If Not cust Is Nothing Then
          cust.RetrieveData()
        End If
        TVData.EndUpdate()
        ' AfterSelect is called directly so the views that depend on the selection redraw for the
        ' rebuilt node.
        TVData_AfterSelect(Me.TVData, New TreeViewEventArgs(Me.TVData.SelectedNode))
      Catch ex As Exception
        RefreshTVData(False)
      End Try
    End If
  End Sub

  ''' <summary>
  ''' The node is the one saved at mouse-down when there is one; otherwise it is found by
  ''' hit-testing the release point. Clearing mLVSelectedItem makes later refreshes work on the tree
  ''' rather than the list.
  ''' </summary>
  Private Sub TVData_MouseUp(sender As System.Object, e As System.Windows.Forms.MouseEventArgs) Handles TVData.MouseUp
    Dim node As TreeNode
    Dim p As New Point(e.X, e.Y)
    mLVSelectedItem = Nothing
    If mMouseDownNode IsNot Nothing Then node = mMouseDownNode Else node = TVData.GetNodeAt(p)
    If Not node Is Nothing Then
      TVData.SelectedNode = node
      ' When SelectNode returns True, mSelectedObject is left as SelectNode set it. Only a False
      ' result makes the node's tag the selected object here.
      Dim classAbilitated As Boolean = SelectNode(node.Tag, node.Parent)
      If e.Button = MouseButtons.Right Then
        If Not classAbilitated Then
          mSelectedObject = node.Tag
        End If
        ' A right-click resets the selection to this one object, before the menu shows: on Mono
        ' its command runs inside Show. Collection is 1-based, and later code reads item 1.
        If mSelectedObjects Is Nothing Then
          mSelectedObjects = New Collection
        Else
          mSelectedObjects.Clear()
        End If
        mSelectedObjects.Add(mSelectedObject)
        ' The menu starts from the object's own menu. It is shown only when that menu exists or
        ' when the object is a PrintVector or a PrintVectors, because those kinds get items
        ' appended below.
        MNU = mSelectedObject.Menu(False)
        If MNU IsNot Nothing OrElse TypeOf mSelectedObject Is PrintVector OrElse TypeOf mSelectedObject Is PrintVectors Then
          ' Basic and DisplayFormat are tested before the general branch. Each kind gets an edit
          ' item plus transmit and receive items, whose clicks lead to TransmitPrintVectors and
          ' ReceivePrintVectors.
          If TypeOf mSelectedObject Is PrintVector Then
            If MNU Is Nothing Then
              MNU = New ContextMenu
            End If
            If TypeOf mSelectedObject Is Basic Then
              MNU.MenuItems.Add(MNUEditBasic)
              MNU.MenuItems.Add(MNUTxSelectedBasic)
              MNU.MenuItems.Add(MNURxSelectedBasic)
            ElseIf TypeOf mSelectedObject Is DisplayFormat Then
              MNU.MenuItems.Add(MNUEditDisplayFormat)
              MNU.MenuItems.Add(MNUTxSelectedDisplayFormat)
              MNU.MenuItems.Add(MNURxSelectedDisplayFormat)
            Else
              MNU.MenuItems.Add(MNUEditPrintVector)
              MNU.MenuItems.Add(MNUTxSelectedPrintVectors)
              MNU.MenuItems.Add(MNURxSelectedPrintVectors)
            End If
          End If
          If TypeOf mSelectedObject Is Table Then
            ' ShowLVData then runs whenever the right-clicked table raises OnReceiveTable.
            AddHandler DirectCast(mSelectedObject, Table).OnReceiveTable, AddressOf ShowLVData
          End If
          ' The update item is added only for a plain PrintVectors collection with at least one
          ' entry, not for Basics or DisplayFormats. Its click receives every child node of the
          ' selection.
          If TypeOf mSelectedObject Is PrintVectors AndAlso Not TypeOf mSelectedObject Is Basics AndAlso Not TypeOf mSelectedObject Is DisplayFormats Then
            If MNU Is Nothing Then
              MNU = New ContextMenu
            End If
            If DirectCast(mSelectedObject, PrintVectors).Count > 0 Then
              MNU.MenuItems.Add(MNUUpdatePrintVectors)
            End If
          End If
          If mSelectedObject.CanDelete Then
            MNU.MenuItems.Add(MNUDelete)
          End If
          ' mLVMenu is set to False to mark that this menu was opened from the tree, not from the
          ' list.
          mLVMenu = False
          MNU.Show(TVData, p)
        End If
      End If
    End If
  End Sub


  ''' <summary>
  ''' Runs once when the control loads. The setup order matters: the image lists are converted
  ''' before the model images are appended, so the saved model indexes point into the converted
  ''' lists.
  ''' </summary>
  Private Sub UData_Load(sender As System.Object, e As System.EventArgs) Handles MyBase.Load
    LoadIcons()

    Dim cfg As Configuration = Configuration.DeSerializeConfiguration()
    mConfiguration = cfg

    picPreview.Size = New Size(0, 0)
    mSplitterDistance = scPrint.SplitterDistance

    'Tabella delle associazioni fra pagine e tab
    mTabList = New List(Of TabPage)
    ' The list order pairs each tab with the flag at the same index in mTabVisible.
    mTabList.Add(tabFormat)
    mTabList.Add(tabVariable)
    mTabList.Add(tabParameter)
    mTabList.Add(tabDisplayFormat)
    mTabList.Add(tabAscii)
    mTabList.Add(tabPrinter)
    mTabList.Add(tabBasic)
    mTabList.Add(tabTokens)

    mTabVisible = New List(Of Boolean)
    ' Eight flags, indexes 0 to 7, one for each tab added above, all starting visible.
    For i As Integer = 0 To 7
      mTabVisible.Add(True)
    Next i


    'rendo il formato RGB
    Dim cnt As Integer = ImgList.Images.Count
    ' The images are copied out and re-added after ColorDepth is set, so they are held at 32-bit
    ' depth. ImgBig is read with the same index, so it must hold at least as many images as
    ' ImgList.
    Dim listImg As New List(Of Image)
    Dim listBigImg As New List(Of Image)
    For i As Integer = 0 To cnt - 1
      listImg.Add(ImgList.Images(i))
      listBigImg.Add(ImgBig.Images(i))
    Next i

    ImgList.Images.Clear()
    ImgBig.Images.Clear()
    ImgList.ColorDepth = ColorDepth.Depth32Bit
    ImgBig.ColorDepth = ColorDepth.Depth32Bit

    For i As Integer = 0 To cnt - 1
      ImgList.Images.Add(listImg(i))
      ImgBig.Images.Add(listBigImg(i))
    Next i
    Try
      ' A model is kept only if its image file exists. Its image is appended to both lists and the
      ' index is taken as Count - 1 right after each Add, so the two indexes match while the lists
      ' stay the same length. Any exception silently stops adding models, and mModelsInfo stays
      ' Nothing when there are no models.
      Dim scMData As New ScaleModels(True, False)
      If scMData IsNot Nothing AndAlso scMData.Models.Length > 0 Then
        mModelsInfo = New List(Of ModelInfo)
        For Each mod_data As ScaleModels.SModel In scMData.Models
          If System.IO.File.Exists(mod_data.Image) Then
            Using mod_image As Image = Image.FromFile(mod_data.Image)
              ImgList.Images.Add(mod_image)
              ImgBig.Images.Add(mod_image)
            End Using
            Dim mod_info As New ModelInfo
            mod_info.ModelName = mod_data.Name
            mod_info.ModelImageIndex = ImgList.Images.Count - 1
            mod_info.ModelBigImageIndex = ImgBig.Images.Count - 1
            mModelsInfo.Add(mod_info)
          End If
        Next mod_data
      End If
    Catch ex As Exception
    End Try

    mPreviewDelegate = New PreviewDelegate(AddressOf PreviewExe)
    ' The timer fires every 500 ms once enabled elsewhere. System.Timers.Timer raises Elapsed on a
    ' thread-pool thread, not the UI thread.
    mPreviewTimer = New System.Timers.Timer
    mPreviewTimer.Interval = 500
    mPreviewTimer.AutoReset = True
    mPreviewTimer.Enabled = False
    AddHandler mPreviewTimer.Elapsed, AddressOf PreviewTimer_Tick

    RTFData.ReadOnly = True
    RTFData.BackColor = RTFBACKCOLOR_DISABLED

    ' The Scintilla language settings are loaded from the Basic folder under the startup path, and
    ' line ends are written as LF only.
    SciEditor.ConfigurationManager.CustomLocation = Application.StartupPath & "\Basic"
    SciEditor.ConfigurationManager.Language = "basic_language"
    SciEditor.EndOfLine.Mode = ScintillaNET.EndOfLineMode.LF
    SciEditor.Indentation.SmartIndentType = ScintillaNET.SmartIndent.Simple
    SciEditor.NativeInterface.UsePopUp(False)
    SciEditor.Margins(0).Width = 40

    AddHandler mWebBrowser.DocumentCompleted, AddressOf WebBrowser_DocumentCompleted
  End Sub

  ''' <summary>
  ''' Returns the width of the first character of str only. The range (0, 1) is measured with
  ''' MeasureCharacterRanges inside a box as wide as MeasureString's result and one font line tall,
  ''' which leaves out the padding MeasureString adds. CreateRuler uses the width of "1" as its
  ''' column step.
  ''' </summary>
  Private Function GetStringWidth(ByVal str As String, font As System.Drawing.Font, g As System.Drawing.Graphics) As Single
    Dim stringRanges As Drawing.CharacterRange() = New Drawing.CharacterRange(0) {New Drawing.CharacterRange(0, 1)}
    Dim fmt As New Drawing.StringFormat()
    fmt.SetMeasurableCharacterRanges(stringRanges)
    fmt.FormatFlags = Drawing.StringFormatFlags.MeasureTrailingSpaces
    Dim stringSize As Drawing.SizeF = g.MeasureString(str, font, New Drawing.PointF(0, 0), fmt)
    Dim stringBounds As New Drawing.RectangleF(0, 0, stringSize.Width, font.GetHeight(g))
    Dim charRegions As Region() = g.MeasureCharacterRanges(str, font, stringBounds, fmt)
    Dim charBounds As RectangleF = charRegions(0).GetBounds(g)
    Return charBounds.Width
  End Function

  ''' <summary>
  ''' Returns the x pixel of text column 0: 3 minus the horizontal scroll position. For example,
  ''' scrolled by 30 it gives -27, so the ruler's first columns fall left of view.
  ''' </summary>
  Private Function RTFStartPosition() As Integer
    Dim bordersize As Integer = SystemInformation.Border3DSize.Width
    Dim scrollbarwidth As Integer = SystemInformation.VerticalScrollBarWidth
    Dim scInfo As SCROLLINFO
    scInfo = New SCROLLINFO()
    scInfo.cbSize = Marshal.SizeOf(scInfo)
    scInfo.fMask = ScrollInfoMask.SIF_POS
    GetScrollInfo(RTFData.Handle, ScrollBarDirection.SB_HORZ, scInfo)
    Return 3 - scInfo.nPos
  End Function

  ''' <summary>
  ''' Moves the RTF box's horizontal scroll bar through Win32 and asks for a redraw. DoEvents then
  ''' processes pending messages before the caller goes on.
  ''' </summary>
  Private Sub RTFSetPosition(ByVal pos As Integer)
    Dim scInfo As SCROLLINFO
    scInfo = New SCROLLINFO()
    scInfo.cbSize = Marshal.SizeOf(scInfo)
    scInfo.fMask = ScrollInfoMask.SIF_POS
    scInfo.nPos = pos
    SetScrollInfo(RTFData.Handle, ScrollBarDirection.SB_HORZ, scInfo, True)
    Application.DoEvents()
  End Sub

  Private Sub HideRuler()
    picRuler.Hide()
  End Sub

  ''' <summary>
  ''' Draws the ruler only for a PrintVector that is not a Basic. A tick is drawn every cw pixels
  ''' from RTFStartPosition. The new bitmap replaces mRuler after the old one is disposed.
  ''' </summary>
  Private Sub CreateRuler()
    If mSelectedObject IsNot Nothing AndAlso TypeOf mSelectedObject Is PrintVector AndAlso Not TypeOf mSelectedObject Is Basic Then
      Dim bmp As New Bitmap(picRuler.Width, picRuler.Height)
      Dim g As Graphics = Graphics.FromImage(bmp)
      g.PageUnit = GraphicsUnit.Pixel
      g.ScaleTransform(1, 1)
      Dim brush As System.Drawing.SolidBrush = New SolidBrush(scPrint.BackColor)
      g.FillRectangle(brush, 0, 0, picRuler.Width, picRuler.Height)

      Dim DefaultFont As Font = New Font(RTFData.Font, RTFData.Font.Style)
      ' The label font size is half the ruler height, with integer division. For a height of 30
      ' the size is 15, long ticks run from 20 to 30 and short ticks from 24 to 30.
      Dim spFont As Font = New Font(DefaultFont.FontFamily, picRuler.Height \ 2, FontStyle.Regular)
      Dim p As Integer = 0
      Dim f As Single = RTFStartPosition()
      Dim cw As Single = GetStringWidth("1", DefaultFont, g)
      ' For example, with cw = 8 and a start of 3, column 0 gets a long tick and the label 0 at x
      ' = 3, column 1 a short tick at x = 11, and column 5 a long tick with the label 5 at x = 43.
      Do While f < picRuler.Width
        ' Columns at x 0 or less are skipped, so columns scrolled off the left edge get no tick.
        If f > 0 Then
          If p Mod 5 = 0 Then
            g.DrawLine(Pens.Black, f, CSng(picRuler.Height * 2 \ 3), f, CSng(picRuler.Height))
            Dim str As String = p.ToString
            Dim SizeText As SizeF = g.MeasureString(str, spFont)
            g.DrawString(p.ToString, spFont, Brushes.Black, f - SizeText.Width / 2, 0)
          Else
            g.DrawLine(Pens.Black, f, CSng(picRuler.Height * 4 \ 5), f, CSng(picRuler.Height))
          End If
        End If
        f += cw
        p += 1
      Loop

      g.Dispose()
      brush.Dispose()
      spFont.Dispose()
      DefaultFont.Dispose()
      If mRuler IsNot Nothing Then mRuler.Dispose()
      mRuler = bmp
      picRuler.Show()
      picRuler.Invalidate()
    End If
  End Sub

  Private Sub MNUDelete_Click(sender As Object, e As System.EventArgs) Handles MNUDelete.Click
    DeleteItem()
  End Sub

  ''' <summary>
  ''' Sends the given Collection of print vectors through FRxTxAll. The kind of the first item picks
  ''' the dialog texts: a Basic or DisplayFormat uses its own name as the default number and has no
  ''' number title, while plain formats use the index title. StopWorking is hooked up before
  ''' TransmitAll starts.
  ''' </summary>
  Private Sub TransmitPrintVectors(objcollection As Object)
    Dim Type_desc, Number_title, Number_default, Tx_desc, Tx_title As String
    ' A VB Collection is 1-based, so item 1 is the first selected vector.
    Dim p As PrintVector = DirectCast(objcollection, Microsoft.VisualBasic.Collection)(1)
    If TypeOf (p) Is Basic Then
      Type_desc = FMain.Dictionary.GetText("TXT_BASICAPP", DTXT_BASICAPP)
      Number_title = ""
      Number_default = p.Name
      Tx_desc = FMain.Dictionary.GetText("TXT_TRANSMITTING_BASICAPP", DTXT_TRANSMITTING_BASICAPP)
      Tx_title = FMain.Dictionary.GetText("TXT_BASICAPP", DTXT_BASICAPP)
    ElseIf TypeOf (p) Is DisplayFormat Then
      Type_desc = FMain.Dictionary.GetText("TXT_DISPLAYFORMAT", DTXT_DISPLAYFORMAT)
      Number_title = ""
      Number_default = p.Name
      Tx_desc = FMain.Dictionary.GetText("TXT_TRANSMITTING_DISPLAYFORMAT_NO", DTXT_TRANSMITTING_DISPLAYFORMAT_NO)
      Tx_title = FMain.Dictionary.GetText("TXT_DISPLAYFORMAT", DTXT_DISPLAYFORMAT)
    Else
      Type_desc = FMain.Dictionary.GetText("TXT_PRN_FORMATS", DTXT_PRN_FORMATS)
      Number_title = FMain.Dictionary.GetText("TXT_PRN_FORMAT_INDEX", DTXT_PRN_FORMAT_INDEX)
      Number_default = FMain.Dictionary.GetText("TXT_PRINTFORMAT_NO", DTXT_PRINTFORMAT_NO)
      Tx_desc = FMain.Dictionary.GetText("TXT_TRANSMITTING_FORMAT", DTXT_TRANSMITTING_FORMAT)
      Tx_title = FMain.Dictionary.GetText("TXT_PRN_FORMAT_INDEX", DTXT_PRN_FORMAT_INDEX)
    End If

    Dim fRx As New FRxTxAll(Type_desc, Number_title, Number_default, Tx_desc, Tx_title, True)
    Dim stopHandler As New FRxTxAll.StopWorkingEventHandler(AddressOf StopWorking)
    AddHandler fRx.StopWorking, stopHandler
    fRx.TransmitAll(objcollection)
  End Sub

  Private Sub MNUTxSelectedPrintVectors_Click(sender As Object, e As System.EventArgs) Handles MNUTxSelectedPrintVectors.Click, MNUTxSelectedBasic.Click, MNUTxSelectedDisplayFormat.Click
    TransmitPrintVectors(mSelectedObjects)
  End Sub

  ''' <summary>
  ''' Receives print vectors and writes them back. The kind is taken from mEditingPrintVector when
  ''' one is set, otherwise from the first collection item. For Basic and DisplayFormat only one
  ''' vector is requested. Plain formats request the whole collection unless one is being edited.
  ''' </summary>
  Private Sub ReceivePrintVectors(save As Boolean, Optional objs As Collection = Nothing)
    Dim bypass_setproperty As Boolean = False
    Dim isbasic As Boolean = False
    Dim isdisplayformat As Boolean = False
    Dim Type_desc, Number_title, Number_default, Tx_desc, Tx_title As String
    Dim ObjectCollection As Collection
    If objs Is Nothing Then
      ObjectCollection = mSelectedObjects
    Else
      ObjectCollection = objs
    End If
    If (mEditingPrintVector IsNot Nothing AndAlso TypeOf mEditingPrintVector Is Basic) OrElse TypeOf (ObjectCollection.Item(1)) Is Basic Then
      isbasic = True
      Type_desc = FMain.Dictionary.GetText("TXT_BASICAPP", DTXT_BASICAPP)
      Number_title = ""
      If mEditingPrintVector IsNot Nothing Then
        Number_default = mEditingPrintVector.Name
      Else
        Number_default = DirectCast(ObjectCollection.Item(1), PrintVector).Name
      End If
      Tx_desc = FMain.Dictionary.GetText("TXT_RECEIVING_BASICAPP", DTXT_RECEIVING_BASICAPP)
      Tx_title = FMain.Dictionary.GetText("TXT_BASICAPP", DTXT_BASICAPP)
    ElseIf (mEditingPrintVector IsNot Nothing AndAlso TypeOf mEditingPrintVector Is DisplayFormat) OrElse TypeOf (ObjectCollection.Item(1)) Is DisplayFormat Then
      isdisplayformat = True
      Type_desc = FMain.Dictionary.GetText("TXT_DISPLAYFORMAT", DTXT_DISPLAYFORMAT)
      Number_title = ""
      If mEditingPrintVector IsNot Nothing Then
        Number_default = mEditingPrintVector.Name
      Else
        Number_default = DirectCast(ObjectCollection.Item(1), PrintVector).Name
      End If
      Tx_desc = FMain.Dictionary.GetText("TXT_RECEIVING_DISPLAYFORMAT_NO", DTXT_RECEIVING_DISPLAYFORMAT_NO)
      Tx_title = FMain.Dictionary.GetText("TXT_DISPLAYFORMAT", DTXT_DISPLAYFORMAT)
    Else
      Type_desc = FMain.Dictionary.GetText("TXT_PRN_FORMATS", DTXT_PRN_FORMATS)
      Number_title = FMain.Dictionary.GetText("TXT_PRN_FORMAT_INDEX", DTXT_PRN_FORMAT_INDEX)
      Number_default = FMain.Dictionary.GetText("TXT_PRINTFORMAT_NO", DTXT_PRINTFORMAT_NO)
      Tx_desc = FMain.Dictionary.GetText("TXT_RECEIVING_FORMAT", DTXT_RECEIVING_FORMAT)
      Tx_title = FMain.Dictionary.GetText("TXT_PRN_FORMAT_INDEX", DTXT_PRN_FORMAT_INDEX)
    End If
    Dim fRx As New FRxTxAll(Type_desc, Number_title, Number_default, Tx_desc, Tx_title, save)
    Dim stopHandler As New FRxTxAll.StopWorkingEventHandler(AddressOf StopWorking)
    AddHandler fRx.StopWorking, stopHandler

    Dim objPrintVector As PrintVectors
    If isbasic Then
      objPrintVector = New Basics
      If mEditingPrintVector Is Nothing Then
        objPrintVector.Add(DirectCast(ObjectCollection.Item(1), Basic))
      Else
        objPrintVector.Add(mEditingPrintVector)
      End If
    ElseIf isdisplayformat Then
      objPrintVector = New DisplayFormats
      If mEditingPrintVector Is Nothing Then
        objPrintVector.Add(DirectCast(ObjectCollection.Item(1), DisplayFormat))
      Else
        objPrintVector.Add(mEditingPrintVector)
      End If
    Else
      objPrintVector = New PrintVectors
      If mEditingPrintVector Is Nothing Then
        For Each pv As PrintVector In ObjectCollection
          objPrintVector.Add(pv)
        Next pv
      Else
        objPrintVector.Add(mEditingPrintVector)
      End If
    End If
    If fRx.ReceiveSelected(objPrintVector) Then
      Dim pv_parent As PrintVectors = Nothing
      ' The parent collection is taken from mParentSelectedObject first. When that is not a
      ' collection, the selected object is used if it is a PrintVectors.
      If TypeOf mParentSelectedObject Is PrintVectors Then
        pv_parent = mParentSelectedObject
      ElseIf TypeOf mSelectedObject Is PrintVectors Then
        pv_parent = mSelectedObject
      End If
      For I As Integer = 0 To objPrintVector.Items.Count - 1
        ' When the selected node is a collection, the child whose tag has the same ID gets the
        ' received object as its tag.
        If TypeOf TVData.SelectedNode.Tag Is PrintVectors Then
          For Each TN As TreeNode In TVData.SelectedNode.Nodes
            If TypeOf TN.Tag Is PrintVector AndAlso DirectCast(TN.Tag, PrintVector).ID = objPrintVector(I).ID Then
              If objPrintVector.ReceivedItem(I + 1) Is Nothing Then
              Else
                TN.Tag = objPrintVector.ReceivedItem(I + 1)
              End If
              Exit For
            End If
          Next TN
        ElseIf TypeOf TVData.SelectedNode.Tag Is PrintVector Then
          'visualizzo il comando ricevuto
          If mEditingPrintVector Is Nothing Then
            If objPrintVector.ReceivedItem(I + 1) IsNot Nothing Then TVData.SelectedNode.Tag = objPrintVector.ReceivedItem(I + 1)
            ' AfterSelect is called with Nothing arguments to redraw the views for the new tag.
            TVData_AfterSelect(Nothing, Nothing)
          Else
            Dim ReceivedRTF As PrintVector = objPrintVector.ReceivedItem(I + 1)
            If ReceivedRTF Is Nothing Then Continue For
            ' The received copy takes the edited vector's printer object before its text is shown.
            ReceivedRTF.PrinterObj = mEditingPrintVector.PrinterObj
            Dim RxData As String = ReceivedRTF.RtfData
            If SciEditor.Visible Then
              mRtfText = RxData
              ManageScite(True, True, False)
            Else
              ' In the RTF path, mRtfText keeps the raw text and the box shows the ToRtf form. The
              ' scroll is reset to 0 before CreateRuler so the ruler lines up with column 0.
              ' mLastRtfData records the text now shown.
              RTFData.Clear()
              mRtfText = RxData
              RTFData.Text = ToRtf(RxData, MacrosManaged)
              RTFData.SelectionStart = 0
              RTFData.SelectionLength = 0
              RTFSetPosition(0)
              CreateRuler()
              If MacrosManaged() Then HighlightMacros()
              mLastRtfData = RTFData.Text
              mLastPlot = ""
            End If
            ' The editor is marked changed and PrintFormatEdit is raised because the received text
            ' replaced the editor contents.
            mChanged = True
            RaiseEvent PrintFormatEdit()
          End If
        End If
        ' When not editing, the matching entry in the parent collection is replaced by ID as well,
        ' so the collection and the tree hold the same received object.
        If mEditingPrintVector Is Nothing Then
          For j As Integer = 0 To pv_parent.Count - 1
            If pv_parent.Item(j).ID = objPrintVector(I).ID Then
              If objPrintVector.ReceivedItem(I + 1) Is Nothing Then
              Else
                pv_parent.Item(j) = objPrintVector.ReceivedItem(I + 1)
              End If
              Exit For
            End If
          Next j
        End If
      Next I
    End If

  End Sub

  Private Sub MNURxSelectedPrintVectors_Click(sender As Object, e As System.EventArgs) Handles MNURxSelectedPrintVectors.Click, MNURxSelectedBasic.Click, MNURxSelectedDisplayFormat.Click
    ReceivePrintVectors(True)
  End Sub

  ''' <summary>
  ''' Gathers the tag of every child node into a new Collection and receives them all. Every child
  ''' tag must be a PrintVector or the DirectCast throws.
  ''' </summary>
  Private Sub MNUUpdatePrintVectors_Click(sender As Object, e As System.EventArgs) Handles MNUUpdatePrintVectors.Click
    Dim p As New Collection

    For Each TN In TVData.SelectedNode.Nodes
      Dim pv As PrintVector = DirectCast(DirectCast(TN, TreeNode).Tag, PrintVector)
      p.Add(pv)
    Next TN
    ReceivePrintVectors(True, p)
  End Sub

  ''' <summary>
  ''' Fills the printer panel from mEditingPrintVector.PrinterObj, so an edited vector must be set.
  ''' For a GENERIC printer, the label shows the name of the generic printer selected in
  ''' cboLanguage.
  ''' </summary>
  Private Sub LoadPrinter()
    lblSelectedPrinter.Text = FMain.Dictionary.GetText("TXT_PRN_PRINTER", DTXT_PRN_PRINTER) & ": "
    If cboPrinter.Text.Trim.ToUpper(CultureInfo.InvariantCulture) = "GENERIC" Then
      lblSelectedPrinter.Text &= (DirectCast(cboLanguage.SelectedItem, Printer.GenericPrinter)).Name.ToUpper(CultureInfo.InvariantCulture)
    Else
      lblSelectedPrinter.Text &= cboPrinter.Text
    End If

    LoadPrinterCommands()

    txtDpiValue.Text = mEditingPrintVector.PrinterObj.GetDpi.ToString

    Dim pwmm As Double = mEditingPrintVector.PrinterObj.GetPaperWidth(True)
    ' Formatted with the current culture. For example, 80 becomes "80.00", or "80,00" where the
    ' decimal separator is a comma.
    Dim s As String = String.Format("{0:0.00}", pwmm)
    txtPaperWidthValuemm.Text = s
    Dim pwin As Double = mEditingPrintVector.PrinterObj.GetPaperWidth(False)
    s = String.Format("{0:0.00}", pwin)
    txtPaperWidthValueInch.Text = s

    cboPrinterColumns.Items.Clear()
    Dim columns As Printer.SColumnsInfo() = mEditingPrintVector.PrinterObj.Columns
    If columns IsNot Nothing AndAlso columns.Length > 0 Then
      ' The index of the last column entry equal to PresentColumns is selected. When none matches,
      ' the first entry is selected.
      Dim sel_index As Integer = 0
      For Each columnsinfo As Printer.SColumnsInfo In columns
        cboPrinterColumns.Items.Add(columnsinfo.Columns.ToString)
        If columnsinfo.Columns = mEditingPrintVector.PrinterObj.PresentColumns Then
          sel_index = cboPrinterColumns.Items.Count - 1
        End If
      Next columnsinfo
      cboPrinterColumns.SelectedIndex = sel_index
    End If

    ' The CR and LF defaults are set while mFireChanged is False. It is True again before the
    ' printer's own new-line values are applied.
    mFireChanged = False
    chkCR.Checked = False
    chkCR.Enabled = False
    chkLF.Checked = True
    chkLF.Enabled = True
    mFireChanged = True
    Dim ch As Printer.SNewLineChar() = mEditingPrintVector.PrinterObj.NewLineChars
    If ch IsNot Nothing AndAlso ch.Length > 0 Then
      For Each _char As Printer.SNewLineChar In ch
        ' Only codes 13 (CR) and 10 (LF) are used; other new-line entries are ignored.
        Select Case AscW(_char.value)
          Case 13
            chkCR.Enabled = _char.selectable
            chkCR.Checked = _char.enabled
          Case 10
            chkLF.Enabled = _char.selectable
            chkLF.Checked = _char.enabled
        End Select
      Next _char
    End If

  End Sub

  ''' <summary>
  ''' Edits a clone of the first selected vector in FVectorParams. On OK it copies Printer, Term and
  ''' Raw to every selected vector, builds a fresh Printer object for each and saves it, with the
  ''' main form disabled during the loop.
  ''' </summary>
  Private Sub MNUChangeSelectedPrintVectors_Click(sender As Object, p_e As System.EventArgs) Handles MNUChangeSelectedPrintVectors.Click
    Dim pFormat As PrintVector = DirectCast(mSelectedObjects(1), PrintVector).Clone
    Dim Form As New FVectorParams(pFormat)
    Dim ok As Boolean = Form.Execute
    Dim asktochangeall As Boolean = False
    Dim terminatorchanged As Boolean = False
    If ok Then
      pFormat = Form.PrintFormat
      MMain.nFMain.Enabled = False
      For Each _pv As PrintVector In mSelectedObjects
        _pv.Printer = pFormat.Printer
        ' The user is asked only when a vector's Term differs from the new one and is not NONE,
        ' and only until No to all is chosen.
        If _pv.Term <> pFormat.Term AndAlso _pv.Term.ToUpper(CultureInfo.InvariantCulture) <> "NONE" AndAlso Not terminatorchanged Then
          Dim change_term As Boolean = False
          If asktochangeall Then
            change_term = True
          Else
            Dim Mess As String = String.Format(mDictionary.GetText("TXT_ASK_CHANGE_PRNTERM", DTXT_ASK_CHANGE_PRNTERM), _pv.Number.ToString, _pv.Term, pFormat.Term)
            Dim yes_text As String = mDictionary.GetText("TXT_YES", DTXT_YES)
            Dim yes_all_text As String = mDictionary.GetText("TXT_YES_ALL", DTXT_YES_ALL)
            Dim no_text As String = mDictionary.GetText("TXT_NO", DTXT_NO)
            Dim no_all_text As String = mDictionary.GetText("TXT_NO_ALL", DTXT_NO_ALL)
            Dim ask As New FAsk(Mess, yes_text, yes_all_text, no_text, no_all_text)
            ask.ShowDialog()
            ' Clicked follows the FAsk button order: 1 Yes, 2 Yes to all, 3 No, 4 No to all. For
            ' example, with Yes to all on the first vector, later vectors with a different Term
            ' get ReplaceTerm without being asked.
            If ask.Clicked = 4 Then
              terminatorchanged = True
            Else
              If ask.Clicked <> 3 Then
                If ask.Clicked = 2 Then asktochangeall = True
                change_term = True
              End If
            End If
          End If
          If change_term Then
            _pv.ReplaceTerm(pFormat.Term)
          End If
        End If
        ' Term is overwritten whatever the answer. The answer only decides whether ReplaceTerm
        ' runs first.
        _pv.Term = pFormat.Term
        _pv.Raw = pFormat.Raw
        _pv.PrinterObj = New Printer(_pv.Printer)
        _pv.Save(Nothing, False, True)
      Next _pv
      MMain.nFMain.Enabled = True
    End If
  End Sub


End Class
