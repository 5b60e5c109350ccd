''' <summary>
''' Dialog for copying a scale: the user edits the description and serial number, which start with
''' the values given to the constructor, and picks a customer from a combo box. Title and labels
''' come from the main form's dictionary, with built-in English text passed as the default. Execute
''' shows the form modally and returns a customer ID only if the dialog was accepted through cmdOk
''' with a customer selected, otherwise -1. The caller then reads the edited fields through
''' ScaleDescription and ScaleSN.
''' </summary>
Public Class FCopyScale

    Private mCustomerID As Integer
    Private mScaleName As String
    Private mScaleSN As String
    ''' <summary>
    ''' Set only by OnAccepted; True means the dialog was confirmed with cmdOk.
    ''' </summary>
    Private mExitWithEnter As Boolean

    Private Const DTXT_NEW_SCALE_DESCRIPTION As String = "Insert new scale's description"
    Private Const DTXT_NEW_SCALE_SN As String = "Insert new scale's serial number"
    Private Const DTXT_NEW_SCALE_CUSTOMER As String = "Select new scale's customer"
    Private Const DTXT_COPY_SCALE_TITLE As String = "Copy scale"


    Public Sub New(ByVal custid As Integer, ByVal sname As String, ByVal ssn As String)
        MyBase.New(FMain.Dictionary.Language, False)

        ' Llamada necesaria para diseñador.
        InitializeComponent()

        ' Agregar cualquier inicialización después de la llamada a InitializeComponent().
        mCustomerID = custid
        mScaleName = sname
        mScaleSN = ssn
        mExitWithEnter = False
    End Sub

    Private Sub FCopyScale_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        LoadLanguage()
        LoadCustomers()

        txtDescription.Text = mScaleName
        txtSN.Text = mScaleSN
    End Sub

    Private Sub LoadLanguage()
        Me.Text = FMain.Dictionary.GetText("TXT_COPY_SCALE_TITLE", DTXT_COPY_SCALE_TITLE)
        lblDescription.Text = FMain.Dictionary.GetText("TXT_NEW_SCALE_DESCRIPTION", DTXT_NEW_SCALE_DESCRIPTION)
        lblSN.Text = FMain.Dictionary.GetText("TXT_NEW_SCALE_SN", DTXT_NEW_SCALE_SN)
        lblCustomer.Text = FMain.Dictionary.GetText("TXT_NEW_SCALE_CUSTOMER", DTXT_NEW_SCALE_CUSTOMER)
    End Sub

    Private Sub LoadCustomers()
        Dim clist As New Customers(DataManager.getSingletonDataManager())
        Dim cust As Customer
        Dim selcust As Customer = Nothing
        For Each cust In clist.Items
            cboCustomers.Items.Add(cust)
            ' If no customer matches, the combo starts empty; if several match, the last one is
            ' preselected.
            If cust.ID = mCustomerID Then
                selcust = cust
            End If
        Next
        If selcust IsNot Nothing Then
            cboCustomers.SelectedItem = selcust
        End If
    End Sub

    Public Function Execute() As Integer
        Me.ShowDialog()
        ' -1 covers both cancelling and accepting with nothing selected.
        Dim custid As Integer = -1

        If mExitWithEnter AndAlso cboCustomers.SelectedItem IsNot Nothing Then
            custid = CType(cboCustomers.SelectedItem, Customer).ID
        End If

        Return custid
    End Function

    Protected Overrides Sub OnAccepted(ByVal sender As Object, ByVal e As Dallaza.FormSimpleDialog.SimpleDialogEventArgs)
        ' Any other sender counts as not confirmed, so Execute will return -1.
        If sender Is cmdOk Then
            mExitWithEnter = True
        Else
            mExitWithEnter = False
        End If
    End Sub


    ''' <summary>
    ''' Meant to be read after Execute; it returns the constructor's name if the user left the field
    ''' unchanged.
    ''' </summary>
    Public Function ScaleDescription() As String
        Return txtDescription.Text
    End Function

    Public Function ScaleSN() As String
        Return txtSN.Text
    End Function
End Class
