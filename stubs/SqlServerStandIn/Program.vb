' SQL Server stand-in: a small working replacement for the SQL Server Express named instance that
' the export tool reads, for machines where SQL Server cannot run. It is no part of the program.
'
'   mono SqlServerStandIn.exe <database folder> <sa password> [instance name (SQLExpress)] [TCP port (1433)]
'
' It binds 127.0.0.1 only and runs until it is stopped.
Module Program
    Sub Main(args As String())
        Dim server As New TdsServer(args(0), args(1),
                                    If(args.Length > 2, args(2), "SQLExpress"),
                                    If(args.Length > 3, CInt(args(3)), 1433))
        server.Start()
        Console.WriteLine("SQL Server stand-in: 127.0.0.1\" & server.Instance & " on TCP port " & server.Port)
        Threading.Thread.Sleep(Threading.Timeout.Infinite)
    End Sub
End Module
