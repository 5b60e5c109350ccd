''' <summary>
''' A collection of archives that can also be emptied in one call.
''' </summary>
Public Interface IArchivesStructure
    Inherits System.Collections.ICollection
    Sub DeleteAll()
End Interface
