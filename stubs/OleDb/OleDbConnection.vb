' Stand-in for System.Data.OleDb (the Jet/ACE provider over an Access database), which Mono does not
' implement. The database is a SQLite file instead: the connection string keeps its OLE DB form
' ("Provider=Microsoft.Jet.OLEDB.4.0;Data Source=...") and only Data Source is used; JetSql turns the
' Jet SQL of the callers into SQLite's, and the reader gives back Jet's value types. Only the members
' that 002_BelmeTix calls are here. A project that uses it must not also reference System.Data, whose
' System.Data.OleDb types have the same names (see README).
Namespace System.Data.OleDb

    ''' <summary>
    ''' A connection to the SQLite file named by Data Source. As with Jet, Open fails when the file is
    ''' missing, instead of creating an empty database.
    ''' </summary>
    Public Class OleDbConnection

        Private mConnectionString As String = ""
        Friend Sqlite As SqliteConnection

        Public Sub New()
        End Sub

        Public Sub New(ByVal connectionString As String)
            mConnectionString = connectionString
        End Sub

        Public Property ConnectionString() As String
            Get
                Return mConnectionString
            End Get
            Set(ByVal value As String)
                mConnectionString = If(value, "")
            End Set
        End Property

        ''' <summary>The Data Source of the connection string, as written there.</summary>
        Private ReadOnly Property DataSource() As String
            Get
                Dim m As Match = Regex.Match(mConnectionString, "(?:^|;)\s*Data Source\s*=\s*(""[^""]*""|'[^']*'|[^;]*)", RegexOptions.IgnoreCase)
                If Not m.Success Then Return ""
                Return m.Groups(1).Value.Trim().Trim(""""c, "'"c)
            End Get
        End Property

        Public Sub Open()
            If Sqlite IsNot Nothing Then Throw New InvalidOperationException("The connection is already open.")
            ' Windows paths are written with backslashes; SQLite opens the file natively.
            Dim path As String = DataSource.Replace("\"c, IO.Path.DirectorySeparatorChar)
            If path = "" OrElse Not IO.File.Exists(path) Then
                Throw New OleDbException("Could not find file '" & DataSource & "'.")
            End If
            Dim builder As New SqliteConnectionStringBuilder()
            builder.DataSource = path
            Dim connection As New SqliteConnection(builder.ConnectionString)
            Try
                connection.Open()
            Catch ex As SqliteException
                Throw New OleDbException(ex.Message, ex)
            End Try
            Sqlite = connection
        End Sub

        Public Sub Close()
            If Sqlite IsNot Nothing Then
                Sqlite.Close()
                Sqlite = Nothing
            End If
        End Sub
    End Class

    ''' <summary>An error that the database returned, with its message.</summary>
    Public Class OleDbException
        Inherits Runtime.InteropServices.ExternalException

        Public Sub New(ByVal message As String, Optional ByVal inner As Exception = Nothing)
            MyBase.New(message, inner)
        End Sub
    End Class

End Namespace

Namespace System.Data
    ''' <summary>How a command's reader reads (System.Data's own type, which the callers of this
    ''' stand-in cannot reference beside it). Rows are read whole, so every behavior reads alike.</summary>
    Public Enum CommandBehavior
        SequentialAccess = 16
    End Enum
End Namespace
