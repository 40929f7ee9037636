Imports System.Net
Imports System.Xml
Namespace ExDAV
Public Class ExSearcher
    Inherits ExRequest

    ''' <summary>
    ''' Sent as the Cookie header by Search only. It stays Nothing when the Uri or ExDAVBase
    ''' constructor is used.
    ''' </summary>
    Dim strReusableCookies As String
    Public Sub New(ByVal sURL As String)
        Me.New(sURL, String.Empty)
    End Sub
    ''' <summary>
    ''' System.Uri throws here if sURL is relative or malformed.
    ''' </summary>
    Public Sub New(ByVal sURL As String, ByVal cookie As String)
        Me.uURI = New System.Uri(sURL)
        Me.strReusableCookies = cookie

    End Sub
    Public Sub New(ByVal uURL As System.Uri)
        MyBase.New()
        MyBase.uURI = uURL

    End Sub
    ''' <summary>
    ''' Takes the URI, credential, property collection and depth from oBase, so a search is set up
    ''' the same way as that base object.
    ''' </summary>
    Public Sub New(ByVal oBase As ExDAV.ExDAVBase)
        MyBase.New()
        MyBase.uURI = oBase.BaseURI
        MyBase.Credential = oBase.Credential
        MyBase.ExProps = oBase.ExProps
        MyBase.Depth = oBase.Depth
    End Sub

    ''' <summary>
    ''' Builds a SQL-style SELECT over every ExProps entry plus any of the four fundamental DAV
    ''' properties not already listed. It adds a deep or shallow SCOPE clause chosen from Depth,
    ''' appends sWhere, and sends it in a SEARCH request. The returned response is tagged Search, so
    ''' GetExObject will refuse it.
    ''' </summary>
    Public Function Search(ByVal sWhere As String, ByVal bSecure As Boolean) As ExResponse
        Dim EP As ExProperty
        Dim rBytes() As Byte
        Dim i As Integer
        Dim req As WebRequest
        Dim strSearch As String
        Dim strDepth As String
        Dim dt As DepthTranslater
        Dim strReq As String
        Dim resp As ExResponse
        Dim propName As String
        Dim URN As String
        Dim AloneProps() As Boolean
        ' These checks return the ResponseError of a new exception instead of throwing, so the
        ' caller gets an ExResponse that describes the problem.
        If Me.uURI.AbsoluteUri.Trim = "" Then
            Return New ExDAVException(Me.uURI, "There is no URI specified.  Please specify a valid URI and try again.").ResponseError
        End If
        Dim AloneProperties() As String
        ReDim AloneProperties(3)

        req = WebRequest.Create(Me.uURI.ToString)
        ' This is a case-insensitive substring test, so any text containing "where" anywhere
        ' passes. For example, "ORDER BY x" throws.
        If InStr(LCase(sWhere), "where") <= 0 Then
            Throw New ExDAVException(Me.uURI, "The WHERE clause is malformed (The word 'WHERE' does not appear).  Please check your WHERE clause and submit the request again.")
        End If
        If Me.ExProps.Count < 1 Then
            Return New ExDAVException(Me.uURI, "There are no properties to be searched.  Please add ExProperty objects to the ExProps collection.").ResponseError
        End If
        'populate AloneProporties so that we know which properties we're going to search from EX_*
        AloneProperties(0) = "contentclass"
        AloneProperties(1) = "id"
        AloneProperties(2) = "iscollection"
        AloneProperties(3) = "parentname"
        ' Creates four Booleans, all False, in step with AloneProperties; a True entry means that
        ' property was already requested.
        ReDim AloneProps(AloneProperties.GetUpperBound(0))
        strSearch = "SELECT "
        For Each EP In Me.ExProps
            propName = EP.LocalName
            URN = EP.URN
            ' Only a property whose URN is exactly "DAV:" can count as one of the fundamental
            ' properties.
            If URN = "DAV:" Then 'If the EP is in the DAV namespace, check and see if it's one of the fundamental properties, and if so flag it
                For i = 0 To AloneProperties.GetUpperBound(0)
                    If propName = AloneProperties(i) Then
                        AloneProps(i) = True
                    End If
                Next
            End If
            ' The URN and the local name are joined with no separator. For example, URN
            ' "urn:schemas:httpmail:" and name "subject" add "urn:schemas:httpmail:subject" in
            ' quotes, followed by ", ".
            strSearch = strSearch & """" & URN & propName & """, "
        Next

        'Add fundamental properties if they were not provided individually
        For i = 0 To AloneProperties.GetUpperBound(0)
            If AloneProps(i) = False Then
                strSearch = strSearch & """DAV:" & AloneProperties(i) & """, "
            End If
        Next

        ' Removes the trailing ", " left by the last column, so `"DAV:id", ` becomes `"DAV:id"`.
        strSearch = strSearch.Substring(0, Len(strSearch) - 2)
        ' Both infinity depths give a deep traversal of the URI's path. Every other depth gives a
        ' shallow traversal of the full absolute URI.
        If Me.Depth = ExRequestDepths.AllChildrenWithoutRoot Or Me.Depth = ExRequestDepths.AllChildrenWithRoot Then
            strSearch = strSearch & " FROM SCOPE('deep traversal of """ & Me.uURI.AbsolutePath & """') "
        Else
            strSearch = strSearch & " FROM SCOPE('shallow traversal of """ & Me.uURI.AbsoluteUri & """') "
        End If
        strSearch = strSearch & sWhere
        ' SecurityElement.Escape turns <, >, &, quotes and apostrophes in the SQL into XML
        ' entities, so the WHERE text can't break the request body.
        strReq = ("<?xml version=""1.0""?><D:searchrequest xmlns:D = ""DAV:""><D:sql>" & System.Security.SecurityElement.Escape(strSearch) & "</D:sql></D:searchrequest>")
        rBytes = System.Text.Encoding.UTF8.GetBytes(strReq)
        dt = New ExDAV.DepthTranslater
        strDepth = dt.GetStringFromDepth(Me.Depth)
        If bSecure Then
            req.Credentials = Me.Credential
        End If
        req.ContentType = "text/xml"
        req.ContentLength = rBytes.Length
        req.Method = "SEARCH"
        req.Headers.Add("Cookie", Me.strReusableCookies)
        CType(req, HttpWebRequest).KeepAlive = True
        ' With redirects off, a 3xx reply comes back as the response itself, and IsOK reports it
        ' as not OK.
        CType(req, HttpWebRequest).AllowAutoRedirect = False

        ' NullDepth translates to "", so no Depth header is sent.
        If Not strDepth = "" Then req.Headers.Add("Depth", strDepth)
        Try
            resp = GetDAVResponse(rBytes, req)
            resp.RequestResultType = ExDAV.ExResponse.ResultType.Search
        Catch ExDerr As ExDAVException
            ' Rethrows with the inner exception's full text, but without its response XML or web
            ' response, unlike Find.
            Throw New ExDAVException(Me.uURI, ExDerr.ToString)
        End Try
        Return resp

    End Function
    Public Function Search(ByVal sWhere As String) As ExResponse
        Return Me.Search(sWhere, False)
    End Function
    Public Function Find() As ExResponse
        Return Me.Find(False)
    End Function
    ''' <summary>
    ''' Builds a PROPFIND body in which each ExProps entry becomes an empty element in its own
    ''' namespace and prefix, then adds any missing fundamental DAV properties under the d prefix.
    ''' Unlike Search, it sends no cookie and adds "Brief: t". It tags the response Find, which is
    ''' the only type GetExObject accepts.
    ''' </summary>
    Public Function Find(ByVal bSecure As Boolean) As ExResponse
        Dim EP As ExProperty
        Dim i As Integer
        Dim req As WebRequest
        Dim rBytes() As Byte
        Dim AloneProperties() As String
        Dim AloneProps() As Boolean
        Dim doc As XmlDocument
        Dim ns As XmlNamespaceManager
        Dim sDepth As String
        Dim node As XmlNode
        Dim node2 As XmlNode
        Dim propName As String
        Dim URN As String
        Dim dt As DepthTranslater
        Dim strDepth As String
        Dim resp As ExResponse
        Dim response As String

        If Me.uURI.AbsoluteUri.Trim = "" Then
            Return New ExDAVException(Me.uURI, "There is no URI specified.  Please specify a valid URI and try again.").ResponseError
        End If

        ReDim AloneProperties(3)
        req = WebRequest.Create(Me.uURI.ToString)

        If Me.ExProps.Count < 1 Then
            Return New ExDAVException(Me.uURI, "There are no properties to be searched.  Please add ExProperty objects to the ExProps collection.").ResponseError
        End If
        doc = New XmlDocument
        'populate AloneProporties so that we know which properties we're going to search from EX_*
        AloneProperties(0) = "contentclass"
        AloneProperties(1) = "id"
        AloneProperties(2) = "iscollection"
        AloneProperties(3) = "parentname"
        ReDim AloneProps(AloneProperties.GetUpperBound(0))
        response = "<?xml version=""1.0""?><d:propfind xmlns:d=""DAV:""><d:prop></d:prop></d:propfind>"
        doc.LoadXml(response)
        ns = New XmlNamespaceManager(doc.NameTable)
        ns.AddNamespace("d", "DAV:")
        node2 = doc.SelectSingleNode("d:propfind/d:prop", ns)
        For Each EP In Me.ExProps
            propName = EP.LocalName
            URN = EP.URN
            If URN = "DAV:" Then 'If the EP is in the DAV namespace, check and see if it's one of the fundamental properties, and if so flag it
                For i = 0 To AloneProperties.GetUpperBound(0)
                    If propName = AloneProperties(i) Then
                        AloneProps(i) = True
                    End If
                Next
            End If
            ' Creating the element with its namespace makes OuterXml emit the matching xmlns
            ' declaration, so the properties need no namespaces declared up front.
            node = doc.CreateElement(EP.Prefix, propName, URN)
            node2.AppendChild(node)
            node = Nothing
        Next

        'Add fundamental properties if they were not provided individually
        For i = 0 To AloneProperties.GetUpperBound(0)
            If AloneProps(i) = False Then
                node = doc.CreateElement("d", AloneProperties(i), "DAV:")
                node2.AppendChild(node)
            End If
        Next
        response = doc.OuterXml
        ' ASCII gives one byte per character, so ContentLength matches the body length. Any
        ' character outside ASCII is encoded as '?'.
        rBytes = System.Text.Encoding.ASCII.GetBytes(response)
        dt = New ExDAV.DepthTranslater
        strDepth = dt.GetStringFromDepth(Me.Depth)
        If bSecure Then
            req.Credentials = Me.Credential
        End If
        req.ContentType = "text/xml"
        req.ContentLength = rBytes.Length
        req.Method = "PROPFIND"
        If Not strDepth = "" Then req.Headers.Add("Depth", strDepth)
        req.Headers.Add("Brief", "t")
        Try
            resp = GetDAVResponse(rBytes, req)
            resp.RequestResultType = ExResponse.ResultType.Find
        Catch ExDerr As ExDAVException
            ' Keeps the failed request's response XML and web response on the new exception, so
            ' the caller can still inspect what the server returned.
            Throw New ExDAVException(Me.uURI, ExDerr.ToString, ExDerr.ResponseError.ResponseXML, ExDerr.WebResponse)
        End Try
        Return resp
    End Function
End Class
End Namespace
