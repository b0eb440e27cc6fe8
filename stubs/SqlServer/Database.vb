' Stand-in for SQL Server and for the Microsoft Text Driver, used only where no SQL Server runs:
' a database of the stand-in server. A name is a SQLite file <data>/<name>.db; a name that is a
' folder path is a text database, whose .csv/.txt files are loaded as tables into an in-memory
' SQLite database (again when a file changes). The T-SQL and Text Driver SQL that the program
' sends is rewritten into SQLite's dialect by Dialect.vb.
Class Result
    Public Names As New List(Of String), Decls As New List(Of String), Rows As New List(Of Object())
    Public Affected As Integer = -1
End Class

Class Database
    Implements IDisposable

    Public ReadOnly Name As String
    Private ReadOnly folder As String, dbFile As String
    Private ReadOnly con As SqliteConnection
    Private current As SqliteCommand
    Private ReadOnly loaded As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
    Private Shared ReadOnly PathTable As New Regex("\bFROM\s+([^\s\[][^\[\]]*?)[\\/]\[([^\]]+)\]", RegexOptions.IgnoreCase)
    Private Shared ReadOnly Number As New Regex("^\s*[-+]?(\d+\.?\d*|\.\d+)\s*$")

    Private Sub New(name As String, folder As String, source As String)
        Me.Name = name
        Me.folder = folder
        dbFile = source
        con = New SqliteConnection(New SqliteConnectionStringBuilder With {.DataSource = source, .Pooling = False}.ToString())
        con.Open()
    End Sub

    Shared Function Open(name As String) As Database
        Dim dir = FolderOf(name)
        If dir IsNot Nothing Then Return New Database(name, dir, ":memory:")
        If name.Contains("/") OrElse name.Contains("\") Then Throw New Exception("Cannot open database """ & name & """ requested by the login: no such folder (a name reaches the server with at most 128 characters).")
        Dim file = name
        For Each c In Path.GetInvalidFileNameChars()
            file = file.Replace(c, "_"c)
        Next
        file &= ".db"
        Dim found = Directory.GetFiles(DataFolder, "*.db").FirstOrDefault(Function(f) Path.GetFileName(f).Equals(file, StringComparison.OrdinalIgnoreCase))
        ' A name with no matching file still opens, because SQLite's default open mode creates an
        ' empty <name>.db in the data folder, unlike SQL Server, which refuses a login to a
        ' database that does not exist.
        Return New Database(name, Nothing, If(found, Path.Combine(DataFolder, file)))
    End Function

    ' A folder path (with / or \ separators) that exists, else Nothing.
    Private Shared Function FolderOf(name As String) As String
        If Not (name.Contains("/") OrElse name.Contains("\")) Then Return Nothing
        For Each p In {name, name.Replace("\"c, "/"c)}
            If Directory.Exists(p) Then Return Path.GetFullPath(p)
        Next
        Return Nothing
    End Function

    ' The statements of a batch, each as its list of tokens.
    Function Prepare(sql As String) As List(Of List(Of String))
        If folder IsNot Nothing Then
            sql = PathTable.Replace(sql, Function(m)
                                             Dim dir = FolderOf(m.Groups(1).Value.Trim() & "/")
                                             Return If(dir Is Nothing, m.Value, "FROM [" & Path.Combine(dir, m.Groups(2).Value) & "]")
                                         End Function)
        End If
        Dim stmts As New List(Of List(Of String)), cur As New List(Of String)
        For Each t In Tokens(sql)
            If t = ";" Then
                If cur.Count > 0 Then stmts.Add(cur)
                cur = New List(Of String)
            Else
                cur.Add(t)
            End If
        Next
        If cur.Count > 0 Then stmts.Add(cur)
        Return stmts
    End Function

    Function Run(stmt As List(Of String), pars As Dictionary(Of String, Object)) As Result
        Dim toks = Rewrite(stmt, folder IsNot Nothing), res As New Result
        ' A database file deleted while connections stay open (pooled by the client) starts anew.
        If folder Is Nothing AndAlso Not IO.File.Exists(dbFile) Then con.Close() : con.Open()
        If folder IsNot Nothing Then
            For Each t In toks.Where(Function(x) x.StartsWith("["))
                Dim file = FindFile(t.Substring(1, t.Length - 2))
                If file IsNot Nothing Then Load(t.Substring(1, t.Length - 2), file)
            Next
        End If
        Using cmd = con.CreateCommand()
            cmd.CommandText = String.Join(" ", toks)
            For Each t In stmt.Where(Function(x) x.StartsWith("@") AndAlso Not x.StartsWith("@@")).Distinct()
                If pars Is Nothing OrElse Not pars.ContainsKey(t) Then Throw New Exception("Must declare the scalar variable """ & t & """.")
                If pars(t) Is Reflection.Missing.Value Then Throw New Exception("The parameterized query expects the parameter '" & t & "', which was not supplied.")
                cmd.Parameters.AddWithValue(t, pars(t))
            Next
            current = cmd
            Try
                Using r = cmd.ExecuteReader()
                    For i = 0 To r.FieldCount - 1
                        res.Names.Add(r.GetName(i))
                        Dim decl = r.GetDataTypeName(i)
                        res.Decls.Add(If({"REAL", "TEXT", "BLOB"}.Contains(decl), Nothing, decl))
                    Next
                    While r.Read()
                        Dim row(r.FieldCount - 1) As Object
                        r.GetValues(row)
                        res.Rows.Add(row)
                    End While
                    If {"INSERT", "UPDATE", "DELETE"}.Contains(toks(0).ToUpperInvariant()) Then res.Affected = r.RecordsAffected
                End Using
            Finally
                current = Nothing
            End Try
        End Using
        Return res
    End Function

    ' A .csv or .txt file of the database folder by name (any case), or a full path to one.
    Private Function FindFile(name As String) As String
        Dim dir = folder, file = name
        If name.Contains("/") Then dir = Path.GetDirectoryName(name) : file = Path.GetFileName(name)
        If Not Directory.Exists(dir) Then Return Nothing
        Return Directory.GetFiles(dir).FirstOrDefault(Function(f) Path.GetFileName(f).Equals(file, StringComparison.OrdinalIgnoreCase) AndAlso
                                                          {".csv", ".txt"}.Contains(Path.GetExtension(f).ToLowerInvariant()))
    End Function

    ' Loads a text file as a table: first line the column names, a column whose values all look
    ' like numbers is numeric (int, bigint or float), the rest nvarchar; an empty field is NULL.
    Private Sub Load(table As String, file As String)
        ' Column types here come from scanning every row, and no Schema.ini is read, unlike the
        ' Microsoft Text Driver, which takes column names and types from a Schema.ini in the
        ' folder when there is one and otherwise guesses types from a limited number of leading
        ' rows.
        Dim info As New FileInfo(file), stamp = info.LastWriteTimeUtc.Ticks & "/" & info.Length, old As String = Nothing
        If loaded.TryGetValue(table, old) AndAlso old = stamp Then Return
        Dim rows = ReadCsv(file)
        Dim head = If(rows.Count > 0, rows(0), {""})
        If rows.Count > 0 Then rows.RemoveAt(0)
        Dim names As New List(Of String), types As New List(Of String)
        For c = 0 To head.Length - 1
            Dim n = If(head(c) = "", "F" & (c + 1), head(c))
            While names.Contains(n, StringComparer.OrdinalIgnoreCase)
                n &= "_"
            End While
            names.Add(n)
            Dim col = c, vals = rows.Select(Function(r) If(col < r.Length, r(col), "")).Where(Function(v) v <> "").ToList()
            Dim l As Long
            If vals.Count = 0 OrElse Not vals.All(Function(v) Number.IsMatch(v)) Then
                types.Add("nvarchar")
            ElseIf Not vals.All(Function(v) Long.TryParse(v, NumberStyles.Integer, CultureInfo.InvariantCulture, l)) Then
                types.Add("float")
            Else
                types.Add(If(vals.All(Function(v) Math.Abs(Long.Parse(v, NumberStyles.Integer, CultureInfo.InvariantCulture)) <= Integer.MaxValue), "int", "bigint"))
            End If
        Next
        Dim q = """" & table.Replace("""", """""") & """"
        Exec("DROP TABLE IF EXISTS " & q)
        Exec("CREATE TABLE " & q & " (" & String.Join(", ", names.Select(Function(n, i) """" & n.Replace("""", """""") & """ " & types(i) & If(types(i) = "nvarchar", " COLLATE NOCASE", ""))) & ")")
        Using tr = con.BeginTransaction(), cmd = con.CreateCommand()
            cmd.Transaction = tr
            cmd.CommandText = "INSERT INTO " & q & " VALUES (" & String.Join(", ", names.Select(Function(n, i) "@p" & i)) & ")"
            For i = 0 To names.Count - 1
                cmd.Parameters.Add(New SqliteParameter("@p" & i, Nothing))
            Next
            For Each r In rows
                For i = 0 To names.Count - 1
                    Dim v = If(i < r.Length, r(i), "")
                    cmd.Parameters(i).Value = If(v = "", DBNull.Value, If(types(i) = "nvarchar", CObj(v), If(types(i) = "float", CObj(Double.Parse(v, CultureInfo.InvariantCulture)), CObj(Long.Parse(v, NumberStyles.Integer, CultureInfo.InvariantCulture)))))
                Next
                cmd.ExecuteNonQuery()
            Next
            tr.Commit()
        End Using
        loaded(table) = stamp
    End Sub

    ' CSV as usual: comma-separated, "quoted" fields with "" for a quote; blank lines skipped.
    Private Shared Function ReadCsv(file As String) As List(Of String())
        Dim bytes = IO.File.ReadAllBytes(file), text As String
        Try
            text = New UTF8Encoding(False, True).GetString(bytes).TrimStart(ChrW(&HFEFF))
        Catch ex As DecoderFallbackException
            text = Encoding.Latin1.GetString(bytes)
        End Try
        Dim rows As New List(Of String()), fields As New List(Of String), sb As New StringBuilder, quoted = False
        For i = 0 To text.Length
            Dim c = If(i < text.Length, text(i), ControlChars.Lf)
            If quoted Then
                If c <> """"c Then
                    sb.Append(c)
                ElseIf i + 1 < text.Length AndAlso text(i + 1) = """"c Then
                    sb.Append(c)
                    i += 1
                Else
                    quoted = False
                End If
            ElseIf c = """"c Then
                quoted = True
            ElseIf c = ","c Then
                fields.Add(sb.ToString())
                sb.Clear()
            ElseIf c = ControlChars.Cr OrElse c = ControlChars.Lf Then
                If c = ControlChars.Cr AndAlso i + 1 < text.Length AndAlso text(i + 1) = ControlChars.Lf Then i += 1
                fields.Add(sb.ToString())
                sb.Clear()
                If fields.Count > 1 OrElse fields(0) <> "" Then rows.Add(fields.ToArray())
                fields.Clear()
            Else
                sb.Append(c)
            End If
        Next
        Return rows
    End Function

    Private Sub Exec(sql As String)
        Using cmd = con.CreateCommand()
            cmd.CommandText = sql
            cmd.ExecuteNonQuery()
        End Using
    End Sub

    ' Interrupts the running statement (from the connection's reading thread).
    Sub Cancel()
        If current IsNot Nothing Then SQLitePCL.raw.sqlite3_interrupt(con.Handle)
    End Sub

    Sub Dispose() Implements IDisposable.Dispose
        con.Dispose()
    End Sub
End Class
