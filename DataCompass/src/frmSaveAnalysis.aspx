<%@ Page Language="vb" AutoEventWireup="false" CodeBehind="frmSaveAnalysis.aspx.vb" Inherits="DataCompass.frmSaveAnalysis" %>
<html>
<head><title>Save analysis</title>
<script type="text/javascript">
function ValidateForm() {
  if (document.getElementById('txtName').value.replace(/\s+/g, '') == '') { alert('Please enter a name for the analysis.'); return false; }
  return true;
}
</script>
</head>
<body>
<form id="Form1" method="post" runat="server">
<asp:ValidationSummary id="vsMain" runat="server" />
<p><asp:Literal id="lblMessage" runat="server" /></p>
<asp:Panel id="pnlData" runat="server">
<table>
<tr><td>Name</td><td><asp:TextBox id="txtName" runat="server" MaxLength="50" /></td></tr>
<tr><td>Description</td><td><asp:TextBox id="txtDescription" runat="server" TextMode="MultiLine" Rows="3" /></td></tr>
<tr><td></td><td><asp:CheckBox id="chkShared" runat="server" Text="Shared with every user" /></td></tr>
</table>
</asp:Panel>
<asp:ImageButton id="btnSave" runat="server" ImageUrl="images2/b_save.gif" AlternateText="Save" /><label for="btnSave">Save</label>
<asp:ImageButton id="btnCancel" runat="server" ImageUrl="images2/b_close.gif" AlternateText="Cancel" /><label for="btnCancel">Cancel</label>
<div><%= sVersion %></div>
</form>
</body>
</html>
