''' <summary>
''' A contract for a row with integer Index, Value and VectorNumber.
''' </summary>
Public Interface IPrintRow
    Property Index() As Integer
    Property Value() As Integer
    Property VectorNumber() As Integer
End Interface
