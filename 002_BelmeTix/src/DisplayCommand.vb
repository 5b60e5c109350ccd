' Holds one display command, its index, description, format string and HTML parameter text, and
' shows it as a list row tagged with the object itself. Commands compare by Index alone, which is
' what sorting a DisplayCommands collection relies on.
Imports System
Imports System.Windows.Forms
Public Class DisplayCommand
    Inherits Base
    Implements IComparable

    Private m_Index As Integer
    Private m_Description As String
    Private m_Format As String
    Private m_HtmlParameterDescription As String

    Property Index() As Integer
        Get
            Return m_Index
        End Get
        Set(ByVal Value As Integer)
            m_Index = Value
        End Set
    End Property

    Property Description() As String
        Get
            Return m_Description
        End Get
        Set(ByVal Value As String)
            m_Description = Value
        End Set
    End Property

    Property Format() As String
        Get
            Return m_Format
        End Get
        Set(ByVal Value As String)
            m_Format = Value
        End Set
    End Property

    Property HtmlParameterDescription() As String
        Get
            Return m_HtmlParameterDescription
        End Get
        Set(ByVal Value As String)
            m_HtmlParameterDescription = Value
        End Set
    End Property

    Public Overrides Sub CompileColumnHeader(ByVal LV As ListView)
        LV.Columns.Clear()
    End Sub
    ''' <summary>
    ''' Row text is the index and the single subitem the description; Tag holds the command so a
    ''' selected row leads back to it.
    ''' </summary>
    Public Overrides ReadOnly Property ListItem(Optional ByVal objroot As Object = Nothing) As ListViewItem
        Get
            Dim mx As New ListViewItem
            mx.Text = m_Index.ToString
            mx.SubItems.Add(m_Description)
            mx.Tag = Me
            Return mx
        End Get
    End Property

    ''' <summary>
    ''' Orders by Index ascending; equal indexes, and objects that are not a DisplayCommand, compare
    ''' as 0.
    ''' </summary>
    Function CompareTo(ByVal obj As Object) As Integer Implements IComparable.CompareTo
        If (TypeOf (obj) Is DisplayCommand) Then
            Dim tmp As DisplayCommand
            tmp = CType(obj, DisplayCommand)
            If Index > tmp.Index Then Return 1
            If Index < tmp.Index Then Return -1
        End If
        Return 0
    End Function
End Class
