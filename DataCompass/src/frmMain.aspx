<%@ Page Language="vb" AutoEventWireup="false" CodeBehind="frmMain.aspx.vb" Inherits="DataCompass.frmMain" %>
<%@ Register TagPrefix="anthem" Namespace="Anthem" Assembly="Stubs" %>
<html>
<head>
<title>Merlin Data Compass</title>
<style>
body { font: 12px Arial; margin: 4px; }
.tblhead { background: #dde4ee; font-weight: bold; }
.tdtext, .tdalttext { background: #fff; }
.dlg { display: none; position: absolute; top: 70px; left: 640px; background: #f4f4f4; border: 2px solid #446; padding: 8px; z-index: 10; }
.dims td { padding: 1px 3px; } .dims input { font-size: 9px; padding: 0 2px; }
#bar input { margin: 1px; }
</style>
<script type="text/javascript">
var strMdx = '', iHierarchy = '', sTDimension = '', jsAddCls = '', jsWithCls = '', curTDimension = '', clicked = null, hier = [];
function $(id) { return document.getElementById(id); }
function num(e) { return parseInt(e.split('=')[0]); }
function msr() { return num(strMeasures); }
function ok(r) { if (r.error) { alert(r.error.Message || r.error); return false; } return true; }
function show(id) { $(id).style.display = 'block'; }
function hide(id) { $(id).style.display = 'none'; }
function setPreferences(bRow, bCol, dec) { $('chkEmptyRow').checked = bRow; $('chkEmptyCol').checked = bCol; $('txtDecimal').value = dec; }
// Dimension area: one row per dimension in TableSrc/TableMsr/TableRow/TableCol/TableSlice.
function cAll(t) { while (t.rows.length) t.deleteRow(0); }
function place(i, t) {
    if (t == 'TableSrc' && i == msr()) t = 'TableMsr';
    var old = $('d' + i); if (old) old.parentNode.removeChild(old);
    var tr = $(t).insertRow(-1); tr.id = 'd' + i;
    var h = '<td><a href="javascript:showTree(' + i + ')">' + strDims[i] + '</a></td><td>';
    ['Row', 'Col', 'Slice', 'Src'].forEach(function (x) { h += '<input type=button value="' + x + '" onclick="place(' + i + ',\'Table' + x + '\')">'; });
    tr.innerHTML = h + '</td>';
    ['Row', 'Col', 'Slice'].forEach(function (x) { $(x == 'Slice' ? 'txtSlic' : 'txt' + x + 's').value = ids('Table' + x).join(','); });
}
function ids(t) { var a = []; for (var r = 0; r < $(t).rows.length; r++) a.push(parseInt($(t).rows[r].id.substring(1))); return a; }
function axisIds(f) { return $(f).value == '' ? [] : $(f).value.split(','); }
function layout() {
    var c = axisIds('txtCols'), r = axisIds('txtRows'), s = axisIds('txtSlic');
    cAll(TableSrc); cAll(TableMsr); cAll(TableRow); cAll(TableCol); cAll(TableSlice);
    dataList.forEach(function (e) { var i = num(e); place(i, c.indexOf('' + i) >= 0 ? 'TableCol' : r.indexOf('' + i) >= 0 ? 'TableRow' : s.indexOf('' + i) >= 0 ? 'TableSlice' : 'TableSrc'); });
    c.forEach(function (i) { place(i, 'TableCol'); }); r.forEach(function (i) { place(i, 'TableRow'); }); s.forEach(function (i) { place(i, 'TableSlice'); });
}
// The query: lower case, one {set} per dimension, crossjoin for more, non empty as preferred.
function dset(i) { return '{' + strLevels[i].replace(/,$/, '') + (i == msr() ? jsAddCls : '') + '}'; }
function axis(a, ne) { var q = ''; a.forEach(function (i, k) { q = k ? 'crossjoin(' + q + ',' + dset(i) + ')' : dset(i); }); return ne ? 'non empty (' + q + ')' : q; }
function buildQuery() {
    var c = axisIds('txtCols'), r = axisIds('txtRows'), s = axisIds('txtSlic');
    if (!c.length || !r.length) { alert('Place dimensions on rows and on columns.'); return ''; }
    var q = (jsWithCls ? jsWithCls + ' ' : '') + 'select ' + axis(c, $('chkEmptyCol').checked) + ' on columns,' + axis(r, $('chkEmptyRow').checked) + ' on rows from [' + strCube + ']';
    if (s.length) q += ' where (' + s.map(function (i) { return strLevels[i].split(',')[0]; }).join(',') + ')';
    return q.toLowerCase();
}
function showGrid(v) { $('dvGrid').innerHTML = v[0]; eval(v[1]); }
function run(q) { if (!q) return; strMdx = q; hide('dvChart'); frmMain.LoadGrid(strSvr, strDB, strCube, q, $('hDims').value, $('txtTotal').value, function (r) { if (ok(r)) showGrid(r.value); }); }
function drill(u, n, act) {
    frmMain.LoadGridPre(strSvr, strDB, strCube, strMdx, act, u, '' + n, $('hDims').value, $('txtTotal').value, function (r) { if (ok(r)) { strMdx = r.value[2]; showGrid(r.value); } });
}
// Member tree of the active dimension, with its hierarchies.
function showTree(i) {
    sTDimension = '' + i; $('treeTitle').innerHTML = strDims[i];
    frmMain.loadHierarchies(strSvr, strDB, strCube, strDims[i], function (r) {
        if (!ok(r)) return; var s = $('drpHier'); s.options.length = 0;
        r.value.Rows.forEach(function (h) { s.options.add(new Option(h.HIERARCHY_NAME, h.HIERARCHY_UNIQUE_NAME)); });
        if (hier[i]) s.value = hier[i];
    });
    loadTop(i);
}
function loadTop(i) { frmMain.LoadTopLevel(strSvr, strDB, strCube, strDims[i], hier[i] || '', function (r) { if (ok(r)) { $('dvTree').innerHTML = r.value; LoadTreeState(0); } }); }
function changeHier() {
    var i = sTDimension; hier[i] = $('drpHier').value; iHierarchy = hier.join('|');
    frmMain.RefreshDIM(strSvr, strDB, strCube, strDims[i], hier[i], i, function (r) { if (ok(r)) { eval(r.value); loadTop(i); } });
}
function fetchMembers(td, level, lun, mun, dim, cap) {
    var row = $(cap.replace(/ /g, '_') + '_' + level);
    if (row) { row.style.display = row.style.display == 'none' ? '' : 'none'; return; }
    clicked = td; frmMain.ShowLevelMembers(level, lun, mun, strSvr, strDB, strCube, dim, cap, function (r) { if (ok(r)) { eval(r.value); LoadTreeState(0); } });
}
function showResult(id, html) {
    var tr = clicked.parentNode, row = tr.parentNode.insertRow(tr.rowIndex + 1);
    row.id = id; row.insertCell(-1); var c = row.insertCell(-1); c.colSpan = 2; c.innerHTML = html.replace(/`/g, '"');
}
function boxes() { return $('dvTree').getElementsByTagName('input'); }
function cbChecked(e) {
    var i = sTDimension, b = e.target, m = b.getAttribute('tag').replace(/!/g, "'"), a = strLevels[i].split(',').filter(function (x) { return x && x != m; });
    if (b.checked) a.push(m);
    strLevels[i] = a.length ? a.join(',') + ',' : strResetLevels[i];
    LoadTreeState(0);
}
function LoadTreeState(n) { var b = boxes(); for (var k = 0; k < b.length; k++) b[k].checked = (',' + strLevels[sTDimension]).indexOf(',' + b[k].getAttribute('tag').replace(/!/g, "'") + ',') >= 0; }
function ob_wk(id, x) { var d = $('Div' + id), o = d.style.display != 'none'; d.style.display = o ? 'none' : 'block'; $('Img' + id).src = 'images2/' + (o ? 'addsymbol.gif' : 'subtractsymbol.gif'); }
// Jobs.
function treeView() { frmMain.LoadTreeView(strSvr, strDB, strCube, strMdx, function (r) { if (ok(r)) $('dvGrid').innerHTML = r.value; }); }
function chart() { show('dvChart'); Anthem_InvokePageMethod('LoadChart', [strSvr, strDB, strCube, strMdx], function (r) { ok(r); }); }
function printChart() {
    Anthem_InvokePageMethod('LoadChartPrint', [strSvr, strDB, strCube, strMdx], function (r) { if (ok(r)) popup($('pnlPrintChart').innerHTML); });
}
function popup(h) { var w = window.open('', '_blank'); w.document.write('<html><body>' + h + '</body></html>'); w.document.close(); }
function printView() { frmMain.Display_Data(strSvr, strDB, strMdx, $('txtTotal').value, function (r) { if (ok(r)) popup(r.value); }); }
function checks(id, labels, values, flags) {
    var h = ''; labels.split(',').forEach(function (l, x) { if (l) h += '<label><input type=checkbox value="' + values.split(',')[x] + '"' + (flags && flags.split(',')[x] != '1' ? ' disabled' : '') + '>' + l + '</label><br>'; });
    $(id).innerHTML = h;
}
function chosen(id) { var a = [], b = $(id).getElementsByTagName('input'); for (var k = 0; k < b.length; k++) a.push(b[k].checked ? '1' : '0'); return a; }
var exp;
function showExpand() { frmMain.showExpand(strSvr, strDB, strMdx, function (r) { if (ok(r)) { exp = r.value; checks('lstExpand', exp[0], exp[1], exp[3]); show('dlgExpand'); } }); }
function expandOK() {
    var n = Math.max.apply(null, exp[2].split(',')) + 1;
    frmMain.ExpandOK(chosen('lstExpand'), exp[0], exp[1], exp[2], exp[3], strMdx, n, function (r) { if (ok(r)) { hide('dlgExpand'); run(r.value); } });
}
function showCollapse() { frmMain.showCollapse(strSvr, strDB, strMdx, function (r) { if (ok(r)) { checks('lstCollapse', r.value, r.value); show('dlgCollapse'); } }); }
function collapseOK() {
    var q = strMdx.toLowerCase(), b = $('lstCollapse').getElementsByTagName('input');
    for (var k = 0; k < b.length; k++) if (b[k].checked) { var c = b[k].value; q = q.indexOf(',' + c) >= 0 ? q.replace(',' + c, '') : q.indexOf(c + ',') >= 0 ? q.replace(c + ',', '') : q.replace(c, c.replace('.children', '')); }
    hide('dlgCollapse'); run(q);
}
var elimMode;
function showEliminate(mode) {
    elimMode = mode; $('elimTitle').innerHTML = mode ? 'Isolate the chosen rows' : 'Eliminate the chosen rows';
    frmMain.showEliminate(strSvr, strDB, strMdx, function (r) { if (ok(r)) { checks('lstEliminate', r.value[0], r.value[1]); show('dlgEliminate'); } });
}
function eliminateOK() {
    var g = {}, s = [], b = $('lstEliminate').getElementsByTagName('input');
    for (var k = 0; k < b.length; k++) if (b[k].checked == elimMode) { var d = b[k].value.split('].')[0]; (g[d] = g[d] || []).push(b[k].value); }
    for (var d in g) s.push('{' + g[d].join(',') + '}');
    frmMain.IsolateonOK('select ' + s.join(',') + ' from [' + strCube + ']', strMdx, function (r) { if (ok(r)) { hide('dlgEliminate'); run(r.value); } });
}
function fill(id, labels, values) { var s = $(id); s.options.length = 0; labels.split(',').forEach(function (l, x) { if (l) s.options.add(new Option(l, values.split(',')[x])); }); }
function showSort() { frmMain.showSort(strSvr, strDB, strMdx, function (r) { if (ok(r)) { fill('drpRows', r.value[0], r.value[1]); show('dlgSort'); } }); }
function sortOK() {
    var q = strMdx, i = q.indexOf('on columns,') + 11, j = q.indexOf(' on rows'), r = q.substring(i, j), o = ',' + $('drpRows').value.toLowerCase() + ',' + ($('rdbAsc').checked ? 'asc' : 'desc') + ')';
    r = r.indexOf('non empty (') == 0 ? 'non empty (order(' + r.slice(11, -1) + o + ')' : 'order(' + r + o;
    hide('dlgSort'); run(q.substring(0, i) + r + q.substring(j));
}
function showCalculate() { frmMain.showCalculate(strSvr, strDB, strMdx, function (r) { if (ok(r)) { fill('drpCalc1', r.value[0], r.value[1]); fill('drpCalc2', r.value[0], r.value[1]); show('dlgCalculate'); } }); }
function calculateOK() {
    var n = $('txtCalcName').value; if (!n) { alert('Name the new column.'); return; }
    jsWithCls = (jsWithCls || 'with') + " member [measures].[" + n + "] as '" + $('drpCalc1').value + $('drpCalcOp').value + $('drpCalc2').value + "'";
    jsAddCls += ',[measures].[' + n + ']';
    var q = strMdx.substring(strMdx.indexOf('select ')), m = q.indexOf('}', q.indexOf('[measures].'));
    hide('dlgCalculate'); run((jsWithCls + ' ' + q.substring(0, m) + ',[measures].[' + n + ']' + q.substring(m)).toLowerCase());
}
function showFilter() {
    frmMain.showFilter(strSvr, strDB, strCube, function (r) { if (ok(r)) { ['drpFAColumns', 'drpFBColumns', 'drpSAColumns', 'drpSBColumns'].forEach(function (d) { fill(d, r.value[0], r.value[1]); }); show('dlgFilter'); } });
}
function filterOK() {
    var v = function (id) { return $(id).value; };
    frmMain.FilterOK(strMdx, v('drpFirst'), v('drpSecond'), v('drpFAColumns'), v('drpFBColumns'), v('drpSAColumns'), v('drpSBColumns'), $('rdoFirstIsolate').checked, $('rdoSecondIsolate').checked,
        v('txtFAValue'), v('txtFBValue1'), v('txtFBValue2'), v('txtSAValue'), v('txtSBValue1'), v('txtSBValue2'), function (r) {
            if (!ok(r)) return; hide('dlgFilter');
            var t = function (k, s) { return $(k).options[$(k).selectedIndex].text + ' (' + ($(s).checked ? 'keep' : 'exclude') + ')'; };
            $('lblFilter').innerHTML = v('drpFirst') == 'Select a Row' ? '' : 'Filter: ' + t('drpFirst', 'rdoFirstIsolate') + (v('drpSecond') == 'Select a Row' ? '' : ' then ' + t('drpSecond', 'rdoSecondIsolate'));
            run(r.value);
        });
}
function exceptionOK() {
    var a = [], f = ['F', 'S', 'T'];
    for (var k = 0; k < 3; k++) {
        var x = f[k], c = $('drp' + x + 'Criteria').value;
        a.push($('chk' + x).checked);
        if ($('chk' + x).checked && (isNaN(parseFloat($('txt' + x + 'Number1').value)) || (c.indexOf('Bet') >= 0 && isNaN(parseFloat($('txt' + x + 'Number2').value))))) { alert('Rule ' + (k + 1) + ': the number is not a number.'); return; }
    }
    ['txtoColor', 'txtpColor', 'txtqColor'].forEach(function (h, k) { $(h).value = $('col' + k).value; });
    var v = function (id) { return $(id).value; };
    frmMain.ExceptionHilightOK(a[0], a[1], a[2], v('drpFMeasure'), v('drpSMeasure'), v('drpTMeasure'), v('drpFCriteria'), v('drpSCriteria'), v('drpTCriteria'), v('txtFNumber1'), v('txtSNumber1'), v('txtTNumber1'),
        v('txtFNumber2'), v('txtSNumber2'), v('txtTNumber2'), v('txtoColor'), v('txtpColor'), v('txtqColor'), function (r) { if (ok(r)) { hide('dlgException'); run(strMdx); } });
}
function saveOK() {
    $('txtActiveDimension').value = strLevels.join('|');
    frmMain.saveAnalysisOK(strSvr, strDB, strCube, strMdx, $('txtCols').value, $('txtRows').value, $('txtSlic').value, $('txtActiveDimension').value, sTDimension, $('txtName').value, $('txtDescription').value, $('chkShared').checked, iHierarchy, jsAddCls, jsWithCls,
        function (r) { if (ok(r)) { if (r.value) hide('dlgSave'); else alert('An analysis of that name exists already, or the name is not a plain file name.'); } });
}
function showOpenAnalysis() { frmMain.showOpenAnalysis(function (r) { if (ok(r)) { $('lstFiles').innerHTML = r.value; show('dlgOpen'); } }); }
function OpenFile(p) { frmMain.Open_File(p, function (r) { if (!ok(r)) return; eval(r.value); hide('dlgOpen'); reloaded(); }); }
function reloaded() {
    if (curTDimension) strLevels = curTDimension.split('|');
    hier = iHierarchy.split('|'); layout(); $('lblFilter').innerHTML = ''; run(strMdx);
}
function delFile(p, id) { if (confirm('Delete ' + p + '?')) frmMain.Delete_File(p, parseInt(id), function (r) { if (ok(r)) showOpenAnalysis(); }); }
function openCreateCube() { frmMain.openCreateCube(strSvr, strDB, strCube, function (r) { if (ok(r)) { $('lstCubeMeasures').innerHTML = r.value; show('dlgCube'); } }); }
function createCubeOK() {
    frmMain.CreateCubeOK(strSvr, strDB, strCube, function (r) {
        if (!ok(r)) return; if (r.value.indexOf('ERROR') == 0) { alert(r.value); return; }
        var f = document.forms['frmDownload']; f.hdnPath.value = r.value.replace(/\\\\/g, '\\'); f.submit(); hide('dlgCube');
    });
}
function showPreferences() { frmMain.LoadPreference(function (r) { if (ok(r)) { eval(r.value); show('dlgPref'); } }); }
function preferenceOK() { frmMain.PreferenceOK($('chkEmptyRow').checked, $('chkEmptyCol').checked, $('txtDecimal').value, function (r) { if (ok(r)) { eval(r.value); hide('dlgPref'); run(buildQuery()); } }); }
window.onload = function () {
    $('txtCols').value = '' + msr(); $('txtRows').value = '' + num(dataList[0]); layout(); showTree(num(dataList[0])); run(buildQuery());
};
</script>
</head>
<body>
<form id="form11" method="post" runat="server">
<input type="hidden" id="hDims" runat="server">
<input type="hidden" id="txtoColor" runat="server"><input type="hidden" id="txtpColor" runat="server"><input type="hidden" id="txtqColor" runat="server">
<input type="hidden" id="txtCols"><input type="hidden" id="txtRows"><input type="hidden" id="txtSlic"><input type="hidden" id="txtActiveDimension">
<div style="margin-top:24px"><b>Merlin Data Compass</b> &nbsp; <asp:Label id="lblUpdateDate" runat="server"></asp:Label></div>
<div id="bar">
<input type="button" value="Run" onclick="run(buildQuery())">
Totals <select id="txtTotal" onchange="run(strMdx)"><option value="0">None</option><option value="1">Rows</option><option value="2">Columns</option><option value="3">Both</option></select>
<input type="button" value="Tree view" onclick="treeView()"><input type="button" value="Chart" onclick="chart()"><input type="button" value="Print chart" onclick="printChart()">
<input type="button" value="Expand" onclick="showExpand()"><input type="button" value="Collapse" onclick="showCollapse()">
<input type="button" value="Eliminate" onclick="showEliminate(false)"><input type="button" value="Isolate" onclick="showEliminate(true)">
<input type="button" value="Sort" onclick="showSort()"><input type="button" value="Calculate" onclick="showCalculate()"><input type="button" value="Filter" onclick="showFilter()">
<input type="button" value="Exception" onclick="show('dlgException')"><input type="button" value="Save" onclick="show('dlgSave')"><input type="button" value="Open" onclick="showOpenAnalysis()">
<input type="button" value="Local cube" onclick="openCreateCube()"><input type="button" value="Preferences" onclick="showPreferences()"><input type="button" value="Print" onclick="printView()">
</div>
<table width="100%"><tr><td valign="top" width="230" class="dims">
<b>Dimensions</b><table id="TableSrc"></table><b>Measures</b><table id="TableMsr"></table>
<b>Rows</b><table id="TableRow"></table><b>Columns</b><table id="TableCol"></table><b>Slicer</b><table id="TableSlice"></table>
<hr><b id="treeTitle"></b> <select id="drpHier" onchange="changeHier()"></select><div id="dvTree"></div>
</td><td valign="top">
<div id="lblFilter"></div>
<div id="dvGrid" runat="server"></div>
<div id="dvChart" style="display:none"><anthem:Panel id="pnlChart" runat="server"></anthem:Panel></div>
<div style="display:none"><anthem:Panel id="pnlPrintChart" runat="server"></anthem:Panel></div>
</td></tr></table>

<div class="dlg" id="dlgExpand"><b>Expand the chosen rows</b><div id="lstExpand"></div><input type="button" value="OK" onclick="expandOK()"><input type="button" value="Cancel" onclick="hide('dlgExpand')"></div>
<div class="dlg" id="dlgCollapse"><b>Collapse the chosen children</b><div id="lstCollapse"></div><input type="button" value="OK" onclick="collapseOK()"><input type="button" value="Cancel" onclick="hide('dlgCollapse')"></div>
<div class="dlg" id="dlgEliminate"><b id="elimTitle"></b><div id="lstEliminate"></div><input type="button" value="OK" onclick="eliminateOK()"><input type="button" value="Cancel" onclick="hide('dlgEliminate')"></div>
<div class="dlg" id="dlgSort"><b>Sort rows by</b> <select id="drpRows"></select><br><label><input type="radio" name="sortDir" id="rdbAsc" checked>Ascending</label><label><input type="radio" name="sortDir" id="rdbDes">Descending</label><br>
<input type="button" value="OK" onclick="sortOK()"><input type="button" value="Cancel" onclick="hide('dlgSort')"></div>
<div class="dlg" id="dlgCalculate"><b>New column</b> <input id="txtCalcName" size="10"><br><select id="drpCalc1"></select><select id="drpCalcOp"><option>+</option><option>-</option><option>*</option><option>/</option></select><select id="drpCalc2"></select><br>
<input type="button" value="OK" onclick="calculateOK()"><input type="button" value="Cancel" onclick="hide('dlgCalculate')"></div>
<div class="dlg" id="dlgFilter"><b>Filter rows</b><br>
<select id="drpFirst"><option>Select a Row</option><option value="1">Top count</option><option value="2">Bottom count</option><option value="3">Top percent</option><option value="4">Bottom percent</option><option value="5">Top sum</option><option value="6">Bottom sum</option><option value="7">Greater than</option><option value="8">Less than</option><option value="9">Between</option></select>
<select id="drpFAColumns" runat="server"></select><input id="txtFAValue" size="6"> between: <select id="drpFBColumns" runat="server"></select><input id="txtFBValue1" size="5"><input id="txtFBValue2" size="5">
<label><input type="radio" name="rF" id="rdoFirstIsolate" checked>keep</label><label><input type="radio" name="rF">exclude</label>
<div id="pnlSAll" runat="server">then <select id="drpSecond"><option>Select a Row</option><option value="1">Top count</option><option value="2">Bottom count</option><option value="3">Top percent</option><option value="4">Bottom percent</option><option value="5">Top sum</option><option value="6">Bottom sum</option><option value="7">Greater than</option><option value="8">Less than</option><option value="9">Between</option></select>
<select id="drpSAColumns" runat="server"></select><input id="txtSAValue" size="6"> between: <select id="drpSBColumns"></select><input id="txtSBValue1" size="5"><input id="txtSBValue2" size="5">
<label><input type="radio" name="rS" id="rdoSecondIsolate" checked>keep</label><label><input type="radio" name="rS">exclude</label></div>
<input type="button" value="OK" onclick="filterOK()"><input type="button" value="Cancel" onclick="hide('dlgFilter')"></div>
<div class="dlg" id="dlgException"><b>Exception highlight</b>
<% For Each x As String In New String() {"F", "S", "T"} %>
<br><input type="checkbox" id="chk<%= x %>"> <select id="drp<%= x %>Measure"><option>Measure</option></select>
<select id="drp<%= x %>Criteria"><option value="Bet">between</option><option value="NBet">not between</option><option>=</option><option>&lt;&gt;</option><option>&gt;</option><option>&gt;=</option><option>&lt;</option><option>&lt;=</option></select>
<input id="txt<%= x %>Number1" size="6"><input id="txt<%= x %>Number2" size="6"><input type="color" id="col<%= "FST".IndexOf(x) %>" value="#ffcc00">
<% Next %>
<br><input type="button" value="OK" onclick="exceptionOK()"><input type="button" value="Cancel" onclick="hide('dlgException')"></div>
<div class="dlg" id="dlgSave"><b>Save analysis</b><br>Name <input id="txtName"><br>Description <input id="txtDescription"><br><label><input type="checkbox" id="chkShared">Shared</label><br>
<input type="button" value="Save" onclick="saveOK()"><input type="button" value="Cancel" onclick="hide('dlgSave')"></div>
<div class="dlg" id="dlgOpen"><b>Open analysis</b><div id="lstFiles"></div><input type="button" value="Close" onclick="hide('dlgOpen')"></div>
<div class="dlg" id="dlgCube"><b>Local cube with the measures</b><div id="lstCubeMeasures"></div><input type="button" value="Create and download" onclick="createCubeOK()"><input type="button" value="Cancel" onclick="hide('dlgCube')"></div>
<div class="dlg" id="dlgPref"><b>Preferences</b><br><label><input type="checkbox" id="chkEmptyRow">No empty rows</label><br><label><input type="checkbox" id="chkEmptyCol">No empty columns</label><br>Decimals <input id="txtDecimal" size="3" value="2"><br>
<input type="button" value="OK" onclick="preferenceOK()"><input type="button" value="Cancel" onclick="hide('dlgPref')"></div>
<asp:Label id="lblScript" runat="server"></asp:Label>
</form>
<form name="frmDownload" method="post" action="FileDownload.aspx" target="_blank"><input type="hidden" name="hdnPath"><input type="hidden" name="hdnFlag" value="3"></form>
</body>
</html>
