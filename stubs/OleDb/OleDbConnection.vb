' Stand-in for System.Data.OleDb.OleDbConnection, compiled in where the OS is not Windows (Mono's
' OleDb is not implemented): it hands on to System.Data.Odbc through the FreeTDS driver, on the
' server and database that the SQLOLEDB connection string names.
Namespace Global.System.Data.OleDb

    Public Class OleDbConnection
        Implements IDisposable

        Private mConnectionString As String
        Friend ReadOnly Conn As New Odbc.OdbcConnection
        ' A second connection to the same database, for commands that run while a reader holds
        ' Conn (FreeTDS allows one active statement per connection; SQLOLEDB opens another too).
        Private mSpare As Odbc.OdbcConnection
        Friend Busy As Boolean

        Public Sub New()
        End Sub

        Public Sub New(ByVal connectionString As String)
            Me.ConnectionString = connectionString
        End Sub

        ' "Initial Catalog=<db>;Data Source=<host>[,<port>]" becomes the FreeTDS ODBC string.
        Public Property ConnectionString() As String
            Get
                Return mConnectionString
            End Get
            Set(ByVal value As String)
                mConnectionString = value
                Dim b As New Common.DbConnectionStringBuilder With {.ConnectionString = value}
                Dim server() As String = CStr(b("Data Source")).Split(","c)
                Conn.ConnectionString = "Driver=FreeTDS;Server=" & server(0).Trim() & ";Port=" & If(server.Length > 1, server(1).Trim(), "1433") &
                    ";Database=" & CStr(b("Initial Catalog")) & ";UID=sa;PWD=sa;TDS_Version=7.4;"
            End Set
        End Property

        Public Sub Open()
            Conn.Open()
        End Sub

        Public Sub Close()
            If mSpare IsNot Nothing Then mSpare.Close()
            Conn.Close()
            Busy = False
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            Close()
        End Sub

        ' The connection a command runs on now: Conn, or the spare while a reader holds Conn.
        Friend Function Free() As Odbc.OdbcConnection
            If Not Busy Then Return Conn
            If mSpare Is Nothing Then mSpare = New Odbc.OdbcConnection(Conn.ConnectionString)
            If mSpare.State <> ConnectionState.Open Then mSpare.Open()
            Return mSpare
        End Function

    End Class

End Namespace
