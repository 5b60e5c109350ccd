' Holds the attachments of one scale, loaded at construction from the ATTACHMENT rows whose
' ATT_SCL equals the scale's ID. Both Add overloads save an attachment whose ID is 0 before
' storing it, so every new entry gets a database row, while loaded rows keep their IDs and are not
' re-saved. NewItem lets the user pick a file and DeleteItem removes the row before dropping the
' item from the list. The rest supplies the list columns, the group's own list item, tree node and
' context menu.
Imports System.Data.OleDb
Imports System.IO

Public Class Attachments
    Inherits BaseCollection

    Private m_Scale As Scale

    ''' <summary>
    ''' The cast assumes InnerList holds only Attachment objects, which the Add overloads ensure.
    ''' </summary>
    Default Public Property Item(ByVal Index As Integer) As Attachment
        Get
            Return CType(InnerList.Item(Index), Attachment)
        End Get
        Set(ByVal Value As Attachment)
            InnerList.Item(Index) = Value
        End Set
    End Property

    ''' <summary>
    ''' Linear scan returning the first attachment with the given ID, or Nothing when none is
    ''' loaded.
    ''' </summary>
    Public Function SeekItem(ByVal IDToSeek As Integer) As Attachment
        For Each edata As Attachment In InnerList
            If (edata.ID = IDToSeek) Then
                Return edata
            End If
        Next
        Return Nothing
    End Function

    Public Overloads Sub Add(ByVal description As String, ByVal size As Integer, ByVal type As String, _
        ByVal filepath As String, ByVal Scale As Scale, ByVal datetime As Date, Optional ByVal ID As Integer = 0)

        Dim att As New Attachment(ID, Scale, description, size, type, datetime, filepath)
        ' A nonzero ID means the row already exists, as for rows loaded in the constructor, so
        ' only ID 0 triggers a save.
        If (ID = 0) Then
            att.Save()
        End If
        InnerList.Add(att)
        att = Nothing
    End Sub

    Public Overloads Sub Add(ByVal Value As Attachment)
        If Value.ID = 0 Then
            Value.Save()
        End If
        InnerList.Add(Value)
    End Sub


    Private Const DTXT_DESCRIPTION As String = "File name"
    Private Const DTXT_DATETIME As String = "Date time"
    Private Const DTXT_SIZE As String = "Size"

    ''' <summary>
    ''' Builds the columns that match the three cells of Attachment.ListItem: name, date-time and
    ''' size.
    ''' </summary>
    Public Overrides Sub CompileColumnHeader(ByVal LV As ListView)
        LV.Columns.Clear()
        LV.Columns.Add(FMain.Dictionary.GetText("TXT_DESCRIPTION", DTXT_DESCRIPTION), 150, HorizontalAlignment.Left)
        LV.Columns.Add(FMain.Dictionary.GetText("TXT_DATETIME", DTXT_DATETIME), 300, HorizontalAlignment.Left)
        LV.Columns.Add(FMain.Dictionary.GetText("TXT_SIZE", DTXT_SIZE), 300, HorizontalAlignment.Left)
    End Sub

    Private Const DTXT_ATTACHMENTS As String = "ATTACHMENTS"
    Public Overrides ReadOnly Property ListItem(Optional ByVal objroot As Object = Nothing) As ListViewItem
        Get
            Dim retItem As New ListViewItem
            retItem.Text = FMain.Dictionary.GetText("TXT_ATTACHMENTS", DTXT_ATTACHMENTS)
            retItem.ImageIndex = 13
            retItem.Tag = Me
            Return retItem
        End Get
    End Property

    Private Const DTXT_ADD_ATTACHMENT As String = "Add attachment"
    Public Overrides ReadOnly Property Menu(Optional ByVal multi As Boolean = False) _
        As ContextMenu
        Get
            Dim newMenu As New ContextMenu()
            newMenu.MenuItems.Add(FMain.Dictionary.GetText("TXT_ADD_ATTACHMENT", DTXT_ADD_ATTACHMENT), _
                New EventHandler(AddressOf m_MenuNew_Click))
            Return newMenu
        End Get
    End Property

    Private Sub m_MenuNew_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)
        NewItem()
    End Sub

    Private Const DTXT_ATTACHMENT As String = "Attachment"
    Private Const DTXT_SELECT_ATTACHMENT As String = "Select attachment"

    ''' <summary>
    ''' Save is called before Add and sets the new ID, so Add sees a nonzero ID and does not save a
    ''' second time. When Save fails or the dialog is cancelled, nothing is added and Nothing is
    ''' returned.
    ''' </summary>
    Public Overrides Function NewItem() As IBase
        Dim ofDialog As New OpenFileDialog
        ofDialog.Filter = "All files (*.*)|*.*"
        ofDialog.Title = FMain.Dictionary.GetText("TXT_SELECT_ATTACHMENT", DTXT_SELECT_ATTACHMENT)
        If ofDialog.ShowDialog() = DialogResult.OK Then
            Dim fn As String = ofDialog.FileName
            Dim newatt As New Attachment()
            newatt.FilePath = fn
            newatt.AttScale = Me.m_Scale
            If newatt.Save() Then
                Me.Add(newatt)
                Me.OnAfterAdd(newatt)
                Return newatt
            End If
        End If
        Return Nothing
    End Function

    Public Sub New(ByVal Scale As Scale, Optional ByVal dm As DataManager = Nothing)
        Dim data_manager As DataManager
        If dm Is Nothing Then
            data_manager = DataManager.getSingletonDataManager()
        Else
            data_manager = dm
        End If

        m_Scale = Scale

        Dim strSQL As String
        Dim rsTable As OleDbDataReader
        ' Only metadata is loaded here, with the file bytes left in the database until SaveFile
        ' reads them. FromUnicode reverses the ToUnicode applied when Attachment.Save writes the
        ' text.
        strSQL = "SELECT * From ATTACHMENT WHERE ATT_SCL  = " & CStr(Scale.ID)
        rsTable = data_manager.ExecuteQuery(strSQL)
        Do While rsTable.Read()
            ' The empty file path and the existing ID make Add skip saving, so loading never
            ' writes to the database.
            Me.Add( _
                    CText.FromUnicode(rsTable("ATT_DESCRIPTION").ToString), _
                    CInt(rsTable("ATT_SIZE")), _
                    CText.FromUnicode(rsTable("ATT_TYPE").ToString), _
                    "", _
                    Scale, _
                    CDate(rsTable("ATT_DATETIME")), _
                    CInt(rsTable("ID")) _
            )
        Loop
        rsTable.Close()
    End Sub

    ''' <summary>
    ''' Always uses the singleton data manager. The list, the scale's customer date and the delete
    ''' event change only when the DELETE succeeds; otherwise the function falls through and returns
    ''' False.
    ''' </summary>
    Public Overrides Function DeleteItem(ByVal IDChild As Integer, _
                                         Optional ByVal raise_delete As Boolean = True) As Boolean
        Dim data_manager As DataManager = DataManager.getSingletonDataManager()
        Dim SQLCommand As String

        SQLCommand = "DELETE * From ATTACHMENT WHERE ID = " & IDChild.ToString & " "
        If (data_manager.ExecuteCommand(SQLCommand)) Then
            Me.InnerList.Remove(Me.SeekItem(IDChild))
            m_Scale.UpdateCustomerDate()
            If raise_delete Then
                Me.OnAfterDelete()
            End If
            Return True
        End If
    End Function

    Public ReadOnly Property Scale() As Scale
        Get
            Return m_Scale
        End Get
    End Property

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
            Dim retNode As New TreeNode(FMain.Dictionary.GetText("TXT_ATTACHMENTS", DTXT_ATTACHMENTS))
            retNode.Tag = Me
            retNode.ImageIndex = 13
            retNode.SelectedImageIndex = 13
            Return retNode
        End Get
    End Property
End Class
