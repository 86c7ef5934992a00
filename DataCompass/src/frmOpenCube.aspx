<%@ Page Language="vb" AutoEventWireup="false" CodeBehind="frmOpenCube.aspx.vb" Inherits="DataCompass.frmOpenCube" %>
<html>
<head>
<title>Merlin Data Compass - Open Cube</title>
<script type="text/javascript">
var clicked = null;
function answer(res) {
    if (res.error) alert(res.error); else eval(res.value);
}
function om(td, svr, displayName) {
    clicked = td;
    if (!toggle("svr_" + svr)) frmOpenCube.GetDatabases(svr, displayName, answer);
}
function getCubes(td, svr, db, dname) {
    clicked = td;
    if (!toggle(db.replace(/ /g, "_") + "_" + svr)) frmOpenCube.GetCubes(svr, db, answer);
}
// Closes an open result row; false when there was none.
function toggle(id) {
    var row = document.getElementById(id);
    if (row) row.parentNode.removeChild(row);
    return row != null;
}
// Puts the html (back-tick for ", ~ for ') in a new row after the clicked row.
function showResult(id, html, n) {
    var tr = clicked.parentNode;
    var row = tr.parentNode.insertRow(tr.rowIndex + 1);
    row.id = id;
    if (n == 1) row.insertCell(-1);
    var cell = row.insertCell(-1);
    cell.colSpan = tr.cells.length - n;
    cell.innerHTML = html.replace(/`/g, '"').replace(/~/g, "'");
}
function upload() {
    document.getElementById("hdnUpload").value = "1";
    document.getElementById("Form1").submit();
}
</script>
</head>
<body>
<form id="Form1" method="post" enctype="multipart/form-data" runat="server">
<input type="hidden" id="hdnUpload" runat="server" />
<h3><asp:Label ID="lblTitle" runat="server">Open a cube</asp:Label></h3>
<asp:Label ID="lblTree" runat="server"></asp:Label>
<p>Cube file (.cub): <input type="file" id="CubeFile" runat="server" /> <input type="button" value="Upload" onclick="upload();" /></p>
<asp:Label ID="lblGrid" runat="server"></asp:Label>
</form>
</body>
</html>
