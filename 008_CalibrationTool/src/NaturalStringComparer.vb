Imports System.Text.RegularExpressions

''' <summary>
''' Orders strings with their digit runs compared as numbers, so COM2 comes before COM10.
''' </summary>
Public Class NaturalStringComparer
    Implements IComparer(Of String)

    Private ReadOnly m_IgnoreCase As Boolean

    Public Sub New(ByVal IgnoreCase As Boolean)
        m_IgnoreCase = IgnoreCase
    End Sub

    Public Function Compare(ByVal x As String, ByVal y As String) As Integer Implements IComparer(Of String).Compare
        ' Regex.Split with a capturing group keeps each digit run as its own element, so texts sit
        ' at even indexes and digit runs at odd ones, and both arrays line up. For example,
        ' "COM10" gives "COM", "10", "". A null string is treated as empty.
        Dim PartsX As String() = Regex.Split(If(x, ""), "(\d+)")
        Dim PartsY As String() = Regex.Split(If(y, ""), "(\d+)")
        For i As Integer = 0 To Math.Min(PartsX.Length, PartsY.Length) - 1
            Dim Result As Integer
            If PartsX(i).Length > 0 AndAlso PartsY(i).Length > 0 AndAlso Char.IsDigit(PartsX(i)(0)) AndAlso Char.IsDigit(PartsY(i)(0)) Then
                Dim NumX As String = PartsX(i).TrimStart("0"c)
                Dim NumY As String = PartsY(i).TrimStart("0"c)
                ' With leading zeros trimmed, a longer digit run is the larger number, and runs of
                ' equal length compare ordinally. So "2" sorts before "10", and "007" equals "7".
                Result = NumX.Length.CompareTo(NumY.Length)
                If Result = 0 Then Result = String.CompareOrdinal(NumX, NumY)
            Else
                Result = String.Compare(PartsX(i), PartsY(i), m_IgnoreCase)
            End If
            If Result <> 0 Then Return Result
        Next
        ' If every shared part is equal, the string with more parts sorts later.
        Return PartsX.Length.CompareTo(PartsY.Length)
    End Function

End Class
