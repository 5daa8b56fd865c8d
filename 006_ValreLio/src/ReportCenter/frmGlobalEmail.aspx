<%@ Page Language="C#" Inherits="ValreLio.GlobalEmail" %>
<html><head runat="server"><title>E-mail</title>
<script type="text/javascript">
function CheckBeforeSend() { document.getElementById('hdnEmailSendTo').value = document.getElementById('txtTo').value; }
function callValidateEmails() {
  var sep = document.getElementById('hdnEmailSeperator').value || ';', ids = ['txtTo', 'txtCC', 'txtBCC'];
  for (var i = 0; i < ids.length; i++) {
    var list = document.getElementById(ids[i]).value.split(sep);
    for (var j = 0; j < list.length; j++) {
      var a = list[j].replace(/^\s+|\s+$/g, '');
      if (a != '' && !/^[^@\s]+@[^@\s]+$/.test(a)) { alert('Invalid e-mail address: ' + a); return false; }
    }
  }
  return true;
}
function CheckAfterSend(w, to) { alert('Mail sent to ' + to); w.close(); }
function InitiateBatchEmailWindows() { }
function StoreState(id) {
  var h = document.getElementById('DynamicCheckBoxState'), list = h.value == '' ? [] : h.value.split('*'), i = list.indexOf(id);
  if (document.getElementById(id).checked) { if (i >= 0) list.splice(i, 1); } else if (i < 0) list.push(id);
  h.value = list.join('*');
}
function GetItems(box, e, key, all) { }
function hideListbox(list, box) { document.getElementById(list).style.display = 'none'; }
function RefreshOpener() { document.forms[0].submit(); }
</script></head>
<body><form id="form1" runat="server">
<asp:Panel ID="Panel1" runat="server">
  <asp:Label ID="lblTo" runat="server" Text="To" /> <asp:TextBox ID="txtTo" runat="server" /><br />
  <select id="lstMatch" size="5" style="display:none"></select>
  <asp:Label ID="lblCC" runat="server" Text="CC" /> <asp:TextBox ID="txtCC" runat="server" /><br />
  <asp:Label ID="lblBCC" runat="server" Text="BCC" /> <asp:TextBox ID="txtBCC" runat="server" /><br />
  <asp:Label ID="lblSubject" runat="server" Text="Subject" /> <asp:TextBox ID="txtSubject" runat="server" /><br />
  <asp:Label ID="lblAttachment" runat="server" Text="Attachment" /> <asp:TextBox ID="txtAttachment" runat="server" />
  <asp:Label ID="lblAttachmentHyperLinked" runat="server" /><br />
  <asp:CheckBox ID="chkSendInvAttachmentAsZip" runat="server" Text="Send attachments as one zip file" />
  <asp:Panel ID="pnlUserAttachments" runat="server" />
  <asp:TextBox ID="txtMessage" runat="server" TextMode="MultiLine" Rows="10" Columns="60" />
</asp:Panel>
<asp:Panel ID="pnlBottom" runat="server">
  <asp:LinkButton ID="lnkSend" runat="server" Text="Send" /> <asp:LinkButton ID="lnkAttach" runat="server" Text="Attach" />
  <asp:LinkButton ID="lnkCancel" runat="server" Text="Cancel" /> <asp:LinkButton ID="lnkHelp" runat="server" Text="Help" />
</asp:Panel>
<asp:HiddenField ID="hdnEmailSeperator" runat="server" /><asp:HiddenField ID="AttachmentTempName" runat="server" />
<asp:HiddenField ID="DynamicCheckBoxState" runat="server" /><asp:HiddenField ID="hdnEmailSendTo" runat="server" />
<asp:HiddenField ID="hdnChangeInMailMsg" runat="server" Value="false" /><asp:HiddenField ID="hdnFormPosted" runat="server" />
</form></body></html>
