<%@ Page Language="vb" AutoEventWireup="false" CodeBehind="frmCreateCube2.aspx.vb" Inherits="DataCompass.frmCreateCube2" %>
<html>
<head><title>Create local cube</title></head>
<body>
<form id="Form1" method="post" runat="server">
<input type="hidden" id="hdnDld" runat="server" />
<p><asp:Label id="Label1" runat="server" Text="Choose a format for each measure of the local cube." /></p>
<p><asp:Label id="lblMessage" runat="server" /></p>
<asp:Panel id="pnlMeasures" runat="server" />
</form>
</body>
</html>
