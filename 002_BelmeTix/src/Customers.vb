' Customers holds Customer objects in the inherited InnerList and supplies the list columns,
' context menu and tree node used to show them. The constructor loads customers from a DataManager
' ordered by name. Every customer added here gets its CheckCustomer event wired to a
' name-uniqueness test, whose result goes into CustomerOk. ImportItem opens another .mdb file,
' upgrades it, reads its customers through a second Customers instance, then stores the chosen
' ones and their scales in the current data. ExportItems goes the other way, writing the given
' customers and their scales into a fresh copy of an empty template database.
Imports System.Data.OleDb
Imports Dallaza

Public Class Customers
    Inherits BaseCollection

    ''' <summary>
    ''' These are fallback texts passed to FMain.Dictionary.GetText together with a key, and {0}
    ''' placeholders are filled by String.Format at the call site.
    ''' </summary>
    Private Const DTXT_CUSTOMERS As String = "CUSTOMERS"
    Private Const DTXT_NEW_CUSTOMER As String = "New customer"
    Private Const DTXT_IMPORT_CUSTOMERS As String = "Import customers"
    Private Const DTXT_DB_NAME As String = "Name"
    Private Const DTXT_ADDRESS As String = "Address"
    Private Const DTXT_LOCATION As String = "Location"
    Private Const DTXT_COUNTRY As String = "Country"
    Private Const DTXT_PHONE As String = "Phone"
    Private Const DTXT_WEB As String = "Web"
    Private Const DTXT_EMAIL As String = "Email"
    Private Const DTXT_DB_NOTES As String = "Notes"
    Private Const DTXT_IMPORTCUSTOMERS_ERROR As String = "Import customer(s) error"
    Private Const DTXT_NO_FILE_ERROR As String = "The file '{0}' does not exist"
    Private Const DTXT_NO_CUSTOMERS As String = "There are no customers in the selected file"
    Private Const DTXT_SELECT_CUSTOMERS As String = "Select the customers to import"
    Private Const DTXT_WAIT_LOAD As String = "Wait..."
    Private Const DTXT_EXPORTCUST_ERROR As String = "Export customer error"
    Private Const DTXT_WAIT_CUSTOMERS_IMPORT As String = "Wait customer(s) import..."
    Private Const DTXT_WAIT_CUSTOMERS_EXPORT As String = "Wait customer(s) export..."
    Private Const DTXT_CUSTOMER_EXPORT As String = "Customer(s) export"
    Private Const DTXT_CUSTOMER_IMPORT As String = "Customer(s) import"
    Private Const DTXT_IMPORT_USINGDB As String = "You have selected the database currently in use from '{0}'.|Use the copy customer function to copy a customer in the same database."
    Private Const DTXT_EXPORT_USINGDB As String = "You have selected the database currently in use from '{0}'.|Operation not allowed."
    Private Const DTXT_IMPORTDB_NEWER As String = "The selected database has been updated by a more recent version of {0}." + vbCrLf + "The operation could not terminate successfully, continue anyway?"
    Private Const DTXT_CUSTOMER_EXISTS As String = "The customer '{0}' already exists"
    Private Const DTXT_CUST_CREATION_DATE As String = "Created"
    Private Const DTXT_CUST_UPDATE_DATE As String = "Last update"

    ''' <summary>
    ''' Collects the customers stored by the most recent ImportItem run. It is recreated on each run
    ''' and handed to OnAfterMultiAdd when more than one customer was selected.
    ''' </summary>
    Private mCustomers As Collection

    ''' <summary>
    ''' The index is a position in InnerList, not a customer ID, and the getter relies on an
    ''' implicit cast to Customer. Use SeekItem to look a customer up by ID.
    ''' </summary>
    Default Public Property Item(ByVal Index As Integer) As Customer
        Get
            Return InnerList.Item(Index)
        End Get
        Set(ByVal value As Customer)
            InnerList.Item(Index) = value
        End Set
    End Property

    ''' <summary>
    ''' Linear scan that returns the first customer with a matching ID, or Nothing when none
    ''' matches. DeleteItem and SetAsDeleted locate their target through this method.
    ''' </summary>
    Public Function SeekItem(ByVal IDToSeek As Integer) As Customer
        For Each c As Customer In InnerList
            If c.ID = IDToSeek Then
                Return c
            End If
        Next
        Return Nothing
    End Function

    ''' <summary>
    ''' An ID of 0 marks a customer with no stored record, so Save is called before it is listed.
    ''' The constructor passes the database ID, which means loading never writes back.
    ''' </summary>
    Public Overloads Sub Add(ByVal Name As String, ByVal Address As String, ByVal Location As String, _
                ByVal Country As String, ByVal Email As String, ByVal Web As String, _
                ByVal Phone As String, ByVal Notes As String, ByVal creation_date As DateTime, ByVal update_date As DateTime, ByVal deleted As Boolean, ByVal issync As Boolean, Optional ByVal ID As Integer = 0)
        Dim newCust As New Customer
        newCust.Name = Name
        newCust.Address = Address
        newCust.Location = Location
        newCust.Country = Country
        newCust.Email = Email
        newCust.Web = Web
        newCust.Phone = Phone
        newCust.Notes = Notes
        newCust.CreationDate = creation_date
        newCust.UpdateDate = update_date
        newCust.Deleted = deleted
        newCust.IsSync = issync

        newCust.ID = ID
        ' Wiring the handler lets the customer ask this collection whether its edited name clashes
        ' with another entry.
        AddHandler newCust.CheckCustomer, AddressOf CheckEditedCustomer
        If ID = 0 Then
            newCust.Save()
        End If
        InnerList.Add(newCust)
        newCust = Nothing
    End Sub

    ''' <summary>
    ''' NewItem saves before calling this overload, so the save here only runs if the ID is still 0
    ''' at that point. Here the handler is attached after the save, whereas the other overload
    ''' attaches it before.
    ''' </summary>
    Public Overloads Sub Add(ByVal Value As Customer)
        If Value.ID = 0 Then
            Value.Save()
        End If
        AddHandler Value.CheckCustomer, AddressOf CheckEditedCustomer
        InnerList.Add(Value)
    End Sub

    ''' <summary>
    ''' Rebuilds all ten columns from scratch, with widths in pixels. Each caption is localized, and
    ''' the constant is used when the dictionary has no entry for the key.
    ''' </summary>
    Public Overrides Sub CompileColumnHeader(ByVal LV As System.Windows.Forms.ListView)
        LV.Columns.Clear()
        LV.Columns.Add(FMain.Dictionary.GetText("TXT_DB_NAME", DTXT_DB_NAME), 100, HorizontalAlignment.Left)
        LV.Columns.Add(FMain.Dictionary.GetText("TXT_ADDRESS", DTXT_ADDRESS), 150, HorizontalAlignment.Left)
        LV.Columns.Add(FMain.Dictionary.GetText("TXT_LOCATION", DTXT_LOCATION), 100, HorizontalAlignment.Left)
        LV.Columns.Add(FMain.Dictionary.GetText("TXT_COUNTRY", DTXT_COUNTRY), 100, HorizontalAlignment.Left)
        LV.Columns.Add(FMain.Dictionary.GetText("TXT_PHONE", DTXT_PHONE), 100, HorizontalAlignment.Left)
        LV.Columns.Add(FMain.Dictionary.GetText("TXT_WEB", DTXT_WEB), 100, HorizontalAlignment.Left)
        LV.Columns.Add(FMain.Dictionary.GetText("TXT_EMAIL", DTXT_EMAIL), 100, HorizontalAlignment.Left)
        LV.Columns.Add(FMain.Dictionary.GetText("TXT_DB_NOTES", DTXT_DB_NOTES), 150, HorizontalAlignment.Left)
        LV.Columns.Add(FMain.Dictionary.GetText("TXT_CUST_CREATION_DATE", DTXT_CUST_CREATION_DATE), 150, HorizontalAlignment.Left)
        LV.Columns.Add(FMain.Dictionary.GetText("TXT_CUST_UPDATE_DATE", DTXT_CUST_UPDATE_DATE), 150, HorizontalAlignment.Left)
    End Sub

    Public Overrides ReadOnly Property Menu(Optional ByVal multi As Boolean = False) As System.Windows.Forms.ContextMenu
        Get
            ' A new ContextMenu is built on every read, and its two items call NewItem and
            ' ImportItem.
            Dim conMenu As New ContextMenu
            With conMenu
                .MenuItems.Add(FMain.Dictionary.GetText("TXT_NEW_CUSTOMER", DTXT_NEW_CUSTOMER), AddressOf m_MenuNew_Click)
                .MenuItems.Add(FMain.Dictionary.GetText("TXT_IMPORT_CUSTOMERS", DTXT_IMPORT_CUSTOMERS), AddressOf m_MenuImport_Click)
            End With
            Return conMenu
        End Get
    End Property

    Private Sub m_MenuNew_Click(ByVal sender As Object, ByVal e As System.EventArgs)
        Me.NewItem()
    End Sub

    Private Sub m_MenuImport_Click(ByVal sender As Object, ByVal e As System.EventArgs)
        Me.ImportItem()
    End Sub

    ''' <summary>
    ''' Handler for Customer.CheckCustomer: the verdict is stored on the customer itself, so the
    ''' caller that raised the event can refuse a duplicate name.
    ''' </summary>
    Private Sub CheckEditedCustomer(ByVal c As Customer)
        c.CustomerOk = CheckCustomer(c)
    End Sub

    ''' <summary>
    ''' A clash needs the same Name and a different ID, which keeps an item from matching itself.
    ''' For example, a new customer with ID 0 named "Acme" clashes with a listed "Acme" of ID 5. Two
    ''' unsaved items that both have ID 0 never flag each other. Only the first clash is reported in
    ''' a message box.
    ''' </summary>
    Private Function CheckCustomer(ByVal c As Customer) As Boolean
        For Each cst As Customer In Me.InnerList
            If cst.Name = c.Name AndAlso cst.ID <> c.ID Then
                MessageBox.Show(String.Format(FMain.Dictionary.GetText("TXT_CUSTOMER_EXISTS", DTXT_CUSTOMER_EXISTS), c.Name), Product.ProductName, MessageBoxButtons.OK, MessageBoxIcon.Error)
                Return False
            End If
        Next
        Return True
    End Function

    ''' <summary>
    ''' Tests every pair once, ignoring IDs, and stops at the first equal names. With three items
    ''' the pairs are (0,1), (0,2) and (1,2). A list of zero or one item returns True.
    ''' </summary>
    Public Function CheckCustomers() As Boolean
        Dim result As Boolean = True
        If Me.InnerList.Count > 1 Then
            For i As Integer = 0 To Me.InnerList.Count - 2
                For j As Integer = i + 1 To Me.InnerList.Count - 1
                    Dim temp1 As Customer = CType(Me.InnerList.Item(i), Customer)
                    Dim temp2 As Customer = CType(Me.InnerList.Item(j), Customer)
                    If temp1.Name = temp2.Name Then
                        result = False
                        Exit For
                    End If
                Next
                If Not result Then
                    Exit For
                End If
            Next
        End If
        Return result
    End Function

    ''' <summary>
    ''' The edit dialog reopens on the same object after a duplicate name, so the values already
    ''' entered are kept. Cancelling the dialog returns Nothing, and a unique name is saved, listed
    ''' and announced through OnAfterAdd.
    ''' </summary>
    Public Overrides Function NewItem() As IBase
        Dim c As New Customer
        Dim repeat As Boolean
        Do
            repeat = False
            If c.EditItem Then
                If CheckCustomer(c) Then
                    c.Save()

                    Add(c)
                    MyBase.OnAfterAdd(c)
                    Return c
                Else
                    repeat = True
                End If
            Else
                Return Nothing
            End If
        Loop While repeat
        Return Nothing
    End Function

    ''' <summary>
    ''' Flow: pick a file, refuse the database in use, open it, warn if its stored version is newer,
    ''' upgrade it, let the user choose customers, copy them with their scales, and finally restore
    ''' the file's pre-upgrade copy. The result is True only if at least one customer was stored.
    ''' </summary>
    Public Overrides Function ImportItem() As Boolean
        Dim OFD As New OpenFileDialog
        OFD.Title = FMain.Dictionary.GetText("TXT_CUSTOMER_IMPORT", DTXT_CUSTOMER_IMPORT)
        OFD.Filter = "MDB file (*.mdb)|*.mdb"
        If OFD.ShowDialog = Windows.Forms.DialogResult.OK Then
            Dim fl As String = OFD.FileName
            If IO.File.Exists(fl) Then
                'If OK -> Import
                Dim myConfig As Configuration = Configuration.DeSerializeConfiguration()
                Dim myPath As String = myConfig.DatabasePath
                If fl = myPath Then
                    MessageBox.Show(String.Format(FMain.Dictionary.GetText("TXT_IMPORT_USINGDB", DTXT_IMPORT_USINGDB), Product.ProductName), Product.ProductName, MessageBoxButtons.OK, MessageBoxIcon.Error)
                    Return False
                End If
                Dim mdb As DataManager
                Dim result As Boolean = True
                'STEP 1. update db
                Try
                    ' A file that DataManager cannot open ends the import with a generic error
                    ' before anything is changed.
                    mdb = New DataManager(fl)
                Catch ex As Exception
                    MessageBox.Show(FMain.Dictionary.GetText("TXT_IMPORTCUSTOMERS_ERROR", DTXT_IMPORTCUSTOMERS_ERROR), Product.ProductName, MessageBoxButtons.OK, MessageBoxIcon.Error)
                    Return False
                End Try
                ' When the query gives no reader or no row, the version check is skipped and the
                ' upgrade still runs.
                Dim s As String = "SELECT * FROM VERSION"
                Dim reader As OleDbDataReader = mdb.ExecuteQuery(s)
                If Not reader Is Nothing Then
                    If reader.Read Then
                        'long comparison
                        Dim stversion As String = reader("ST_VERSION").ToString
                        reader.Close()
                        Dim appVers As New System.Version(Application.ProductVersion)
                        Dim sAppVer As String = CStr(IIf(appVers.Major < 10, Format(appVers.Major, "0"), Format(appVers.Major.ToString, "00"))) & "." & Format(appVers.Minor, "00") & "." & Format(appVers.Build, "00")
                        ' This is a string comparison, character by character, not a numeric one,
                        ' with a one-digit major padded to two, so "10.00.00" > "9.05.00" holds.
                        ' Answering No leaves the file untouched and aborts.
                        If Customer.PadVersionMajor(stversion) > Customer.PadVersionMajor(sAppVer) Then
                            If MessageBox.Show(String.Format(FMain.Dictionary.GetText("TXT_IMPORTDB_NEWER", DTXT_IMPORTDB_NEWER), Product.ProductName), Product.ProductName, MessageBoxButtons.YesNo, MessageBoxIcon.Question) = Windows.Forms.DialogResult.No Then
                                mdb.Close()
                                Return False
                            End If
                        End If
                    Else
                        reader.Close()
                    End If
                End If
                Dim myupgrade As Upgrades
                ' Logging is switched off on the configuration object that is handed to Upgrades
                ' for this foreign file.
                myConfig.Log = False
                myupgrade = New Upgrades(fl, myConfig, mdb)
                Try
                    ' Process upgrades the import file in place. On failure, a saved pre-upgrade
                    ' copy, if Upgrade.SavedOldDb says one exists, is copied back over the file
                    ' and then deleted; errors during that restore are swallowed and the flag is
                    ' reset.
                    myupgrade.Process(True)
                Catch ex As Exception
                    mdb.Close()
                    If Upgrade.SavedOldDb Then
                        Try
                            'retrieve old db steps up to failed step processing
                            IO.File.Copy(Upgrade.SavedDb, fl, True)
                            IO.File.Delete(Upgrade.SavedDb)
                        Catch ex1 As Exception

                        End Try
                        Upgrade.SavedOldDb = False
                    End If
                    Return False
                End Try
                '--------------------------------------------
                Dim cc As New Customers(mdb)
                Dim sel As Object() = Nothing
                ' With several customers the user picks them in FMultiSelect, and cancelling
                ' leaves sel as Nothing, which imports nothing. A single customer is taken without
                ' asking.
                If cc.Count > 0 Then
                    If cc.Count > 1 Then
                        Dim fs As New FMultiSelect(FMain.Dictionary.GetText("TXT_SELECT_CUSTOMERS", DTXT_SELECT_CUSTOMERS))
                        Dim hdr As String() = {FMain.Dictionary.GetText("TXT_CUSTOMERS", DTXT_CUSTOMERS)}
                        fs.Columns(hdr)
                        For Each c As Customer In cc
                            Dim elm As String() = {c.Name}
                            fs.AddElement(elm, c)
                        Next
                        If fs.Execute Then
                            sel = fs.GetSelected
                        End If
                    Else
                        ReDim sel(0)
                        sel(0) = cc(0)
                    End If
                    Dim HasToRefresh As Boolean = False
                    If Not sel Is Nothing Then
                        mCustomers = New Collection
                        ' The progress bar gets ten units per customer. For example, for the
                        ' second customer (actual = 1) with four scales, after the third scale
                        ' perc is 0.75 and r is 7.5 + 10, which becomes 18 on conversion to
                        ' Integer. A customer with no scales skips the inner loop, so n = 0 is
                        ' never divided by.
                        Dim tot As Integer = sel.Length * 10
                        Dim actual As Integer = 0
                        Dim fw As New FWait(FMain.Dictionary.GetText("TXT_WAIT_CUSTOMERS_IMPORT", DTXT_WAIT_CUSTOMERS_IMPORT), tot)
                        fw.Show()
                        Application.DoEvents()
                        Try
                            ' The ID is cleared so Save writes a new record, and the ID left
                            ' afterwards becomes newid. The old ID must be restored before c(mdb,
                            ' -1) so that the scales are read from the import file under their
                            ' original key. Each scale is then copied under newid.
                            For Each c As Customer In sel
                                Dim id As Integer = c.ID
                                c.ID = 0
                                c.Save()
                                Dim newid As Integer = c.ID
                                c.ID = id
                                Dim custScales As Scales = c(mdb, -1)
                                Dim n As Integer = custScales.Items.Count
                                Dim sc_actual As Integer = 1
                                For Each sc As Scale In custScales
                                    sc.CopyScale(newid, Nothing, mdb)
                                    Dim perc As Double = sc_actual / n
                                    sc_actual += 1
                                    Dim r As Integer = perc * 10 + actual * 10
                                    fw.UpdateProgressBar(r)
                                Next
                                ' Only after the scales are copied does the customer take its new
                                ' ID. Me.Add then sees a nonzero ID, so it hooks the handler
                                ' without saving again.
                                c.ID = newid
                                mCustomers.Add(c)

                                Me.Add(c)
                                HasToRefresh = True
                                actual += 1
                            Next
                        Catch ex As Exception
                            MessageBox.Show(FMain.Dictionary.GetText("TXT_IMPORTCUSTOMERS_ERROR", DTXT_IMPORTCUSTOMERS_ERROR), Product.ProductName, MessageBoxButtons.OK, MessageBoxIcon.Error)
                        End Try
                        fw.Close()

                    End If
                    ' A multi-selection raises OnAfterMultiAdd with the stored customers and then
                    ' refreshes. A single selection raises OnAfterAdd for it.
                    If HasToRefresh Then
                        If sel.Length > 1 Then
                            MyBase.OnAfterMultiAdd(mCustomers)
                            MyBase.OnRefresh()
                        Else
                            MyBase.OnAfterAdd(sel(0))
                        End If
                    End If
                    result = HasToRefresh
                Else
                    MessageBox.Show(FMain.Dictionary.GetText("TXT_NO_CUSTOMERS", DTXT_NO_CUSTOMERS), Product.ProductName, MessageBoxButtons.OK, MessageBoxIcon.Error)
                    result = False
                End If
                ' The import file is closed before its pre-upgrade copy is restored, so the user's
                ' file ends up as it was before the upgrade step.
                mdb.Close()
                If Upgrade.SavedOldDb Then
                    Try
                        'retrieve old db
                        IO.File.Copy(Upgrade.SavedDb, fl, True)
                        IO.File.Delete(Upgrade.SavedDb)
                    Catch ex As Exception

                    End Try
                    Upgrade.SavedOldDb = False
                End If
                Return result
            Else
                MessageBox.Show(String.Format(FMain.Dictionary.GetText("TXT_NO_FILE_ERROR", DTXT_NO_FILE_ERROR), fl), Product.ProductName, MessageBoxButtons.OK, MessageBoxIcon.Error)
                Return False
            End If
        Else
            Return False
        End If
    End Function

    ''' <summary>
    ''' With synchronization on, customers whose update date is later than LAST_SYNC get IsSync
    ''' False. The comparison is strict, so an equal time counts as synced. A null LAST_SYNC falls
    ''' back to a fixed early date, so every customer updated after that date is unsynced.
    ''' </summary>
    Public Sub New(ByVal mdb As DataManager)

        Dim tm As Date
        If MMain.nFMain.IsSynchronized Then
            Dim strsync As String = "SELECT LAST_SYNC FROM VERSION"
            Dim objsync As Object = mdb.ExecuteScalar(strsync)
            If Not IsDBNull(objsync) Then
                tm = CType(objsync, Date)
            Else
                tm = New Date(1970, 1, 1)
            End If
        End If
        ' Rows flagged deleted are loaded too, with Deleted set. Null creation and update dates
        ' get the fixed fallback date, and a null deleted flag reads as False.
        Dim src As OleDb.OleDbDataReader = mdb.ExecuteQuery("SELECT * From Customers Order by CST_NAME")
        While src.Read
            'default creation and modification date
            'old customers 
            Dim crtdate As DateTime
            If Not IsDBNull(src("CST_CREATION_DATE")) Then
                crtdate = src("CST_CREATION_DATE")
            Else
                crtdate = New DateTime(1970, 1, 1)
            End If
            Dim uptdate As DateTime
            If Not IsDBNull(src("CST_UPDATE_DATE")) Then
                uptdate = src("CST_UPDATE_DATE")
            Else
                uptdate = New DateTime(1970, 1, 1)
            End If
            Dim deleted As Boolean
            If Not IsDBNull(src("CST_DELETED")) Then
                deleted = CType(src("CST_DELETED"), Boolean)
            Else
                deleted = False
            End If
            Dim isSync As Boolean = True
            If MMain.nFMain.IsSynchronized Then

                If uptdate > tm Then
                    isSync = False
                End If
            End If
            ' Name, address, location, country and notes pass through CText.FromUnicode, while
            ' email, web and phone are taken as stored. The row ID is passed so that Add does not
            ' save.
            Me.Add(CText.FromUnicode(src("CST_NAME").ToString), CText.FromUnicode(src("CST_ADDRESS").ToString), CText.FromUnicode(src("CST_LOCATION").ToString), _
                     CText.FromUnicode(src("CST_COUNTRY").ToString), src("CST_EMAIL").ToString, src("CST_WEB").ToString, _
                     src("CST_PHONE").ToString, CText.FromUnicode(src("CST_NOTES").ToString), crtdate, uptdate, deleted, _
                     isSync, src("ID"))
        End While
        src.Close()

    End Sub

    Public Overrides Function DeleteItem(ByVal IDChild As Integer, Optional ByVal raise_delete As Boolean = True) As Boolean
        ' This is a hard delete through the singleton DataManager, and the ID is an Integer, so
        ' the built SQL holds only its digits. The list entry is removed only when the command
        ' reports success, and raise_delete = False suppresses OnAfterDelete.
        If DataManager.getSingletonDataManager.ExecuteCommand("DELETE From Customers WHERE ID = " & IDChild.ToString & " ") Then
            InnerList.Remove(SeekItem(IDChild))
            If raise_delete Then
                OnAfterDelete()
            End If
            Return True
        Else
            Return False
        End If
    End Function

    Public Overrides ReadOnly Property IsUpdatable() As Boolean
        Get
            Return False
        End Get
    End Property

    Public Overrides ReadOnly Property CanAdd() As Boolean
        Get
            Return True
        End Get
    End Property

    Public Overrides ReadOnly Property CanDelete() As Boolean
        Get
            Return False
        End Get
    End Property

    Public Overrides ReadOnly Property CanSave() As Boolean
        Get
            Return False
        End Get
    End Property

    Public Overrides ReadOnly Property Node() As System.Windows.Forms.TreeNode
        Get
            ' Tag points back to this collection so that code handling the tree node can reach it.
            ' A new node is built on every read.
            Dim n As New TreeNode(FMain.Dictionary.GetText("TXT_CUSTOMERS", DTXT_CUSTOMERS))
            n.Tag = Me
            n.ImageIndex = 0
            n.SelectedImageIndex = 0
            Return n
        End Get
    End Property
    ''' <summary>
    ''' Sets customer as deleted
    ''' </summary>
    Public Function SetAsDeleted(ByVal id As Integer, Optional ByVal dm As DataManager = Nothing) As Boolean
        ' A soft delete: the row stays in the database with CST_DELETED set, and the customer
        ' stays in this list. The optional dm targets another database, with the singleton used by
        ' default. The customer must be present in this list.
        Dim workdm As BelmeTix.DataManager
        If dm Is Nothing Then
            workdm = DataManager.getSingletonDataManager()
        Else
            workdm = dm
        End If
        Dim s As String = "UPDATE CUSTOMERS SET CST_DELETED = TRUE WHERE ID = " & id.ToString
        If workdm.ExecuteCommand(s) Then
            Dim c As Customer = CType(Me.InnerList(Me.InnerList.IndexOf(SeekItem(id))), Customer)
            ' After a successful update, the in-memory customer is kept in step with the database:
            ' its node icon index changes, Deleted is set, its update date is refreshed and
            ' OnAfterDelete is raised.
            c.Node.SelectedImageIndex = 14
            c.Node.ImageIndex = 14
            c.Deleted = True
            c.SetUpdateDate()
            OnAfterDelete()

            Return True
        Else
            Return False
        End If
    End Function
    ''' <summary>
    ''' Shared, so it works on any Collection of Customer. It refuses the database in use, removes
    ''' any existing target file, copies emptydb.md from the startup folder as the target, then
    ''' opens it. Any failure in these steps shows the same export error and returns False.
    ''' </summary>
    Public Shared Function ExportItems(ByVal custs As Collection) As Boolean
        Dim OFD As New SaveFileDialog
        OFD.Title = FMain.Dictionary.GetText("TXT_CUSTOMER_EXPORT", DTXT_CUSTOMER_EXPORT)
        OFD.Filter = "MDB files (*.mdb)|*.mdb"
        Dim result As Boolean
        If OFD.ShowDialog = Windows.Forms.DialogResult.OK Then
            Dim fl As String = OFD.FileName

            'Check if we're trying to export the file database
            Dim myConfig As Configuration = Configuration.DeSerializeConfiguration
            Dim myPath As String = myConfig.DatabasePath
            If fl = myPath Then
                MessageBox.Show(String.Format(FMain.Dictionary.GetText("TXT_EXPORT_USINGDB", DTXT_EXPORT_USINGDB), Product.ProductName), Product.ProductName, MessageBoxButtons.OK, MessageBoxIcon.Error)
                Return False
            End If

            If IO.File.Exists(fl) Then
                Try
                    IO.File.Delete(fl)
                Catch ex As Exception
                    MessageBox.Show(FMain.Dictionary.GetText("TXT_EXPORTCUST_ERROR", DTXT_EXPORTCUST_ERROR), Product.ProductName, MessageBoxButtons.OK, MessageBoxIcon.Error)
                    Return False
                End Try
            End If
            If IO.File.Exists(Application.StartupPath & "\emptydb.md") Then
                'Copy The empty DB
                Try
                    IO.File.Copy(Application.StartupPath & "\emptydb.md", fl)
                Catch ex As Exception
                    MessageBox.Show(FMain.Dictionary.GetText("TXT_EXPORTCUST_ERROR", DTXT_EXPORTCUST_ERROR), Product.ProductName, MessageBoxButtons.OK, MessageBoxIcon.Error)
                    Return False
                End Try
            Else
                MessageBox.Show(FMain.Dictionary.GetText("TXT_EXPORTCUST_ERROR", DTXT_EXPORTCUST_ERROR), Product.ProductName, MessageBoxButtons.OK, MessageBoxIcon.Error)
                Return False
            End If
            Dim mdb As DataManager
            Try
                mdb = New DataManager(fl)
            Catch ex As Exception
                MessageBox.Show(FMain.Dictionary.GetText("TXT_EXPORTCUST_ERROR", DTXT_EXPORTCUST_ERROR), Product.ProductName, MessageBoxButtons.OK, MessageBoxIcon.Error)
                Return False
            End Try
            Dim result0 As Boolean = True
            Dim fw As FWait = Nothing
            Dim tot As Integer = custs.Count * 10
            Dim actual As Integer = 0
            fw = New FWait(FMain.Dictionary.GetText("TXT_WAIT_CUSTOMERS_EXPORT", DTXT_WAIT_CUSTOMERS_EXPORT), tot)
            fw.Show()
            Application.DoEvents()
            'Insert And update
            For Each c As Customer In custs
                Dim exc As New Customer
                exc.Name = c.Name
                exc.Address = c.Address
                exc.Location = c.Location
                exc.Country = c.Country
                exc.Email = c.Email
                exc.Web = c.Web
                exc.Phone = c.Phone
                exc.Notes = c.Notes
                Try
                    exc.Save(mdb)
                    Dim n As Integer = c(Nothing, -1).Count
                    Dim sc_actual As Integer = 0
                    For Each s As Scale In c(Nothing, -1)
                        s.CopyScale(exc.ID, mdb)
                        sc_actual += 1
                        ' Same ten-units-per-customer scale as the import. For example, for the
                        ' third customer (actual = 2) with two scales, after the first scale r is
                        ' 0.5 × 10 + 20 = 25.
                        Dim r As Integer = sc_actual / n * 10 + actual * 10
                        fw.UpdateProgressBar(r)
                    Next
                Catch ex As Exception
                    If Not fw Is Nothing Then
                        fw.Close()
                    End If
                    fw = Nothing
                    MessageBox.Show(FMain.Dictionary.GetText("TXT_EXPORTCUST_ERROR", DTXT_EXPORTCUST_ERROR), Product.ProductName, MessageBoxButtons.OK, MessageBoxIcon.Error)
                    result0 = False
                    Exit For
                End Try
                actual += 1
            Next
            If Not fw Is Nothing Then fw.Close()
            mdb.Close()
            result = result0
        Else
            result = False
        End If
        Return result
    End Function

End Class
