<%@ Page Language="vb" AutoEventWireup="false" CodeBehind="frmSetSession.aspx.vb" Inherits="DataCompass.frmSetSession" %>
<html>
<head><title>Merlin Data Compass</title></head>
<body>
<form id="form1" runat="server"></form>
</body>
</html>
