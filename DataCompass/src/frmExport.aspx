<%@ Page Language="vb" AutoEventWireup="false" CodeBehind="frmExport.aspx.vb" Inherits="DataCompass.frmExport" %>
<html>
<head><title>Export</title></head>
<body>
<form id="Form1" method="post" runat="server">
<input type="hidden" id="txtQuery" runat="server" />
<input type="hidden" id="txtTotal" runat="server" />
<input type="hidden" id="Hidden1" runat="server" />
<p><asp:Literal id="ltlLabel" runat="server" Text="<label for='btnOk'><u>Export</u></label> as: " />
<asp:RadioButton id="rdbExcel" runat="server" GroupName="grpType" Text="Excel" Checked="True" />
<asp:RadioButton id="rdbPower" runat="server" GroupName="grpType" Text="PowerPoint" />
<asp:ImageButton id="btnOk" runat="server" ImageUrl="images2/b_continue.gif" AlternateText="Export" />
<asp:ImageButton id="btnSave" runat="server" ImageUrl="images2/b_save.gif" AlternateText="Save image" /><% If btnSave.Visible Then %><label for="btnSave">Save image</label><% End If %>
<asp:ImageButton id="btnCancel" runat="server" ImageUrl="images2/b_close.gif" AlternateText="Cancel" /><label for="btnCancel">Cancel</label></p>
<asp:Label id="lblGrid" runat="server" />
<div><%= sVersion %></div>
</form>
</body>
</html>
