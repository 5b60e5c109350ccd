' Holds the Table records of one database and scale, loading them from the TABLES query in the
' constructor and stamping each with the collection's IDs as it is added. It also builds the tree
' node, list item and context menu that show the collection, with the menu's one entry leading to
' NewItem. DeleteItem changes the database first and touches the in-memory list only when that
' command succeeds, then refreshes the owning customer's update date through UpdateCustomerDate.
Imports System.Windows.Forms

Public Class Tables
    Inherits BaseCollection

    ''' <summary>
    ''' The six-argument Add copies both the database ID and the scale ID into each Table it
    ''' creates, while the single-argument Add copies only the database ID.
    ''' </summary>
    Private m_IDDatabase As Integer
    Private m_IDScale As Integer

    Const DTXT_NEW_DB As String = "New database"
    Const DTXT_DATABASES As String = "DATABASES"

#Region "Indexació"
    Default Public Property Item(ByVal Index As Integer) As Table

        Get
            ' An out-of-range Index throws from the underlying list, and an element that is not a
            ' Table fails the cast.
            Return CType(InnerList.Item(Index), Table)
        End Get
        Set(ByVal Value As Table)
            InnerList.Item(Index) = Value
        End Set
    End Property

    Public Sub Add(ByVal IDArchive As Integer, ByVal Name As String, _
        ByVal NMaxRecords As Integer, _
        ByVal RecordSize As Integer, ByVal Decimals As Integer, ByVal Index As Integer)
        Dim Item As Table = New Table

        ' Builds a Table from raw column values and links it back to this collection through
        ' Parent.
        Item.Name = Name
        Item.NMaxRecords = NMaxRecords
        Item.RecordSize = RecordSize
        Item.Decimals = Decimals
        Item.Index = Index
        Item.IDArchive = IDArchive
        Item.IDDatabase = m_IDDatabase
        Item.Parent = Me
        Item.IDScale = m_IDScale
        InnerList.Add(Item)
        Item = Nothing

    End Sub

    Public Sub Add(ByVal Value As Table)

        ' Only IDDatabase is overwritten here, so Parent and IDScale keep whatever the caller set.
        Value.IDDatabase = m_IDDatabase
        InnerList.Add(Value)

    End Sub

#End Region

#Region "Propietats Singleton"

    ''' <summary>Retorna el menú</summary>
    ''' <param name="multi">Indica si és un menú per a múltiples elements</param>
    ''' <returns>Retorna un menú "nou" traduït</returns>
    Overrides ReadOnly Property Menu(Optional multi As Boolean = False) As ContextMenu
        Get
            Dim contextMenu As ContextMenu

            ' A new menu is built on every read, and multi is not consulted, so single and
            ' multiple selections get the same entry.
            contextMenu = New ContextMenu()
            With contextMenu
                .MenuItems.Add(New MenuItem(FMain.Dictionary.GetText("TXT_NEW_DB", DTXT_NEW_DB), AddressOf m_MenuNew_Click))
            End With
            Return contextMenu
        End Get
    End Property

    Private Sub m_MenuNew_Click(ByVal sender As Object, ByVal e As System.EventArgs)

        NewItem()

    End Sub

#End Region

#Region "Constructor"

    Public Sub New(ByVal IDDatabase As Integer, ByVal IDScale As Integer)
        Dim RsDB As OleDb.OleDbDataReader = DataManager.getSingletonDataManager.ExecuteQuery("SELECT * From TABLES WHERE ID_DAT = " & IDDatabase & "")

        ' These must be set before the read loop, because each Add call copies them into the Table
        ' it creates.
        m_IDDatabase = IDDatabase
        m_IDScale = IDScale

        While RsDB.Read

            Add(CInt(RsDB("ID_ARC")), CText.FromUnicode(RsDB("ARC_NAME").ToString), CInt(RsDB("ARC_NREC")), CInt(RsDB("ARC_RECSIZE")), CInt(RsDB("ARC_DEC")), CInt(RsDB("ARC_INDEX")))

        End While

        RsDB.Close()

    End Sub


#End Region

#Region "Borrat / nou / guardar"


    Overrides ReadOnly Property ListItem(Optional ByVal objroot As Object = Nothing) As System.Windows.Forms.ListViewItem
        Get
            Dim item As New ListViewItem

            item.Text = FMain.Dictionary.GetText("TXT_DATABASES", DTXT_DATABASES)
            item.Tag = Me
            Return item

        End Get
    End Property

    ''' <summary>
    ''' The delete runs against the DATABASES table with IDChild. Only when the command reports
    ''' success is the list changed and the customer date refreshed, and the after-delete event is
    ''' raised unless raise_delete is False.
    ''' </summary>
    Public Overrides Function DeleteItem(ByVal IDChild As Integer, _
    Optional ByVal raise_delete As Boolean = True) As Boolean

        If DataManager.getSingletonDataManager.ExecuteCommand("DELETE * From DATABASES WHERE ID = " & _
        IDChild.ToString & " ") Then

            ' Scans from the end and stops at the first match, so only the last Table with that
            ' IDArchive is removed. When nothing matches, the list stays unchanged.
            For i As Integer = InnerList.Count - 1 To 0 Step -1
                If CType(InnerList.Item(i), Table).IDArchive = IDChild Then
                    InnerList.RemoveAt(i)
                    Exit For
                End If
            Next

            UpdateCustomerDate()

            If raise_delete Then OnAfterDelete()

            Return True

        Else

            Return False

        End If

    End Function


    Overrides Function NewItem() As IBase
        Dim Db As New Table

        ' When EditItem returns False, nothing is added, no event fires and the caller receives
        ' Nothing.
        If Db.EditItem Then
            Add(Db)
            OnAfterAdd(Db)
            NewItem = Db
        Else
            NewItem = Nothing
        End If

    End Function

    Overrides ReadOnly Property Node() As System.Windows.Forms.TreeNode
        Get
            Dim newNode As System.Windows.Forms.TreeNode

            newNode = New System.Windows.Forms.TreeNode(FMain.Dictionary.GetText("TXT_DATABASES", DTXT_DATABASES))
            newNode.Tag = Me
            newNode.ImageIndex = 9
            newNode.SelectedImageIndex = 9
            Return newNode
        End Get
    End Property


    ''' <summary>
    ''' The collection node reports that it can be neither deleted nor saved.
    ''' </summary>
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

    Public Property IDScale() As Integer
        Get
            Return m_IDScale
        End Get
        Set(ByVal value As Integer)
            m_IDScale = value
        End Set
    End Property

    Public Function UpdateCustomerDate() As Boolean
        Dim scl As Scale
        Dim cst As Customer
        Dim success = False

        ' For an Integer, Nothing means 0, so an IDScale of 0 skips the lookup and returns False.
        ' Otherwise the scale supplies the customer ID, and that customer's update date is set.
        If m_IDScale <> Nothing Then
            scl = New Scale(m_IDScale, Nothing)
            cst = Customer.Retrieve(scl.IDCST, Nothing)
            success = cst.SetUpdateDate()
        End If

        Return success
    End Function

#End Region

End Class
