' Reads one archive record. Once a Record is assigned, either property setter rebuilds the request
' and its expected reply, and OnValidate stores the reply's data field in that record's Value.
' Until then the command has no text and an empty reply pattern.
Imports Dallaza.Communication

''' <summary>
''' Comando di lettura di un record di archivio
''' </summary>
''' <remarks></remarks>
Public Class CommCommandReadRecord : Inherits CommCommand
    Dim m_IndexArchive As Integer
    Dim m_Record As IRecord

    Public Property IndexArchive() As Integer
        Get
            Return m_IndexArchive
        End Get
        Set(ByVal Value As Integer)
            m_IndexArchive = Value
            If (Not Record Is Nothing) Then UpdateProperty()
        End Set
    End Property

    Public Property Record() As IRecord
        Get
            Return m_Record
        End Get
        Set(ByVal Value As IRecord)
            m_Record = Value
            If (Not Record Is Nothing) Then UpdateProperty()
        End Set
    End Property
    Private Sub UpdateProperty()
        ' Archive 3 with record index 12 gives "RREC,3,0012" plus CR LF, and the reply must echo
        ' that prefix.
        mValue = "RREC," & m_IndexArchive.ToString & "," & Format(m_Record.Index, "0000") & vbCrLf
        MyBase.TimeOut = 2000
        ' Data is greedy, so it keeps every comma up to the last one before the two-character
        ' checksum.
        MyBase.ResponsePattern = "RREC," & m_IndexArchive.ToString & "," & Format(m_Record.Index, "0000") & ",(?<Data>.+)," & "(?<CKS>[\w\s][\w\s])\r\n"
    End Sub
 
    Public Sub New(ByVal CommPort As Dallaza.Communication.CommPort)
        MyBase.New(CommPort, "", "")
        MyBase.TimeOut = 350
        MyBase.ResponsePattern = ""
    End Sub

    Protected Overrides Sub OnValidate(ByVal e As CommCommandValidateEventArgs)
        Dim sRecord As String = e.Match.Groups("Data").Value
        m_Record.Value = sRecord
    End Sub
End Class
