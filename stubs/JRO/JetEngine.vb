' Stand-in for JRO.JetEngine, the COM object of Jet and Replication Objects that compacts an Access
' database. Here the database is the SQLite file of the System.Data.OleDb stand-in (stubs/OleDb):
' CompactDatabase writes a compacted copy of it with SQLite's VACUUM INTO.
Namespace JRO

    Public Class JetEngine

        ''' <summary>
        ''' Compacts the database named by Data Source in sourceConnection into a new file, the Data
        ''' Source of destConnection. As with Jet, the destination must not exist yet.
        ''' </summary>
        Public Sub CompactDatabase(ByVal sourceConnection As String, ByVal destConnection As String)
            Dim source As String = DataSource(sourceConnection)
            Dim destination As String = DataSource(destConnection)
            If Not IO.File.Exists(source) Then Throw New IO.FileNotFoundException("Could not find file '" & source & "'.", source)
            If IO.File.Exists(destination) Then Throw New IO.IOException("Database already exists: '" & destination & "'.")
            Using connection As New SqliteConnection(New SqliteConnectionStringBuilder() With {.DataSource = source}.ConnectionString)
                connection.Open()
                Using vacuum As New SqliteCommand("VACUUM INTO ?", connection)
                    vacuum.Parameters.Add(New SqliteParameter() With {.Value = destination})
                    vacuum.ExecuteNonQuery()
                End Using
            End Using
        End Sub

        ''' <summary>The file that an OLE DB connection string names, with Windows backslashes
        ''' turned into this system's separator.</summary>
        Private Shared Function DataSource(ByVal connection As String) As String
            Dim m As Match = Regex.Match(connection, "(?:^|;)\s*Data Source\s*=\s*(""[^""]*""|'[^']*'|[^;]*)", RegexOptions.IgnoreCase)
            Return m.Groups(1).Value.Trim().Trim(""""c, "'"c).Replace("\"c, IO.Path.DirectorySeparatorChar)
        End Function
    End Class

End Namespace
