' Writes one archive record. Whenever IndexArchive or Record is set and a record is present, the
' request "WREC,<archive>,<index as 4 digits>,<value>,<checksum>" with CR LF is rebuilt, with a
' 2000 ms timeout and a reply pattern that echoes only archive and index. The record's Value is
' read at that moment, so it must be filled before the setter runs.
Imports Dallaza.Communication

Public Class CommCommandWriteRecord : Inherits CommCommand
    Dim m_IndexArchive As Integer
    Dim m_Record As IRecord


    Public Property IndexArchive() As Integer
        Get
            Return m_IndexArchive
        End Get
        Set(ByVal Value As Integer)
            m_IndexArchive = Value
            If (Not Record Is Nothing) Then mValue = "WREC," & m_IndexArchive.ToString & "," & Format(Record.Index, "0000") & "," & m_Record.Value & "," & CheckSum & vbCrLf : MyBase.TimeOut = 2000 : MyBase.ResponsePattern = "WREC," & m_IndexArchive.ToString & "," & Format(m_Record.Index, "0000") & "\r\n"
        End Set
    End Property

    Public Property Record() As IRecord
        Get
            Return m_Record
        End Get
        Set(ByVal Value As IRecord)
            m_Record = Value
            If (Not Record Is Nothing) Then mValue = "WREC," & m_IndexArchive.ToString & "," & Format(Record.Index, "0000") & "," & m_Record.Value & "," & CheckSum & vbCrLf : MyBase.TimeOut = 2000 : MyBase.ResponsePattern = "WREC," & m_IndexArchive.ToString & "," & Format(m_Record.Index, "0000") & "\r\n"
        End Set
    End Property
    ''' <summary>
    ''' Sums the character codes of Value, keeps the low byte and returns it as two upper-case hex
    ''' digits: "AB" gives 65 + 66 = 131, which is "83", and an empty Value gives "00". Mod 256
    ''' limits the result to one or two digits.
    ''' </summary>
    Private ReadOnly Property CheckSum() As String
        Get
            Dim i As Integer, hexChk As String
            Dim IntChk As Integer, hValue As Integer

            For i = 0 To (m_Record.Value.Length - 1)
                hValue = AscW(m_Record.Value.Substring(i, 1))
                IntChk += hValue
            Next

            IntChk = IntChk Mod 256
            hexChk = Hex(IntChk)
            Select Case hexChk.Length
                Case 0
                    CheckSum = "00"
                Case 1
                    CheckSum = "0" & hexChk
                Case 2
                    CheckSum = hexChk
                Case Else
                    CheckSum = ""
            End Select
        End Get
    End Property

    Public Sub New(ByVal CommPort As Dallaza.Communication.CommPort)
        MyBase.New(CommPort, "", "")
        MyBase.TimeOut = 500
        MyBase.ResponsePattern = ""
    End Sub

End Class
