' Stand-in for System.Data.OleDb.OleDbDataAdapter, compiled in where the OS is not Windows: Fill
' goes through System.Data.Odbc's adapter (FreeTDS), which opens and closes a closed connection
' itself, as OleDb's does.
Namespace Global.System.Data.OleDb

    Public Class OleDbDataAdapter

        Public Property SelectCommand() As OleDbCommand

        Public Function Fill(ByVal dataTable As DataTable) As Integer
            Return New Odbc.OdbcDataAdapter(SelectCommand.Ready()).Fill(dataTable)
        End Function

    End Class

End Namespace
