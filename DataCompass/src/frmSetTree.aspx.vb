''' <summary>
''' Writes a self-submitting HTML page that turns an incoming GET into a POST to frmTree3.aspx. The
''' srv, db and cube values travel in the form's action query string, and Active, cols, rows and
''' slic are copied into hidden fields named txtActiveDimension, txtCols, txtRows and txtSlic. The
''' body's onload calls Set_Tree, which submits form1 as soon as the browser loads it.
''' </summary>
Public Class frmSetTree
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

        Dim strHead As String

        strHead = "<script language=""javascript"">" & ControlChars.Cr & _
            "function Set_Tree()" & ControlChars.Cr & _
            "{" & ControlChars.Cr & _
            "document.form1.submit();" & ControlChars.Cr & _
            "}" & ControlChars.Cr & _
            "</script>"

        Response.Write("<html>" & ControlChars.Cr & _
                        "<head>" & strHead & "</head>" & ControlChars.Cr & _
                        "<body onload=""Set_Tree()"">" & ControlChars.Cr)
        ' Backslashes in srv are doubled before URL encoding; the hidden values are
        ' attribute-encoded so quotes cannot end the value attribute.
        Response.Write("<form name=""form1"" method=""post"" action=""frmTree3.aspx?srv=" & HttpUtility.UrlEncode(Request.QueryString("srv").Replace("\", "\\")) & "&db=" & HttpUtility.UrlEncode(Request.QueryString("db")) & "&cube=" & HttpUtility.UrlEncode(Request.QueryString("cube")) & """>" & ControlChars.Cr)
        Response.Write("<input type=""hidden"" name=""txtActiveDimension"" value=""" & HttpUtility.HtmlAttributeEncode(Request.QueryString("Active")) & """>" & ControlChars.Cr)
        Response.Write("<Input type=hidden name=txtCols value=""" & HttpUtility.HtmlAttributeEncode(Request.QueryString("cols")) & """>")
        Response.Write("<Input type=hidden name=txtRows value=""" & HttpUtility.HtmlAttributeEncode(Request.QueryString("rows")) & """>")
        Response.Write("<Input type=hidden name=txtSlic value=""" & HttpUtility.HtmlAttributeEncode(Request.QueryString("slic")) & """>")
        Response.Write("</form>" & ControlChars.Cr)
        Response.Write("</body></html>")
    End Sub

End Class
