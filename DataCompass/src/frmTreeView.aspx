<%@ Page Language="vb" AutoEventWireup="false" CodeBehind="frmTreeView.aspx.vb" Inherits="DataCompass.frmTreeView" %>
<html>
<head><title>Tree View</title>
<style>.menu { font:11px Arial; } body { font:11px Arial; }</style>
<script language="javascript">
function ob_wk(id, s) {
    var d = document.getElementById('Div' + id), i = document.getElementById('Img' + id);
    var open = d.style.display != 'none';
    d.style.display = open ? 'none' : 'block';
    i.src = open ? 'images2/addsymbol.gif' : 'images2/subtractsymbol.gif';
}
</script>
</head>
<body>
<form id="Form1" method="post" runat="server">
<input type="hidden" id="txtQuery" runat="server" />
<input type="hidden" id="txtQueryNew" runat="server" />
<input type="hidden" id="txtColumn" runat="server" />
<input type="hidden" id="txtRow" runat="server" />
<input type="hidden" id="txtLevels" runat="server" />
<input type="hidden" id="txtCurrentLevel" runat="server" />
<asp:Label id="lblTree" runat="server" />
</form>
</body>
</html>
