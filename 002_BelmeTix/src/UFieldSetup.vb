' Shows and edits one setup element as a single row: a description label, then a text box, a combo
' box of allowed values, or one of two logo editors, chosen by the element's kind. Assigning
' Element lays the row out, picks the editor and shifts or widens the controls to fit the category
' width and the label text through CheckControlWidth. Edits in any editor are written back into
' the element's Value and reported to the parent FSetup through setup_changed. SetOiml locks
' editing and blocks selection, while SelectionEnabled plus clicks on the label or the marker
' toggle IsSelected and raise SelectionChanged.
Imports Dallaza
Imports Dallaza.Product
Imports System.IO

Public Class UFieldSetup
    Implements IComparable
    ''' <summary>
    ''' Marker and background colours are Shared, so changing one affects every row in the program,
    ''' not only this instance.
    ''' </summary>
    Public Shared NOT_FOUND_PARAM_COLOR As Color = Color.Red
    Public Shared NOT_FOUND_PARAM_VALUE_COLOR As Color = Color.Orange
    Public Shared CHANGED_VALUE_INTERVAL_COLOR As Color = Color.Lime
    Public Shared SELECTED_COLOR As Color = Color.GreenYellow
    Public Shared FOUND_TEXT_COLOR As Color = Color.DeepSkyBlue
    Public Shared NOT_SELECTED_COLOR As Color = Color.Gray
    Public Event SelectionChanged(ByVal Sender As Object, ByVal selected As Boolean)

    Private m_Element As SetupElement
    Private formfather As FSetup
    Private m_CodePage As Integer
    Private m_Focused As Boolean
    Private mLanguage As String

    ''' <summary>
    ''' Set on the first Element assignment so that the space removed for a missing short name or
    ''' disabled step index is removed only once, even if Element is assigned again.
    ''' </summary>
    Private m_Set As Boolean = False
    ''' <summary>
    ''' -1 means the editor's starting left edge has not been recorded yet. After the first Element
    ''' assignment it holds that edge, and CheckControlWidth treats it as the floor when shrinking.
    ''' </summary>
    Private m_OrigLeft As Integer = -1
    Private m_EnumerationEnabled As Boolean
    Private m_SmallerThanDefaultAllowed As Boolean
    ''' <summary>
    ''' While True, IsSelected ignores writes, label clicks cannot toggle selection, and the Element
    ''' setter leaves the editors' Enabled state to SetOiml.
    ''' </summary>
    Private m_OimlState As Boolean = False
    Private m_SelectionEnabled As Boolean = False
    Private m_TabPage As TabPage

    ''' <summary>
    ''' Fallback title for the info box when the dictionary has no TXT_ELEMINFO entry.
    ''' </summary>
    Private DTXT_ELEMINFO As String = "Info setup element"

    Public Sub New()

        ' This call is required by the Windows Form Designer.
        InitializeComponent()

    End Sub

    ''' <summary>
    ''' The code page and enumeration flag must be stored before Element is assigned, because the
    ''' Element setter reads both for text conversion and for the first-time layout.
    ''' </summary>
    Public Sub New(ByVal NewElement As SetupElement, ByVal codepage As Integer, ByVal lang As String, ByVal enum_enabled As Boolean)
        MyClass.New()
        m_CodePage = codepage
        m_EnumerationEnabled = enum_enabled
        Element = NewElement
        mLanguage = lang
        ULogo1.Language = lang
        UgLogo1.Language = lang
        ' The help button stays visible only when there is something to show: info text, HTML
        ' help, or supervisor details.
        If m_Element.Info <> "" OrElse m_Element.Html <> "" OrElse Mode = ModeFunction.Supervisor Then
            ToolTip1.SetToolTip(Me.cmdHelp, "Help")
        Else
            cmdHelp.Visible = False
        End If
    End Sub

    Public Property EnumerationEnabled() As Boolean
        Get
            Return m_EnumerationEnabled
        End Get
        Set(ByVal value As Boolean)
            m_EnumerationEnabled = value
        End Set
    End Property
    ''' <summary>
    ''' The getter returns the label text including the appended parenthesis, so writing "3" and
    ''' reading back gives "3)".
    ''' </summary>
    Public Property EnumerationIndex() As String
        Get
            Return Me.lblStepIndex.Text
        End Get
        Set(ByVal value As String)
            Me.lblStepIndex.Text = value + ")"
        End Set
    End Property

    Public Property SmallerThanDefaultAllowed() As Boolean
        Get
            Return m_SmallerThanDefaultAllowed
        End Get
        Set(ByVal value As Boolean)
            m_SmallerThanDefaultAllowed = value
        End Set
    End Property

    Public Property Element() As SetupElement
        Get
            Return m_Element
        End Get
        Set(ByVal NewElement As SetupElement)
            ' The element's own SmallerThanDefaultAllowed overwrites any value set earlier through
            ' the property.
            m_Element = NewElement
            m_SmallerThanDefaultAllowed = m_Element.SmallerThanDefaultAllowed
            Label1.Text = m_Element.Description
            lblShortName.Text = m_Element.ShortName
            ' First-time layout. Without a short name, the gap between the short name label and
            ' the help button is removed. Without enumeration, every control moves left by the
            ' step index width; for example, Label1.Left 30 and lblStepIndex.Left 5 shift all
            ' controls and the row width by 25.
            If Not m_Set Then
                m_Set = True
                If m_Element.ShortName = "" Then
                    Dim decrement As Integer = cmdHelp.Location.X - lblShortName.Location.X
                    cmdHelp.Left -= decrement
                    lblNotFound.Left -= decrement
                    Me.Width -= decrement
                End If
                If Not m_EnumerationEnabled Then
                    Dim decrement As Integer = Label1.Left - lblStepIndex.Left
                    Label1.Left -= decrement
                    TextBox1.Left -= decrement
                    ComboBox1.Left -= decrement
                    ULogo1.Left -= decrement
                    UgLogo1.Left -= decrement
                    lblShortName.Left -= decrement
                    cmdHelp.Left -= decrement
                    lblNotFound.Left -= decrement
                    Me.Width -= decrement
                    lblStepIndex.Visible = False
                Else
                    lblStepIndex.Visible = True
                End If
            End If

            ' The editor is chosen in this order: text logo, graphic logo, plain text box when the
            ' element has no value list, otherwise combo box. CheckControlWidth uses the same
            ' order, so the two must stay in step.
            If m_Element.IsTLogo Then
                TextBox1.Visible = False
                ComboBox1.Visible = False
                UgLogo1.Visible = False
                ULogo1.Visible = True
                ' Only the first assignment stretches the row to the category width. For example,
                ' Width 300 and CatWidth 350 push the logo, help button and markers 50 to the
                ' right and make the row 350 wide.
                If m_OrigLeft < 0 Then
                    If Me.Width < m_Element.CatWidth Then
                        Dim inc As Integer = m_Element.CatWidth - Me.Width
                        ULogo1.Left += inc
                        cmdHelp.Left += inc
                        lblNotFound.Left += inc
                        If m_Element.ShortName <> "" Then
                            lblShortName.Left += inc
                        End If

                        Me.Width += inc
                    End If
                    m_OrigLeft = ULogo1.Left
                End If
                CheckControlWidth(True, m_Element.BiggerThanDefaultAllowed, m_Element.TextWidth)
                ULogo1.LoadLogo(m_Element.Value)
            ElseIf m_Element.IsGLogo Then
                TextBox1.Visible = False
                ComboBox1.Visible = False
                UgLogo1.Visible = True
                ULogo1.Visible = False
                If m_OrigLeft < 0 Then
                    If Me.Width < m_Element.CatWidth Then
                        Dim inc As Integer = m_Element.CatWidth - Me.Width
                        UgLogo1.Left += inc
                        cmdHelp.Left += inc
                        lblNotFound.Left += inc
                        If m_Element.ShortName <> "" Then
                            lblShortName.Left += inc
                        End If

                        Me.Width += inc
                    End If
                    m_OrigLeft = UgLogo1.Left
                End If
                CheckControlWidth(True, m_Element.BiggerThanDefaultAllowed, m_Element.TextWidth)
                UgLogo1.LoadLogo(m_Element.Value)
                ' The graphic logo sets the row height, with 2 pixels to spare.
                Me.Height = UgLogo1.Height + 2
            ElseIf m_Element.Values.Count = 0 Then
                TextBox1.Visible = True
                ComboBox1.Visible = False
                UgLogo1.Visible = False
                ULogo1.Visible = False
                ' The length limit applies only to CHAR elements with a positive Dimension. Other
                ' types accept any length here and rely on the element's Value setter.
                If m_Element.Type.ToUpper(System.Globalization.CultureInfo.InvariantCulture) = "CHAR" AndAlso m_Element.Dimension > 0 Then
                    TextBox1.MaxLength = m_Element.Dimension
                End If
                ' The stored value is in the device code page, so it is converted to Unicode for
                ' display. TextChanged converts it back.
                TextBox1.Text = CText.CodePageToUnicode(m_Element.Value, m_CodePage)
                If Not m_OimlState Then TextBox1.Enabled = m_Element.CanWrite
                ' A non-negative element Width replaces the default box width, and the help
                ' button, marker and short name follow by the difference. For example, Width 120
                ' against a box of 80 moves them 40 right. A smaller Width gives a negative shift.
                If m_Element.Width >= 0 Then
                    Dim incwidth As Integer = m_Element.Width - TextBox1.Width
                    TextBox1.Width = m_Element.Width
                    cmdHelp.Left += incwidth
                    lblNotFound.Left += incwidth
                    If m_Element.ShortName <> "" Then
                        lblShortName.Left += incwidth
                    End If
                    Me.Width += incwidth
                End If
                If m_OrigLeft < 0 Then
                    If Me.Width < m_Element.CatWidth Then
                        Dim inc As Integer = m_Element.CatWidth - Me.Width
                        TextBox1.Left += inc
                        cmdHelp.Left += inc
                        If m_Element.ShortName <> "" Then
                            lblShortName.Left += inc
                        End If
                        Me.Width += inc
                    End If
                    m_OrigLeft = TextBox1.Left
                End If
                CheckControlWidth(True, m_Element.BiggerThanDefaultAllowed, m_Element.TextWidth)
            Else
                TextBox1.Visible = False
                ComboBox1.Visible = True
                UgLogo1.Visible = False
                ULogo1.Visible = False
                ComboBox1.Items.Clear()
                ' The items are the SetupValue objects themselves. The last item whose Value
                ' equals the element's value becomes selected, and if none matches the combo shows
                ' no selection. Setting SelectedIndex raises SelectedValueChanged, so the handler
                ' below runs and writes the same value back.
                For Each wz As SetupValue In m_Element.Values
                    ComboBox1.Items.Add(wz)
                    If wz.Value = m_Element.Value Then
                        ComboBox1.SelectedIndex = ComboBox1.Items.Count - 1
                    End If
                Next
                ' In OIML state Enabled is left as SetOiml set it.
                If Not m_OimlState Then ComboBox1.Enabled = m_Element.CanWrite
                If m_Element.Width >= 0 Then
                    Dim incwidth As Integer = m_Element.Width - ComboBox1.Width
                    ComboBox1.Width = m_Element.Width
                    cmdHelp.Left += incwidth
                    lblNotFound.Left += incwidth
                    If m_Element.ShortName <> "" Then
                        lblShortName.Left += incwidth
                    End If
                    Me.Width += incwidth
                End If
                ' Same one-time stretch to CatWidth as the other editors, measured from the combo
                ' box.
                If m_OrigLeft < 0 Then
                    If Me.Width < m_Element.CatWidth Then
                        Dim inc As Integer = m_Element.CatWidth - Me.Width
                        ComboBox1.Left += inc
                        cmdHelp.Left += inc
                        lblNotFound.Left += inc
                        If m_Element.ShortName <> "" Then
                            lblShortName.Left += inc
                        End If
                        Me.Width += inc
                    End If
                    m_OrigLeft = ComboBox1.Left
                End If
                CheckControlWidth(True, m_Element.BiggerThanDefaultAllowed, m_Element.TextWidth)
            End If
            ' Whatever shifts happened above, the marker is finally placed flush against the left
            ' side of the help button.
            lblNotFound.Left = cmdHelp.Left - lblNotFound.Width

            ' Tags keep each editor's visibility from the first assignment only, because later
            ' assignments find the Tag already set.
            If TextBox1.Tag Is Nothing Then TextBox1.Tag = TextBox1.Visible
            If ComboBox1.Tag Is Nothing Then ComboBox1.Tag = ComboBox1.Visible
            If UgLogo1.Tag Is Nothing Then UgLogo1.Tag = UgLogo1.Visible
            If ULogo1.Tag Is Nothing Then ULogo1.Tag = ULogo1.Visible

        End Set
    End Property


    Public Property Father() As FSetup
        Get
            Return formfather
        End Get
        Set(ByVal value As FSetup)
            formfather = value
        End Set
    End Property

    ''' <summary>
    ''' Enabling selection shows the marker and starts every row unselected. Disabling only hides
    ''' the marker and leaves the element's IsSelected flag unchanged.
    ''' </summary>
    Public Property SelectionEnabled() As Boolean
        Get
            Return m_SelectionEnabled
        End Get
        Set(ByVal value As Boolean)
            m_SelectionEnabled = value
            If m_SelectionEnabled Then
                lblNotFound.Visible = True
                IsSelected = False
            Else
                lblNotFound.Visible = False
            End If
        End Set
    End Property
    ''' <summary>
    ''' The selection lives on the element, so it survives when the control is rebuilt. In OIML
    ''' state the setter does nothing, not even recolour the marker.
    ''' </summary>
    Public Property IsSelected() As Boolean
        Get
            Return m_Element.IsSelected
        End Get
        Set(ByVal value As Boolean)
            If Not m_OimlState Then
                m_Element.IsSelected = value
                If value Then
                    lblNotFound.BackColor = SELECTED_COLOR
                Else
                    lblNotFound.BackColor = NOT_SELECTED_COLOR
                End If
            End If
        End Set
    End Property

    Public Property FieldTabPage() As TabPage
        Get
            Return m_TabPage
        End Get
        Set(ByVal Value As TabPage)
            m_TabPage = Value
        End Set
    End Property

    ''' <summary>
    ''' Converts the typed text to the device code page and stores it. A failure in the conversion
    ''' or the Value setter turns the box yellow and puts the exception message in the help tooltip
    ''' instead of "Help".
    ''' </summary>
    Private Sub TextBox1_TextChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles TextBox1.TextChanged
        ToolTip1.RemoveAll()
        Try
            Dim s As String = CText.ToCodePage(TextBox1.Text, m_CodePage)
            ' Modified is raised only for union elements, only on a real change, and not while the
            ' element is loading. It is never cleared here, so cyan persists once set.
            If m_Element.Union AndAlso m_Element.Value <> s AndAlso Not m_Element.Loading Then
                m_Element.Modified = True
            End If
            m_Element.Value = s
            If m_Element.Modified Then
                TextBox1.BackColor = Color.Cyan
            Else
                ' A lime "changed interval" highlight set by SetChangedIntervalValue survives
                ' edits that do not mark the element modified.
                If TextBox1.BackColor <> CHANGED_VALUE_INTERVAL_COLOR Then TextBox1.BackColor = Color.White
            End If
            ToolTip1.SetToolTip(Me.cmdHelp, "Help")
            If Not IsNothing(formfather) Then
                formfather.setup_changed()

                Dim shortname As String = m_Element.Value
            End If

        Catch exc As Exception
            TextBox1.BackColor = Color.Yellow
            ToolTip1.SetToolTip(Me.cmdHelp, exc.Message)
        End Try
    End Sub
    ''' <summary>
    ''' Works like the text box handler, but the union check has no Loading guard, so a selection
    ''' made during Element assignment can mark a union element modified if the values differ.
    ''' </summary>
    Private Sub ComboBox1_SelectedValueChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles ComboBox1.SelectedValueChanged
        If ComboBox1.SelectedIndex > -1 Then


            Dim selected As SetupValue = CType(ComboBox1.Items(ComboBox1.SelectedIndex), SetupValue)
            If Not selected Is Nothing Then
                ToolTip1.RemoveAll()

                Try
                    If m_Element.Union AndAlso m_Element.Value <> selected.Value Then
                        m_Element.Modified = True
                    End If
                    m_Element.Value = selected.Value
                    If m_Element.Modified Then
                        ComboBox1.BackColor = Color.Cyan
                    Else
                        ' An orange "value not found" highlight from SetNotFoundValue is kept
                        ' through unmodified selections.
                        If ComboBox1.BackColor <> NOT_FOUND_PARAM_VALUE_COLOR Then ComboBox1.BackColor = Color.White
                    End If

                    ToolTip1.SetToolTip(Me.cmdHelp, "Help")
                    If Not IsNothing(formfather) Then
                        formfather.setup_changed()
                    End If

                Catch exc As Exception
                    ComboBox1.BackColor = Color.Yellow
                    ToolTip1.SetToolTip(Me.cmdHelp, exc.Message)
                End Try
            End If
        End If
    End Sub


    ''' <summary>
    ''' Runs on mouse down with any button. HTML help opens for any button in normal mode, but only
    ''' for the left button in supervisor mode, so other buttons there fall through to the text info
    ''' box with details.
    ''' </summary>
    Private Sub cmdHelp_Click(ByVal sender As System.Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles cmdHelp.MouseDown
        Dim msg As String = ""
        Dim details As Boolean = False
        If Mode = ModeFunction.Supervisor Then details = True
        If m_Element.Html <> "" Then
            If (Not details) OrElse e.Button = Windows.Forms.MouseButtons.Left Then
                Dim content As String = "<html>" + vbCrLf + m_Element.Html + vbCrLf + "</html>"
                Dim thispath As String = Application.StartupPath + "\help.html"
                If File.Exists(thispath) Then File.Delete(thispath)
                File.WriteAllText(thispath, content)
                Dim link As String = "file:///" + thispath
                link = link.Replace("\", "/")
                ' The window title is built from category segments after the first, each cut at
                ' its first double space. For example, "Root\Scale  (kg)\Units" gives "Scale -
                ' Units - " before the description, or before prefix and index for numbered
                ' elements.
                Dim catitems() As String = m_Element.Category.Split("\"c)
                Dim tit As String = ""
                For uu As Integer = 1 To catitems.Length - 1
                    Dim thisitem As String = catitems(uu)
                    If thisitem.IndexOf("  ") > 0 Then
                        thisitem = thisitem.Substring(0, thisitem.IndexOf("  "))
                    End If
                    tit += thisitem.Trim + " - "
                Next
                If m_Element.Description <> "" Then
                    tit += m_Element.Description
                ElseIf m_Element.Number > 1 AndAlso m_Element.Prefix <> "" Then
                    tit += m_Element.Prefix + " - " + m_Element.Index.ToString
                End If
                Dim helpwin As New FHtmlHelp("Help: " + tit, link)
                helpwin.ShowDialog()
                ' A numeric selection from the help page picks the combo entry whose value has the
                ' same text as the parsed number, so "007" matches an entry "7". Text box rows
                ' ignore the selection.
                If helpwin.Selected <> "" AndAlso IsNumeric(helpwin.Selected) Then
                    Dim val As Integer = Integer.Parse(helpwin.Selected)
                    If ComboBox1.Visible Then
                        Dim i As Integer = 0
                        For Each wz As SetupValue In m_Element.Values
                            If wz.Value = val.ToString Then
                                ComboBox1.SelectedIndex = i
                                Exit For
                            End If
                            i += 1

                        Next
                    End If
                End If
                helpwin.Dispose()
                ' After HTML help the info message box is skipped.
                Exit Sub
            End If
        End If
        If m_Element.Info = "" Then
            msg = m_Element.Description + vbCrLf
            msg += vbCrLf
            ' MIN and MAX are listed only for elements without a value list and of other types
            ' than char, float and the logos. The char and float tests are case-sensitive, while
            ' the logo tests are not.
            If m_Element.Values.Count = 0 AndAlso m_Element.Type <> "char" AndAlso m_Element.Type <> "float" AndAlso m_Element.Type.ToUpper(System.Globalization.CultureInfo.InvariantCulture) <> "LOGO" AndAlso m_Element.Type.ToUpper(System.Globalization.CultureInfo.InvariantCulture) <> "GLOGO" Then
                msg += "MIN = " + CStr(m_Element.Min) + vbCrLf
                msg += "MAX = " + CStr(m_Element.Max) + vbCrLf
            End If
        Else
            ' "@#" in the info text is replaced with the element's index, so one text can serve
            ' numbered elements.
            msg = m_Element.Info.Replace("@#", m_Element.Index.ToString)
        End If
        If details Then
            Dim details_msg As String = "NAME: " + m_Element.Name + vbCrLf
            details_msg += "CATEGORY: " + m_Element.Category + vbCrLf
            details_msg += "LOCATION: " + CStr(IIf(m_Element.AreaLocation = SetupElements.SETUP_AREA_LOCATION.SETUP_FLASH, "FLASH", "RAM") + vbCrLf)
            details_msg += "POS: " + m_Element.Position.ToString + vbCrLf
            details_msg += "SETUP POSITION: " + m_Element.Location.ToString + vbCrLf
            details_msg += "TABINDEX: " + Me.TabIndex.ToString + vbCrLf
            details_msg += "TEXTBOX TABINDEX: " + Me.TextBox1.TabIndex.ToString + vbCrLf
            details_msg += "COMBOBOX TABINDEX: " + Me.ComboBox1.TabIndex.ToString + vbCrLf
            details_msg += "OIML: " + CStr(IIf(m_Element.Oiml = SetupElement.OIML_STATE.OIML_TRUE, "Y", "N")) + vbCrLf
            ' Shows only this element's bytes from the setup hex string: 2 characters per byte
            ' starting at Location*2. For example, Location 3 and Dimension 2 give characters 6 to
            ' 9. A Dimension of 0 counts as one byte, and a string too short for the slice is
            ' shown whole.
            Dim cs As String = m_Element.SetupString
            Dim dim0 As Integer = m_Element.Dimension
            If dim0 = 0 Then dim0 = 1
            If cs.Length > 2 * dim0 AndAlso cs.Length >= (m_Element.Location + dim0) * 2 Then
                cs = cs.Substring(m_Element.Location * 2, 2 * dim0)

            End If
            details_msg += "SETUP STRING: " + cs
            msg += vbCrLf + "------------------------------" + vbCrLf + details_msg
        End If

        MessageBox.Show(msg, FMain.Dictionary.GetText("TXT_ELEMINFO", DTXT_ELEMINFO), MessageBoxButtons.OK, MessageBoxIcon.Asterisk)

    End Sub
#Region "IComparable Interface"
    ''' <summary>
    ''' Rows sort by the element's Position alone, so rows with equal positions compare as equal.
    ''' Comparing with any other type throws.
    ''' </summary>
    Public Function CompareTo(ByVal obj As Object) As Integer Implements IComparable.CompareTo

        ' A UFieldSetup is greater than another
        ' if its position is greater.

        If TypeOf obj Is UFieldSetup Then
            Dim other As UFieldSetup = CType(obj, UFieldSetup)
            If Element.Position > other.Element.Position Then
                Return 1
            ElseIf Element.Position = other.Element.Position Then
                Return 0
            Else
                Return -1
            End If
        Else
            Throw New ArgumentException("object is not a UFieldSetup")
        End If
    End Function

#End Region

    ''' <summary>
    ''' The visible editor gets the requested index and the hidden one gets 1000 more, pushing it
    ''' behind the real stops. The getter returns the combo index for logo rows as well.
    ''' </summary>
    Public Property ElementTabStop() As Integer
        Get
            If TextBox1.Visible Then
                Return Me.TextBox1.TabIndex
            End If
            Return Me.ComboBox1.TabIndex
        End Get
        Set(ByVal value As Integer)
            If TextBox1.Visible Then
                Me.TextBox1.TabIndex = value
                Me.ComboBox1.TabIndex = 1000 + value
            Else
                Me.TextBox1.TabIndex = 1000 + value
                Me.ComboBox1.TabIndex = value
            End If
        End Set
    End Property

    Private Sub ComboBox1_SelectedIndexChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles ComboBox1.SelectedIndexChanged

    End Sub

    ''' <summary>
    ''' Entering selects all the text and sets a flag, so the click that brought focus selects all
    ''' again instead of leaving a caret. Later clicks place the caret normally.
    ''' </summary>
    Private Sub TextBox1_Enter(ByVal sender As Object, ByVal e As System.EventArgs) Handles TextBox1.Enter
        TextBox1.SelectAll()
        m_Focused = True
    End Sub

    Private Sub TextBox1_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles TextBox1.Click
        If m_Focused Then
            m_Focused = False
            TextBox1.SelectAll()
        End If
    End Sub

    ''' <summary>
    ''' The stored value is the hex text of the logo bytes followed by the checksum as two hex
    ''' digits. The parent is notified only when that text actually changes.
    ''' </summary>
    Private Sub ULogo1_Changed() Handles ULogo1.Changed
        Dim logo(47) As Byte
        logo = ULogo1.Logo
        Dim check As Byte = ULogo1.Checksum
        Dim hex As New HexEncoding
        Dim s As String = hex.ToString(logo)
        s += check.ToString("X2")
        If m_Element.Value <> s Then
            m_Element.Value = s
            If Not IsNothing(formfather) Then formfather.setup_changed()
        End If
    End Sub

    ''' <summary>
    ''' Same encoding as the text logo: hex bytes followed by a two-digit checksum, and a
    ''' notification only on change.
    ''' </summary>
    Private Sub UgLogo1_Changed() Handles UgLogo1.Changed
        Dim logo(639) As Byte
        logo = UgLogo1.Logo
        Dim check As Byte = UgLogo1.Checksum
        Dim hex As New HexEncoding
        Dim s As String = hex.ToString(logo)
        s += check.ToString("X2")
        If m_Element.Value <> s Then
            m_Element.Value = s
            If Not IsNothing(formfather) Then formfather.setup_changed()
        End If
    End Sub

    ''' <summary>
    ''' Passing False hides the marker without restoring its colour. A later SelectionEnabled or
    ''' IsSelected call recolours it.
    ''' </summary>
    Public Sub SetNotFoundColour(ByVal notfound As Boolean)
        lblNotFound.Visible = notfound
        If notfound Then
            lblNotFound.BackColor = NOT_FOUND_PARAM_COLOR
        End If
    End Sub
    ''' <summary>
    ''' The text colour is the highlight with each RGB channel inverted for contrast. For example,
    ''' DeepSkyBlue (0,191,255) gives text in (255,64,0).
    ''' </summary>
    Public Sub SetFoundTextColour(ByVal found As Boolean)
        If found Then
            Dim col As Color = FOUND_TEXT_COLOR
            Label1.BackColor = col
            Label1.ForeColor = Color.FromArgb(col.A, col.R Xor 255, col.G Xor 255, col.B Xor 255)
        Else
            Label1.BackColor = Color.FromKnownColor(KnownColor.Control)
            Label1.ForeColor = Color.FromKnownColor(KnownColor.ControlText)

        End If
    End Sub
    ''' <summary>
    ''' Affects only combo rows and only sets the highlight. Passing False leaves an earlier orange
    ''' in place.
    ''' </summary>
    Public Sub SetNotFoundValue(ByVal notfound As Boolean)
        If m_Element.Values.Count > 0 Then
            If notfound Then
                ComboBox1.BackColor = NOT_FOUND_PARAM_VALUE_COLOR
            End If
        End If
    End Sub

    ''' <summary>
    ''' Affects only text box rows and, like SetNotFoundValue, never clears the highlight.
    ''' </summary>
    Public Sub SetChangedIntervalValue(ByVal changed As Boolean)
        If m_Element.Values.Count = 0 Then
            If changed Then
                TextBox1.BackColor = CHANGED_VALUE_INTERVAL_COLOR
            End If
        End If
    End Sub


    ''' <summary>
    ''' The click event arguments are cast to MouseEventArgs to read the button. A left click
    ''' toggles selection when allowed and not in OIML state. A supervisor right click renames the
    ''' label and re-fits the editor to the new text width.
    ''' </summary>
    Private Sub Label1_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles Label1.Click
        Dim me2 As Windows.Forms.MouseEventArgs = DirectCast(e, Windows.Forms.MouseEventArgs)
        If Not m_OimlState AndAlso m_SelectionEnabled AndAlso me2.Button = Windows.Forms.MouseButtons.Left Then
            IsSelected = Not IsSelected
            RaiseEvent SelectionChanged(Me, IsSelected)
        Else
            If Mode = ModeFunction.Supervisor AndAlso me2.Button = Windows.Forms.MouseButtons.Right Then


                Dim msg As String = InputBox("Change text", Dallaza.Product.ProductName, Label1.Text)
                ' InputBox returns an empty string on Cancel as well, so cancelling also reaches
                ' the "Really null text?" confirmation.
                If msg <> "" Then
                    If msg <> Label1.Text Then
                        Label1.Text = msg
                        CheckControlWidth(True, m_Element.BiggerThanDefaultAllowed, m_Element.TextWidth)
                    End If
                Else
                    If MessageBox.Show("Really null text?", Dallaza.Product.ProductName, MessageBoxButtons.YesNo, MessageBoxIcon.Question) = Windows.Forms.DialogResult.Yes Then
                        Label1.Text = msg
                        CheckControlWidth(True, m_Element.BiggerThanDefaultAllowed, m_Element.TextWidth)
                    End If
                End If
            End If
        End If
    End Sub
    ''' <summary>
    ''' Moves the active editor, help button and short name so the editor starts after the label
    ''' text, and widens or narrows the row by the same amount. The active editor is chosen in the
    ''' same order as in the Element setter. An empty label pulls the editor to the label's left
    ''' edge.
    ''' </summary>
    Private Sub CheckControlWidth(ByVal make_smaller As Boolean, ByVal make_bigger As Boolean, ByVal text_width As Integer)
        Dim oldcontrolleft As Integer
        Dim ctrl As Control
        If m_Element.IsTLogo Then
            oldcontrolleft = ULogo1.Left
            ctrl = ULogo1
        ElseIf m_Element.IsGLogo Then
            oldcontrolleft = UgLogo1.Left
            ctrl = UgLogo1
        ElseIf m_Element.Values.Count = 0 Then
            oldcontrolleft = TextBox1.Left
            ctrl = TextBox1
        Else
            oldcontrolleft = ComboBox1.Left
            ctrl = ComboBox1
        End If
        If Label1.Text = "" Then
            Dim decrement As Integer = oldcontrolleft - Label1.Left
            ctrl.Left -= decrement
            cmdHelp.Left -= decrement
            lblNotFound.Left -= decrement
            If m_Element.ShortName <> "" Then
                lblShortName.Left -= decrement
            End If
            Me.Width -= decrement
        Else
            Dim strDisplayedText As String = Label1.Text
            ' The text is measured with this control's own graphics surface and the label font,
            ' counting trailing spaces, and the drawing objects are freed immediately.
            Dim gr As System.Drawing.Graphics = System.Drawing.Graphics.FromHwnd(Me.Handle)
            Dim sf As New StringFormat(StringFormatFlags.MeasureTrailingSpaces)
            Dim sz As SizeF = gr.MeasureString(strDisplayedText, Label1.Font, New PointF(0.0F, 0.0F), sf)
            sf.Dispose()
            gr.Dispose()
            Dim textwidth As Integer = CInt(sz.Width)
            Dim availwidth As Integer = ctrl.Left - Label1.Left
            ' A positive text_width fixes the editor column. It applies only while the editor is
            ' still at its original left, and only if the new left stays right of the label. For
            ' example, editor at 200, label at 20 and text_width 150 give an increment of -50,
            ' which is above -180, so the editor moves to 150.
            If text_width > 0 Then
                If ctrl.Left = m_OrigLeft Then
                    Dim increment As Integer = text_width - ctrl.Left
                    If (increment > -availwidth) Then
                        ctrl.Left += increment
                        cmdHelp.Left += increment
                        If m_Element.ShortName <> "" Then
                            lblShortName.Left += increment
                        End If
                        Me.Width += increment
                    End If
                End If
            ElseIf textwidth > availwidth Then
                If make_bigger Then
                    ' Grows by the overflow plus a 10-pixel margin, rounded to the nearest 10. For
                    ' example, text 173 and space 150 give 33, then 38, then 3 after integer
                    ' division, then 30.
                    Dim increment As Integer = textwidth - availwidth + 10
                    increment += 5
                    increment \= 10
                    increment *= 10
                    ctrl.Left += increment
                    cmdHelp.Left += increment
                    If m_Element.ShortName <> "" Then
                        lblShortName.Left += increment
                    End If
                    Me.Width += increment
                End If
            Else
                If make_smaller Then
                    ' Shrinking happens only if the editor was already pushed right of its
                    ' original place or the element allows going smaller. The same rounding
                    ' applies: space 200 and text 120 give 70.
                    If ctrl.Left > m_OrigLeft OrElse m_SmallerThanDefaultAllowed Then
                        Dim decrement As Integer = availwidth - textwidth - 10
                        decrement += 5
                        decrement \= 10
                        decrement *= 10
                        ' Unless smaller is allowed, the shrink stops at the original left. For
                        ' example, an editor at 230 with original 200 and a computed 70 moves only
                        ' 30.
                        If (ctrl.Left - decrement < m_OrigLeft) AndAlso Not m_SmallerThanDefaultAllowed Then
                            decrement = ctrl.Left - m_OrigLeft
                        End If
                        ctrl.Left -= decrement
                        cmdHelp.Left -= decrement
                        If m_Element.ShortName <> "" Then
                            lblShortName.Left -= decrement
                        End If
                        Me.Width -= decrement
                    End If
                End If
            End If
        End If

    End Sub

    ''' <summary>
    ''' Supervisor only. A right click edits the element's properties, and a middle click opens the
    ''' same form on this control.
    ''' </summary>
    Private Sub UFieldSetup_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Click
        If Mode = ModeFunction.Supervisor Then
            Dim me2 As Windows.Forms.MouseEventArgs = DirectCast(e, Windows.Forms.MouseEventArgs)
            If me2.Button = Windows.Forms.MouseButtons.Right Then
                Dim spropertiesform As New FSetupElementProperties(m_Element)
                spropertiesform.ShowDialog()
                spropertiesform.Dispose()
            ElseIf me2.Button = Windows.Forms.MouseButtons.Middle Then
                Dim spropertiesform As New FSetupElementProperties(Me)
                spropertiesform.ShowDialog()
                spropertiesform.Dispose()
            End If
        End If
    End Sub

    ''' <summary>
    ''' Returns how many tab indices were used: one for this row plus what the editor used, which is
    ''' 1 for a text box or combo, or whatever the logo's SetTabIndex reports.
    ''' </summary>
    Public Function SetTabIndex(ByVal index As Integer) As Integer
        Me.TabIndex = index
        index += 1
        If m_Element.IsTLogo Then
            Return 1 + ULogo1.SetTabIndex(index)
        ElseIf m_Element.IsGLogo Then
            Return 1 + UgLogo1.SetTabIndex(index)
        ElseIf m_Element.Values.Count = 0 Then
            TextBox1.TabIndex = index
            Return 2
        Else
            ComboBox1.TabIndex = index
            Return 2
        End If
    End Function

    ''' <summary>
    ''' The OIML icon takes the marker's place. Selection is cleared on the element directly,
    ''' because IsSelected ignores writes once the state is on.
    ''' </summary>
    Public Sub SetOiml(ByVal oiml As Boolean, ByVal img As Image)
        If oiml Then
            picOiml.Location = lblNotFound.Location
            picOiml.Image = img
            picOiml.Visible = True
            m_Element.IsSelected = False
        Else
            picOiml.Visible = False
        End If
        m_OimlState = oiml
        ' Text box and combo still respect CanWrite when OIML is off, while the logo editors are
        ' enabled regardless of CanWrite.
        TextBox1.Enabled = Not oiml AndAlso m_Element.CanWrite
        ComboBox1.Enabled = Not oiml AndAlso m_Element.CanWrite
        ULogo1.Enabled = Not oiml
        UgLogo1.Enabled = Not oiml

    End Sub

    ''' <summary>
    ''' The marker toggles selection with a left click under the same conditions as a left click on
    ''' the description label.
    ''' </summary>
    Private Sub lblNotFound_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles lblNotFound.Click
        Dim me2 As Windows.Forms.MouseEventArgs = DirectCast(e, Windows.Forms.MouseEventArgs)
        If Not m_OimlState AndAlso m_SelectionEnabled AndAlso me2.Button = Windows.Forms.MouseButtons.Left Then
            IsSelected = Not IsSelected
            RaiseEvent SelectionChanged(Me, IsSelected)
        End If
    End Sub

End Class
