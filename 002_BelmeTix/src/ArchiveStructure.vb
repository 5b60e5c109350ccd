''' <summary>
''' Holds one archive definition of a scale (name, record count, record size, decimals, index and
''' its fields) and moves it between the ARCHIVES table, an XML element and a list view. Values come
''' from a database row by ID, from an XML element through LoadXML, or through the properties. Save
''' then inserts or updates the row and refreshes the owning customer's update date through
''' UpdateCustomerDate. The field list is created lazily with the archive's ID at first access. Code
''' that needs fields tied to a saved archive must therefore save before touching Fields, as
''' CompileStructure does.
''' </summary>
Public Class ArchiveStructure
    Inherits Base

    Private m_Name As String
    Public Property Name() As String
        Get
            Return m_Name
        End Get
        Set(ByVal Value As String)
            m_Name = Value
        End Set
    End Property

    Private m_NMaxRecords As Integer
    Public Property NMaxRecords() As Integer
        Get
            Return m_NMaxRecords
        End Get
        Set(ByVal Value As Integer)
            m_NMaxRecords = Value
        End Set
    End Property

    Private m_RecordSize As Integer
    Public Property RecordSize() As Integer
        Get
            Return m_RecordSize
        End Get
        Set(ByVal Value As Integer)
            m_RecordSize = Value
        End Set
    End Property

    Private m_Decimals As Integer
    Public Property Decimals() As Integer
        Get
            Return m_Decimals
        End Get
        Set(ByVal Value As Integer)
            m_Decimals = Value
        End Set
    End Property

    Private m_Index As Integer
    Private m_Fields As FieldsStructure

    Private m_ID As Integer
    Public Overloads Property ID() As Integer
        Get
            Return m_ID
        End Get
        Set(ByVal Value As Integer)
            m_ID = Value
        End Set
    End Property

    Private m_IDScale As Integer
    Public Overloads Property IDScale() As Integer
        Get
            Return m_IDScale
        End Get
        Set(ByVal Value As Integer)
            m_IDScale = Value
        End Set
    End Property

    Public Overloads Property Index() As Integer
        Get
            Return m_Index
        End Get
        Set(ByVal Value As Integer)
            m_Index = Value
        End Set
    End Property

    Public Overridable Overloads Property Fields() As FieldsStructure
        Get
            If m_Fields Is Nothing Then
                ' The list takes m_ID as it is at first access. This class does not pass on later
                ' changes of m_ID, such as the one Save makes on insert, which is why callers set
                ' Fields.IDArchive themselves.
                m_Fields = New FieldsStructure(m_ID)
            End If
            Return m_Fields
        End Get
        Set(ByVal Value As FieldsStructure)
            m_Fields = Value
        End Set
    End Property

    Public Overridable ReadOnly Property RecordLength() As Integer
        Get
            Dim i As Integer
            Dim f As FieldStructure
            ' Sums FieldSize over all fields, e.g. fields of sizes 4 and 6 give 10, and no fields
            ' give 0. Reading Fields here creates an empty list if none exists yet.
            For Each f In Me.Fields
                i += f.FieldSize
            Next
            Return i
        End Get
    End Property

    Public Overridable Overloads Function Save() As Boolean
        Dim _Save As String
        Dim DBM As DataManager = DataManager.getSingletonDataManager()
        ' ID 0 marks an archive not yet stored, so it is inserted and its new ID is taken as the
        ' highest ID in ARCHIVES afterwards. Any other ID updates the existing row.
        If m_ID = 0 Then
            _Save = "INSERT INTO ARCHIVES (ARC_NAME, ID_SCL,  ARC_NREC, ARC_RECSIZE,ARC_DEC,ARC_INDEX) VALUES ( '" & DBM.FormatSQL(CText.ToUnicode(m_Name.ToString)) & "'," & m_IDScale.ToString & "," _
            & DBM.FormatSQL(m_NMaxRecords.ToString) & "," & DBM.FormatSQL(m_RecordSize.ToString) & "," _
            & DBM.FormatSQL(m_Decimals.ToString) & " ," & DBM.FormatSQL(m_Index.ToString) & ") "
            If DBM.ExecuteCommand(_Save) Then
                ' From here m_ID is nonzero, so a second Save on the same object updates instead
                ' of inserting.
                m_ID = CInt(DBM.ExecuteScalar("SELECT Max(ID) as MAXID From ARCHIVES"))
            Else
                ' Both branches throw with the data manager's last error text on failure, so the
                ' method either returns True or throws and never returns False.
                Throw New Exception("Cannot Save Data!" & vbCrLf & "(" & DataManager.DBErrorMessage & ")" & vbCrLf)
            End If
        Else
            If Not DBM.ExecuteCommand("UPDATE ARCHIVES SET ARC_NAME = '" & DBM.FormatSQL(CText.ToUnicode(m_Name.ToString)) & "', ID_SCL = " & m_IDScale.ToString _
            & ", ARC_NREC = " & DBM.FormatSQL(m_NMaxRecords.ToString) & ", ARC_RECSIZE = " & DBM.FormatSQL(m_RecordSize.ToString) _
            & ", ARC_DEC = " & DBM.FormatSQL(m_Decimals.ToString) & ", ARC_INDEX = " & DBM.FormatSQL(m_Index.ToString) & " WHERE ID = " & m_ID.ToString & " ") Then
                Throw New Exception("Cannot Save Data!" & vbCrLf & "(" & DataManager.DBErrorMessage & ")" & vbCrLf)
            End If
        End If
        ' Reached only after a successful write, so the customer date changes only when the row
        ' was stored.
        Me.UpdateCustomerDate()
        Return True
    End Function

    Public Sub New()

    End Sub

    ''' <summary>
    ''' Fields are skipped here because SkipFields is True. CompileStructure loads them with a
    ''' second LoadXML once the archive may have an ID.
    ''' </summary>
    Public Sub New(ByVal xmlNode As Xml.XmlElement, Optional ByVal compilelanguage As String = "")
        LoadXML(xmlNode, True, compilelanguage, False)
    End Sub


    Public Sub LoadXML(ByVal xmlNode As Xml.XmlElement, Optional ByVal SkipFields As Boolean = False, Optional ByVal compilelanguage As String = "", Optional ByVal no_save_fields As Boolean = False)
        ' Child names are compared in upper case, so NREC and nrec both match. Unknown children
        ' are ignored, and a non-numeric NREC, RSIZE or DEC makes Integer.Parse throw. ID and
        ' index are never read from XML.
        For Each xmlChild As Xml.XmlNode In xmlNode.ChildNodes
            Select Case xmlChild.Name.ToUpper(System.Globalization.CultureInfo.InvariantCulture)
                Case "NAME"
                    'Name
                    Me.m_Name = SetupElement.FilterLanguage(DirectCast(xmlChild, Xml.XmlElement), compilelanguage)
                Case "NREC"
                    Me.m_NMaxRecords = Integer.Parse(xmlChild.InnerText)
                Case "RSIZE"
                    Me.m_RecordSize = Integer.Parse(xmlChild.InnerText)
                Case "DEC"
                    Me.m_Decimals = Integer.Parse(xmlChild.InnerText)
                Case "FIELDS"
                    If Not SkipFields Then
                        Dim xmlNode2 As Xml.XmlNode
                        Dim fld As FieldStructure

                        For Each xmlNode2 In xmlChild.ChildNodes
                            Select Case xmlNode2.Name.ToUpper(System.Globalization.CultureInfo.InvariantCulture)
                                Case "FIELD"
                                    fld = New FieldStructure(DirectCast(xmlNode2, Xml.XmlElement), compilelanguage)
                                    ' Reading Fields creates the list with the current m_ID if it
                                    ' does not exist yet. no_save_fields is handed unchanged to
                                    ' the list's Add.
                                    Me.Fields.Add(fld, no_save_fields)
                            End Select
                        Next
                    End If
            End Select
        Next
    End Sub

    ''' <summary>
    ''' With no matching row every member keeps its default, including ID 0. Index is loaded too.
    ''' </summary>
    Public Sub New(ByVal IDArchive As Integer)
        Dim a As OleDb.OleDbDataReader
        a = DataManager.getSingletonDataManager().ExecuteQuery("SELECT * From ARCHIVES WHERE ID = " & CStr(IDArchive) & " ")
        ' Only the first matching row is read.
        a.Read()
        If a.HasRows Then
            m_IDScale = CInt(a("ID_SCL"))
            m_Name = CText.FromUnicode(a.Item("ARC_NAME").ToString)
            m_Name = CText.FromUnicode(m_Name)
            m_NMaxRecords = CInt(a.Item("ARC_NREC"))
            m_RecordSize = CInt(a.Item("ARC_RECSIZE"))
            m_Decimals = CInt(a.Item("ARC_DEC"))
            m_Index = CInt(a.Item("ARC_INDEX"))
            m_ID = CInt(a.Item("ID"))
        End If
        a.Close()
    End Sub

    Public Overrides ReadOnly Property ListItem(Optional ByVal objroot As Object = Nothing) As ListViewItem
        Get
            ' The item shows the name and carries this object in Tag, so a selected row can be
            ' mapped back to its archive.
            Dim tmp As New ListViewItem(m_Name)
            tmp.Tag = Me
            Return tmp
        End Get
    End Property

    Public Function UpdateCustomerDate() As Boolean
        Dim Sc As Scale
        Dim Cst As Customer
        Dim Ret As Boolean
        Ret = False
        ' Nothing converts to 0 for an Integer, so an archive with scale ID 0 changes nothing and
        ' returns False. Otherwise the scale's customer is loaded and the result of its
        ' SetUpdateDate is returned.
        If Not m_IDScale = Nothing Then
            Sc = New Scale(m_IDScale, Nothing)
            Cst = Customer.Retrieve(Sc.IDCST, Nothing)
            Ret = Cst.SetUpdateDate
        End If
        Return Ret
    End Function

End Class
