Imports Dallaza.Communication
Public Class CommCommandReadArchivesStructure : Inherits CommCommand
    Public Event CompileArchives(ByVal e As CommCommandValidateEventArgs)

    Public Sub New(ByVal CommPort As Dallaza.Communication.CommPort)
        MyBase.New(CommPort, "", "ARCS" & vbCrLf)
        ' The cast requires a SerialPort. The 485 address is kept in the reply, and the optional
        ' add485 group at the start of the pattern matches it.
        CType(CommPort, Dallaza.Communication.SerialPort).Port232.Remove485Address = False
        MyBase.TimeOut = 1000
        MyBase.WaitUntilTimeout = True
        ' Structure keeps the ARCS tags; Checksum may begin with one whitespace character.
        MyBase.ResponsePattern = "(?<add485>\w{2})?(?<Structure><ARCS>([\n\r]+.+[\n\r]+)+</ARCS>[\r\n]*)<CKS>(?<Checksum>\s?\w+)</CKS>"
    End Sub

    Protected Overrides Sub OnValidate(ByVal e As CommCommandValidateEventArgs)
        ' No parsing happens here. Subscribers receive the raw match and do all of it.
        RaiseEvent CompileArchives(e)
    End Sub
End Class
'------------------------------------------------------------------------------------------------------------
' XML = <ARCS>symbols description contained into setup.xml</ARCS> <CKS>checksum expressed into string in two chars</CKS>
' Richiede l'invio delle Archives Struct che sono tutte le informazioni che hanno impattato la  E2  memory
'In Data <SOH><STX><ETX> vengono sostituiti dai valori ammessi 11h, 12h, 13h
'Inserire dopo il BEL la Struttura degli archivi e poi il carattere ETX
'------------------------------------------------------------------------------------------------------------
