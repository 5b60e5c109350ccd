' Fills two help lists (lstBasic and lstTokens) from XML files next to the executable, and inserts
' data references, parameter references and character codes into whichever editor is visible. The
' loaders pick a versioned file when the scale reports a newer version, keep entries that match an
' optional search text, and wrap each case-insensitive match in the help HTML in a lime span. The
' BASICHELP objects stored in lstBasic item tags are read back later by btnInsert_Click and
' InsertMacroParam to format inserted text. Every insertion path goes through InsertToRtf, which
' writes to SciEditor when it is visible and to RTFData otherwise.
Imports Dallaza.Dictionary
Imports Dallaza.Util
Imports Dallaza.Communication

Partial Public Class UData
    Inherits UserControl

#Region "--- Variables ---"

#End Region

#Region "--- Constantes ---"

    ''' <summary>
    ''' Passed to Dictionary.GetText with the key TXT_PARAMETER to get the prompt text that
    ''' btnInsertPar_Click shows when no parameter has been typed.
    ''' </summary>
    Private Const DTXT_PARAMETER As String = "Parameter"

#End Region

#Region "--- Procedimientos ---"

    ''' <summary>
    ''' Rebuilds lstBasic from the Basic help XML and keeps only functions whose name, or help with
    ''' tags removed, contains search_text, compared case-insensitively; an empty search_text keeps
    ''' every function. It also sets the manual button and stores the XSL list in lstBasic.Tag.
    ''' </summary>
    Private Sub LoadBasic(Optional ByVal search_text As String = "")
        ' Default file, used when there is no scale or no newer versioned file exists.
        Dim file_path As String = Application.StartupPath & "\Basic\Basic.xml"
        Dim sc As Scale = mEditingPrintVector.Scale
        If Not (sc Is Nothing) Then
            Dim basic_version As Integer = sc.BasicVersion()
            ' For example, if BasicVersion returns 3 and that is above the default,
            ' Basic\Basic3.xml is used if it exists; otherwise the code falls back to Basic.xml.
            If basic_version > Basic.BASIC_DEFAULT_VERSION Then
                Dim basic_file As String = Application.StartupPath & "\" & String.Format("Basic\Basic{0}.xml", basic_version)
                If IO.File.Exists(basic_file) Then file_path = basic_file
            End If
        End If
        ' When the file is missing or fails to load, mTabVisible(6) is cleared and the list keeps
        ' its previous items.
        If IO.File.Exists(file_path) Then
            Dim xml_doc As New Xml.XmlDocument
            ' BeginUpdate is balanced by EndUpdate both at the end of the Try and in the Catch, so
            ' a bad file does not leave the list frozen.
            lstBasic.BeginUpdate()
            Try
                xml_doc.Load(file_path)
                ' The list is cleared only after Load succeeds, so a malformed file leaves the old
                ' items in place.
                lstBasic.Items.Clear()
                Dim arrBasic As New List(Of Basic.BASICHELP)
                Dim manual As String = ""
                Dim arrStyles As New List(Of Scale.HtmlStyle)
                Dim style_def As Scale.HtmlStyle = Nothing
                Dim arrXSL As New List(Of Basic.XSLSTYLE)
                Dim basic_xml As Xml.XmlNode
                Dim xmNode As Xml.XmlNode
                Dim xmSNode As Xml.XmlNode
                ' The document's top-level nodes can include the XML declaration and comments, so
                ' the loop looks for the BASIC element by its upper-cased name.
                For Each basic_xml In xml_doc.ChildNodes
                    If basic_xml.Name.ToUpper(Globalization.CultureInfo.InvariantCulture) = "BASIC" Then
                        If basic_xml.Attributes.Count > 0 Then
                            If basic_xml.Attributes("manual") IsNot Nothing Then
                                Dim manual_xml As String = basic_xml.Attributes("manual").Value
                                ' The manual attribute is a file name relative to the Basic
                                ' folder, and it is kept only if that file exists; otherwise the
                                ' manual button is hidden further down.
                                If manual_xml <> "" AndAlso IO.File.Exists(Application.StartupPath & "\Basic\" & manual_xml) Then
                                    manual = Application.StartupPath & "\Basic\" & manual_xml
                                End If
                            End If
                        End If
                        For Each xmNode In basic_xml.ChildNodes
                            If xmNode.Name.ToUpper(Globalization.CultureInfo.InvariantCulture) = "STYLES" Then
                                ' Every child of STYLES becomes a named style whose name is
                                ' upper-cased and whose value is the child's inner XML; the child
                                ' named STYLEDEF becomes the fallback style for functions whose
                                ' help has no style attribute.
                                For Each xmSNode In xmNode.ChildNodes
                                    Dim styles As New Scale.HtmlStyle
                                    styles.Name = xmSNode.Name.ToUpper(Globalization.CultureInfo.InvariantCulture)
                                    styles.Value = xmSNode.InnerXml
                                    arrStyles.Add(styles)
                                    If styles.Name.ToUpper(Globalization.CultureInfo.InvariantCulture) = "STYLEDEF" Then
                                        style_def = styles
                                    End If
                                Next
                            ElseIf xmNode.Name.ToUpper(Globalization.CultureInfo.InvariantCulture) = "XSL" Then
                                ' XSL children are gathered the same way, and the list ends up in
                                ' lstBasic.Tag only when it is not empty.
                                For Each xmSNode In xmNode.ChildNodes
                                    Dim style As New Basic.XSLSTYLE
                                    style.Name = xmSNode.Name.ToUpper(Globalization.CultureInfo.InvariantCulture)
                                    style.Value = xmSNode.InnerXml
                                    arrXSL.Add(style)
                                Next
                            ElseIf xmNode.Name.ToUpper(Globalization.CultureInfo.InvariantCulture) = "FUNCTION" Then
                                ' Each FUNCTION resets these fields, so a child element it lacks
                                ' leaves that field empty and leaves the cursor at -1.
                                Dim bhIN As String = ""
                                Dim bhINSERT As String = ""
                                Dim bhCURSOR As Integer = -1
                                Dim bhIN_DATA As String = ""
                                Dim bhIN_DATA_PM As String = ""
                                Dim bhHELP As String = ""
                                Dim bhSTYLE As String = ""
                                For Each xmTNode As Xml.XmlNode In xmNode.ChildNodes
                                    If xmTNode.Name.ToUpper(Globalization.CultureInfo.InvariantCulture) = "NAME" Then
                                        bhIN = xmTNode.InnerText
                                    ElseIf xmTNode.Name.ToUpper(Globalization.CultureInfo.InvariantCulture) = "INSERT" Then
                                        bhINSERT = xmTNode.InnerText
                                        If xmTNode.Attributes.Count > 0 Then
                                            ' Integer.TryParse writes 0 when it fails, so a
                                            ' non-numeric cursor value is reset to -1; a missing
                                            ' or empty attribute also stays -1.
                                            If xmTNode.Attributes("cursor") IsNot Nothing AndAlso xmTNode.Attributes("cursor").Value <> "" AndAlso (Not Integer.TryParse(xmTNode.Attributes("cursor").Value, bhCURSOR)) Then
                                                bhCURSOR = -1
                                            End If
                                        End If
                                    ElseIf xmTNode.Name.ToUpper(Globalization.CultureInfo.InvariantCulture) = "INSERTDATA" Then
                                        bhIN_DATA = xmTNode.InnerText
                                    ElseIf xmTNode.Name.ToUpper(Globalization.CultureInfo.InvariantCulture) = "INSERTDATAPARAM" Then
                                        bhIN_DATA_PM = xmTNode.InnerText
                                    ElseIf xmTNode.Name.ToUpper(Globalization.CultureInfo.InvariantCulture) = "HELP" Then
                                        ' InnerXml is used instead of InnerText so that the HTML
                                        ' markup in the help is kept for display.
                                        bhHELP = xmTNode.InnerXml
                                        If xmTNode.Attributes.Count > 0 Then
                                            If xmTNode.Attributes("style") IsNot Nothing AndAlso xmTNode.Attributes("style").Value <> "" Then
                                                bhSTYLE = xmTNode.Attributes("style").Value
                                            End If
                                        End If
                                    End If
                                Next
                                ' Tags are removed before the help is searched, so text that
                                ' appears only inside markup such as an attribute value does not
                                ' count as a match.
                                If search_text = "" OrElse InStr(bhIN.ToLower, search_text.ToLower) > 0 OrElse _
                                            InStr(RemoveHtmlTags(bhHELP).ToLower, search_text.ToLower) > 0 Then
                                    Dim bh As New Basic.BASICHELP
                                    bh.Name = bhIN
                                    bh.Insert = bhINSERT
                                    bh.InsertIndex = bhCURSOR
                                    bh.InsertData = bhIN_DATA
                                    bh.InsertDataParam = bhIN_DATA_PM
                                    ' An explicit style attribute takes precedence over STYLEDEF;
                                    ' a name that matches no collected style leaves bh.Style
                                    ' unset.
                                    If bhSTYLE = "" AndAlso style_def IsNot Nothing Then bhSTYLE = style_def.Name
                                    If bhSTYLE <> "" Then
                                        For Each style As Scale.HtmlStyle In arrStyles
                                            If style.Name = bhSTYLE Then
                                                bh.Style = style.Value
                                                Exit For
                                            End If
                                        Next
                                    End If
                                    Dim indexHTML As Integer = 0
                                    Dim sHTML As String = ""
                                    Dim sTextHtml As String = bhHELP
                                    ' Highlighting example: help "<b>Tare</b> sets tare" with
                                    ' search "tare" finds index 3; the next "<" is at 7 and the
                                    ' next ">" is at 10, so the match is outside a tag and is
                                    ' wrapped. The remainder "</b> sets tare" matches at 10 with
                                    ' no "<" or ">" after it, so it is wrapped too, and the
                                    ' remainder becomes empty, which ends the loop.
                                    If search_text <> "" Then
                                        Do
                                            indexHTML = sTextHtml.ToLower.IndexOf(search_text.ToLower)
                                            If indexHTML >= 0 Then
                                                Dim tagOpen As Integer = sTextHtml.IndexOf("<", indexHTML)
                                                Dim tagClose As Integer = sTextHtml.IndexOf(">", indexHTML)
                                                ' The match counts as inside a tag when a ">"
                                                ' follows it before any "<", as in an attribute
                                                ' value; in that case the text is copied unchanged
                                                ' so the markup is not broken.
                                                If tagClose < 0 OrElse (tagOpen >= 0 AndAlso tagClose > tagOpen) Then
                                                    'La palabra que se busca no esta dentro de un par <...>
                                                    sHTML &= sTextHtml.Substring(0, indexHTML) & _
                                                             "<span style=""background-color:lime"">" & _
                                                             sTextHtml.Substring(indexHTML, search_text.Length) & _
                                                             "</span>"
                                                    ' The rest of the text is cut off after the match,
                                                    ' so the next search starts past it and the loop
                                                    ' always moves forward.
                                                    If sTextHtml.Length > indexHTML + search_text.Length Then
                                                        sTextHtml = sTextHtml.Substring(indexHTML + search_text.Length)
                                                    Else
                                                        sTextHtml = ""
                                                    End If
                                                Else
                                                    'La palabra que se busca esta dentro de un par <...>, no se formatea
                                                    sHTML &= sTextHtml.Substring(0, indexHTML + search_text.Length)
                                                    If sTextHtml.Length > indexHTML + search_text.Length Then
                                                        sTextHtml = sTextHtml.Substring(indexHTML + search_text.Length)
                                                    Else
                                                        sTextHtml = ""
                                                    End If
                                                End If
                                            Else
                                                ' Once no match is left, the remaining tail is
                                                ' appended and indexHTML goes negative, which ends
                                                ' the loop.
                                                sHTML &= sTextHtml
                                            End If
                                        Loop While indexHTML >= 0 AndAlso sTextHtml.Length > 0
                                        sTextHtml = sHTML
                                    End If
                                    bh.Help = sTextHtml
                                    arrBasic.Add(bh)
                                End If
                            End If
                        Next
                        ' Only the first BASIC element is read.
                        Exit For
                    End If
                Next
                ' Functions are sorted with BASICHELP's default comparison before being listed,
                ' while tokens keep the order they have in the file.
                arrBasic.Sort()
                For Each bh As Basic.BASICHELP In arrBasic
                    ' Entries without a NAME pass the filter but are not listed, so their Insert
                    ' data cannot be reached from the list.
                    If bh.Name <> "" Then
                        lstBasic.Items.Add(bh.Name).Tag = bh
                    End If
                Next
                ' When the file has no XSL section, lstBasic.Tag is not reassigned and keeps
                ' whatever it held before.
                If arrXSL.Count > 0 Then lstBasic.Tag = arrXSL
                lstBasic.EndUpdate()
                lstBasic.Refresh()
                If manual <> "" Then
                    btnBasicManual.Visible = True
                    btnBasicManual.Tag = manual
                Else
                    btnBasicManual.Visible = False
                End If
            Catch ex As Exception
                lstBasic.EndUpdate()
                ' mTabVisible(6) is also cleared when the file does not exist.
                mTabVisible(6) = False
            End Try
        Else
            mTabVisible(6) = False
        End If
    End Sub

    ''' <summary>
    ''' Same flow as LoadBasic for the token help: it reads the TOKENS root and TOKEN elements into
    ''' TOKENHELP objects, chooses a versioned Tokens file when the scale reports a newer one, and
    ''' applies the same search filter and highlighting. Unlike LoadBasic, it does not sort the
    ''' tokens and does not touch the manual button.
    ''' </summary>
    Private Sub LoadTokens(Optional ByVal search_text As String = "")
        Dim file_path As String = Application.StartupPath & "\Tokens\Tokens.xml"
        Dim sc As Scale = mEditingPrintVector.Scale
        If Not (sc Is Nothing) Then
            Dim tokens As Integer = sc.TokensVersion()
            ' For example, a TokensVersion of 2 above the default selects Tokens\Tokens2.xml when
            ' that file exists.
            If tokens > Token.TOKENS_DEFAULT_VERSION Then
                Dim tokens_file As String = Application.StartupPath & "\" & String.Format("Tokens\Tokens{0}.xml", tokens)
                If IO.File.Exists(tokens_file) Then file_path = tokens_file
            End If
        End If
        ' A missing or unreadable file clears mTabVisible(7) and leaves lstTokens as it was.
        If IO.File.Exists(file_path) Then
            Dim xml_doc As New Xml.XmlDocument
            lstTokens.BeginUpdate()
            Try
                xml_doc.Load(file_path)
                lstTokens.Items.Clear()
                Dim arr As New List(Of Token.TOKENHELP)
                Dim arrStyles As New List(Of Scale.HtmlStyle)
                Dim style_def As Scale.HtmlStyle = Nothing
                Dim arrXSL As New List(Of Token.XSLSTYLE)
                Dim node As Xml.XmlNode
                Dim xmNode As Xml.XmlNode
                Dim xmSNode As Xml.XmlNode
                For Each node In xml_doc.ChildNodes
                    If node.Name.ToUpper(Globalization.CultureInfo.InvariantCulture) = "TOKENS" Then
                        If node.Attributes.Count > 0 Then
                            If node.Attributes("manual") IsNot Nothing Then
                                Dim manual_xml As String = node.Attributes("manual").Value
                                ' The manual attribute is checked here, but no token manual is
                                ' recorded and btnBasicManual is not changed.
                                If manual_xml <> "" AndAlso IO.File.Exists(Application.StartupPath & "\Tokens\" & manual_xml) Then
                                End If
                            End If
                        End If
                        For Each xmNode In node.ChildNodes
                            If xmNode.Name.ToUpper(Globalization.CultureInfo.InvariantCulture) = "STYLES" Then
                                For Each xmSNode In xmNode.ChildNodes
                                    Dim styles As New Scale.HtmlStyle
                                    styles.Name = xmSNode.Name.ToUpper(Globalization.CultureInfo.InvariantCulture)
                                    styles.Value = xmSNode.InnerXml
                                    arrStyles.Add(styles)
                                    If styles.Name.ToUpper(Globalization.CultureInfo.InvariantCulture) = "STYLEDEF" Then
                                        style_def = styles
                                    End If
                                Next
                            ElseIf xmNode.Name.ToUpper(Globalization.CultureInfo.InvariantCulture) = "XSL" Then
                                For Each xmSNode In xmNode.ChildNodes
                                    Dim style As New Token.XSLSTYLE
                                    style.Name = xmSNode.Name.ToUpper(Globalization.CultureInfo.InvariantCulture)
                                    style.Value = xmSNode.InnerXml
                                    arrXSL.Add(style)
                                Next
                            ElseIf xmNode.Name.ToUpper(Globalization.CultureInfo.InvariantCulture) = "TOKEN" Then
                                Dim thIN As String = ""
                                Dim thINSERT As String = ""
                                ' -1 stays the cursor value unless the cursor attribute parses as
                                ' an integer.
                                Dim thCURSOR As Integer = -1
                                Dim thIN_DATA As String = ""
                                Dim thHELP As String = ""
                                Dim thSTYLE As String = ""
                                For Each xmTNode As Xml.XmlNode In xmNode.ChildNodes
                                    If xmTNode.Name.ToUpper(Globalization.CultureInfo.InvariantCulture) = "NAME" Then
                                        thIN = xmTNode.InnerText
                                    ElseIf xmTNode.Name.ToUpper(Globalization.CultureInfo.InvariantCulture) = "INSERT" Then
                                        thINSERT = xmTNode.InnerText
                                        If xmTNode.Attributes.Count > 0 Then
                                            ' Resets the 0 that a failed TryParse leaves behind,
                                            ' so an unparsable cursor looks the same as a missing
                                            ' one.
                                            If xmTNode.Attributes("cursor") IsNot Nothing AndAlso xmTNode.Attributes("cursor").Value <> "" AndAlso (Not Integer.TryParse(xmTNode.Attributes("cursor").Value, thCURSOR)) Then
                                                thCURSOR = -1
                                            End If
                                        End If
                                    ElseIf xmTNode.Name.ToUpper(Globalization.CultureInfo.InvariantCulture) = "HELP" Then
                                        thHELP = xmTNode.InnerXml
                                        If xmTNode.Attributes.Count > 0 Then
                                            If xmTNode.Attributes("style") IsNot Nothing AndAlso xmTNode.Attributes("style").Value <> "" Then
                                                thSTYLE = xmTNode.Attributes("style").Value
                                            End If
                                        End If
                                    End If
                                Next
                                ' Same filter as for functions: the search text must appear in the
                                ' name or in the help with tags removed, compared in lower case.
                                If search_text = "" OrElse InStr(thIN.ToLower, search_text.ToLower) > 0 OrElse _
                                            InStr(RemoveHtmlTags(thHELP).ToLower, search_text.ToLower) > 0 Then
                                    Dim th As New Token.TOKENHELP
                                    th.Name = thIN
                                    th.Insert = thINSERT
                                    th.InsertIndex = thCURSOR
                                    th.InsertData = thIN_DATA
                                    ' STYLEDEF is the fallback when a token's HELP has no style
                                    ' attribute.
                                    If thSTYLE = "" AndAlso style_def IsNot Nothing Then thSTYLE = style_def.Name
                                    If thSTYLE <> "" Then
                                        For Each style As Scale.HtmlStyle In arrStyles
                                            If style.Name = thSTYLE Then
                                                th.Style = style.Value
                                                Exit For
                                            End If
                                        Next
                                    End If
                                    Dim indexHTML As Integer = 0
                                    Dim sHTML As String = ""
                                    Dim sTextHtml As String = thHELP
                                    If search_text <> "" Then
                                        Do
                                            indexHTML = sTextHtml.ToLower.IndexOf(search_text.ToLower)
                                            If indexHTML >= 0 Then
                                                Dim tagOpen As Integer = sTextHtml.IndexOf("<", indexHTML)
                                                Dim tagClose As Integer = sTextHtml.IndexOf(">", indexHTML)
                                                ' A match is left unhighlighted when the next ">"
                                                ' comes before the next "<", meaning the match sits
                                                ' inside markup.
                                                If tagClose < 0 OrElse (tagOpen >= 0 AndAlso tagClose > tagOpen) Then
                                                    'La palabra que se busca no esta dentro de un par <...>
                                                    sHTML &= sTextHtml.Substring(0, indexHTML) & _
                                                             "<span style=""background-color:lime"">" & _
                                                             sTextHtml.Substring(indexHTML, search_text.Length) & _
                                                             "</span>"
                                                    If sTextHtml.Length > indexHTML + search_text.Length Then
                                                        sTextHtml = sTextHtml.Substring(indexHTML + search_text.Length)
                                                    Else
                                                        sTextHtml = ""
                                                    End If
                                                Else
                                                    'La palabra que se busca esta dentro de un par <...>, no se formatea
                                                    sHTML &= sTextHtml.Substring(0, indexHTML + search_text.Length)
                                                    If sTextHtml.Length > indexHTML + search_text.Length Then
                                                        sTextHtml = sTextHtml.Substring(indexHTML + search_text.Length)
                                                    Else
                                                        sTextHtml = ""
                                                    End If
                                                End If
                                            Else
                                                sHTML &= sTextHtml
                                            End If
                                        Loop While indexHTML >= 0 AndAlso sTextHtml.Length > 0
                                        sTextHtml = sHTML
                                    End If
                                    th.Help = sTextHtml
                                    arr.Add(th)
                                End If
                            End If
                        Next
                        ' Only the first TOKENS element is read.
                        Exit For
                    End If
                Next
                For Each th As Token.TOKENHELP In arr
                    If th.Name <> "" Then
                        lstTokens.Items.Add(th.Name).Tag = th
                    End If
                Next
                ' The XSL list replaces lstTokens.Tag only when the file supplies at least one XSL
                ' entry.
                If arrXSL.Count > 0 Then lstTokens.Tag = arrXSL
                lstTokens.EndUpdate()
                lstTokens.Refresh()
            Catch ex As Exception
                lstTokens.EndUpdate()
                mTabVisible(7) = False
            End Try
        Else
            mTabVisible(7) = False
        End If
    End Sub

    ''' <summary>
    ''' Shows the Tag of the first selected variable as text in txtExample; nothing changes when the
    ''' selection becomes empty.
    ''' </summary>
    Private Sub lstVarData_SelectedIndexChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles lstVarData.SelectedIndexChanged
        If lstVarData.SelectedItems.Count > 0 Then
            txtExample.Text = lstVarData.SelectedItems(0).Tag.ToString
        End If
    End Sub

    ''' <summary>
    ''' Clears the example box and reloads the variable list with the search box text as the filter.
    ''' </summary>
    Private Sub btnFind_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)
        txtExample.Text = ""
        LoadVariableData(txtSearch.Text)
    End Sub

    ''' <summary>
    ''' Replaces the current selection in the visible editor with txt. In SciEditor an empty txt
    ''' pastes from the clipboard and the colour is not used; in RTFData the text is inserted in
    ''' txt_color, and the insertion colour is then set back to COLOR_TEXT so that later typing is
    ''' not coloured.
    ''' </summary>
    Private Sub InsertToRtf(ByVal txt_color As Color, ByVal txt As String)
        If SciEditor.Visible Then
            SciEditor.Focus()
            If txt = "" Then
                SciEditor.Clipboard.Paste()
            Else
                ' The selection is cleared first so that setting Selection.Text inserts at the
                ' caret instead of depending on what was selected.
                If SciEditor.Selection.Length > 0 Then SciEditor.Selection.Text = ""
                SciEditor.Selection.Text = txt
            End If
        Else
            RTFData.Focus()
            If RTFData.SelectionLength > 0 Then RTFData.SelectedText = ""
            ' The caret is collapsed to a zero-length selection so that SelectionColor affects
            ' only the text inserted next.
            RTFData.Select(RTFData.SelectionStart, 0)
            RTFData.SelectionColor = txt_color
            RTFData.SelectedText = txt
            RTFData.SelectionColor = COLOR_TEXT
        End If
    End Sub

    ''' <summary>
    ''' Inserts a reference to the selected variable, whose list text must parse as an integer. When
    ''' a Basic vector is being edited, the first entry in lstBasic with non-empty InsertData is
    ''' used as a format string with the ID as {0}; otherwise the generic macro form is inserted.
    ''' </summary>
    Private Sub btnInsert_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnInsert.Click
        If lstVarData.SelectedItems.Count > 0 Then
            Dim sID As String = lstVarData.SelectedItems(0).Text
            Dim nID As Integer
            If Integer.TryParse(sID, nID) Then
                Dim done As Boolean = False
                ' This reads the BASICHELP tags that LoadBasic put in lstBasic, so a search filter
                ' that removed every entry with InsertData leads to the macro form below.
                If TypeOf mEditingPrintVector Is Basic AndAlso lstBasic.Items.Count > 0 Then
                    For Each item As ListViewItem In lstBasic.Items
                        Dim scale_function As Basic.BASICHELP = CType(item.Tag, Basic.BASICHELP)
                        If scale_function.InsertData <> "" Then
                            ' For example, InsertData "Get({0})" with ID "12" gives "Get(12)".
                            Dim insert_text As String = String.Format(scale_function.InsertData, sID)
                            Dim sStart As Integer = RTFData.SelectionStart
                            InsertToRtf(Color.Black, insert_text)
                            ' The caret is moved to just after the inserted text, measured from
                            ' where the selection started before the insertion.
                            RTFData.SelectionStart = sStart + insert_text.Length
                            done = True
                            Exit For
                        End If
                    Next
                End If
                If Not done Then
                    ' For example, ID 12 gives "@[12]", shown in COLOR_MACRO in RTFData.
                    InsertToRtf(COLOR_MACRO, "@[" & sID & "]")
                End If
            End If
        End If
    End Sub

    Private Sub btnFindPar_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)
    End Sub

    ''' <summary>
    ''' Shows the Tag text of the selected parameterised variable in the parameter help view. Plain
    ''' text is turned into HTML first, and matches are highlighted only when the filter box is
    ''' checked and the search text is not empty.
    ''' </summary>
    Private Sub ShowDataParamHelp()
        If lstVarDataParam.SelectedItems.Count > 0 Then
            Dim sHelp As String = lstVarDataParam.SelectedItems(0).Tag.ToString()
            ' Help that does not start with "<html" is treated as plain text, and each non-empty
            ' line is followed by "<br />"; because empty entries are removed, blank lines and
            ' CR/LF pairs do not produce extra breaks.
            If sHelp.ToLower.StartsWith("<html") = False Then
                Dim arr() As String = sHelp.Split(New Char() {vbCr.Chars(0), vbLf.Chars(0)}, StringSplitOptions.RemoveEmptyEntries)
                Dim sNewHelp As String = "<html><body bgcolor=""#FFFFE1"">"
                For i As Integer = 0 To arr.Length - 1
                    sNewHelp &= arr(i) & "<br />"
                Next
                sHelp = sNewHelp & "</body></html>"
            End If
            ' The highlighting runs on the full HTML, including the wrapper added above, so the
            ' inside-a-tag test keeps matches in the body tag and its attributes untouched.
            If chkFilterDataPar.Checked AndAlso txtSearchPar.Text <> "" Then
                Dim find_text As String = txtSearchPar.Text
                Dim indexHTML As Integer = 0
                Dim sHTML As String = ""
                Dim sTextHtml As String = sHelp
                Do
                    ' Each search runs on the part not yet processed, and that part shrinks by one
                    ' match each time, so the loop ends.
                    indexHTML = sTextHtml.ToLower.IndexOf(find_text.ToLower)
                    If indexHTML >= 0 Then
                        Dim tagOpen As Integer = sTextHtml.IndexOf("<", indexHTML)
                        Dim tagClose As Integer = sTextHtml.IndexOf(">", indexHTML)
                        ' Same rule as in the loaders: when a ">" follows the match before any
                        ' "<", the match is inside a tag and is copied verbatim.
                        If tagClose < 0 OrElse (tagOpen >= 0 AndAlso tagClose > tagOpen) Then
                            'La palabra que se busca no esta dentro de un par <...>
                            sHTML &= sTextHtml.Substring(0, indexHTML) & _
                                        "<span style=""background-color:lime"">" & _
                                        sTextHtml.Substring(indexHTML, find_text.Length) & _
                                        "</span>"
                            If sTextHtml.Length > indexHTML + find_text.Length Then
                                sTextHtml = sTextHtml.Substring(indexHTML + find_text.Length)
                            Else
                                sTextHtml = ""
                            End If
                        Else
                            'La palabra que se busca esta dentro de un par <...>, no se formatea
                            sHTML &= sTextHtml.Substring(0, indexHTML + find_text.Length)
                            If sTextHtml.Length > indexHTML + find_text.Length Then
                                sTextHtml = sTextHtml.Substring(indexHTML + find_text.Length)
                            Else
                                sTextHtml = ""
                            End If
                        End If
                    Else
                        sHTML &= sTextHtml
                    End If
                Loop While indexHTML >= 0 AndAlso sTextHtml.Length > 0
                sHelp = sHTML
            End If
            ' Passes the finished HTML, highlighted or not, to SetParameterHelp for display.
            SetParameterHelp(sHelp)
        End If
    End Sub

    Private Sub lstVarDataParam_SelectedIndexChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles lstVarDataParam.SelectedIndexChanged
        ShowDataParamHelp()
    End Sub

    ''' <summary>
    ''' Discards every typed character, so the parameter help box stays read-only to the keyboard.
    ''' </summary>
    Private Sub txtParameterHelp_KeyPress(ByVal sender As System.Object, ByVal e As System.Windows.Forms.KeyPressEventArgs)
        e.Handled = True
    End Sub

    ''' <summary>
    ''' Discards every typed character in txtExample, which only displays the selected variable's
    ''' Tag text.
    ''' </summary>
    Private Sub txtExample_KeyPress(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyPressEventArgs)
        e.Handled = True
    End Sub

    ''' <summary>
    ''' Inserts a reference to the selected parameterised variable with param as its argument; the
    ''' ID and param must both parse as integers, or nothing is inserted. With a Basic vector, the
    ''' first lstBasic entry with non-empty InsertDataParam is formatted with {0} as the ID and {1}
    ''' as param; otherwise the macro form is inserted.
    ''' </summary>
    Private Sub InsertMacroParam(ByVal param As String)
        If lstVarDataParam.SelectedItems.Count > 0 Then
            Dim sID As String = lstVarDataParam.SelectedItems(0).Text
            Dim nID As Integer
            Dim nParam As Integer
            If Integer.TryParse(sID, nID) AndAlso Integer.TryParse(param, nParam) Then
                Dim done As Boolean = False
                If TypeOf mEditingPrintVector Is Basic AndAlso lstBasic.Items.Count > 0 Then
                    For Each item As ListViewItem In lstBasic.Items
                        Dim scale_function As Basic.BASICHELP = CType(item.Tag, Basic.BASICHELP)
                        If scale_function.InsertDataParam <> "" Then
                            ' For example, InsertDataParam "Get({0},{1})" with ID 12 and param 5
                            ' gives "Get(12,5)".
                            Dim insert_text As String = String.Format(scale_function.InsertDataParam, sID, param)
                            Dim sStart As Integer = RTFData.SelectionStart
                            InsertToRtf(Color.Black, insert_text)
                            ' The caret is placed right after the inserted text.
                            RTFData.SelectionStart = sStart + insert_text.Length
                            done = True
                            Exit For
                        End If
                    Next
                End If
                If Not done Then
                    ' For example, ID 12 and param 5 give "@[12;5]", shown in COLOR_MACRO_PARAM in
                    ' RTFData.
                    InsertToRtf(COLOR_MACRO_PARAM, "@[" & sID & ";" & param & "]")
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Takes the parameter from txtParameter, or asks for it when that box is empty. InputBox
    ''' returns an empty string on cancel, which skips the insertion, and a non-numeric entry is
    ''' rejected later by InsertMacroParam.
    ''' </summary>
    Private Sub btnInsertPar_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnInsertPar.Click
        If lstVarDataParam.SelectedItems.Count > 0 Then
            Dim param As String = txtParameter.Text
            If txtParameter.Text = "" Then
                Dim txt As String = FMain.Dictionary.GetText("TXT_PARAMETER", DTXT_PARAMETER)
                Dim tit As String = Dallaza.Product.ProductName
                param = InputBox(txt, tit)
            End If
            If param <> "" Then
                InsertMacroParam(param)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Allows only digits and Backspace, and at most three digits, so a typed parameter lies
    ''' between 0 and 999.
    ''' </summary>
    Private Sub txtParameter_KeyPress(ByVal sender As System.Object, ByVal e As System.Windows.Forms.KeyPressEventArgs)
        If Not IsNumeric(e.KeyChar) AndAlso Not e.KeyChar = ChrW(Keys.Back) Then e.Handled = True
        ' Length + 1 is the length after the key is accepted, so a fourth digit is blocked; text
        ' pasted in is not limited by this check.
        If IsNumeric(e.KeyChar) AndAlso txtParameter.Text.Length + 1 > 3 Then e.Handled = True
    End Sub

    ''' <summary>
    ''' Inserts the selected character. When its list index is below 32 and MacrosManaged() returns
    ''' True, it is inserted as a macro code in COLOR_CAR_LT_32; for example, index 9 becomes
    ''' "@[9]". Otherwise the item's own text is inserted in COLOR_TEXT.
    ''' </summary>
    Private Sub btnInsertAscii_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnInsertAscii.Click
        If lstAscii.SelectedItems.Count > 0 Then
            Dim sAscii As String = lstAscii.SelectedItems(0).Text
            Dim ins_color As Color = COLOR_TEXT
            ' The list index serves as the character code here, so this relies on lstAscii listing
            ' characters in code order.
            If lstAscii.SelectedItems(0).Index < 32 AndAlso MacrosManaged() Then
                sAscii = "@[" & lstAscii.SelectedItems(0).Index.ToString & "]"
                ins_color = COLOR_CAR_LT_32
            End If
            InsertToRtf(ins_color, sAscii)
        End If
    End Sub

#End Region

End Class
