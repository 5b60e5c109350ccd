''' <summary>
''' Represents a field separator for ordering purposes.
''' </summary>
Public Class CSeparator
    Implements IComparable
    ''' <summary>
    ''' Sorts a list of separators by position in the (ordered) scaleshape list
    ''' </summary>
    Public Class SortByPosition
        Implements IComparer

        ''' <summary>
        ''' Sorts separators by ascending Position, so positions 2 and 5 give -1 and equal positions
        ''' give 0. Any argument that is not a CSeparator, including Nothing (for which TypeOf is
        ''' False), falls through to the ArgumentException below.
        ''' </summary>
        Public Function Compare(ByVal x As Object, ByVal y As Object) As Integer Implements System.Collections.IComparer.Compare
            If (TypeOf (x) Is CSeparator) AndAlso (TypeOf (y) Is CSeparator) Then
                Dim sep1 As CSeparator = CType(x, CSeparator)
                Dim sep2 As CSeparator = CType(y, CSeparator)
                If sep1.Position > sep2.Position Then
                    Return 1
                ElseIf sep1.Position < sep2.Position Then
                    Return -1
                Else
                    Return 0
                End If
            Else
                Throw New ArgumentException("object is not a CSeparator")
            End If
        End Function
    End Class

#Region "Init"
    Private m_Separator As UFieldSeparator
    ''' <summary>
    ''' position in the list
    ''' </summary>
    Private m_Position As Integer
    ''' <summary>
    ''' reference field's toppos
    ''' </summary>
    Private m_Toppos As Integer
    ''' <summary>
    ''' Unlike the other fields, this one can be changed after construction through the Index
    ''' property.
    ''' </summary>
    Private m_Index As Integer

    ''' <summary>
    ''' The separator, its Position, its reference field's Toppos and its Index are fixed here; of
    ''' these, only Index has a setter afterwards.
    ''' </summary>
    Public Sub New(ByVal sep As UFieldSeparator, ByVal pos As Integer, ByVal toppos As Integer, ByVal index As Integer)
        MyBase.New()
        Me.m_Separator = sep
        Me.m_Position = pos
        Me.m_Toppos = toppos
        Me.m_Index = index
    End Sub
    ''' <summary>
    ''' Copies all four values from csep, so csep must not be Nothing or reading its properties
    ''' throws a NullReferenceException.
    ''' </summary>
    Public Sub New(ByVal csep As CSeparator)
        MyBase.New()
        Me.m_Separator = csep.Separator
        Me.m_Position = csep.Position
        Me.m_Toppos = csep.Toppos
        Me.m_Index = csep.Index
    End Sub

#End Region

#Region "Get and Set"
    Public ReadOnly Property Separator() As UFieldSeparator
        Get
            Return Me.m_Separator
        End Get
    End Property
    Public ReadOnly Property Position() As Integer
        Get
            Return Me.m_Position
        End Get
    End Property
    Public ReadOnly Property Toppos() As Integer
        Get
            Return Me.m_Toppos
        End Get
    End Property
    Public Property Index() As Integer
        Get
            Return Me.m_Index
        End Get
        Set(ByVal value As Integer)
            Me.m_Index = value
        End Set
    End Property
#End Region

    ''' <summary>
    ''' Default ordering, used when sorting without an explicit comparer, goes by Toppos, not by
    ''' Position. SortByPosition orders by Position instead. Example: Toppos 40 against 120 gives a
    ''' negative result, so the 40 separator sorts first.
    ''' </summary>
    Public Function CompareTo(ByVal obj As Object) As Integer Implements System.IComparable.CompareTo
        Dim result As Integer
        If TypeOf obj Is CSeparator Then
            Dim sep As CSeparator = CType(obj, CSeparator)
            result = Me.Toppos.CompareTo(sep.Toppos)
        Else
            ' Nothing also reaches this branch, because TypeOf Nothing Is CSeparator is False.
            Throw New ArgumentException("object is not a CSeparator")
        End If
        Return result
    End Function
End Class
