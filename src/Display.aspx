<%@ Page Title="Display" Language="C#" MasterPageFile="~/Site.Master" AutoEventWireup="true" CodeBehind="Display.aspx.vb" Inherits="LineQueueTicketingDisplay.Display" %>
<asp:Content ContentPlaceHolderID="body" runat="server">
    <div class="container-fluid mt-3">
        <div class="row">
            <div class="col-md-4">
                <h2>Now serving</h2>
                <ul id="nowServing" class="list-group mb-4"></ul>
                <h2>Waiting</h2>
                <ul id="waiting" class="list-inline fs-3"></ul>
            </div>
            <div id="advert" class="col-md-8 text-center"></div>
        </div>
    </div>
    <script src="<%= ResolveUrl("~/node_modules/jquery/dist/jquery.min.js") %>"></script>
    <script src="<%= ResolveUrl("~/node_modules/signalr/jquery.signalR.min.js") %>"></script>
    <script src="<%= ResolveUrl("~/signalr/hubs") %>"></script>
    <script src="<%= ResolveUrl("~/js/display.js") %>"></script>
</asp:Content>
