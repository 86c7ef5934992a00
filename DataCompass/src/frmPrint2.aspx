<%@ Page Language="vb" AutoEventWireup="false" CodeBehind="frmPrint2.aspx.vb" Inherits="DataCompass.frmPrint2" %>
<html>
<head><title>Print</title>
<style type="text/css" media="print">.noprint { display: none; }</style>
</head>
<body>
<form id="Form1" method="post" runat="server">
<input type="hidden" id="txtQuery" runat="server" />
<p class="noprint"><asp:ImageButton id="btnPrint" runat="server" ImageUrl="images2/arrow.gif" AlternateText="Print" OnClientClick="window.print(); return false;" /><label for="btnPrint">Print</label>
<asp:ImageButton id="btnCancel" runat="server" ImageUrl="images2/b_close.gif" AlternateText="Cancel" /><label for="btnCancel">Cancel</label></p>
<asp:Label id="lblGrid" runat="server" />
<div class="noprint"><%= sVersion %></div>
</form>
</body>
</html>
