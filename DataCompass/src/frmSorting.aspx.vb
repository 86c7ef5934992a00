Imports System.Web.UI.WebControls

Public Class frmSorting
    Inherits System.Web.UI.Page

#Region " Web Form Designer Generated Code "

    'This call is required by the Web Form Designer.
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
        Me.ID = "frmSort"
    End Sub

    Private designerPlaceholderDeclaration As System.Object

    Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Init
        'CODEGEN: This method call is required by the Web Form Designer
        'Do not modify it using the code editor.
        InitializeComponent()
    End Sub

#End Region

    ''' <summary>
    ''' Filled from the query string in Page_Load on every request, postbacks included.
    ''' </summary>
    Dim strSrv, strDb, strMDX, strCube As String

    Protected WithEvents drpRows As System.Web.UI.WebControls.DropDownList
    Protected WithEvents rdbAsc As System.Web.UI.WebControls.RadioButton
    Protected WithEvents lblMessage As System.Web.UI.WebControls.Label

    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load

        Dim strConn As String
        strSrv = Request.QueryString("srv")
        ' The query string carries encoded forms: underscores in db become spaces, so Sales_Data
        ' becomes Sales Data, and each ___ in mdx becomes &.
        strDb = Replace(Request.QueryString("db"), "_", " ")
        strMDX = Replace(Request.QueryString("mdx"), "___", "&")
        strCube = Request.QueryString("cube")

        ' These globals are written on every request for the page's client script;
        ' JavaScriptStringEncode keeps quotes or line breaks in the values inside the literals.
        Response.Write("<script language=""javascript"">" & ControlChars.CrLf & _
           " var strSrv='" & HttpUtility.JavaScriptStringEncode(strSrv) & "';" & ControlChars.CrLf)
        Response.Write("var strDb='" & HttpUtility.JavaScriptStringEncode(strDb) & "';" & ControlChars.CrLf)
        Response.Write("var strCube='" & HttpUtility.JavaScriptStringEncode(strCube) & "';" & ControlChars.CrLf & ControlChars.CrLf)
        Response.Write("var strMdxx=""" & HttpUtility.JavaScriptStringEncode(strMDX) & """;" & ControlChars.CrLf & "</script>")

        If Not Page.IsPostBack Then

            Dim clsG As New clsGridActions
            Dim strRows, strHierarchy, strAxis As String
            Dim strSplit, strSplitHierarchy, strAllSplit As String()
            Dim i As Integer
            ' OLE DB connection string for the msolap provider, used only by the parser call
            ' below.
            strConn = "Datasource=" & QuoteConnValue(strSrv) & "; Provider=msolap; Initial Catalog=" & QuoteConnValue(strDb) & ";"

            ' On first load strMdx is emptied, so the client sees no sorted query until OK is
            ' clicked.
            Response.Write("<script language=""javascript"">" & ControlChars.CrLf & "strMdx = '';" & ControlChars.CrLf & "</script>")

            ' Sorting is offered only when the query, ignoring case, has an ON COLUMNS axis and
            ' contains no empty set {}.
            If strMDX.ToLower.IndexOf("on columns") <> -1 And strMDX.ToLower.IndexOf("{}") = -1 Then
                strRows = ""
                strAxis = ""
                strHierarchy = ""
                ' The three outputs start empty; any parser exception shows its message and leaves
                ' the dropdown unfilled.
                Try
                    clsG.parseMDX4Dims_Sort(strMDX, strRows, strHierarchy, strAxis, strConn)
                Catch ex As Exception
                    lblMessage.Text = ex.Message
                    Exit Sub
                End Try

                If strRows <> "" Then
                    ' Rows and hierarchies are parallel comma lists: rows Year,Product|Cat with
                    ' hierarchies [Time].[Year],[Prod] add one item, text Year and value
                    ' [Time].[Year], because entries containing | are skipped.
                    strSplit = strRows.Split(",")
                    strSplitHierarchy = strHierarchy.Split(",")
                    strAllSplit = strAxis.Split(",")

                    drpRows.Items.Clear()
                    For i = 0 To strSplit.Length - 1
                        If strSplit(i).IndexOf("|") < 0 Then
                            drpRows.Items.Add(New ListItem(strSplit(i), strSplitHierarchy(i)))
                        End If
                    Next
                Else
                    drpRows.Visible = False
                    btnOk.Visible = False
                    lblMessage.Text = "Sorting is not possible...."
                End If
            Else
                drpRows.Visible = False
                btnOk.Visible = False
                lblMessage.Text = "Sorting is not possible...."
            End If

        End If
    End Sub
    Protected WithEvents rdbDes As System.Web.UI.WebControls.RadioButton
    Protected WithEvents btnOk As System.Web.UI.WebControls.ImageButton

    Private Sub btnOk_Click(ByVal sender As System.Object, ByVal e As System.Web.UI.ImageClickEventArgs) Handles btnOk.Click

        Dim strQuery, strPartAfterLastBrace As String

        strQuery = Replace(Request.QueryString("mdx"), "___", "&")
        ' With no items in the dropdown, the query goes back unchanged.
        If drpRows.Items.Count > 0 Then
            ' Wraps the last {...} set in order(set,value,ASC or DESC) and keeps the text after
            ' it. For ...{[B].Members} ON ROWS FROM [C], the tail ON ROWS FROM [C] is cut off, the
            ' set becomes order({[B].Members},[X], ASC), and the tail is appended again.
            strPartAfterLastBrace = strQuery.Substring(strQuery.LastIndexOf("}") + 1, strQuery.Length - strQuery.LastIndexOf("}") - 1)
            strQuery = strQuery.Substring(0, strQuery.Length - strPartAfterLastBrace.Length)
            If rdbAsc.Checked = True Then
                strPartAfterLastBrace = "," & drpRows.SelectedValue & ", ASC)" & strPartAfterLastBrace
            Else
                strPartAfterLastBrace = "," & drpRows.SelectedValue & ", DESC)" & strPartAfterLastBrace
            End If
            strQuery = strQuery.Substring(0, strQuery.LastIndexOf("{")) & "order(" & strQuery.Substring(strQuery.LastIndexOf("{"), strQuery.Length - strQuery.LastIndexOf("{")) & strPartAfterLastBrace
        End If
        ' The result is handed to client script as strMdx, encoded so it stays inside the
        ' double-quoted literal.
        Response.Write("<script language=""javascript"">" & ControlChars.CrLf & "strMdx = """ & HttpUtility.JavaScriptStringEncode(strQuery) & """;" & ControlChars.CrLf & "</script>")
    End Sub
End Class
