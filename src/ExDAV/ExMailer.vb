Imports System.IO
Imports System.Net
Imports System.Text

Namespace ExDAV
    ''' <summary>
    ''' Sends mail through an Exchange WebDAV mailbox. GetSubmissionURL asks the mailbox for its
    ''' submission address, BuildSMTPRequest turns recipients, subject and body into message text,
    ''' and SendRequest PUTs that text to the address. Every SendMessage overload runs these three
    ''' steps in that order and returns the HTTP status of the PUT.
    ''' </summary>
    Public Class ExMailer

        ''' <summary>
        ''' Only the six-argument BuildSMTPRequest reads this. UseToField gives the header-style
        ''' message, and the other two values give the envelope-style command text.
        ''' </summary>
        Public Enum RecipientType
            UseToField
            UseCCField
            UseBCCField
        End Enum

#Region "Send Message Overloads"

        ''' <summary>
        ''' The only overload with error handling. It uses the configured mailbox URL and the
        ''' built-in account, and turns any exception, including a failed submission URL lookup,
        ''' into InternalServerError instead of throwing.
        ''' </summary>
        Public Shared Function SendMessage(ByVal sTo As String(), _
            ByVal sSubject As String, ByVal sBody As String) As HttpStatusCode

            Dim hsc As HttpStatusCode
            Try
                Dim sSubmissionUrl As String = ExMailer.GetSubmissionURL(My.Settings.DefaultMailboxURL, "defaultusername", "defaultpassword", "defaultdomain")
                Dim sMessage As String = ExMailer.BuildSMTPRequest(sTo, "defaultemail@default.exchange.domain", sSubject, sBody, "text/plain")
                Dim hwr As HttpWebResponse = ExMailer.SendRequest(sSubmissionUrl, sMessage, "defaultusername", "defaultpassword", "defaultdomain")
                hsc = hwr.StatusCode
            Catch ex As Exception
                hsc = HttpStatusCode.InternalServerError
            End Try
            Return hsc

        End Function


        ''' <summary>
        ''' Same as the first overload but with a caller-chosen content type and no Try, so lookup
        ''' or network exceptions reach the caller.
        ''' </summary>
        Public Shared Function SendMessage(ByVal sTo As String(), _
            ByVal sSubject As String, ByVal sBody As String, _
            ByVal sContentType As String) As HttpStatusCode

            Dim sSubmissionUrl As String = ExMailer.GetSubmissionURL(My.Settings.DefaultMailboxURL, "defaultusername", "defaultpassword", "defaultdomain")
            Dim sMessage As String = ExMailer.BuildSMTPRequest(sTo, "defaultemail@default.exchange.domain", sSubject, sBody, sContentType)
            Dim hwr As HttpWebResponse = ExMailer.SendRequest(sSubmissionUrl, sMessage, "defaultusername", "defaultpassword", "defaultdomain")
            Return hwr.StatusCode

        End Function


        Public Shared Function SendMessage(ByVal sServerName As String, _
            ByVal sUserName As String, ByVal sDomain As String, _
            ByVal sPassword As String, ByVal sTo As String(), _
            ByVal sFrom As String, ByVal sSubject As String, _
            ByVal sBody As String) As HttpStatusCode

            Dim sSubmissionUrl As String = ExMailer.GetSubmissionURL("http://" + sServerName + "/exchange/" + sUserName, sUserName, sPassword, sDomain)
            Dim sMessage As String = ExMailer.BuildSMTPRequest(sTo, sFrom, sSubject, sBody, "text/plain")
            Dim hwr As HttpWebResponse = ExMailer.SendRequest(sSubmissionUrl, sMessage, sUserName, sPassword, sDomain)
            Return hwr.StatusCode

        End Function


        Public Shared Function SendMessage(ByVal sServerName As String, _
            ByVal sUserName As String, ByVal sDomain As String, _
            ByVal sPassword As String, ByVal sTo As String(), _
            ByVal sFrom As String, ByVal sSubject As String, _
            ByVal sBody As String, ByVal sContentType As String) As HttpStatusCode

            Dim sSubmissionUrl As String = ExMailer.GetSubmissionURL("http://" + sServerName + "/exchange/" + sUserName, sUserName, sPassword, sDomain)
            Dim sMessage As String = ExMailer.BuildSMTPRequest(sTo, sFrom, sSubject, sBody, sContentType)
            Dim hwr As HttpWebResponse = ExMailer.SendRequest(sSubmissionUrl, sMessage, sUserName, sPassword, sDomain)
            Return hwr.StatusCode

        End Function


        Public Shared Function SendMessage(ByVal sServerName As String, _
            ByVal sAlias As String, ByVal sUserName As String, _
            ByVal sPassword As String, ByVal sDomain As String, _
            ByVal sTo As String(), ByVal sFrom As String, _
            ByVal sSubject As String, ByVal sBody As String) As HttpStatusCode

            Dim sSubmissionUrl As String = ExMailer.GetSubmissionURL("http://" + sServerName + "/exchange/" + sAlias, sUserName, sPassword, sDomain)
            Dim sMessage As String = ExMailer.BuildSMTPRequest(sTo, sFrom, sSubject, sBody, "text/plain")
            Dim hwr As HttpWebResponse = ExMailer.SendRequest(sSubmissionUrl, sMessage, sUserName, sPassword, sDomain)
            Return hwr.StatusCode

        End Function


        ''' <summary>
        ''' Most general form, with alias, credentials and content type all supplied by the caller.
        ''' </summary>
        Public Shared Function SendMessage(ByVal sServerName As String, _
            ByVal sAlias As String, ByVal sUserName As String, _
            ByVal sPassword As String, ByVal sDomain As String, _
            ByVal sTo As String(), ByVal sFrom As String, _
            ByVal sSubject As String, ByVal sBody As String, _
            ByVal sContentType As String) As HttpStatusCode

            Dim sSubmissionUrl As String = ExMailer.GetSubmissionURL("http://" + sServerName + "/exchange/" + sAlias, sUserName, sPassword, sDomain)
            Dim sMessage As String = ExMailer.BuildSMTPRequest(sTo, sFrom, sSubject, sBody, sContentType)
            Dim hwr As HttpWebResponse = ExMailer.SendRequest(sSubmissionUrl, sMessage, sUserName, sPassword, sDomain)
            Return hwr.StatusCode

        End Function

#End Region

#Region "Build Request Overloads"

        ''' <summary>
        ''' Produces header lines, then a blank line, then the body, all separated by CRLF. For
        ''' recipients a@x and b@x the text begins From, To: a@x, To: b@x, followed by Subject, a
        ''' UTC Date in RFC 1123 form, X-Mailer, MIME-Version and Content-Type. An empty recipient
        ''' array gives no To lines.
        ''' </summary>
        Private Shared Function BuildSMTPRequest(ByVal sTo As String(), ByVal sFrom As String, ByVal sSubject As String, ByVal sBody As String, ByVal sContentType As String) As String

            Dim sMessage As String
            Dim strTo As String = "From: " + sFrom + vbCrLf
            For Each sMessage In sTo
                strTo += "To: " + sMessage + vbCrLf
            Next
            ' sMessage was the loop variable above and is reused here to hold the whole message.
            sMessage = strTo + _
                "Subject: " + sSubject + vbCrLf + _
                "Date: " + DateTime.UtcNow.ToString("r") + vbCrLf + _
                "X-Mailer: ExDAV Mailer" + vbCrLf + _
                "MIME-Version: 1.0" + vbCrLf + _
                "Content-Type: " + sContentType + ";" + vbCrLf + vbCrLf + _
                sBody
            Return sMessage

        End Function

        ''' <summary>
        ''' Any type other than UseToField gives SMTP envelope text: a MAIL FROM line, one RCPT TO
        ''' line per recipient and a closing data line, with no headers, subject or body.
        ''' </summary>
        Private Shared Function BuildSMTPRequest(ByVal sTo As String(), ByVal sFrom As String, ByVal sSubject As String, ByVal sBody As String, ByVal sContentType As String, ByVal rt As RecipientType) As String
            If rt = RecipientType.UseToField Then
                Return BuildSMTPRequest(sTo, sFrom, sSubject, sBody, sContentType)
            End If

            Dim sRecipient As String
            Dim strMailCommand As String = "MAIL FROM: <" + sFrom + ">" + vbCrLf
            For Each sRecipient In sTo
                strMailCommand += "RCPT TO: <" + sRecipient + ">" + vbCrLf
            Next
            Return strMailCommand + "data" + vbCrLf
        End Function

#End Region

#Region "Common Methods"

        ''' <summary>
        ''' Uploads the message as UTF-8 with a PUT of type message/rfc822 and returns the response
        ''' whatever its status. Only failures that carry no HTTP response are rethrown.
        ''' </summary>
        Private Shared Function SendRequest(ByVal sURL As String, ByVal sContent As String, ByVal sUsername As String, ByVal sPassword As String, _
        ByVal sDomain As String) As HttpWebResponse

            Dim hwr As HttpWebResponse
            Dim wr As WebRequest = CType(HttpWebRequest.Create(sURL), HttpWebRequest)
            Dim byContent As Byte() = Text.Encoding.UTF8.GetBytes(sContent)

            ' Pre-authentication lets later requests to the same URI send the credentials without
            ' first waiting for a challenge.
            wr.PreAuthenticate = True
            wr.Credentials = New NetworkCredential(sUsername, sPassword, sDomain)

            wr.ContentType = "message/rfc822"
            wr.Method = "PUT"

            Try
                Dim stOut As Stream = wr.GetRequestStream()
                Try
                    stOut.Write(byContent, 0, byContent.Length)
                Finally
                    ' The stream must be closed before GetResponse so the whole body has been
                    ' sent. The Finally closes it even if Write fails.
                    stOut.Close()
                End Try

                ' This call might fail if the object is not in a valid
                ' state: it returns HTTP 500 error.
                hwr = CType(wr.GetResponse(), HttpWebResponse)
                ' Closing the response stream releases the connection. Callers only read
                ' StatusCode from the returned object.
                hwr.GetResponseStream().Close()

                Return hwr

            Catch wex As WebException
                ' An HTTP error status arrives as a WebException that holds the response, so the
                ' status is returned rather than thrown. Throw keeps the original exception when
                ' there is no response, as on a connection failure.
                hwr = CType(wex.Response, HttpWebResponse)
                If hwr Is Nothing Then Throw
                hwr.GetResponseStream().Close()
                Return hwr

            End Try

        End Function

        ''' <summary>
        ''' Searches only the mailbox root, using the given credentials, for the sendmsg property in
        ''' the httpmail namespace. Its value becomes the PUT target in SendRequest.
        ''' </summary>
        Private Shared Function GetSubmissionURL(ByVal sMailbox As String, ByVal sUsername As String, ByVal sPassword As String, ByVal sDomain As String) As String

            Dim s As New ExSearcher(sMailbox)
            s.Credential = New NetworkCredential(sUsername, sPassword, sDomain)
            s.ExProps.Add("urn:schemas:httpmail:", "sendmsg") '' outbox
            s.Depth = ExRequest.ExRequestDepths.RootOnly

            Dim res As ExResponse = s.Find(True)

            Return res.GetNamedProp("urn:schemas:httpmail:", "sendmsg").Value

        End Function

#End Region

    End Class

End Namespace
