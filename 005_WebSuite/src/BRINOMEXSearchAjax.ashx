<%@ WebHandler Language="C#" Class="WebSuite.BRINOMEXSearchAjax" %>
