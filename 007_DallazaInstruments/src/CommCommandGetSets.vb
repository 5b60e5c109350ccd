Imports Dallaza.Communication
Public Class CommCommandGetSets : Inherits CommCommand

    ''' <summary>
    ''' This command sends no text of its own; it only waits up to 2500 ms for a reply containing
    ''' SETS.
    ''' </summary>
    Public Sub New(ByVal CommPort As Dallaza.Communication.CommPort)
        MyBase.New(CommPort, "", "")
        MyBase.TimeOut = 2500
        MyBase.ResponsePattern = "SETS"
    End Sub
End Class
'-----------------------------------------------------------------------------------------------------------
'Nuovo Protocollo
'-----------------------------------------------------------------------------------------------------------
'GetSetup:=''S'' & ''ETUP'' & CR    n.b: getsetup has a 2500 msec timeout ...tipically 1200 msec
'Response:= 'S'ETUP<CR><LF><SOH>VER=ckk<LF><NAK>Hxxxxxx<BEL><STX>xxxx<ETX>
'-----------------------------------------------------------------------------------------------------------
