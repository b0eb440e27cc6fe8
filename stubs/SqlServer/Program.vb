' Stand-in for SQL Server and for the Microsoft Text Driver, used only where no SQL Server runs.
' A small TDS server on 127.0.0.1 that keeps each database in a SQLite file of its data folder
' and serves a folder of .csv/.txt files, named as the database, as read-only tables.
' Start: dotnet SqlServer.dll --data <folder> [--port 1433] [--parent <pid>]; it prints one line
' when it listens, and with --parent it ends when that process has ended.
Imports System.Net
Imports System.Net.Sockets
Imports System.Threading

Module Program
    Public DataFolder As String

    Function Main(args As String()) As Integer
        Dim port = 1433
        For i = 0 To args.Length - 2
            If args(i) = "--data" Then DataFolder = args(i + 1)
            If args(i) = "--port" Then port = CInt(args(i + 1))
            If args(i) = "--parent" Then
                Dim parent = Process.GetProcessById(CInt(args(i + 1)))
                Dim watch As New Thread(Sub()
                                            parent.WaitForExit()
                                            Environment.Exit(0)
                                        End Sub)
                watch.IsBackground = True
                watch.Start()
            End If
        Next
        If DataFolder Is Nothing Then
            Console.Error.WriteLine("usage: SqlServer --data <folder> [--port 1433]")
            Return 2
        End If
        DataFolder = Path.GetFullPath(DataFolder)
        Directory.CreateDirectory(DataFolder)
        Dim listener As New TcpListener(IPAddress.Loopback, port)
        listener.Start()
        Console.WriteLine("SqlServer stand-in ready on 127.0.0.1," & port & " (data: " & DataFolder & ")")
        Do
            Dim client = listener.AcceptTcpClient()
            Dim worker As New Thread(AddressOf New Session(client).Run)
            worker.IsBackground = True
            worker.Start()
        Loop
    End Function
End Module
