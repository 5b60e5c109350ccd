' Holds the Scale records of one customer, loaded from the Scales table in serial-number order,
' and offers lookup and removal by ID. Both Add overloads call Save on an item whose ID is 0
' before adding it, so rows read from the database keep their stored ID and are saved again only
' if that ID is 0.
Imports System.Data.OleDb
Imports Dallaza.Communication

Public Class Scales
    Inherits BaseCollection

    Private m_IDCustomer As Integer

    ''' <summary>
    ''' Indexes by list position, not by ID; SeekItem is the lookup by ID.
    ''' </summary>
    Default Public Shadows Property item(ByVal Index As Integer) As Scale
        Get
            Return CType(MyBase.InnerList.Item(Index), Scale)
        End Get
        Set(ByVal Value As Scale)
            MyBase.InnerList.Item(Index) = Value
        End Set
    End Property

    ''' <summary>
    ''' Linear scan that returns the first Scale with the given ID, or Nothing when there is none.
    ''' </summary>
    Public Function SeekItem(ByVal IDToSeek As Integer) As Scale
        For Each S As Scale In InnerList
            If S.ID = IDToSeek Then
                Return S
            End If
        Next
        Return Nothing
    End Function

    Public Overloads Sub Add(ByVal SN As String, ByVal Version As String, ByVal Notes As String, ByVal IDCST As Integer, Optional ByVal ID As Integer = 0, Optional ByVal codepage As Integer = 0, Optional ByVal lang As String = "", Optional ByVal serialno As String = "", Optional ByVal sport As SerialPort = Nothing)
        Dim val As New Scale
        val.SN = SN
        val.Version.ay = Version
        val.IDCST = IDCST
        val.Notes = Notes
        val.ID = ID
        val.CodePage = codepage
        val.Language = lang
        val.SerialNumber = serialno
        val.LinkedPort = sport
        ' ID 0 marks a scale not yet stored, so it is saved before it joins the list.
        If (ID = 0) Then val.Save(Nothing, True)

        MyBase.InnerList.Add(val)

        val = Nothing
    End Sub

    Public Overloads Sub Add(ByVal Value As Scale)
        If (Value.ID = 0) Then Value.Save(Nothing, True)

        MyBase.InnerList.Add(Value)
    End Sub

    ''' <summary>
    ''' Creates a scale bound to this collection's customer and adds it only when EditItem returns
    ''' True; otherwise it returns Nothing and the list is unchanged.
    ''' </summary>
    Public Overrides Function NewItem() As IBase
        Dim p As New Scale
        p.IDCST = Me.m_IDCustomer
        If (p.EditItem()) Then
            Me.Add(p)
            Return p
        Else
            Return Nothing
        End If
    End Function

    Public Sub New(ByVal IdCustomer As Integer, Optional ByVal dmanager As DataManager = Nothing)
		Dim vers As New Version
		Dim dmng As DataManager
		If (dmanager Is Nothing) Then
			dmng = DataManager.getSingletonDataManager()
		Else
			dmng = dmanager
		End If
		Me.m_IDCustomer = IdCustomer
		Dim drdr As OleDbDataReader = dmng.ExecuteQuery("SELECT * From Scales WHERE ID_CST  = " & IdCustomer & " Order by  SCL_SN")
		While drdr.Read
			' One Version object is reused for every row; only its ay string is handed to Add,
			' which assigns it to the new Scale.
			vers.ay = drdr("SCL_VERSION").ToString()
			Dim machine_lang As Integer = 0
			' Each optional column falls back to a default when reading or converting it fails,
			' for example when it holds DBNull or is absent from the table.
			Try
				machine_lang = CInt(drdr("SCL_INSLANGUAGE"))
			Catch ex As Exception
				machine_lang = 0
			End Try
			Dim machine_lang_desc As String = ""
			Try
				machine_lang_desc = CStr(drdr("SCL_INSLANGUAGEDESC"))
			Catch ex As Exception
				machine_lang_desc = ""
			End Try
			Dim machine_serial_number As String = ""
			Try
				machine_serial_number = CStr(drdr("SCL_SERIALNUMBER"))
			Catch ex As Exception
				machine_serial_number = ""
			End Try
			Dim linked_port As SerialPort = Nothing
			Try
				' A port object is created only for a non-empty SCL_COMPORT value; null, empty or
				' failing values leave the scale without a linked port.
				If (Not IsDBNull(drdr("SCL_COMPORT"))) Then
					Dim port_name As String = CStr(drdr("SCL_COMPORT"))
					If (Not port_name = "") Then
						linked_port = New SerialPort(port_name, False)
					Else
						linked_port = Nothing
					End If
				Else
					linked_port = Nothing
				End If
			Catch ex As Exception
				linked_port = Nothing
			End Try
			Add(CText.FromUnicode(drdr("SCL_SN").ToString()), vers.ay, CText.FromUnicode(drdr("SCL_NOTES").ToString()), CInt(drdr("ID_CST")), CInt(drdr("ID")), machine_lang, machine_lang_desc, machine_serial_number, linked_port)
		End While
		vers = Nothing
		drdr.Close()
	End Sub

    ''' <summary>
    ''' Removes the first scale with this ID, and returns False when none exists.
    ''' </summary>
    Public Function RemoveItem(ByVal IDChild As Integer) As Boolean
        Dim S As Scale = SeekItem(IDChild)
        If S Is Nothing Then Return False
        InnerList.Remove(S)
        Return True
    End Function
End Class
