<%@ Page Language="C#" Inherits="ValreLio.FileAttach_UploadFile" %>
<html><head runat="server"><title>Attach File</title></head>
<body><form id="form1" runat="server" enctype="multipart/form-data">
<asp:Panel ID="pnlAttachFile" runat="server">
  <asp:Label ID="Label1" runat="server" Text="File:" /> <input id="myFile" type="file" runat="server" /><br />
  <asp:Label ID="Label2" runat="server" />
  <asp:Panel ID="pnlWait" runat="server"><asp:Label ID="lblUploadStatus" runat="server" /><asp:Label ID="lblWaitStatus" runat="server" Text="Uploading..." /></asp:Panel>
  <asp:Button ID="cmdAttach" runat="server" Text="Attach" /> <asp:Button ID="cmdCancel" runat="server" Text="Cancel" />
</asp:Panel>
<asp:Panel ID="pnlAddLink" runat="server">
  <asp:Label ID="lblLinkFile" runat="server" Text="Link:" /> <asp:TextBox ID="txtAddLink" runat="server" /><br />
  <asp:Label ID="lblDescription" runat="server" Text="Description:" /> <asp:TextBox ID="txtDescription" runat="server" /><br />
  <asp:Label ID="lblStatus" runat="server" />
  <asp:Button ID="btnSaveLink" runat="server" Text="Save" /> <asp:Button ID="btnCloseLink" runat="server" Text="Close" />
</asp:Panel>
</form></body></html>
