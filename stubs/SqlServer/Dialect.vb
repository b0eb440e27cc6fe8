' Stand-in for SQL Server and for the Microsoft Text Driver, used only where no SQL Server runs:
' targeted rewrites of the T-SQL and Text Driver SQL that this program sends into SQLite's
' dialect (no general parser). Dates are kept as sortable text 'yyyy-MM-dd HH:mm:ss[.fff]'.
Module Dialect
    Private ReadOnly UsDate As New Regex("^'(\d{1,2}/\d{1,2}/\d{4}|\d{4}-\d{1,2}-\d{1,2})(\s+\d{1,2}:\d{2}(:\d{2}(\.\d+)?)?\s*([AP]M)?)?'$", RegexOptions.IgnoreCase)

    Function SortableDate(d As Date) As String
        Return d.ToString(If(d.Millisecond = 0, "yyyy-MM-dd HH:mm:ss", "yyyy-MM-dd HH:mm:ss.fff"), CultureInfo.InvariantCulture)
    End Function

    ' Splits SQL into tokens, whitespace and comments dropped: 'strings' (N'' loses its N),
    ' [names], "names", words (with @ # $), numbers, two-character operators, other characters.
    Function Tokens(sql As String) As List(Of String)
        Dim t As New List(Of String), i = 0, n = sql.Length
        While i < n
            Dim c = sql(i), j = i + 1
            If Char.IsWhiteSpace(c) Then
                i = j
                Continue While
            ElseIf c = "-"c AndAlso j < n AndAlso sql(j) = "-"c Then
                j = sql.IndexOf(ControlChars.Lf, i)
                i = If(j < 0, n, j)
                Continue While
            ElseIf c = "/"c AndAlso j < n AndAlso sql(j) = "*"c Then
                j = sql.IndexOf("*/", i + 2, StringComparison.Ordinal)
                i = If(j < 0, n, j + 2)
                Continue While
            ElseIf c = "'"c OrElse ((c = "N"c OrElse c = "n"c) AndAlso j < n AndAlso sql(j) = "'"c) Then
                If c <> "'"c Then i = j : j += 1
                While j < n AndAlso Not (sql(j) = "'"c AndAlso (j + 1 >= n OrElse sql(j + 1) <> "'"c))
                    j += If(sql(j) = "'"c, 2, 1)
                End While
                If j >= n Then Throw New Exception("Unclosed quotation mark after the character string '" & sql.Substring(i + 1) & "'.")
                j += 1
            ElseIf c = "["c OrElse c = """"c Then
                j = sql.IndexOf(If(c = "["c, "]"c, """"c), j) + 1
                If j = 0 Then j = n
            ElseIf Char.IsLetterOrDigit(c) OrElse "_@#$".Contains(c) Then
                While j < n AndAlso (Char.IsLetterOrDigit(sql(j)) OrElse "_@#$".Contains(sql(j)))
                    j += 1
                End While
                If Char.IsDigit(c) AndAlso j + 1 < n AndAlso sql(j) = "."c AndAlso Char.IsDigit(sql(j + 1)) Then
                    j += 1
                    While j < n AndAlso Char.IsDigit(sql(j))
                        j += 1
                    End While
                End If
            ElseIf j < n AndAlso {"<>", "<=", ">=", "!=", "||"}.Contains(sql.Substring(i, 2)) Then
                j += 1
            End If
            t.Add(sql.Substring(i, j - i))
            i = j
        End While
        Return t
    End Function

    ' Rewrites one statement's tokens for SQLite.
    Function Rewrite(t As List(Of String), textDb As Boolean) As List(Of String)
        Dim o As New List(Of String), i = 0
        While i < t.Count
            Dim s = t(i), u = s.ToUpperInvariant(), nx = If(i + 1 < t.Count, t(i + 1), "")
            Dim d As Date
            If s.StartsWith("'") Then
                ' US-form (and ISO) date literals become the stored sortable form; not in text files.
                If Not textDb AndAlso UsDate.IsMatch(s) AndAlso Date.TryParse(s.Trim("'"c), CultureInfo.GetCultureInfo("en-US"), DateTimeStyles.None, d) Then s = "'" & SortableDate(d) & "'"
            ElseIf s = "+" AndAlso ((o.Count > 0 AndAlso o(o.Count - 1).StartsWith("'")) OrElse nx.StartsWith("'")) Then
                s = "||"
            ElseIf (u = "LEN" OrElse u = "ISNULL") AndAlso nx = "(" Then
                ' LEN becomes SQLite's length, which counts the trailing spaces that SQL Server's
                ' LEN leaves out, so results can differ for padded text.
                s = If(u = "LEN", "length", "ifnull")
            ElseIf u = "IDENT_CURRENT" AndAlso nx = "(" AndAlso i + 3 < t.Count AndAlso t(i + 3) = ")" Then
                s = "(SELECT seq FROM sqlite_sequence WHERE name = " & t(i + 2) & " COLLATE NOCASE)"
                i += 3
            ElseIf (u = "GETDATE" OrElse u = "SCOPE_IDENTITY") AndAlso nx = "(" AndAlso i + 2 < t.Count AndAlso t(i + 2) = ")" Then
                s = If(u = "GETDATE", "strftime('%Y-%m-%d %H:%M:%f', 'now', 'localtime')", "last_insert_rowid()")
                i += 2
            ElseIf u.StartsWith("@@") Then
                ' @@ROWCOUNT becomes changes(), which counts only rows changed by the last INSERT,
                ' UPDATE or DELETE, while SQL Server also counts the rows a SELECT returned;
                ' @@TRANCOUNT is always 0 here, and any other @@ name gives NULL.
                s = If(u = "@@IDENTITY", "last_insert_rowid()", If(u = "@@ROWCOUNT", "changes()", If(u = "@@VERSION", "'Microsoft SQL Server (SQLite stand-in)'", If(u = "@@TRANCOUNT", "0", "NULL"))))
            ElseIf (u = "DBO" OrElse u = "[DBO]") AndAlso nx = "." Then
                i += 2
                Continue While
            ElseIf textDb AndAlso nx = "." AndAlso i + 2 < t.Count AndAlso {"CSV", "TXT"}.Contains(t(i + 2).ToUpperInvariant()) Then
                ' A bare file name as table (TTLRTITLE.csv) is bracketed.
                s = "[" & s & "." & t(i + 2) & "]"
                i += 2
            End If
            o.Add(s)
            i += 1
        End While
        If o.Count > 2 AndAlso o(0).ToUpperInvariant() = "CREATE" AndAlso o(1).ToUpperInvariant() = "TABLE" Then Return CreateTable(o)
        Return o
    End Function

    ' CREATE TABLE: an IDENTITY column becomes INTEGER PRIMARY KEY AUTOINCREMENT (any other primary
    ' key is then dropped); types keep their arguments in the name (nvarchar_50, decimal_18_2,
    ' nvarchar_max) so results can be typed; text columns compare without case, as SQL Server's.
    Private Function CreateTable(t As List(Of String)) As List(Of String)
        Dim open = t.IndexOf("("), depth = 0, parts As New List(Of List(Of String)), cur As New List(Of String)
        If open < 0 Then Return t
        For i = open + 1 To t.Count - 1
            If t(i) = ")" AndAlso depth = 0 Then Exit For
            If t(i) = "(" Then depth += 1
            If t(i) = ")" Then depth -= 1
            If t(i) = "," AndAlso depth = 0 Then
                parts.Add(cur)
                cur = New List(Of String)
            Else
                cur.Add(t(i))
            End If
        Next
        parts.Add(cur)
        Dim ident = parts.Any(Function(p) p.Any(Function(x) x.ToUpperInvariant() = "IDENTITY"))
        Dim cols As New List(Of String)
        For Each p In parts.Where(Function(x) x.Count > 0)
            Dim up = p.Select(Function(x) x.ToUpperInvariant()).ToList()
            If {"CONSTRAINT", "PRIMARY", "UNIQUE", "FOREIGN", "CHECK"}.Contains(up(0)) Then
                If ident AndAlso up.Contains("PRIMARY") Then Continue For
                ' Everything from the first WITH or ON is cut off, and that also removes a foreign
                ' key's ON DELETE or ON UPDATE action, which SQL Server would apply.
                Dim stop1 = up.FindIndex(Function(x) x = "WITH" OrElse x = "ON")
                cols.Add(String.Join(" ", p.Take(If(stop1 < 0, p.Count, stop1)).Where(Function(x) Not x.ToUpperInvariant().EndsWith("CLUSTERED"))))
                Continue For
            End If
            If up.Contains("IDENTITY") Then
                cols.Add(p(0) & " INTEGER PRIMARY KEY AUTOINCREMENT")
                Continue For
            End If
            Dim type = If(p.Count > 1, p(1).Trim("["c, "]"c), ""), rest = 2
            If p.Count > 2 AndAlso p(2) = "(" Then
                rest = p.IndexOf(")", 2) + 1
                type &= "_" & String.Join("_", p.Skip(3).Take(rest - 4).Where(Function(x) x <> ","))
            End If
            Dim tail As New List(Of String)
            For k = rest To p.Count - 1
                ' A declared COLLATE and its name are dropped, and char and text columns get
                ' NOCASE, so a case-sensitive collation still compares without case, unlike SQL
                ' Server.
                If up(k) = "COLLATE" Then
                    k += 1
                ElseIf Not up(k).EndsWith("CLUSTERED") AndAlso up(k) <> "ROWGUIDCOL" Then
                    tail.Add(p(k))
                End If
            Next
            Dim lt = type.ToLowerInvariant()
            cols.Add(p(0) & " " & type & If(lt.Contains("char") OrElse lt.Contains("text"), " COLLATE NOCASE ", " ") & String.Join(" ", tail))
        Next
        Return t.Take(open).Concat({"(" & String.Join(", ", cols) & ")"}).ToList()
    End Function
End Module
