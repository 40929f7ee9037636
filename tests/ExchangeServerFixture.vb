Imports System.Configuration
Imports System.Net

''' <summary>Starts the Exchange stand-in at the configured address for the tests that talk to it.</summary>
Public Class ExchangeServerFixture
    Implements IDisposable

    Public Shared ReadOnly ServerURL As String = ConfigurationManager.AppSettings("ExchangeURL")
    Private ReadOnly server As New ExchangeServer.MailServer("mailboxes.xml")

    Public Sub New()
        server.Start(New Uri(ServerURL).Port)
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
