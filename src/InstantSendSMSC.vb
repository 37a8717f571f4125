Imports System.Web
Imports System.Net
Imports System.Data.SqlClient
Imports System.Security.Cryptography.X509Certificates
Imports System.Net.Security

Public Class InstantSendSMSC

    ''' <summary>
    ''' Connection string read once from the SMS_CONN environment variable when an instance is
    ''' built; SaveSMSLog opens a fresh connection with it on every call, so a change to the
    ''' variable after construction is not seen.
    ''' </summary>
    Dim Conn As String = Environment.GetEnvironmentVariable("SMS_CONN")
    ''' <summary>
    ''' SaveSMSLog replaces these instance fields on every call and disposes them afterwards, so the
    ''' instance is not fit for concurrent logging from several threads.
    ''' </summary>
    Dim sqlCon As New SqlConnection
    Dim sqlCom As New SqlCommand
    Dim dt As New DataTable
    Dim dr As SqlDataReader

    ''' <summary>
    ''' Accepts a server certificate only when the TLS policy check reported no errors, for example
    ''' no name mismatch and no broken chain.
    ''' </summary>
    Public Shared Function ValidateRemoteCertificate(ByVal sender As Object, ByVal certificate As X509Certificate, ByVal chain As X509Chain, ByVal sslPolicyErrors As SslPolicyErrors) As Boolean
        Return sslPolicyErrors = SslPolicyErrors.None
    End Function

    ''' <summary>
    ''' Inserts one row through the sp_Insert_OTP_LOG stored procedure; SMSURLTempID_OTP calls it
    ''' after every send attempt, success or not. Any open or execute exception is swallowed, so
    ''' callers get no sign that the row was not written.
    ''' </summary>
    Public Function SaveSMSLog(MobileNo, TemplateID, OTP, OTPMsg, Mode, InsertedVia, Remarks)
        sqlCon = New SqlConnection(Conn)
        sqlCom = New SqlCommand("sp_Insert_OTP_LOG", sqlCon)
        sqlCom.CommandType = CommandType.StoredProcedure
        ' AddWithValue takes each parameter's SQL type from the runtime type of the passed Object,
        ' so the stored procedure gets whatever type the caller supplied.
        sqlCom.Parameters.AddWithValue("@MobileNo", MobileNo)
        sqlCom.Parameters.AddWithValue("@TemplateID", TemplateID)
        sqlCom.Parameters.AddWithValue("@OTP", OTP)
        sqlCom.Parameters.AddWithValue("@OTPMsg", OTPMsg)
        sqlCom.Parameters.AddWithValue("@Mode", Mode)
        sqlCom.Parameters.AddWithValue("@InsertedVia", InsertedVia)
        sqlCom.Parameters.AddWithValue("@Remarks", Remarks)
        Try
            sqlCon.Open()
            sqlCom.ExecuteNonQuery()
        Catch ex As Exception
        Finally
            ' The Finally block runs whether or not the insert threw, so the connection and
            ' command are released even after a failed open.
            sqlCon.Close()
            sqlCon.Dispose()
            sqlCom.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Sends one templated SMS with the given sender, then always logs the attempt, and returns 2
    ''' on success or 1 on failure. The status is kept as the string "2" or "1", and the Integer
    ''' return type converts it, so "2" comes back as 2.
    ''' </summary>
    Public Function SMSURLTempID_OTP(MobNo As Object, Msg As Object, TemplateID As Object, SenderID As Object, OTP As Object, OTPMsg As Object, Mode As Object, InsertedVia As Object) As Integer
        Dim baseurl, method, api_key As String
        Dim sendstatus As String
        Dim httpRequest As System.Net.HttpWebRequest = Nothing
        Dim httpResponse As System.Net.HttpWebResponse = Nothing
        Dim url As String = Nothing
        Try
            baseurl = "http://alerts.prioritysms.com"
            api_key = Environment.GetEnvironmentVariable("SMS_API_KEY")
            method = "sms"
            ' Every value is URL-encoded so that message text cannot break the query string. For
            ' example, "Hi & bye" becomes "Hi+%26+bye" and does not start a new parameter.
            url = baseurl & "/api/v4/?" & "api_key=" + HttpUtility.UrlEncode(api_key) & "&method=" + HttpUtility.UrlEncode("sms") & "&entity_id=" + HttpUtility.UrlEncode("<entity-id>") & "&template_id=" + HttpUtility.UrlEncode(TemplateID) & "&message=" + HttpUtility.UrlEncode(Msg) & "&to=" + HttpUtility.UrlEncode(MobNo) & "&sender=" + HttpUtility.UrlEncode(SenderID)
            httpRequest = DirectCast(HttpWebRequest.Create(url), HttpWebRequest)
            ' GetResponse throws a WebException for HTTP error statuses such as 404 or 500, so
            ' those cases reach the Catch and yield "1", not the Else branch.
            httpResponse = DirectCast(httpRequest.GetResponse(), HttpWebResponse)
            ' Success here is judged only by the status description text being exactly "OK"; the
            ' response body is never read.
            If httpResponse.StatusDescription = "OK" Then
                sendstatus = "2"
            Else
                sendstatus = "1"
            End If
        Catch Ex As Exception
            sendstatus = "1"
        Finally
            ' The Finally block closes the response whenever one was obtained, which returns the
            ' underlying connection for reuse even when the status check fails.
            httpRequest = Nothing
            If httpResponse IsNot Nothing Then httpResponse.Close()
            httpResponse = Nothing
        End Try
        ' Logging happens outside the Try, after the result is known; each log row's InsertedVia
        ' is prefixed, so "Web" is stored as "InstantSendSMSC-Web".
        If sendstatus = "2" Then
            SaveSMSLog(MobNo, TemplateID, OTP, OTPMsg, Mode, "InstantSendSMSC-" + InsertedVia, "Success")
        Else
            SaveSMSLog(MobNo, TemplateID, OTP, OTPMsg, Mode, "InstantSendSMSC-" + InsertedVia, "Fail")
        End If
        Return sendstatus
    End Function

    ''' <summary>
    ''' Same request and success rule as SMSURLTempID_OTP, but it writes no log row; the caller
    ''' chooses the sender ID.
    ''' </summary>
    Public Function SMSURLTempID_SenderID(MobNo As Object, Msg As Object, TemplateID As Object, SenderID As Object) As Integer
        Dim baseurl, method, api_key As String
        Dim sendstatus As String
        Dim httpRequest As System.Net.HttpWebRequest = Nothing
        Dim httpResponse As System.Net.HttpWebResponse = Nothing
        Dim url As String = Nothing
        Try
            baseurl = "http://alerts.prioritysms.com"
            api_key = Environment.GetEnvironmentVariable("SMS_API_KEY")
            method = "sms"
            url = baseurl & "/api/v4/?" & "api_key=" + HttpUtility.UrlEncode(api_key) & "&method=" + HttpUtility.UrlEncode("sms") & "&entity_id=" + HttpUtility.UrlEncode("<entity-id>") & "&template_id=" + HttpUtility.UrlEncode(TemplateID) & "&message=" + HttpUtility.UrlEncode(Msg) & "&to=" + HttpUtility.UrlEncode(MobNo) & "&sender=" + HttpUtility.UrlEncode(SenderID)
            httpRequest = DirectCast(HttpWebRequest.Create(url), HttpWebRequest)
            httpResponse = DirectCast(httpRequest.GetResponse(), HttpWebResponse)
            If httpResponse.StatusDescription = "OK" Then
                sendstatus = "2"
            Else
                sendstatus = "1"
            End If
        Catch Ex As Exception
            sendstatus = "1"
        Finally
            httpRequest = Nothing
            If httpResponse IsNot Nothing Then httpResponse.Close()
            httpResponse = Nothing
        End Try
        ' Returns 2 for an "OK" response, and 1 for any other description, an HTTP error or a
        ' failure while building the URL.
        Return sendstatus
    End Function

    ''' <summary>
    ''' Like SMSURLTempID_SenderID, but the sender ID is fixed in the URL rather than passed in.
    ''' </summary>
    Public Function SMSURLTempID(MobNo As Object, Msg As Object, TemplateID As Object) As Integer
        Dim baseurl, method, api_key As String
        Dim sendstatus As String
        Dim httpRequest As System.Net.HttpWebRequest = Nothing
        Dim httpResponse As System.Net.HttpWebResponse = Nothing
        Dim url As String = Nothing
        Try
            baseurl = "http://alerts.prioritysms.com"
            api_key = Environment.GetEnvironmentVariable("SMS_API_KEY")
            method = "sms"
            url = baseurl & "/api/v4/?" & "api_key=" + HttpUtility.UrlEncode(api_key) & "&method=" + HttpUtility.UrlEncode("sms") & "&entity_id=" + HttpUtility.UrlEncode("<entity-id>") & "&template_id=" + HttpUtility.UrlEncode(TemplateID) & "&message=" + HttpUtility.UrlEncode(Msg) & "&to=" + HttpUtility.UrlEncode(MobNo) & "&sender=" + HttpUtility.UrlEncode("SYNEVAN")
            httpRequest = DirectCast(HttpWebRequest.Create(url), HttpWebRequest)
            httpResponse = DirectCast(httpRequest.GetResponse(), HttpWebResponse)
            If httpResponse.StatusDescription = "OK" Then
                sendstatus = "2"
            Else
                sendstatus = "1"
            End If
        Catch Ex As Exception
            sendstatus = "1"
        Finally
            httpRequest = Nothing
            If httpResponse IsNot Nothing Then httpResponse.Close()
            httpResponse = Nothing
        End Try
        Return sendstatus
    End Function

    ''' <summary>
    ''' Sends through a different host using the SMS_PROMO_API_KEY key and a fixed sender. Unlike
    ''' the other senders, it decides success from the response body, not from the status
    ''' description.
    ''' </summary>
    Public Function SMSURLTempIDC_Promo(MobNo As Object, Msg As Object, TemplateID As Object) As Integer
        Dim baseurl, method, api_key As String
        Dim sendstatus As String
        Dim httpRequest As System.Net.HttpWebRequest = Nothing
        Dim httpResponse As System.Net.HttpWebResponse = Nothing
        Dim url As String = Nothing
        Try
            baseurl = "http://promo.chandnas.com"
            api_key = Environment.GetEnvironmentVariable("SMS_PROMO_API_KEY")
            method = "sms"
            url = baseurl & "/api/v4/?" & "api_key=" + HttpUtility.UrlEncode(api_key) & "&method=" + HttpUtility.UrlEncode("sms") & "&entity_id=" + HttpUtility.UrlEncode("<entity-id>") & "&template_id=" + HttpUtility.UrlEncode(TemplateID) & "&message=" + HttpUtility.UrlEncode(Msg) & "&to=" + HttpUtility.UrlEncode(MobNo) & "&sender=" + HttpUtility.UrlEncode("301992")
            httpRequest = DirectCast(HttpWebRequest.Create(url), HttpWebRequest)
            httpResponse = DirectCast(httpRequest.GetResponse(), HttpWebResponse)
            Try
                ' The inner Try keeps any failure to show this message box from reaching the outer
                ' Catch, so it cannot change the send result.
                MsgBox("Respnse:" & httpResponse.StatusDescription)
            Catch ex As Exception
            End Try
            ' Reads the whole response body and counts the send as a success only if the text
            ' contains "AWAITED-DLR". The StreamReader is not closed here; closing httpResponse in
            ' Finally releases the stream.
            If New IO.StreamReader(httpResponse.GetResponseStream()).ReadToEnd().Contains("AWAITED-DLR") Then
                sendstatus = "2"
            Else
                sendstatus = "1"
            End If
        Catch Ex As Exception
            sendstatus = "1"
        Finally
            httpRequest = Nothing
            If httpResponse IsNot Nothing Then httpResponse.Close()
            httpResponse = Nothing
        End Try
        Return sendstatus
    End Function

    ''' <summary>
    ''' Same flow and "OK" status rule as SMSURLTempID, differing only in the fixed sender value
    ''' placed in the URL.
    ''' </summary>
    Public Function SMSURLTempIDC_VALDERIX(MobNo As Object, Msg As Object, TemplateID As Object) As Integer
        Dim baseurl, method, api_key As String
        Dim sendstatus As String
        Dim httpRequest As System.Net.HttpWebRequest = Nothing
        Dim httpResponse As System.Net.HttpWebResponse = Nothing
        Dim url As String = Nothing
        Try
            baseurl = "http://alerts.prioritysms.com"
            api_key = Environment.GetEnvironmentVariable("SMS_API_KEY")
            method = "sms"
            url = baseurl & "/api/v4/?" & "api_key=" + HttpUtility.UrlEncode(api_key) & "&method=" + HttpUtility.UrlEncode("sms") & "&entity_id=" + HttpUtility.UrlEncode("<entity-id>") & "&template_id=" + HttpUtility.UrlEncode(TemplateID) & "&message=" + HttpUtility.UrlEncode(Msg) & "&to=" + HttpUtility.UrlEncode(MobNo) & "&sender=" + HttpUtility.UrlEncode("VALDERIX")
            httpRequest = DirectCast(HttpWebRequest.Create(url), HttpWebRequest)
            httpResponse = DirectCast(httpRequest.GetResponse(), HttpWebResponse)
            If httpResponse.StatusDescription = "OK" Then
                sendstatus = "2"
            Else
                sendstatus = "1"
            End If
        Catch Ex As Exception
            sendstatus = "1"
        Finally
            httpRequest = Nothing
            If httpResponse IsNot Nothing Then httpResponse.Close()
            httpResponse = Nothing
        End Try
        Return sendstatus
    End Function

    ''' <summary>
    ''' Builds the same URL as SMSURLTempID, including the same fixed sender, and applies the same
    ''' "OK" rule, so the two give identical results for identical input.
    ''' </summary>
    Public Function SMSURLTempIDC_SYNEVAN(MobNo As Object, Msg As Object, TemplateID As Object) As Integer
        Dim baseurl, method, api_key As String
        Dim sendstatus As String
        Dim httpRequest As System.Net.HttpWebRequest = Nothing
        Dim httpResponse As System.Net.HttpWebResponse = Nothing
        Dim url As String = Nothing
        Try
            baseurl = "http://alerts.prioritysms.com"
            api_key = Environment.GetEnvironmentVariable("SMS_API_KEY")
            method = "sms"
            url = baseurl & "/api/v4/?" & "api_key=" + HttpUtility.UrlEncode(api_key) & "&method=" + HttpUtility.UrlEncode("sms") & "&entity_id=" + HttpUtility.UrlEncode("<entity-id>") & "&template_id=" + HttpUtility.UrlEncode(TemplateID) & "&message=" + HttpUtility.UrlEncode(Msg) & "&to=" + HttpUtility.UrlEncode(MobNo) & "&sender=" + HttpUtility.UrlEncode("SYNEVAN")
            httpRequest = DirectCast(HttpWebRequest.Create(url), HttpWebRequest)
            httpResponse = DirectCast(httpRequest.GetResponse(), HttpWebResponse)
            If httpResponse.StatusDescription = "OK" Then
                sendstatus = "2"
            Else
                sendstatus = "1"
            End If
        Catch Ex As Exception
            sendstatus = "1"
        Finally
            httpRequest = Nothing
            If httpResponse IsNot Nothing Then httpResponse.Close()
            httpResponse = Nothing
        End Try
        ' As in the other senders, the "2" or "1" string becomes the Integer 2 or 1 on return.
        Return sendstatus
    End Function

End Class
