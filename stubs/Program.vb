' Starts the stand-ins: the SMS gateway on 127.0.0.1:8080 and SQL Server on 127.0.0.1:1433, until stopped.
Module Program

    Sub Main()
        SmsGateway.Start(8080)
        SqlServer.Start(1433)
        Console.WriteLine("Stand-ins: SMS gateway on 127.0.0.1:8080, SQL Server on 127.0.0.1:1433")
        Threading.Thread.Sleep(Threading.Timeout.Infinite)
    End Sub

    ' Accepts clients on 127.0.0.1:Port in the background, serving each on its own thread.
    Sub Listen(Port As Integer, Serve As Action(Of TcpClient))
        Dim listener As New TcpListener(IPAddress.Loopback, Port)
        listener.Start()
        Dim t As New Threading.Thread(Sub()
                                          Do
                                              Dim client = listener.AcceptTcpClient()
                                              Threading.ThreadPool.QueueUserWorkItem(Sub() Serve(client))
                                          Loop
                                      End Sub)
        t.IsBackground = True
        t.Start()
    End Sub

End Module
