' Loads the setups of one scale from the Setups table and keeps them in memory. It also supplies
' the tree node, list item, column headers and context menu that show them in the UI. A new setup
' goes from the menu through NewItem into the Setup's own editor, then into Add, which saves it
' when its ID is still 0, and then into OnAfterAdd. Deleting works the other way round: the
' database row goes first, and only if that succeeds is the item removed from the list and the
' scale notified.
Imports Dallaza
Imports System.Windows.Forms

''' <summary>
''' Collection of scale setups
''' </summary>
Public Class Setups
    Inherits BaseCollection
    ''' <summary>
    ''' Owning scale, set once in the constructor; NewItem binds each new setup to it and DeleteItem
    ''' calls back into it.
    ''' </summary>
    Private m_Scale As Scale
    'Dictionary constants
    Private Const DTXT_DB_NAME As String = "Name"
    Private Const DTXT_DB_NOTES As String = "Notes"
    Private Const DTXT_SETUPS As String = "SETUPS"
    Private Const DTXT_NEW_SETUP As String = "New setup"

    Default Public Overloads Property Item(ByVal Index As Integer) As Setup
        Get
            Return CType(InnerList.Item(Index), Setup)
        End Get
        Set(ByVal value As Setup)
            InnerList.Item(Index) = value
        End Set
    End Property

    ''' <summary>
    ''' Linear scan that returns the first setup with a matching ID, or Nothing when none matches;
    ''' DeleteItem relies on it.
    ''' </summary>
    Public Function SeekItem(ByVal IDToSeek As Integer) As Setup
        For Each setup As Setup In InnerList
            If setup.ID = IDToSeek Then
                Return setup
            End If
        Next
        Return Nothing
    End Function

    ''' <summary>
    ''' An ID of 0 marks a setup not yet stored, so Save runs before it is listed; a nonzero ID, as
    ''' the constructor passes for rows read from the database, adds it without saving.
    ''' </summary>
    Public Overloads Sub Add(ByVal Name As String, ByVal Value As String, ByVal Notes As String, ByVal Scale As Scale, Optional ByVal ID As Integer = 0, Optional ByVal scalever As String = "")
        Dim setp As New Setup
        setp.Name = Name
        setp.Value = Value
        setp.Scale = Scale
        setp.Notes = Notes
        setp.ID = ID
        setp.SetupScale = scalever
        If ID = 0 Then
            setp.Save()
        End If
        InnerList.Add(setp)
        setp = Nothing
    End Sub

    ''' <summary>
    ''' Same save rule as the other overload: only setups whose ID is still 0 are saved before being
    ''' listed.
    ''' </summary>
    Public Overloads Sub Add(ByVal Value As Setup)
        If Value.ID = 0 Then
            Value.Save()
        End If
        InnerList.Add(Value)
    End Sub

    Public Overrides Sub CompileColumnHeader(ByVal LV As ListView)
        ' Two columns, name at 150 pixels and notes at 300 pixels, rebuilt from scratch on each
        ' call.
        LV.Columns.Clear()
        LV.Columns.Add(FMain.Dictionary.GetText("TXT_DB_NAME", DTXT_DB_NAME), 150, HorizontalAlignment.Left)
        LV.Columns.Add(FMain.Dictionary.GetText("TXT_DB_NOTES", DTXT_DB_NOTES), 300, HorizontalAlignment.Left)
    End Sub

    Public Overloads Overrides ReadOnly Property ListItem(Optional ByVal objroot As Object = Nothing) As System.Windows.Forms.ListViewItem
        Get
            ' Tag holds this collection, so the list entry refers back to it; image index 3
            ' matches the tree node.
            Return New ListViewItem(FMain.Dictionary.GetText("TXT_SETUPS", DTXT_SETUPS)) With {.ImageIndex = 3, .Tag = Me}
        End Get
    End Property

    Public Overloads Overrides ReadOnly Property Menu(Optional ByVal multi As Boolean = False) As System.Windows.Forms.ContextMenu
        Get
            Dim M As New ContextMenu
            M.MenuItems.Add(FMain.Dictionary.GetText("TXT_NEW_SETUP", DTXT_NEW_SETUP), AddressOf m_MenuNew_Click)
            Return M
        End Get
    End Property

    Private Sub m_MenuNew_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)
        NewItem()
    End Sub

    ''' <summary>
    ''' The new setup is bound to this scale before editing; when EditItem returns False nothing is
    ''' added and Nothing is returned.
    ''' </summary>
    Public Overrides Function NewItem() As IBase
        Dim cln As New Setup With {.Scale = m_Scale}
        If cln.EditItem Then
            Add(cln)
            OnAfterAdd(cln)
            Return cln
        Else
            Return Nothing
        End If
    End Function

    Public Sub New(ByVal Scale As Scale)
        Dim DBSetups As DataManager = DataManager.getSingletonDataManager
        Dim Reader As OleDb.OleDbDataReader
        m_Scale = Scale
        ' Rows are filtered by the scale's ID and sorted by STP_NAME, so the list starts in name
        ' order; later additions are appended at the end.
        Reader = DBSetups.ExecuteQuery("SELECT * From Setups WHERE ID_SCL  = " & Scale.ID & " Order by  STP_NAME")
        While Reader.Read
            Dim sclvr As String = ""
            ' STP_SCLVER may be DBNull, in which case the scale version stays an empty string.
            If Not IsDBNull(Reader.Item("STP_SCLVER")) Then
                sclvr = CStr(Reader.Item("STP_SCLVER"))
            End If
            ' Name and notes pass through CText.FromUnicode while the value is taken as is; the
            ' row's ID is nonzero, so Add does not save it again.
            Add(CText.FromUnicode(Reader.Item("STP_NAME").ToString), Reader.Item("STP_VALUE").ToString, CText.FromUnicode(Reader.Item("STP_NOTES").ToString), Scale, CInt(Reader.Item("ID")), sclvr)
        End While
        Reader.Close()
    End Sub

    Public Overloads Overrides Function DeleteItem(ByVal IDChild As Integer, Optional ByVal raise_delete As Boolean = True) As Boolean
        Dim cmd As String = "DELETE " & "*" & " From " & "SETUPS" & " WHERE " & "ID" & " = " & IDChild.ToString & " "
        If DataManager.getSingletonDataManager.ExecuteCommand(cmd) Then
            ' The list changes only after the command succeeds; if no item has that ID, SeekItem
            ' returns Nothing and ArrayList.Remove leaves the list as it is.
            InnerList.Remove(SeekItem(IDChild))
            m_Scale.UpdateCustomerDate()
            ' Callers pass False to delete without raising OnAfterDelete.
            If raise_delete Then
                OnAfterDelete()
            End If
            Return True
        End If
        ' A failed command returns False and leaves the list and the scale untouched.
        Return False
    End Function

    Public ReadOnly Property Scale() As Scale
        Get
            Return m_Scale
        End Get
    End Property

    ''' <summary>
    ''' Fixed answers to the base collection: it lists data, but reports False for delete, save and
    ''' update.
    ''' </summary>
    Public Overrides ReadOnly Property ListData() As Boolean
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

    Public Overrides ReadOnly Property IsUpdatable() As Boolean
        Get
            Return False
        End Get
    End Property

    Public Overrides ReadOnly Property Node() As System.Windows.Forms.TreeNode
        Get
            ' Same caption and image index 3 as ListItem, with Tag pointing back to this
            ' collection.
            Return New TreeNode(FMain.Dictionary.GetText("TXT_SETUPS", DTXT_SETUPS)) With {.Tag = Me, .ImageIndex = 3, .SelectedImageIndex = 3}
        End Get
    End Property

End Class
