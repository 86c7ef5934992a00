<%@ Page Language="vb" AutoEventWireup="false" CodeBehind="AppActivation.aspx.vb" Inherits="DataCompass.AppActivation" %>
<html>
<head><title>Merlin Data Compass - Activation</title></head>
<body>
<form id="myForm1" runat="server">
  <h3>Activate Merlin Data Compass</h3>
  <p><asp:Label ID="lblStatus" runat="server" /></p>
  <p><asp:Label ID="lblMessage" runat="server" /></p>
  <asp:Panel ID="pnlMain" runat="server">
    <table>
      <tr><td>E-mail address</td><td><asp:TextBox ID="CustomerEmail" runat="server" /></td></tr>
      <tr><td>Activation key</td><td><asp:TextBox ID="txtActivationCode" runat="server" /></td></tr>
      <tr><td></td><td><asp:Button ID="btnActivate" runat="server" Text="Activate" /></td></tr>
    </table>
  </asp:Panel>
  <p style="font-size:smaller">Version <%= sVersion %></p>
</form>
</body>
</html>
