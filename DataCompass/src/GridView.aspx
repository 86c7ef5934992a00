<%@ Page Language="vb" AutoEventWireup="false" CodeBehind="RunQuery.aspx.vb" Inherits="DataCompass.GridView" %>
<html>
<head><title>DataCompass</title>
<style>
.tblhead { background:#D6E0F0; font:bold 11px Arial; color:#000000; }
.tdtext, .tdtext2 { font:11px Arial; }
.menuicon { vertical-align:middle; }
</style>
<script language="javascript">
function drill(u, n, a) {
    var f = document.forms[0];
    f.txtQueryNew.value = '';
    f.txtDrillAction.value = a;
    f.txtDrillDim.value = u;
    f.txtDrillNum.value = n;
    f.submit();
}
function drilldown(u, n) { drill(u, n, 'down'); }
function drillup(u, n) { drill(u, n, 'up'); }
function drilldown2(u, n) { drill(u, n, 'down2'); }
function drillup2(u, n) { drill(u, n, 'up2'); }
function keepQuery() {
    var q = document.forms[0].txtQuery.value;
    try { if (q != '') parent.frames['fraLogo'].frmGridHeader.SetSession('mdxx', q, function (r) { }); } catch (e) { }
}
</script>
</head>
<body onload="keepQuery()" style="margin:4px;overflow:auto">
<form id="Form1" method="post" runat="server">
<input type="hidden" id="txtDrillAction" runat="server" />
<input type="hidden" id="txtDrillNum" runat="server" />
<input type="hidden" id="txtDrillDim" runat="server" />
<input type="hidden" id="txtData" runat="server" />
<input type="hidden" id="txtQueryNew" runat="server" />
<input type="hidden" id="txtQuery" runat="server" />
<input type="hidden" id="hDims" runat="server" />
<input type="hidden" id="txtTotal" runat="server" />
<asp:Literal id="litFilter" runat="server" Text="<b>Filter:</b> " /><asp:Label id="lblFilter" runat="server" />
<asp:Label id="lblDrillUp" runat="server" />
<div style="overflow:auto"><asp:Label id="lblGrid" runat="server" /></div>
</form>
</body>
</html>
