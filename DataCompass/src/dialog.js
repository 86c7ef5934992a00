// Hands a new query (strMdx) to the grid frame of the window that opened this dialog, then closes.
function toGrid() {
  if (typeof strMdx == "undefined" || strMdx == "") return;
  var o = window.opener || window.dialogArguments || window.parent, g = null;
  try { g = o.fraGrid || o.parent.fraGrid || o.top.fraGrid; } catch (e) { }
  (g || o).location.href = "GridView.aspx?srv=" + encodeURIComponent(strSrv) + "&db=" + encodeURIComponent(strDb.replace(/ /g, "_")) +
    "&cube=" + encodeURIComponent(strCube.replace(/ /g, "_")) + "&mdx=" + encodeURIComponent(strMdx.replace(/&/g, "___"));
  if (o != window) window.close();
}
