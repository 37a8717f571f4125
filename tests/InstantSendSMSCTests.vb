Public Class InstantSendSMSCTests

    Shared Sub New()
        Environment.SetEnvironmentVariable("SMS_CONN", "Server=sqlserver.example,1433;DataBase=sms_azure;UID=test-user;PWD=test-password")
        Environment.SetEnvironmentVariable("SMS_API_KEY", "test-api-key")
        Environment.SetEnvironmentVariable("SMS_PROMO_API_KEY", "test-promo-api-key")
        SmsGateway.Start(New Uri(Environment.GetEnvironmentVariable("http_proxy")).Port)
        SqlServer.Start(1433)
    End Sub

    Private ReadOnly sms As New InstantSendSMSC

    Private Shared Function SentWith(message As String) As SentSms()
        SyncLock SmsGateway.Sent
            Return SmsGateway.Sent.Where(Function(s) s.Message = message).ToArray()
        End SyncLock
    End Function

    Private Shared Function LoggedFor(templateID As String) As SqlCall
        SyncLock SqlServer.Calls
            Return SqlServer.Calls.Single(Function(c) c.Parameters("@TemplateID").Equals(templateID))
        End SyncLock
    End Function

    <Fact>
    Public Sub SendsAnOtpAndLogsIt()
        Assert.Equal(2, sms.SMSURLTempID_OTP("9876543210", "Your OTP is 4321", "T-OTP-1", "SENDR1", "4321", "Your OTP is 4321", "Login", "Web"))
        Dim sent = SentWith("Your OTP is 4321").Single()
        Assert.Equal({"alerts.prioritysms.com", "test-api-key", "9876543210", "SENDR1", "T-OTP-1"}, {sent.Host, sent.ApiKey, sent.To, sent.Sender, sent.TemplateID})
        Dim logged = LoggedFor("T-OTP-1")
        Assert.Equal("sp_Insert_OTP_LOG", logged.Procedure)
        Assert.Equal(New Object() {"9876543210", "4321", "Your OTP is 4321", "Login", "InstantSendSMSC-Web", "Success"},
                     {logged.Parameters("@MobileNo"), logged.Parameters("@OTP"), logged.Parameters("@OTPMsg"),
                      logged.Parameters("@Mode"), logged.Parameters("@InsertedVia"), logged.Parameters("@Remarks")})
    End Sub

    <Fact>
    Public Sub AnOtpTheGatewayRefusesReturnsOneAndLogsFail()
        Assert.Equal(1, sms.SMSURLTempID_OTP("", "Refused OTP 1111", "T-OTP-2", "SENDR1", "1111", "Refused OTP 1111", "Login", "App"))
        Assert.Empty(SentWith("Refused OTP 1111"))
        Assert.Equal("Fail", LoggedFor("T-OTP-2").Parameters("@Remarks"))
    End Sub

    <Fact>
    Public Sub SaveSMSLogCallsTheProcedureWithItsSevenValues()
        sms.SaveSMSLog("9123456780", "T-LOG-1", 5678, "OTP 5678", "Reset", "Batch", "Success")
        Dim logged = LoggedFor("T-LOG-1")
        Assert.Equal({"sms_azure", "test-user", "sp_Insert_OTP_LOG"}, {logged.Database, logged.User, logged.Procedure})
        Assert.Equal(New Object() {"9123456780", "T-LOG-1", 5678, "OTP 5678", "Reset", "Batch", "Success"}, logged.Parameters.Values.ToArray())
    End Sub

    <Fact>
    Public Sub SendsFromAChosenSender()
        Assert.Equal(2, sms.SMSURLTempID_SenderID("9000000001", "Chosen sender text", "T-SND-1", "CHOSEN"))
        Dim sent = SentWith("Chosen sender text").Single()
        Assert.Equal({"alerts.prioritysms.com", "9000000001", "CHOSEN", "T-SND-1"}, {sent.Host, sent.To, sent.Sender, sent.TemplateID})
    End Sub

    <Fact>
    Public Sub SendsFromTheFixedSenders()
        Assert.Equal(2, sms.SMSURLTempID("9000000002", "Fixed 1", "T-FIX-1"))
        Assert.Equal(2, sms.SMSURLTempIDC_SYNEVAN("9000000002", "Fixed 2", "T-FIX-2"))
        Assert.Equal(2, sms.SMSURLTempIDC_VALDERIX("9000000002", "Fixed 3", "T-FIX-3"))
        Assert.Equal({"SYNEVAN", "SYNEVAN", "VALDERIX"}, {"Fixed 1", "Fixed 2", "Fixed 3"}.Select(Function(m) SentWith(m).Single().Sender))
    End Sub

    <Fact>
    Public Sub SendsAPromoAndShowsTheResponse()
        Dim boxes = 0
        Dim timer As New Timer With {.Interval = 200}
        AddHandler timer.Tick, Sub()
                                   For Each f In Application.OpenForms.Cast(Of Form)().ToArray()
                                       boxes += 1
                                       f.Close()
                                   Next
                               End Sub
        timer.Start()
        Dim status = sms.SMSURLTempIDC_Promo("9000000003", "Promo offer", "T-PRO-1")
        timer.Stop()
        Assert.Equal(2, status)
        Assert.Equal(1, boxes)
        Dim sent = SentWith("Promo offer").Single()
        Assert.Equal({"promo.chandnas.com", "test-promo-api-key", "301992"}, {sent.Host, sent.ApiKey, sent.Sender})
    End Sub

    <Fact>
    Public Sub APromoWithoutADesktopStillReportsTheSend()
        Dim display = Environment.GetEnvironmentVariable("DISPLAY")
        Environment.SetEnvironmentVariable("DISPLAY", Nothing) ' WinForms starts afresh in a new domain, here with no display for the box
        Dim domain = AppDomain.CreateDomain("No desktop", Nothing, AppDomain.CurrentDomain.SetupInformation)
        domain.DoCallBack(Sub() AppDomain.CurrentDomain.SetData("status", New InstantSendSMSC().SMSURLTempIDC_Promo("9000000004", "Promo without a desktop", "T-PRO-2")))
        Environment.SetEnvironmentVariable("DISPLAY", display)
        Assert.Equal(2, domain.GetData("status"))
    End Sub

    <Fact>
    Public Sub AcceptsACertificateOnlyWithoutPolicyErrors()
        Assert.True(InstantSendSMSC.ValidateRemoteCertificate(Nothing, Nothing, Nothing, SslPolicyErrors.None))
        Assert.False(InstantSendSMSC.ValidateRemoteCertificate(Nothing, Nothing, Nothing, SslPolicyErrors.RemoteCertificateNameMismatch))
    End Sub

End Class
