<%@ Page Language="vb" AutoEventWireup="false" CodeBehind="test1.aspx.vb" Inherits="DataCompass.test1" %>
<html>
<head><title>Merlin Data Compass</title></head>
<body></body>
</html>
