' Part of the SQL Server stand-in: turns a T-SQL batch into SQLite statements, one regular
' expression a shape, for the shapes that the data layer, its schema, example and tests send.
Public Class CLS_TsqlRewriter

    Private Shared ReadOnly StatementStarts As String() = {"SELECT", "INSERT", "UPDATE", "DELETE", "CREATE", "DROP", "DECLARE", "BEGIN", "COMMIT", "EXEC"}

    ''' <summary>
    ''' Splits the batch at semicolons and at statement keywords outside quotes and parentheses
    ''' (not the SELECT of INSERT INTO ... SELECT), drops comments and rewrites each statement.
    ''' </summary>
    Public Shared Function Rewrite(batch As String) As List(Of String)
        Dim statements As New List(Of String)
        Dim current As New StringBuilder
        Dim depth = 0
        For Each token As Match In Regex.Matches(batch, "'[^']*'|""[^""]*""|\[[^\]]*\]|--[^\n]*|[@#]*\w+|\s+|.")
            Dim word = token.Value.ToUpperInvariant()
            If word.StartsWith("--") Then Continue For
            depth += If(word = "(", 1, If(word = ")", -1, 0))
            Dim text = current.ToString().TrimStart()
            If depth = 0 AndAlso (word = ";" OrElse (StatementStarts.Contains(word) AndAlso Not (word = "SELECT" AndAlso text.StartsWith("INSERT", StringComparison.OrdinalIgnoreCase)))) Then
                If text.Trim() <> "" Then statements.Add(RewriteStatement(text.Trim()))
                current.Clear()
                If word = ";" Then Continue For
            End If
            current.Append(token.Value)
        Next
        If current.ToString().Trim() <> "" Then statements.Add(RewriteStatement(current.ToString().Trim()))
        Return statements
    End Function

    Private Shared Function RewriteStatement(statement As String) As String
        Const Options = RegexOptions.IgnoreCase Or RegexOptions.Singleline
        If Regex.IsMatch(statement, "\bIN\s*\(\s*\)", Options) Then Throw New Exception("Incorrect syntax near ')'.")
        Dim s = Regex.Replace(statement, "\[dbo\]\.", "", Options)
        s = Regex.Replace(s, "\s*COLLATE\s+DATABASE_DEFAULT", "", Options)
        ' Only a + right before a string literal becomes ||, so 'A' + col stays numeric addition
        ' in SQLite, where SQL Server joins the strings.
        s = Regex.Replace(s, "\+\s*'", "|| '")
        s = Regex.Replace(s, "INT\s+IDENTITY\s*\(\s*1\s*,\s*1\s*\)\s+PRIMARY\s+KEY", "INTEGER PRIMARY KEY AUTOINCREMENT", Options)
        ' A table that never had a row has no sqlite_sequence entry, so this gives NULL where SQL
        ' Server's IDENT_CURRENT returns the seed.
        s = Regex.Replace(s, "IDENT_CURRENT\s*\(\s*'([^']*)'\s*\)", "(SELECT seq FROM sqlite_sequence WHERE name = '$1')", Options)
        s = Regex.Replace(s, "(?<![\w""\[])#(\w+)", """#$1""")
        s = Regex.Replace(s, "^CREATE\s+TABLE\s+""#", "CREATE TEMP TABLE ""#", Options)
        s = Regex.Replace(s, "^SELECT\s+TOP\s+(\d+)\s+(.*)$", "SELECT $2 LIMIT $1", Options)
        s = Regex.Replace(s, "^DELETE\s+(\w+)\s+FROM\s+(\S+)\s+\1\s+(.*)$", "DELETE FROM $2 WHERE rowid IN (SELECT $1.rowid FROM $2 $1 $3)", Options)
        Dim update = Regex.Match(s, "^UPDATE\s+(\w+)\s+SET\s+(.*?)\s+FROM\s+(\S+)\s+\1\s+INNER\s+JOIN\s+(\S+)\s+(\w+)\s+ON\s+(.*?)(?:\s+WHERE\s+(.*))?$", Options)
        If update.Success Then
            Dim g = update.Groups
            s = $"UPDATE {g(3)} AS {g(1)} SET {Regex.Replace(g(2).Value, "\w+\.(\w+)\s*=", "$1 =")} FROM {g(4)} AS {g(5)} WHERE ({g(6)})" & If(g(7).Success, $" AND ({g(7)})", "")
        End If
        Return s
    End Function

End Class
