<%@ Application Language="C#" Inherits="LineQueueTicketingDisplay.Global_asax" %>
