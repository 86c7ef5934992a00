<%@ Page Language="vb" AutoEventWireup="false" CodeBehind="frmSorting.aspx.vb" Inherits="DataCompass.frmSorting" %>
<html>
<head><title>Sort</title>
<script type="text/javascript" src="dialog.js"></script>
</head>
<body onload="toGrid()">
<form id="Form1" method="post" runat="server">
<h4>Sort</h4>
<asp:DropDownList id="drpRows" runat="server" Width="320px"></asp:DropDownList><br>
<asp:RadioButton id="rdbAsc" runat="server" GroupName="Order" Text="Ascending" Checked="True"></asp:RadioButton>
<asp:RadioButton id="rdbDes" runat="server" GroupName="Order" Text="Descending"></asp:RadioButton><br>
<asp:Label id="lblMessage" runat="server" ForeColor="Red"></asp:Label><br>
<asp:ImageButton id="btnOk" runat="server" ImageUrl="images2/b_continue.gif" AlternateText="OK"></asp:ImageButton><% If btnOk.Visible Then %><label for="btnOk">OK</label><% End If %>
<input type="button" value="Cancel" onclick="window.close()">
</form>
</body>
</html>
