<%@ Page Language="vb" AutoEventWireup="false" CodeBehind="frmTemp.aspx.vb" Inherits="DataCompass.frmTemp" %>
<html>
<head><title>Merlin Data Compass</title></head>
<body></body>
</html>
