<%@ Page Language="vb" AutoEventWireup="false" CodeBehind="FileDownload.aspx.vb" Inherits="DataCompass.FileDownload" %>
<html>
<head><title>Merlin Data Compass - Download</title></head>
<body>
<form id="form1" runat="server"></form>
</body>
</html>
