<%@ Page Language="vb" AutoEventWireup="false" CodeBehind="frmTree3.aspx.vb" Inherits="DataCompass.frmTree3" %>
<html>
<head><title>Dimensions</title>
<style>body, select, input { font:11px Arial; } select { width:230px; }</style>
<script language="javascript">
var bEmptyRow = false, bEmptyCol = false, iDecimal = 2;
// The axes as they were, when frmSetTree brings the tree back
var sActive = '<%= HttpUtility.JavaScriptStringEncode(Request.Form("txtActiveDimension")) %>';
var sCols = '<%= HttpUtility.JavaScriptStringEncode(Request.Form("txtCols")) %>';
var sRows = '<%= HttpUtility.JavaScriptStringEncode(Request.Form("txtRows")) %>';
var sSlic = '<%= HttpUtility.JavaScriptStringEncode(Request.Form("txtSlic")) %>';
var sPage = '?srv=<%= HttpUtility.JavaScriptStringEncode(HttpUtility.UrlEncode(Request("srv"))) %>&db=<%= HttpUtility.JavaScriptStringEncode(HttpUtility.UrlEncode(Request("db"))) %>&cube=<%= HttpUtility.JavaScriptStringEncode(HttpUtility.UrlEncode(Request("cube"))) %>';
function setPreferences(bRow, bCol, decimals) { bEmptyRow = bRow; bEmptyCol = bCol; iDecimal = decimals; }
function lst(n) { return document.getElementById(n); }
function add(l, v, t) { var o = lst(l).options; o[o.length] = new Option(t, v); }
function init() {
    var placed = {}, axes = [['lstColumns', sCols], ['lstRows', sRows], ['lstSlice', sSlic]], a, i, j, p, n;
    for (a = 0; a < axes.length; a++) {
        n = axes[a][1].split(',');
        for (j = 0; j < n.length; j++) for (i = 0; i < dataList.length; i++) {
            p = dataList[i].split('=');
            if (p[1] == n[j] && !placed[p[0]]) { add(axes[a][0], p[0], p[1]); placed[p[0]] = 1; }
        }
    }
    for (i = 0; i < dataList.length; i++) {
        p = dataList[i].split('=');
        if (!placed[p[0]]) add('lstDimentions', p[0], p[1]);
        if (p[0] == sActive) lst('lstDimentions').value = p[0];
    }
    try { setDims(); } catch (e) { }
    frmTree3.RemoveSession(function (r) { });
}
function move(f, t) {
    var a = lst(f), i;
    for (i = a.options.length - 1; i >= 0; i--) if (a.options[i].selected) { add(t, a.options[i].value, a.options[i].text); a.remove(i); }
}
function axis(l, bEmpty) {
    var o = lst(l).options, s = '', m, i;
    for (i = 0; i < o.length; i++) {
        m = '{' + strLevels[o[i].value].replace(/,$/, '') + '}';
        s = (s == '') ? m : 'crossjoin(' + s + ',' + m + ')';
    }
    return (bEmpty && s != '') ? 'non empty (' + s + ')' : s;
}
function names(l) { var o = lst(l).options, a = [], i; for (i = 0; i < o.length; i++) a.push(o[i].text); return a.join(','); }
function runQuery() {
    var c = axis('lstColumns', bEmptyCol), r = axis('lstRows', bEmptyRow), o = lst('lstSlice').options, w = [], i;
    if (c == '' || r == '') { alert('Put a dimension on the columns and one on the rows.'); return; }
    for (i = 0; i < o.length; i++) w.push(strLevels[o[i].value].split(',')[0]);
    var q = 'select ' + c + ' on columns,' + r + ' on rows from [' + strCube + ']' + (w.length ? ' where (' + w.join(',') + ')' : '');
    var g = parent.frames['fraGrid'].document.forms[0], h = parent.frames['fraLogo'].frmGridHeader, cb = function (r) { };
    h.SetSession('mdxx', q, cb);
    h.SetSession('strCols', names('lstColumns'), cb);
    h.SetSession('strRows', names('lstRows'), cb);
    h.SetSession('strSlic', names('lstSlice'), cb);
    h.SetSession('strLevs', strLevels.join('|'), cb);
    setDims();
    g.txtQueryNew.value = q;
    g.submit();
}
function members() {
    var d = lst('lstDimentions');
    if (d.selectedIndex < 0) { alert('Select a dimension.'); return; }
    window.open('frmControlTree.aspx' + sPage + '&dimension=' + d.value, 'members', 'width=320,height=480,scrollbars=yes,resizable=yes');
}
</script>
</head>
<body onload="init()">
<form id="Form1" method="post" runat="server">
<b>Dimensions</b><br />
<asp:ListBox id="lstDimentions" runat="server" Rows="6" SelectionMode="Multiple" /><br />
<input type="button" value="Columns" onclick="move('lstDimentions', 'lstColumns')" />
<input type="button" value="Rows" onclick="move('lstDimentions', 'lstRows')" />
<input type="button" value="Slicer" onclick="move('lstDimentions', 'lstSlice')" />
<input type="button" value="Members..." onclick="members()" /><br /><br />
<b>Columns</b> <input type="button" value="Remove" onclick="move('lstColumns', 'lstDimentions')" /><br />
<asp:ListBox id="lstColumns" runat="server" Rows="3" SelectionMode="Multiple" /><br />
<b>Rows</b> <input type="button" value="Remove" onclick="move('lstRows', 'lstDimentions')" /><br />
<asp:ListBox id="lstRows" runat="server" Rows="3" SelectionMode="Multiple" /><br />
<b>Slicer</b> <input type="button" value="Remove" onclick="move('lstSlice', 'lstDimentions')" /><br />
<asp:ListBox id="lstSlice" runat="server" Rows="3" SelectionMode="Multiple" /><br /><br />
<input type="button" value="Run query" onclick="runQuery()" />
<asp:Label id="lblScript" runat="server" />
</form>
</body>
</html>
