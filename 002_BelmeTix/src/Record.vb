' Holds one archive record as a semicolon-separated value string and moves it between the RECORDS
' table, a device reached through a serial port, and list views. The value's fields are described
' by a FieldsStructure taken lazily from the owning Table or built from the archive ID, and that
' structure drives both decoding of codes into descriptions and splitting of multi-valued fields.
' Changes to Value set a dirty flag that Save clears, so collection saves can skip untouched
' records. Read and Write run a serial command on this record and wait for it, converting the
' value between Unicode and the given code page.
Imports System.Windows.Forms
Imports System.Data.OleDb
Imports Dallaza.Communication
Imports Dallaza.Instruments
Imports System.Threading

Public Class Record
    Inherits Base
    Implements IRecord
    Implements IComparable

    ''' <summary>
    ''' Database row ID; 0 means the record has no row yet, so Save inserts instead of updating.
    ''' </summary>
    Private m_ID As Integer
    Private m_IDDatabase As Integer
    Private m_IDArchive As Integer
    Private m_Index As Integer
    Private m_Value As String 'CSV
    Private mFields As FieldsStructure
    Private m_Table As Table
    Private m_LastException As Integer
    ''' <summary>
    ''' Dirty flag set whenever Value or a code page conversion alters m_Value, and cleared by a
    ''' successful Save.
    ''' </summary>
    Private m_ChangedValue As Boolean

    ''' <summary>
    ''' Stored as the whole value of a record with no data, and used per field to mean no decode
    ''' table; NullText is what list views show in its place.
    ''' </summary>
    Public Const NullValue As String = "NULL"
    Public Const NullText As String = "EMPTY"
    Private Const DTXT_TABLE_EDIT_RECORD As String = "Edit record"

    Public Property ID() As Integer
        Get
            Return m_ID
        End Get
        Set(ByVal Value As Integer)
            m_ID = Value
        End Set
    End Property

    Public Property IDArchive() As Integer
        Get
            Return m_IDArchive
        End Get
        Set(ByVal Value As Integer)
            m_IDArchive = Value
        End Set
    End Property

    Public Property IDDatabase() As Integer
        Get
            Return m_IDDatabase
        End Get
        Set(ByVal Value As Integer)
            m_IDDatabase = Value
        End Set
    End Property

    Public Property Value() As String Implements IRecord.Value
        Get
            Return m_Value
        End Get
        Set(ByVal mValue As String)
            ' Assigning the same text leaves the flag untouched, so only real edits make
            ' Records.Save write the row.
            If mValue <> m_Value Then
                m_ChangedValue = True
            End If
            m_Value = mValue
        End Set
    End Property

    Public Property Index() As Integer Implements IRecord.Index
        Get
            Return m_Index
        End Get
        Set(ByVal Value As Integer)
            m_Index = Value
        End Set
    End Property

    Public Property Table() As Table
        Get
            Return m_Table
        End Get
        Set(ByVal Value As Table)
            m_Table = Value
        End Set
    End Property

    Public Overrides ReadOnly Property CanDelete() As Boolean
        Get
            Return False
        End Get
    End Property

    Public ReadOnly Property LastExeption() As Integer
        Get
            Return m_LastException
        End Get
    End Property

    ''' <summary>
    ''' The getter fills mFields on first use through CheckFields; the setter lets a collection
    ''' share one structure among its records.
    ''' </summary>
    Public Property Fields() As FieldsStructure
        Get
            CheckFields()
            Return mFields
        End Get
        Set(ByVal Value As FieldsStructure)
            mFields = Value
        End Set
    End Property

    Public Property ChangedValue() As Boolean
        Get
            Return m_ChangedValue
        End Get
        Set(ByVal Value As Boolean)
            m_ChangedValue = Value
        End Set
    End Property

    ''' <summary>
    ''' Follows the database ID to the database's scale; returns Nothing when IDDatabase is not
    ''' positive or the database reports no scale.
    ''' </summary>
    Public Function RecordScale() As Scale
        Dim mScaleID As Integer = 0
        Dim mdatabase As Database
        Dim mscale As Scale = Nothing

        If m_IDDatabase > 0 Then
            mdatabase = New Database
            mdatabase.ID = m_IDDatabase
            mScaleID = mdatabase.MyScale()
            If mScaleID > 0 Then
                mscale = New Scale(mScaleID, Nothing)
            End If
        End If

        Return mscale
    End Function

    ''' <summary>
    ''' Copies IDs, index, value and table but not the field structure, which the copy reloads on
    ''' demand; keeping ID means the clone's Save updates the same row, and ChangedValue is forced
    ''' to True so it gets written.
    ''' </summary>
    Public Function Clone() As Record
        Dim mtRecord As Record

        mtRecord = New Record

        mtRecord.ID = m_ID
        mtRecord.IDDatabase = m_IDDatabase
        mtRecord.IDArchive = m_IDArchive
        mtRecord.Index = m_Index
        mtRecord.Value = m_Value
        mtRecord.Table = m_Table
        mtRecord.ChangedValue = True

        Return mtRecord
    End Function

    ''' <summary>
    ''' Builds a copy of the value where each field code is replaced by its description from that
    ''' field's decode table, each entry gaining a trailing semicolon. Example: value "14;7" with
    ''' field 0 table "12;pippo|14;pluto" and field 1 table NULL yields "pluto;7;". A NULL record is
    ''' returned unchanged.
    ''' </summary>
    Private Function ResolvedValues() As String
        Dim S_Out As String
        Dim X As String
        Dim mValues As String()
        Dim myX As String()
        Dim mValue As String
        Dim mValuePair As String() 'Code + description
        Dim mField As FieldStructure
        Dim FIndex As Integer

        S_Out = m_Value
        CheckFields()

        If m_Value <> NullValue AndAlso Not mFields Is Nothing AndAlso mFields.Items.Count > 0 Then
            S_Out = ""
            mValues = m_Value.Split(";")
            FIndex = 0
            For Each mValue In mValues
                ' Entries beyond the field count, or whose field has no decode table, pass through
                ' unchanged.
                If Not mFields Is Nothing AndAlso FIndex < mFields.Items.Count AndAlso mFields(FIndex).FieldsValues <> NullValue Then
                    'leggo la tabella di decodifica dei campi
                    'la stringa è 12;pippo|14;pluto

                    myX = mFields(FIndex).FieldsValues.Split("|")
                    For Each X In myX
                        mValuePair = X.Split(";")
                        ' An empty entry is never decoded, and a pair without a description leaves
                        ' the code as it is.
                        If mValue <> "" AndAlso mValue = mValuePair(0) AndAlso mValuePair.Length > 1 Then
                            mValue = mValuePair(1)
                            'cambio stringa
                            Exit For
                        End If
                    Next X
                End If
                S_Out &= mValue & ";"
                FIndex += 1
            Next
        End If

        Return S_Out
    End Function

    ''' <summary>
    ''' values lists field positions to show, in the given order, from the resolved text; positions
    ''' out of range are skipped. Example: resolved "pluto;7;" and values {1, 0} give "7;pluto".
    ''' With no positions the raw value is returned minus its last character.
    ''' </summary>
    Public Function ShowValue(ByVal values() As Integer) As String
        Dim S_Out As String
        Dim ResValues As String
        Dim myValues As String()
        Dim X As Integer

        ResValues = ResolvedValues()

        If values Is Nothing OrElse values.Length = 0 Then
            S_Out = m_Value.Substring(0, m_Value.Length - 1)
        Else
            'aggiungi solo i valori della lista
            myValues = ResValues.Split(";")
            S_Out = ""
            For X = 0 To values.Length - 1
                If values(X) >= 0 AndAlso values(X) < myValues.Length Then
                    S_Out &= myValues(values(X)) & ";"
                End If
            Next

            If S_Out.EndsWith(";") Then S_Out = S_Out.Substring(0, S_Out.Length - 1)
        End If
        Return S_Out
    End Function

    ''' <summary>
    ''' Inserts when ID is 0 and then takes the highest ID in RECORDS as this record's ID, otherwise
    ''' updates the row by ID; the value passes through CText.ToUnicode and FormatSQL before being
    ''' quoted into the SQL. With maxTries at 1 the loop makes a single attempt.
    ''' </summary>
    Public Function Save() As Boolean Implements IRecord.Save
        Dim sSql As String
        Dim mDatamanager As DataManager

        mDatamanager = DataManager.getSingletonDataManager

        Dim maxTries As Integer = 1

        Dim S_Out As Boolean = False
        While (maxTries > 0)
            If m_ID = 0 Then

                sSql = "INSERT INTO RECORDS (ID_DAT,ID_ARC,REC_INDEX,REC_VALUE) VALUES (" & m_IDDatabase.ToString & "," & m_IDArchive.ToString & "," & m_Index & ",'" & mDatamanager.FormatSQL(CText.ToUnicode(m_Value.ToString)) & "') "

                If mDatamanager.ExecuteCommand(sSql) Then
                    m_ID = CInt(mDatamanager.ExecuteScalar("SELECT Max(ID) as MAXID From RECORDS"))
                    maxTries = 0
                    S_Out = True
                Else
                    maxTries -= 1
                End If

            Else
                sSql = "UPDATE RECORDS SET ID_DAT = " & m_IDDatabase.ToString & ", ID_ARC = " & m_IDArchive.ToString & ", REC_INDEX = " & m_Index.ToString & ", REC_VALUE = '" & mDatamanager.FormatSQL(CText.ToUnicode(m_Value.ToString)) & "' WHERE ID = " & m_ID.ToString & " "

                If mDatamanager.ExecuteCommand(sSql) Then
                    maxTries = 0
                    S_Out = True
                Else
                    Thread.Sleep(100)
                    maxTries -= 1
                End If
            End If
        End While

        ' The dirty flag is cleared only after the database accepted the write.
        If S_Out Then
            m_ChangedValue = False
        End If

        Return S_Out
    End Function

    ''' <summary>
    ''' Hands this record to a read command, starts it with 5000 when the serial port number is 0
    ''' and 500 otherwise, and blocks while polling Done every 10 ms. On success the value is
    ''' converted from the code page to Unicode, marking the record changed if that altered it; the
    ''' error number is kept in LastExeption, 0 meaning success.
    ''' </summary>
    Public Function Read(ByVal m_IndexArchive As Integer, ByVal Serial As SerialPort, Optional ByVal codepage As Integer = -1) As Boolean
        Dim myCmd As CommCommandReadRecord
        Dim myval As String

        myCmd = New CommCommandReadRecord(Serial)
        myCmd.Record = Me
        myCmd.IndexArchive = m_IndexArchive

        If Serial.Port232.Port = 0 Then
            myCmd.Start(5000)
        Else
            myCmd.Start(500)
        End If

        While Not myCmd.Done
            Threading.Thread.Sleep(10)
        End While

        'Assign Record Codepage
        If myCmd.LastException.Number = 0 Then
            myval = m_Value
            m_Value = CText.CodePageToUnicode(m_Value, codepage)
            If m_Value <> myval Then
                m_ChangedValue = True
            End If
        End If

        m_LastException = myCmd.LastException.Number

        Return (myCmd.LastException.Number = 0)
    End Function

    Public Function Write(ByVal m_IndexArchive As Integer, ByVal Serial As SerialPort, Optional ByVal codepage As Integer = -1, Optional ByVal broadcast As Boolean = False) As Boolean
        Dim myCmd As CommCommandWriteRecord
        Dim oldvalue As String

        'assign default rules
        oldvalue = m_Value
        ' m_Value holds its code page form only while the command runs, so the command sends
        ' converted text; restoring it directly afterwards keeps the stored value Unicode and
        ' leaves the dirty flag alone.
        m_Value = CText.ToCodePage(oldvalue, codepage)

        myCmd = New CommCommandWriteRecord(Serial)
        myCmd.Record = Me
        myCmd.IndexArchive = m_IndexArchive

        If Serial.Port232.Port = 0 Then
            If broadcast Then
                ' Broadcast writes on port 0 start with the shorter value of 60.
                myCmd.Start(60)
            Else
                myCmd.Start(5000)
            End If
        Else
            myCmd.Start(1500)
        End If

        While Not myCmd.Done
            Threading.Thread.Sleep(10)
        End While

        'reassign previous buffer
        m_Value = oldvalue
        m_LastException = myCmd.LastException.Number
        Return (myCmd.LastException.Number = 0)
    End Function

    ''' <summary>
    ''' A new record starts as NULL and clean; the Value setter is bypassed so no change is flagged.
    ''' </summary>
    Public Sub New()
        m_ChangedValue = False
        m_Value = NullValue
        m_ChangedValue = False
    End Sub

    ''' <summary>
    ''' Returns the first semicolon-separated field of the value.
    ''' </summary>
    Public Overrides Function ToString() As String
        Dim mValuePair() As String
        mValuePair = m_Value.Split(";")
        If mValuePair.Length > 0 Then
            Return mValuePair(0)
        Else
            Return ""
        End If
    End Function

    ''' <summary>
    ''' Builds a list row whose text is the index padded to four digits (7 becomes "0007") and whose
    ''' subitems are the value's fields in display form; a Table passed as objroot becomes this
    ''' record's table before fields load, and Tag points back to the record.
    ''' </summary>
    Public Overrides ReadOnly Property ListItem(Optional ByVal objroot As Object = Nothing) As System.Windows.Forms.ListViewItem
        Get
            Dim myItem As ListViewItem
            Dim i As Integer
            Dim myValues As String()
            Dim myValue As String
            Dim s As String
            Dim mX As Integer
            Dim myVPair As String() 'Value key-pair
            Dim X As String
            Dim mValuePair As String()

            If Not objroot Is Nothing AndAlso TypeOf objroot Is Table Then
                m_Table = objroot
            End If

            CheckFields()
            myItem = New ListViewItem
            s = m_Value

            myItem.Text = m_Index.ToString.PadLeft(4, "0")
            mX = 1

            myValues = s.Split(";")
            For Each myValue In myValues
                ' Display rules per field: NULL shows as EMPTY, a code found in the field's decode
                ' table shows its description, a field with several values shows "...", and a
                ' foreign key of -1 shows blank.
                If myValue = NullValue Then
                    myValue = NullText
                ElseIf Not mFields Is Nothing AndAlso mX <= mFields.Items.Count Then
                    If mFields(mX - 1).FieldsValues <> NullValue Then
                        myVPair = mFields(mX - 1).FieldsValues.Split("|")
                        For Each X In myVPair
                            mValuePair = X.Split(";")
                            If myValue = mValuePair(0) Then
                                If mValuePair.Length > 1 Then
                                    myValue = mValuePair(1)
                                End If
                                Exit For
                            End If
                        Next X
                    Else
                        ' For foreign-table fields "..." is shown even when the value is empty,
                        ' unlike plain multi-valued fields.
                        If mFields(mX - 1).ForeignTable >= 0 Then
                            If mFields(mX - 1).Number > 1 Then
                                myValue = "..."
                            ElseIf myValue = "-1" Then
                                myValue = ""
                            End If
                        Else
                            If mFields(mX - 1).Number > 1 AndAlso myValue <> "" Then
                                myValue = "..."
                            End If
                        End If
                    End If
                End If

                If mX > i Then
                    myItem.SubItems.Add(myValue)
                Else
                    myItem.SubItems(mX).Text = myValue
                End If
                mX += 1
            Next

            'empty cell
            For mX = myValues.Length + 1 To i
                myItem.SubItems(mX).Text = ""
            Next
            myItem.Tag = Me
            Return myItem
        End Get
    End Property

    ''' <summary>
    ''' With multi set no menu is returned, so editing is offered only for a single selection.
    ''' </summary>
    Public Overrides ReadOnly Property Menu(Optional ByVal multi As Boolean = False) As System.Windows.Forms.ContextMenu
        Get
            Dim cm As ContextMenu
            If multi Then Return Nothing
            cm = New ContextMenu
            cm.MenuItems.Add(FMain.Dictionary.GetText("TXT_TABLE_EDIT_RECORD", DTXT_TABLE_EDIT_RECORD), AddressOf EditRecord)
            Return cm
        End Get
    End Property

    Public Overrides Function EditItem() As Boolean
        EditRecord()
    End Function

    Private Sub EditRecord(ByVal sender As Object, ByVal e As System.EventArgs)
        EditRecord()
    End Sub

    ''' <summary>
    ''' Reopens the edit form for as long as it reports ListmodeChanged; each time Edit returns an
    ''' object the record is saved, the customer's update date is stamped through the table and a
    ''' refresh is raised.
    ''' </summary>
    Public Sub EditRecord()
        Dim restart As Boolean
        Do
            restart = False
            Dim mfedit As New FRecord
            If Not mfedit.Edit(Me, m_Table, Nothing) Is Nothing Then
                Save()
                m_Table.UpdateCustomerDate()
                OnRefresh()
            End If
            If mfedit.ListmodeChanged Then
                restart = True
            End If
        Loop While restart
    End Sub

    ''' <summary>
    ''' Loads the field structure once: from the owning table when there is one, otherwise from the
    ''' archive ID; a structure already set through Fields is kept.
    ''' </summary>
    Private Sub CheckFields()
        If mFields Is Nothing Then
            If Not m_Table Is Nothing Then
                mFields = m_Table.Fields
            Else
                'caso go to
                mFields = New FieldsStructure(m_IDArchive)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Produces an export line with one entry per field, joined by semicolons; a NULL record is
    ''' returned as NULL. Fields with Number above 1 hold their values packed in FieldSize-wide
    ''' pieces, which are split apart with spaces. Example: FieldSize 3, Number 3 and "abcdefgh"
    ''' give "abc def gh", the last piece being shorter.
    ''' </summary>
    Public Function CsvRecord() As String
        Dim X As Integer
        Dim s As String
        Dim sValues As String
        Dim myFS As FieldStructure
        Dim XX As Integer

        s = ""
        If m_Value = NullValue Then
            'solo lista
            s = m_Value
        Else
            ' Reads mFields directly, so the structure must already be loaded, for instance
            ' through Fields or ListItem.
            For X = 0 To mFields.Count - 1
                sValues = m_Value.Split(";")(X)
                myFS = mFields.Item(X)
                'caso di campo multiplo
                If myFS.Number > 1 AndAlso sValues.Length >= myFS.FieldSize Then
                    For XX = 0 To myFS.Number - 1
                        s &= sValues.Substring(XX * myFS.FieldSize, Math.Min(myFS.FieldSize, sValues.Length - XX * myFS.FieldSize))
                        ' Stops once the text is used up, so no empty pieces or trailing spaces
                        ' are added.
                        If sValues.Length <= (XX + 1) * myFS.FieldSize Then
                            Exit For
                        End If

                        If XX < myFS.Number - 1 Then
                            s &= " "
                        End If
                    Next
                Else
                    s &= sValues
                End If

                If X < (mFields.Count - 1) Then
                    s &= ";"
                End If
            Next
        End If
        Return s
    End Function

    ''' <summary>
    ''' Orders records by Index so Records can sort its list; an object that is not a Record
    ''' compares as equal.
    ''' </summary>
    Public Function CompareTo(ByVal obj As Object) As Integer Implements IComparable.CompareTo
        Dim O_Value As Record
        If TypeOf obj Is Record Then
            O_Value = obj
            If m_Index > O_Value.Index Then
                Return 1
            ElseIf m_Index < O_Value.Index Then
                Return -1
            End If
        End If
        Return 0
    End Function

End Class
