Imports System.IO
Imports System.Web
Imports Commlibr
Imports System.Web.Security

Partial Public Class frmChart
    Inherits System.Web.UI.Page

#Region " Web Form Designer Generated Code "
    Protected WithEvents txtQuery As System.Web.UI.HtmlControls.HtmlInputHidden
    Protected WithEvents pnlChart As System.Web.UI.WebControls.Panel
    Protected WithEvents lblFilter As System.Web.UI.WebControls.Label
    Protected WithEvents litFilter As System.Web.UI.WebControls.Literal

    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

    End Sub

    'NOTE: The following placeholder declaration is required by the Web Form Designer.
    'Do not delete or move it.
    Private designerPlaceholderDeclaration As System.Object

    Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Init
        'CODEGEN: This method call is required by the Web Form Designer
        'Do not modify it using the code editor.
        InitializeComponent()
    End Sub
#End Region

    ''' <summary>
    ''' Returns the clsUserRight object stored in session under "User_Rights", or Nothing when that
    ''' entry is absent.
    ''' </summary>
    Public Function GetRight() As clsUserRight
        Return CType(Session("User_Rights"), clsUserRight)
    End Function

    Protected Chart1() As Dundas.Charting.WebControl.Chart

    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        ' This runs before the common session check, so the "Expired" cookie is already set or
        ' removed by the time clsCommonLib.checkSession looks at the session.
        IsSessionExpired()
        Dim obj As New clsCommonLib
        obj.checkSession(Session, Response)
        obj = Nothing
        litFilter.Visible = False
        ' The "srv" parameter must be present, or Replace throws. Backslashes are doubled, so
        ' "HOST\INST" becomes "HOST\\INST".
        Dim strServer As String = Request.QueryString("srv").Replace("\", "\\").ToString
        ' Underscores in the query string stand for spaces, so "Sales_Db" becomes "Sales Db".
        Dim strDB As String = Replace(Request.QueryString("db"), "_", " ").ToString
        Dim strCube As String = Replace(Request.QueryString("cube"), "_", " ").ToString
        Dim strMDX As String = ""
        Dim strFilename As String = ""
        ' Creates the shared chart export folder if needed, then deletes every file in it on each
        ' page load. A file that cannot be deleted is skipped silently, so one locked file does
        ' not stop the chart from being built.
        If Not Directory.Exists(Server.MapPath("users\Shared\ChartPreviewExport")) Then
            Directory.CreateDirectory(Server.MapPath("users\Shared\ChartPreviewExport"))
        End If
        Dim strFiles As String() = Directory.GetFiles(Server.MapPath("users\Shared\ChartPreviewExport"))
        For Each strtmpFiles As String In strFiles
            Try
                Kill(strtmpFiles)
            Catch
            End Try
        Next

        ' The query-string MDX is used only when nothing was posted in txtQuery. It is copied into
        ' the hidden field, so later postbacks read it from the form instead. "___" is turned back
        ' into "&" because a literal "&" would split the query string.
        If (Request.QueryString("mdx") <> "" And Request.Form("txtQuery") = "") Then 'isQuery not true mean will come from results
            strMDX = Replace(Request.QueryString("mdx"), "___", "&")
            txtQuery.Value = Replace(Request.QueryString("mdx"), "___", "&")
        Else
            strMDX = Request.Form("txtQuery")
        End If
        If strMDX <> "" Then
            ' A chart is drawn only when the MDX has both axes, checked without regard to case.
            ' For example, "... ON COLUMNS, ... ON ROWS FROM c" passes, while a single-axis query
            ' renders nothing.
            If strMDX.ToLower.IndexOf("on columns") <> -1 And strMDX.ToLower.IndexOf("on rows") <> -1 Then
                lblFilter.Text = ""
                ' This match is case-sensitive. When any of these set functions appears, the
                ' filter text saved in Session("Filter_Criteria") is shown above the chart.
                If strMDX.IndexOf("TopCount") <> -1 Or _
                    strMDX.IndexOf("BottomCount") <> -1 Or _
                    strMDX.IndexOf("TopPercent") <> -1 Or _
                    strMDX.IndexOf("BottomPercent") <> -1 Or _
                    strMDX.IndexOf("TopSum") <> -1 Or _
                    strMDX.IndexOf("BottomSum") <> -1 Or _
                    strMDX.IndexOf("Filter") <> -1 Then
                    litFilter.Visible = True
                    lblFilter.Text = CStr(Session("Filter_Criteria"))
                End If
                ' A fresh Anthem panel is placed inside pnlChart and handed to
                ' frmMain.CreateChart. strFilename is written to the response only if it is
                ' non-empty after that call.
                Dim pnlAnthem As New Anthem.Panel : pnlChart.Controls.Add(pnlAnthem)
                Call New frmMain().CreateChart(strServer, strDB, strMDX, pnlAnthem, strFilename)
                If strFilename <> "" Then
                    Response.Write(strFilename)
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Sets the "Expired" cookie to "1" when the session holds no items, and otherwise removes it
    ''' from this response's cookies.
    ''' </summary>
    Private Sub IsSessionExpired()
        If Session.Contents.Count = 0 Then
            Response.SetCookie(New HttpCookie("Expired", "1"))
        Else
            Response.Cookies.Remove("Expired")
        End If
    End Sub
End Class
