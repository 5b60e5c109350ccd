' Stand-in for System.Data.OleDb's command and parameters (see OleDbConnection.vb): the command
' text is Jet SQL, translated by JetSql before SQLite runs it; parameters bind by position, as in
' OLE DB, whatever their names.
Namespace System.Data.OleDb

    Public Enum OleDbType
        Binary = 128
    End Enum

    Public Class OleDbParameter
        Public Property ParameterName As String
        Public Property OleDbType As OleDbType
        Public Property Value As Object
    End Class

    Public Class OleDbParameterCollection
        Friend ReadOnly Items As New List(Of OleDbParameter)

        Public Function Add(ByVal parameterName As String, ByVal type As OleDbType) As OleDbParameter
            Dim p As New OleDbParameter With {.ParameterName = parameterName, .OleDbType = type}
            Items.Add(p)
            Return p
        End Function
    End Class

    Public Class OleDbCommand
        Private ReadOnly mCommandText As String
        Private ReadOnly mConnection As OleDbConnection
        Public ReadOnly Property Parameters As New OleDbParameterCollection

        Public Sub New(ByVal cmdText As String, ByVal connection As OleDbConnection)
            mCommandText = cmdText
            mConnection = connection
        End Sub

        Public Function ExecuteNonQuery() As Integer
            Using cmd As SqliteCommand = Prepare()
                Return Run(Function() cmd.ExecuteNonQuery())
            End Using
        End Function

        ''' <summary>The first column of the first row, Nothing when there is no row.</summary>
        Public Function ExecuteScalar() As Object
            Dim rdr As OleDbDataReader = ExecuteReader()
            If Not rdr.Read() Then Return Nothing
            Return rdr.Item(0)
        End Function

        Public Function ExecuteReader() As OleDbDataReader
            Using cmd As SqliteCommand = Prepare()
                Return Run(Function()
                               Using r As SqliteDataReader = cmd.ExecuteReader()
                                   Return New OleDbDataReader(r)
                               End Using
                           End Function)
            End Using
        End Function

        ''' <summary>
        ''' The behavior is ignored in this stub, unlike System.Data.OleDb, which passes it on so
        ''' that flags such as CloseConnection take effect.
        ''' </summary>
        Public Function ExecuteReader(ByVal behavior As CommandBehavior) As OleDbDataReader
            Return ExecuteReader()
        End Function

        Private Function Prepare() As SqliteCommand
            If mConnection Is Nothing OrElse mConnection.Sqlite Is Nothing Then
                Throw New InvalidOperationException("The command needs an open connection.")
            End If
            Dim cmd As New SqliteCommand(JetSql.ToSqlite(mCommandText), mConnection.Sqlite)
            For Each p As OleDbParameter In Parameters.Items
                ' Each parameter's OleDbType is ignored in this stub and the value goes to SQLite
                ' as it is, whereas System.Data.OleDb binds it as the declared type.
                cmd.Parameters.Add(New SqliteParameter() With {.Value = If(p.Value, DBNull.Value)})
            Next
            Return cmd
        End Function

        Private Shared Function Run(Of T)(ByVal work As Func(Of T)) As T
            Try
                Return work()
            Catch ex As SqliteException
                Throw New OleDbException(ex.Message, ex)
            End Try
        End Function
    End Class

End Namespace
