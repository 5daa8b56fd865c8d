<%@ Page Language="C#" Inherits="WebSuite.ServerEngines_empVen" AutoEventWireup="false" %>
