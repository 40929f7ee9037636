Imports System.Configuration
Imports System.Net
Imports System.Reflection

''' <summary>Starts the Exchange stand-in at the configured address for the tests that talk to it.</summary>
Public Class ExchangeServerFixture
    Implements IDisposable

    Public Shared ReadOnly ServerURL As String = ConfigurationManager.AppSettings("ExchangeURL")
    Public Shared ReadOnly TransformsURL As String = IO.Path.GetFullPath(IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "../../../../src/exdavservice/"))
    ' Mono's System.Web puts its web.config reader in place of the application's configuration on
    ' first use (HttpUtility included), and that reader fails outside a web host: the tests keep
    ' the application's, which is read above.
    Public Shared ReadOnly ConfigSystem As FieldInfo = GetType(ConfigurationManager).GetField("configSystem", BindingFlags.Static Or BindingFlags.NonPublic)
    Public Shared ReadOnly AppConfigSystem As Object = ConfigSystem.GetValue(Nothing)
    Private ReadOnly server As New ExchangeServer.MailServer("mailboxes.xml")

    Public Sub New()
        server.Start(New Uri(ServerURL).Port)
        ' Mono's settings provider finds no configuration file under the test host, which has no
        ' entry assembly: ExDAV's transforms are taken from the repo's copy here, and ExMailer's
        ' default mailbox is the stand-in's.
        SetSetting("ExDAVServiceURL", TransformsURL)
        SetSetting("DefaultMailboxURL", ServerURL & "/exchange/defaultmailbox")
    End Sub

    Public Shared Sub SetSetting(ByVal name As String, ByVal value As String)
        Dim settings As Type = Type.GetType("Exchange2007.My.MySettings, Exchange2007")
        settings.GetProperty("Item").SetValue(settings.GetProperty("Default").GetValue(Nothing), value, {name})
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        server.Stop()
    End Sub

    Public Shared Function Mailbox(ByVal path As String) As String
        Return ServerURL & "/exchange/alice/" & path
    End Function

    Public Shared Function Alice() As NetworkCredential
        Return ExchangeHelper.CreateNetworkCredential("CAMPUS", "alice", "alice-pw")
    End Function

End Class

<CollectionDefinition("Exchange server")>
Public Class ExchangeServerCollection
    Implements ICollectionFixture(Of ExchangeServerFixture)
End Class
