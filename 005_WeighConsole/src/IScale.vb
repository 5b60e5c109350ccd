''' <summary>
''' Holds a single public Version field and has no behaviour.
''' </summary>
Public Class IScale
    Public Version As Version

End Class
