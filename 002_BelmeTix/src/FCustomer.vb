' Dialog that shows a customer's fields for editing and, when it is accepted with OK, writes the
' text boxes back into that customer. EDIT picks the customer, clears the result flag and opens
' the form modally. The Load handler sets the localized captions first and then fills the text
' boxes. OnAccepted copies the boxes back, so EDIT returns True only when OnAccepted ran with
' cmdOk as sender.
Imports Dallaza

Public Class FCustomer
    Inherits FormSimpleDialog

    Const DTXT_CUSTOMER_MANAGEMENT As String = "Customer's management"
    Const DTXT_DB_NAME As String = "Name"
    Const DTXT_DB_NOTES As String = "Notes"

    Const DTXT_LOCATION As String = "Location"
    Const DTXT_PHONE As String = "Phone"
    Const DTXT_WEB As String = "Web"
    Const DTXT_EMAIL As String = "Email"
    Const DTXT_ADDRESS As String = "Address"
    Const DTXT_COUNTRY As String = "Country"

    ''' <summary>
    ''' Customer shown by the form; EDIT must set it before ShowDialog because the Load handler
    ''' reads it through LoadData.
    ''' </summary>
    Private TCustomer As Customer
    ''' <summary>
    ''' Result of the current EDIT call: stays False unless OnAccepted is raised by cmdOk.
    ''' </summary>
    Private bFlag As Boolean = False

    Public Function EDIT(Optional ByVal CustomerToEdit As Customer = Nothing) As Boolean
        ' Cleared on each call so an OK from an earlier showing of the same form does not count
        ' again.
        bFlag = False
        If CustomerToEdit Is Nothing Then
            TCustomer = New Customer
        Else
            TCustomer = CustomerToEdit
        End If
        Me.ShowDialog()
        Return bFlag
    End Function

    Private Sub LoadData()
        txtName.Text = TCustomer.Name
        txtAddress.Text = TCustomer.Address
        txtLocation.Text = TCustomer.Location
        txtPhone.Text = TCustomer.Phone
        txtWeb.Text = TCustomer.Web
        txtEmail.Text = TCustomer.Email
        txtCountry.Text = TCustomer.Country
        txtNotes.Text = TCustomer.Notes
    End Sub

    Private Sub FCustomer_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Me.Load
        Call LoadLanguage()
        Call LoadData()
    End Sub

    ''' <summary>
    ''' Any sender other than cmdOk leaves the customer's fields untouched and bFlag False; nothing
    ''' is saved here.
    ''' </summary>
    Protected Overrides Sub OnAccepted(ByVal sender As System.Object, ByVal e As Dallaza.FormSimpleDialog.SimpleDialogEventArgs)
        If sender Is cmdOk Then
            TCustomer.Name = txtName.Text
            TCustomer.Address = txtAddress.Text
            TCustomer.Location = txtLocation.Text
            TCustomer.Phone = txtPhone.Text
            TCustomer.Web = txtWeb.Text
            TCustomer.Email = txtEmail.Text
            TCustomer.Country = txtCountry.Text
            TCustomer.Notes = txtNotes.Text
            bFlag = True
        End If
    End Sub

    Private Sub LoadLanguage()
        MyBase.LoadLanguage(FMain.Dictionary.Language, False)
        ' Each GetText call passes a dictionary key together with the matching DTXT constant as
        ' the default text.
        Me.Text = FMain.Dictionary.GetText("TXT_CUSTOMER_MANAGEMENT", DTXT_CUSTOMER_MANAGEMENT)
        lblName.Text = FMain.Dictionary.GetText("TXT_DB_NAME", DTXT_DB_NAME)

        lblLocation.Text = FMain.Dictionary.GetText("TXT_LOCATION", DTXT_LOCATION)
        lblPhone.Text = FMain.Dictionary.GetText("TXT_PHONE", DTXT_PHONE)
        lblWeb.Text = FMain.Dictionary.GetText("TXT_WEB", DTXT_WEB)
        lblEmail.Text = FMain.Dictionary.GetText("TXT_EMAIL", DTXT_EMAIL)
        lblAddress.Text = FMain.Dictionary.GetText("TXT_ADDRESS", DTXT_ADDRESS)
        lblCountry.Text = FMain.Dictionary.GetText("TXT_COUNTRY", DTXT_COUNTRY)
        lblNotes.Text = FMain.Dictionary.GetText("TXT_DB_NOTES", DTXT_DB_NOTES)
    End Sub

End Class
