' Represents one customer row of the CUSTOMERS table, with its scales, as a list row, a tree node
' and a context menu, and moves it between the live database and separate .mdb files. Save writes
' the fields to the database as SQL text, and RetrieveData and Retrieve read them back; the
' free-text columns pass through CText conversion and dates are kept to the minute. The Scales
' property rebuilds the child collection from the database on every read and keeps the last one in
' m_Scales, which NewItem and DeleteItem then rely on. Export, customer import and scale import
' each open a second DataManager on the chosen file and move rows with Scale.CopyScale.
' SetUpdateDate stamps the live row and clears the sync flag after each change.
Imports System.Data.OleDb
Imports Dallaza
''' <summary>
''' Base supplies the hooks called here (OnRefresh, OnAfterAdd, OnAfterCopy, OnAfterDelete) and the
''' overridable list, tree, menu and item members this class fills in.
''' </summary>
Public Class Customer
    Inherits Base

    ''' <summary>
    ''' Zero means the customer has no row yet: Save inserts when it is 0 and updates otherwise, and
    ''' SetUpdateDate, SetCreationDate and RetrieveData do nothing at 0.
    ''' </summary>
    Private m_ID As Integer
    ''' <summary>
    ''' String fields start empty so Save can call ToString and FormatSQL on them without a null
    ''' check, and ListItem shows blanks for unset values.
    ''' </summary>
    Private m_Name As String = ""
    Private m_Address As String = ""
    Private m_Location As String = ""
    Private m_Country As String = ""
    Private m_Email As String = ""
    Private m_Web As String = ""
    Private m_Phone As String = ""
    Private m_Notes As String = ""
    ''' <summary>
    ''' Holds the collection built by the most recent read of Scales; it stays Nothing until that
    ''' property is read, so NewItem and DeleteItem need an earlier read.
    ''' </summary>
    Private m_Scales As Scales
    ''' <summary>
    ''' After every successful database write these are rebuilt with zero seconds, matching the
    ''' minute-precision text that Save and SetUpdateDate send.
    ''' </summary>
    Private m_CreationDate As DateTime
    Private m_UpdateDate As DateTime
    Private m_Deleted As Boolean = False
    ''' <summary>
    ''' The last TreeNode built by Node; each read of Node replaces it.
    ''' </summary>
    Private m_Node As TreeNode
    ''' <summary>
    ''' Result of the CheckCustomer event: EditItem raises the event and then reads this field,
    ''' which a handler sets through CustomerOk.
    ''' </summary>
    Private m_CustomerOk As Boolean

    '-2008- 
    Private m_IsSync As Boolean = True

    ''' <summary>
    ''' Each DTXT_ constant is the fallback text passed with its TXT_ key to
    ''' FMain.Dictionary.GetText, which returns the display string for menus, dialogs and messages.
    ''' </summary>
    Private Const DTXT_NEW_SCALE As String = "New scale"
    Private Const DTXT_EDIT_CUSTOMER As String = "Edit selected customer"
    Private Const DTXT_COPY_CUSTOMER As String = "Copy selected customer"
    Private Const DTXT_EXPORT_CUSTOMER As String = "Export selected customer"
    Private Const DTXT_EXPORTCUST_ERROR As String = "Export customer error"

    Private Const DTXT_SCALE_SN As String = "Serial number"
    Private Const DTXT_SCALE_DESCRIPTION As String = "Description"
    Private Const DTXT_SCALE_VERSION As String = "Version"
    Private Const DTXT_DB_NOTES As String = "Notes"

    Private Const DTXT_WAIT_LOAD As String = "Wait..."

    Private Const DTXT_IMPORT_CUSTOMER As String = "Import selectedcustomer"
    Private Const DTXT_IMPORTCUSTOMER_ERROR As String = "Import customer error"
    Private Const DTXT_SELECT_CUSTOMER As String = "Select the customer to import"
    Private Const DTXT_CUSTOMERS As String = "CUSTOMERS"
    Private Const DTXT_NO_CUSTOMERS As String = "There are no customers in the selected file"
    ''' <summary>
    ''' {0} is filled with the selected file path.
    ''' </summary>
    Private Const DTXT_NO_FILE_ERROR As String = "The file '{0}' does not exist"
    Private Const DTXT_ASK_IMPORT As String = "The operation will overwrite customer's data. Continue?"
    Private Const DTXT_WAIT_COPY_CUSTOMER As String = "Wait customer copy..."
    Private Const DTXT_WAIT_CUSTOMERS_EXPORT As String = "Wait customer(s) export..."
    Private Const DTXT_WAIT_CUSTOMERS_IMPORT As String = "Wait customer(s) import..."
    Private Const DTXT_CUSTOMER_EXPORT As String = "Customer(s) export"
    Private Const DTXT_CUSTOMER_IMPORT As String = "Customer(s) import"
    ''' <summary>
    ''' {0} receives the product name in this message and in the export one below.
    ''' </summary>
    Private Const DTXT_IMPORT1_USINGDB As String = "You have selected the database currently in use from '{0}'.|Operation not allowed."
    Private Const DTXT_EXPORT_USINGDB As String = "You have selected the database currently in use from '{0}'.|Operation not allowed."

    Private Const DTXT_SCALE_IMPORT As String = "Scale import"
    Private Const DTXT_IMPORTSCALE_ERROR As String = "Import scale error"
    Private Const DTXT_SELECT_SCALE_CUSTOMER As String = "Select the customer to import the scale from"
    Private Const DTXT_IMPORT_SCALE As String = "Import scale"
    Private Const DTXT_SELECT_SCALE As String = "Select the scale to import"
    Private Const DTXT_SCALES As String = "SCALES"
    Private Const DTXT_WAIT_SCALE_IMPORT As String = "Wait scale import..."
    ''' <summary>
    ''' {0} receives the product name; shown when the chosen file's stored version compares higher
    ''' than the running one.
    ''' </summary>
    Private Const DTXT_IMPORTDB_NEWER As String = "The selected database has been updated by a more recent version of {0}." & vbNewLine & "The operation could not terminate successfully, continue anyway?"

    Private Const DTXT_UNDELETE As String = "Undelete selected customer"
    Private Const DTXT_ASK_UNDELETE As String = "Undelete the selected customer?"

    ''' <summary>
    ''' Raised by EditItem for a saved customer before saving; handlers report validity by setting
    ''' CustomerOk on the customer passed in.
    ''' </summary>
    Public Event CheckCustomer(ByVal cust As Customer)



    ''' <summary>
    ''' The scales of this customer, or with an id of 0 or more of that customer, in dmanager.
    ''' </summary>
    Default Public ReadOnly Property Item(ByVal dmanager As DataManager, Optional ByVal id As Integer = -1) As Scales
        Get
            ' Default indexer, so cust(dm) or cust(dm, id) reads a scale collection; it goes
            ' through Scales and so also replaces m_Scales.
            Return Scales(dmanager, id)
        End Get
    End Property

    Public Function GetScale(ByVal dmanager As DataManager, ByVal id As Integer) As Scales
        ' Same as Item: id -1 selects this customer's scales, id 0 or more selects that customer
        ' id, loaded through dmanager.
        Return Scales(dmanager, id)
    End Function

    Public ReadOnly Property Scales(Optional ByVal dmanager As DataManager = Nothing, Optional ByVal id As Integer = -1) As Scales
        Get
            ' Each read builds a fresh Scales from the database instead of reusing m_Scales, so
            ' counts and enumeration reflect the current rows. For example Scales(cu, 7) loads
            ' customer 7's scales through cu and leaves that collection in m_Scales.
            Dim mID As Integer = m_ID
            If (id >= 0) Then
                mID = id
            End If
            m_Scales = New Scales(mID, dmanager)
            Return m_Scales
        End Get
    End Property


    Public Property Name() As String
        Get
            Return m_Name
        End Get
        Set(ByVal Value As String)
            m_Name = Value
        End Set
    End Property

    Public Property Address() As String
        Get
            Return m_Address
        End Get
        Set(ByVal Value As String)
            m_Address = Value
        End Set
    End Property

    Public Property Location() As String
        Get
            Return m_Location
        End Get
        Set(ByVal Value As String)
            m_Location = Value
        End Set
    End Property

    Public Property Country() As String
        Get
            Return m_Country
        End Get
        Set(ByVal Value As String)
            m_Country = Value
        End Set
    End Property

    Public Property Email() As String
        Get
            Return m_Email
        End Get
        Set(ByVal Value As String)
            m_Email = Value
        End Set
    End Property

    Public Property Web() As String
        Get
            Return m_Web
        End Get
        Set(ByVal Value As String)
            m_Web = Value
        End Set
    End Property

    Public Property Phone() As String
        Get
            Return m_Phone
        End Get
        Set(ByVal Value As String)
            m_Phone = Value
        End Set
    End Property

    Public Property Notes() As String
        Get
            Return m_Notes
        End Get
        Set(ByVal Value As String)
            m_Notes = Value
        End Set
    End Property


    ''' <summary>
    ''' Setting ID points this object at another row; Save then updates that row instead of
    ''' inserting a new one.
    ''' </summary>
    Public Property ID() As Integer
        Get
            Return m_ID
        End Get
        Set(ByVal Value As Integer)
            m_ID = Value
        End Set
    End Property

    Public Property CreationDate() As DateTime
        Set(ByVal Value As DateTime)
            m_CreationDate = Value
        End Set
        Get
            Return m_CreationDate
        End Get
    End Property

    Public Property UpdateDate() As DateTime
        Set(ByVal Value As DateTime)
            m_UpdateDate = Value
        End Set
        Get
            Return m_UpdateDate
        End Get
    End Property

    ''' <summary>
    ''' A deleted customer is written with CST_DELETED TRUE, shown with image index 14, and offered
    ''' the undelete menu item.
    ''' </summary>
    Public Property Deleted() As Boolean
        Set(ByVal Value As Boolean)
            m_Deleted = Value
        End Set

        Get
            Return m_Deleted
        End Get
    End Property

    Public Property CustomerOk() As Boolean
        Set(ByVal Value As Boolean)
            m_CustomerOk = Value
        End Set

        Get
            Return m_CustomerOk
        End Get
    End Property


    '-2008- 
    Public Property IsSync() As Boolean
        Set(ByVal Value As Boolean)
            m_IsSync = Value
        End Set

        Get
            Return m_IsSync
        End Get
    End Property

    ''' <summary>
    ''' It saves data into the database
    ''' </summary>
    ''' <param name="dmanager">It allows to pass a custom DataManager and it's required for customer backup</param>
    ''' <param name="update_dates">Customer's creation and update date will be modified to the current one
    ''' </param>
    Public Function Save(Optional ByVal dmanager As DataManager = Nothing, Optional ByVal update_dates As Boolean = True) As Boolean

        Dim sq As String
        Dim mdmanager As DataManager

        ' Nothing here means the live database; whether a DataManager was passed also decides
        ' below whether dates are restamped and whether SetUpdateDate runs.
        If (dmanager Is Nothing) Then
            mdmanager = DataManager.getSingletonDataManager()
        Else
            mdmanager = dmanager
        End If

        Dim dc As DateTime
        Dim du As DateTime
        'when saved using a db manager different thant current one (usually copy from backup)
        'dates are kept unchanged
        If (dmanager Is Nothing) AndAlso (update_dates <> False) Then
            dc = DateTime.Now
            du = dc
        Else
            dc = m_CreationDate
            du = m_UpdateDate
        End If

        Dim creationDate As String
        Dim updateDate As String
        Dim vdeleted As String

        ' Dates go out as en-US month/day/year text to the minute inside # delimiters, the Access
        ' SQL date literal; seconds are dropped, so 14:37:52 is stored as 14:37.
        creationDate = dc.ToString("MM/dd/yyyy HH:mm", New System.Globalization.CultureInfo("en-US"))
        updateDate = du.ToString("MM/dd/yyyy HH:mm", New System.Globalization.CultureInfo("en-US"))
        vdeleted = IIf(m_Deleted, "TRUE", "FALSE")

        If m_ID = 0 Then
            ' Name, address, location, country and notes pass through CText.ToUnicode before
            ' FormatSQL, while email, web and phone get FormatSQL alone; RetrieveData and Retrieve
            ' apply CText.FromUnicode to the same five columns, so a change here must be mirrored
            ' there.
            sq = "INSERT INTO CUSTOMERS (CST_NAME, CST_ADDRESS, CST_LOCATION, CST_COUNTRY, CST_EMAIL, CST_WEB, CST_PHONE, CST_NOTES, CST_CREATION_DATE, CST_UPDATE_DATE, CST_DELETED) " & _
             "VALUES ( '" & mdmanager.FormatSQL(CText.ToUnicode(m_Name.ToString())) & "','" & mdmanager.FormatSQL(CText.ToUnicode(m_Address.ToString())) & "','" & _
                         mdmanager.FormatSQL(CText.ToUnicode(m_Location.ToString())) & "','" & mdmanager.FormatSQL(CText.ToUnicode(m_Country.ToString())) & "','" & _
                         mdmanager.FormatSQL(m_Email.ToString()) & "','" & mdmanager.FormatSQL(m_Web.ToString()) & "','" & mdmanager.FormatSQL(m_Phone.ToString()) & "','" & _
                         mdmanager.FormatSQL(CText.ToUnicode(m_Notes.ToString())) & "', " & "#" & creationDate & "#, #" & updateDate & "#, " & vdeleted & ")"
            If mdmanager.ExecuteCommand(sq) Then
                ' The new ID is read back as the highest ID in CUSTOMERS right after the insert,
                ' through the same DataManager the insert used.
                m_ID = CInt(mdmanager.ExecuteScalar("SELECT Max(ID) as MAXID From CUSTOMERS"))
                If (dmanager Is Nothing) Then
                    If update_dates Then
                        ' The in-memory dates are rebuilt with zero seconds so they equal what was
                        ' stored; SetUpdateDate then writes the current minute to the live row,
                        ' clears IsSync and tells the main form.
                        m_CreationDate = New DateTime(dc.Year, dc.Month, dc.Day, dc.Hour, dc.Minute, 0)
                        m_UpdateDate = New DateTime(dc.Year, dc.Month, dc.Day, dc.Hour, dc.Minute, 0)
                        SetUpdateDate()
                    End If
                End If

            Else
                ' Save reports failure only by throwing, with the DataManager's error text;
                ' callers such as ExportItem catch it, and a call that returns always returns
                ' True.
                Throw New System.Exception("Cannot Save Data!" & vbNewLine & "(" & DataManager.DBErrorMessage & ")" & vbNewLine)
            End If
        Else

            ' The update rewrites every column except CST_CREATION_DATE, so an existing row keeps
            ' its stored creation date whatever m_CreationDate holds.
            sq = "UPDATE CUSTOMERS SET CST_NAME = '" + mdmanager.FormatSQL(CText.ToUnicode(m_Name)) + "', " & _
                                           "CST_ADDRESS = '" & mdmanager.FormatSQL(CText.ToUnicode(m_Address.ToString())) + "', " & _
                                           "CST_LOCATION = '" & mdmanager.FormatSQL(CText.ToUnicode(m_Location.ToString())) & "', " & _
                                           "CST_COUNTRY = '" & mdmanager.FormatSQL(CText.ToUnicode(m_Country.ToString())) & "', " & _
                                           "CST_EMAIL = '" & mdmanager.FormatSQL(m_Email.ToString()) & "', " & _
                                           "CST_WEB = '" & mdmanager.FormatSQL(m_Web.ToString()) & "', " & _
                                           "CST_PHONE = '" & mdmanager.FormatSQL(m_Phone.ToString()) & "', " & _
                                           "CST_NOTES = '" & mdmanager.FormatSQL(CText.ToUnicode(m_Notes.ToString())) & "', " & _
                                           "CST_UPDATE_DATE = #" & updateDate & "#, " & _
                                           "CST_DELETED = " & vdeleted & _
                                           " WHERE ID = " + m_ID.ToString() + " "

            If mdmanager.ExecuteCommand(sq) Then
                If (dmanager Is Nothing) Then
                    If update_dates Then
                        ' Only the update date changes in memory here, to the minute, before
                        ' SetUpdateDate writes the current time again.
                        m_UpdateDate = New DateTime(dc.Year, dc.Month, dc.Day, dc.Hour, dc.Minute, 0)
                        SetUpdateDate()
                    End If
                End If
            Else
                Throw New System.Exception("Cannot Save Data!" & vbNewLine & "(" & DataManager.DBErrorMessage & ")" & vbNewLine)
            End If

        End If
        Return True
    End Function

    '-2008- ok
    Public Function SetUpdateDate() As Boolean
        ' Works only on the live database through the singleton DataManager, so it never touches
        ' an export target; for an unsaved customer with ID 0 it does nothing and returns False.
        Dim retval As Boolean = False
        If m_ID <> 0 Then
            Dim d As DateTime = DateTime.Now

            Dim updateDate As String
            updateDate = d.ToString("MM/dd/yyyy HH:mm", New System.Globalization.CultureInfo("en-US"))

            Dim dmanager As DataManager = DataManager.getSingletonDataManager()

            Dim sq As String = "UPDATE CUSTOMERS SET CST_UPDATE_DATE = #" & updateDate & "# WHERE ID = " + m_ID.ToString() + " "

            If dmanager.ExecuteCommand(sq) Then
                ' After a successful write the field gets the same minute, IsSync becomes False
                ' and the main form is told the new date; Save, DeleteItem and undelete all go
                ' through here.
                m_UpdateDate = New DateTime(d.Year, d.Month, d.Day, d.Hour, d.Minute, 0)
                m_IsSync = False
                Call MMain.nFMain.SetCustomerUpdateDate(Me, m_UpdateDate)
                retval = True
            End If
        End If
        Return retval
    End Function

    Public Function SetCreationDate(ByVal setdata As DateTime) As Boolean
        ' Writes the given moment as both creation and update date of the live row, truncated to
        ' the minute, and copies both into the fields only if the command succeeds; unlike
        ' SetUpdateDate it leaves IsSync and the main form untouched.
        Dim retval As Boolean = False
        If (m_ID <> 0) Then

            Dim d As DateTime = setdata
            Dim creationDate As String = d.ToString("MM/dd/yyyy HH:mm", New System.Globalization.CultureInfo("en-US"))

            Dim dmanager As DataManager = DataManager.getSingletonDataManager()
            Dim sq As String = "UPDATE CUSTOMERS SET CST_CREATION_DATE = #" & creationDate & "#, CST_UPDATE_DATE = #" & creationDate & "# WHERE ID = " + m_ID.ToString() + " "

            If dmanager.ExecuteCommand(sq) Then
                m_CreationDate = New DateTime(d.Year, d.Month, d.Day, d.Hour, d.Minute, 0)
                m_UpdateDate = New DateTime(d.Year, d.Month, d.Day, d.Hour, d.Minute, 0)
                retval = True
            End If
        End If
        Return retval
    End Function


    Public Overrides Sub CompileColumnHeader(ByVal LV As System.Windows.Forms.ListView)
        ' Sets four 150-pixel columns for the scale list: description, serial number, version and
        ' notes, in that order; these are not the ten values ListItem fills for the customer
        ' itself.
        LV.Columns.Clear()
        LV.Columns.Add(FMain.Dictionary.GetText("TXT_SCALE_DESCRIPTION", DTXT_SCALE_DESCRIPTION), 150, HorizontalAlignment.Left)
        LV.Columns.Add(FMain.Dictionary.GetText("TXT_SCALE_SN", DTXT_SCALE_SN), 150, HorizontalAlignment.Left)
        LV.Columns.Add(FMain.Dictionary.GetText("TXT_SCALE_VERSION", DTXT_SCALE_VERSION), 150, HorizontalAlignment.Left)
        LV.Columns.Add(FMain.Dictionary.GetText("TXT_DB_NOTES", DTXT_DB_NOTES), 150, HorizontalAlignment.Left)

    End Sub

    Public Overrides ReadOnly Property ListItem(Optional ByVal objroot As Object = Nothing) As System.Windows.Forms.ListViewItem
        Get
            ' Builds the customer's row: name as text, then address, location, country, phone,
            ' web, email, notes, creation and update date in local short formats; this order has
            ' to match the columns of the list that shows it.
            Dim LI As ListViewItem
            LI = New ListViewItem
            LI.Text = m_Name
            LI.SubItems.Add(m_Address)
            LI.SubItems.Add(m_Location)
            LI.SubItems.Add(m_Country)
            LI.SubItems.Add(m_Phone)
            LI.SubItems.Add(m_Web)
            LI.SubItems.Add(m_Email)
            LI.SubItems.Add(m_Notes)
            LI.SubItems.Add(m_CreationDate.ToShortDateString & " " & m_CreationDate.ToShortTimeString)
            LI.SubItems.Add(m_UpdateDate.ToShortDateString & " " & m_UpdateDate.ToShortTimeString)
            ' The deleted state takes precedence over the sync state when choosing the image.
            If (m_Deleted) Then
                LI.ImageIndex = 14
            Else

                '-2008- handle show of updated/not updated lines
                If MMain.nFMain.IsSynchronized AndAlso Not m_IsSync Then
                    LI.ImageIndex = 15
                Else
                    LI.ImageIndex = 1
                End If

            End If

            ' Tag holds the customer so a selected row leads back to this object.
            LI.Tag = Me
            Return LI
        End Get
    End Property

    Public Overrides ReadOnly Property Menu(Optional ByVal multi As Boolean = False) As System.Windows.Forms.ContextMenu
        Get

            ' A new menu is built on each read. With multi True only new scale, edit and copy are
            ' offered, since export and both imports act on one customer; undelete appears only
            ' for a deleted customer.
            Dim CM As New ContextMenu()

            CM.MenuItems.Add(FMain.Dictionary.GetText("TXT_NEW_SCALE", DTXT_NEW_SCALE), AddressOf m_MenuNew_Click)
            CM.MenuItems.Add(FMain.Dictionary.GetText("TXT_EDIT_CUSTOMER", DTXT_EDIT_CUSTOMER), AddressOf m_MenuEdit_Click)
            CM.MenuItems.Add(FMain.Dictionary.GetText("TXT_COPY_CUSTOMER", DTXT_COPY_CUSTOMER), AddressOf m_MenuCopy_Click)
            If (multi = False) Then CM.MenuItems.Add(FMain.Dictionary.GetText("TXT_EXPORT_CUSTOMER", DTXT_EXPORT_CUSTOMER), AddressOf m_MenuExport_Click)
            If (multi = False) Then CM.MenuItems.Add(FMain.Dictionary.GetText("TXT_IMPORT_CUSTOMER", DTXT_IMPORT_CUSTOMER), AddressOf m_MenuImport_Click)
            If (multi = False) Then CM.MenuItems.Add(FMain.Dictionary.GetText("TXT_IMPORT_SCALE", DTXT_IMPORT_SCALE), AddressOf m_MenuImportScale_Click)
            If (m_Deleted) Then CM.MenuItems.Add(FMain.Dictionary.GetText("TXT_UNDELETE", DTXT_UNDELETE), AddressOf m_MenuUndelete_Click)
            Return CM
        End Get
    End Property

    Private Sub m_MenuNew_Click(ByVal sender As Object, ByVal e As System.EventArgs)
        NewItem()
    End Sub

    Private Sub m_MenuEdit_Click(ByVal sender As Object, ByVal e As System.EventArgs)
        EditItem()
    End Sub

    Private Sub m_MenuCopy_Click(ByVal sender As Object, ByVal e As System.EventArgs)
        CopyItem()
    End Sub

    Private Sub m_MenuExport_Click(ByVal sender As Object, ByVal e As System.EventArgs)
        ExportItem()
    End Sub

    Private Sub m_MenuImport_Click(ByVal sender As Object, ByVal e As System.EventArgs)
        ImportItem()
    End Sub

    Private Sub m_MenuImportScale_Click(ByVal sender As Object, ByVal e As System.EventArgs)
        ImportScale()
    End Sub

    Private Sub m_MenuUndelete_Click(ByVal sender As Object, ByVal e As System.EventArgs)
        ' After confirmation clears the deleted flag in the live database, then stamps the update
        ' date and refreshes; if the command fails nothing changes in memory.
        If (MessageBox.Show(FMain.Dictionary.GetText("TXT_ASK_UNDELETE", DTXT_ASK_UNDELETE), Product.ProductName, MessageBoxButtons.YesNo, MessageBoxIcon.Question) = DialogResult.Yes) Then
            Dim sq As String = "UPDATE CUSTOMERS SET CST_DELETED = FALSE WHERE ID = " & m_ID.ToString
            Dim dmanager As DataManager = DataManager.getSingletonDataManager
            If (dmanager.ExecuteCommand(sq)) Then
                m_Deleted = False
                SetUpdateDate()
                OnRefresh()
            End If
        End If
    End Sub

    '-2008- homogeneous refresh in the dialog
    Public Overrides Function EditItem() As Boolean
        ' Loops on the edit dialog: a cancelled dialog returns False, an accepted one for a saved
        ' customer raises CheckCustomer and saves only if CustomerOk is then True, and a failed
        ' check reopens the dialog with the entered values.
        Dim ret As Boolean
        Dim ff As New FCustomer
        Dim reedit As Boolean
        Do

            reedit = False
            If (ff.EDIT(Me)) Then
                Dim valid As Boolean = True
                ' A customer with ID 0 is neither checked nor saved here; the accepted dialog only
                ' leads to a refresh.
                If Me.ID <> 0 Then
                    RaiseEvent CheckCustomer(Me)
                    ' If no handler sets CustomerOk, the value left by the previous check, or
                    ' False at first, decides.
                    valid = m_CustomerOk
                    If valid Then
                        Me.Save()
                    End If
                End If
                If valid Then
                    OnRefresh()
                    ret = True
                Else
                    reedit = True
                End If
            Else
                ret = False
            End If
        Loop While reedit

        Return ret

    End Function

    Public Overrides Function NewItem() As IBase
        Dim sc As Scale
        ' Creation is delegated to the current scale collection, so m_Scales must already be
        ' loaded by a read of Scales; OnAfterAdd runs only when a scale comes back.
        sc = m_Scales.NewItem
        If Not sc Is Nothing Then
            OnAfterAdd(sc)
        End If
        Return sc
    End Function

    Public Overrides Function CopyItem() As Boolean
        Dim nc As Customer
        ' The copy starts with ID 0 and this customer's fields, so after the edit dialog Save
        ' inserts it as a new row and, saving to the live database, replaces both copied dates
        ' with the current minute.
        nc = New Customer
        nc.Name = m_Name
        nc.Address = m_Address
        nc.Location = m_Location
        nc.Country = m_Country
        nc.Email = m_Email
        nc.Web = m_Web
        nc.Phone = m_Phone
        nc.Notes = m_Notes
        nc.CreationDate = m_CreationDate
        nc.UpdateDate = m_UpdateDate
        nc.Deleted = m_Deleted

        Dim rc As New FCustomer
        If (rc.EDIT(nc)) Then
            nc.Save()
            Dim ff As FWait
            ff = Nothing
            ' The wait form is shown only when there are scales to copy; each read of Scales
            ' reloads the collection from the database.
            If Me.Scales().Count > 0 Then
                ff = New FWait(FMain.Dictionary.GetText("TXT_WAIT_COPY_CUSTOMER", DTXT_WAIT_COPY_CUSTOMER), Me.Scales().Count)
                ff.Show()
            End If
            Application.DoEvents()
            Dim cn As Integer = 0
            For Each sc As Scale In Me.Scales()
                ' Each scale is copied under the new customer's ID; both DataManager arguments are
                ' Nothing here, unlike the export and import calls that pass a target or source.
                sc.CopyScale(nc.ID, Nothing, Nothing, "", "")
                cn = cn + 1
                ff.UpdateProgressBar(cn, -1)
            Next
            If Not ff Is Nothing Then
                ff.Close()
            End If
            ' OnAfterCopy receives the new customer once all its scales have been copied.
            OnAfterCopy(nc)
        End If
    End Function

    Public Overrides Function ExportItem() As Boolean
        ' Writes this customer and its scales to a new .mdb file chosen by the user, offered under
        ' the customer's name.
        Dim FD As New SaveFileDialog
        FD.Title = FMain.Dictionary.GetText("TXT_CUSTOMER_EXPORT", DTXT_CUSTOMER_EXPORT)
        FD.Filter = "MDB files (*.mdb)|*.mdb"
        FD.FileName = m_Name
        If (FD.ShowDialog = DialogResult.OK) Then
            Dim nm As String = FD.FileName
            Dim confpath As String = Configuration.DeSerializeConfiguration.DatabasePath
            ' The configured live database path is refused, compared as exact strings, so the
            ' export cannot delete and replace the open database.
            If (nm = confpath) Then
                MessageBox.Show(String.Format(FMain.Dictionary.GetText("TXT_EXPORT_USINGDB", DTXT_EXPORT_USINGDB), Product.ProductName), Product.ProductName, MessageBoxButtons.OK, MessageBoxIcon.Error)
                Return False
            End If
            Dim cu As DataManager = Nothing
            ' An existing target is deleted first; if that throws, the export ends with an error
            ' message and returns False.
            If (IO.File.Exists(nm)) Then
                Try
                    IO.File.Delete(nm)
                Catch ex As Exception
                    MessageBox.Show(FMain.Dictionary.GetText("TXT_EXPORTCUST_ERROR", DTXT_EXPORTCUST_ERROR), Product.ProductName, MessageBoxButtons.OK, MessageBoxIcon.Error)
                    Return False
                End Try
            End If
            ' The target is created as a copy of emptydb.md from the application folder; without
            ' that file the export stops with an error.
            If IO.File.Exists(Application.StartupPath & "\emptydb.md") Then
                Try
                    IO.File.Copy(Application.StartupPath & "\emptydb.md", nm)
                Catch ex As Exception
                    MessageBox.Show(FMain.Dictionary.GetText("TXT_EXPORTCUST_ERROR", DTXT_EXPORTCUST_ERROR), Product.ProductName, MessageBoxButtons.OK, MessageBoxIcon.Error)
                    Return False
                End Try
            Else
                MessageBox.Show(FMain.Dictionary.GetText("TXT_EXPORTCUST_ERROR", DTXT_EXPORTCUST_ERROR), Product.ProductName, MessageBoxButtons.OK, MessageBoxIcon.Error)
                Return False
            End If
            Try
                ' A second DataManager is opened on the new file; every write below goes to it,
                ' not to the live database.
                cu = New DataManager(nm)
            Catch ex As System.Exception
                MessageBox.Show(FMain.Dictionary.GetText("TXT_EXPORTCUST_ERROR", DTXT_EXPORTCUST_ERROR), Product.ProductName, MessageBoxButtons.OK, MessageBoxIcon.Error)
                Return False
            End Try
            Dim res As Boolean = True

            Dim nc As Customer
            ' A detached copy with ID 0 is saved so the row gets a fresh ID in the target file;
            ' passing cu keeps the original creation and update dates and skips SetUpdateDate.
            nc = New Customer
            nc.Name = m_Name
            nc.Address = m_Address
            nc.Location = m_Location
            nc.Country = m_Country
            nc.Email = m_Email
            nc.Web = m_Web
            nc.Phone = m_Phone
            nc.Notes = m_Notes
            nc.CreationDate = m_CreationDate
            nc.UpdateDate = m_UpdateDate
            nc.Deleted = m_Deleted
            Dim ff As FWait
            ff = Nothing
            If Me.Scales().Count > 0 Then
                ff = New FWait(FMain.Dictionary.GetText("TXT_WAIT_CUSTOMERS_EXPORT", DTXT_WAIT_CUSTOMERS_EXPORT), Me.Scales().Count)
                ff.Show()
            End If
            Application.DoEvents()
            Try

                Dim cc As Integer = 0

                nc.Save(cu)

                For Each sc As Scale In Me.Scales()
                    ' Scales are read from the live customer and copied through cu under the ID
                    ' the target file assigned.
                    sc.CopyScale(nc.ID, cu, Nothing, "", "")
                    cc = cc + 1
                    ff.UpdateProgressBar(cc, -1)
                Next
            Catch ex As System.Exception
                If Not ff Is Nothing Then
                    ff.Close()
                End If
                ff = Nothing
                MessageBox.Show(FMain.Dictionary.GetText("TXT_EXPORTCUST_ERROR", DTXT_EXPORTCUST_ERROR), Product.ProductName, MessageBoxButtons.OK, MessageBoxIcon.Error)
                res = False
            End Try
            If Not ff Is Nothing Then
                ff.Close()
            End If
            ' The target DataManager is closed after both success and a caught failure.
            cu.Close()
            Return res
        Else
            Return False
        End If
    End Function

    Public Function ExportCustomter(ByVal dmanager As DataManager) As Boolean

        ' Appends this customer to a DataManager the caller opened and keeps open; unlike
        ' ExportItem it creates no file and does not close the connection.
        Dim res As Boolean = True
        Dim nc As Customer
        nc = New Customer
        nc.Name = m_Name
        nc.Address = m_Address
        nc.Location = m_Location
        nc.Country = m_Country
        nc.Email = m_Email
        nc.Web = m_Web
        nc.Phone = m_Phone
        nc.Notes = m_Notes
        nc.CreationDate = m_CreationDate
        nc.UpdateDate = m_UpdateDate
        nc.Deleted = m_Deleted
        Dim ff As FWait
        ff = Nothing
        If Not m_Deleted Then  'exported deleted customer have no scales
            If Me.Scales().Count > 0 Then
                ff = New FWait(FMain.Dictionary.GetText("TXT_WAIT_CUSTOMERS_EXPORT", DTXT_WAIT_CUSTOMERS_EXPORT), Me.Scales().Count)
                ff.Show()
            End If
        End If
        Application.DoEvents()

        Try

            Dim cc As Integer = 0

            ' Saving through the caller's DataManager keeps the original dates and leaves nc.ID
            ' set to the ID in that database, which the scale copies below use.
            nc.Save(dmanager)
            If Not m_Deleted Then
                For Each sc As Scale In Me.Scales()
                    sc.CopyScale(nc.ID, dmanager, Nothing, "", "")
                    cc = cc + 1
                    ff.UpdateProgressBar(cc, -1)
                Next
            End If
        Catch ex As System.Exception
            If Not ff Is Nothing Then
                ff.Close()
            End If
            ff = Nothing
            MessageBox.Show(FMain.Dictionary.GetText("TXT_EXPORTCUST_ERROR", DTXT_EXPORTCUST_ERROR), Product.ProductName, MessageBoxButtons.OK, MessageBoxIcon.Error)
            res = False
        End Try

        If Not ff Is Nothing Then
            ff.Close()
        End If

        Return res

    End Function

    Public Function ImportCustomterScales(ByVal import_db As DataManager, ByVal id As Integer) As Integer
        ' Reads the scales of customer id from import_db and copies each into the live database
        ' under this customer's ID, returning how many there were; reading Scales this way also
        ' leaves m_Scales holding the import-side collection.
        Dim schs As Scales = Me.Scales(import_db, id)
        Dim count As Integer = schs.Items.Count
        Dim edb As DataManager = DataManager.getSingletonDataManager()
        Dim nf As Integer
        Dim ff As FWait
        If count > 0 Then

            nf = 1
            ff = New FWait(FMain.Dictionary.GetText("TXT_WAIT_CUSTOMERS_IMPORT", DTXT_WAIT_CUSTOMERS_IMPORT), count)
            ff.Show()
            Application.DoEvents()
            For Each sc As Scale In schs
                ' The arguments name the live database as target and import_db as source.
                sc.CopyScale(Me.ID, edb, import_db, "", "")
                ff.UpdateProgressBar(nf, -1)
                nf += 1
            Next
            ff.Close()
        End If
        Return count
    End Function

    Public Overrides Function ImportItem() As Boolean
        Dim FD As New OpenFileDialog
        FD.Title = FMain.Dictionary.GetText("TXT_CUSTOMER_IMPORT", DTXT_CUSTOMER_IMPORT)
        FD.Filter = "MDB file (*.mdb)|*.mdb"
        ' Confirmation comes before the file dialog because the import replaces this customer's
        ' fields and deletes all its scales.
        If (MessageBox.Show(FMain.Dictionary.GetText("TXT_ASK_IMPORT", DTXT_ASK_IMPORT), Product.ProductName, MessageBoxButtons.YesNo, MessageBoxIcon.Question) = DialogResult.No) Then
            Return False
        End If
        If (FD.ShowDialog = DialogResult.OK) Then
            Dim nm As String = FD.FileName
            If (IO.File.Exists(nm)) Then
                Dim conf As Configuration = Configuration.DeSerializeConfiguration()
                Dim confpath As String = conf.DatabasePath
                ' The live database path is refused, because the chosen file goes through Upgrades
                ' and is then overwritten with the saved copy.
                If (nm = confpath) Then
                    MessageBox.Show(String.Format(FMain.Dictionary.GetText("TXT_IMPORT1_USINGDB", DTXT_IMPORT1_USINGDB), Product.ProductName), Product.ProductName, MessageBoxButtons.OK, MessageBoxIcon.Error)
                    Return False
                End If
                Dim cu As DataManager
                Dim ret As Boolean = True

                Try
                    cu = New DataManager(nm)
                Catch ex As System.Exception
                    MessageBox.Show(FMain.Dictionary.GetText("TXT_IMPORTCUSTOMER_ERROR", DTXT_IMPORTCUSTOMER_ERROR), Product.ProductName, MessageBoxButtons.OK, MessageBoxIcon.Error)
                    Return False
                End Try

                Dim sq As String
                sq = "SELECT * FROM VERSION"
                ' Reads the first VERSION row of the chosen file; a null reader or an empty table
                ' skips the version check.
                Dim r As OleDbDataReader = cu.ExecuteQuery(sq)
                If r IsNot Nothing Then
                    If r.Read Then
                        Dim sv As String = r.Item("ST_VERSION").ToString
                        r.Close()
                        Dim cv As New System.Version(Application.ProductVersion)
                        ' Builds the running version as major.minor.build with two-digit minor and
                        ' build; version 9.5.3 gives 9.05.03, which PadVersionMajor turns into
                        ' 09.05.03 so the string comparison orders versions by number.
                        Dim ccv As String = IIf(cv.Major < 10, Format(cv.Major, "0"), Format(cv.Major, "00")) & "." & Format(cv.Minor, "00") & "." & Format(cv.Build, "00")
                        ' A newer file only warns: No closes the file and stops, Yes carries on
                        ' with the upgrade and import.
                        If PadVersionMajor(sv) > PadVersionMajor(ccv) Then
                            If MessageBox.Show(String.Format(FMain.Dictionary.GetText("TXT_IMPORTDB_NEWER", DTXT_IMPORTDB_NEWER), Product.ProductName), Product.ProductName, MessageBoxButtons.YesNo, MessageBoxIcon.Question) = DialogResult.No Then
                                cu.Close()
                                Return False
                            End If
                        End If

                    Else
                        r.Close()
                    End If
                End If

                ' The Log flag of the loaded configuration is set to False before the
                ' configuration is handed to Upgrades.
                conf.Log = False
                Dim up As New Upgrades(nm, conf, cu)
                Try
                    ' Process(True) runs against the chosen file; when Upgrade.SavedOldDb is set,
                    ' the file at Upgrade.SavedDb is copied back over it and deleted, here on
                    ' failure and again at the end, with errors during that restore ignored.
                    up.Process(True)
                Catch ex As System.Exception
                    cu.Close()
                    If Upgrade.SavedOldDb Then
                        Try
                            IO.File.Copy(Upgrade.SavedDb, nm, True)
                            IO.File.Delete(Upgrade.SavedDb)
                        Catch

                        End Try
                        Upgrade.SavedOldDb = False
                    End If

                    Return False
                End Try
                ' Loads the customers of the chosen file through cu.
                Dim cust_acq As New Customers(cu)

                If (cust_acq.Count > 0) Then
                    Dim actual_customer As Customer = Nothing
                    ' With several customers a single-choice list by name is shown; a cancelled or
                    ' empty choice leaves actual_customer Nothing and nothing is imported. With
                    ' exactly one customer it is taken without asking.
                    If cust_acq.Count > 1 Then
                        Dim ms As New FMultiSelect(FMain.Dictionary.GetText("TXT_SELECT_CUSTOMER", DTXT_SELECT_CUSTOMER))
                        Dim hd() As String = {FMain.Dictionary.GetText("TXT_CUSTOMERS", DTXT_CUSTOMERS)}
                        ms.Columns(hd)
                        Dim c1 As Customer
                        c1 = Nothing
                        For Each c1 In cust_acq
                            Dim em() As String = {c1.Name}
                            ms.AddElement(em, c1)
                        Next
                        ms.MultiSelect(False)
                        If (ms.Execute) Then
                            Dim sel() As Object = ms.GetSelected
                            If sel IsNot Nothing Then
                                actual_customer = DirectCast(sel(0), Customer)
                            End If
                        End If

                    Else
                        actual_customer = cust_acq.Item(0)
                    End If

                    Dim imp As Boolean = False

                    If actual_customer IsNot Nothing Then

                        If Me.Scales().Count > 0 Then
                            ' Scale IDs are collected first and deleted afterwards, because
                            ' DeleteItem removes each one from m_Scales and a collection cannot
                            ' change while it is being enumerated; raise_delete False suppresses
                            ' OnAfterDelete for each deletion.
                            Dim ids(Me.Scales.Count - 1) As Integer
                            Dim vinx As Integer = 0
                            Dim sx As Scale
                            For Each sx In Me.Scales()
                                ids(vinx) = sx.ID
                                vinx += 1
                            Next
                            Dim de_id As Integer
                            For Each de_id In ids
                                Call Me.DeleteItem(de_id, False)
                            Next
                        End If

                        Dim actual_customer_i As Customer
                        actual_customer_i = actual_customer
                        ' The descriptive fields and the update date come from the imported
                        ' customer; ID, creation date and deleted flag keep their current values.
                        Me.Name = actual_customer_i.Name
                        Me.Address = actual_customer_i.Address
                        Me.Location = actual_customer_i.Location
                        Me.Country = actual_customer_i.Country
                        Me.Email = actual_customer_i.Email
                        Me.Web = actual_customer_i.Web
                        Me.Phone = actual_customer_i.Phone
                        Me.Notes = actual_customer_i.Notes
                        Me.UpdateDate = actual_customer_i.UpdateDate
                        Dim ff As FWait = Nothing
                        Try
                            ' Saving with (Nothing, False) writes to the live database without
                            ' restamping, so a saved row takes the imported update date while the
                            ' UPDATE leaves its creation date alone.
                            Me.Save(Nothing, False)

                            ' Scales are read from the import file for the chosen customer and
                            ' copied one by one into the live database under this customer's ID.
                            Dim schs As Scales = actual_customer_i.Scales(cu)
                            Dim count As Integer = schs.Items.Count
                            Dim nf As Integer = 1

                            ff = New FWait(FMain.Dictionary.GetText("TXT_WAIT_CUSTOMERS_IMPORT", DTXT_WAIT_CUSTOMERS_IMPORT), count)
                            ff.Show()
                            Application.DoEvents()
                            For Each sc As Scale In schs
                                sc.CopyScale(Me.ID, Nothing, cu, "", "")
                                ff.UpdateProgressBar(nf, -1)
                                nf += 1
                            Next
                            imp = True
                            ff.Close()
                        Catch ex As System.Exception
                            If ff IsNot Nothing Then
                                ff.Close()
                            End If
                            MessageBox.Show(FMain.Dictionary.GetText("TXT_IMPORTCUSTOMER_ERROR", DTXT_IMPORTCUSTOMER_ERROR), Product.ProductName, MessageBoxButtons.OK, MessageBoxIcon.Error)
                        End Try
                    End If
                    If (imp) Then
                        OnRefresh()
                    End If

                    ret = imp

                Else
                    MessageBox.Show(FMain.Dictionary.GetText("TXT_NO_CUSTOMERS", DTXT_NO_CUSTOMERS), Product.ProductName, MessageBoxButtons.OK, MessageBoxIcon.Error)
                    ret = False
                End If
                ' The import file is closed before the saved copy, if any, is written back over
                ' it.
                cu.Close()

                If Upgrade.SavedOldDb Then
                    Try
                        IO.File.Copy(Upgrade.SavedDb, nm, True)
                        IO.File.Delete(Upgrade.SavedDb)
                    Catch

                    End Try
                    Upgrade.SavedOldDb = False
                End If

                Return ret

            Else
                MessageBox.Show(String.Format(FMain.Dictionary.GetText("TXT_NO_FILE_ERROR", DTXT_NO_FILE_ERROR), nm), Product.ProductName, MessageBoxButtons.OK, MessageBoxIcon.Error)
                Return False
            End If
        Else
            Return False
        End If
    End Function

    Friend Shared Function PadVersionMajor(ByVal v As String) As String
        ' Prefixes a zero when the first dot is at index 1, so a one-digit major part gets two
        ' digits: 9.05.03 becomes 09.05.03 and then compares below 10.01.00, whereas unpadded
        ' 9.05.03 compares above it. Other strings come back unchanged.
        If v.IndexOf("."c) = 1 Then Return "0" & v
        Return v
    End Function

    Public Overrides ReadOnly Property IDChild() As Integer
        Get
            Return m_ID
        End Get
    End Property


    Public Overrides Function DeleteItem(ByVal IDChild As Integer, Optional ByVal raise_delete As Boolean = True) As Boolean
        Dim sq As String
        ' Deletes the scale row with ID IDChild from the live database; on success it also drops
        ' it from m_Scales, stamps this customer's update date and raises OnAfterDelete unless
        ' raise_delete is False. A failed command returns False and changes nothing in memory.
        sq = "DELETE * From Scales WHERE ID = " & IDChild.ToString & " "
        Dim dmanager As DataManager = DataManager.getSingletonDataManager()
        If (dmanager.ExecuteCommand(sq)) Then
            m_Scales.RemoveItem(IDChild)
            SetUpdateDate()
            If raise_delete Then OnAfterDelete()
            Return True
        End If
        Return False
    End Function


    Public Overrides ReadOnly Property ListData() As Boolean
        Get
            Return True
        End Get
    End Property

    Public Overrides ReadOnly Property Node() As System.Windows.Forms.TreeNode
        Get

            ' Builds a new node on each read, tagged with this customer, with the same image rules
            ' as ListItem for both normal and selected state, and keeps it in m_Node.
            Dim tn As New TreeNode(m_Name)
            tn.Tag = Me

            If (m_Deleted) Then
                tn.ImageIndex = 14
                tn.SelectedImageIndex = 14
            Else

                If MMain.nFMain.IsSynchronized AndAlso Not m_IsSync Then
                    tn.ImageIndex = 15
                    tn.SelectedImageIndex = 15
                Else
                    tn.ImageIndex = 1
                    tn.SelectedImageIndex = 1
                End If


            End If

            m_Node = tn

            Return tn
        End Get
    End Property

    Public Overrides ReadOnly Property Items() As System.Collections.CollectionBase
        Get
            ' Goes through Scales, so the collection is reloaded and m_Scales replaced on every
            ' read.
            Return Me.Scales
        End Get
    End Property

    Public Overrides Function ToString() As String
        Return m_Name
    End Function

    Public Overrides ReadOnly Property VName() As String
        Get
            Return Name
        End Get
    End Property

    Public Sub RetrieveData()
        ' Reloads the fields from the live row of a saved customer; NULL dates or deleted flag
        ' leave the current values, and a missing row leaves every field as it was.
        If m_ID <> 0 Then
            Dim sq As String
            sq = "SELECT * From Customers WHERE ID = " & m_ID.ToString
            Dim dmanager As DataManager = DataManager.getSingletonDataManager()
            Dim r As OleDbDataReader = dmanager.ExecuteQuery(sq)
            If (r.Read) Then
                ' FromUnicode undoes the ToUnicode that Save applies to these five text columns.
                m_Name = CText.FromUnicode(r.Item("CST_NAME").ToString)
                m_Address = CText.FromUnicode(r.Item("CST_ADDRESS").ToString)
                m_Location = CText.FromUnicode(r.Item("CST_LOCATION").ToString)
                m_Country = CText.FromUnicode(r.Item("CST_COUNTRY").ToString)
                m_Email = r.Item("CST_EMAIL").ToString
                m_Web = r.Item("CST_WEB").ToString
                m_Phone = r.Item("CST_PHONE").ToString
                m_Notes = CText.FromUnicode(r.Item("CST_NOTES").ToString)
                If Not IsDBNull(r.Item("CST_CREATION_DATE")) Then
                    m_CreationDate = CDate(r.Item("CST_CREATION_DATE"))
                End If
                If Not IsDBNull(r.Item("CST_UPDATE_DATE")) Then
                    m_UpdateDate = CDate(r.Item("CST_UPDATE_DATE"))
                End If
                If Not IsDBNull(r.Item("CST_DELETED")) Then
                    m_Deleted = CBool(r.Item("CST_DELETED"))
                End If

            End If
            r.Close()
        End If
    End Sub

    Public Shared Function Retrieve(ByVal id As Integer, Optional ByVal dmanager As DataManager = Nothing) As Customer
        ' Returns a new Customer loaded through the given or the live DataManager, or Nothing when
        ' no row has that ID; CST_DELETED is not read here, so Deleted keeps its default False.
        Dim rc As Customer = Nothing
        Dim mdmanager As DataManager
        If dmanager Is Nothing Then
            mdmanager = DataManager.getSingletonDataManager()
        Else
            mdmanager = dmanager
        End If
        Dim sq As String
        sq = "SELECT * From Customers WHERE ID = " & id.ToString
        Dim r As OleDbDataReader = mdmanager.ExecuteQuery(sq)
        If (r.Read) Then
            rc = New Customer
            rc.ID = id
            rc.Name = CText.FromUnicode(r.Item("CST_NAME").ToString)
            rc.Address = CText.FromUnicode(r.Item("CST_ADDRESS").ToString)
            rc.Location = CText.FromUnicode(r.Item("CST_LOCATION").ToString)
            rc.Country = CText.FromUnicode(r.Item("CST_COUNTRY").ToString)
            rc.Email = r.Item("CST_EMAIL").ToString
            rc.Web = r.Item("CST_WEB").ToString
            rc.Phone = r.Item("CST_PHONE").ToString
            rc.Notes = CText.FromUnicode(r.Item("CST_NOTES").ToString)
            If Not IsDBNull(r.Item("CST_CREATION_DATE")) Then
                rc.CreationDate = CDate(r.Item("CST_CREATION_DATE"))
            End If
            If Not IsDBNull(r.Item("CST_UPDATE_DATE")) Then
                rc.UpdateDate = CDate(r.Item("CST_UPDATE_DATE"))
            End If
        End If
        r.Close()
        Return rc
    End Function

    Public Function ImportScale() As Boolean
        ' Copies one scale from a customer in another .mdb file into this customer, with the same
        ' live-path check, version warning, Upgrades run and final restore as ImportItem.
        Dim FD As New OpenFileDialog
        FD.Title = FMain.Dictionary.GetText("TXT_SCALE_IMPORT", DTXT_SCALE_IMPORT)
        FD.Filter = "MDB file (*.mdb)|*.mdb"

        If (FD.ShowDialog = DialogResult.OK) Then
            Dim nm As String = FD.FileName
            If (IO.File.Exists(nm)) Then
                Dim conf As Configuration = Configuration.DeSerializeConfiguration()
                Dim confpath As String = conf.DatabasePath
                If (nm = confpath) Then
                    MessageBox.Show(String.Format(FMain.Dictionary.GetText("TXT_IMPORT1_USINGDB", DTXT_IMPORT1_USINGDB), Product.ProductName), Product.ProductName, MessageBoxButtons.OK, MessageBoxIcon.Error)
                    Return False
                End If
                Dim cu As DataManager
                Dim ret As Boolean = True

                Try
                    cu = New DataManager(nm)
                Catch ex As System.Exception
                    MessageBox.Show(FMain.Dictionary.GetText("TXT_IMPORTSCALE_ERROR", DTXT_IMPORTSCALE_ERROR), Product.ProductName, MessageBoxButtons.OK, MessageBoxIcon.Error)
                    Return False
                End Try

                Dim sq As String
                sq = "SELECT * FROM VERSION"
                Dim r As OleDbDataReader = cu.ExecuteQuery(sq)
                If r IsNot Nothing Then
                    If r.Read Then
                        Dim sv As String = r.Item("ST_VERSION").ToString
                        r.Close()
                        Dim cv As New System.Version(Application.ProductVersion)
                        Dim ccv As String = IIf(cv.Major < 10, Format(cv.Major, "0"), Format(cv.Major.ToString, "00")) & "." & Format(cv.Minor, "00") & "." & Format(cv.Build, "00")
                        If PadVersionMajor(sv) > PadVersionMajor(ccv) Then
                            If MessageBox.Show(String.Format(FMain.Dictionary.GetText("TXT_IMPORTDB_NEWER", DTXT_IMPORTDB_NEWER), Product.ProductName), Product.ProductName, MessageBoxButtons.YesNo, MessageBoxIcon.Question) = DialogResult.No Then
                                cu.Close()
                                Return False
                            End If
                        End If
                    Else
                        r.Close()
                    End If
                End If

                conf.Log = False
                Dim up As New Upgrades(nm, conf, cu)
                Try
                    up.Process(True)
                Catch ex As System.Exception
                    cu.Close()
                    If Upgrade.SavedOldDb Then
                        Try
                            IO.File.Copy(Upgrade.SavedDb, nm, True)
                            IO.File.Delete(Upgrade.SavedDb)
                        Catch

                        End Try
                        Upgrade.SavedOldDb = False
                    End If

                    Return False
                End Try
                Dim cust_acq As New Customers(cu)
                If (cust_acq.Count > 0) Then

                    Dim actual_customer As Customer = Nothing
                    If cust_acq.Count > 1 Then
                        Dim ms As New FMultiSelect(FMain.Dictionary.GetText("TXT_SELECT_SCALE_CUSTOMER", DTXT_SELECT_SCALE_CUSTOMER))
                        Dim hd() As String = {FMain.Dictionary.GetText("TXT_CUSTOMERS", DTXT_CUSTOMERS)}
                        ms.Columns(hd)
                        Dim c1 As Customer
                        c1 = Nothing
                        For Each c1 In cust_acq
                            Dim em() As String = {c1.Name}
                            ms.AddElement(em, c1)
                        Next
                        ms.MultiSelect(False)
                        If (ms.Execute) Then
                            Dim sel() As Object = ms.GetSelected
                            If sel IsNot Nothing Then
                                actual_customer = DirectCast(sel(0), Customer)
                            End If
                        End If

                    Else
                        actual_customer = cust_acq.Item(0)
                    End If

                    Dim imp As Boolean = False
                    Dim itm As Scale = Nothing

                    If actual_customer IsNot Nothing Then
                        ' The chosen customer's scales are read from the import file; with several
                        ' a single-choice list by serial number is shown, with one it is taken
                        ' directly, and with none nothing is imported.
                        Dim schs As Scales = actual_customer.Scales(cu)
                        Dim count As Integer = schs.Items.Count
                        Dim sc1 As Scale = Nothing
                        If count > 1 Then
                            Dim ms As New FMultiSelect(FMain.Dictionary.GetText("TXT_SELECT_SCALE", DTXT_SELECT_SCALE))
                            Dim sh() As String = {FMain.Dictionary.GetText("TXT_SCALES", DTXT_SCALES)}
                            ms.Columns(sh)
                            Dim sc2 As Scale
                            sc2 = Nothing
                            For Each sc2 In schs
                                Dim s3() As String = {sc2.SN}
                                ms.AddElement(s3, sc2)
                            Next
                            ms.MultiSelect(False)
                            If (ms.Execute) Then
                                Dim sel() As Object = ms.GetSelected
                                If sel IsNot Nothing Then
                                    sc1 = DirectCast(sel(0), Scale)
                                End If
                            End If

                        ElseIf count = 1 Then
                            sc1 = schs.Item(0)
                        End If

                        If sc1 IsNot Nothing Then
                            Dim ff As FWait
                            ff = New FWait(FMain.Dictionary.GetText("TXT_WAIT_SCALE_IMPORT", DTXT_WAIT_SCALE_IMPORT), 1)
                            ' The wait form is attached to the scale through FormFWait before
                            ' copying, and after the copy the bar is moved to ff.Elements.
                            sc1.FormFWait = ff
                            ff.Show()
                            Application.DoEvents()
                            Try
                                ' CopyScale returns the new scale in the live database, which
                                ' OnAfterAdd receives when the copy succeeds.
                                itm = sc1.CopyScale(Me.ID, Nothing, cu, "", "")
                                ff.UpdateProgressBar(ff.Elements, -1)
                                imp = True
                            Catch ex As System.Exception
                                MessageBox.Show(FMain.Dictionary.GetText("TXT_IMPORTSCALE_ERROR", DTXT_IMPORTSCALE_ERROR), Product.ProductName, MessageBoxButtons.OK, MessageBoxIcon.Error)
                            End Try
                            ff.Close()
                        End If
                    End If
                    ' Only a successful copy raises OnAfterAdd; cancelled choices and failed
                    ' copies return False.
                    If (imp) Then
                        OnAfterAdd(itm)
                    End If

                    ret = imp

                Else
                    MessageBox.Show(FMain.Dictionary.GetText("TXT_NO_CUSTOMERS", DTXT_NO_CUSTOMERS), Product.ProductName, MessageBoxButtons.OK, MessageBoxIcon.Error)
                    ret = False
                End If
                ' The import file is closed first, then the saved copy, if any, is written back
                ' over it and removed; errors during that restore are ignored.
                cu.Close()

                If Upgrade.SavedOldDb Then
                    Try
                        IO.File.Copy(Upgrade.SavedDb, nm, True)
                        IO.File.Delete(Upgrade.SavedDb)
                    Catch

                    End Try
                    Upgrade.SavedOldDb = False
                End If

                Return ret
            Else
                MessageBox.Show(String.Format(FMain.Dictionary.GetText("TXT_NO_FILE_ERROR", DTXT_NO_FILE_ERROR), nm), Product.ProductName, MessageBoxButtons.OK, MessageBoxIcon.Error)
                Return False
            End If
        Else
            Return False
        End If
    End Function
End Class
