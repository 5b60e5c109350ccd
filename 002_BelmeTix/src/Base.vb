' Supplies two do-nothing default implementations of the IBase contract that concrete elements
' override selectively: Base keeps its children in a separate ObjectCollection field, while
' BaseCollection derives from CollectionBase and is itself the child list. In both, every Boolean
' action function has an empty body and so returns False. Display members return Nothing or an
' empty string, and the permission flags allow add, delete and update but not save. VB lets only
' the declaring class raise its events, so subclasses signal changes by calling the matching On
' methods. The default Item property forwards to the overridable ListItem, so overriding ListItem
' alone changes what the indexer yields.
Imports Dallaza.Dictionary

Public Class Base
    Implements IBase
    Implements System.IDisposable


    ''' <summary>
    ''' Child elements of this object; Items hands it to IBase callers and Dispose disposes it, so
    ''' it must not be set to Nothing before either runs.
    ''' </summary>
    Protected m_items As New ObjectCollection

    ' Evento Refresh dev'essere raised solamente sull'oggetto management. Qualsiasi modifica fatta direttamente sull'oggetto DA normale
    ' (quindi semplici proprietà) dovranno essere automaticamente rese visibili nel management.
    Public Overridable Sub OnRefresh()
        ' Refresh can only be raised inside Base, so derived classes call this method instead;
        ' with no handlers attached, nothing happens.
        RaiseEvent Refresh()
    End Sub

#Region " Public Declarations "


    ' Nome legato alla visualizzazione (nome elemento / padre)
    Public Overridable ReadOnly Property VName() As String Implements IBase.VName
        Get
            ' Without an override the display name is an empty string.
            Return ""
        End Get
    End Property

    ' Main List column name
    Public Overridable Sub CompileColumnHeader(ByVal LV As System.Windows.Forms.ListView) Implements IBase.CompileColumnHeader
        '
    End Sub

    ' Copia l'elemento in memoria in nuovo oggetto e ne restituce il cursore
    Public Overridable Function CopyItem() As Boolean Implements IBase.CopyItem
        '
    End Function

    ' Cancella l'elemento con indice specificato
    Public Overridable Function DeleteItem(ByVal IDChild As Integer, Optional ByVal raise_delete As Boolean = True) As Boolean Implements IBase.DeleteItem
        '
    End Function

    ' Edita l'elemento
    Public Overridable Function EditItem() As Boolean Implements IBase.EditItem
        '
    End Function

    ' Importa l'elemento in memoria in ObjectCollection
    Public Overridable Function ExportItem() As Boolean Implements IBase.ExportItem
        '
    End Function

    ' Importa l'elemento
    Public Overridable Function ImportItem() As Boolean Implements IBase.ImportItem
        '
    End Function

    ' Id dell'elemento scelto da ObjectCollection.
    Public Overridable ReadOnly Property IDChild() As Integer Implements IBase.IDChild
        Get
            ' Without an override every instance reports ID 0.
            Return 0
        End Get
    End Property

    ' Se ritorna  True allora l'oggetto ha i dati tabellati, quindi IRowCollection!! Altrimenti è False.
    Public Overridable ReadOnly Property ListData() As Boolean Implements IBase.ListData
        Get
            ' False marks the element as not holding tabular row data; BaseCollection's version of
            ' this property returns True instead.
            Return False
        End Get
    End Property

    ''' <summary>
    ''' The default indexer adds no logic of its own and forwards the root object to ListItem, so
    ''' overriding ListItem also changes what obj(x) returns.
    ''' </summary>
    Default Public ReadOnly Property Item(ByVal objroot As Object) As ListViewItem Implements IBase.Item
        Get
            Return ListItem(objroot)
        End Get
    End Property

    Public Overridable ReadOnly Property ListItem(Optional ByVal objroot As Object = Nothing) As ListViewItem
        Get
            ' Nothing means no list row exists for this element, so callers that add the result to
            ' a ListView have to handle it.
            Return Nothing
        End Get
    End Property

    ' Context menu dell'elemento che viene fuori dal db e all'interno della lista del management. Infat questa proprietà
    ' dovrà ritornare un munu contestuale completamente finito.
    Public Overridable ReadOnly Property Menu(Optional ByVal multi As Boolean = False) As ContextMenu Implements IBase.Menu
        Get
            ' The multi flag is ignored here, and no context menu is built unless a subclass
            ' overrides this.
            Return Nothing
        End Get
    End Property

    ' Crea un nuovo elemento senza parent
    Public Overridable Function NewItem() As IBase Implements IBase.NewItem
        ' No child is created by default even though CanAdd reports True.
        Return Nothing
    End Function


    Public Event Refresh() Implements IBase.Refresh

    Public Overridable Property RtfData() As String Implements IBase.RtfData
        Get
            ' The getter returns an empty string and the setter discards its value, so writing
            ' "abc" and reading it back yields "" unless a subclass overrides both.
            Return ""
        End Get
        Set(ByVal value As String)
            '
        End Set
    End Property

    ''' <summary>
    ''' Adding, updating and deleting are allowed by default; CanSave at the end of this group is
    ''' the only permission that defaults to False.
    ''' </summary>
    Public Overridable ReadOnly Property CanAdd() As Boolean Implements IBase.CanAdd
        Get
            Return True
        End Get
    End Property

    Public Overridable ReadOnly Property IsUpdatable() As Boolean Implements IBase.IsUpdatable
        Get
            Return True
        End Get
    End Property

    Public Overridable ReadOnly Property CanDelete() As Boolean Implements IBase.CanDelete
        Get
            Return True
        End Get
    End Property

    Public Overridable ReadOnly Property CanSave() As Boolean Implements IBase.CanSave
        Get
            Return False
        End Get
    End Property

    Public Function ObjectType() As String Implements IBase.ObjectType
        ' GetType returns the runtime type, so an instance of a derived class reports the derived
        ' class's full name, namespace included.
        Return (Me.GetType.ToString)
    End Function

    Public Overridable ReadOnly Property Items() As System.Collections.CollectionBase Implements IBase.Items
        Get
            ' Exposes m_items as the general CollectionBase type, so callers can count and
            ' enumerate children without depending on ObjectCollection.
            Return m_items
        End Get
    End Property

    Public Overridable Sub Dispose() Implements System.IDisposable.Dispose
        ' Disposing cascades only to the child collection; a subclass that overrides this to
        ' release more must still call this base version.
        m_items.Dispose()
    End Sub

    Public Overridable ReadOnly Property Node() As System.Windows.Forms.TreeNode Implements IBase.Node
        Get
            ' Without an override no tree node is produced.
            Return Nothing
        End Get
    End Property

    Public Event AfterDelete() Implements IBase.AfterDelete

    Public Overridable Sub OnAfterDelete()
        ' AfterDelete carries no arguments, so handlers learn nothing about which element was
        ' removed and must re-read state.
        RaiseEvent AfterDelete()
    End Sub

    Public Event AfterAdd(ByVal Item As IBase) Implements IBase.AfterAdd

    Public Overridable Sub OnAfterAdd(ByVal Item As IBase)
        RaiseEvent AfterAdd(Item)
    End Sub

    Public Event AfterMultiAdd(ByVal Items As Microsoft.VisualBasic.Collection) Implements IBase.AfterMultiAdd

    Public Overridable Sub OnAfterMultiAdd(ByVal Items As Microsoft.VisualBasic.Collection)
        ' Unlike AfterAdd, which passes a single IBase, this passes a VB Collection, so handlers
        ' receive a whole batch at once.
        RaiseEvent AfterMultiAdd(Items)
    End Sub

    Public Event AfterCopy(ByVal Item As IBase) Implements IBase.AfterCopy

    Public Overridable Sub OnAfterCopy(ByVal Item As IBase)
        RaiseEvent AfterCopy(Item)
    End Sub

    Public Event AfterCopyOtherParent(ByVal Item As IBase, ByVal ParentID As Integer) Implements IBase.AfterCopyOtherParent

    Public Overridable Sub OnAfterCopyOtherParent(ByVal Item As IBase, ByVal ParentID As Integer)
        ' Passes the integer ParentID alongside the copied element, unlike AfterCopy, which passes
        ' only the element.
        RaiseEvent AfterCopyOtherParent(Item, ParentID)
    End Sub

    ' Invia gli items serializzati alla rete. I classi da inviare sono già contenuti in itemstosend.
    ' I passaggi fondamentali sono:
    ' 1. Serializzare le classi
    ' 2. Inviarle in rete generando un comando sTCP (CommandSendItem)
    Public Overridable Function SendItem(ByVal itemstosend As ArrayList, Optional ByVal broadcast As Boolean = False) As Boolean Implements IBase.SendItem
        '
    End Function

    ' Funzione che viene chiamata quando gli items in itemstoreceive devono essere importati nel programma ricevente.
    ' La ricezione è stata effettuata dal ClientManager. Non è questa funzione che deve riceverli in rete.
    ' Questa funzione deve effettuare gli opportuni controlli prima di usare gli items, in particolar modo deve rigenerare
    ' gli ID.
    Public Overridable Function ReceiveItem(ByVal itemstoreceive As ArrayList) As Boolean Implements IBase.ReceiveItem
        '
    End Function

    'Questa funzione serve per bypassare la versione particolare basata su p.sort del protocollo
    Public Function ObjHashCode() As Integer
        ' MyBase is Object here because Base inherits from no class, so this returns Object's
        ' identity hash even when a subclass overrides GetHashCode; two distinct instances with
        ' equal contents normally get different values.
        Return MyBase.GetHashCode()
    End Function
#End Region

End Class

''' <summary>
''' Holds its elements in CollectionBase's inner list: Items returns Me and Dispose only clears that
''' list, with no separate field as in Base.
''' </summary>
Public Class BaseCollection
    Inherits CollectionBase
    Implements IBase
    Implements System.IDisposable


#Region " Public Declarations "

    Public Sub New()
        MyBase.New()
    End Sub

    Public Overridable ReadOnly Property VName() As String Implements IBase.VName
        Get
            Return ""
        End Get
    End Property

    Public Overridable Sub CompileColumnHeader(ByVal LV As System.Windows.Forms.ListView) Implements IBase.CompileColumnHeader
        '
    End Sub

    Public Overridable Function CopyItem() As Boolean Implements IBase.CopyItem
        '
    End Function

    Public Overridable Function DeleteItem(ByVal IDChild As Integer, Optional ByVal raise_delete As Boolean = True) As Boolean Implements IBase.DeleteItem
        '
    End Function

    Public Overridable Function EditItem() As Boolean Implements IBase.EditItem
        '
    End Function

    Public Overridable Function ExportItem() As Boolean Implements IBase.ExportItem
        '
    End Function

    Public Overridable Function ImportItem() As Boolean Implements IBase.ImportItem
        '
    End Function

    Public Overridable ReadOnly Property IDChild() As Integer Implements IBase.IDChild
        Get
            Return 0
        End Get
    End Property

    Public Overridable ReadOnly Property ListData() As Boolean Implements IBase.ListData
        Get
            ' True tells callers this element holds tabular data, the reverse of Base's default.
            Return True
        End Get
    End Property

    Default Public ReadOnly Property Item(ByVal objroot As Object) As ListViewItem Implements IBase.Item
        Get
            ' Forwards to the overridable ListItem, as Base's indexer does.
            Return ListItem(objroot)
        End Get
    End Property

    Public Overridable ReadOnly Property ListItem(Optional ByVal objroot As Object = Nothing) As ListViewItem
        Get
            Return Nothing
        End Get
    End Property

    Public Overridable ReadOnly Property Menu(Optional ByVal multi As Boolean = False) As ContextMenu Implements IBase.Menu
        Get
            Return Nothing
        End Get
    End Property

    Public Overridable Sub OnRefresh()
        ' Only the declaring class can raise Refresh, so subclasses call this method.
        RaiseEvent Refresh()
    End Sub

    Public Overridable Function NewItem() As IBase Implements IBase.NewItem
        Return Nothing
    End Function

    Public Event Refresh() Implements IBase.Refresh

    Public Overridable Property RtfData() As String Implements IBase.RtfData
        Get
            Return ""
        End Get
        Set(ByVal value As String)
            '
        End Set
    End Property

    Public Overridable ReadOnly Property CanAdd() As Boolean Implements IBase.CanAdd
        Get
            Return True
        End Get
    End Property

    Public Overridable ReadOnly Property IsUpdatable() As Boolean Implements IBase.IsUpdatable
        Get
            Return True
        End Get
    End Property

    Public Overridable ReadOnly Property CanDelete() As Boolean Implements IBase.CanDelete
        Get
            Return True
        End Get
    End Property

    Public Overridable ReadOnly Property CanSave() As Boolean Implements IBase.CanSave
        Get
            Return False
        End Get
    End Property

    Public Function ObjectType() As String Implements IBase.ObjectType
        Return (Me.GetType.ToString)
    End Function

    Public Overridable ReadOnly Property Items() As System.Collections.CollectionBase Implements IBase.Items
        Get
            ' Returns the object itself, so anything added through Items goes straight into this
            ' collection, with no second store to keep in sync.
            Return Me
        End Get
    End Property

    Public Overridable Sub Dispose() Implements System.IDisposable.Dispose
        ' Clear empties the inner list and runs CollectionBase's OnClear and OnClearComplete
        ' hooks; the removed elements are not disposed here.
        Clear()
    End Sub

    Public Overridable ReadOnly Property Node() As System.Windows.Forms.TreeNode Implements IBase.Node
        Get
            Return Nothing
        End Get
    End Property

    Public Event AfterDelete() Implements IBase.AfterDelete

    Public Overridable Sub OnAfterDelete()
        RaiseEvent AfterDelete()
    End Sub

    Public Event AfterAdd(ByVal Item As IBase) Implements IBase.AfterAdd

    Public Overridable Sub OnAfterAdd(ByVal Item As IBase)
        RaiseEvent AfterAdd(Item)
    End Sub

    Public Event AfterMultiAdd(ByVal Items As Microsoft.VisualBasic.Collection) Implements IBase.AfterMultiAdd

    Public Overridable Sub OnAfterMultiAdd(ByVal Items As Microsoft.VisualBasic.Collection)
        RaiseEvent AfterMultiAdd(Items)
    End Sub

    Public Event AfterCopy(ByVal Item As IBase) Implements IBase.AfterCopy

    Public Overridable Sub OnAfterCopy(ByVal Item As IBase)
        RaiseEvent AfterCopy(Item)
    End Sub

    Public Event AfterCopyOtherParent(ByVal Item As IBase, ByVal ParentID As Integer) Implements IBase.AfterCopyOtherParent

    Public Overridable Sub OnAfterCopyOtherParent(ByVal Item As IBase, ByVal ParentID As Integer)
        RaiseEvent AfterCopyOtherParent(Item, ParentID)
    End Sub

    Public Overridable Function SendItem(ByVal itemstosend As ArrayList, Optional ByVal broadcast As Boolean = False) As Boolean Implements IBase.SendItem
        '
    End Function

    Public Overridable Function ReceiveItem(ByVal itemstoreceive As ArrayList) As Boolean Implements IBase.ReceiveItem
        '
    End Function

#End Region

End Class
