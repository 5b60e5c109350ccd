' Keeps the records of one database archive in index order, loading existing rows from RECORDS and
' padding each missing index up to a maximum with unsaved NULL records. Records added here take
' the collection's database and archive IDs, and new ones are saved at once unless told otherwise.
' Save writes only records flagged as changed, reporting progress through OnProgress, and then
' stamps the owning customer's update date, as the single-record edit path also does.
Imports System.Data.OleDb
Public Class Records
    Inherits BaseCollection

    Private m_IDDatabase As Integer
    Private m_IDArchive As Integer
    ''' <summary>
    ''' Raised once per record visited during Save with the zero-based position and the last
    ''' position, for example 0 to 9 for ten records.
    ''' </summary>
    Public Event OnProgress(ByVal Index As Integer, ByVal RecordCount As Integer)

    Default Public Property Item(ByVal Index As Integer) As Record
        Get
            Return CType(InnerList(Index), Record)
        End Get
        Set(ByVal Value As Record)
            InnerList(Index) = Value
        End Set
    End Property

    ''' <summary>
    ''' The database and archive come from the collection's fields, not from the IDDatabase and
    ''' IDArchive arguments. A record with ID 0 is inserted right away when save is True; a nonzero
    ''' ID marks an already stored row.
    ''' </summary>
    Public Sub Add(ByVal IDDatabase As Integer, ByVal IDArchive As Integer, ByVal Index As Integer, ByVal Value As String, Optional ByVal ID As Integer = 0, Optional ByVal save As Boolean = True)
        Dim mRecord As Record

        mRecord = New Record

        mRecord.IDDatabase = m_IDDatabase
        mRecord.IDArchive = m_IDArchive
        mRecord.Index = Index
        mRecord.Value = Value
        mRecord.ID = ID

        If ID = 0 Then
            If save Then mRecord.Save()
        End If

        InnerList.Add(mRecord)
        mRecord = Nothing
    End Sub

    ''' <summary>
    ''' Claims the record for this archive, inserting it when it has no ID yet.
    ''' </summary>
    Public Sub Add(ByVal Value As Record)
        Value.IDArchive = m_IDArchive
        Value.IDDatabase = m_IDDatabase
        If Value.ID = 0 Then Value.Save()
        InnerList.Add(Value)
    End Sub


    ''' <summary>
    ''' Loads the archive's rows ordered by index, then adds an unsaved NULL record for each index
    ''' from 0 to NMaxRecord - 1 that had no row. Example: NMaxRecord 5 with rows at 0 and 2 adds
    ''' NULL records at 1, 3 and 4. Every REC_INDEX must lie in that range, since it indexes
    ''' myXValue.
    ''' </summary>
    Public Sub New(ByVal IDDatabase As Integer, ByVal IDArchive As Integer, ByVal NMaxRecord As Integer)
        Dim mDbReader As OleDbDataReader
        Dim mIndex As Integer
        Dim mFieldsstru As FieldsStructure
        Dim myXValue As Boolean()


        'Load Records
        mDbReader = DataManager.getSingletonDataManager.ExecuteQuery("SELECT * From Records WHERE ID_DAT = " & IDDatabase & " AND ID_ARC = " & IDArchive & "  Order by REC_INDEX")

        ' Set before any Add, because Add copies these fields into each record.
        m_IDDatabase = IDDatabase
        m_IDArchive = IDArchive

        mFieldsstru = Nothing
        mIndex = 0

        ReDim myXValue(NMaxRecord - 1)
        Dim X As Integer

        While mDbReader.Read
            X = CInt(mDbReader("REC_INDEX"))
            Add(IDDatabase, IDArchive, X, CText.FromUnicode(mDbReader("REC_VALUE").ToString), CInt(mDbReader("ID")))
            ' The first record loads the field structure and later ones reuse it, so it is read
            ' once per archive.
            If mFieldsstru Is Nothing Then
                mFieldsstru = Item(mIndex).Fields
            Else
                Item(mIndex).Fields = mFieldsstru
            End If
            myXValue(X) = True
            mIndex += 1
        End While

        mDbReader.Close()

        For X = 0 To NMaxRecord - 1
            If Not myXValue(X) Then
                Add(IDDatabase, IDArchive, X, Record.NullValue, 0, False)
                If mFieldsstru Is Nothing Then
                    mFieldsstru = Item(InnerList.Count - 1).Fields
                Else
                    Item(InnerList.Count - 1).Fields = mFieldsstru
                End If
            End If
        Next

        If InnerList.Count > 0 Then
            ' Gap records were appended after the stored ones, so sorting by Index through
            ' Record.CompareTo puts them back in order.
            InnerList.Sort()
        End If
    End Sub

    Public Function SeekItem(ByVal IdToSeek As Integer) As Record
        For Each mrec As Record In InnerList
            If mrec.ID = IdToSeek Then
                Return mrec
            End If
        Next
        Return Nothing
    End Function

    Public Function SeekIndex(ByVal IndexToSeek As Integer) As Record
        Dim mrec As Record
        Dim rec As Record

        rec = Nothing

        For Each mrec In InnerList
            If mrec.Index = IndexToSeek Then
                rec = mrec
                Exit For
            End If
        Next

        Return rec
    End Function

    ''' <summary>
    ''' Stops at the first record that fails to save and returns False; the customer date is updated
    ''' in either case.
    ''' </summary>
    Public Function Save() As Boolean
        Dim mRecord As Record
        Dim myAns As Boolean
        Dim X As Integer
        Dim Y As Integer
        myAns = True

        X = 0
        Y = InnerList.Count
        For Each mRecord In InnerList
            'Save only update record
            If mRecord.ChangedValue Then
                If Not mRecord.Save Then
                    myAns = False
                    Exit For
                End If
            End If
            RaiseEvent OnProgress(X, Y - 1)
            X += 1
        Next
        UpdateCustomerDate()

        Return myAns
    End Function

    Public Function DeleteAll() As Boolean
        DataManager.getSingletonDataManager.ExecuteCommand("DELETE * From Records WHERE ID_DAT = " & CStr(m_IDDatabase) & " AND ID_ARC = " & m_IDArchive & "  ")
        InnerList.Clear()
        OnRefresh()
        Return True
    End Function

    ''' <summary>
    ''' Removes the row first and the in-memory record only if that delete succeeded; otherwise the
    ''' function ends without a Return and yields False.
    ''' </summary>
    Public Overrides Function DeleteItem(ByVal IDChild As Integer, Optional ByVal raise_delete As Boolean = True) As Boolean
        If DataManager.getSingletonDataManager.ExecuteCommand("DELETE * From Records WHERE ID = " & IDChild.ToString & " ") Then
            InnerList.Remove(SeekItem(IDChild))
            If raise_delete Then
                OnAfterDelete()
            End If
            Return True
        End If
    End Function

    ''' <summary>
    ''' Walks from database to scale to customer and stamps the customer's update date; for archive
    ''' 0 nothing is done and False is returned.
    ''' </summary>
    Public Function UpdateCustomerDate() As Boolean
        Dim mAns As Boolean
        Dim mDatabase As Database
        Dim myCustomer As Customer
        Dim myScale As Scale

        mAns = False
        If m_IDArchive <> 0 Then
            'update customer date
            mDatabase = New Database(m_IDDatabase, Nothing)
            myScale = New Scale(mDatabase.IDScale, Nothing)
            myCustomer = Customer.Retrieve(myScale.IDCST, Nothing)
            mAns = myCustomer.SetUpdateDate()
        End If
        Return mAns
    End Function

End Class
