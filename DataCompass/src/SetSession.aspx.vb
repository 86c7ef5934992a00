Public Class SetSession
    Inherits System.Web.UI.Page

#Region " Web Form Designer Generated Code "

    'This call is required by the Web Form Designer.
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

    End Sub

    Private designerPlaceholderDeclaration As System.Object

    Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Init
        'CODEGEN: This method call is required by the Web Form Designer
        'Do not modify it using the code editor.
        InitializeComponent()
    End Sub

#End Region

    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        'Put user code to initialize the page here

        If (Request.QueryString("uid") <> Nothing And Request.QueryString("uid") <> "") Then

            Dim loginId As Long
            If Not Long.TryParse(Request.QueryString("uid"), loginId) Then Return

            Dim strQuery As String = "SELECT * FROM ST_Logins WHERE LoginId = " & loginId.ToString()
            Dim ocon As New clsDBConnect
            ocon.Connect()


            Dim orc As System.Data.Odbc.OdbcDataReader = ocon.ExecQueryReader(strQuery)
            ' Only the visitor's own login, named as Default.aspx names the signed-in user.
            If orc.Read() AndAlso CStr(orc("LoginName")) = User.Identity.Name.Substring(User.Identity.Name.IndexOf("\") + 1) Then
                Session("User_Id") = orc("LoginId")
                Session("User_Name") = orc("LoginName")
                Session("First_Name") = orc("FirstName")
                Session("Last_Name") = orc("LastName")
                Session("Role_Id") = orc("RoleId")
                Session("Company_Name") = orc("CompanyName")
                Session("Folder_Id") = orc("FolderId")
                ocon.DisConnect()
                Dim objRole As New clsDBRoles
                objRole.RoleId = Session("Role_Id")
                Session("User_Rights") = objRole.GetRights()
                Response.Redirect("default.aspx?val=1")
            Else
                orc.Close()
                ocon.DisConnect()
            End If

        End If
    End Sub

End Class
