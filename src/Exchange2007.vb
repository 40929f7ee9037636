Imports System.Configuration
Imports System.Net
Imports System.Web
Imports System.Xml
Imports Exchange2007.ExDAV

''' <summary>
''' The plug-in's core: reads the signed-in user from the portal's session, signs in to the
''' Exchange server's OWA and reads the user's new mails through ExDAV.
''' </summary>
''' <remarks>
''' Methods:
''' <list type="bullet">
''' <item><see cref="Init">Init</see></item>
''' <item><see cref="GetNewMails">GetNewMails</see></item>
''' <item><see cref="GetExchangeContents">GetExchangeContents</see></item>
''' </list>
''' </remarks>
Public Class Exchange2007

    Public DocumentUserId As String
    Public DocumentAccountId As String
    Public DocumentUserKey As String

    Private exchangeURL As String
    Private exchangeDomain As String
    Private exchangeUserName As String
    Private exchangePassword As String
    ' the "sessionid=...; cadata=..." string of the OWA sign-in
    Private owaCookies As String

    ''' <summary>
    ''' Reads the user's session and the server address, then signs in to OWA.
    ''' </summary>
    Public Sub Init()
        Dim context As HttpContext = HttpContext.Current
        If context Is Nothing OrElse context.Session Is Nothing OrElse context.Session("DocumentUserId") Is Nothing Then
            Throw New ApplicationException(Messages.ErrorReadingDocSessions)
        End If
        DocumentUserId = CStr(context.Session("DocumentUserId"))
        DocumentAccountId = CStr(context.Session("DocumentAccountId"))
        DocumentUserKey = CStr(context.Session("DocumentUserKey"))
        exchangeDomain = CStr(context.Session("ExchangeDomain"))
        exchangeUserName = CStr(context.Session("ExchangeUserName"))
        exchangePassword = CStr(context.Session("ExchangePassword"))

        '   the office configuration holds the server address
        exchangeURL = ConfigurationManager.AppSettings("ExchangeURL")
        If String.IsNullOrEmpty(exchangeURL) Then
            Throw New ApplicationException(Messages.ExchangeURLNotSet)
        End If
        Dim serverUri As Uri = Nothing
        If Not Uri.TryCreate(exchangeURL, UriKind.Absolute, serverUri) OrElse _
            (serverUri.Scheme <> Uri.UriSchemeHttp And serverUri.Scheme <> Uri.UriSchemeHttps) Then
            Throw New ApplicationException(Messages.ExchangeURLInvalid)
        End If
        exchangeURL = exchangeURL.TrimEnd("/"c)
        If String.IsNullOrEmpty(exchangeUserName) Or String.IsNullOrEmpty(exchangePassword) Then
            Throw New ApplicationException(Messages.InvalidExchangeInformation)
        End If

        ServicePointManager.CertificatePolicy = New SSLCertPolicy
        owaCookies = ExchangeHelper.AuthenticateSecureOWA(exchangeURL, exchangeDomain, exchangeUserName, exchangePassword)
        '   a refused sign-in sets no cadata cookie
        If owaCookies.EndsWith("cadata=") Then
            Throw New ApplicationException(Messages.ErrorDuringOWAAuth)
        End If
    End Sub

    ''' <summary>
    ''' Searches the user's inbox for the unread mails, newest first.
    ''' </summary>
    Public Function GetNewMails() As OutLookWebAccessEntityList
        Dim mails As New OutLookWebAccessEntityList
        Dim doc As XmlDocument
        Try
            Dim searcher As New ExSearcher(FolderURL("inbox"), owaCookies)
            searcher.ExProps.Add("urn:schemas:httpmail:", "subject")
            searcher.ExProps.Add("urn:schemas:httpmail:", "fromname")
            searcher.ExProps.Add("urn:schemas:httpmail:", "datereceived")
            doc = searcher.Search("WHERE ""DAV:isfolder"" = false AND ""DAV:ishidden"" = false AND ""urn:schemas:httpmail:read"" = false ORDER BY ""urn:schemas:httpmail:datereceived"" DESC").GetXMLDOM()
        Catch ex As Exception
            Throw New ApplicationException(Messages.ErrorAccessingExchange, ex)
        End Try

        Dim ns As New XmlNamespaceManager(doc.NameTable)
        ns.AddNamespace("a", "DAV:")
        ns.AddNamespace("m", "urn:schemas:httpmail:")
        For Each response As XmlNode In doc.SelectNodes("/a:multistatus/a:response", ns)
            Dim prop As XmlNode = response.SelectSingleNode("a:propstat[a:status='HTTP/1.1 200 OK']/a:prop", ns)
            Dim mail As New OutLookWebAccessEntity
            mail.Slno = mails.Count + 1
            mail.NewMailSubject = prop.SelectSingleNode("m:subject", ns).InnerText
            mail.NewMailFrom = prop.SelectSingleNode("m:fromname", ns).InnerText
            mail.NewMailDateReceived = XmlConvert.ToDateTime(prop.SelectSingleNode("m:datereceived", ns).InnerText, XmlDateTimeSerializationMode.Local)
            mails.Add(mail)
        Next
        Return mails
    End Function

    ''' <summary>
    ''' A page that signs the browser in to OWA and lands on the user's inbox or calendar.
    ''' </summary>
    Public Function GetExchangeContents(ByVal type As ExchangeType) As String
        Dim userName As String = exchangeUserName
        If Not String.IsNullOrEmpty(exchangeDomain) Then userName = exchangeDomain & "\" & exchangeUserName
        Dim folder As String = "inbox"
        If type = ExchangeType.Calendar Then folder = "calendar"

        Return "<html><body onload=""document.forms[0].submit();"">" & _
            "<form method=""post"" action=""" & HttpUtility.HtmlAttributeEncode(exchangeURL & "/owa/auth/owaauth.dll") & """>" & _
            HiddenField("destination", FolderURL(folder)) & _
            HiddenField("username", userName) & _
            HiddenField("password", exchangePassword) & _
            HiddenField("SubmitCreds", "Log On") & _
            HiddenField("forcedownlevel", "0") & _
            HiddenField("trusted", "0") & _
            "</form></body></html>"
    End Function

    Private Function FolderURL(ByVal folder As String) As String
        Return exchangeURL & "/exchange/" & exchangeUserName & "/" & folder & "/"
    End Function

    Private Shared Function HiddenField(ByVal name As String, ByVal value As String) As String
        Return "<input type=""hidden"" name=""" & name & """ value=""" & HttpUtility.HtmlAttributeEncode(value) & """>"
    End Function

End Class
