<%@ Page Language="vb" AutoEventWireup="false" CodeBehind="Register.aspx.vb" Inherits="DataCompass.RegisterServer" %>
<html>
<head><title>Register OLAP server</title></head>
<body>
<form id="myForm1" method="post" runat="server">
<asp:Panel id="pnlMain" runat="server">
<asp:Label id="lblMessage" runat="server" />
<table>
<tr><td>OLAP server</td><td><asp:TextBox id="txtOLAPServer" runat="server" /></td></tr>
<tr><td>Display name</td><td><asp:TextBox id="txtDisplayName" runat="server" /></td></tr>
<tr><td></td><td><asp:CheckBox id="chkAccess" runat="server" Text="Everyone may use this server" /></td></tr>
<tr><td></td><td><asp:Button id="btnRegister" runat="server" Text="Register" /></td></tr>
</table>
<asp:DataGrid id="dgServers" runat="server" />
</asp:Panel>
<div><%= sVersion %></div>
</form>
</body>
</html>
