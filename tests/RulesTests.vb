Public Class RulesTests

    <Fact>
    Public Sub ExPropertiesGiveOnePrefixPerNamespace()
        Dim props As New ExProperties
        Assert.Equal("aab", props.Add("urn:schemas:httpmail:", "subject").Prefix)
        Assert.Equal("aab", props.Add("urn:schemas:httpmail:", "fromname").Prefix)
        Assert.Equal("aac", props.Add("DAV:", "displayname").Prefix)
        For i As Integer = 4 To 26
            props.Add("urn:example" & i & ":", "p")
        Next
        Assert.Equal("aaz", props(props.Count - 1).Prefix)
        Assert.Equal("aba", props.Add("urn:example27:", "p").Prefix)
    End Sub

    <Fact>
    Public Sub ExPropertiesLookUpIgnoringCaseAndRemoveByName()
        Dim props As New ExProperties
        props.Add("urn:schemas:httpmail:", "subject", "Hello")
        props.Add("urn:schemas:httpmail:", "fromname", "Bob")
        Assert.Equal("Hello", props("URN:Schemas:HTTPMail:", "Subject").Value)
        Assert.Null(props("urn:schemas:httpmail:", "to"))

        props.Remove("urn:schemas:httpmail:", "subject")
        Assert.Equal(1, props.Count)
        Assert.Null(props("urn:schemas:httpmail:", "subject"))
        Assert.Equal("Bob", props(0).Value)
    End Sub

    <Fact>
    Public Sub DepthTranslaterMapsEachDepthBothWays()
        Dim translater As New DepthTranslater
        Dim headers As String() = {"0", "1", "1,noroot", "infinity", "infinity,noroot", ""}
        For depth As Integer = 0 To 5
            Assert.Equal(headers(depth), translater.GetStringFromDepth(CType(depth, ExRequest.ExRequestDepths)))
            Assert.Equal(CType(depth, ExRequest.ExRequestDepths), translater.GetDepthFromString(headers(depth)))
        Next
    End Sub

    <Fact>
    Public Sub URIsGetATrailingSlash()
        Assert.Equal("http://127.0.0.1/exchange/alice/", New ExDAVBase("http://127.0.0.1/exchange/alice").BaseURI.ToString())
        Assert.Equal("http://127.0.0.1/exchange/alice/", New ExDAVBase(New Uri("http://127.0.0.1/exchange/alice"), "alice", "pw", "").BaseURI.ToString())
        Dim base As New ExDAVBase("http://127.0.0.1/")
        base.BaseURI = New Uri("http://127.0.0.1/exchange/bob")
        Assert.Equal("http://127.0.0.1/exchange/bob/", base.BaseURI.ToString())

        Dim searcher As New ExSearcher("http://127.0.0.1/exchange/alice/inbox")
        Assert.Equal("http://127.0.0.1/exchange/alice/inbox/", searcher.uURI.ToString())
        searcher.SetURIAsString("http://127.0.0.1/exchange/alice/calendar")
        Assert.Equal("http://127.0.0.1/exchange/alice/calendar/", searcher.uURI.ToString())
        Assert.Equal("http://127.0.0.1/exchange/bob/", New ExSearcher(base).uURI.ToString())
    End Sub

    <Fact>
    Public Sub ResponsesAreOKOnlyFor1xxAnd2xx()
        Assert.True(New ExResponse(Nothing, "", "207").IsOK())
        Assert.False(New ExResponse(Nothing, "", "404").IsOK())
        Assert.False(New ExResponse(Nothing, "", "500").IsOK())
        Assert.False(New ExResponse(Nothing, "", "").IsOK())
    End Sub

    <Fact>
    Public Sub ExDAVExceptionsWithoutAResponseCarryStatus400()
        Dim ex As New ExDAVException(New Uri("http://127.0.0.1/"), "No luck", "<e/>")
        Assert.Equal("400", ex.ResponseError.StatCode)
        Assert.Equal("Unknown Error" & vbCrLf & "No luck", ex.ResponseError.StatDesc)
        Assert.Equal("<e/>", ex.ResponseError.ResponseXML)
        Assert.Equal("400", New ExDAVException(Nothing, "No luck", CType(Nothing, Net.HttpWebResponse)).ResponseError.StatCode)
    End Sub

End Class
