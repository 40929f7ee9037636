<%@ Page Language="C#" AutoEventWireup="false" Inherits="SignIn" %>
<%-- Stand-in for the document portal's sign-in (see SignIn.aspx.vb). --%>
<html>
<head><title>Portal sign-in (stand-in)</title></head>
<body>
    <form method="post" action="SignIn.aspx">
        <p>Portal user id <input name="DocumentUserId" value="u1" /></p>
        <p>Account id <input name="DocumentAccountId" value="a1" /></p>
        <p>User key <input name="DocumentUserKey" value="k1" /></p>
        <p>Exchange domain <input name="ExchangeDomain" value="CAMPUS" /></p>
        <p>Exchange user name <input name="ExchangeUserName" value="alice" /></p>
        <p>Exchange password <input name="ExchangePassword" type="password" /></p>
        <p><input type="submit" value="Sign in" /></p>
    </form>
</body>
</html>
