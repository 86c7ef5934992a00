<%@ Page Language="vb" AutoEventWireup="false" CodeBehind="frmPreferences.aspx.vb" Inherits="DataCompass.frmPreferences" %>
<html>
<head><title>Preferences</title>
<script type="text/javascript">
function checkInput(e) {
  var k = e.keyCode || e.which;
  return (k >= 48 && k <= 57) || (k >= 96 && k <= 105) || k == 8 || k == 9 || k == 46 || (k >= 35 && k <= 40);
}
</script>
</head>
<body>
<form id="Form1" method="post" runat="server">
<table>
<tr><td><asp:CheckBox id="chkEmptyRow" runat="server" Text="Hide empty rows" /></td></tr>
<tr><td><asp:CheckBox id="chkEmptyCol" runat="server" Text="Hide empty columns" /></td></tr>
<tr><td>Round to decimals: <asp:TextBox id="txtDecimal" runat="server" MaxLength="2" Columns="3" /></td></tr>
<tr><td><asp:ImageButton id="btnSave" runat="server" ImageUrl="images2/b_save.gif" AlternateText="Save" /><label for="btnSave">Save</label>
<asp:ImageButton id="btnCancel" runat="server" ImageUrl="images2/b_close.gif" AlternateText="Cancel" /><label for="btnCancel">Cancel</label></td></tr>
</table>
<input type="hidden" id="Hidden1" runat="server" />
<input type="hidden" id="txtQuery" runat="server" />
<input type="hidden" id="txtTotal" runat="server" />
<div><%= sVersion %></div>
</form>
</body>
</html>
