<%@ Page Language="C#" AutoEventWireup="true" CodeBehind="Logout.aspx.vb" Inherits="LineQueueTicketingDisplay.Logout" %>
