''<summary>
''Classe per la gestione della checksum del SetupArea ed ArchiveStructure. 
''Lo stream che riceviamo dal metodo Calculate e` composto dal
''contenuto della struttura del setup oppure dell'archivio
''<example> Da una codifica passiamo alla creazione della checksum:
''<code>
''Dim oHex As New HexEncoding
''Dim oChecksum as Integer
''Dim SetupString as String, Setupbytes() As Byte
''SetupString = "65030d0000050001e02b216204d9000000e8030001e02b20610002000000ea030001e02b20620008010100020009000301b80b040002000600070500020002000800090d000800000000000000000000000000000000000000000000000000000000000000000000"
''SetupBytes() = oHex.GetBytes(SetupString)
''oChecksum = Checksum.Calculate(SetupsBytes)
''</code>
''</example>
''</summary>


''' <summary>
''' Sums the stream as big-endian 16-bit words and keeps only the low 16 bits of the total; setup
''' and archive data use the same sum.
''' </summary>
Public Class CheckSum

    Public Shared Function Calculate(ByVal SetupStream() As Byte) As Integer
        Dim i As Integer
        Dim iCheckSum As Integer

        ' Bytes are taken in pairs, so the stream needs an even length; bytes 01 02 03 04 give
        ' 0x0102 + 0x0304 = 1030.
        For i = 0 To SetupStream.Length - 1 Step 2
            'Calcoliamo il totale della checksum
            iCheckSum += SetupStream(i) * 256 + SetupStream(i + 1)
        Next

        Return iCheckSum Mod 65536
    End Function
    Public Shared Function Calculate(ByVal SetupString As String) As Integer
        Dim EnDeCoding As New HexEncoding
        Dim SetupStream() As Byte, i As Integer
        SetupStream = EnDeCoding.GetBytes(SetupString, i)

        Return CheckSum.Calculate(SetupStream)
    End Function
    Public Shared Function IsRight(ByVal SetupStream() As Byte, ByVal Value As Integer) As Boolean
        Return CheckSum.Calculate(SetupStream) = Value
    End Function

    Public Shared Function IsRight(ByVal SetupString As String, ByVal Value As Integer) As Boolean
        Return CheckSum.Calculate(SetupString) = Value
    End Function

End Class
