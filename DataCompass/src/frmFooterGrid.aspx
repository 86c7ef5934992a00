<%@ Page Language="vb" AutoEventWireup="false" CodeBehind="frmFooterGrid.aspx.vb" Inherits="DataCompass.frmFooterGrid" %>
<html>
<head><title>Footer</title></head>
<body style="margin:0;font:11px Arial;background:#E8EEF7">
<div style="padding:6px">Merlin Data Compass, version <%= sVersion %></div>
</body>
</html>
