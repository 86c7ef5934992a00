' Repacks the srv, db, cube and time query values into one Base64, URL-encoded string and passes
' it to frmMain.aspx as id.
Imports System.Text
Imports System.Web

Public Class frmSetSession
    Inherits System.Web.UI.Page

    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        Dim sEncoded As String

        ' Backslashes are doubled first, so "A\B" becomes "A\\B".
        sEncoded = Server.UrlEncode(Convert.ToBase64String(Encoding.ASCII.GetBytes("srv=" + Request.QueryString("srv").Replace("\", "\\") + "&db=" + Request.QueryString("db").Replace("\", "\\") + "&cube=" + Request.QueryString("cube").Replace("\", "\\") + "&time=" + Request.QueryString("time").Replace("\", "\\"))))

        Response.Redirect("frmMain.aspx?id=" + sEncoded)

    End Sub

End Class
