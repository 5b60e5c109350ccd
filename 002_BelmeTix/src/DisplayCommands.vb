' Keeps DisplayCommand objects in the inner list, looked up by their Index field and ordered
' through DisplayCommand.CompareTo.
Imports System
Imports System.Collections.Generic
Public Class DisplayCommands
    Inherits BaseCollection
    ''' <summary>
    ''' Index here is a list position, not a command's Index field; SeekItem looks up by that field.
    ''' </summary>
    Default Public Property Item(ByVal Index As Integer) As DisplayCommand
        Get
            Return Me.InnerList(Index)
        End Get
        Set(ByVal Value As DisplayCommand)
            Me.InnerList(Index) = Value
        End Set
    End Property

    ''' <summary>
    ''' Linear scan returning the first command whose Index matches, or Nothing.
    ''' </summary>
    Public Function SeekItem(ByVal IDToSeek As Integer) As DisplayCommand
        Dim tmp As DisplayCommand
        For Each tmp In Me.InnerList
            If tmp.Index = IDToSeek Then Return tmp
        Next tmp
        Return Nothing
    End Function

    ''' <summary>
    ''' Adds the new command only if no command with the same Index exists, dropping duplicates
    ''' silently; the other overload adds without any check.
    ''' </summary>
    Public Overloads Sub Add(ByVal Index As Integer, ByVal Description As String, ByVal Format As String, ByVal HtmlParameterDescription As String)
        Dim tmp As DisplayCommand
        tmp = New DisplayCommand
        tmp.Index = Index
        tmp.Description = Description
        tmp.Format = Format
        tmp.HtmlParameterDescription = HtmlParameterDescription
        If Me.SeekItem(tmp.Index) Is Nothing Then Me.InnerList.Add(tmp)
        tmp = Nothing
    End Sub

    Public Overloads Sub Add(ByVal Value As DisplayCommand)
        Me.InnerList.Add(Value)
    End Sub

    Public Sub New()

    End Sub

    Public Function RemoveItem(ByVal IDChild As Integer) As Boolean
        Me.InnerList.Remove(Me.SeekItem(IDChild))
        Return Nothing
    End Function

    Public Sub Sort()
        Me.InnerList.Sort()
    End Sub

End Class
