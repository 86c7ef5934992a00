Option Strict On
Option Explicit On


Partial Public Class frmExport

	'''<summary>
	'''lblGrid control.
	'''</summary>
	'''<remarks>
	'''Auto-generated field.
	'''To modify move field declaration from designer file to code-behind file.
	'''</remarks>
	Protected WithEvents lblGrid As Global.System.Web.UI.WebControls.Label

	'''<summary>
	'''ltlLabel control.
	'''</summary>
	'''<remarks>
	'''Auto-generated field.
	'''To modify move field declaration from designer file to code-behind file.
	'''</remarks>
	Protected WithEvents ltlLabel As Global.System.Web.UI.WebControls.Literal

	'''<summary>
	'''rdbExcel control.
	'''</summary>
	'''<remarks>
	'''Auto-generated field.
	'''To modify move field declaration from designer file to code-behind file.
	'''</remarks>
	Protected WithEvents rdbExcel As Global.System.Web.UI.WebControls.RadioButton

	'''<summary>
	'''Hidden1 control.
	'''</summary>
	'''<remarks>
	'''Auto-generated field.
	'''To modify move field declaration from designer file to code-behind file.
	'''</remarks>
	Protected WithEvents Hidden1 As Global.System.Web.UI.HtmlControls.HtmlInputHidden

	'''<summary>
	'''btnSave control.
	'''</summary>
	'''<remarks>
	'''Auto-generated field.
	'''To modify move field declaration from designer file to code-behind file.
	'''</remarks>
	Protected WithEvents btnSave As Global.System.Web.UI.WebControls.ImageButton

	'''<summary>
	'''btnOk control.
	'''</summary>
	'''<remarks>
	'''Auto-generated field.
	'''To modify move field declaration from designer file to code-behind file.
	'''</remarks>
	Protected WithEvents btnOk As Global.System.Web.UI.WebControls.ImageButton

	'''<summary>
	'''txtQuery control.
	'''</summary>
	'''<remarks>
	'''Auto-generated field.
	'''To modify move field declaration from designer file to code-behind file.
	'''</remarks>
	Protected WithEvents txtQuery As Global.System.Web.UI.HtmlControls.HtmlInputHidden

	'''<summary>
	'''txtTotal control.
	'''</summary>
	'''<remarks>
	'''Auto-generated field.
	'''To modify move field declaration from designer file to code-behind file.
	'''</remarks>
	Protected WithEvents txtTotal As Global.System.Web.UI.HtmlControls.HtmlInputHidden

	'''<summary>
	'''rdbPower control.
	'''</summary>
	'''<remarks>
	'''Auto-generated field.
	'''To modify move field declaration from designer file to code-behind file.
	'''</remarks>
	Protected WithEvents rdbPower As Global.System.Web.UI.WebControls.RadioButton

	'''<summary>
	'''btnCancel control.
	'''</summary>
	'''<remarks>
	'''Auto-generated field.
	'''To modify move field declaration from designer file to code-behind file.
	'''</remarks>
	Protected WithEvents btnCancel As Global.System.Web.UI.WebControls.ImageButton
End Class
