<%@ Page Language="vb" AutoEventWireup="false" CodeBehind="frmError.aspx.vb" Inherits="DataCompass.frmError" %>
<html>
<head><title>Merlin Data Compass - Error</title></head>
<body>
<form id="myForm1" runat="server">
<asp:Panel ID="pnlMain" runat="server">
<p>An error occurred and your session has been closed.</p>
<p><a href="Default.aspx">Start again</a></p>
</asp:Panel>
</form>
</body>
</html>
