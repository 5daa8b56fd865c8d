<%@ Page Language="C#" Inherits="ValreLio.wbFrmLogin" %>
