' Holds one macro's definition: its code (ID), name, notes, software version, terminator settings,
' and preview and parameter-description texts. A nested MacroParamPreview record holds one entry
' per parameter. The class also supplies a list row of ID, name and notes. MacroValToStr turns a
' macro value into either a character or an @[...] escape, using the print-block start values of a
' Scale.
Imports System.Data.OleDb

Public Class Macro
	Inherits Base
	
	''' <summary>
	''' Public fields keep their default values until a caller sets them.
	''' </summary>
	Public Class MacroParamPreview 
		Public Numeric As Boolean
		Public Parameter As Integer
		Public Preview As String
		Public Expressions As String 
		
		Public Sub New
		End Sub
	End Class
	
	Public Sub New 
	End Sub
	
	Private m_IDSoftwareVersion As Integer
	Private m_ID As Integer
	Private m_Name As String
	Private m_Notes As String
	Private m_Terminator As Boolean
	Private m_Preview As String
	Private m_ParamePreview As List(Of MacroParamPreview)
	Private m_Terminators As Integer
	Private m_ParameterDescription As String
	Private m_HtmlParameterDescription As String
	
	Public Property IDSoftwareVersion As Integer
		Get
			Return m_IDSoftwareVersion
		End Get
		Set(Value As Integer)
			m_IDSoftwareVersion = Value
		End Set
	End Property
	
	Public Property ID As Integer
		Get
			Return m_ID
		End Get
		Set(Value As Integer)
			m_ID = Value
		End Set
	End Property
	
	Public Property Name As String
		Get
			Return m_Name
		End Get
		Set(Value As String)
			m_Name = Value
		End Set
	End Property
	
	Public Property Notes As String
		Get
			Return m_Notes
		End Get
		Set(Value As String)
			m_Notes = Value
		End Set
	End Property
	
	Public Property Terminator As Boolean
		Get
			Return m_Terminator
		End Get
		Set(Value As Boolean)
			m_Terminator = Value
		End Set
	End Property
	
	Public Property Preview As String
		Get
			Return m_Preview
		End Get
		Set(Value As String)
			m_Preview = Value
		End Set
	End Property
	
	Public Property ParamePreview As List(Of MacroParamPreview)
		Get
			Return m_ParamePreview
		End Get
		Set(Value As List(Of MacroParamPreview))
			m_ParamePreview = Value
		End Set
	End Property
	
	Public Property Terminators As Integer
		Get
			Return m_Terminators
		End Get
		Set(value As Integer)
			m_Terminators = value
		End Set
	End Property
	
	Public Property ParamaterDescription As String
		Get
			Return m_ParameterDescription
		End Get
		Set(Value As String)
			m_ParameterDescription = Value
		End Set
	End Property
	
	Public Property HtmlParameterDescription As String
		Get
			Return m_HtmlParameterDescription
		End Get
		Set(Value As String)
			m_HtmlParameterDescription = Value
		End Set
	End Property
	
	Public Overrides Sub CompileColumnHeader(LV As ListView)
		LV.Columns.Clear()
	End Sub
	''' <summary>
	''' The row shows ID, name and notes; for a single macro, CompileColumnHeader only clears the
	''' columns.
	''' </summary>
	Public Overrides ReadOnly Property ListItem(Optional objroot As Object = Nothing) As ListViewItem
	Get
		Dim lvi As New ListViewItem
		lvi.Text = m_ID.ToString
		lvi.SubItems.Add(m_Name)
		lvi.SubItems.Add(m_Notes)
		lvi.Tag = Me
		Return lvi
	End Get
	End Property
	Public Overrides ReadOnly Property IDChild As Integer
		Get
			Return m_ID
		End Get
	End Property
	
	''' <summary>
	''' Values below 300 become the character with that code. From 300 up, a value at or above a set
	''' PrintBlocksStart becomes '@[v]' when ParameterPrintBlocksStart is unset or larger. A value
	''' at or above a set ParameterPrintBlocksStart becomes '@[block;param]'. Anything else falls
	''' back to a character.
	''' </summary>
	Function MacroValToStr(v As Integer, sc As Scale) As String
			If v < 300 Then					
				Return ChrW(v).ToString
			Else
				If (sc.PrintBlocksStart > 0)AndAlso(v >= sc.PrintBlocksStart) Then
					If (sc.ParameterPrintBlocksStart = 0)OrElse (v < sc.ParameterPrintBlocksStart) Then
						' Example: with PrintBlocksStart 400 and ParameterPrintBlocksStart 0, v
						' 450 gives '@[450]', while v 350 falls through to ChrW(350).
						Return "@" + "["+ v.ToString + "]"
					End If
				End If
				If (sc.ParameterPrintBlocksStart > 0)AndAlso(v >= sc.ParameterPrintBlocksStart) Then
					' Example: ParameterPrintBlocksStart 500 and v 33000 give 33000 \ 256 = 128,
					' so the block is 128 - 128 + 500 = 500, and 33000 Mod 256 = 232, producing
					' '@[500;232]'.
					Return "@" + "["+ (v \ 256 - 128+sc.ParameterPrintBlocksStart).ToString + ";" + (v Mod 256).ToString + "]"
				Else
					Return ChrW(v).ToString
				End If
			End If
		
	End Function
End Class
