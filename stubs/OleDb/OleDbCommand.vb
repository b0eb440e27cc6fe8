' Stand-in for System.Data.OleDb.OleDbCommand, compiled in where the OS is not Windows: it runs
' the text through System.Data.Odbc (FreeTDS). "?" markers stay positional; parameter names are
' only names.
Namespace Global.System.Data.OleDb

    Public Class OleDbCommand
        Implements IDisposable

        Private ReadOnly mCommand As New Odbc.OdbcCommand

        Public Property Connection() As OleDbConnection

        Public Property CommandText() As String
            Get
                Return mCommand.CommandText
            End Get
            Set(ByVal value As String)
                mCommand.CommandText = value
            End Set
        End Property

        Public ReadOnly Property Parameters() As Odbc.OdbcParameterCollection
            Get
                Return mCommand.Parameters
            End Get
        End Property

        ' The ODBC command, set on the connection it can run on now.
        Friend Function Ready() As Odbc.OdbcCommand
            Dim c As Odbc.OdbcConnection = Connection.Free()
            If mCommand.Connection IsNot c Then mCommand.Connection = c
            Return mCommand
        End Function

        Public Function ExecuteReader() As OleDbDataReader
            Dim c As Odbc.OdbcCommand = Ready()
            Return New OleDbDataReader(c.ExecuteReader(), If(c.Connection Is Connection.Conn, Connection, Nothing))
        End Function

        Public Function ExecuteScalar() As Object
            Return Ready().ExecuteScalar()
        End Function

        Public Sub Dispose() Implements IDisposable.Dispose
            mCommand.Dispose()
        End Sub

    End Class

End Namespace
