<%@ Page Language="C#" AutoEventWireup="false" Inherits="WebSuite.ClassList" %>
<html><head runat="server"><title>ClassList</title></head><body><form id="form1" runat="server">
<asp:HiddenField ID="hdnFromProject" runat="server" />
<asp:LinkButton ID="lnkHelpClassList" runat="server" Text="HelpClassList" />
<asp:LinkButton ID="lnkCloseClassList" runat="server" Text="CloseClassList" />
<asp:DataGrid ID="gridClassList" runat="server" AutoGenerateColumns="false" AllowSorting="true" ShowFooter="true"><Columns>
<asp:TemplateColumn HeaderText="Class" SortExpression="ClassName"><ItemTemplate><asp:Label ID="lblClassID" runat="server" Text='<%# Eval("ClassID") %>' Visible="false" /><asp:Label ID="lblClassName" runat="server" Text='<%# Eval("ClassName") %>' /></ItemTemplate><EditItemTemplate><asp:Label ID="lblClassID" runat="server" Text='<%# Eval("ClassID") %>' Visible="false" /><asp:TextBox ID="txtEditClassName" runat="server" Text='<%# Eval("ClassName") %>' /></EditItemTemplate><FooterTemplate><asp:TextBox ID="txtNewClassName" runat="server" /></FooterTemplate></asp:TemplateColumn>
<asp:TemplateColumn HeaderText="Inactive" SortExpression="InActive"><ItemTemplate><%# Eval("InActive") %></ItemTemplate><EditItemTemplate><asp:CheckBox ID="chkEditInActive" runat="server" Checked='<%# !(Eval("InActive") is DBNull) && Convert.ToBoolean(Eval("InActive")) %>' /></EditItemTemplate><FooterTemplate><asp:CheckBox ID="chkNewInActive" runat="server" /></FooterTemplate></asp:TemplateColumn>
<asp:EditCommandColumn EditText="Edit" UpdateText="Update" CancelText="Cancel" />
<asp:TemplateColumn><ItemTemplate><asp:LinkButton ID="imgClassDeleteButton" runat="server" CommandName="Delete" Text="Delete" /></ItemTemplate><FooterTemplate><asp:LinkButton ID="lnkInsert" runat="server" CommandName="Insert" Text="Add" /></FooterTemplate></asp:TemplateColumn>
</Columns></asp:DataGrid>
</form></body></html>
