''' <summary>
''' A contract exposing a single read-write integer, FieldSize.
''' </summary>
Public Interface IFieldStructure
    Property FieldSize() As Integer
End Interface
