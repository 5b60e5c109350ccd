''' <summary>
''' Declares the contract that an item shown in the program's tree must meet. It covers the item's
''' tree node and display name, how it fills list-view column headers and supplies its list row
''' under a given root, a context menu that may differ for a multiple selection, and its child
''' items. It also declares create, edit, copy, delete, import and export operations that answer
''' success as Boolean, flags saying which operations apply, RTF text, events raised after refresh,
''' delete, add and copy, and sending or receiving lists of items, optionally as broadcast.
''' </summary>
Public Interface IBase

#Region "Properties"

    ReadOnly Property VName() As String
    ReadOnly Property Node() As System.Windows.Forms.TreeNode
    Sub CompileColumnHeader(ByVal LV As System.Windows.Forms.ListView)
    ReadOnly Property Menu(Optional ByVal multi As Boolean = False) As System.Windows.Forms.ContextMenu
    ReadOnly Property IDChild() As Integer
    Function NewItem() As IBase
    Function EditItem() As Boolean
    Function ExportItem() As Boolean
    Function ImportItem() As Boolean
    Function CopyItem() As Boolean
    Function DeleteItem(ByVal IDChild As Integer, Optional ByVal raise_delete As Boolean = True) As Boolean
    Function ObjectType() As String
    ReadOnly Property ListData() As Boolean
    Property RtfData() As String
    ReadOnly Property CanAdd() As Boolean
    ReadOnly Property CanDelete() As Boolean
    ReadOnly Property IsUpdatable() As Boolean
    ReadOnly Property CanSave() As Boolean
    ''' <summary>
    ''' The children of the item, shown under its node.
    ''' </summary>
    ReadOnly Property Items() As System.Collections.CollectionBase
    ''' <summary>
    ''' The list row of the item under objroot; Nothing when it has none.
    ''' </summary>
    Default ReadOnly Property Item(ByVal objroot As Object) As System.Windows.Forms.ListViewItem
    Event Refresh()
    Event AfterDelete()
    Event AfterAdd(ByVal Item As IBase)
    Event AfterMultiAdd(ByVal Items As Collection)
    Event AfterCopy(ByVal Item As IBase)
    Event AfterCopyOtherParent(ByVal Item As IBase, ByVal ParentID As Integer)

#End Region

#Region "Methods"

    Function SendItem(ByVal itemstosend As System.Collections.ArrayList, Optional ByVal broadcast As Boolean = False) As Boolean
    Function ReceiveItem(ByVal itemstoreceive As System.Collections.ArrayList) As Boolean

#End Region

End Interface
