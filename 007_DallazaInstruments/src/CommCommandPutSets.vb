Imports Dallaza.Communication
Public Class CommCommandPutSets : Inherits CommCommand

    ''' <summary>
    ''' Sends SETS with CRLF. The zero timeout and the empty pattern go together, since no reply is
    ''' expected to wait for.
    ''' </summary>
    Public Sub New(ByVal CommPort As Dallaza.Communication.CommPort)
        MyBase.New(CommPort, "", "SETS" & vbCrLf)
        MyBase.TimeOut = 0
        MyBase.ResponsePattern = "" 'ko non viene mandata risposta 
    End Sub
End Class
'----------------------------------------------------------------------------------------------------------- 
' 'SETS' 
'Invia il comando testuale e per un periodo definito di tempo attende la risposta
'----------------------------------------------------------------------------------------------------------- 
