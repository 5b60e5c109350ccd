''' <summary>
''' Models the per-scale records of the DATABASES table. Database holds one row's name, notes and
''' owning scale ID, and Databases holds every row for one scale, loaded in ID order. Both work
''' through the shared DataManager: text goes through CText.ToUnicode and FormatSQL before SQL is
''' built, and through CText.FromUnicode when read back. A Database with ID 0 is new, so Save
''' inserts it, and Databases.Add saves such items before listing them. Each save or delete sets the
''' update date of the customer owning the scale, while sending and receiving a database's tables is
''' handed to FTable.
''' </summary>
Public Class Database : Inherits Base
    Private m_Name As String
    Private m_Notes As String = ""
    ''' <summary>
    ''' Built on the first read of Tables from the ID and IDScale current at that moment, then
    ''' cached.
    ''' </summary>
    Private m_Tables As Tables
    Private m_ID As Integer
    Private m_IDScale As Integer
    Dim m_Saved As Boolean

    Private Const DTXT_CANNOT_SAVE As String = "Cannot save data!"
    Private Const DTXT_DB_NAME As String = "Name"
    Private Const DTXT_EDIT_DB As String = "Edit selected database"
    Private Const DTXT_SEND_DB As String = "Send all the tables of the selected database"
    Private Const DTXT_SEND_DB_TO_ALL As String = "Send all the tables of the selected database to all the scales on the net"
    Private Const DTXT_RECEIVE_DB As String = "Receive all the tables of the selected database"

    Public Property Name() As String
        Get
            Return m_Name
        End Get
        Set(ByVal Value As String)
            m_Name = Value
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

    Public Property ID() As Integer
        Get
            Return m_ID
        End Get
        Set(ByVal Value As Integer)
            m_ID = Value
        End Set
    End Property

    Public Property IDScale() As Integer
        Get
            Return m_IDScale
        End Get
        Set(ByVal Value As Integer)
            m_IDScale = Value
        End Set
    End Property

    Public Property Tables() As Tables
        Get
            ' Later changes to ID or IDScale do not rebuild a cached Tables, so one read before
            ' Save keeps ID 0.
            If m_Tables Is Nothing Then
                m_Tables = New Tables(m_ID, m_IDScale)
            End If
            Return m_Tables
        End Get
        Set(ByVal Value As Tables)
            m_Tables = Value
        End Set
    End Property

    ''' <summary>
    ''' Writes the record and then refreshes the customer date; a failed write throws with the
    ''' localized message plus DBErrorMessage.
    ''' </summary>
    Public Sub Save()
        Dim update As String
        Dim dm As DataManager = DataManager.getSingletonDataManager()
        ' Empty notes are stored as SQL NULL rather than as an empty literal.
        Dim Notes As String = IIf(m_Notes = "", "NULL", "'" & dm.FormatSQL(CText.ToUnicode(m_Notes.ToString())) & "'")
        If m_Name.ToString = "" Then m_Name = "DB"
        If m_ID = 0 Then
            update = "INSERT INTO DATABASES (DAT_NAME, ID_SCL,  DAT_NOTES) VALUES ( '" & dm.FormatSQL(CText.ToUnicode(m_Name.ToString())) & "'," & m_IDScale.ToString() & "," & Notes & " )"
            If dm.ExecuteCommand(update) Then
                ' Takes the highest ID in the table as the new one, relying on the inserted row
                ' holding it; with IDs 3 and 7 present and the new row given 8, m_ID becomes 8.
                m_ID = CInt(dm.ExecuteScalar("SELECT Max(ID) as MAXID From DATABASES"))
            Else
                Throw New System.Exception(FMain.Dictionary.GetText("TXT_CANNOT_SAVE", DTXT_CANNOT_SAVE) & vbCrLf & "(" & DataManager.DBErrorMessage & ")" & vbCrLf)
            End If
        Else
            update = "UPDATE DATABASES SET DAT_NAME = '" & dm.FormatSQL(CText.ToUnicode(m_Name.ToString())) & "', ID_SCL = " & m_IDScale.ToString() & ", DAT_NOTES = " & Notes & " WHERE ID = " & m_ID.ToString() & " "
            ' ExecuteCommand reports False when no row matches, so updating an ID that is no
            ' longer stored also throws.
            If Not dm.ExecuteCommand(update) Then
                Throw New System.Exception(FMain.Dictionary.GetText("TXT_CANNOT_SAVE", DTXT_CANNOT_SAVE) & vbCrLf & "(" & DataManager.DBErrorMessage & ")" & vbCrLf)
            End If
        End If
        UpdateCustomerDate()
    End Sub

    Public Sub New()

    End Sub

    ''' <summary>
    ''' If no row has this ID, every field keeps its default and ID stays 0, so a later Save would
    ''' insert a new record.
    ''' </summary>
    Public Sub New(ByVal id As Integer, Optional ByVal dmanager As DataManager = Nothing)
        ' Imposta le proprietà in base ai valori dei campi nel record corrente.
        Dim sql As String = "SELECT * FROM DATABASES WHERE ID = " & id.ToString()
        Dim dm As DataManager
        If dmanager Is Nothing Then
            dm = DataManager.getSingletonDataManager()
        Else
            dm = dmanager
        End If
        Dim rdr As OleDb.OleDbDataReader = dm.ExecuteQuery(sql)
        If rdr.Read() Then
            m_ID = id
            m_IDScale = CInt(rdr("ID_SCL"))
            m_Name = CText.FromUnicode(rdr("DAT_NAME").ToString())
            ' A NULL DAT_NOTES reads as an empty string because DBNull converts to empty text,
            ' which Save writes back as NULL.
            m_Notes = CText.FromUnicode(rdr("DAT_NOTES").ToString())
        End If
        rdr.Close()
    End Sub

#Region "Ingerited methods"

    Public Overrides ReadOnly Property IDChild() As Integer
        Get
            Return m_ID
        End Get
    End Property

    Public Overrides Sub CompileColumnHeader(ByVal LV As System.Windows.Forms.ListView)
        LV.Columns.Clear()
        LV.Columns.Add(FMain.Dictionary.GetText("TXT_DB_NAME", DTXT_DB_NAME), 200, HorizontalAlignment.Left)
    End Sub

    ''' <summary>
    ''' Image index 9 is the same icon used by the tree node and by the Databases collection.
    ''' </summary>
    Public Overrides ReadOnly Property ListItem(Optional ByVal objroot As Object = Nothing) As System.Windows.Forms.ListViewItem
        Get
            Dim lsvi As New System.Windows.Forms.ListViewItem
            With lsvi
                .Text = m_Name
                .SubItems.Add(m_Notes)
                .ImageIndex = 9
                .Tag = Me
            End With
            Return lsvi
        End Get
    End Property

    ''' <summary>
    ''' A multiple selection gets no menu. The send-to-all entry appears only when the port found by
    ''' ScanPort reports Port 0 and Port232.Udp is True.
    ''' </summary>
    Public Overrides ReadOnly Property Menu(Optional ByVal multi As Boolean = False) As System.Windows.Forms.ContextMenu
        Get
            If Not multi Then
                Dim mn As New System.Windows.Forms.ContextMenu
                mn.MenuItems.Add(FMain.Dictionary.GetText("TXT_EDIT_DB", DTXT_EDIT_DB), New System.EventHandler(AddressOf m_MenuEdit_Click))
                mn.MenuItems.Add(FMain.Dictionary.GetText("TXT_SEND_DB", DTXT_SEND_DB), New System.EventHandler(AddressOf m_MenuSend_Click))
                Dim comScale As New ScanPort
                Dim SerialP As Dallaza.Communication.SerialPort = comScale.FoundSerialPort
                If SerialP.Port = 0 AndAlso SerialP.Port232.Udp Then
                    mn.MenuItems.Add(FMain.Dictionary.GetText("TXT_SEND_DB_TO_ALL", DTXT_SEND_DB_TO_ALL), New System.EventHandler(AddressOf m_MenuSendBroadcast_Click))
                End If
                mn.MenuItems.Add(FMain.Dictionary.GetText("TXT_RECEIVE_DB", DTXT_RECEIVE_DB), New System.EventHandler(AddressOf m_MenuReceive_Click))
                Return mn
            End If
            Return Nothing
        End Get
    End Property

    Private Sub m_MenuEdit_Click(ByVal sender As Object, ByVal e As System.EventArgs)
        ' Menu item click event handler.
        Me.EditItem()
    End Sub

    Private Sub m_MenuSend_Click(ByVal sender As Object, ByVal e As System.EventArgs)
        ' Menu item click event handler.
        Me.SendAll()
    End Sub

    Private Sub m_MenuSendBroadcast_Click(ByVal sender As Object, ByVal e As System.EventArgs)
        ' Menu item click event handler.
        Me.SendAll(True)
    End Sub

    Private Sub m_MenuReceive_Click(ByVal sender As Object, ByVal e As System.EventArgs)
        ' Menu item click event handler.
        Me.ReceiveAll()
    End Sub

    ''' <summary>
    ''' The lazily loaded tables are copied into an ArrayList for an FTable built for this
    ''' database's scale; broadcast selects the send-to-all path.
    ''' </summary>
    Private Sub SendAll(Optional ByVal broadcast As Boolean = False)
        Dim tables As New ArrayList
        For Each t As Table In Me.Tables
            tables.Add(t)
        Next
        Dim ftables As New FTable(m_IDScale)
        ftables.SendTables(m_Name, tables, MMain.nFMain, broadcast)
    End Sub

    Public Sub ReceiveAll(Optional ByVal ask_clear As Boolean = True)
        Dim tables As New ArrayList
        For Each t As Table In Me.Tables
            tables.Add(t)
        Next
        Dim ftables As New FTable(m_IDScale)
        ftables.ReceiveTables(m_Name, tables, ask_clear, MMain.nFMain)
    End Sub

    ''' <summary>
    ''' Raises OnRefresh only when FDatabase.EDIT returns True, and returns that same result.
    ''' </summary>
    Public Overrides Function EditItem() As Boolean
        Dim fdb As New FDatabase
        If fdb.EDIT(Me) Then
            OnRefresh()
            Return True
        Else
            Return False
        End If
    End Function

    Public Overrides ReadOnly Property ListData() As Boolean
        Get
            Return True
        End Get
    End Property
    Public Overrides ReadOnly Property Node() As System.Windows.Forms.TreeNode
        Get
            Dim n_node As New TreeNode(m_Name)
            n_node.Tag = Me
            n_node.ImageIndex = 9
            n_node.SelectedImageIndex = 9
            Return n_node
        End Get
    End Property


    Public Overrides ReadOnly Property Items() As System.Collections.CollectionBase
        Get
            Return Me.Tables
        End Get
    End Property

    Public Overrides ReadOnly Property CanAdd() As Boolean
        Get
            Return False
        End Get
    End Property

    Public Overrides ReadOnly Property VName() As String
        Get
            Return Name
        End Get
    End Property
#End Region

    ''' <summary>
    ''' Reads the scale ID stored in the row, which can differ from the in-memory IDScale until Save
    ''' runs.
    ''' </summary>
    Function MyScale() As Integer
        Dim sql As String
        sql = "SELECT ID_SCL FROM DATABASES WHERE ID = " & m_ID
        Return DataManager.getSingletonDataManager.ExecuteScalar(sql)
    End Function

    ''' <summary>
    ''' An IDScale of 0 equals Nothing, so no customer is touched and the result is False; otherwise
    ''' the customer found through Scale.IDCST gets its update date set.
    ''' </summary>
    Public Function UpdateCustomerDate() As Boolean
        Dim ret As Boolean = False
        If m_IDScale <> Nothing Then
            Dim scl As New Scale(m_IDScale, Nothing)
            ret = Customer.Retrieve(scl.IDCST, Nothing).SetUpdateDate()
        End If
        Return ret
    End Function

End Class

Public Class Databases : Inherits BaseCollection
    ''' <summary>
    ''' Scale whose databases this collection holds; both Add overloads copy it into the item.
    ''' </summary>
    Dim m_IDScale As Integer

    Private Const DTXT_DB_NAME As String = "Name"
    Private Const DTXT_DB_NOTES As String = "Notes"
    Private Const DTXT_NEW_DB As String = "New database"
    Private Const DTXT_DATABASES As String = "DATABASES"

    Default Public Property Item(ByVal Index As Integer) As Database
        Get
            Return CType(MyBase.InnerList.Item(Index), Database)
        End Get
        Set(ByVal Value As Database)
            MyBase.InnerList.Item(Index) = Value
        End Set
    End Property

    ''' <summary>
    ''' Linear search returning the first item with this ID, or Nothing when none matches.
    ''' </summary>
    Public Function SeekItem(ByVal IDToSeek As Integer) As Database
        Dim d As Database
        For Each d In InnerList
            If d.ID = IDToSeek Then Return d
        Next
        Return Nothing
    End Function

    ''' <summary>
    ''' An ID of 0 creates a new row through Save before listing the item; a non-zero ID, as the
    ''' constructor passes, writes nothing.
    ''' </summary>
    Public Overloads Sub Add(ByVal Name As String, ByVal Notes As String, Optional ByVal ID As Integer = 0)
        Dim d As Database
        d = New Database
        d.Name = Name
        d.Notes = Notes
        d.IDScale = m_IDScale
        d.ID = ID
        If ID = 0 Then d.Save()
        MyBase.InnerList.Add(d)
        d = Nothing
    End Sub
    Public Overloads Sub Add(ByVal Value As Database)
        ' The collection's scale overrides whatever scale the item carried.
        Value.IDScale = m_IDScale
        If Value.ID = 0 Then Value.Save()
        MyBase.InnerList.Add(Value)
    End Sub

#Region "Ingerited methods"
    Public Overrides Sub CompileColumnHeader(ByVal LV As System.Windows.Forms.ListView)
        LV.Columns.Clear()
        LV.Columns.Add(FMain.Dictionary.GetText("TXT_DB_NAME", DTXT_DB_NAME), 200, HorizontalAlignment.Left)
        LV.Columns.Add(FMain.Dictionary.GetText("TXT_DB_NOTES", DTXT_DB_NOTES), 300, HorizontalAlignment.Left)
    End Sub

    Public Overrides ReadOnly Property Menu(Optional ByVal multi As Boolean = False) As System.Windows.Forms.ContextMenu
        Get
            Dim mn As New ContextMenu()
            mn.MenuItems.Add(FMain.Dictionary.GetText("TXT_NEW_DB", DTXT_NEW_DB), New EventHandler(AddressOf m_MenuNew_Click))
            Return mn
        End Get
    End Property

    Private Sub m_MenuNew_Click(ByVal sender As Object, ByVal e As EventArgs)
        Me.NewItem()
    End Sub

    ''' <summary>
    ''' The scale is set before editing so that the dialog and the later Save use it; the item is
    ''' only added, and saved if still ID 0, when the dialog is confirmed.
    ''' </summary>
    Public Overrides Function NewItem() As IBase
        Dim newd As Database = New Database
        newd.IDScale = m_IDScale
        If newd.EditItem() Then
            Me.Add(newd)
            OnAfterAdd(newd)
            Return newd
        Else
            Return Nothing
        End If
    End Function

    Public Sub New(ByVal IDScale As Integer)
        Dim cmd As String = "SELECT * From DATABASES WHERE ID_SCL = " & IDScale & " Order by ID"
        Dim dm As DataManager = DataManager.getSingletonDataManager
        Dim rdr As System.Data.OleDb.OleDbDataReader
        rdr = dm.ExecuteQuery(cmd)
        ' Must be set before the loop, because each Add copies m_IDScale into the new Database.
        Me.m_IDScale = IDScale
        While rdr.Read()
            Add(CText.FromUnicode(rdr("DAT_NAME").ToString()), CText.FromUnicode(rdr("DAT_NOTES").ToString()), CInt(rdr("ID")))
        End While
        rdr.Close()
    End Sub

    Public Overrides ReadOnly Property ListItem(Optional ByVal objroot As Object = Nothing) As System.Windows.Forms.ListViewItem
        Get
            Dim n_lvi As New System.Windows.Forms.ListViewItem
            With n_lvi
                .Text = FMain.Dictionary.GetText("TXT_DATABASES", DTXT_DATABASES)
                .ImageIndex = 9
                .Tag = Me
            End With
            Return n_lvi
        End Get
    End Property

    ''' <summary>
    ''' The list is cleared only if the command reports affected rows, so with no stored databases
    ''' it returns False and the list stays as it is.
    ''' </summary>
    Public Function DeleteAll() As Boolean
        Dim cmd As String = "DELETE * From DATABASES WHERE ID_SCL = " & m_IDScale & " "
        If DataManager.getSingletonDataManager().ExecuteCommand(cmd) Then
            MyBase.InnerList.Clear()
            Me.UpdateCustomerDate()
            Me.OnRefresh()
            Return True
        End If
        Return False
    End Function

    ''' <summary>
    ''' The in-memory item is removed only after the row is deleted; when nothing is deleted the
    ''' function ends without a Return and yields False.
    ''' </summary>
    Public Overrides Function DeleteItem(ByVal IDChild As Integer, Optional ByVal raise_delete As Boolean = True) As Boolean
        Dim cmd As String = "DELETE * From DATABASES WHERE ID = " & IDChild.ToString() & " "
        If DataManager.getSingletonDataManager().ExecuteCommand(cmd) Then
            MyBase.InnerList.Remove(SeekItem(IDChild))
            Me.UpdateCustomerDate()
            If raise_delete Then Me.OnAfterDelete()
            Return True
        End If
    End Function

    ''' <summary>
    ''' Together these flags report that the collection supports adding only, with deleting, saving
    ''' and updating reported as unsupported.
    ''' </summary>
    Public Overrides ReadOnly Property CanDelete() As Boolean
        Get
            Return False
        End Get
    End Property

    Public Overrides ReadOnly Property CanAdd() As Boolean
        Get
            Return True
        End Get
    End Property

    Public Overrides ReadOnly Property CanSave() As Boolean
        Get
            Return False
        End Get
    End Property

    Public Overrides ReadOnly Property IsUpdatable() As Boolean
        Get
            Return False
        End Get
    End Property

    Public ReadOnly Property IDScale() As Integer
        Get
            Return m_IDScale
        End Get
    End Property

    Public Overrides ReadOnly Property Node() As System.Windows.Forms.TreeNode
        Get
            Dim n_node As New TreeNode(FMain.Dictionary.GetText("TXT_DATABASES", DTXT_DATABASES))
            n_node.Tag = Me
            n_node.ImageIndex = 9
            n_node.SelectedImageIndex = 9
            Return n_node
        End Get
    End Property

    ''' <summary>
    ''' Has no body, so it returns False.
    ''' </summary>
    Public Overrides Function CopyItem() As Boolean

    End Function
#End Region

    ''' <summary>
    ''' Same customer-date refresh as Database.UpdateCustomerDate, keyed on the collection's scale
    ''' and skipped with result False when the scale is 0.
    ''' </summary>
    Public Function UpdateCustomerDate() As Boolean
        Dim ret As Boolean = False
        If m_IDScale <> Nothing Then
            Dim scl As New Scale(m_IDScale, Nothing)
            ret = Customer.Retrieve(scl.IDCST, Nothing).SetUpdateDate()
        End If
        Return ret
    End Function
End Class
