' Stand-in for System.Data.OleDb.OleDbDataReader, compiled in where the OS is not Windows: it reads
' through a System.Data.Odbc reader (FreeTDS) and keeps its connection busy until Close.
Namespace Global.System.Data.OleDb

    Public Class OleDbDataReader

        Private ReadOnly mReader As Odbc.OdbcDataReader
        Private mHolds As OleDbConnection

        Friend Sub New(ByVal reader As Odbc.OdbcDataReader, ByVal holds As OleDbConnection)
            mReader = reader
            mHolds = holds
            If holds IsNot Nothing Then holds.Busy = True
        End Sub

        Public Function Read() As Boolean
            Return mReader.Read()
        End Function

        Default Public ReadOnly Property Item(ByVal name As String) As Object
            Get
                Return mReader(name)
            End Get
        End Property

        Public Sub Close()
            mReader.Close()
            If mHolds IsNot Nothing Then mHolds.Busy = False
            mHolds = Nothing
        End Sub

    End Class

End Namespace
