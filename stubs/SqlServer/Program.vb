''' <summary>
''' Stand-in for Microsoft SQL Server, which can't be had here. Listens on 127.0.0.1, port 1433
''' (or the port given as the first argument), and serves each client connection on a thread of
''' its own, handing its SQL on to MariaDB: the MARIADB setting (environment) or the default below.
''' </summary>
Module Program

    Sub Main(ByVal args As String())
        Encoding.RegisterProvider(CodePagesEncodingProvider.Instance)
        Dim iPort As Integer = If(args.Length > 0, CInt(args(0)), 1433)
        Dim strMariaDb As String = If(Environment.GetEnvironmentVariable("MARIADB"), "Server=127.0.0.1;User ID=velrolin;Password=velrolin;AllowUserVariables=True")
        Dim listener As New TcpListener(IPAddress.Loopback, iPort)
        listener.Start()
        Console.WriteLine("SQL Server stand-in listening on 127.0.0.1:" & iPort)
        Do
            Dim session As New TdsSession(listener.AcceptTcpClient(), strMariaDb)
            Dim worker As New Thread(AddressOf session.Run)
            worker.IsBackground = True
            worker.Start()
        Loop
    End Sub

End Module
