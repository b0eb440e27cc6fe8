Imports System.Data.SqlClient
Imports System.IO

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' What the tests share: the stand-in server (started once, on its own port, with a data folder of
''' its own), destination databases made from the schema script, source folders of text files, and
''' a run of a routine through the main window as a user starts it.
''' </summary>
Public Module TestEnvironment

    Public ReadOnly Root As String = Path.Combine(Path.GetTempPath(), "rt" & Process.GetCurrentProcess().Id)
    Public Port As Integer
    Private server As Process
    Private counter As Integer

    Private Sub StartServer()
        If server IsNot Nothing Then Exit Sub
        Dim repo = Path.GetFullPath(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "..", "..", "..", ".."))
        Dim listener As New Net.Sockets.TcpListener(Net.IPAddress.Loopback, 0)
        listener.Start()
        Port = CType(listener.LocalEndpoint, Net.IPEndPoint).Port
        listener.Stop()
        Dim info As New ProcessStartInfo("dotnet", """" & Path.Combine(repo, "stubs", "SqlServer", "bin", "Debug", "net10.0", "SqlServer.dll") & """ --data """ & Path.Combine(Root, "data") & """ --port " & Port & " --parent " & Process.GetCurrentProcess().Id)
        info.UseShellExecute = False
        info.RedirectStandardOutput = True
        server = Process.Start(info)
        server.StandardOutput.ReadLine()
        AddHandler AppDomain.CurrentDomain.DomainUnload, Sub() server.Kill()
    End Sub

    ''' <summary>A new empty database on the stand-in, its name returned.</summary>
    Public Function NewDatabase(ByVal prefix As String) As String
        StartServer()
        counter += 1
        Return prefix & counter
    End Function

    ''' <summary>A new source database holding the given tables and rows.</summary>
    Public Function Source(ByVal ParamArray sql() As String) As String
        Dim db = NewDatabase("Src")
        For Each s In sql
            Exec(db, s)
        Next
        Return db
    End Function

    ''' <summary>A new destination database made from the schema script, with the lookup rows
    ''' given as SQL.</summary>
    Public Function NewDestination(ByVal ParamArray seed() As String) As String
        Dim db = NewDatabase("Dest")
        Exec(db, File.ReadAllText(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Database", "Destination.sql")))
        For Each s In seed
            Exec(db, s)
        Next
        Return db
    End Function

    Public Function ConnectionString(ByVal db As String) As String
        Return "Data Source=127.0.0.1," & Port & ";Initial Catalog=" & db & ";Integrated Security=False;"
    End Function

    ''' <summary>Runs SQL on a database; parameters are @p0, @p1... in order.</summary>
    Public Function Exec(ByVal db As String, ByVal sql As String, ByVal ParamArray values() As Object) As Integer
        Using con As New SqlConnection(ConnectionString(db)), cmd As New SqlCommand(sql, con)
            For i = 0 To values.Length - 1
                cmd.Parameters.AddWithValue("@p" & i, If(values(i), DBNull.Value))
            Next
            con.Open()
            Return cmd.ExecuteNonQuery()
        End Using
    End Function

    ''' <summary>The rows a query returns.</summary>
    Public Function Rows(ByVal db As String, ByVal sql As String) As DataRowCollection
        Dim dt As New DataTable
        Using da As New SqlDataAdapter(sql, ConnectionString(db))
            da.Fill(dt)
        End Using
        Return dt.Rows
    End Function

    ''' <summary>Each row's values joined by "|".</summary>
    Public Function Values(ByVal db As String, ByVal sql As String) As List(Of String)
        Return Rows(db, sql).Cast(Of DataRow)().Select(Function(r) String.Join("|", r.ItemArray.Select(Function(v) (v & "").ToString()))).ToList()
    End Function

    Public Function Scalar(ByVal db As String, ByVal sql As String) As Object
        Using con As New SqlConnection(ConnectionString(db)), cmd As New SqlCommand(sql, con)
            con.Open()
            Return cmd.ExecuteScalar()
        End Using
    End Function

    ''' <summary>A new folder holding the given files (name, then lines), for the text source or
    ''' as an image folder.</summary>
    Public Function NewFolder(ByVal ParamArray files() As String) As String
        StartServer()
        counter += 1
        Dim dir = Path.Combine(Root, "f" & counter)
        Directory.CreateDirectory(dir)
        For i = 0 To files.Length - 2 Step 2
            File.WriteAllText(Path.Combine(dir, files(i)), files(i + 1))
        Next
        Return dir
    End Function

    ''' <summary>
    ''' Fills the main window's fields as a user would (the servers are the stand-in), picks the
    ''' routine, presses Start and returns the lines the window logged.
    ''' </summary>
    Public Function RunRoutine(ByVal routine As String, ByVal dest As String, Optional ByVal textFolder As String = "", Optional ByVal srcData As String = "",
                               Optional ByVal startDoc As String = "", Optional ByVal cutoff As String = "", Optional ByVal dataFile As String = "",
                               Optional ByVal images As String = "", Optional ByVal department As String = "") As List(Of String)
        Dim f = RalreTro.My.MyProject.Forms.frmMain
        f.Show()
        f.lstLog.Items.Clear()
        f.txtDestServer.Text = "127.0.0.1," & Port
        f.txtDestDatabase.Text = dest
        f.txtSourceText.Text = "Driver=FreeTDS;Server=127.0.0.1;Port=" & Port & ";Database=" & textFolder & ";UID=sa;PWD=sa;TDS_Version=7.4;"
        f.txtSrcServer.Text = "127.0.0.1," & Port
        f.txtSrcData.Text = srcData
        f.txtLogFolder.Text = Root
        f.txtStartDoc.Text = startDoc
        f.txtDate.Text = cutoff
        f.txtDataFile.Text = dataFile
        f.txtSrcImages.Text = images
        f.cboDepartments.Text = department
        f.cboRoutines.SelectedItem = routine
        f.btnStart.PerformClick()
        Return f.lstLog.Items.Cast(Of String).ToList()
    End Function

End Module
