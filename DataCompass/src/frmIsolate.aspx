<%@ Page Language="vb" AutoEventWireup="false" CodeBehind="frmIsolate.aspx.vb" Inherits="DataCompass.frmIsolate" %>
<html>
<head><title>Isolate</title>
<script type="text/javascript" src="dialog.js"></script>
</head>
<body onload="toGrid()">
<form id="Form1" method="post" runat="server">
<h4>Isolate</h4>
<asp:ListBox id="lstRows" runat="server" SelectionMode="Multiple" Rows="12" Width="320px"></asp:ListBox><br>
<asp:Label id="lblMessage" runat="server" ForeColor="Red"></asp:Label><br>
<asp:ImageButton id="btnOk" runat="server" ImageUrl="images2/b_continue.gif" AlternateText="OK"></asp:ImageButton><% If btnOk.Visible Then %><label for="btnOk">OK</label><% End If %>
<input type="button" value="Cancel" onclick="window.close()">
<input type="hidden" id="txtMDX" runat="server">
</form>
</body>
</html>
