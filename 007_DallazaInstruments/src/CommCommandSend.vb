Imports Dallaza.Communication

Public Class CommCommandSend : Inherits CommCommand

    ''' <summary>
    ''' Sends one CRLF-terminated line and expects no reply; CommCommandReadSetup reads the answer
    ''' directly from the port.
    ''' </summary>
    Public Sub New(ByVal CommPort As Dallaza.Communication.CommPort, ByVal cmd As String)
        MyBase.New(CommPort, "", cmd & vbCrLf)
    End Sub

End Class
' Classe per le operazioni di Command Request Response
