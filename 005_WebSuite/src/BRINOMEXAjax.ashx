<%@ WebHandler Language="C#" Class="WebSuite.BRINOMEXAjax" %>
