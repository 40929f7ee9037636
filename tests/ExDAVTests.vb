Imports System.Net
Imports System.Xml
Imports Exchange2007.Tests.ExchangeServerFixture

<Collection("Exchange server")>
Public Class ExDAVTests

    Private Shared Function Searcher(ByVal path As String) As ExSearcher
        Dim s As New ExSearcher(Mailbox(path))
        s.Credential = Alice()
        Return s
    End Function

    Private Shared Function Modifier(ByVal path As String) As ExModifier
        Dim m As New ExModifier(Mailbox(path))
        m.Credential = Alice()
        Return m
    End Function

    ''' <summary>The value the server holds for a property of a resource, Nothing where it has none.</summary>
    Private Shared Function ServerValue(ByVal path As String, ByVal urn As String, ByVal localName As String) As String
        Dim s As ExSearcher = Searcher(path)
        s.Depth = ExRequest.ExRequestDepths.RootOnly
        s.ExProps.Add(urn, localName)
        Dim prop As ExProperty = s.Find(True).GetNamedProp(urn, localName)
        Return If(prop Is Nothing, Nothing, prop.Value)
    End Function

    Private Shared Function StatusOf(ByVal action As Action) As String
        Return Assert.Throws(Of ExDAVException)(action).ResponseError.StatCode
    End Function

    Private Shared Function Subjects(ByVal response As ExResponse) As List(Of String)
        Dim ns As New XmlNamespaceManager(New NameTable)
        ns.AddNamespace("m", "urn:schemas:httpmail:")
        Return response.GetXMLDOM().SelectNodes("//m:subject", ns).Cast(Of XmlNode)().Select(Function(n) n.InnerText).ToList()
    End Function

    <Fact>
    Public Sub AuthenticateSecureOWAGivesTheCookieThatTheServerAccepts()
        Dim cookie As String = ExchangeHelper.AuthenticateSecureOWA(ServerURL & "/owa", "CAMPUS", "alice", "alice-pw")
        Assert.Matches("^sessionid=[0-9a-f]+; cadata=[0-9a-f]+$", cookie)
        Dim s As New ExSearcher(Mailbox("inbox"), cookie)
        s.ExProps.Add("urn:schemas:httpmail:", "subject")
        Assert.True(s.Search("WHERE ""urn:schemas:httpmail:read"" = true").IsOK())

        Dim refused As String = ExchangeHelper.AuthenticateSecureOWA(ServerURL, "", "alice", "wrong")
        Dim s2 As New ExSearcher(Mailbox("inbox"), refused)
        s2.ExProps.Add("urn:schemas:httpmail:", "subject")
        Assert.Throws(Of ExDAVException)(Function() s2.Search("WHERE ""urn:schemas:httpmail:read"" = true"))

        Assert.Equal("Invalid exchange server address set in the Office configuration.", _
            Assert.Throws(Of ApplicationException)(Function() ExchangeHelper.AuthenticateSecureOWA("no server", "", "alice", "alice-pw")).Message)
        Assert.Equal("Error occurred while trying exchange authentication.", _
            Assert.Throws(Of ApplicationException)(Function() ExchangeHelper.AuthenticateSecureOWA("http://127.0.0.1:1", "", "alice", "alice-pw")).Message)
    End Sub

    <Fact>
    Public Sub SearchShallowAndDeep()
        Dim shallow As ExSearcher = Searcher("")
        shallow.ExProps.Add("urn:schemas:httpmail:", "subject")
        Assert.Empty(Subjects(shallow.Search("WHERE ""urn:schemas:httpmail:subject"" = 'Budget review'", True)))

        Dim deep As ExSearcher = Searcher("")
        deep.Depth = ExRequest.ExRequestDepths.AllChildrenWithRoot
        deep.ExProps.Add("urn:schemas:httpmail:", "subject")
        Assert.Equal({"Budget review"}, Subjects(deep.Search("WHERE ""urn:schemas:httpmail:subject"" = 'Budget review'", True)))

        Dim inbox As ExSearcher = Searcher("inbox")
        inbox.ExProps.Add("urn:schemas:httpmail:", "subject")
        Assert.Equal({"Minutes of the board"}, Subjects(inbox.Search("WHERE ""urn:schemas:httpmail:read"" = true", True)))
        Assert.Equal({"Minutes of the board", "Portal release notes"}, Subjects(inbox.Search( _
            "WHERE ""urn:schemas:httpmail:datereceived"" < '2026-12-14' ORDER BY ""urn:schemas:httpmail:subject""", True)))
        Assert.Equal({"Crème brûlée & café"}, Subjects(deep.Search("WHERE ""urn:schemas:httpmail:subject"" = 'Crème brûlée & café'", True)))
        Assert.Contains("WHERE", Assert.Throws(Of ExDAVException)(Function() inbox.Search("ORDER BY ""DAV:id""", True)).Message)
    End Sub

    <Fact>
    Public Sub FindReadsBackTheResourceAndItsChildren()
        Dim s As ExSearcher = Searcher("calendar")
        s.ExProps.Add("DAV:", "displayname")
        s.ExProps.Add("urn:schemas:calendar:", "dtstart")
        Dim response As ExResponse = s.Find(True)

        Assert.True(response.IsOK())
        Assert.Equal("multistatus", response.GetXMLDOM().DocumentElement.LocalName)
        Dim calendar As ExObject = response.GetExObject()
        Assert.Equal(Mailbox("calendar/"), calendar.hRef)
        Assert.True(calendar.IsFolder)
        Assert.Equal("urn:content-classes:mailfolder", calendar.ContentClass)
        Assert.Equal("calendar", response.GetNamedProp("DAV:", "displayname").Value)
        Assert.Equal(2, calendar.Children.Count)
        Dim party As ExObject = calendar.Children(0)
        Assert.False(party.IsFolder)
        Assert.Equal("2026-12-18T17:00:00Z", party.ExProps("urn:schemas:calendar:", "dtstart").Value)
        Assert.Equal("Bob's notes", ServerValue("Bob's notes", "DAV:", "displayname"))

        SetSetting("ExDAVServiceURL", TransformsURL & "missing/")
        Try
            Assert.Throws(Of ExDAVException)(Function() s.Find(True).GetNamedProp("DAV:", "displayname"))
        Finally
            SetSetting("ExDAVServiceURL", TransformsURL)
        End Try
    End Sub

    <Fact>
    Public Sub GetDataSetGivesARowPerItem()
        Dim s As ExSearcher = Searcher("inbox")
        s.ExProps.Add("urn:schemas:httpmail:", "subject")
        s.ExProps.Add("urn:schemas:httpmail:", "fromname")
        Dim response As ExResponse = s.Search("WHERE ""urn:schemas:httpmail:fromname"" = 'Bob Baker' ORDER BY ""urn:schemas:httpmail:subject""", True)

        Dim mails As DataTable = response.GetDataSet("Mails", "Mail").Tables("Mail")
        Assert.Equal(2, mails.Rows.Count)
        Assert.Equal("Budget 2027", mails.Rows(0)("subject"))
        Assert.Equal(Mailbox("inbox/minutes.eml"), mails.Rows(1)("href"))
        Assert.StartsWith("<Mails>", response.GetDatasetXMLReader("Mails", "Mail").ReadToEnd())
        Assert.Contains("name=""Mails""", response.GetDatasetSchemaXMLReader("Mails", "Mail").ReadToEnd())
        Assert.Contains("Data Set Name", Assert.Throws(Of ExDAVException)(Function() response.GetDataSet("Mails 2", "Mail")).Message)
        Assert.Contains("Table Name", Assert.Throws(Of ExDAVException)(Function() response.GetDataSet("Mails", "Mail-1")).Message)

        Dim notes As ExSearcher = Searcher("Bob's notes")
        notes.ExProps.Add("urn:schemas:httpmail:", "subject")
        Assert.Equal("Crème brûlée & café", notes.Search("WHERE ""DAV:isfolder"" = false", True).GetDataSet("Notes", "Note").Tables("Note").Rows(0)("subject"))
    End Sub

    <Fact>
    Public Sub SendMessageReachesTheRecipientsInbox()
        Dim status As HttpStatusCode = ExMailer.SendMessage(New Uri(ServerURL).Authority, "alice", "CAMPUS", "alice-pw", _
            {"bob@campus.example"}, "alice@campus.example", "Agenda", "See you at ten at Café Müller.")
        Assert.Equal(HttpStatusCode.Created, status)
        Assert.Equal(HttpStatusCode.Created, ExMailer.SendMessage({"bob@campus.example"}, "Notice", "From the default mailbox."))

        Dim s As New ExSearcher(ServerURL & "/exchange/bob/inbox")
        s.Credential = New NetworkCredential("bob", "bob-pw")
        s.ExProps.Add("urn:schemas:httpmail:", "fromname")
        s.ExProps.Add("urn:schemas:httpmail:", "textdescription")
        Dim mails As DataTable = s.Search("WHERE ""urn:schemas:httpmail:read"" = false ORDER BY ""urn:schemas:httpmail:fromname""", True).GetDataSet("", "").Tables(0)
        Assert.Equal(2, mails.Rows.Count)
        Assert.Equal("Alice Archer", mails.Rows(0)("fromname"))
        Assert.Equal("See you at ten at Café Müller.", mails.Rows(0)("textdescription"))
        Assert.Equal("Default Mailbox", mails.Rows(1)("fromname"))
        Assert.Equal("From the default mailbox.", mails.Rows(1)("textdescription"))
    End Sub

    <Fact>
    Public Sub CreateNewItemMakesAMissingItemAndRefusesAnExistingOne()
        Dim m As ExModifier = Modifier("created.eml")
        m.ExProps.Add("urn:schemas:httpmail:", "subject", "Created")
        Assert.Equal("207", m.CreateNewItem().StatCode)
        Assert.Equal("Created", ServerValue("created.eml", "urn:schemas:httpmail:", "subject"))

        Assert.Contains("Cannot create", Assert.Throws(Of ExDAVException)(Function() m.CreateNewItem()).Message)
    End Sub

    <Fact>
    Public Sub UpdateWritesThePropertiesEachFlagAllows()
        Dim m As ExModifier = Modifier("updated.eml")
        m.ExProps.Add("urn:schemas:httpmail:", "subject", "één")
        m.ExProps.Add("urn:example:", "kept", "k1")
        m.Update(True, ExModifier.ModifierFlags.AddIfNotExistsOverwriteIfExists)

        m = Modifier("updated.eml")
        m.ExProps.Add("urn:schemas:httpmail:", "subject", "two")
        m.ExProps.Add("urn:example:", "added", "a1")
        m.Update(True, ExModifier.ModifierFlags.AddIfNotExistsFailIfExists)
        Assert.Equal("één", ServerValue("updated.eml", "urn:schemas:httpmail:", "subject"))
        Assert.Equal("a1", ServerValue("updated.eml", "urn:example:", "added"))

        m = Modifier("updated.eml")
        m.ExProps.Add("urn:example:", "missing", "m1")
        m.ExProps.Add("urn:example:", "absent", "m2")
        m.ExProps.Add("urn:schemas:httpmail:", "subject", "three")
        m.ExProps.Add("urn:example:", "kept", "k2")
        m.Update(True, ExModifier.ModifierFlags.FailIfNotExistsOverwriteIfExists)
        Assert.Equal("three", ServerValue("updated.eml", "urn:schemas:httpmail:", "subject"))
        Assert.Equal("k2", ServerValue("updated.eml", "urn:example:", "kept"))
        Assert.Null(ServerValue("updated.eml", "urn:example:", "missing"))
        Assert.Null(ServerValue("updated.eml", "urn:example:", "absent"))

        m = Modifier("updated.eml")
        m.ExProps.Add("urn:schemas:httpmail:", "subject", "four")
        Assert.Contains("No Properties left", Assert.Throws(Of ExDAVException)(Function() m.Update(True, ExModifier.ModifierFlags.AddIfNotExistsFailIfExists)).Message)
    End Sub

    <Fact>
    Public Sub CopyToHonoursOverwrite()
        Dim m As ExModifier = Modifier("inbox/budget.eml")
        m.Depth = ExRequest.ExRequestDepths.RootOnly
        Assert.Equal("201", m.CopyTo(Mailbox("budget-copy.eml"), False).StatCode)
        Assert.Equal("Budget 2027", ServerValue("budget-copy.eml", "urn:schemas:httpmail:", "subject"))
        Assert.Equal("412", StatusOf(Sub() m.CopyTo(Mailbox("budget-copy.eml"), False)))
        Assert.Equal("204", m.CopyTo(Mailbox("budget-copy.eml"), True).StatCode)
    End Sub

    <Fact>
    Public Sub MoveToAndDelete()
        Dim m As ExModifier = Modifier("moving.eml")
        m.ExProps.Add("urn:schemas:httpmail:", "subject", "Moving")
        m.Update(True, ExModifier.ModifierFlags.AddIfNotExistsOverwriteIfExists)
        Assert.Equal("201", m.MoveTo(Mailbox("moved.eml")).StatCode)
        Assert.Equal("Moving", ServerValue("moved.eml", "urn:schemas:httpmail:", "subject"))
        Assert.Equal("404", StatusOf(Sub() ServerValue("moving.eml", "urn:schemas:httpmail:", "subject")))

        Dim moved As ExModifier = Modifier("moved.eml")
        Assert.Equal("200", moved.Delete().StatCode)
        Assert.Equal("404", StatusOf(Sub() moved.Delete()))
    End Sub

    <Fact>
    Public Sub CreateFolderWithAndWithoutProperties()
        Assert.Equal("201", Modifier("projects").CreateFolder(False).StatCode)
        Assert.Equal("1", ServerValue("projects", "DAV:", "iscollection"))

        Dim m As ExModifier = Modifier("archive")
        m.ExProps.Add("urn:example:", "note", "gardé")
        Assert.Equal("201", m.CreateFolder(True).StatCode)
        Assert.Equal("gardé", ServerValue("archive", "urn:example:", "note"))
    End Sub

End Class
