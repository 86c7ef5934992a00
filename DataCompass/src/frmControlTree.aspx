<%@ Page Language="vb" AutoEventWireup="false" CodeBehind="frmControlTree.aspx.vb" Inherits="DataCompass.frmControlTree" %>
<html>
<head><title>Members</title>
<style>
body { font:11px Arial; }
.trigger { cursor:pointer; }
.branch { display:none; margin-left:16px; }
</style>
<script language="javascript">
var iDim = <%= CInt("0" & Request("dimension")) %>;
function showBranch(id) {
    var b = document.getElementById(id);
    if (b) b.style.display = (b.style.display == 'block') ? 'none' : 'block';
}
function swapFolder(id) {
    var i = document.getElementById(id);
    if (i) i.src = (i.src.indexOf('addsymbol') >= 0) ? 'images2/subtractsymbol.gif' : 'images2/addsymbol.gif';
}
function target(e) { e = e || window.event; return e.target || e.srcElement; }
// The checked members of the dimension, as the tree frame keeps them: '[a],[b],'
function boxChecked(e) {
    var t = target(e), s = '', l = document.getElementsByTagName('input');
    if (e.stopPropagation) e.stopPropagation(); else e.cancelBubble = true;
    for (var i = 0; i < l.length; i++) if (l[i].type == 'checkbox' && l[i].checked) s += l[i].getAttribute('tag') + ',';
    try { var w = window.opener || parent; if (s != '') w.strLevels[iDim] = s; } catch (x) { }
}
// Fetches the next branch (idx 'a,b,...') or the next hundred members (idx 'n') from treeData.aspx
function changeFrame(e) {
    var d = target(e);
    if (d.tagName == 'INPUT') return;
    while (d.tagName != 'DIV') d = d.parentNode;
    var x = new XMLHttpRequest();
    x.open('GET', 'treeData.aspx?idx=' + encodeURIComponent(d.getAttribute('idx')) + '&nodeData=' + encodeURIComponent(d.getAttribute('tag')) + '&dimension=' + iDim, false);
    x.send(null);
    var n = d.getAttribute('tag'), p = document.createElement('div');
    p.innerHTML = x.responseText;
    while (p.firstChild) d.parentNode.insertBefore(p.firstChild, d);
    d.parentNode.removeChild(d);
    if (d.getAttribute('idx').indexOf(',') >= 0) { showBranch(n); swapFolder('img' + n); }
}
</script>
</head>
<body>
<form id="Form1" method="post" runat="server">
<input type="hidden" id="dimension" runat="server" />
<asp:Label id="lblTree" runat="server" />
</form>
</body>
</html>
