' Stand-in for System.Data.OleDb's data reader (see OleDbConnection.vb). The rows are read whole
' when the command runs, so no SQLite statement stays open behind an unclosed reader. Values come
' back with the types that Jet gives: the column's declared Jet type decides (LONG and COUNTER give
' Integer, SHORT Short, BYTE Byte, SINGLE Single, YESNO Boolean, DATETIME Date, ...), and a
' computed whole number that fits in an Integer is an Integer, as Jet's Max() and Count() are.
Namespace System.Data.OleDb

    Public Class OleDbDataReader
        Private ReadOnly mNames As New List(Of String)
        Private ReadOnly mRows As New List(Of Object())
        Private mRow As Integer = -1
        Private mClosed As Boolean

        Friend Sub New(ByVal source As SqliteDataReader)
            Dim types(source.FieldCount - 1) As Type
            For i As Integer = 0 To source.FieldCount - 1
                mNames.Add(source.GetName(i))
                types(i) = JetType(source.GetDataTypeName(i))
            Next
            While source.Read()
                Dim values(source.FieldCount - 1) As Object
                For i As Integer = 0 To values.Length - 1
                    values(i) = ToJet(source.GetValue(i), types(i))
                Next
                mRows.Add(values)
            End While
        End Sub

        Public Function Read() As Boolean
            If mClosed Then Throw New InvalidOperationException("The reader is closed.")
            If mRow < mRows.Count Then mRow += 1
            Return mRow < mRows.Count
        End Function

        Public ReadOnly Property HasRows() As Boolean
            Get
                Return mRows.Count > 0
            End Get
        End Property

        Public ReadOnly Property IsClosed() As Boolean
            Get
                Return mClosed
            End Get
        End Property

        Public Sub Close()
            mClosed = True
        End Sub

        Default Public ReadOnly Property Item(ByVal ordinal As Integer) As Object
            Get
                If mClosed OrElse mRow < 0 OrElse mRow >= mRows.Count Then
                    Throw New InvalidOperationException("No data exists for the row/column.")
                End If
                Return mRows(mRow)(ordinal)
            End Get
        End Property

        ''' <summary>The column by name, ignoring case as Jet does.</summary>
        Default Public ReadOnly Property Item(ByVal name As String) As Object
            Get
                Dim ordinal As Integer = mNames.FindIndex(Function(n) String.Equals(n, name, StringComparison.OrdinalIgnoreCase))
                If ordinal < 0 Then Throw New IndexOutOfRangeException(name)
                Return Item(ordinal)
            End Get
        End Property

        ''' <summary>
        ''' Copies up to length bytes of a binary column, from dataOffset on, into buffer at
        ''' bufferOffset, and returns how many were copied (0 past the end). With no buffer it
        ''' returns the column's whole length.
        ''' </summary>
        Public Function GetBytes(ByVal ordinal As Integer, ByVal dataOffset As Long, ByVal buffer As Byte(), ByVal bufferOffset As Integer, ByVal length As Integer) As Long
            Dim data As Byte() = DirectCast(Item(ordinal), Byte())
            If buffer Is Nothing Then Return data.Length
            Dim count As Long = Math.Max(0, Math.Min(length, data.Length - dataOffset))
            If count > 0 Then Array.Copy(data, dataOffset, buffer, bufferOffset, count)
            Return count
        End Function

        ''' <summary>The CLR type that Jet gives a column of the declared type, or Nothing where
        ''' SQLite's own value type serves.</summary>
        Private Shared Function JetType(ByVal declared As String) As Type
            Dim name As String = Regex.Replace(If(declared, ""), "\s*\(.*$", "").Trim().ToUpperInvariant()
            Select Case name
                Case "COUNTER", "AUTOINCREMENT", "IDENTITY", "LONG", "INT", "INTEGER", "INT4", "INTEGER4"
                    Return GetType(Integer)
                Case "SHORT", "SMALLINT", "INT2", "INTEGER2"
                    Return GetType(Short)
                Case "BYTE", "TINYINT", "INTEGER1"
                    Return GetType(Byte)
                Case "SINGLE", "REAL", "FLOAT4", "IEEESINGLE"
                    Return GetType(Single)
                Case "DOUBLE", "FLOAT", "FLOAT8", "IEEEDOUBLE", "NUMBER"
                    Return GetType(Double)
                Case "CURRENCY", "MONEY", "DECIMAL", "NUMERIC", "DEC"
                    Return GetType(Decimal)
                Case "BIT", "YESNO", "LOGICAL", "LOGICAL1", "BOOLEAN"
                    Return GetType(Boolean)
                Case "DATETIME", "DATE", "TIME", "TIMESTAMP"
                    Return GetType(DateTime)
                Case "TEXT", "MEMO", "NOTE", "LONGTEXT", "LONGCHAR", "CHAR", "VARCHAR", "CHARACTER", "STRING", "ALPHANUMERIC"
                    Return GetType(String)
            End Select
            Return Nothing
        End Function

        Private Shared Function ToJet(ByVal value As Object, ByVal type As Type) As Object
            If value Is Nothing OrElse TypeOf value Is DBNull Then Return DBNull.Value
            If type Is Nothing Then
                If TypeOf value Is Long AndAlso CLng(value) >= Integer.MinValue AndAlso CLng(value) <= Integer.MaxValue Then
                    Return CInt(value)
                End If
                Return value
            End If
            If value.GetType() Is type Then Return value
            Return Convert.ChangeType(value, type, CultureInfo.InvariantCulture)
        End Function
    End Class

End Namespace
