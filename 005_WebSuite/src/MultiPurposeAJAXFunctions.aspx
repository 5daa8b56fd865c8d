<%@ Page Language="C#" Inherits="WebSuite.MultiPurposeAJAXFunctions" AutoEventWireup="false" %>
