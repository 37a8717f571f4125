' Sends an OTP: Example.exe MobileNo OTP. Prints the status: 2 sent, 1 failed.
Module Program

    Sub Main(args As String())
        Dim sms As New InstantSendSMSC
        Dim msg = "Your OTP is " & args(1)
        Console.WriteLine("Status: " & sms.SMSURLTempID_OTP(args(0), msg, "1007000000000000001", "SYNEVAN", args(1), msg, "Login", "Example"))
    End Sub

End Module
