<%@ Page Language="C#" Inherits="WebSuite.ServerEngines_ActEngine" AutoEventWireup="false" %>
