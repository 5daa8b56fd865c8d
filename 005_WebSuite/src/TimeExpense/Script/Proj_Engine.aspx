<%@ Page Language="C#" Inherits="WebSuite.ServerEngines_getProjects" AutoEventWireup="false" %>
