Imports System.Text
Imports System.Web

Public Class frmSetSession
    Inherits System.Web.UI.Page

    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        Dim xx As HttpServerUtility
        Dim yy As Encoding
        Dim sEncoded As String

        xx = Server
        yy = Encoding.ASCII
        ' Backslashes are doubled, then Base64 and URL encoding keep '+', '/' and '=' intact in
        ' the link; a missing parameter throws.
        sEncoded = xx.UrlEncode(Convert.ToBase64String(yy.GetBytes("srv=" + Request.QueryString("srv").Replace("\", "\\") + "&db=" + Request.QueryString("db").Replace("\", "\\") + "&cube=" + Request.QueryString("cube").Replace("\", "\\") + "&time=" + Request.QueryString("time").Replace("\", "\\"))))

        Response.Redirect("frmMain.aspx?id=" + sEncoded)

    End Sub

End Class
