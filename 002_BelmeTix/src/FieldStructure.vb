' Keeps the field definitions of one archive, loaded from and saved to the FIELDS table or built
' from a setup XML element. FieldsStructure's constructor reads each FIELDS row of an archive in
' ID order and passes it through the long Add overload. That overload builds a FieldStructure,
' parses comma lists into integer arrays, stamps the collection's archive ID and saves only when
' the ID is 0. FieldStructure.Save inserts a new row and reads back its ID, or updates the
' existing row by ID, and the data type travels to and from the table as a one-letter code through
' TypeFrom and TypeTo. SetHelps copies help text from another archive's fields whose names match.
Imports System.Data.OleDb
Imports System.Xml
Imports System.Globalization

Imports BelmeTix.SetupElement

#Region " Fields Structure "

Public Class FieldsStructure
    Inherits BaseCollection

    ''' <summary>
    ''' Archive ID copied onto each field by both Add overloads, overwriting whatever the field
    ''' carried; it is set in the constructor before rows are loaded so loaded fields receive it.
    ''' </summary>
    Private m_IDArchive As Integer

    ''' <summary>
    ''' Typed indexer over the inherited InnerList; items arrive through the Add overloads here,
    ''' which only add FieldStructure objects, so the getter's implicit conversion holds for them.
    ''' </summary>
    Default Public Shadows Property Item(ByVal Index As Integer) As FieldStructure
        Get
            Return Me.InnerList.Item(Index)
        End Get
        Set(ByVal value As FieldStructure)
            Me.InnerList.Item(Index) = value
        End Set
    End Property

    ''' <summary>
    ''' Changing this does not touch fields already in the list; only fields added afterwards take
    ''' the new value.
    ''' </summary>
    Public Property IDArchive() As Integer
        Get
            Return m_IDArchive
        End Get
        Set(ByVal value As Integer)
            m_IDArchive = value
        End Set
    End Property

    ''' <summary>
    ''' Builds a field from column-style values and appends it. DataType is a one-letter code, and
    ''' ForeignFields and LinkedFields are comma lists in which entries that do not parse as
    ''' integers are skipped, e.g. "3,x,7" gives {3,7}. With ID 0 the field is inserted through Save
    ''' before it joins the list, so it enters already holding its database ID; a nonzero ID means
    ''' the row exists and nothing is written.
    ''' </summary>
    Public Shadows Sub Add(ByVal Name As String, ByVal DataType As String, ByVal FieldSize As Integer, ByVal Decimals As Integer, ByVal ForeignTable As Integer, ByVal ForeignFields As String, ByVal Number As Integer, ByVal RW As String, Optional ByVal ID As Integer = 0, Optional ByVal FieldsValues As String = "NULL", Optional ByVal compulsory As Boolean = False, Optional ByVal LinkedFields As String = "", Optional ByVal FKView As FieldStructure.TLinkedFieldView = FieldStructure.TLinkedFieldView.LFV_SINGLE)
        Dim fldstr As New FieldStructure
        Dim parts() As String

        With fldstr
            .Name = Name
            ' TypeFrom also stores the type in the field itself; an unknown or lower-case code
            ' leaves the default Chars, the enum's zero value.
            .Type = .TypeFrom(DataType)
            .FieldSize = FieldSize
            .Decimals = Decimals
            .ForeignTable = ForeignTable
            If ForeignFields <> "" Then
                parts = ForeignFields.Split(","c)
                Dim ff As Integer
                ' The array grows by one slot per parsed number: the first hit allocates one
                ' element, each later hit extends it with ReDim Preserve, and the value goes in
                ' the last slot, so input order is kept.
                For i As Integer = 0 To parts.Length - 1
                    If Integer.TryParse(parts(i), ff) Then
                        If .ForeignFields Is Nothing OrElse .ForeignFields.Length = 0 Then
                            ReDim .ForeignFields(0)
                        Else
                            ReDim Preserve .ForeignFields(.ForeignFields.Length)
                        End If
                        .ForeignFields(.ForeignFields.Length - 1) = ff
                    End If
                Next
            End If
            .Compulsory = compulsory
            If LinkedFields <> "" Then
                parts = LinkedFields.Split(","c)
                For i As Integer = 0 To parts.Length - 1
                    Dim ff As Integer
                    If Integer.TryParse(parts(i), ff) Then
                        If .LinkedFields Is Nothing OrElse .LinkedFields.Length = 0 Then
                            ReDim .LinkedFields(0)
                        Else
                            ReDim Preserve .LinkedFields(.LinkedFields.Length)
                        End If
                        .LinkedFields(.LinkedFields.Length - 1) = ff
                    End If
                Next
            End If
            .Number = Number
            .RW = RW
            ' Taken from the collection, not from the caller, so each field built here belongs to
            ' this collection's archive.
            .IDArchive = Me.m_IDArchive
            .FieldsValues = FieldsValues
            .FKView = FKView
            .ID = ID
            ' Save runs only after every property above is set, because its INSERT writes all of
            ' them at once and then assigns the ID.
            If ID = 0 Then
                .Save()
            End If
        End With

        Me.InnerList.Add(fldstr)
        fldstr = Nothing
    End Sub
    ''' <summary>
    ''' Adds an existing field after overwriting its IDArchive with this collection's. A field with
    ''' ID 0 is inserted unless no_save_fields is True; in that case it joins the list with no
    ''' database row and keeps ID 0, so a later Save call would insert it.
    ''' </summary>
    Public Shadows Sub Add(ByVal Value As FieldStructure, Optional ByVal no_save_fields As Boolean = False)
        Value.IDArchive = Me.m_IDArchive
        If Value.ID = 0 AndAlso Not no_save_fields Then
            Value.Save()
        End If
        Me.InnerList.Add(Value)
    End Sub

    Public Sub New(ByVal IDArchive As Integer)
        ' Rows come back in ascending ID order, so the list follows that order; each is added with
        ' its stored ID, which keeps the Add overload from saving it again.
        Dim DBtmp As OleDbDataReader = DataManager.getSingletonDataManager.ExecuteQuery("SELECT * From FIELDS WHERE ID_ARC = " & IDArchive & " ORDER BY ID")
        ' Must be assigned before the loop, because Add copies it onto every field it creates.
        m_IDArchive = IDArchive
        Do While DBtmp.Read
            ' FLD_NAME is written through CText.ToUnicode in Save and read back through
            ' CText.FromUnicode here; a null FLD_FKVIEW is read as LFV_SINGLE, otherwise the
            ' stored integer is cast to the enum.
            Add(CText.FromUnicode(DBtmp("FLD_NAME").ToString), _
                             DBtmp("FLD_TYPE").ToString, _
                             CInt(DBtmp("FLD_SIZE")), _
                             CInt(DBtmp("FLD_DEC")), _
                             CInt(DBtmp("FLD_FKEY")), _
                             DBtmp("FLD_FFIELDS").ToString, _
                             CInt(DBtmp("FLD_NUM")), _
                             DBtmp("FLD_RW").ToString, _
                             CInt(DBtmp("ID")), _
                             DBtmp("FLD_VALUES").ToString, _
                             CBool(DBtmp("FLD_COMPULSORY")), _
                             DBtmp("FLD_LFIELDS").ToString, _
                             DirectCast(IIf(DBtmp("FLD_FKVIEW") Is System.DBNull.Value, FieldStructure.TLinkedFieldView.LFV_SINGLE, DBtmp("FLD_FKVIEW")), FieldStructure.TLinkedFieldView))
        Loop
        DBtmp.Close()
    End Sub
    ''' <summary>
    ''' Linear search by ID over the current items; returns Nothing when no item has that ID.
    ''' </summary>
    Private Function SeekItem(ByVal IDToSeek As Integer) As FieldStructure
        For Each i As FieldStructure In Me
            If i.ID = IDToSeek Then Return i
        Next
        Return Nothing
    End Function
    ''' <summary>
    ''' Runs the DELETE first and touches the list only if the command succeeds; on failure the list
    ''' is unchanged and False is returned. raise_delete False removes the row and item without
    ''' calling OnAfterDelete.
    ''' </summary>
    Public Overloads Overrides Function DeleteItem(ByVal IDChild As Integer, Optional ByVal raise_delete As Boolean = True) As Boolean
        If DataManager.getSingletonDataManager.ExecuteCommand("DELETE * From FIELDS WHERE ID = " & IDChild.ToString & " ") Then
            Me.InnerList.Remove(SeekItem(IDChild))
            If raise_delete Then OnAfterDelete()
            Return True
        End If
        Return False
    End Function
    ''' <summary>
    ''' For each field here, takes Help from the first field in arcstr.Fields whose name matches
    ''' after invariant upper-casing and trimming, e.g. " Code " matches "CODE". Fields without a
    ''' match keep their current Help. Every pair of fields is compared, so the cost grows with the
    ''' product of both list sizes.
    ''' </summary>
    Public Sub SetHelps(ByVal arcstr As ArchiveStructure)
        For Each fld As FieldStructure In Me
            For Each arcfld As FieldStructure In arcstr.Fields
                If arcfld.Name.ToUpper(CultureInfo.InvariantCulture).Trim = fld.Name.ToUpper(CultureInfo.InvariantCulture).Trim Then
                    fld.Help = arcfld.Help
                    Exit For
                End If
            Next
        Next
    End Sub
End Class

#End Region

#Region " Field Structure "

''' <summary>
''' One field definition: the values stored in a FIELDS row, the foreign and linked field numbers
''' held as integer arrays, and help text, which Save does not write.
''' </summary>
Public Class FieldStructure
    Inherits Base

    ''' <summary>
    ''' Stored in the table as one-letter codes through TypeTo and read back through TypeFrom: C, F,
    ''' I, L, D, B in this order.
    ''' </summary>
    Enum dnDataType
        Chars = 0
        NumericFloat = 1
        NumericInteger = 2
        NumericLong = 3
        NumericDouble = 4
        Bytes = 5
    End Enum

    ''' <summary>
    ''' Written as its integer value to FLD_FKVIEW; the XML reader accepts SINGLE and MULTI.
    ''' </summary>
    Enum TLinkedFieldView
        LFV_SINGLE = 0
        LFV_MULTI = 1
    End Enum

    Private m_Name As String
    Private m_Type As dnDataType
    Private m_FieldSize As Integer
    Private m_Decimals As Integer
    Private m_ID As Integer
    Private m_IDArchive As Integer
    ''' <summary>
    ''' Defaults to -1, and Save writes this value to FLD_FKEY unchanged when nothing else was
    ''' assigned.
    ''' </summary>
    Private m_ForeignTable As Integer = -1
    ''' <summary>
    ''' Nothing until a number is parsed; FFieldsCommaList turns Nothing or an empty array into an
    ''' empty string.
    ''' </summary>
    Private m_ForeignFields() As Integer
    Private m_RW As String
    Private m_Number As Integer
    Private m_Compulsory As Boolean
    Private m_LinkedFields() As Integer
    Private m_FKView As TLinkedFieldView = TLinkedFieldView.LFV_SINGLE
    Private m_Help As String
    ''' <summary>
    ''' Save writes this inside quotes, so the default is stored as the text NULL; the XML reader
    ''' replaces it with values joined by "|".
    ''' </summary>
    Private m_FieldsValues As String = "NULL"
    ''' <summary>
    ''' 0 means the field has no row yet; Save inserts in that case and then fills this in.
    ''' </summary>
    Public Property ID() As Integer
        Get
            Return m_ID
        End Get
        Set(ByVal value As Integer)
            m_ID = value
        End Set
    End Property
    Public Property RW() As String
        Get
            Return m_RW
        End Get
        Set(ByVal value As String)
            m_RW = value
        End Set
    End Property
    Public Property IDArchive() As Integer
        Get
            Return m_IDArchive
        End Get
        Set(ByVal value As Integer)
            m_IDArchive = value
        End Set
    End Property

    Public Property Name() As String
        Get
            Return m_Name
        End Get
        Set(ByVal value As String)
            m_Name = value
        End Set
    End Property
    Public Property Type() As dnDataType
        Get
            Return m_Type
        End Get
        Set(ByVal value As dnDataType)
            m_Type = value
        End Set
    End Property
    ''' <summary>
    ''' Maps an exact, case-sensitive code to dnDataType and stores it in the field as well as
    ''' returning it; any other input, such as "c", leaves the current type and returns it
    ''' unchanged.
    ''' </summary>
    Public Function TypeFrom(ByVal sValueInput As String) As dnDataType
        Select Case sValueInput
            Case "C"
                m_Type = dnDataType.Chars
            Case "F"
                m_Type = dnDataType.NumericFloat
            Case "I"
                m_Type = dnDataType.NumericInteger
            Case "L"
                m_Type = dnDataType.NumericLong
            Case "D"
                m_Type = dnDataType.NumericDouble
            Case "B"
                m_Type = dnDataType.Bytes
        End Select
        Return m_Type
    End Function
    ''' <summary>
    ''' Inverse of TypeFrom, used by Save. Case Else is reached only by a value outside the enum,
    ''' which is written as its number text, e.g. 7 gives "7".
    ''' </summary>
    Private Function TypeTo() As String
        Select Case m_Type
            Case dnDataType.Chars
                Return "C"
            Case dnDataType.NumericFloat
                Return "F"
            Case dnDataType.NumericInteger
                Return "I"
            Case dnDataType.NumericLong
                Return "L"
            Case dnDataType.NumericDouble
                Return "D"
            Case dnDataType.Bytes
                Return "B"
            Case Else
                Return m_Type.ToString
        End Select
    End Function

    Public Property FieldSize() As Integer
        Get
            Return m_FieldSize
        End Get
        Set(ByVal value As Integer)
            m_FieldSize = value
        End Set
    End Property
    Public Property Number() As Integer
        Get
            Return m_Number
        End Get
        Set(ByVal value As Integer)
            m_Number = value
        End Set
    End Property
    Public Property ForeignTable() As Integer
        Get
            Return m_ForeignTable
        End Get
        Set(ByVal value As Integer)
            m_ForeignTable = value
        End Set
    End Property
    Public Property ForeignFields() As Integer()
        Get
            Return m_ForeignFields
        End Get
        Set(ByVal value() As Integer)
            m_ForeignFields = value
        End Set
    End Property
    Public Property Decimals() As Integer
        Get
            Return m_Decimals
        End Get
        Set(ByVal value As Integer)
            m_Decimals = value
        End Set
    End Property
    Public Property FieldsValues() As String
        Get
            Return m_FieldsValues
        End Get
        Set(ByVal value As String)
            m_FieldsValues = value
        End Set
    End Property
    Public Property Compulsory() As Boolean
        Get
            Return m_Compulsory
        End Get
        Set(ByVal value As Boolean)
            m_Compulsory = value
        End Set
    End Property
    Public Property LinkedFields() As Integer()
        Get
            Return m_LinkedFields
        End Get
        Set(ByVal value() As Integer)
            m_LinkedFields = value
        End Set
    End Property
    Public Property FKView() As TLinkedFieldView
        Get
            Return m_FKView
        End Get
        Set(ByVal value As TLinkedFieldView)
            m_FKView = value
        End Set
    End Property
    Public Property Help() As String
        Get
            Return m_Help
        End Get
        Set(ByVal value As String)
            m_Help = value
        End Set
    End Property

    Public Sub New()

    End Sub

    ''' <summary>
    ''' Builds a field from a setup element by reading its children by upper-cased name; unknown
    ''' children are ignored and missing ones keep the field defaults. Integer.Parse throws on
    ''' non-numeric LEN, DEC, FKEY or NUM text. ID stays 0, so Save on this object inserts a new
    ''' row.
    ''' </summary>
    Public Sub New(ByVal xmlNode As XmlElement, ByVal compilelanguage As String)
        For Each node As XmlNode In xmlNode.ChildNodes
            Select Case node.Name.ToUpper(CultureInfo.InvariantCulture)
                Case "NAME"
                    m_Name = SetupElement.FilterLanguage(node, compilelanguage)
                Case "TYPE"
                    m_Type = TypeFrom(node.InnerText)
                Case "LEN"
                    m_FieldSize = Integer.Parse(node.InnerText)
                Case "DEC"
                    m_Decimals = Integer.Parse(node.InnerText)
                Case "FKEY"
                    m_ForeignTable = Integer.Parse(node.InnerText)
                Case "FFIELDS"
                    ' Entries that fail to parse are skipped; a second FFIELDS element appends to
                    ' the numbers already read instead of replacing them.
                    Dim parts() As String = node.InnerText.Split(","c)

                    If parts.Length > 0 Then
                        For i As Integer = 0 To parts.Length - 1
                            Dim ff As Integer
                            If Integer.TryParse(parts(i), ff) Then
                                If m_ForeignFields Is Nothing Then
                                    ReDim m_ForeignFields(0)
                                Else
                                    ReDim Preserve m_ForeignFields(m_ForeignFields.Length)
                                End If
                                m_ForeignFields(m_ForeignFields.Length - 1) = ff
                            End If
                        Next
                    End If

                Case "NUM"
                    m_Number = Integer.Parse(node.InnerText)
                Case "RW"
                    m_RW = node.InnerText
                Case "VALUES"
                    ' Children are joined with "|", each filtered by language first. The separator
                    ' is added only once the text is non-empty, so children that filter to an
                    ' empty string at the start leave no separator, e.g. "", "b", "c" gives "b|c".
                    ' An element with no child nodes keeps the default.
                    If node.HasChildNodes Then
                        m_FieldsValues = ""
                        For Each child As XmlNode In node.ChildNodes
                            If m_FieldsValues = "" Then
                                m_FieldsValues = SetupElement.FilterLanguage(child, compilelanguage)
                            Else
                                m_FieldsValues &= "|" & SetupElement.FilterLanguage(child, compilelanguage)
                            End If
                        Next
                    End If
                Case "COMPULSORY"
                    ' Only Y, in either case, sets it; any other text leaves the default False.
                    If node.InnerText.ToUpper(CultureInfo.InvariantCulture) = "Y" Then
                        m_Compulsory = True
                    End If
                Case "LFIELDS"
                    ' Same parsing as FFIELDS: non-numeric entries are skipped and repeated
                    ' elements append to the existing array.
                    Dim parts() As String = node.InnerText.Split(","c)
                    For i As Integer = 0 To parts.Length - 1
                        Dim ff As Integer
                        If Integer.TryParse(parts(i), ff) Then
                            If m_LinkedFields Is Nothing Then
                                ReDim m_LinkedFields(0)
                            Else
                                ReDim Preserve m_LinkedFields(m_LinkedFields.Length)
                            End If
                            m_LinkedFields(m_LinkedFields.Length - 1) = ff
                        End If
                    Next
                Case "VIEW"
                    ' SINGLE or MULTI in any case; other text leaves the current view.
                    If node.InnerText.ToUpper(CultureInfo.InvariantCulture) = "SINGLE" Then
                        m_FKView = TLinkedFieldView.LFV_SINGLE
                    ElseIf node.InnerText.ToUpper(CultureInfo.InvariantCulture) = "MULTI" Then
                        m_FKView = TLinkedFieldView.LFV_MULTI
                    End If
                Case "HELP"
                    ' With more than one child, uses the LANGUAGE child whose language attribute
                    ' matches FMain.Dictionary.Language and stops there; if none matches, or the
                    ' match is empty, the last ENGLISH child seen before stopping is used. With
                    ' zero or one child the whole inner text is taken.
                    If node.ChildNodes.Count > 1 Then

                        Dim helpeng As String = ""
                        For Each xhelp As XmlNode In node.ChildNodes
                            If xhelp.Name.ToUpper(CultureInfo.InvariantCulture) = "LANGUAGE" Then
                                If xhelp.Attributes("language").InnerText.ToUpper(CultureInfo.InvariantCulture) = FMain.Dictionary.Language.ToUpper(CultureInfo.InvariantCulture) Then
                                    m_Help = xhelp.InnerText
                                    Exit For
                                ElseIf xhelp.Attributes("language").InnerText.ToUpper(CultureInfo.InvariantCulture) = "ENGLISH" Then
                                    helpeng = xhelp.InnerText
                                End If
                            End If
                        Next
                        If m_Help = "" AndAlso helpeng <> "" Then
                            m_Help = helpeng
                        End If
                    Else
                        m_Help = node.InnerText
                    End If
            End Select
        Next
    End Sub
    ''' <summary>
    ''' Joins the numbers with commas and no spaces, e.g. {3,7} gives "3,7", the format the
    ''' collection's Add parses back; Nothing or empty gives "".
    ''' </summary>
    Private Function FFieldsCommaList() As String
        Dim s As String = ""
        If Not m_ForeignFields Is Nothing AndAlso m_ForeignFields.Length > 0 Then
            For i As Integer = 0 To m_ForeignFields.Length - 1
                s &= m_ForeignFields(i).ToString
                If i < m_ForeignFields.Length - 1 Then s &= ","
            Next
        End If
        Return s
    End Function
    Private Function LinkedFieldsCommaList() As String
        Dim s As String = ""
        If Not m_LinkedFields Is Nothing AndAlso m_LinkedFields.Length > 0 Then
            For i As Integer = 0 To m_LinkedFields.Length - 1
                s &= m_LinkedFields(i).ToString
                If i < m_LinkedFields.Length - 1 Then s &= ","
            Next
        End If
        Return s
    End Function
    ''' <summary>
    ''' Inserts when ID is 0, otherwise updates the row with that ID. A failed command throws with
    ''' DataManager.DBErrorMessage instead of returning False, so a call that returns always returns
    ''' True. Booleans are concatenated as their text, and the view as its integer.
    ''' </summary>
    Public Function Save() As Boolean
        Dim sqltxt As String
        Dim dm As DataManager = DataManager.getSingletonDataManager

        If m_ID = 0 Then
            'inserimento nuovo field
            sqltxt = "INSERT INTO FIELDS " & _
                     "(FLD_NAME, ID_ARC,   FLD_TYPE, FLD_SIZE, FLD_DEC, FLD_FKEY, FLD_NUM, FLD_VALUES, FLD_RW, FLD_FFIELDS, FLD_COMPULSORY, FLD_LFIELDS, FLD_FKVIEW ) " & _
                     "VALUES ( '" & dm.FormatSQL(CText.ToUnicode(m_Name.ToString)) & "'," & _
                                m_IDArchive.ToString & ",'" & _
                                dm.FormatSQL(TypeTo) & "'," & _
                                dm.FormatSQL(m_FieldSize.ToString) & "," & _
                                dm.FormatSQL(m_Decimals.ToString) & "," & _
                                dm.FormatSQL(m_ForeignTable.ToString) & "," & _
                                dm.FormatSQL(m_Number.ToString) & ",'" & _
                                dm.FormatSQL(m_FieldsValues.ToString) & "','" & _
                                dm.FormatSQL(m_RW.ToString) & "','" & _
                                FFieldsCommaList() & "'," & _
                                m_Compulsory & ",'" & _
                                LinkedFieldsCommaList() & "'," & _
                                CInt(m_FKView) & ") "

            ' The new ID is read back as the highest ID in FIELDS, so no other insert into FIELDS
            ' may run between the INSERT and this query.
            If dm.ExecuteCommand(sqltxt) Then
                m_ID = dm.ExecuteScalar("SELECT Max(ID) as MAXID From FIELDS")
            Else
                Throw New Exception("Cannot Save Data!" & vbCrLf & "(" & DataManager.DBErrorMessage & ")" & vbCrLf)
            End If

        Else
            'modifica field esistente
            If dm.ExecuteCommand("UPDATE FIELDS " & _
                                 "SET FLD_NAME = '" & dm.FormatSQL(CText.ToUnicode(m_Name.ToString)) & "', " & _
                                 "ID_ARC = " & m_IDArchive.ToString & ", " & _
                                 "FLD_TYPE = '" & dm.FormatSQL(TypeTo) & "', " & _
                                 "FLD_SIZE = " & dm.FormatSQL(m_FieldSize.ToString) & ", " & _
                                 "FLD_DEC  = " & dm.FormatSQL(m_Decimals.ToString) & ", " & _
                                 "FLD_FKEY  = " & dm.FormatSQL(m_ForeignTable.ToString) & ", " & _
                                 "FLD_NUM  = " & dm.FormatSQL(m_Number.ToString) & ", " & _
                                 "FLD_VALUES = '" & dm.FormatSQL(m_FieldsValues.ToString) & "', " & _
                                 "FLD_RW  = '" & dm.FormatSQL(m_RW.ToString) & "', " & _
                                 "FLD_FFIELDS = '" & FFieldsCommaList() & "', " & _
                                 "FLD_COMPULSORY = " & m_Compulsory & ", " & _
                                 "FLD_LFIELDS = '" & LinkedFieldsCommaList() & "', " & _
                                 "FLD_FKVIEW = '" & CInt(m_FKView).ToString & "' " & _
                                 "WHERE ID = " & m_ID.ToString & " ") = False Then
                Throw New Exception("Cannot Save Data!" & vbCrLf & "(" & DataManager.DBErrorMessage & ")" & vbCrLf)
            End If
        End If
        Return True
    End Function

End Class

#End Region
