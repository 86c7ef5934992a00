<%@ Page Language="vb" AutoEventWireup="false" CodeBehind="Default.aspx.vb" Inherits="DataCompass._Default" %>
<html>
<head><title>Merlin Data Compass</title></head>
<body>
<form id="form1" runat="server"></form>
</body>
</html>
