' Stand-in for SQL Server, for running and testing this project here: the SQL side.
' Splits T-SQL text into statements and translates the few T-SQL forms that this project
' (and SqlClient itself) sends and SQLite lacks. Every answer still comes from SQLite.
Friend Module SqlText

    ''' <summary>Splits at ';' outside quotes, brackets and comments, and drops the N of N'…' literals.</summary>
    Function Split(sql As String) As List(Of String)
        Dim res As New List(Of String), sb As New StringBuilder, i = 0
        Dim flush = Sub()
                        Dim s = sb.ToString.Trim : sb.Clear()
                        If s <> "" Then res.Add(s)
                    End Sub
        Do While i < sql.Length
            Dim c = sql(i), two = If(i + 1 < sql.Length, sql.Substring(i, 2), "")
            Dim close As String = Nothing
            If c = "'"c OrElse c = """"c Then
                close = c
            ElseIf c = "["c Then
                close = "]"
            ElseIf two = "--" Then
                close = vbLf
            ElseIf two = "/*" Then
                close = "*/"
            End If
            If close IsNot Nothing Then
                Dim j = sql.IndexOf(close, i + If(two = "--" OrElse two = "/*", 2, 1), StringComparison.Ordinal)
                j = If(j < 0, sql.Length, j + close.Length)
                sb.Append(sql, i, j - i) : i = j
            ElseIf c = ";"c Then
                flush() : i += 1
            Else
                Dim isNPrefix = (c = "N"c OrElse c = "n"c) AndAlso two.EndsWith("'") AndAlso
                                (i = 0 OrElse Not (Char.IsLetterOrDigit(sql(i - 1)) OrElse sql(i - 1) = "_"c))
                If Not isNPrefix Then sb.Append(c)
                i += 1
            End If
        Loop
        flush()
        Return res
    End Function

    ''' <summary>Rewrites one statement for SQLite; Nothing for a statement to skip (SET options).</summary>
    Function Translate(s As String, catalog As String) As String
        Const I = RegexOptions.IgnoreCase
        If Regex.IsMatch(s, "^SET\s", I) Then Return Nothing
        ' Database.GetServerDateSql / GetServerNowSql, in the project's own literal form yyyy/MM/dd HH:mm:ss.fff.
        s = Regex.Replace(s, "CONVERT\s*\(\s*datetime\s*,\s*CONVERT\s*\(\s*nvarchar\s*,\s*GETDATE\s*\(\s*\)\s*,\s*111\s*\)\s*,\s*111\s*\)",
                          "strftime('%Y/%m/%d 00:00:00.000','now','localtime')", I)
        s = Regex.Replace(s, "GETDATE\s*\(\s*\)", "strftime('%Y/%m/%d %H:%M:%f','now','localtime')", I)
        ' SELECT TOP n … → SELECT … LIMIT n (Database.HasColumn).
        Dim m = Regex.Match(s, "^(SELECT\s+(?:DISTINCT\s+)?)TOP\s*\(?\s*(\d+)\s*\)?\s", I)
        If m.Success Then s = m.Groups(1).Value & s.Substring(m.Length) & vbLf & "LIMIT " & m.Groups(2).Value
        ' SqlConnection.GetSchema("Tables") queries INFORMATION_SCHEMA.TABLES: answered from sqlite_master.
        s = Regex.Replace(s, "INFORMATION_SCHEMA\s*\.\s*TABLES\b",
                          "(SELECT '" & catalog.Replace("'", "''") & "' AS TABLE_CATALOG, 'dbo' AS TABLE_SCHEMA, name AS TABLE_NAME," &
                          " CASE type WHEN 'view' THEN 'VIEW' ELSE 'BASE TABLE' END AS TABLE_TYPE FROM sqlite_master" &
                          " WHERE type IN ('table','view') AND name NOT LIKE 'sqlite\_%' ESCAPE '\')", I)
        Return s
    End Function

End Module
