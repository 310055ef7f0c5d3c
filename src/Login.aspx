<%@ Page Title="Login" Language="C#" MasterPageFile="~/Site.Master" Async="true" AutoEventWireup="true" CodeBehind="Login.aspx.vb" Inherits="LineQueueTicketingDisplay.Login" %>
<asp:Content ContentPlaceHolderID="body" runat="server">
    <div class="container mt-4" style="max-width: 24rem">
        <h1 class="h3 mb-3">Login</h1>
        <span id="sError" runat="server" class="d-block text-danger mb-2" visible="false"></span>
        <asp:TextBox ID="txtUsername" runat="server" CssClass="form-control mb-2" placeholder="Username" />
        <asp:TextBox ID="txtPassword" runat="server" TextMode="Password" CssClass="form-control mb-2" placeholder="Password" />
        <asp:Button ID="butLogin" runat="server" Text="Login" CssClass="btn btn-primary" />
    </div>
</asp:Content>
