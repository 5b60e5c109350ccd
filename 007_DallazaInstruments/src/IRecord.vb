''' <summary>
''' A contract pairing a string Value and an integer Index with a Save that returns a Boolean.
''' </summary>
Public Interface IRecord
    Property Value() As String
    Property Index() As Integer
    Function Save() As Boolean
End Interface
