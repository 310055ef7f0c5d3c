<%@ Page Language="C#" AutoEventWireup="true" CodeBehind="TestPage.aspx.vb" Inherits="LineQueueTicketingDisplay.TestPage" %>
<!DOCTYPE html>
<html lang="en">
<head runat="server">
    <title>Test page</title>
</head>
<body>
    <form id="form1" runat="server">
        <asp:Button ID="butAdd" runat="server" Text="Add" />
        <asp:Label ID="lblNewTicket" runat="server" />
    </form>
</body>
</html>
