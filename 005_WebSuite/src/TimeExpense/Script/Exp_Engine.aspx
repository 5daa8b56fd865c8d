<%@ Page Language="C#" Inherits="WebSuite.ServerEngines_ExpEngine" AutoEventWireup="false" %>
