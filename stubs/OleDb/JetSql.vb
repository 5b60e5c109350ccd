' Part of the System.Data.OleDb stand-in (see OleDbConnection.vb): turns the Jet SQL that the
' callers write into SQLite's. SQLite already takes [bracketed] names, TRUE and FALSE, IIF and
' Jet's nested INNER JOINs; what differs is rewritten here.
Namespace System.Data.OleDb

    Friend Module JetSql
        Private ReadOnly UsDates As New CultureInfo("en-US")
        Private Const Name As String = "(?:\[[^\]]*\]|\w+)"
        ' A column's type, right after its name in CREATE TABLE (...) or ALTER TABLE ... ADD.
        Private Const TypePosition As String = "(?<=(?:[(,]|\bADD(?:\s+COLUMN)?)\s*(" & Name & ")\s+)"
        Private ReadOnly DeleteAll As New Regex("^\s*DELETE\s+\*\s+FROM\b", RegexOptions.IgnoreCase)
        Private ReadOnly TableDdl As New Regex("^\s*(CREATE|ALTER)\s+TABLE\b", RegexOptions.IgnoreCase)
        ' COUNTER (seed, step) [CONSTRAINT x] [PRIMARY KEY]: only SQLite's INTEGER PRIMARY KEY counts.
        Private ReadOnly Counter As New Regex(TypePosition & "(?:COUNTER|AUTOINCREMENT|IDENTITY)(?:\s*\(\s*\d+\s*,\s*\d+\s*\))?(?:\s+CONSTRAINT\s+" & Name & ")?(?:\s+PRIMARY\s+KEY)?", RegexOptions.IgnoreCase)
        ' Jet's text types whose names would give SQLite's NUMERIC affinity, turning '0123' into 123.
        Private ReadOnly LongText As New Regex(TypePosition & "(?:MEMO|NOTE|LONGCHAR)\b", RegexOptions.IgnoreCase)
        Private ReadOnly ShortText As New Regex(TypePosition & "(?:STRING|ALPHANUMERIC)\b", RegexOptions.IgnoreCase)

        ''' <summary>
        ''' Outside quoted text: #date# literals (US order, as Jet reads them) become 'yyyy-MM-dd
        ''' HH:mm:ss' text, "text" becomes 'text', and every parameter mark (? or @name) becomes ?,
        ''' bound by position. Then DELETE * FROM loses its *, and a CREATE or ALTER TABLE gets
        ''' SQLite's forms of Jet's counter and memo columns.
        ''' </summary>
        Function ToSqlite(ByVal sql As String) As String
            Dim out As New StringBuilder(sql.Length + 16)
            Dim i As Integer = 0
            While i < sql.Length
                Dim c As Char = sql(i)
                Select Case c
                    Case "'"c, "["c
                        Dim close As Char = If(c = "["c, "]"c, "'"c)
                        Dim j As Integer = i + 1
                        While j < sql.Length AndAlso Not (sql(j) = close AndAlso Not (close = "'"c AndAlso j + 1 < sql.Length AndAlso sql(j + 1) = "'"c))
                            j += If(close = "'"c AndAlso sql(j) = "'"c, 2, 1)
                        End While
                        out.Append(sql, i, Math.Min(j + 1, sql.Length) - i)
                        i = j + 1
                    Case """"c
                        Dim j As Integer = sql.IndexOf(""""c, i + 1)
                        If j < 0 Then j = sql.Length
                        out.Append("'"c).Append(sql.Substring(i + 1, j - i - 1).Replace("'", "''")).Append("'"c)
                        i = j + 1
                    Case "#"c
                        Dim j As Integer = sql.IndexOf("#"c, i + 1)
                        Dim d As DateTime
                        If j < 0 OrElse Not DateTime.TryParse(sql.Substring(i + 1, j - i - 1), UsDates, DateTimeStyles.AllowWhiteSpaces, d) Then
                            Throw New OleDbException("Syntax error in date in query expression '" & sql.Substring(i) & "'.")
                        End If
                        out.Append(d.ToString("\'yyyy-MM-dd HH:mm:ss\'", CultureInfo.InvariantCulture))
                        i = j + 1
                    Case "@"c
                        Dim j As Integer = i + 1
                        While j < sql.Length AndAlso (Char.IsLetterOrDigit(sql(j)) OrElse sql(j) = "_"c)
                            j += 1
                        End While
                        out.Append("?"c)
                        i = j
                    Case Else
                        out.Append(c)
                        i += 1
                End Select
            End While
            Dim result As String = DeleteAll.Replace(out.ToString(), "DELETE FROM")
            If TableDdl.IsMatch(result) Then
                For Each m As Match In Counter.Matches(result)
                    ' A table constraint naming the counter column would make a second primary key.
                    Dim column As String = Regex.Escape(m.Groups(1).Value.Trim("["c, "]"c))
                    result = Regex.Replace(result, ",\s*(?:CONSTRAINT\s+" & Name & "\s+)?PRIMARY\s+KEY\s*\(\s*\[?" & column & "\]?\s*\)", "", RegexOptions.IgnoreCase)
                Next
                result = Counter.Replace(result, "INTEGER PRIMARY KEY AUTOINCREMENT")
                result = LongText.Replace(result, "LONGTEXT")
                result = ShortText.Replace(result, "TEXT")
            End If
            Return result
        End Function
    End Module

End Namespace
