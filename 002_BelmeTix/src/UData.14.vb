' Part of the UData user control that links the print-format editors to their help lists and
' browsers, prints those lists, and selects scales in the tree. A right-click in either editor
' takes the word under the caret, using MacroPos or BasicFunPos depending on whether
' mEditingPrintVector is a Basic, and SearchRtfItemHelp selects the matching entry on the macro,
' macro-parameter or Basic tab. Selecting a Basic or token entry renders its HTML help in a
' WebBrowser. Each load of that help attaches click handlers to its links, and those handlers
' insert text into the editor or jump to other help. The print buttons build an HTML string and
' set mWebBrowserState before assigning it to mWebBrowser, so that WebBrowser_DocumentCompleted
' knows which print dialog to open once the page has loaded.
Option Explicit On

Imports System.Xml
Imports System.IO
Imports System.Drawing
Imports System.Windows.Forms
Imports Dallaza.Communication
Imports System.Data.SqlClient
Imports Dallaza.VarCrypts
Imports Dallaza.InputOutput
Imports Dallaza.Instruments
Imports Dallaza.FileTypes
Imports Dallaza.Dictionary
Imports System.Globalization

Imports ScintillaNET
Imports System.Reflection



Partial Public Class UData
  Inherits System.Windows.Forms.UserControl

  '*********************CONSTANTS

  '*********************DELEGATES
  Public Delegate Sub OnProgressEventHandler(ByVal value As Integer)
  Private Delegate Sub PreviewDelegate()
  Public Delegate Sub PrintBlocksNoEventHandler(ByVal blocks As String)
  Public Delegate Sub PrintFormatChangedEventHandler(ByVal SelectedObject As IBase)
  Public Delegate Sub PrintFormatEditEventHandler()
  Public Delegate Sub PrintFormatEndEditEventHandler()
  Public Delegate Sub RedoEnableEventHandler(ByVal enable As Boolean)
  Public Delegate Sub RtfChangeChangedEventHandler(ByVal SelectedObject As IBase)
  Public Delegate Sub ScaleComLinkedEventHandler(ByVal port As Dallaza.Communication.SerialPort)
  ''' <summary>
  ''' lvfocused and moreelements are passed with the selected object so that handlers know the focus
  ''' and selection context.
  ''' </summary>
  Public Delegate Sub SelectionChangedEventHandler(ByVal SelectedObject As IBase, ByVal lvfocused As Boolean, ByVal moreelements As Boolean)
  Public Delegate Sub UndoEnableEventHandler(ByVal enable As Boolean)

  '*********************EVENTS


  '*********************ATTRIBUTES

  '*********************CONTROLS

  '*********************MODULE VARIABLES


#Region "SHARE DATA"


  '*****************CRYPT


  '*****************CONNECTION DATA

  '*****************TREE DATA


  '*****************TAB POSITION
#End Region

#Region "RTF data"


  '*****************RICHTEXTBOX DATA


#End Region

#Region "BASIC data"


  '*****************BASICDATA

#End Region

#Region "TOKENS data"


  '*****************TOKENSDATA

#End Region

#Region "PRIVATE methods"
  ''' <summary>
  ''' Exactly one of the two arguments is expected to be non-empty, and the macro text wins if both
  ''' are set. The macro text is read as two leading characters, a cell number, an optional ';' plus
  ''' sub-state, and one trailing character. For example, a text shaped like xx12;3x gives cell 12
  ''' and sub-state 3, and xx12x gives cell 12 with no sub-state. Any part that does not parse as an
  ''' integer makes the method return without changing the selection.
  ''' </summary>
  Private Sub SearchRtfItemHelp(foundmacro As String, foundbasic As String)
    If foundmacro <> "" Then 'macro
      Dim macrotext As String = foundmacro
      Dim separator As Integer = macrotext.IndexOf(";"c)
      Dim cellnum As Integer = 0
      Dim substate As Integer = -1
      ' separator > 0 also treats a ';' at index 0 as no separator, so the whole text after the
      ' prefix is parsed as the cell number.
      If separator > 0 Then
        ' Tracing xx12;3x: separator is 4, so cell text is Substring(2, 2) = "12" and sub text is
        ' Substring(5, 7-4-2) = "3", which drops the trailing character.
        Dim celltext As String = macrotext.Substring(2, separator - 2)
        Dim subtext As String = macrotext.Substring(separator + 1, macrotext.Length - separator - 2)
        If Integer.TryParse(celltext, cellnum) = False Then
          Return
        End If
        If Integer.TryParse(subtext, substate) = False Then
          Return
        End If
      ElseIf Integer.TryParse(macrotext.Substring(2, macrotext.Length - 3), cellnum) = False Then
        Return
      End If


      ' A sub-state still at -1 means no ';' part was found, so the plain macro list is searched.
      ' A sub-state of 0 or more routes to the parameter list instead. Cell 300 never selects
      ' anything on the macro tab.
      If substate < 0 Then
        If cellnum <> 300 Then
          If mTabVisible(TABPAGE_INDEX.TAB_MACROS) = True Then
            Dim index As Integer = 0
            ' Items are matched on the integer value of their text, so "012" matches cell 12.
            ' index tracks the position because For Each gives no index.
            For Each lstitem As ListViewItem In lstVarData.Items
              If Integer.Parse(lstitem.Text) = cellnum Then
                tabPrint.SelectedTab = mTabList(TABPAGE_INDEX.TAB_MACROS)
                lstVarData.Items(index).EnsureVisible()
                lstVarData.Items(index).Selected = True
                Return
              End If
              index += 1
            Next
          End If
        End If
      Else
        If mTabVisible(TABPAGE_INDEX.TAB_MACROS_PARAM) = True Then
          Dim index As Integer = 0
          For Each lstitem As ListViewItem In lstVarDataParam.Items
            If Integer.Parse(lstitem.Text) = cellnum Then
              tabPrint.SelectedTab = mTabList(TABPAGE_INDEX.TAB_MACROS_PARAM)
              lstVarDataParam.Items(index).EnsureVisible()
              lstVarDataParam.Items(index).Selected = True

              Return
            End If
            index += 1
          Next
        End If
      End If
    ElseIf foundbasic <> "" Then 'basic
      ' An exact, case-insensitive match is selected at once and stops the loop. Otherwise the
      ' fallback is the last item whose text starts or ends with the word. For example, for LEN,
      ' STRLEN qualifies but XLENX does not.
      If mTabVisible(TABPAGE_INDEX.TAB_BASIC) = True Then
        Dim index As Integer = 0
        Dim toselect As Integer = -1
        Dim istextselected As Boolean = False
        For Each lstitem As ListViewItem In lstBasic.Items
          If lstitem.Text.ToUpper(CultureInfo.InvariantCulture) = foundbasic.ToUpper(CultureInfo.InvariantCulture) Then
            tabPrint.SelectedTab = mTabList(TABPAGE_INDEX.TAB_BASIC)
            lstBasic.Items(index).EnsureVisible()
            lstBasic.Items(index).Selected = True
            istextselected = True
            Exit For
          ElseIf lstitem.Text.ToUpper(CultureInfo.InvariantCulture).IndexOf(foundbasic.ToUpper(CultureInfo.InvariantCulture)) >= 0 Then
            Dim compareidx As Integer
            compareidx = lstitem.Text.ToUpper(CultureInfo.InvariantCulture).IndexOf(foundbasic.ToUpper(CultureInfo.InvariantCulture))
            If compareidx = 0 OrElse compareidx + foundbasic.Length = lstitem.Text.Length Then
              toselect = index
            End If
          End If
          index += 1
        Next
        ' The fallback is applied only after the whole list has been scanned, so an exact match
        ' later in the list still beats an earlier partial one.
        If istextselected = False AndAlso toselect >= 0 Then
          tabPrint.SelectedTab = mTabList(TABPAGE_INDEX.TAB_BASIC)
          lstBasic.Items(toselect).EnsureVisible()
          lstBasic.Items(toselect).Selected = True
        End If
      End If
    End If

  End Sub
#End Region

#Region "RichTextbox EVENTS"

  Private Sub RTFData_MouseUp(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles RTFData.MouseUp
    Dim foundmacro As String
    Dim foundbasic As String
    Dim poscaret As Integer

    ' The right button only acts while a print vector is open, because mEditingPrintVector decides
    ' whether the text is scanned as Basic or as macros.
    If e.Button = Windows.Forms.MouseButtons.Right AndAlso mEditingPrintVector IsNot Nothing Then
      'non faccio il select per non avere l'evvenzione di selection change
      RTFData.SelectionStart = RTFData.GetCharIndexFromPosition(e.Location)
      RTFData.SelectionLength = 0
      poscaret = RTFData.SelectionStart
      foundmacro = ""
      foundbasic = ""
      If TypeOf mEditingPrintVector Is Basic Then
        foundbasic = BasicFunPos(RTFData.Text, poscaret)
      Else
        foundmacro = MacroPos(RTFData.Text, poscaret)
      End If
      SearchRtfItemHelp(foundmacro, foundbasic)
    End If
  End Sub

#End Region

#Region "BASIC EVENTS"

  ''' <summary>
  ''' The start position is captured before inserting so that InsertIndex is an offset from where
  ''' the text begins. For example, start 10 with InsertIndex 4 puts the caret at 14. A negative
  ''' InsertIndex leaves the caret where InsertToRtf left it.
  ''' </summary>
  Private Sub btnInsertBasic_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnInsertBasic.Click
    If lstBasic.SelectedItems.Count > 0 Then
      Dim basichelp As Basic.BASICHELP
      Dim toinsert As String
      Dim currpos As Integer

      basichelp = CType(lstBasic.SelectedItems(0).Tag, Basic.BASICHELP)
      toinsert = basichelp.Insert
      currpos = SciEditor.Selection.Start
      InsertToRtf(Color.Black, toinsert)
      If basichelp.InsertIndex >= 0 Then
        SciEditor.Selection.Start = currpos + basichelp.InsertIndex
        SciEditor.Selection.Length = 0
      End If
    End If
  End Sub

  Private Sub lstBasic_SelectedIndexChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles lstBasic.SelectedIndexChanged
    ShowBasicHelp()
  End Sub

  ''' <summary>
  ''' The click handler shows help again even when the selection did not change, so re-clicking the
  ''' selected item restores its help after a link replaced it.
  ''' </summary>
  Private Sub lstBasic_MouseClick(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles lstBasic.MouseClick
    ShowBasicHelp()
  End Sub

  ''' <summary>
  ''' A double-click goes through the Insert button so that both paths share the same insertion and
  ''' caret logic.
  ''' </summary>
  Private Sub lstBasic_MouseDoubleClick(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles lstBasic.MouseDoubleClick
    btnInsertBasic.PerformClick()
  End Sub

#End Region

#Region "BASIC PRIVATE methods"

  ''' <summary>
  ''' Help that is already a full HTML document is shown as-is. A fragment is wrapped in a page with
  ''' the same background colour as the empty page, with the item's Style placed before the text.
  ''' </summary>
  Private Sub ShowBasicHelp()
    If lstBasic.SelectedItems.Count > 0 Then
      Dim basichelp As Basic.BASICHELP
      Dim basictext As String
      basichelp = CType(lstBasic.SelectedItems(0).Tag, Basic.BASICHELP)
      basictext = basichelp.Help
      If basictext.ToLower().StartsWith("<html") = False Then
        Dim textbasic As String = "<html><body bgcolor=""#FFFFE1"">"
        If basichelp.Style <> "" Then
          textbasic &= basichelp.Style
        End If
        textbasic &= basictext
        basictext = textbasic & "</body></html>"
      End If
      SetBasicHelp(basictext)
    End If
  End Sub

  ''' <summary>
  ''' An empty argument loads a blank page. The $(APPPATH) and $(XMLHELPPATH) placeholders are
  ''' replaced with the startup folder and its setups\help subfolder so that help can refer to local
  ''' files. Assigning DocumentText raises DocumentCompleted, which re-attaches the link handlers
  ''' for the new page. The search index restarts at 0 because the searched text has changed.
  ''' </summary>
  Private Sub SetBasicHelp(ByVal toload As String)
    Dim tmpstring As String = "<html><body bgcolor=""#FFFFE1""></body></html>"
    Dim approot As String
    If toload <> "" Then
      tmpstring = toload
    End If
    tmpstring = SetVlinkColor(tmpstring)

    'Sostituisco i path assoluti della dll

    approot = Application.StartupPath
    tmpstring = tmpstring.Replace("$(APPPATH)", approot)

    tmpstring = tmpstring.Replace("$(XMLHELPPATH)", approot & "\setups\help")

    wbrBasicHelp.DocumentText = tmpstring
    ' Tag keeps the final HTML alongside the browser.
    wbrBasicHelp.Tag = tmpstring
    mBasicSearchIndex = 0
  End Sub

  ''' <summary>
  ''' Handlers must be attached after every load, because each new document replaces the elements
  ''' that earlier handlers were attached to.
  ''' </summary>
  Private Sub wbrBasicHelp_DocumentCompleted(ByVal sender As Object, ByVal e As System.Windows.Forms.WebBrowserDocumentCompletedEventArgs) Handles wbrBasicHelp.DocumentCompleted
    Dim links As HtmlElementCollection = wbrBasicHelp.Document.Links

    For Each link As HtmlElement In links
      link.AttachEventHandler("onclick", New EventHandler(AddressOf BasicLinkClicked))
    Next
  End Sub

  ''' <summary>
  ''' The href is split on '/' and ':' and the last piece is the target. A two-part href such as
  ''' url:insert inserts the link's value attribute, and any other two-part href selects the Basic
  ''' item whose text equals the target. Longer hrefs route on their second piece:
  ''' xmlscale/displayformat shows a display link of the edited scale, and xsl shows a styled view.
  ''' </summary>
  Private Sub BasicLinkClicked(ByVal sender As Object, ByVal e As EventArgs)
    Dim ActiveElement As HtmlElement = wbrBasicHelp.Document.ActiveElement
    Dim href As String = ActiveElement.GetAttribute("href")
    Dim toreturn As String = ""
    Dim ar As String()
    ar = href.Split({"/"c, ":"c})
    If ar.Length > 0 Then
      toreturn = ar(ar.Length - 1)
    End If
    If toreturn <> "" Then
      If ar.Length = 2 Then
        If toreturn.ToLower = "insert" Then
          Dim strinsert As String = ActiveElement.GetAttribute("value")
          Dim cursor As String = ActiveElement.GetAttribute("cursor")
          'Inizio parte copiata
          Dim currpos As Integer
          Dim numcursor As Integer
          currpos = SciEditor.Selection.Start
          InsertToRtf(Color.Black, strinsert)
          ' The cursor attribute moves the caret only when it parses to a positive number. An
          ' offset of 0 or an invalid value leaves the caret after the inserted text.
          If cursor <> "" Then
            'Sposta la posizione del cursore nella posizione voluta
            If Integer.TryParse(cursor, numcursor) = True AndAlso numcursor > 0 Then
              SciEditor.Selection.Start = currpos + numcursor
              SciEditor.Selection.Length = 0

            End If
          End If
          Return
        Else
          For Each litem As ListViewItem In lstBasic.Items
            ' This comparison is case-sensitive, unlike the lookup in SearchRtfItemHelp. Selecting
            ' the item raises SelectedIndexChanged, which replaces this page with that item's
            ' help.
            If litem.Text = toreturn Then
              litem.Selected = True
              litem.EnsureVisible()
              Return
            End If
          Next
        End If
      Else
        If ar(1).ToLower = "xmlscale" Then
          Dim sc As Scale = mEditingPrintVector.Scale
          If sc IsNot Nothing AndAlso ar(2).ToLower = "displayformat" Then
            Dim links As List(Of Scale.HtmlLink) = sc.DisplayLinks
            If links IsNot Nothing AndAlso links.Count > 0 Then
              For Each ln As Scale.HtmlLink In links
                ' Link names are compared case-insensitively. The value is wrapped in a plain help
                ' page without a style and shown through SetBasicHelp, so its own links get
                ' handlers too.
                If ln.Name.ToUpper(CultureInfo.InvariantCulture) = toreturn.ToUpper(CultureInfo.InvariantCulture) Then
                  Dim tohtml As String
                  tohtml = "<html><body bgcolor=""#FFFFE1"">"
                  tohtml &= ln.Value & "</body></html>"
                  SetBasicHelp(tohtml)
                  Return
                End If
              Next
            End If
          End If
        ElseIf ar(1).ToLower = "xsl" Then
          'url:xsl/ARCS
          If ar.Length > 2 Then
            toreturn = ar(2).ToUpper(CultureInfo.InvariantCulture)
            ' lstBasic.Tag holds the list of XSL styles. For url:xsl/ARCS, the style named ARCS is
            ' looked up, matched case-insensitively.
            If lstBasic.Tag IsNot Nothing AndAlso TypeOf lstBasic.Tag Is List(Of Basic.XSLSTYLE) Then
              For Each xsls As Basic.XSLSTYLE In CType(lstBasic.Tag, List(Of Basic.XSLSTYLE))
                If xsls.Name.ToUpper(CultureInfo.InvariantCulture) = toreturn Then
                  ' Tabs are removed from the stylesheet text before it is parsed.
                  Dim formatstyle As String = xsls.Value.Replace(vbTab, "")
                  ' ARCS is the only style name handled. Any other matching style returns without
                  ' changing the page.
                  Select Case toreturn.ToUpper(CultureInfo.InvariantCulture)
                    Case "ARCS"
                      Dim sc As Scale = mEditingPrintVector.Scale
                      If sc IsNot Nothing Then
                        Dim arcs As XmlDocument = sc.XmlArcs
                        Dim xslt As Xsl.XslCompiledTransform
                        Dim xslReader As XmlReader = XmlReader.Create(New StringReader(formatstyle))
                        Dim sw As StringWriter
                        xslt = New Xsl.XslCompiledTransform()
                        xslt.Load(xslReader)
                        sw = New StringWriter()
                        ' The writer uses the stylesheet's own OutputSettings so that the output
                        ' format declared by the XSL is kept.
                        Dim xmlwriter As XmlWriter = XmlWriter.Create(sw, xslt.OutputSettings)
                        ' The scale's arcs document is re-read from its InnerXml, so the transform
                        ' runs over the children of the document node.
                        Dim docreader As XmlReader = XmlReader.Create(New StringReader(arcs.InnerXml))
                        xslt.Transform(docreader, xmlwriter)
                        Dim tohtml As String = sw.ToString

                        SetBasicHelp(tohtml)

                      End If


                  End Select
                  Return
                End If
              Next

            End If
          End If
        End If
      End If
    End If
  End Sub

  ''' <summary>
  ''' The help page is cleared first because the reloaded list may no longer contain the item it
  ''' described. Unchecking the filter reloads the full list.
  ''' </summary>
  Private Sub chkBasicFilter_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles chkBasicFilter.CheckedChanged
    SetBasicHelp("")
    If chkBasicFilter.Checked Then
      LoadBasic(txtBasicFilter.Text)
    Else
      LoadBasic("")
    End If


  End Sub

  ''' <summary>
  ''' Typing only reloads while the filter is active. The text is kept so that checking the box
  ''' later applies it.
  ''' </summary>
  Private Sub txtBasicFilter_TextChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles txtBasicFilter.TextChanged
    If chkBasicFilter.Checked Then
      SetBasicHelp("")
      LoadBasic(txtBasicFilter.Text)
    End If


  End Sub

#End Region

#Region "TOKEN PRIVATE methods"
  ''' <summary>
  ''' Builds the page the same way as ShowBasicHelp, using the token's Help and Style.
  ''' </summary>
  Private Sub ShowTokensHelp()
    If lstTokens.SelectedItems.Count > 0 Then
      Dim tokenhelp As Token.TOKENHELP
      Dim tokentext As String
      tokenhelp = CType(lstTokens.SelectedItems(0).Tag, Token.TOKENHELP)
      tokentext = tokenhelp.Help
      If tokentext.ToLower.StartsWith("<html") = False Then
        Dim texttoken As String = "<html><body bgcolor=""#FFFFE1"">"
        If tokenhelp.Style <> "" Then
          texttoken &= tokenhelp.Style
        End If
        texttoken &= tokentext
        tokentext = texttoken & "</body></html>"
      End If
      SetTokenHelp(tokentext)
    End If
  End Sub

  ''' <summary>
  ''' Mirrors SetBasicHelp for the token browser and resets the token search index instead of the
  ''' Basic one.
  ''' </summary>
  Private Sub SetTokenHelp(ByVal toload As String)
    Dim tmpstring As String = "<html><body bgcolor=""#FFFFE1""></body></html>"
    Dim approot As String
    If toload <> "" Then
      tmpstring = toload
    End If
    tmpstring = SetVlinkColor(tmpstring)

    'Sostituisco i path assoluti dell'eseguibile
    approot = Application.StartupPath
    tmpstring = tmpstring.Replace("$(APPPATH)", approot)

    tmpstring = tmpstring.Replace("$(XMLHELPPATH)", approot & "\setups\help")

    wbrTokenHelp.DocumentText = tmpstring
    wbrTokenHelp.Tag = tmpstring
    mTokensSearchIndex = 0
  End Sub


#End Region

#Region "RTF PRIVATE methods"


  Private Sub RTFData_VScroll(ByVal sender As Object, ByVal e As System.EventArgs) Handles RTFData.VScroll


  End Sub

#End Region

#Region "Public property"

  ''' <summary>
  ''' Holds a flag that other code reads. Setting it has no side effect here.
  ''' </summary>
  Public Property DisableSplitterSave() As Boolean
    Get
      Return mDisableSplitterSave
    End Get
    Set(ByVal disable As Boolean)
      mDisableSplitterSave = disable
    End Set
  End Property

#End Region

#Region "Public methods"

#End Region

#Region "MODEL informations"


#End Region

#Region "Communication"


#End Region


#Region "RTFBOX EVENTS"


  '*************************************************************************
#End Region

#Region "SCITE EVENTS"
  ''' <summary>
  ''' Read-only is cleared first so that mRtfText can be assigned, then set again when enabled is
  ''' False. With clear_undo, the loaded text cannot be undone, and SciEditor_TextChanged then
  ''' reports the editor as unchanged, because mChanged is derived from CanUndo.
  ''' </summary>
  Private Sub ManageScite(ByVal visible As Boolean, Optional ByVal enabled As Boolean = False, Optional ByVal clear_undo As Boolean = True)
    If visible = True Then
      SciEditor.Visible = True
      SciEditor.SuspendLayout()
      SciEditor.IsReadOnly = False
      SciEditor.Text = mRtfText
      If enabled = False Then
        SciEditor.IsReadOnly = True
      End If
      SciEditor.ResumeLayout()
      If clear_undo Then
        SciEditor.UndoRedo.EmptyUndoBuffer()
      End If
    Else
      SciEditor.Visible = False
    End If

  End Sub

  ''' <summary>
  ''' mChanged follows CanUndo, so undoing back to the loaded text marks the format as unchanged
  ''' again. The event is skipped while mFireChanged is off or nothing is being edited. Exceptions
  ''' from subscribers are swallowed so that they cannot interrupt typing.
  ''' </summary>
  Private Sub SciEditor_TextChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles SciEditor.TextChanged
    If mFireChanged AndAlso mEditingPrintVector IsNot Nothing Then
      mChanged = SciEditor.UndoRedo.CanUndo
      Try
        RaiseEvent RtfChangeChanged(mSelectedObject)
      Catch ex As Exception

      End Try

    End If
  End Sub

  Private Sub SciEditor_MouseUp(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles SciEditor.MouseUp
    Dim foundmacro As String
    Dim foundbasic As String
    Dim poscaret As Integer

    If e.Button = Windows.Forms.MouseButtons.Right AndAlso mEditingPrintVector IsNot Nothing Then
      'non faccio il select per non avere l'evvenzione di selection change
      SciEditor.Selection.Length = 0
      poscaret = SciEditor.Selection.Start
      foundmacro = ""
      foundbasic = ""
      If TypeOf mEditingPrintVector Is Basic Then
        foundbasic = BasicFunPos(SciEditor.Text, poscaret)
      Else
        foundmacro = MacroPos(SciEditor.Text, poscaret)
      End If
      SearchRtfItemHelp(foundmacro, foundbasic)
    End If
  End Sub

  Private Sub SciEditor_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles SciEditor.KeyDown
    ' Ctrl+F is marked handled so that the editor does not also process it, and the control's own
    ' Search runs instead.
    If e.KeyCode = Keys.F AndAlso e.Control Then
      e.Handled = True
      Me.Search()
      Return
    End If
  End Sub

#End Region

#Region "PRINTER EVENTS"


  ''' <summary>
  ''' A double-click reuses the Insert button so that both paths behave the same.
  ''' </summary>
  Private Sub lstAscii_MouseDoubleClick(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles lstAscii.MouseDoubleClick
    btnInsertAscii.PerformClick()
  End Sub

  Private Sub lstPrinterCommands_MouseDoubleClick(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles lstPrinterCommands.MouseDoubleClick
    btnInsertCommand.PerformClick()
  End Sub


#End Region

#Region "Basic Manual event"
  Private Sub btnBasicManual_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnBasicManual.Click
    Try
      ' The button's Tag holds the document or address to open. A failure to start it is reported
      ' in a message box instead of propagating.
      Process.Start(CType(sender, Button).Tag)
    Catch ex As Exception
      MessageBox.Show(ex.Message, Dallaza.Product.ProductName, MessageBoxButtons.OK, MessageBoxIcon.Error)
    End Try
  End Sub

#End Region

#Region "EXTERNAL COMMUNICATION"
  ''' <summary>
  ''' Finds the first customer scale in gCustomers whose serial number and version string both
  ''' match. It then looks for that customer among the children of the tree's first root node and
  ''' selects the matching scale node. The method returns after the first matching scale, whether or
  ''' not a tree node was found.
  ''' </summary>
  Public Sub SelectScale(ByVal serialnum As String, ByVal scver As Version)
    For Each ct As Customer In gCustomers
      For Each sc As Scale In ct.GetScale(Nothing, -1)
        If sc.SerialNumber = serialnum AndAlso sc.Version.VersionString = scver.VersionString Then
          'Abbiamo trovato la bilancia per cui Usb è stato notificato
          For Each nd As TreeNode In Me.TVData.Nodes(0).Nodes
            If nd.Tag IsNot Nothing AndAlso TypeOf nd.Tag Is Customer AndAlso CType(nd.Tag, Customer).ID = ct.ID Then
              'Seleziona il primo nodo cliente e poi cerca la bilancia
              If nd.Nodes.Count = 0 Then
                Me.TVData.SelectedNode = nd
              End If
              If nd.Nodes.Count > 0 Then
                For Each scnode As TreeNode In nd.Nodes
                  If TypeOf scnode.Tag Is Scale Then
                    Dim scalenode As Scale
                    scalenode = scnode.Tag
                    If scalenode.SerialNumber = serialnum AndAlso scalenode.Version.VersionString = scver.VersionString Then
                      Me.TVData.SelectedNode = scnode
                      TVData.SelectedNode.Expand()
                      Return
                    End If
                  End If
                Next
              End If
            End If
          Next
          Return
        End If
      Next
    Next

  End Sub

#End Region


#Region "PRINT EVENTS"
  ''' <summary>
  ''' Merges the HTML stored in each parameter item's Tag into one document. The first item keeps
  ''' its head, and later items are cut after their opening body tag. Every item loses its closing
  ''' body tag and everything after it. A page break separates consecutive items. The state is set
  ''' before DocumentText so that DocumentCompleted opens the print dialog.
  ''' </summary>
  Private Sub btnPrintDataVariables_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnPrintDataVariables.Click
    If lstVarDataParam.Items.Count > 0 Then
      mWebBrowserState = EWEBBROWSER_STATE.PRINT_DIALOG
      Dim tmpstring As String = ""

      For index As Integer = 0 To lstVarDataParam.Items.Count - 1
        Dim head As Integer
        Dim tail As Integer
        Dim itemhtml As String
        itemhtml = lstVarDataParam.Items(index).Tag.ToString
        If index > 0 Then
          head = itemhtml.ToLower.IndexOf("<body")
          If head >= 0 Then
            itemhtml = itemhtml.Substring(head)
            tail = itemhtml.IndexOf(">")
            itemhtml = itemhtml.Substring(tail + 1)
          End If
        End If

        tail = itemhtml.ToLower.IndexOf("</body>")
        If tail >= 0 Then
          itemhtml = itemhtml.Substring(0, tail)
        End If

        tmpstring &= itemhtml & vbCrLf
        If index < lstVarDataParam.Items.Count - 1 Then
          tmpstring &= "<p style=""page-break-before: always"">" & vbCrLf
        End If
      Next
      tmpstring &= "</body></html>"
      mWebBrowser.DocumentText = tmpstring
    End If


  End Sub


  ''' <summary>
  ''' Dispatches on the state set by whichever method loaded the page. NONE loads without opening a
  ''' dialog.
  ''' </summary>
  Private Sub WebBrowser_DocumentCompleted(ByVal sender As Object, ByVal e As System.Windows.Forms.WebBrowserDocumentCompletedEventArgs)
    Select Case mWebBrowserState
      Case EWEBBROWSER_STATE.NONE
      Case EWEBBROWSER_STATE.PRINT_DIALOG
        mWebBrowser.ShowPrintDialog()
      Case EWEBBROWSER_STATE.PAGE_SETUP_DIALOG
        mWebBrowser.ShowPageSetupDialog()
      Case EWEBBROWSER_STATE.PRINT_PREVIEW
        'Print preview dialog non visualizza tutta la pagina
        mWebBrowser.ShowPrintPreviewDialog()
    End Select

  End Sub

  ''' <summary>
  ''' Prints the macro list as a two-column table, using the list's column headers. rowcounter is
  ''' checked before each row is added, so each table holds 46 rows. For example, the 47th row first
  ''' closes the table, adds a page break and repeats the header row.
  ''' </summary>
  Private Sub btnPrintData_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnPrintData.Click
    Dim rowcounter As Integer = 0

    If lstVarData.Items.Count > 0 Then
      mWebBrowserState = EWEBBROWSER_STATE.PRINT_DIALOG
      Dim tableString As String
      tableString = "<html>"
      tableString &= "<style>table {border-collapse: collapse; width:80%;}td {border: 1px solid black; padding: 2px 2px;}td.head1 {background-color: #C0C0C0; text-align: center; font-weight: bold; width:15%;}td.head2 {background-color: #C0C0C0; text-align: center; font-weight: bold; width:85%;}</style>"
      Dim collabel1 As String = lstVarData.Columns(0).Text
      Dim collabel2 As String = lstVarData.Columns(1).Text
      tableString &= "<body><table><tr><td class=""head1"">" & collabel1 & "</td><td class=""head2"">" & collabel2 & "</td></tr>" & vbCrLf
      For index As Integer = 0 To lstVarData.Items.Count - 1
        If rowcounter > 45 Then
          tableString &= "</table>" & vbCrLf
          tableString &= "<p style=""page-break-before: always"">" & vbCrLf
          tableString &= "<table><tr><td class=""head1"">" & collabel1 & "</td><td class=""head2"">" & collabel2 & "</td></tr>" & vbCrLf
          rowcounter = 0
        End If
        tableString &= "<tr><td>" & lstVarData.Items(index).SubItems(0).Text & "</td><td>" & lstVarData.Items(index).SubItems(1).Text & "</td></tr>" & vbCrLf
        rowcounter += 1
      Next
      tableString &= "</table></body></html>" & vbCrLf
      mWebBrowser.DocumentText = tableString
    End If

  End Sub

  ''' <summary>
  ''' The empty document is loaded only to raise DocumentCompleted, which then opens the page setup
  ''' dialog.
  ''' </summary>
  Public Sub PrintPageSetup()
    mWebBrowserState = EWEBBROWSER_STATE.PAGE_SETUP_DIALOG
    mWebBrowser.DocumentText = ""
  End Sub

  ''' <summary>
  ''' Concatenates every Basic item's raw help, separated by page breaks. Only the first item's
  ''' Style is added, once, at the top of the page.
  ''' </summary>
  Private Sub btnPrintBasic_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnPrintBasic.Click
    Dim tmpstring As String
    If lstBasic.Items.Count > 0 Then
      mWebBrowserState = EWEBBROWSER_STATE.PRINT_DIALOG
      tmpstring = "<html><body bgcolor=""#FFFFE1"">"
      For index As Integer = 0 To lstBasic.Items.Count - 1

        Dim basichelp As Basic.BASICHELP

        basichelp = CType(lstBasic.Items(index).Tag, Basic.BASICHELP)

        Dim basictext As String
        basictext = basichelp.Help
        If index = 0 Then
          'Metto lo stile per i link solo al primo giro sul primo elemento
          If basichelp.Style <> "" Then
            tmpstring &= basichelp.Style
          End If

        End If
        tmpstring &= basictext & vbCrLf
        If index < lstBasic.Items.Count - 1 Then
          tmpstring &= "<p style=""page-break-before: always"">" & vbCrLf
        End If
      Next
      tmpstring &= "</body></html>"
      mWebBrowser.DocumentText = tmpstring
    End If
  End Sub

#End Region

#Region "TOKEN EVENT"

  Private Sub lstTokens_SelectedIndexChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles lstTokens.SelectedIndexChanged
    ShowTokensHelp()
  End Sub

  Private Sub lstTokens_MouseClick(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles lstTokens.MouseClick
    ShowTokensHelp()

  End Sub

  Private Sub lstTokens_MouseDoubleClick(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles lstTokens.MouseDoubleClick
    btnInsertToken.PerformClick()
  End Sub

  ''' <summary>
  ''' The insertion offset here is measured from the RichTextBox selection start captured before
  ''' inserting. For example, start 5 with InsertIndex 2 puts the caret at 7.
  ''' </summary>
  Private Sub btnInsertToken_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnInsertToken.Click
    If lstTokens.SelectedItems.Count > 0 Then
      Dim tokenhelp As Token.TOKENHELP
      Dim toinsert As String
      Dim currpos As Integer

      tokenhelp = CType(lstTokens.SelectedItems(0).Tag, Token.TOKENHELP)
      toinsert = tokenhelp.Insert
      currpos = RTFData.SelectionStart
      InsertToRtf(Color.Black, toinsert)
      If tokenhelp.InsertIndex >= 0 Then
        RTFData.SelectionStart = currpos + tokenhelp.InsertIndex
      End If
    End If
  End Sub

  Private Sub wbrTokenHelp_DocumentCompleted(ByVal sender As Object, ByVal e As System.Windows.Forms.WebBrowserDocumentCompletedEventArgs) Handles wbrTokenHelp.DocumentCompleted
    Dim links As HtmlElementCollection = wbrTokenHelp.Document.Links
    For Each link As HtmlElement In links
      link.AttachEventHandler("onclick", New EventHandler(AddressOf TokenLinkClicked))
    Next


  End Sub

  ''' <summary>
  ''' Only an href whose last piece is "insert" does anything. The value attribute is inserted at
  ''' the current position, and no cursor attribute is read.
  ''' </summary>
  Private Sub TokenLinkClicked(ByVal sender As Object, ByVal e As EventArgs)
    Dim ActiveElement As HtmlElement = wbrTokenHelp.Document.ActiveElement
    Dim href As String = ActiveElement.GetAttribute("href")
    Dim toreturn As String = ""
    Dim ar As String()
    ar = href.Split({"/"c, ":"c})
    If ar.Length > 0 Then
      toreturn = ar(ar.Length - 1)
    End If
    If toreturn <> "" Then
      If toreturn.ToLower = "insert" Then
        Dim strinsert As String = ActiveElement.GetAttribute("value")
        InsertToRtf(Color.Black, strinsert)

      End If
    End If
  End Sub

  Private Class CProgress
    Public Value As Integer
    Public EndValue As Integer
    Public NumManagements As Integer
  End Class
#End Region

#Region "TYPES"

  Public Class ModelInfo
    Public ModelName As String
    Public ModelImageIndex As Integer
    Public ModelBigImageIndex As Integer
  End Class

  Private Enum BASICSTATE As Integer
    START = 0
    REW = 1
    ST1 = 2
    ST2 = 3
    OK = 4
    KO = 5
  End Enum

  ''' <summary>
  ''' Chooses which dialog WebBrowser_DocumentCompleted opens after mWebBrowser finishes loading.
  ''' </summary>
  Private Enum EWEBBROWSER_STATE As Integer
    NONE = 0
    PRINT_DIALOG = 1
    PAGE_SETUP_DIALOG = 2
    PRINT_PREVIEW = 3
  End Enum

  Private Enum MACROSTATE As Integer
    START = 0
    REW = 1
    DC = 2
    INV = 3
    INP = 4
    OK = 5
    KO = 6
  End Enum

  Public Enum PRINTFORMAT_EDIT_STATUS As Integer
    NOT_EDITING = 0
    EDITING_NOT_SAVED = 1
    EDITING_SAVED = 2
  End Enum

  ''' <summary>
  ''' Field order and types follow the Win32 SCROLLINFO layout, so they must not be reordered.
  ''' </summary>
  Private Structure SCROLLINFO
    Public cbSize As Integer
    Public fMask As Integer
    Public nMin As Integer
    Public nMax As Integer
    Public nPage As Integer
    Public nPos As Integer
    Public nTrackPos As Integer
  End Structure

  Private Enum ScrollBarDirection As Integer
    SB_HORZ = 0
    SB_VERT = 1
    SB_CTL = 2
    SB_BOTH = 3
  End Enum

  ''' <summary>
  ''' SIF_ALL is 1 + 2 + 4 + 16 = 23, so it covers range, page, position and track position but not
  ''' SIF_DISABLENOSCROLL.
  ''' </summary>
  Private Enum ScrollInfoMask As Integer
    SIF_RANGE = 1
    SIF_PAGE = 2
    SIF_POS = 4
    SIF_DISABLENOSCROLL = 8
    SIF_TRACKPOS = 16
    SIF_ALL = 23
  End Enum

  ''' <summary>
  ''' These values index mTabVisible and mTabList. TAB_LAST equals the number of pages listed before
  ''' it.
  ''' </summary>
  Public Enum TABPAGE_INDEX As Integer
    TAB_PROPERTY = 0
    TAB_MACROS = 1
    TAB_MACROS_PARAM = 2
    TAB_DISPLAY_FORMAT = 3
    TAB_ASCII = 4
    TAB_PRINTER = 5
    TAB_BASIC = 6
    TAB_TOKENS = 7
    TAB_LAST = 8
  End Enum

#End Region

#Region "EVENTS"



#End Region


End Class
