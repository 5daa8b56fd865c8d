<%@ Page Language="C#" Inherits="ValreLio.ContextReportLanding" %>
<html><head runat="server"><title>Report</title></head>
<body><form id="form1" runat="server"></form></body></html>
