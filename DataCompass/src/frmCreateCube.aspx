<%@ Page Language="vb" AutoEventWireup="false" CodeBehind="frmCreateCube.aspx.vb" Inherits="DataCompass.frmCreateCube" %>
<html>
<head><title>Create local cube</title>
<script type="text/javascript">
function DownloadCube() { document.getElementById('hdnDld').value = '1'; document.getElementById('Form1').submit(); }
</script>
</head>
<body>
<form id="Form1" method="post" runat="server">
<input type="hidden" id="hdnDld" runat="server" />
<input type="hidden" id="txtFileName" runat="server" />
<p><asp:Label id="Label1" runat="server" Text="Choose a format for each measure of the local cube." /></p>
<asp:Panel id="pnlMeasures" runat="server" />
<asp:Panel id="pnlDownload" runat="server" Visible="False">
<asp:ImageButton id="btnCancel2" runat="server" ImageUrl="images2/b_close.gif" AlternateText="Close" /><label for="btnCancel2">Close</label>
</asp:Panel>
<p><asp:Label id="lblMessage" runat="server" /></p>
<asp:ImageButton id="btnCancel" runat="server" ImageUrl="images2/b_close.gif" AlternateText="Cancel" /><label for="btnCancel">Cancel</label>
</form>
</body>
</html>
