''' <summary>
''' Classe che ritorna le frame con l'intestazione S2 che la bilancia utilizza per inviare il set-up
''' </summary>
''' <remarks></remarks>
Public Class CommandReadSetupFrame
    'Oggetto riservato a supportare le richieste di dati con intestazione S2 -> FrameNo, byAdd


    Private NextAdd As Integer
    Private BeginAdd As Integer
    Private FinalAdd As Integer

    ''' <summary>
    ''' Bytes requested per frame. Keep it between 1 and 255: the count is written as two hex
    ''' digits, and zero would never advance NextAdd.
    ''' </summary>
    Private AddInc As Integer = 32 ' default 32
    Public Property AdditionalAddress() As Integer
        Get
            Return AddInc
        End Get
        Set(ByVal Value As Integer)
            AddInc = Value
        End Set
    End Property

    Public Sub New(ByVal StartAdd As Integer, ByVal EndAdd As Integer)

        NextAdd = StartAdd
        BeginAdd = StartAdd
        FinalAdd = EndAdd


    End Sub

    ''' <summary>
    ''' Returns the next request for the inclusive range, or an empty string once the range is used
    ''' up. A range of 0 to 79 at 32 per frame gives counts of 32, 32 and 16.
    ''' </summary>
    Public Function GetFrame() As String
        Dim sFrameFull As String, sFrame As String, lRead As Integer, lReadNo As Integer
        Dim hStartAdd As String, hByte As String, hChk As String

        If NextAdd <= FinalAdd Then   'Richiede modifiche per 256 e 65536 bytes
            If FinalAdd - NextAdd + 1 >= AddInc Then
                lRead = NextAdd
                lReadNo = AddInc
                NextAdd += AddInc
            Else 'imposta lo scarto di lettura e il numero di bytes da leggere
                lRead = NextAdd
                lReadNo = FinalAdd - NextAdd + 1
                NextAdd = FinalAdd + 1
            End If
        Else
            Return ""
        End If
        'completa l'indirizzo di partenza

        hStartAdd = Hex(lRead)
        hByte = Hex(lReadNo)
        While hStartAdd.Length < 6
            hStartAdd = "0" & hStartAdd
        End While
        While hByte.Length < 2
            hByte = "0" & hByte
        End While

        ' 05 is the length byte: 3 address bytes, 1 count byte and 1 checksum byte. The checksum
        ' covers these pairs but not "G2", so address 000020 with count 20 becomes G20500002020BA.
        sFrame = "05" & hStartAdd & hByte 'frame for motorola
        hChk = Hex(CheckSumMot.Calculate(sFrame))

        While hChk.Length < 2
            hChk = "0" & hChk
        End While

        sFrame = "G2" & sFrame & hChk

        Return sFrame

    End Function

End Class
