''' <summary>
''' A record pairing a string value with an integer index.
''' </summary>
Public Interface IRecord
    Property Value() As String
    Property Index() As Integer
End Interface
