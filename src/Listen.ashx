<%@ WebHandler Language="C#" Class="LineQueueTicketingDisplay.Listen" %>
