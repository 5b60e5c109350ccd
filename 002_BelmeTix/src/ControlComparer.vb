''' <summary>
''' Compares the top position of two controls
''' </summary>
Public Class ControlComparer
    Implements IComparer
    ''' <summary>
    ''' Nothing sorts before any object and equals another Nothing. Two Controls are ordered by
    ''' ascending Top, so Top 10 comes before Top 25. Any other non-Nothing argument throws an
    ''' ArgumentException.
    ''' </summary>
    Public Function Compare(ByVal x As Object, ByVal y As Object) As Integer Implements System.Collections.IComparer.Compare
        If IsNothing(x) AndAlso Not IsNothing(y) Then
            Return -1
        ElseIf IsNothing(y) AndAlso Not IsNothing(x) Then
            Return 1
        ElseIf IsNothing(x) AndAlso IsNothing(y) Then
            Return 0
        ElseIf TypeOf (x) Is Control AndAlso TypeOf (y) Is Control Then
            Dim c1 As Control = CType(x, Control)
            Dim c2 As Control = CType(y, Control)
            If c1.Top < c2.Top Then
                Return -1
            ElseIf c1.Top > c2.Top Then
                Return 1
            Else
                Return 0
            End If
        Else
            Throw New ArgumentException("objects are not a Controls")
        End If

    End Function
End Class
