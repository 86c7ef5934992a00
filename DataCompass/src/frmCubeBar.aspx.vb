Public Class frmCubeBar
    Inherits System.Web.UI.Page
#Region " Web Form Designer Generated Code "

    'This call is required by the Web Form Designer.
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

    End Sub
    Protected WithEvents lblCube As System.Web.UI.WebControls.Label
    Protected WithEvents lblComp As System.Web.UI.WebControls.Label
    Protected WithEvents lblSrv As System.Web.UI.WebControls.Label
    Protected WithEvents lblDb As System.Web.UI.WebControls.Label

    'NOTE: The following placeholder declaration is required by the Web Form Designer.
    'Do not delete or move it.
    Private designerPlaceholderDeclaration As System.Object

    Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Init
        'CODEGEN: This method call is required by the Web Form Designer
        'Do not modify it using the code editor.
        InitializeComponent()
    End Sub

#End Region

    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        lblCube.Text = Server.HtmlEncode(Replace(Request.QueryString("cube"), "_", " "))
        lblComp.Text = Session("Company_Name")
        lblSrv.Text = CStr(Session("Current_Server")).Substring(CStr(Session("Current_Server")).LastIndexOf("\") + 1)
        lblDb.Text = Server.HtmlEncode(Replace(Request.QueryString("db"), "_", " "))

    End Sub

End Class
