Imports Dallaza.Communication
Public Class CommCommandSetHighBaudRate : Inherits CommCommand

    ''' <summary>
    ''' Only asks the scale to switch. The caller changes the local port rate itself once OK
    ''' arrives.
    ''' </summary>
    Public Sub New(ByVal CommPort As Dallaza.Communication.CommPort)
        'la risposta non è legata al baud rate 232
        MyBase.New(CommPort, "", "BAUD4" & vbCrLf, 100, _
                Dallaza.Communication.CommCommand.CommPriority.Low, "OK" & vbCrLf)

    End Sub

End Class
