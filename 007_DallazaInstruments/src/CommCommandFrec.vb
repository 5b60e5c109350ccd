' Asks for the filled-record flags of one archive over a range of records and answers per-record
' lookups from the reply. The command carries the archive index, then the start and the count
' zero-padded to four digits, for example FREC,2,0005,0010. OnValidate stores the start record and
' unpacks the hex bitmap, and IsRecordFilled maps a record number onto that list.
Imports Dallaza.Communication

Public Class CommCommandFrec
    Inherits CommCommand
    Private m_fromRec As Integer
    Private m_FilledRecords As List(Of Boolean)

    Public Sub New(ByVal Commport As CommPort, ByVal ArcIndex As Integer, ByVal FromRec As Integer, ByVal NumRecs As Integer)
        MyBase.New(Commport, "Filled records", "FREC," & ArcIndex.ToString & "," & Format(FromRec, "0000") & "," & Format(NumRecs, "0000") & ControlChars.CrLf)
        Me.ResponsePattern = "FREC,(?<arc>\d+),(?<from>\d{4}),(?<nrecs>\d{4}),(?<fillrecs>[0-9A-Fa-f]+)\r\n"
    End Sub

    Protected Overrides Sub OnValidate(ByVal e As Communication.CommCommandValidateEventArgs)
        Dim from As Integer = Integer.Parse(e.Match.Groups("from").Value)
        Dim numrecs As Integer = Integer.Parse(e.Match.Groups("nrecs").Value)
        Dim chr As String = e.Match.Groups("fillrecs").Value

        m_fromRec = from
        m_FilledRecords = New List(Of Boolean)
        ' Each pair of hex digits is one byte, read most significant bit first, one bit per
        ' record. With nrecs 3, "A0" yields True, False, True. Bits beyond nrecs and an unpaired
        ' final hex digit are dropped.
        For i As Integer = 0 To chr.Length - 2 Step 2
            Dim actvalue As Integer = Integer.Parse(chr.Substring(i, 2), Globalization.NumberStyles.AllowHexSpecifier)
            Dim testvalue As Integer = 128
            For j As Integer = 0 To 7
                Dim filled As Boolean = False
                If actvalue And testvalue Then filled = True
                If m_FilledRecords.Count < numrecs Then
                    m_FilledRecords.Add(filled)
                    testvalue = testvalue \ 2
                Else
                    Exit For
                End If
            Next
        Next

    End Sub

    ''' <summary>
    ''' Records outside from to from plus count minus one, and any record asked for before a reply
    ''' was parsed, report False.
    ''' </summary>
    Public Function IsRecordFilled(ByVal rec As Integer) As Boolean
        If rec >= m_fromRec AndAlso m_FilledRecords IsNot Nothing AndAlso _
            rec < m_fromRec + m_FilledRecords.Count Then

            Return m_FilledRecords(rec - m_fromRec)
        End If
        Return False
    End Function

End Class
