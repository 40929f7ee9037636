' Stand-in for an Exchange 2007 server, which can't be had here: OWA's forms sign-in and a
' WebDAV mail store (PROPFIND, SEARCH, PROPPATCH, MKCOL, COPY, MOVE, DELETE, PUT, GET) held in
' memory, seeded from a mailboxes file. It listens on 127.0.0.1 only.
Imports System.Collections.Generic
Imports System.IO
Imports System.Net
Imports System.Text
Imports System.Text.RegularExpressions
Imports System.Web
Imports System.Xml

Public Class MailServer

    Private Const DAV As String = "DAV:"
    Private Const Mail As String = "urn:schemas:httpmail:"
    Private Const Calendar As String = "urn:schemas:calendar:"
    Private Const SubmissionName As String = "##DavMailSubmissionURI##"

    Private Class User
        Public Domain, Name, [Alias], Password, Email, DisplayName As String
    End Class

    ''' <summary>A folder or item; Props are keyed by namespace and local name run together.</summary>
    Private Class Resource
        Public Path As String
        Public IsFolder As Boolean
        Public Props As New Dictionary(Of String, String)
    End Class

    Private ReadOnly users As New List(Of User)
    Private ReadOnly store As New Dictionary(Of String, Resource)
    ' cadata token -> session id and user
    Private ReadOnly sessions As New Dictionary(Of String, KeyValuePair(Of String, User))
    Private ReadOnly listener As New HttpListener

    Public Sub New(ByVal mailboxesFile As String)
        Dim seed As New XmlDocument
        seed.Load(mailboxesFile)
        For Each userNode As XmlElement In seed.SelectNodes("/mailboxes/user")
            Dim u As New User
            u.Domain = userNode.GetAttribute("domain")
            u.Name = userNode.GetAttribute("name")
            u.Alias = If(userNode.HasAttribute("alias"), userNode.GetAttribute("alias"), u.Name)
            u.Password = userNode.GetAttribute("password")
            u.Email = userNode.GetAttribute("email")
            u.DisplayName = userNode.GetAttribute("displayname")
            users.Add(u)
            Dim root As String = "/exchange/" & u.Alias
            AddResource(root, True, "urn:content-classes:folder")
            For Each folderNode As XmlElement In userNode.SelectNodes("folder")
                Dim folder As String = root & "/" & folderNode.GetAttribute("name")
                AddResource(folder, True, "urn:content-classes:mailfolder")
                For Each itemNode As XmlElement In folderNode.ChildNodes.OfType(Of XmlElement)()
                    Dim item As Resource = AddResource(folder & "/" & itemNode.GetAttribute("name"), False, "urn:content-classes:" & itemNode.LocalName)
                    For Each attr As XmlAttribute In itemNode.Attributes
                        If attr.Name <> "name" Then item.Props(If(attr.Name.StartsWith("dt"), Calendar, Mail) & attr.Name) = attr.Value
                    Next
                    If itemNode.InnerText <> "" Then item.Props(Mail & "textdescription") = itemNode.InnerText
                Next
            Next
        Next
    End Sub

    Public Sub Start(ByVal port As Integer)
        listener.Prefixes.Add("http://127.0.0.1:" & port & "/")
        listener.Start()
        Dim loopThread As New Threading.Thread(AddressOf Listen)
        loopThread.IsBackground = True
        loopThread.Start()
    End Sub

    Public Sub [Stop]()
        listener.Close()
    End Sub

    Private Sub Listen()
        While listener.IsListening
            Dim context As HttpListenerContext
            Try
                context = listener.GetContext()
            Catch ex As Exception
                Return
            End Try
            Threading.ThreadPool.QueueUserWorkItem(AddressOf Handle, context)
        End While
    End Sub

    Private Sub Handle(ByVal state As Object)
        Dim context As HttpListenerContext = CType(state, HttpListenerContext)
        Dim request As HttpListenerRequest = context.Request
        Dim response As HttpListenerResponse = context.Response
        Try
            Dim body As String = New StreamReader(request.InputStream, Encoding.UTF8).ReadToEnd()
            Dim path As String = Normalize(request.RawUrl.Split("?"c)(0))
            SyncLock store
                If path.Equals("/owa/auth/owaauth.dll", StringComparison.OrdinalIgnoreCase) And request.HttpMethod = "POST" Then
                    SignIn(body, response)
                ElseIf Not path.StartsWith("/exchange/", StringComparison.OrdinalIgnoreCase) Then
                    response.StatusCode = 404
                Else
                    Dim u As User = Authenticate(request)
                    If u Is Nothing Then
                        response.StatusCode = 401
                        response.AddHeader("WWW-Authenticate", "Basic realm=""127.0.0.1""")
                    ElseIf Not OwnedBy(path, u) Then
                        response.StatusCode = 403
                    Else
                        Serve(request, response, path, body, u)
                    End If
                End If
            End SyncLock
        Catch ex As Exception
            response.StatusCode = 500
            Console.Error.WriteLine(ex.ToString())
        End Try
        response.Close()
    End Sub

#Region " Sign-in and authentication "

    Private Sub SignIn(ByVal body As String, ByVal response As HttpListenerResponse)
        Dim form As Specialized.NameValueCollection = HttpUtility.ParseQueryString(body)
        Dim u As User = FindUser(form("username"), form("password"))
        response.StatusCode = 302
        If u Is Nothing Then
            response.RedirectLocation = "/owa/auth/logon.aspx?reason=2"
            Return
        End If
        Dim sessionId As String = Guid.NewGuid().ToString("N")
        Dim token As String = Guid.NewGuid().ToString("N") & Guid.NewGuid().ToString("N")
        sessions(token) = New KeyValuePair(Of String, User)(sessionId, u)
        response.RedirectLocation = form("destination")
        response.Headers.Add("Set-Cookie", "sessionid=" & sessionId & "; path=/")
        response.Headers.Add("Set-Cookie", "cadata=""" & token & """; path=/")
    End Sub

    ''' <summary>The user of a valid OWA cookie pair, else of valid Basic credentials, else Nothing.</summary>
    Private Function Authenticate(ByVal request As HttpListenerRequest) As User
        Dim cookies As New Dictionary(Of String, String)
        For Each part As String In If(request.Headers("Cookie"), "").Split(";"c, ","c)
            Dim pair As String() = part.Split(New Char() {"="c}, 2)
            If pair.Length = 2 Then cookies(pair(0).Trim().ToLower()) = pair(1).Trim().Trim(""""c)
        Next
        Dim session As KeyValuePair(Of String, User) = Nothing
        If cookies.ContainsKey("cadata") AndAlso cookies.ContainsKey("sessionid") AndAlso _
            sessions.TryGetValue(cookies("cadata"), session) AndAlso session.Key = cookies("sessionid") Then
            Return session.Value
        End If
        Dim authorization As String = If(request.Headers("Authorization"), "")
        If authorization.StartsWith("Basic ", StringComparison.OrdinalIgnoreCase) Then
            Dim credentials As String() = Encoding.UTF8.GetString(Convert.FromBase64String(authorization.Substring(6).Trim())).Split(New Char() {":"c}, 2)
            If credentials.Length = 2 Then Return FindUser(credentials(0), credentials(1))
        End If
        Return Nothing
    End Function

    ''' <summary>The user named "user" or "domain\user" whose password is given.</summary>
    Private Function FindUser(ByVal logOn As String, ByVal password As String) As User
        If logOn Is Nothing Then Return Nothing
        Dim domain As String = Nothing
        If logOn.Contains("\") Then
            domain = logOn.Substring(0, logOn.IndexOf("\"c))
            logOn = logOn.Substring(logOn.IndexOf("\"c) + 1)
        End If
        For Each u As User In users
            If u.Name.Equals(logOn, StringComparison.OrdinalIgnoreCase) AndAlso u.Password = password AndAlso _
                (domain Is Nothing OrElse u.Domain.Equals(domain, StringComparison.OrdinalIgnoreCase)) Then Return u
        Next
        Return Nothing
    End Function

    Private Shared Function OwnedBy(ByVal path As String, ByVal u As User) As Boolean
        Dim segments As String() = path.Split("/"c)
        Return segments.Length > 2 AndAlso segments(2).Equals(u.Alias, StringComparison.OrdinalIgnoreCase)
    End Function

#End Region

#Region " WebDAV verbs "

    Private Sub Serve(ByVal request As HttpListenerRequest, ByVal response As HttpListenerResponse, ByVal path As String, ByVal body As String, ByVal u As User)
        Dim baseUrl As String = "http://" & request.Url.Authority
        Dim target As Resource = Nothing
        store.TryGetValue(path.ToLower(), target)
        Select Case request.HttpMethod
            Case "PROPFIND"
                If target Is Nothing Then response.StatusCode = 404 : Return
                Dim props As List(Of String) = Nothing
                If body.Trim() <> "" Then
                    Dim doc As XmlDocument = LoadXml(body)
                    If doc.SelectSingleNode("//*[local-name()='prop']") IsNot Nothing Then props = PropNames(doc, "prop")
                End If
                Dim depth As String = If(request.Headers("Depth"), "infinity")
                Dim scope As New List(Of Resource)
                If Not depth.EndsWith("noroot") Then scope.Add(target)
                If depth <> "0" Then scope.AddRange(Descendants(target, depth.StartsWith("1")))
                WriteMultistatus(response, baseUrl, scope, props)
            Case "SEARCH"
                Search(response, baseUrl, body)
            Case "PROPPATCH"
                If target Is Nothing Then
                    If Not ParentExists(path) Then response.StatusCode = 409 : Return
                    target = AddResource(path, False, "urn:content-classes:item")
                End If
                Dim doc As XmlDocument = LoadXml(body)
                SetProps(target, doc)
                WriteMultistatus(response, baseUrl, New List(Of Resource)({target}), PropNames(doc, "prop"))
            Case "MKCOL"
                If target IsNot Nothing Then response.StatusCode = 405 : Return
                If Not ParentExists(path) Then response.StatusCode = 409 : Return
                target = AddResource(path, True, "urn:content-classes:folder")
                If body.Trim() <> "" Then SetProps(target, LoadXml(body))
                response.StatusCode = 201
            Case "COPY", "MOVE"
                If target Is Nothing Then response.StatusCode = 404 : Return
                Dim destination As String = Normalize(New Uri(request.Headers("Destination")).AbsolutePath)
                If Not OwnedBy(destination, u) Then response.StatusCode = 403 : Return
                If Not ParentExists(destination) Then response.StatusCode = 409 : Return
                Dim replaced As Boolean = store.ContainsKey(destination.ToLower())
                If replaced And request.Headers("Overwrite") = "F" Then response.StatusCode = 412 : Return
                If replaced Then Remove(destination)
                Dim deep As Boolean = request.HttpMethod = "MOVE" OrElse request.Headers("Depth") <> "0"
                For Each source As Resource In (New Resource() {target}).Concat(If(deep, Descendants(target, False), New List(Of Resource))).ToList()
                    Dim copy As Resource = AddResource(destination & source.Path.Substring(target.Path.Length), source.IsFolder, "")
                    For Each prop As KeyValuePair(Of String, String) In source.Props
                        If prop.Key <> DAV & "id" Or request.HttpMethod = "MOVE" Then copy.Props(prop.Key) = prop.Value
                    Next
                Next
                If request.HttpMethod = "MOVE" Then Remove(path)
                response.StatusCode = If(replaced, 204, 201)
            Case "DELETE"
                If target Is Nothing Then response.StatusCode = 404 : Return
                Remove(path)
                response.StatusCode = 200
            Case "PUT"
                If path.EndsWith("/" & SubmissionName, StringComparison.OrdinalIgnoreCase) Then
                    Submit(body, u)
                ElseIf ParentExists(path) Then
                    If target Is Nothing Then target = AddResource(path, False, "urn:content-classes:message")
                    ReadMessage(target, body)
                Else
                    response.StatusCode = 409 : Return
                End If
                response.StatusCode = 201
            Case "GET"
                If target Is Nothing Then response.StatusCode = 404 : Return
                WriteFolderPage(response, target)
            Case Else
                response.StatusCode = 501
        End Select
    End Sub

    ''' <summary>SELECT "ns:prop", ... FROM SCOPE('shallow|deep traversal of "URL"') [WHERE ...] [ORDER BY "ns:prop" [ASC|DESC]]</summary>
    Private Sub Search(ByVal response As HttpListenerResponse, ByVal baseUrl As String, ByVal body As String)
        Dim sql As XmlNode = LoadXml(body).SelectSingleNode("//*[local-name()='sql']")
        Dim query As Match = Regex.Match(If(sql Is Nothing, "", sql.InnerText), _
            "^\s*SELECT\s+(?<select>.+?)\s+FROM\s+SCOPE\('(?<kind>shallow|deep) traversal of ""(?<scope>[^""]+)""'\)\s*(WHERE\s+(?<where>.+?))?\s*(ORDER\s+BY\s+""(?<order>[^""]+)""\s*(?<dir>ASC|DESC)?)?\s*$", _
            RegexOptions.IgnoreCase Or RegexOptions.Singleline)
        Dim conditions As List(Of List(Of Match)) = Nothing
        If Not query.Success OrElse Not ParseWhere(query.Groups("where").Value, conditions) Then response.StatusCode = 400 : Return

        Dim scopePath As String = query.Groups("scope").Value
        If scopePath.Contains("://") Then scopePath = New Uri(scopePath).AbsolutePath
        Dim scope As Resource = Nothing
        If Not store.TryGetValue(Normalize(scopePath).ToLower(), scope) Then response.StatusCode = 404 : Return

        Dim found As New List(Of Resource)
        For Each item As Resource In Descendants(scope, query.Groups("kind").Value.ToLower() = "shallow")
            If conditions.Count = 0 OrElse conditions.Any(Function(all) all.All(Function(c) Compare(item, c))) Then found.Add(item)
        Next
        If query.Groups("order").Success Then
            Dim key As String = query.Groups("order").Value
            found = found.OrderBy(Function(item) GetProp(item, key, baseUrl), StringComparer.OrdinalIgnoreCase).ToList()
            If query.Groups("dir").Value.ToUpper() = "DESC" Then found.Reverse()
        End If
        Dim props As New List(Of String)
        For Each name As Match In Regex.Matches(query.Groups("select").Value, """([^""]+)""")
            props.Add(name.Groups(1).Value)
        Next
        WriteMultistatus(response, baseUrl, found, props)
    End Sub

    ''' <summary>Reads comparisons "ns:prop" op value joined by AND and OR into OR-groups of AND-lists.</summary>
    Private Shared Function ParseWhere(ByVal where As String, ByRef conditions As List(Of List(Of Match))) As Boolean
        conditions = New List(Of List(Of Match))
        If where.Trim() = "" Then Return True
        Dim comparison As String = """(?<prop>[^""]+)""\s*(?<op><>|<=|>=|=|<|>)\s*(?<value>'(?:[^']|'')*'|-?[\d.]+|true|false)"
        If Not Regex.IsMatch(where, "^\s*" & comparison & "(\s+(AND|OR)\s+" & comparison & ")*\s*$", RegexOptions.IgnoreCase) Then Return False
        For Each group As String In Regex.Split(where, "\s+OR\s+(?=(?:[^']*'[^']*')*[^']*$)", RegexOptions.IgnoreCase)
            conditions.Add(Regex.Matches(group, comparison, RegexOptions.IgnoreCase).Cast(Of Match)().ToList())
        Next
        Return True
    End Function

    Private Function Compare(ByVal item As Resource, ByVal condition As Match) As Boolean
        Dim actual As String = GetProp(item, condition.Groups("prop").Value, "")
        If actual Is Nothing Then actual = ""
        Dim expected As String = condition.Groups("value").Value
        Dim order As Integer
        Dim a, b As Double
        If expected.StartsWith("'") Then
            order = String.Compare(actual, expected.Substring(1, expected.Length - 2).Replace("''", "'"), StringComparison.OrdinalIgnoreCase)
        ElseIf expected.ToLower() = "true" Or expected.ToLower() = "false" Then
            order = (actual = "1" Or actual.ToLower() = "true").CompareTo(expected.ToLower() = "true")
        ElseIf Double.TryParse(actual, System.Globalization.NumberStyles.Float, System.Globalization.CultureInfo.InvariantCulture, a) And _
            Double.TryParse(expected, System.Globalization.NumberStyles.Float, System.Globalization.CultureInfo.InvariantCulture, b) Then
            order = a.CompareTo(b)
        Else
            Return False
        End If
        Select Case condition.Groups("op").Value
            Case "=" : Return order = 0
            Case "<>" : Return order <> 0
            Case "<" : Return order < 0
            Case ">" : Return order > 0
            Case "<=" : Return order <= 0
            Case Else : Return order >= 0
        End Select
    End Function

    ''' <summary>Sends a message/rfc822 PUT to the submission URL to each recipient with a mailbox here.</summary>
    Private Sub Submit(ByVal message As String, ByVal sender As User)
        Dim headers As Specialized.NameValueCollection = ReadHeaders(message)
        For Each recipient As String In If(headers.GetValues("To"), New String() {})
            For Each u As User In users
                If recipient.Trim().Equals(u.Email, StringComparison.OrdinalIgnoreCase) Then
                    Dim item As Resource = AddResource("/exchange/" & u.Alias & "/inbox/" & Guid.NewGuid().ToString("N") & ".eml", False, "urn:content-classes:message")
                    ReadMessage(item, message)
                    item.Props(Mail & "fromname") = sender.DisplayName
                    item.Props(Mail & "fromemail") = If(headers("From"), sender.Email)
                    item.Props(Mail & "datereceived") = DateTime.UtcNow.ToString("yyyy-MM-ddTHH:mm:ss.fffZ")
                    item.Props(Mail & "read") = "0"
                End If
            Next
        Next
    End Sub

    Private Shared Sub ReadMessage(ByVal item As Resource, ByVal message As String)
        Dim headers As Specialized.NameValueCollection = ReadHeaders(message)
        Dim bodyStart As Integer = message.IndexOf(vbCrLf & vbCrLf)
        item.Props(Mail & "subject") = If(headers("Subject"), "")
        item.Props(Mail & "textdescription") = If(bodyStart < 0, "", message.Substring(bodyStart + 4))
    End Sub

    Private Shared Function ReadHeaders(ByVal message As String) As Specialized.NameValueCollection
        Dim headers As New Specialized.NameValueCollection
        For Each line As String In message.Split(New String() {vbCrLf}, StringSplitOptions.None)
            If line = "" Then Exit For
            If line.Contains(":") Then headers.Add(line.Substring(0, line.IndexOf(":"c)), line.Substring(line.IndexOf(":"c) + 1).Trim())
        Next
        Return headers
    End Function

#End Region

#Region " Store "

    Private Function AddResource(ByVal path As String, ByVal isFolder As Boolean, ByVal contentClass As String) As Resource
        Dim r As New Resource
        r.Path = path
        r.IsFolder = isFolder
        r.Props(DAV & "id") = Guid.NewGuid().ToString()
        r.Props(DAV & "contentclass") = contentClass
        r.Props(DAV & "ishidden") = "0"
        store(path.ToLower()) = r
        Return r
    End Function

    Private Sub Remove(ByVal path As String)
        Dim key As String = path.ToLower()
        For Each k As String In store.Keys.Where(Function(s) s = key OrElse s.StartsWith(key & "/")).ToList()
            store.Remove(k)
        Next
    End Sub

    Private Function ParentExists(ByVal path As String) As Boolean
        Return store.ContainsKey(path.Substring(0, path.LastIndexOf("/"c)).ToLower())
    End Function

    ''' <summary>The resources below a folder: its direct children only, or all.</summary>
    Private Function Descendants(ByVal folder As Resource, ByVal childrenOnly As Boolean) As List(Of Resource)
        Dim prefix As String = folder.Path.ToLower() & "/"
        Return store.Values.Where(Function(r) r.Path.ToLower().StartsWith(prefix) AndAlso _
            (Not childrenOnly OrElse Not r.Path.Substring(prefix.Length).Contains("/"))).OrderBy(Function(r) r.Path).ToList()
    End Function

    Private Sub SetProps(ByVal target As Resource, ByVal doc As XmlDocument)
        For Each prop As XmlNode In doc.SelectNodes("//*[local-name()='set']/*[local-name()='prop']/*")
            target.Props(prop.NamespaceURI & prop.LocalName) = prop.InnerText
        Next
        For Each prop As XmlNode In doc.SelectNodes("//*[local-name()='remove']/*[local-name()='prop']/*")
            target.Props.Remove(prop.NamespaceURI & prop.LocalName)
        Next
    End Sub

    ''' <summary>A property's value, the ones Exchange derives from the store included; Nothing where it has none.</summary>
    Private Function GetProp(ByVal r As Resource, ByVal name As String, ByVal baseUrl As String) As String
        Select Case name.ToLower()
            Case "dav:href" : Return baseUrl & r.Path & If(r.IsFolder, "/", "")
            Case "dav:iscollection", "dav:isfolder" : Return If(r.IsFolder, "1", "0")
            Case "dav:parentname" : Return baseUrl & r.Path.Substring(0, r.Path.LastIndexOf("/"c) + 1)
            Case "dav:displayname" : Return r.Path.Substring(r.Path.LastIndexOf("/"c) + 1)
        End Select
        If r.Path.Count(Function(c) c = "/"c) = 2 Then
            Select Case name.ToLower()
                Case Mail & "inbox" : Return baseUrl & r.Path & "/inbox/"
                Case Mail & "calendar" : Return baseUrl & r.Path & "/calendar/"
                Case Mail & "sendmsg" : Return baseUrl & r.Path & "/" & Uri.EscapeDataString(SubmissionName) & "/"
            End Select
        End If
        For Each prop As KeyValuePair(Of String, String) In r.Props
            If prop.Key.Equals(name, StringComparison.OrdinalIgnoreCase) Then Return prop.Value
        Next
        Return Nothing
    End Function

#End Region

#Region " Responses "

    ''' <summary>207 with one a:response per resource; every namespace declared on the root, DAV: as a.</summary>
    Private Sub WriteMultistatus(ByVal response As HttpListenerResponse, ByVal baseUrl As String, ByVal resources As List(Of Resource), ByVal props As List(Of String))
        Dim doc As New XmlDocument
        Dim root As XmlElement = doc.CreateElement("a", "multistatus", DAV)
        doc.AppendChild(root)
        Dim prefixes As New Dictionary(Of String, String)
        prefixes(DAV) = "a"
        For Each r As Resource In resources
            Dim names As List(Of String) = props
            If names Is Nothing Then
                names = New List(Of String)({DAV & "href", DAV & "iscollection", DAV & "isfolder", DAV & "parentname", DAV & "displayname"})
                names.AddRange(r.Props.Keys)
            End If
            Dim item As XmlElement = doc.CreateElement("a", "response", DAV)
            root.AppendChild(item)
            item.AppendChild(doc.CreateElement("a", "href", DAV)).InnerText = GetProp(r, DAV & "href", baseUrl)
            Dim found As XmlElement = doc.CreateElement("a", "prop", DAV)
            Dim missing As XmlElement = doc.CreateElement("a", "prop", DAV)
            For Each name As String In names
                Dim split As Integer = name.LastIndexOfAny(New Char() {":"c, "/"c, "\"c, "#"c}) + 1
                Dim ns As String = name.Substring(0, split)
                If Not prefixes.ContainsKey(ns) Then
                    prefixes(ns) = Chr(AscW("a"c) + prefixes.Count)
                    root.SetAttribute("xmlns:" & prefixes(ns), ns)
                End If
                Dim value As String = GetProp(r, name, baseUrl)
                Dim element As XmlElement = doc.CreateElement(prefixes(ns), name.Substring(split), ns)
                If value Is Nothing Then
                    missing.AppendChild(element)
                Else
                    found.AppendChild(element).InnerText = value
                End If
            Next
            AddPropstat(item, found, "HTTP/1.1 200 OK")
            AddPropstat(item, missing, "HTTP/1.1 404 Resource Not Found")
        Next
        response.StatusCode = 207
        response.ContentType = "text/xml"
        Dim bytes As Byte() = Encoding.UTF8.GetBytes("<?xml version=""1.0""?>" & doc.OuterXml)
        response.OutputStream.Write(bytes, 0, bytes.Length)
    End Sub

    Private Shared Sub AddPropstat(ByVal item As XmlElement, ByVal prop As XmlElement, ByVal status As String)
        If Not prop.HasChildNodes Then Return
        Dim propstat As XmlNode = item.AppendChild(item.OwnerDocument.CreateElement("a", "propstat", DAV))
        propstat.AppendChild(item.OwnerDocument.CreateElement("a", "status", DAV)).InnerText = status
        propstat.AppendChild(prop)
    End Sub

    ''' <summary>The page a browser lands on after the OWA sign-in: the folder's items.</summary>
    Private Sub WriteFolderPage(ByVal response As HttpListenerResponse, ByVal folder As Resource)
        Dim page As New StringBuilder("<html><head><title>Outlook Web Access</title></head><body>")
        page.Append("<h1>" & HttpUtility.HtmlEncode(folder.Path) & "</h1><table border=""1"">")
        For Each item As Resource In Descendants(folder, True)
            Dim columns As String() = If(item.Props.ContainsKey(Calendar & "dtstart"), _
                New String() {"subject", Calendar & "dtstart", Calendar & "dtend"}, _
                New String() {"subject", Mail & "fromname", Mail & "datereceived"})
            page.Append("<tr>")
            For Each column As String In columns
                page.Append("<td>" & HttpUtility.HtmlEncode(GetProp(item, If(column = "subject", Mail & column, column), "")) & "</td>")
            Next
            page.Append("</tr>")
        Next
        page.Append("</table></body></html>")
        response.ContentType = "text/html; charset=utf-8"
        Dim bytes As Byte() = Encoding.UTF8.GetBytes(page.ToString())
        response.OutputStream.Write(bytes, 0, bytes.Length)
    End Sub

#End Region

    Private Shared Function Normalize(ByVal path As String) As String
        Return Uri.UnescapeDataString(path).TrimEnd("/"c)
    End Function

    Private Shared Function LoadXml(ByVal text As String) As XmlDocument
        Dim doc As New XmlDocument
        doc.XmlResolver = Nothing
        doc.LoadXml(text)
        Return doc
    End Function

    Private Shared Function PropNames(ByVal doc As XmlDocument, ByVal parent As String) As List(Of String)
        Dim names As New List(Of String)
        For Each prop As XmlNode In doc.SelectNodes("//*[local-name()='" & parent & "']/*")
            names.Add(prop.NamespaceURI & prop.LocalName)
        Next
        Return names
    End Function

End Class
