<%@ Page Language="vb" AutoEventWireup="false" CodeBehind="frmLoadCUBFile.aspx.vb" Inherits="DataCompass.frmLoadCUBFile" %>
<html>
<head><title>Cube files</title>
<script type="text/javascript">
function SetAction(action, file) { document.getElementById('htxtFile').value = file; document.forms[0].submit(); }
function ob_wk(id, s) { var e = document.getElementById(id); if (e) e.style.display = (e.style.display == 'none') ? '' : 'none'; }
function updatedb(i) { }
</script>
</head>
<body>
<form id="Form1" method="post" enctype="multipart/form-data" runat="server">
<input type="hidden" id="htxtFile" runat="server" />
<p><asp:Label id="lblTitle" runat="server" Text="Open a cube" />
<asp:DropDownList id="drpServers" runat="server" AutoPostBack="True" /></p>
<asp:Label id="lblTree" runat="server" />
<asp:Label id="lblGrid" runat="server" />
<asp:Panel id="pnlCUBUpload" runat="server">
<input type="file" id="fileCUB" runat="server" />
<asp:Button id="btnAddCUBFile" runat="server" Text="Add cube file" />
</asp:Panel>
<div><%= sVersion %></div>
</form>
</body>
</html>
