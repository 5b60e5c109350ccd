Imports Dallaza.Instruments

Public Class ObjectCollection
    Inherits CollectionBase
    Implements IDisposable

    Sub Add(Item As Object)
        Me.InnerList.Add(Item)
    End Sub

    ''' <summary>
    ''' Disposing only empties the list; the stored items themselves are not disposed here.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        Me.Clear()
    End Sub

End Class
