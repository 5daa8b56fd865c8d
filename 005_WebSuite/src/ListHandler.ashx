<%@ WebHandler Language="C#" Class="WebSuite.ListHandler" %>
