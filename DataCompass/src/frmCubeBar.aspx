<%@ Page Language="vb" AutoEventWireup="false" CodeBehind="frmCubeBar.aspx.vb" Inherits="DataCompass.frmCubeBar" %>
<html>
<head><title>Cube</title></head>
<body style="margin:0;font:12px Arial;background:#E8EEF7">
<table width="100%" cellpadding="4"><tr>
<td>Cube: <b><asp:Label id="lblCube" runat="server" /></b></td>
<td>Company: <asp:Label id="lblComp" runat="server" /></td>
<td>Server: <asp:Label id="lblSrv" runat="server" /></td>
<td>Catalog: <asp:Label id="lblDb" runat="server" /></td>
</tr></table>
</body>
</html>
