<%@ Page Language="vb" AutoEventWireup="false" CodeBehind="frmChart.aspx.vb" Inherits="DataCompass.frmChart" %>
<html>
<head><title>Chart</title>
<script type="text/javascript">
function outChart(page) { var f = document.getElementById('frmPics'); f.action = page; f.submit(); }
</script>
</head>
<body>
<form id="Form1" method="post" runat="server">
<input type="hidden" id="txtQuery" runat="server" />
<asp:Literal id="litFilter" runat="server" Text="<b>Filter criteria:</b> " /><asp:Label id="lblFilter" runat="server" />
<asp:Panel id="pnlChart" runat="server" />
</form>
<form id="frmPics" method="post" target="_blank" action="frmExport.aspx">
<input type="hidden" name="txtQuery" value="Pics" />
<a href="javascript:outChart('frmExport.aspx')">Export</a> | <a href="javascript:outChart('frmPrint2.aspx')">Print</a> | <a href="javascript:window.close()">Close</a>
</form>
</body>
</html>
