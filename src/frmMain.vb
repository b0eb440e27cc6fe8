Public Class frmMain

    ''' <summary>
    ''' Lists each conversion routine of modMain: a public Sub that takes the source connection
    ''' (ODBC text files or OLE DB database) and the destination SqlConnection.
    ''' </summary>
    Private Sub frmMain_Load(ByVal sender As Object, ByVal e As EventArgs) Handles MyBase.Load
        For Each m In GetType(modMain).GetMethods()
            Dim p = m.GetParameters()
            If p.Length = 2 AndAlso p(1).ParameterType Is GetType(SqlClient.SqlConnection) AndAlso
                (p(0).ParameterType Is GetType(Odbc.OdbcConnection) OrElse p(0).ParameterType Is GetType(OleDb.OleDbConnection)) Then
                cboRoutines.Items.Add(m.Name)
            End If
        Next
        cboRoutines.SelectedIndex = 0
    End Sub

    ''' <summary>
    ''' Opens the connections the chosen routine takes, runs it and closes them. A routine that
    ''' throws ends in the log and the status.
    ''' </summary>
    Private Sub btnStart_Click(ByVal sender As Object, ByVal e As EventArgs) Handles btnStart.Click
        Dim routine = GetType(modMain).GetMethod(cboRoutines.Text)
        If routine Is Nothing Then Exit Sub
        ' The Windows login where there is one; elsewhere (Mono) a SQL login, as no Windows login can be had.
        Dim strDest As String = "Data Source=" & txtDestServer.Text & ";Initial Catalog=" & txtDestDatabase.Text & ";Integrated Security=" & (Environment.OSVersion.Platform = PlatformID.Win32NT) & ";"
        Dim conDest As New SqlClient.SqlConnection(strDest)
        Dim conSrc As Object
        If routine.GetParameters()(0).ParameterType Is GetType(Odbc.OdbcConnection) Then
            conSrc = New Odbc.OdbcConnection(txtSourceText.Text)
        Else
            conSrc = New OleDb.OleDbConnection(Replace(Replace("Provider=SQLOLEDB.1;Persist Security Info=False;Integrated Security=SSPI;Initial Catalog=[database];Data Source=[server];", "[database]", txtSrcData.Text), "[server]", txtSrcServer.Text))
        End If
        btnStart.Enabled = False
        mLogWriter = New IO.StreamWriter(IO.Path.Combine(txtLogFolder.Text, "RalreTro.log"), True)
        Try
            WriteLogEntry("Starting " & routine.Name)
            conDest.Open()
            ConversionStorage.StorageConnection.ConnectionString = strDest
            conSrc.Open()
            routine.Invoke(Nothing, New Object() {conSrc, conDest})
            UpdateStatus(routine.Name & " finished", True)
        Catch ex As Exception
            If TypeOf ex Is Reflection.TargetInvocationException Then ex = ex.InnerException
            UpdateStatus(routine.Name & " failed: " & ex.Message, True)
        Finally
            conSrc.Close()
            conDest.Close()
            mLogWriter.Close()
            mLogWriter = Nothing
            btnStart.Enabled = True
        End Try
    End Sub

    ''' <summary>
    ''' Adds a line to the window's log and to the log file of the current run.
    ''' </summary>
    Public Sub WriteLogEntry(ByVal msg As String)
        lstLog.Items.Add(msg)
        lstLog.TopIndex = lstLog.Items.Count - 1
        If mLogWriter IsNot Nothing Then mLogWriter.WriteLine(Now.ToString("yyyy-MM-dd HH:mm:ss") & "  " & msg)
    End Sub

End Class
