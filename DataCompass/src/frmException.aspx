<%@ Page Language="vb" AutoEventWireup="false" CodeBehind="frmException.aspx.vb" Inherits="DataCompass.frmException" %>
<html>
<head><title>Exceptions</title>
<script type="text/javascript">
// A rule's colour: kept in its hidden input and shown on its button.
function pickColor(p) {
  var t = document.getElementById("txt" + p + "Color"), c = prompt("Colour (#RRGGBB)", t.value || "#FF0000");
  if (c) { t.value = c; document.getElementById(p + "Color").style.backgroundColor = c; }
}
// Rules saved (strClose): the grid frame runs its query again with them, and the dialog closes.
function done() {
  var b;
  for (b in { o: 0, p: 0, q: 0 }) { var t = document.getElementById("txt" + b + "Color"); if (t.value) document.getElementById(b + "Color").style.backgroundColor = t.value; }
  var o = window.opener || window.dialogArguments || window.parent, g = null;
  if (typeof strClose == "undefined" || strClose != "Close" || o == window) return;
  try { g = o.fraGrid || o.parent.fraGrid || o.top.fraGrid; } catch (e) { }
  g = g || o;
  if (g.document.forms.length && g.document.getElementById("txtQuery")) g.document.forms[0].submit(); else g.location.reload();
  if (o != window) window.close();
}
</script>
</head>
<body onload="done()">
<form id="Form1" method="post" runat="server">
<h4>Exceptions</h4>
<table>
<tr><td><asp:CheckBox id="chkFirst" runat="server" Text="Rule 1"></asp:CheckBox></td>
<td><asp:DropDownList id="drpFMeasure" runat="server"></asp:DropDownList></td>
<td><asp:DropDownList id="drpFCriteria" runat="server" AutoPostBack="True">
<asp:ListItem Value="=">=</asp:ListItem><asp:ListItem Value="&lt;&gt;" /><asp:ListItem Value="&gt;" />
<asp:ListItem Value="&gt;=" /><asp:ListItem Value="&lt;" /><asp:ListItem Value="&lt;=" />
<asp:ListItem Value="Bet">between</asp:ListItem><asp:ListItem Value="NBet">not between</asp:ListItem></asp:DropDownList></td>
<td><asp:TextBox id="txtFNumber1" runat="server" Width="70px"></asp:TextBox>
<asp:Label id="lblFValue1" runat="server" ForeColor="Red" Visible="False">Enter a number.</asp:Label>
<asp:Literal id="litAndOr1" runat="server" Visible="False">and</asp:Literal>
<asp:TextBox id="txtFNumber2" runat="server" Width="70px" Visible="False"></asp:TextBox>
<asp:Label id="lblFValue2" runat="server" ForeColor="Red" Visible="False">Enter a number.</asp:Label></td>
<td><input type="button" id="oColor" runat="server" value="Colour" onclick="pickColor('o')">
<input type="hidden" id="txtoColor" runat="server"></td></tr>
<tr><td><asp:CheckBox id="chkSecond" runat="server" Text="Rule 2"></asp:CheckBox></td>
<td><asp:DropDownList id="drpSMeasure" runat="server"></asp:DropDownList></td>
<td><asp:DropDownList id="drpSCriteria" runat="server" AutoPostBack="True">
<asp:ListItem Value="=">=</asp:ListItem><asp:ListItem Value="&lt;&gt;" /><asp:ListItem Value="&gt;" />
<asp:ListItem Value="&gt;=" /><asp:ListItem Value="&lt;" /><asp:ListItem Value="&lt;=" />
<asp:ListItem Value="Bet">between</asp:ListItem><asp:ListItem Value="NBet">not between</asp:ListItem></asp:DropDownList></td>
<td><asp:TextBox id="txtSNumber1" runat="server" Width="70px"></asp:TextBox>
<asp:Label id="lblSValue1" runat="server" ForeColor="Red" Visible="False">Enter a number.</asp:Label>
<asp:Literal id="litAndOr2" runat="server" Visible="False">and</asp:Literal>
<asp:TextBox id="txtSNumber2" runat="server" Width="70px" Visible="False"></asp:TextBox>
<asp:Label id="lblSValue2" runat="server" ForeColor="Red" Visible="False">Enter a number.</asp:Label></td>
<td><input type="button" id="pColor" runat="server" value="Colour" onclick="pickColor('p')">
<input type="hidden" id="txtpColor" runat="server"></td></tr>
<tr><td><asp:CheckBox id="ChkThird" runat="server" Text="Rule 3"></asp:CheckBox></td>
<td><asp:DropDownList id="drpTMeasure" runat="server"></asp:DropDownList></td>
<td><asp:DropDownList id="drpTCriteria" runat="server" AutoPostBack="True">
<asp:ListItem Value="=">=</asp:ListItem><asp:ListItem Value="&lt;&gt;" /><asp:ListItem Value="&gt;" />
<asp:ListItem Value="&gt;=" /><asp:ListItem Value="&lt;" /><asp:ListItem Value="&lt;=" />
<asp:ListItem Value="Bet">between</asp:ListItem><asp:ListItem Value="NBet">not between</asp:ListItem></asp:DropDownList></td>
<td><asp:TextBox id="txtTNumber1" runat="server" Width="70px"></asp:TextBox>
<asp:Label id="lblTValue1" runat="server" ForeColor="Red" Visible="False">Enter a number.</asp:Label>
<asp:Literal id="litAndOr3" runat="server" Visible="False">and</asp:Literal>
<asp:TextBox id="txtTNumber2" runat="server" Width="70px" Visible="False"></asp:TextBox>
<asp:Label id="lblTValue2" runat="server" ForeColor="Red" Visible="False">Enter a number.</asp:Label></td>
<td><input type="button" id="qColor" runat="server" value="Colour" onclick="pickColor('q')">
<input type="hidden" id="txtqColor" runat="server"></td></tr>
</table>
<asp:Label id="lblMessage" runat="server" ForeColor="Red"></asp:Label><br>
<asp:ImageButton id="btnSubmit" runat="server" ImageUrl="images2/b_continue.gif" AlternateText="OK"></asp:ImageButton><label for="btnSubmit">OK</label>
<input type="button" value="Cancel" onclick="window.close()">
</form>
</body>
</html>
