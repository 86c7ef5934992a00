<%@ Page Language="vb" AutoEventWireup="false" CodeBehind="frmLogoff.aspx.vb" Inherits="DataCompass.frmLogoff" %>
<html>
<head><title>Merlin Data Compass - Log off</title></head>
<body>
<form id="myForm1" runat="server">
<asp:Panel ID="pnlMain" runat="server">
<p>You have been logged off Merlin Data Compass.</p>
<p><a href="AppActivation.aspx">Log on again</a></p>
</asp:Panel>
<p><small>Version <%= sVersion %></small></p>
</form>
</body>
</html>
