<%@ Page Language="C#" AutoEventWireup="false" Inherits="Exchange2007.Messages2007" %>
<html>
<head><title>New mails</title></head>
<body>
    <form id="frm" runat="server">
        <span id="lblTitle" runat="server" onclick="NavigateWindowINplugin()" style="cursor: pointer; font-weight: bold"></span>
        <p>New mails: <asp:Label ID="lblNewMails" runat="server" /> <asp:HyperLink ID="lnkInbox" runat="server" Text="Open inbox" /></p>
        <p><script>document.write(errorMessage);</script></p>
        <asp:DataGrid ID="dgmails" runat="server" AutoGenerateColumns="false">
            <Columns>
                <asp:BoundColumn DataField="NewMailSubject" HeaderText="Subject" />
                <asp:BoundColumn DataField="NewMailDateReceived" HeaderText="Received" />
                <asp:BoundColumn DataField="NewMailFrom" HeaderText="From" />
            </Columns>
        </asp:DataGrid>
    </form>
</body>
</html>
