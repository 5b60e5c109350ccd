''' <summary>
''' How the entries of a field with several values (Number &gt; 1) are shown: LISTA gives one
''' UField with its own record list per entry.
''' </summary>
Public Enum FK_VIEWS
    LISTA = FieldStructure.TLinkedFieldView.LFV_SINGLE
End Enum

''' <summary>
''' One field of a record: a caption and a text box, or for a field linked to another table a list
''' of that table's records (item 0 is "no record") with a button that picks records in the table
''' window. Value is the text, or the Index of the chosen record ("-1" for none).
''' </summary>
Public Class UField
    Inherits System.Windows.Forms.UserControl

    Private Const DTXT_SELECT As String = "Select"

    Friend WithEvents lblCaption As Label
    Friend WithEvents txtValue As TextBox
    Friend WithEvents cboSelection As ComboBox
    Friend WithEvents btnSelect As Button

    Private m_Index As Integer
    Private m_Scale As Scale
    Private m_Parent As UFieldsGroup
    Private m_Field As FieldStructure
    Private m_Tables As Tables
    Private m_Value As String = ""

    Public Sub New(ByVal index As Integer, ByVal sc As Scale, ByVal parent As UFieldsGroup)
        MyBase.New()
        m_Index = index
        m_Scale = sc
        m_Parent = parent

        lblCaption = New Label
        txtValue = New TextBox
        cboSelection = New ComboBox
        btnSelect = New Button
        Me.SuspendLayout()
        lblCaption.AutoSize = False
        lblCaption.Location = New Point(3, 6)
        lblCaption.Size = New Size(160, 18)
        txtValue.Location = New Point(166, 3)
        txtValue.Size = New Size(300, 20)
        txtValue.Anchor = AnchorStyles.Left Or AnchorStyles.Top Or AnchorStyles.Right
        cboSelection.DropDownStyle = ComboBoxStyle.DropDownList
        cboSelection.Location = New Point(166, 3)
        cboSelection.Size = New Size(270, 21)
        cboSelection.Anchor = AnchorStyles.Left Or AnchorStyles.Top Or AnchorStyles.Right
        cboSelection.Visible = False
        btnSelect.Text = "..."
        btnSelect.Location = New Point(440, 2)
        btnSelect.Size = New Size(26, 22)
        btnSelect.Anchor = AnchorStyles.Top Or AnchorStyles.Right
        btnSelect.Visible = False
        Me.Controls.Add(lblCaption)
        Me.Controls.Add(txtValue)
        Me.Controls.Add(cboSelection)
        Me.Controls.Add(btnSelect)
        Me.Name = "UField"
        Me.Size = New Size(470, 27)
        Me.ResumeLayout(False)
    End Sub

    ''' <summary>
    ''' The 1-based entry of the field that this control shows.
    ''' </summary>
    Public ReadOnly Property MyIndex() As Integer
        Get
            Return m_Index
        End Get
    End Property

    Public Property Caption() As String
        Get
            Return lblCaption.Text
        End Get
        Set(ByVal value As String)
            lblCaption.Text = value
        End Set
    End Property

    Public ReadOnly Property ComboSelection() As ComboBox
        Get
            Return cboSelection
        End Get
    End Property

    Public Property Field() As FieldStructure
        Get
            Return m_Field
        End Get
        Set(ByVal value As FieldStructure)
            m_Field = value
            Caption = m_Field.Name
            Dim writable As Boolean = InStr(m_Field.RW.ToUpper(Globalization.CultureInfo.InvariantCulture), "W") > 0
            If m_Field.FieldSize > 0 Then txtValue.MaxLength = m_Field.FieldSize
            txtValue.ReadOnly = Not writable
            cboSelection.Enabled = writable
            btnSelect.Enabled = writable
            FillSelection()
        End Set
    End Property

    Public Property Tables() As Tables
        Get
            Return m_Tables
        End Get
        Set(ByVal value As Tables)
            m_Tables = value
            FillSelection()
        End Set
    End Property

    Private ReadOnly Property IsLinked() As Boolean
        Get
            Return m_Field IsNot Nothing AndAlso m_Tables IsNot Nothing AndAlso m_Field.ForeignTable >= 0 AndAlso m_Field.ForeignTable < m_Tables.Count
        End Get
    End Property

    ''' <summary>
    ''' Lists the records of the linked table, each as the shown columns of its value.
    ''' </summary>
    Private Sub FillSelection()
        cboSelection.Visible = IsLinked
        btnSelect.Visible = IsLinked
        txtValue.Visible = Not IsLinked
        If Not IsLinked Then Return
        cboSelection.Items.Clear()
        cboSelection.Items.Add(New ComboValue("", "-1"))
        For Each r As Record In m_Tables(m_Field.ForeignTable).Records
            If r IsNot Nothing AndAlso r.Value <> "NULL" AndAlso r.Value <> "" Then
                cboSelection.Items.Add(New ComboValue(r.Index.ToString & " - " & r.ShowValue(m_Field.ForeignFields), r.Index.ToString))
            End If
        Next
        ShowValue()
    End Sub

    Private Sub ShowValue()
        If IsLinked Then
            cboSelection.SelectedIndex = 0
            Dim idx As Integer
            If Integer.TryParse(m_Value, idx) Then
                For i As Integer = 1 To cboSelection.Items.Count - 1
                    If CType(cboSelection.Items(i), ComboValue).RealValue = idx.ToString Then
                        cboSelection.SelectedIndex = i
                        Exit For
                    End If
                Next
            End If
        Else
            txtValue.Text = m_Value
        End If
    End Sub

    Public Property Value() As String
        Get
            If IsLinked Then
                If cboSelection.SelectedItem Is Nothing Then Return ""
                Return CType(cboSelection.SelectedItem, ComboValue).RealValue
            End If
            Return txtValue.Text
        End Get
        Set(ByVal value As String)
            m_Value = value
            ShowValue()
        End Set
    End Property

    Public Sub SetFocus()
        If IsLinked Then
            cboSelection.Focus()
        Else
            txtValue.Focus()
            txtValue.SelectAll()
        End If
    End Sub

    ''' <summary>
    ''' Opens the linked table for choosing. Several chosen records go to this entry and the next
    ''' ones of the group.
    ''' </summary>
    Private Sub btnSelect_Click(ByVal sender As Object, ByVal e As EventArgs) Handles btnSelect.Click
        Dim ft As New FTable(m_Tables.IDScale)
        If ft.EDIT(m_Tables(m_Field.ForeignTable), True) Then
            Dim recs() As Record = ft.GetSelected()
            If recs IsNot Nothing AndAlso recs.Length > 0 Then
                If m_Parent IsNot Nothing Then
                    m_Parent.SelectRecords(Me, recs)
                Else
                    Value = recs(0).Index.ToString
                End If
            End If
        End If
        ft.Dispose()
    End Sub

End Class
