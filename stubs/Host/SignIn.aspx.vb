' Stand-in for the document portal's sign-in: keeps the portal user and their Exchange log-on in
' the session, under the keys the plug-in reads, and goes to the new-mail box.
Public Class SignIn
    Inherits System.Web.UI.Page

    Private Sub Page_Load(ByVal sender As Object, ByVal e As EventArgs) Handles Me.Load
        If Request.HttpMethod <> "POST" Then Return
        For Each key As String In New String() {"DocumentUserId", "DocumentAccountId", "DocumentUserKey", "ExchangeDomain", "ExchangeUserName", "ExchangePassword"}
            Session(key) = Request.Form(key)
        Next
        Response.Redirect("Messages2007.aspx")
    End Sub

End Class
