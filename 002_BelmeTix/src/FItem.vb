''' <summary>
''' Shows a modal dialog for editing an item's whole-number index, name and notes, where the index
''' field can be hidden. The constructor fills the labels and boxes. Execute shows the dialog and
''' then copies the box contents into fields, which are read back through Index, NameValue and
''' Notes. OnAccepted checks the index when OK is pressed and sets the flag that Execute returns
''' only when the check passes. The KeyDown handler limits which keys reach the index box.
''' </summary>
Public Class FItem
    Inherits Dallaza.FormSimpleDialog

    ''' <summary>
    ''' True only when OK passed validation in OnAccepted; Execute resets it before each showing.
    ''' </summary>
    Private mExitWithEnter As Boolean
    Private mIndex As Integer
    Private mName As String
    Private mNotes As String
    Private mIndexVisible As Boolean

    Private Const DTXT_INDEXLESS As String = "Value {0} is compulsory"
    Private Const DTXT_NOINTEGER As String = "Value {0} is wrong"


    Sub New(ByVal title As String, ByVal index_label As String, ByVal name_label As String, ByVal notes_label As String, _
            ByVal index_value As Integer, ByVal name_value As String, ByVal notes_value As String, Optional ByVal index_visibility As Boolean = True)
        MyBase.New(FMain.Dictionary.Language, False)

        ' This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.
        Me.Text = title
        ' Kept so that OnAccepted skips checking a hidden index and Execute skips parsing it.
        mIndexVisible = index_visibility
        If index_visibility Then
            lblIndex.Text = index_label
            txtIndex.Text = index_value.ToString
        Else
            lblIndex.Visible = False
            txtIndex.Visible = False
        End If
        lblName.Text = name_label
        txtName.Text = name_value
        lblNotes.Text = notes_label
        txtNotes.Text = notes_value
    End Sub

    Public Function Execute() As Boolean
        mExitWithEnter = False
        Me.ShowDialog()
        ' The index is parsed only after an accepted exit, because cancelled text may not convert;
        ' otherwise mIndex keeps its earlier value, which is 0 on the first call. Name and notes
        ' are copied even on cancel.
        If mIndexVisible AndAlso mExitWithEnter Then mIndex = CInt(txtIndex.Text)
        mName = txtName.Text
        mNotes = txtNotes.Text
        Return mExitWithEnter
    End Function

    Protected Overrides Sub OnAccepted(ByVal sender As Object, ByVal e As Dallaza.FormSimpleDialog.SimpleDialogEventArgs)
        If sender Is cmdOk Then
            If mIndexVisible Then
                If txtIndex.Text = "" Then
                    Windows.Forms.MessageBox.Show(String.Format(FMain.Dictionary.GetText("TXT_INDEXLESS", DTXT_INDEXLESS), lblIndex.Text), Dallaza.Product.ProductName, _
                                                  Windows.Forms.MessageBoxButtons.OK, Windows.Forms.MessageBoxIcon.Error)
                    e.Cancel = True
                    Return
                End If
                ' Digit-only text such as "3000000000" gets past the key filter but overflows
                ' Integer, so the conversion is tried here and rejected.
                Try
                    Dim temp As Integer = CInt(txtIndex.Text)
                Catch ex As Exception
                    Windows.Forms.MessageBox.Show(String.Format(FMain.Dictionary.GetText("TXT_NOINTEGER", DTXT_NOINTEGER), lblIndex.Text), Dallaza.Product.ProductName, _
                                                  Windows.Forms.MessageBoxButtons.OK, Windows.Forms.MessageBoxIcon.Error)
                    e.Cancel = True
                    Return
                End Try
            End If
            mExitWithEnter = True
        End If
    End Sub

    Public ReadOnly Property Index() As Integer
        Get
            Return mIndex
        End Get
    End Property

    Public ReadOnly Property NameValue() As String
        Get
            Return mName
        End Get
    End Property

    Public ReadOnly Property Notes() As String
        Get
            Return mNotes
        End Get
    End Property

    Private Sub txtIndex_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles txtIndex.KeyDown
        ' Only the top-row and keypad digits, Back, Delete, Left and Right reach the box.
        If e.KeyCode < Keys.D0 OrElse e.KeyCode > Keys.D9 Then
            If e.KeyCode < Keys.NumPad0 OrElse e.KeyCode > Keys.NumPad9 Then
                If e.KeyCode <> Keys.Back AndAlso e.KeyCode <> Keys.Delete AndAlso e.KeyCode <> Keys.Left AndAlso e.KeyCode <> Keys.Right Then
                    e.SuppressKeyPress = True
                End If
            End If
        End If
    End Sub

End Class
