Imports System.Configuration
Imports System.IO
Imports System.Reflection
Imports System.Web
Imports System.Web.SessionState
Imports System.Web.UI

<Collection("Exchange server")>
Public Class Exchange2007Tests

    ''' <summary>The portal's session of a signed-in user, as its sign-in leaves it.</summary>
    Private Shared Sub SignIn(ByVal userName As String, ByVal password As String)
        Dim context As New HttpContext(New HttpRequest("", "http://127.0.0.1/Messages2007.aspx", ""), New HttpResponse(New StringWriter()))
        ExchangeServerFixture.ConfigSystem.SetValue(Nothing, ExchangeServerFixture.AppConfigSystem)
        SessionStateUtility.AddHttpSessionStateToContext(context, New HttpSessionStateContainer("test", New SessionStateItemCollection(), _
            New HttpStaticObjectsCollection(), 20, True, HttpCookieMode.UseCookies, SessionStateMode.InProc, False))
        context.Session("DocumentUserId") = "u1"
        context.Session("DocumentAccountId") = "a1"
        context.Session("DocumentUserKey") = "k1"
        context.Session("ExchangeDomain") = "CAMPUS"
        context.Session("ExchangeUserName") = userName
        context.Session("ExchangePassword") = password
        HttpContext.Current = context
    End Sub

    ''' <summary>Sets the office configuration's ExchangeURL for one call, then puts it back.</summary>
    Private Shared Function InitWithURL(ByVal url As String) As String
        SetExchangeURL(url)
        Try
            Return Assert.Throws(Of ApplicationException)(Sub() Call New Exchange2007().Init()).Message
        Finally
            SetExchangeURL(ExchangeServerFixture.ServerURL)
        End Try
    End Function

    ' Mono hands out a new copy of appSettings on each read, built from the configuration it holds.
    Private Shared Sub SetExchangeURL(ByVal url As String)
        Dim system As Object = ExchangeServerFixture.AppConfigSystem
        Dim config As Configuration = CType(system.GetType().GetField("cfg", BindingFlags.Instance Or BindingFlags.NonPublic).GetValue(system), Configuration)
        config.AppSettings.Settings("ExchangeURL").Value = url
    End Sub

    <Fact>
    Public Sub GetNewMailsListsTheUnreadMailsNewestFirst()
        SignIn("alice", "alice-pw")
        Dim exchange As New Exchange2007()
        exchange.Init()
        Dim mails As OutLookWebAccessEntityList = exchange.GetNewMails()

        Assert.Equal(3, mails.Count)
        Assert.Equal({"Lunch on Friday?", "Budget 2027", "Portal release notes"}, {mails(0).NewMailSubject, mails(1).NewMailSubject, mails(2).NewMailSubject})
        Assert.Equal({1, 2, 3}, {mails(0).Slno, mails(1).Slno, mails(2).Slno})
        Assert.Equal("Carol Cole", mails(0).NewMailFrom)
        Assert.Equal(New Date(2026, 12, 14, 12, 5, 0, DateTimeKind.Utc).ToLocalTime(), mails(0).NewMailDateReceived)
        Assert.Equal("u1", exchange.DocumentUserId)
    End Sub

    <Fact>
    Public Sub InitRaisesTheMessageOfEachFailure()
        HttpContext.Current = Nothing
        Assert.Equal(Messages.ErrorReadingDocSessions, Assert.Throws(Of ApplicationException)(Sub() Call New Exchange2007().Init()).Message)

        SignIn("alice", "alice-pw")
        Assert.Equal(Messages.ExchangeURLNotSet, InitWithURL(""))
        Assert.Equal(Messages.ExchangeURLInvalid, InitWithURL("127.0.0.1 exchange"))
        Assert.Equal(Messages.ExchangeURLInvalid, InitWithURL("ftp://127.0.0.1/"))

        SignIn("", "alice-pw")
        Assert.Equal(Messages.InvalidExchangeInformation, Assert.Throws(Of ApplicationException)(Sub() Call New Exchange2007().Init()).Message)

        SignIn("alice", "wrong")
        Assert.Equal(Messages.ErrorDuringOWAAuth, Assert.Throws(Of ApplicationException)(Sub() Call New Exchange2007().Init()).Message)
    End Sub

    <Fact>
    Public Sub GetNewMailsRaisesErrorAccessingExchangeWhenTheServerFails()
        SignIn("alice", "alice-pw")
        Dim exchange As New Exchange2007()
        exchange.Init()
        Dim url As FieldInfo = GetType(Exchange2007).GetField("exchangeURL", BindingFlags.NonPublic Or BindingFlags.Instance)
        url.SetValue(exchange, "http://127.0.0.1:1")

        Dim ex As ApplicationException = Assert.Throws(Of ApplicationException)(Function() exchange.GetNewMails())
        Assert.Equal(Messages.ErrorAccessingExchange, ex.Message)
        Assert.IsType(Of ExDAVException)(ex.InnerException)
    End Sub

    <Fact>
    Public Sub NewMailBoxShowsTheFailureAsText()
        ' Mono's Page constructor reads the site's configuration, which only a web host has: the page
        ' is made without it, with the response that a request would give it.
        Dim output As New StringWriter()
        Dim page As Object = Runtime.Serialization.FormatterServices.GetUninitializedObject(GetType(Messages2007))
        GetType(Page).GetField("_response", BindingFlags.NonPublic Or BindingFlags.Instance).SetValue(page, New HttpResponse(output))
        GetType(Messages2007).GetMethod("DisplayError", BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(page, {"The string '14/12/2026' is not a <valid> date."})
        Assert.Equal("<script>var errorMessage = 'The string &#39;14/12/2026&#39; is not a &lt;valid&gt; date.';</script>", output.ToString())
    End Sub

    <Theory>
    <InlineData(ExchangeType.Inbox, "inbox")>
    <InlineData(ExchangeType.Calendar, "calendar")>
    Public Sub GetExchangeContentsSignsTheBrowserInToTheFolder(ByVal type As ExchangeType, ByVal folder As String)
        SignIn("alice", "alice-pw")
        Dim exchange As New Exchange2007()
        exchange.Init()
        Dim page As String = exchange.GetExchangeContents(type)

        Assert.Contains("action=""" & ExchangeServerFixture.ServerURL & "/owa/auth/owaauth.dll""", page)
        Assert.Contains("name=""destination"" value=""" & ExchangeServerFixture.Mailbox(folder & "/") & """", page)
        Assert.Contains("name=""username"" value=""CAMPUS\alice""", page)
        Assert.Contains("onload=""document.forms[0].submit();""", page)
    End Sub

End Class
