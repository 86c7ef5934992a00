<%@ Page Language="vb" AutoEventWireup="false" CodeBehind="frmHelp.aspx.vb" Inherits="DataCompass.frmHelp" %>
<html>
<head><title>Merlin Data Compass - Help</title></head>
<body id="B1" runat="server">
<form id="myForm1" runat="server">
<h2>Merlin Data Compass Help</h2>
<ul>
<li><a href="#License">Licensing and registration</a></li>
<li><a href="#Setting_required_NTFS_permissions">Setting required NTFS permissions</a></li>
</ul>
<h3><a name="License" id="License"></a>Licensing and registration</h3>
<p>Merlin Data Compass checks its licence file (lic\MDCLicense.lic under the application folder) on every page.
While no valid licence is found, a notice at the top of the page says why, and the servers and cubes are not listed.
To register, open <a href="AppActivation.aspx">the activation page</a>, enter your activation code and e-mail address, and press Activate.</p>
<h3><a name="Setting_required_NTFS_permissions" id="Setting_required_NTFS_permissions"></a>Setting required NTFS permissions</h3>
<p>Merlin Data Compass works for the signed-in Windows user, so the web site must use integrated Windows security
(anonymous access off). The account that runs the application needs read and write rights on the application's
<b>users</b> folder (saved analyses, uploaded and created cube files, exports) and on <b>App_Data</b> (the database),
and read rights on <b>lic</b>.</p>
<p><small>Version <%= sVersion %></small></p>
</form>
</body>
</html>
