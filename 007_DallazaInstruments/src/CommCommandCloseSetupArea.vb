Imports Dallaza.Communication

Public Class CommCommandCloseSetupArea : Inherits CommCommand

    ''' <summary>
    ''' Fixed frame that leaves the setup area. CommCommandReadSetup sends it before switching from
    ''' flash to RAM reading, and again at the end of Start even after a failure.
    ''' </summary>
    Public Sub New(ByVal CommPort As Dallaza.Communication.CommPort)
        MyBase.New(CommPort, "", "S804000000FB" & vbCrLf, _
                   1000, Dallaza.Communication.CommCommand.CommPriority.Low, "OK" & vbCrLf)
    End Sub

End Class
'----------------------------------------------------------------------------------------------------------- 
'se attivo disabilita il sistema di memoria che e` autoprotetto 
'in questo modo puo` essere ripristinato lo stato di operativita`
'-----------------------------------------------------------------------------------------------------------
'Com Protocol Version <=9
'-----------------------------------------------------------------------------------------------------------
' Close_CMD:= 'G' & '8' & '05FFFF' & 'xx' 
'Response:= <OK/CAN>        '<Pic ke MSID message>
'-----------------------------------------------------------------------------------------------------------
'Buffer command:
' Buffer:= <code.> & <length> & <adr.> & <byte_count> & <Check_Sum>
'Command code := 'G'2.
'Response:= <OK/CAN>
'S2 0E 000002 01 00 04 80 0610 0410 E6
'CheckSum := 8 bit         
' CommandCode := 1 byte
' FrameLength := <adr.> + <byte_count> + <Check_Sum> + <n° di dati 
'                  n.b: in frame multiple non e` presente
' Adr := 3 byte   //line 1 of header
' Set_Area := 1 byte  //Close On 0-1//line 2 of header 
' Display_Hand := 1 byte //line 3 of header 
' ROM_Change := 1 byte //line 4 of header 
' Supported Ram := 4 bit //line 5 and 6 of header 
'Check_Sum := 8 bit <2's Complement of Frame length and all data>
'-----------------------------------------------------------------------------------------------------------
