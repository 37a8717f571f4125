' Stand-in for the HTTP SMS gateways (alerts and promo): an HTTP proxy on 127.0.0.1 that takes
' GET /api/v4/?method=sms&... for any host, keeps each SMS it accepts and answers with its id and AWAITED-DLR.

Public Class SentSms
    Public Id, Host, ApiKey, [To], Sender, TemplateID, Message As String
End Class

Public Class SmsGateway

    Public Shared ReadOnly Sent As New List(Of SentSms)

    Public Shared Sub Start(Port As Integer)
        Listen(Port, AddressOf Serve)
    End Sub

    Private Shared Sub Serve(client As TcpClient)
        Using client
            Dim stream = client.GetStream()
            Dim reader As New IO.StreamReader(stream)
            Dim parts = reader.ReadLine().Split(" "c)
            Do While reader.ReadLine() <> ""
            Loop
            Dim url As New Uri(parts(1), UriKind.Absolute)
            Dim q = HttpUtility.ParseQueryString(url.Query)
            Dim status = "404 Not Found", body = "not found"
            If parts(0) = "GET" AndAlso url.AbsolutePath = "/api/v4/" AndAlso q("method") = "sms" Then
                If q("api_key") = "" OrElse q("message") = "" OrElse q("sender") = "" OrElse q("to") = "" OrElse
                   Not q("to").All(AddressOf Char.IsDigit) Then
                    status = "400 Bad Request" : body = "invalid request"
                Else
                    Dim sms As New SentSms With {.Host = url.Host, .ApiKey = q("api_key"), .[To] = q("to"), .Sender = q("sender"), .TemplateID = q("template_id"), .Message = q("message")}
                    SyncLock Sent
                        sms.Id = CStr(Sent.Count + 1)
                        Sent.Add(sms)
                    End SyncLock
                    Console.WriteLine("SMS {0} via {1} to {2} from {3} template {4}: {5}", sms.Id, sms.Host, sms.To, sms.Sender, sms.TemplateID, sms.Message)
                    status = "200 OK" : body = "{""data"":[{""id"":""" & sms.Id & """,""status"":""AWAITED-DLR""}]}"
                End If
            End If
            Dim bytes = Encoding.UTF8.GetBytes(body)
            Dim head = Encoding.ASCII.GetBytes("HTTP/1.1 " & status & vbCrLf &
                                                   "Content-Length: " & bytes.Length & vbCrLf & "Connection: close" & vbCrLf & vbCrLf)
            stream.Write(head, 0, head.Length)
            stream.Write(bytes, 0, bytes.Length)
        End Using
    End Sub

End Class
