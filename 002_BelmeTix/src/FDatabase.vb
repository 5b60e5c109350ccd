' Dialog for a database's name and notes. EDIT chooses the record, creating a new Database when
' none is given, and shows the form modally. The Load handler fills captions and text boxes, and
' OnAccepted writes the boxes back and calls Save when cmdOk accepts. EDIT returns the bFlag that
' OnAccepted set.
Imports Dallaza

Public Class FDatabase
    Inherits FormSimpleDialog

    Const DTXT_DB_MANAGEMENT As String = "Database's management"
    Const DTXT_DB_NAME As String = "Name"
    Const DTXT_DB_NOTES As String = "Notes"

    ''' <summary>
    ''' Record the form edits; EDIT must set it before the Load handler runs LoadData.
    ''' </summary>
    Private TDatabase As Database
    Private bFlag As Boolean = False

    Public Function EDIT(Optional ByVal DatabaseToEdit As Database = Nothing) As Boolean
        If DatabaseToEdit Is Nothing Then
            TDatabase = New Database
        Else
            TDatabase = DatabaseToEdit
        End If
        Me.ShowDialog()
        Cursor.Current = Cursors.WaitCursor
        Return bFlag
    End Function

    Private Sub LoadData()
        txtName.Text = TDatabase.Name
        txtNotes.Text = TDatabase.Notes
    End Sub

    Private Sub FDatabase_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Me.Load
        Call LoadLanguage()
        Call LoadData()
    End Sub

    ''' <summary>
    ''' Unlike the customer dialog, accepting with cmdOk also saves the record; any other sender
    ''' sets bFlag False without copying the boxes.
    ''' </summary>
    Protected Overrides Sub OnAccepted(ByVal sender As System.Object, ByVal e As Dallaza.FormSimpleDialog.SimpleDialogEventArgs)
        If sender Is cmdOk Then
            TDatabase.Name = txtName.Text
            TDatabase.Notes = txtNotes.Text
            TDatabase.Save()
            bFlag = True
        Else
            bFlag = False
        End If
    End Sub

    Private Sub LoadLanguage()
        MyBase.LoadLanguage(FMain.Dictionary.Language, False)
        Me.Text = FMain.Dictionary.GetText("TXT_DB_MANAGEMENT", DTXT_DB_MANAGEMENT)

        lblName.Text = FMain.Dictionary.GetText("TXT_DB_NAME", DTXT_DB_NAME)
        lblNotes.Text = FMain.Dictionary.GetText("TXT_DB_NOTES", DTXT_DB_NOTES)
    End Sub

End Class
