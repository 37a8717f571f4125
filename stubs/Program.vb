' Starts the stand-ins: the SMS gateway on 127.0.0.1:8080 and SQL Server on 127.0.0.1:1433, until stopped.
Module Program

    Sub Main()
        SmsGateway.Start(8080)
        SqlServer.Start(1433)
        Console.WriteLine("Stand-ins: SMS gateway on 127.0.0.1:8080, SQL Server on 127.0.0.1:1433")
        Threading.Thread.Sleep(Threading.Timeout.Infinite)
    End Sub

End Module
