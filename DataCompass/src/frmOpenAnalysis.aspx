<%@ Page Language="vb" AutoEventWireup="false" CodeBehind="frmOpenAnalysis.aspx.vb" Inherits="DataCompass.frmOpenAnalysis" %>
<html>
<head><title>Open analysis</title>
<script type="text/javascript">
function keep(name, value) {
  try {
    var x = new XMLHttpRequest();
    x.open('POST', 'ajax/DataCompass.frmGridHeader,DataCompass.ashx', false);
    x.setRequestHeader('Content-Type', 'application/json; charset=utf-8');
    x.send(JSON.stringify({ m: 'SetSession', a: [name, value] }));
  } catch (e) { }
}
window.onload = function () {
  if (typeof strServer == 'undefined' || strServer == '') return;
  keep('mdxx', strMdx); keep('strCols', strCols); keep('strRows', strRows); keep('strSlic', strSlic);
  keep('strLevs', strActiveDimension); keep('back', '1');
  document.getElementById('txtSrv').value = strServer;
  document.getElementById('txtDb').value = strDatabase;
  document.getElementById('txtCube').value = strCube;
  document.getElementById('txtMdx').value = strMdx;
  var f = document.forms[0];
  f.action = 'frmStartSession.aspx';
  // opened as a dialog from the frames: the analysis opens in the main window
  if (window.opener && !window.opener.closed) { window.opener.top.name = 'dcMain'; f.target = 'dcMain'; }
  f.submit();
  if (f.target == 'dcMain') window.close();
};
</script>
</head>
<body>
<form id="Form1" method="post" runat="server">
<p><asp:Label id="lblMessage" runat="server" /></p>
<asp:DataGrid id="dtgData" runat="server" AllowPaging="True" PageSize="10" AutoGenerateColumns="False" CellPadding="3">
<PagerStyle Visible="False" />
<Columns>
<asp:TemplateColumn HeaderText=""><ItemTemplate><%# Container.DataItem(0) %></ItemTemplate></asp:TemplateColumn>
<asp:TemplateColumn HeaderText="&lt;center&gt;&lt;img src=&quot;images2/folder-white-border.gif&quot;&gt;&lt;/center&gt;"><ItemTemplate><%# Container.DataItem(1) %></ItemTemplate></asp:TemplateColumn>
<asp:TemplateColumn HeaderText="Name"><ItemTemplate><%# Container.DataItem(2) %></ItemTemplate></asp:TemplateColumn>
<asp:TemplateColumn HeaderText="Type"><ItemTemplate><%# Container.DataItem(3) %></ItemTemplate></asp:TemplateColumn>
<asp:TemplateColumn HeaderText="Creation Date"><ItemTemplate><%# Container.DataItem(4) %></ItemTemplate></asp:TemplateColumn>
<asp:TemplateColumn HeaderText="Created By"><ItemTemplate><%# Container.DataItem(5) %></ItemTemplate></asp:TemplateColumn>
<asp:TemplateColumn HeaderText="Delete"><ItemTemplate><%# Container.DataItem(6) %></ItemTemplate></asp:TemplateColumn>
</Columns>
</asp:DataGrid>
<p><asp:LinkButton id="btnStart" runat="server" Text="&lt;&lt; First" />
<asp:LinkButton id="btnBack" runat="server" Text="&lt; Back" />
<asp:Label id="lblRange" runat="server" />
<asp:LinkButton id="btnNext" runat="server" Text="Next &gt;" />
<asp:LinkButton id="btnEnd" runat="server" Text="Last &gt;&gt;" /></p>
<input type="hidden" id="txtPage" runat="server" value="0" />
<div style="display:none">
<asp:TextBox id="txtSrv" runat="server" /><asp:TextBox id="txtDb" runat="server" />
<asp:TextBox id="txtCube" runat="server" /><asp:TextBox id="txtMdx" runat="server" />
</div>
</form>
</body>
</html>
