<%@ Page Language="vb" AutoEventWireup="false" CodeBehind="frmGridHeader.aspx.vb" Inherits="DataCompass.frmGridHeader" %>
<html>
<head><title>Top Bar</title>
<style>
body { margin:0; font:11px Arial; background:#E8EEF7; }
.title { font:bold 16px Arial; padding:6px; }
.tb a { margin-right:8px; }
</style>
<script language="javascript">
var strSrv = '<%= HttpUtility.JavaScriptStringEncode(Request("srv")) %>';
var strDb = '<%= HttpUtility.JavaScriptStringEncode(Request("db")) %>';
var strCube = '<%= HttpUtility.JavaScriptStringEncode(Request("cube")) %>';
function grid() { return parent.frames['fraGrid'].document.forms[0]; }
// The query shown in the grid frame
function currentQuery() { try { return grid().txtQuery.value; } catch (e) { return ''; } }
// Opens a dialog page with ?srv&db&cube&mdx (db, cube: space as _; mdx: & as ___)
function openDialog(page, extra) {
    var q = currentQuery();
    if (q == '') { alert('Run a query first.'); return; }
    var u = page + '?srv=' + encodeURIComponent(strSrv) + '&db=' + encodeURIComponent(strDb.replace(/ /g, '_')) +
        '&cube=' + encodeURIComponent(strCube.replace(/ /g, '_')) + '&mdx=' + encodeURIComponent(q.replace(/&/g, '___')) + (extra || '');
    window.open(u, 'dialog', 'width=560,height=480,scrollbars=yes,resizable=yes');
}
// The exception dialog also wants the dimensions on the axes
function openException() {
    var t = parent.frames['fraTree'];
    openDialog('frmException.aspx', '&sel_cols=' + encodeURIComponent(t.names('lstColumns')) + '&sel_rows=' + encodeURIComponent(t.names('lstRows')));
}
// Export and print take the query as a post
function postDialog(page) {
    var f = document.getElementById('frmPost');
    f.txtQuery.value = currentQuery();
    try { f.txtTotal.value = grid().txtTotal.value; } catch (e) { }
    f.action = page;
    window.open('', 'postdialog', 'width=700,height=520,scrollbars=yes,resizable=yes');
    f.submit();
}
function openPage(page) {
    window.open(page + '?srv=' + encodeURIComponent(strSrv) + '&db=' + encodeURIComponent(strDb) + '&cube=' + encodeURIComponent(strCube), 'dialog', 'width=560,height=480,scrollbars=yes,resizable=yes');
}
// Totals: 0 none, 1 rows, 2 columns, 3 both
function setTotal(v) { var g = grid(); g.txtTotal.value = v; g.txtQueryNew.value = ''; g.txtDrillAction.value = ''; g.submit(); }
</script>
</head>
<body>
<form id="Form1" method="post" runat="server">
<div class="title">Merlin Data Compass &nbsp; <asp:Label id="lblCubeName" runat="server" /></div>
<div style="padding:0 6px"><asp:Label id="lblUpdateDate" runat="server" /> &nbsp; <asp:Label id="lblInfo" runat="server" /></div>
<div class="tb" style="padding:6px">
<% If ViewAnalysis() Then %><a href="javascript:openPage('frmOpenAnalysis.aspx')">Open</a><% End If %>
<% If SaveAnalysis() Then %><a href="javascript:openDialog('frmSaveAnalysis.aspx')">Save</a><% End If %>
<a href="javascript:openDialog('frmExpand.aspx')">Expand</a>
<a href="javascript:openDialog('frmCollapse.aspx')">Collapse</a>
<a href="javascript:openDialog('frmDrillDown.aspx')">Drill down</a>
<a href="javascript:openDialog('frmDrillUp.aspx')">Drill up</a>
<a href="javascript:openDialog('frmEliminate.aspx')">Eliminate</a>
<a href="javascript:openDialog('frmIsolate.aspx')">Isolate</a>
<a href="javascript:openDialog('frmSorting.aspx')">Sort</a>
<a href="javascript:openException()">Exceptions</a>
<a href="javascript:openDialog('frmChart.aspx')">Chart</a>
<a href="javascript:openDialog('frmTreeView.aspx')">Tree view</a>
<% If AllowExport() Then %><a href="javascript:postDialog('frmExport.aspx')">Export</a><% End If %>
<% If AllowPrint() Then %><a href="javascript:postDialog('frmPrint2.aspx')">Print</a><% End If %>
<% If AllowCreateCube() Then %><a href="javascript:openPage('frmCreateCube.aspx')">Create cube</a><% End If %>
<% If ChangeProfile() Then %><a href="javascript:openPage('frmPreferences.aspx')">Preferences</a><% End If %>
Totals: <select onchange="setTotal(this.value)"><option value="0">none</option><option value="1">rows</option><option value="2">columns</option><option value="3">both</option></select>
</div>
</form>
<form id="frmPost" method="post" target="postdialog" action="frmExport.aspx">
<input type="hidden" name="txtQuery" /><input type="hidden" name="txtTotal" />
</form>
</body>
</html>
