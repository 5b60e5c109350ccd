''' <summary>
''' Edits up to four header lines and their heights inside a setup string, through a DFW object that
''' holds the parsed setup. Setting Value creates or updates that object and calls LoadData, which
''' fills the combo boxes and text boxes from it. While LoadData runs, bSem makes the change
''' handlers skip writing back. After that, each edit in a text box or height box writes straight
''' into the DFW object and raises ValueChanged, so Value then returns the edited string. The
''' handlers use m_Instrument without a null check, so Value must be set before the user edits
''' anything.
''' </summary>
Public Class USetupEditor
    Inherits System.Windows.Forms.UserControl

    ''' <summary>
    ''' Parsed setup, created on the first Value assignment and reused for later ones.
    ''' </summary>
    Private m_Instrument As DFW
    ''' <summary>
    ''' True only while LoadData fills the controls, so the handlers that check it do not write the
    ''' loaded values back or raise ValueChanged.
    ''' </summary>
    Private bSem As Boolean

#Region "Dictionary Keys"
    Private Const DTXT_HEADER_HEADERS As String = "Headers"
    Private Const DTXT_HEADER_H1 As String = "Header 1"
    Private Const DTXT_HEADER_H2 As String = "Header 2"
    Private Const DTXT_HEADER_H3 As String = "Header 3"
    Private Const DTXT_HEADER_H4 As String = "Header 4"

    Private Const DTXT_HEADER_HEIGHT1 As String = "Header 1's  height"
    Private Const DTXT_HEADER_HEIGHT2 As String = "Header 2's  height"
    Private Const DTXT_HEADER_HEIGHT3 As String = "Header 3's  height"
    Private Const DTXT_HEADER_HEIGHT4 As String = "Header 4's  height"

    Private Const DTXT_HEADER_CLEAR As String = "Clear..."

#End Region

#Region "Events"
    Public Event ValueChanged()
#End Region

#Region "Public Properties"
    Public Sub OnValueChanged()
        RaiseEvent ValueChanged()
    End Sub

    Public Property Value() As String
        Get

            ' Before any Value assignment, the getter returns an empty string.
            If Not (m_Instrument Is Nothing) Then
                Return (m_Instrument.SetupString)
            Else
                Return ("")
            End If

        End Get
        Set(value As String)

            ' A null assignment is treated as an empty string, so the DFW constructor and the
            ' comparison below always get a string.
            If (value Is Nothing) Then value = ""

            'Check reference object
            If (m_Instrument Is Nothing) Then m_Instrument = New DFW(value)

            'Change the setup's string
            If (m_Instrument.SetupString <> value) Then m_Instrument.SetupString = value
            ' LoadData runs even when the string is unchanged, so the controls and labels are
            ' refreshed on every assignment.
            LoadData()
        End Set
    End Property
#End Region

#Region "User Interaction"

    Private Sub txtHeader1_TextChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles txtHeader1.TextChanged
        If Not (bSem) Then
            ' Assigning Text moves the caret to the start, so its position is saved here and
            ' restored after the uppercase copy is written. The assignment fires TextChanged
            ' again, and that nested call finds the text already uppercase.
            Dim p As Integer = txtHeader1.SelectionStart
            txtHeader1.Text = UCase(txtHeader1.Text)
            m_Instrument(1) = txtHeader1.Text
            txtHeader1.SelectionStart = p
            OnValueChanged()
        End If
    End Sub

    Private Sub LoadData()
        Me.LoadLanguage()

        bSem = True

        ' An exception from a DFW read or an index assignment is swallowed, and the controls after
        ' it keep their old contents. bSem is reset after the Try, so the handlers work again in
        ' either case.
        Try

            ' The index must exist in the list: 0 to 2 here. A height outside its list shows no
            ' selection, and the setup string keeps its value.
            cmbHeader.SelectedIndex = m_Instrument.EnableHeaders
            txtHeader1.Text = m_Instrument(1)
            txtHeader2.Text = m_Instrument(2)
            txtHeader3.Text = m_Instrument(3)
            txtHeader4.Text = m_Instrument(4)

            ' A height at or beyond the item count shows no selection. For example, with three
            ' items and HeaderHeight(1) = 5, the test 5 < 3 fails and SelectedIndex becomes -1.
            cboAlt1.SelectedIndex = If(m_Instrument.HeaderHeight(1) < cboAlt1.Items.Count, m_Instrument.HeaderHeight(1), -1)
            cboAlt2.SelectedIndex = If(m_Instrument.HeaderHeight(2) < cboAlt2.Items.Count, m_Instrument.HeaderHeight(2), -1)
            cboAlt3.SelectedIndex = If(m_Instrument.HeaderHeight(3) < cboAlt3.Items.Count, m_Instrument.HeaderHeight(3), -1)
            cboAlt4.SelectedIndex = If(m_Instrument.HeaderHeight(4) < cboAlt4.Items.Count, m_Instrument.HeaderHeight(4), -1)

        Catch ex As Exception

        End Try
        bSem = False
    End Sub

    Private Sub cboAlt1_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cboAlt1.SelectedIndexChanged
        If Not (bSem) Then
            ' With no selection, for example after the Clear button, the stored height is -1.
            m_Instrument.HeaderHeight(1) = cboAlt1.SelectedIndex
            OnValueChanged()
        End If
    End Sub

    Private Sub cboAlt2_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cboAlt2.SelectedIndexChanged
        If Not (bSem) Then
            m_Instrument.HeaderHeight(2) = cboAlt2.SelectedIndex
            OnValueChanged()
        End If
    End Sub

    Private Sub cboAlt3_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cboAlt3.SelectedIndexChanged
        If Not (bSem) Then
            m_Instrument.HeaderHeight(3) = cboAlt3.SelectedIndex
            OnValueChanged()
        End If
    End Sub

    Private Sub cboAlt4_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cboAlt4.SelectedIndexChanged
        If Not (bSem) Then
            m_Instrument.HeaderHeight(4) = cboAlt4.SelectedIndex
            OnValueChanged()
        End If
    End Sub

    Private Sub txtHeader2_TextChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles txtHeader2.TextChanged
        If Not (bSem) Then
            Dim p As Integer = txtHeader2.SelectionStart
            txtHeader2.Text = UCase(txtHeader2.Text)
            m_Instrument(2) = txtHeader2.Text
            txtHeader2.SelectionStart = p
            OnValueChanged()
        End If
    End Sub

    Private Sub txtHeader3_TextChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles txtHeader3.TextChanged
        If Not (bSem) Then
            Dim p As Integer = txtHeader3.SelectionStart
            txtHeader3.Text = UCase(txtHeader3.Text)
            m_Instrument(3) = txtHeader3.Text
            txtHeader3.SelectionStart = p
            OnValueChanged()
        End If
    End Sub

    Private Sub txtHeader4_TextChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles txtHeader4.TextChanged
        If Not (bSem) Then
            Dim p As Integer = txtHeader4.SelectionStart
            txtHeader4.Text = UCase(txtHeader4.Text)
            m_Instrument(4) = txtHeader4.Text
            txtHeader4.SelectionStart = p
            OnValueChanged()
        End If
    End Sub

    Private Sub btnClear1_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnClear1.Click
        ' Both assignments fire the change handlers. Outside LoadData, this stores an empty header
        ' and a height of -1, and raises ValueChanged.
        txtHeader1.Text = ""
        cboAlt1.SelectedIndex = -1
    End Sub

    Private Sub btnClear2_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnClear2.Click
        txtHeader2.Text = ""
        cboAlt2.SelectedIndex = -1
    End Sub

    Private Sub btnClear3_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnClear3.Click
        txtHeader3.Text = ""
        cboAlt3.SelectedIndex = -1
    End Sub

    Private Sub btnClear4_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnClear4.Click
        txtHeader4.Text = ""
        cboAlt4.SelectedIndex = -1
    End Sub

    Private Sub chkEnable_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs)
        ' Index 0 means headers are off; any other index enables the header boxes.
        Dim bEnable As Boolean = cmbHeader.SelectedIndex <> 0

        m_Instrument.EnableHeaders = cmbHeader.SelectedIndex


        cboAlt1.Enabled = bEnable
        cboAlt2.Enabled = bEnable
        cboAlt3.Enabled = bEnable
        cboAlt4.Enabled = bEnable

        txtHeader1.Enabled = bEnable
        txtHeader2.Enabled = bEnable
        txtHeader3.Enabled = bEnable
        txtHeader4.Enabled = bEnable

        ' Emptying the text boxes runs their TextChanged handlers, which also clear the header
        ' texts stored in the setup.
        If Not (bEnable) Then
            txtHeader1.Text = ""
            txtHeader2.Text = ""
            txtHeader3.Text = ""
            txtHeader4.Text = ""
        End If


    End Sub

    Private Sub cmbHeader_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmbHeader.SelectedIndexChanged
        ' This handler does not check bSem. When LoadData sets cmbHeader, it writes the same value
        ' back and raises ValueChanged.
        m_Instrument.EnableHeaders = cmbHeader.SelectedIndex
        RaiseEvent ValueChanged()
    End Sub
#End Region

    ' load dictionary
    Private Sub LoadLanguage()

        ' Each label is looked up by its key, with the matching English constant passed as the
        ' second argument. All four Clear buttons share one key.
        Me.lblTxtr.Text = FMain.Dictionary.GetText("TXT_HEADER_HEADERS", DTXT_HEADER_HEADERS)
        Me.lblHeader1.Text = FMain.Dictionary.GetText("TXT_HEADER_H1", DTXT_HEADER_H1)
        Me.lblHeader2.Text = FMain.Dictionary.GetText("TXT_HEADER_H2", DTXT_HEADER_H2)
        Me.lblHeader3.Text = FMain.Dictionary.GetText("TXT_HEADER_H3", DTXT_HEADER_H3)
        Me.lblHeader4.Text = FMain.Dictionary.GetText("TXT_HEADER_H4", DTXT_HEADER_H4)
        Me.lblHeight1.Text = FMain.Dictionary.GetText("TXT_HEADER_HEIGHT1", DTXT_HEADER_HEIGHT1)
        Me.lblHeight2.Text = FMain.Dictionary.GetText("TXT_HEADER_HEIGHT2", DTXT_HEADER_HEIGHT2)
        Me.lblHeight3.Text = FMain.Dictionary.GetText("TXT_HEADER_HEIGHT3", DTXT_HEADER_HEIGHT3)
        Me.lblHeight4.Text = FMain.Dictionary.GetText("TXT_HEADER_HEIGHT4", DTXT_HEADER_HEIGHT4)
        Me.btnClear1.Text = FMain.Dictionary.GetText("TXT_HEADER_CLEAR", DTXT_HEADER_CLEAR)
        Me.btnClear2.Text = FMain.Dictionary.GetText("TXT_HEADER_CLEAR", DTXT_HEADER_CLEAR)
        Me.btnClear3.Text = FMain.Dictionary.GetText("TXT_HEADER_CLEAR", DTXT_HEADER_CLEAR)
        Me.btnClear4.Text = FMain.Dictionary.GetText("TXT_HEADER_CLEAR", DTXT_HEADER_CLEAR)

    End Sub


End Class
