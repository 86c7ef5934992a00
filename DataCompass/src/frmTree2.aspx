<%@ Page Language="vb" AutoEventWireup="false" CodeBehind="frmTree2.aspx.vb" Inherits="DataCompass.frmTree2" %>
<html>
<head><title>Dimensions</title></head>
<body style="font:12px Arial">
<form id="Form1" method="post" runat="server">
Dimensions<br /><asp:ListBox id="lstDimentions" runat="server" Rows="6" Width="280" /><br />
Columns<br /><asp:ListBox id="lstColumns" runat="server" Rows="4" Width="280" /><br />
Rows<br /><asp:ListBox id="lstRows" runat="server" Rows="4" Width="280" /><br />
Slicer<br /><asp:ListBox id="lstSlice" runat="server" Rows="4" Width="280" />
</form>
</body>
</html>
