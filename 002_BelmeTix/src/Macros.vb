' Keeps a list of Macro objects keyed by their code (ID), with lookup by code, two ways to add,
' creation through the macro's editor and removal by code; none of this touches the database.
Imports System.Data.OleDb

Public Class Macros
	Inherits BaseCollection
	
	Private m_IDSoftwareVersion As Integer
	
	''' <summary>
	''' RichiamaMacro
	''' </summary>
	''' <param name="Index">parametro Index</param>
	Default Public Property Item(Index As Integer) As Macro
		Get
			' Index is the list position, not the macro code; SeekItem looks up by code.
			Return CType(InnerList.Item(Index), Macro)
		End Get
		
		Set(value As Macro)
			InnerList.Item(Index) = value
		End Set
	End Property
	
	Public Function SeekItem(IDToSeek As Integer) As Macro
		Dim tmp As Macro
		For Each tmp In InnerList
			If tmp.ID = IDToSeek Then
				Return tmp
			End If
		Next
		Return Nothing
	End Function
	''' <summary>
	''' Add
	''' </summary>
	''' <param name="Code">parametro Code</param>
	''' <param name="Name">parametro Name</param>
	''' <param name="Notes">parametro Notes</param>
	''' <param name="Terminator">parametro Terminator</param>
	''' <param name="IDSoftwareVersion">parametro IDSoftwareVersion</param>
	''' <param name="Save">parametro Save</param>
	Public Sub Add(Code As Integer, Name As String, Notes As String, Terminator As Boolean, IDSoftwareVersion As Integer, Optional Save As Boolean = False)
		
		' Builds the macro and appends it only if no listed macro has the same code; a duplicate
		' code is ignored without error.
		Dim mac As New Macro
		mac.Name = Name
		mac.ID = Code
		mac.IDSoftwareVersion = IDSoftwareVersion
		mac.Notes = Notes
		mac.Terminator = Terminator
		If SeekItem(mac.ID) Is Nothing Then
			InnerList.Add(mac)
		End If
		mac = Nothing
	End Sub
	
	''' <summary>
	''' Appends without the duplicate-code check that the other Add performs.
	''' </summary>
	Public Sub Add(Value As Macro)
		InnerList.Add(Value)
	End Sub
	
	''' <summary>
	''' The new macro takes this collection's m_IDSoftwareVersion and is added only when Base's
	''' EditItem returns True.
	''' </summary>
	Public Overrides Function NewItem() As IBase
		Dim c As New Macro
		c.IDSoftwareVersion = m_IDSoftwareVersion
		If c.EditItem() Then
			Add(c)
			Return c
		End If
		Return Nothing
	End Function
	''' <summary>
	''' Macros
	''' </summary>
	Sub New 	
	End Sub
	
	''' <summary>
	''' Removes the macro with that code, if there is one; returns True only when one was found.
	''' </summary>
	Public Function RemoveItem(IDChild As Integer) As Boolean
	Dim m As Macro = SeekItem(IDChild)
	InnerList.Remove(m)
	Return m IsNot Nothing
	End Function
	
	
End Class
