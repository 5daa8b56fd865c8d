<%@ Page Language="C#" AutoEventWireup="false" Inherits="WebSuite.ChartOfAccounts_ChartOfAccounts" %>
<html><head runat="server"><title>ChartOfAccounts_ChartOfAccounts</title></head><body><form id="form1" runat="server">
<asp:Panel ID="pnlToolBar" runat="server" />
<asp:LinkButton ID="LnkHelp" runat="server" Text="Help" />
<asp:LinkButton ID="lnkPrint" runat="server" Text="Print" />
<asp:LinkButton ID="lnkMerge" runat="server" Text="Merge" />
<asp:LinkButton ID="lnkDelete" runat="server" Text="Delete" />
<asp:LinkButton ID="lnkUpdate" runat="server" Text="Update" />
<asp:LinkButton ID="lnkSave" runat="server" Text="Save" />
<asp:LinkButton ID="LnkNew" runat="server" Text="New" />
<asp:LinkButton ID="lnkSortByAccountID" runat="server" Text="SortByAccountID" />
<asp:LinkButton ID="lnkSortByAccountName" runat="server" Text="SortByAccountName" />
<asp:Panel ID="pnlAccountEdit" runat="server" />
<asp:Label ID="Label10" runat="server" />
<asp:Label ID="Label1" runat="server" />
<asp:DropDownList ID="DDAcctype" runat="server" AutoPostBack="true" />
<asp:Label ID="Label2" runat="server" />
<asp:TextBox ID="txtaccname" runat="server" />
<asp:Label ID="lblNewGroupID" runat="server" />
<asp:TextBox ID="txtaccno" runat="server" />
<asp:Label ID="lblCardNumber" runat="server" />
<asp:TextBox ID="txtCardNumber" runat="server" />
<asp:Label ID="lblTaxLine" runat="server" />
<asp:TextBox ID="txtTaxLine" runat="server" />
<asp:Label ID="Label3" runat="server" />
<asp:DropDownList ID="DDSubAcctOf" runat="server" />
<asp:Label ID="Label6" runat="server" />
<asp:CheckBox ID="chkinactive" runat="server" />
<asp:Label ID="Label7" runat="server" />
<asp:TextBox ID="txtaccDescrpsn" runat="server" />
<asp:Panel ID="pnlOpeningBalance" runat="server">
<asp:Label ID="Label4" runat="server" />
<asp:Label ID="Label5" runat="server" />
<asp:TextBox ID="txtaccBlnc" runat="server" />
<asp:TextBox ID="txtBalanceDate" runat="server" />
</asp:Panel>
<asp:Panel ID="pnlAccountTree" runat="server" />
<asp:Label ID="Label8" runat="server" />
<asp:TreeView ID="TreeView1" runat="server" />
<asp:HiddenField ID="txtDecPlaces" runat="server" />
<asp:HiddenField ID="currentDateString" runat="server" />
<asp:HiddenField ID="hdnAccountNo" runat="server" />
<asp:HiddenField ID="hdnMAccount1" runat="server" />
<asp:HiddenField ID="hdnMAccount2" runat="server" />
<asp:HiddenField ID="hdnSortExp" runat="server" />
<asp:HiddenField ID="hdnSortExpIcon" runat="server" />
<asp:HiddenField ID="hdnScrollPos" runat="server" />
</form></body></html>
