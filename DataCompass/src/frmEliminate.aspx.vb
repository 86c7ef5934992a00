Imports System.Web.UI
Imports System.Web.UI.WebControls

Public Class frmEliminate
    Inherits System.Web.UI.Page

#Region " Web Form Designer Generated Code "

    'This call is required by the Web Form Designer.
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

    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        'Put user code to initialize the page here
        Dim objeliminate As New clsGridActions
        Dim strMDX As String, strConn As String, strSrv As String, strDb As String, strCube As String
        Dim strDimLabels As String, strDimValues As String
        Dim DimLabels() As String, DimValues() As String
        strSrv = Request.QueryString("srv")
        strDb = Replace(Request.QueryString("db"), "_", " ")
        txtMDX.Value = Replace(Request.QueryString("mdx"), "___", "&")
        strCube = Request.QueryString("cube")
        ' Client variables are written on every request; here the srv value is escaped straight
        ' from the query string.
        Response.Write("<script language=""javascript"">" & vbCrLf & " var strSrv='" & ToJsString(Request.QueryString("srv")) & "';" & vbCrLf)
        Response.Write("var strDb='" & ToJsString(strDb) & "';" & vbCrLf)
        Response.Write("var strCube='" & ToJsString(strCube) & "';" & vbCrLf & "</script>")
        If Not Page.IsPostBack Then
            strConn = "Datasource=" & QuoteConnValue(strSrv) & "; Provider=msolap; Initial Catalog=" & QuoteConnValue(strDb) & ";"

            Response.Write("<script language=""javascript"">" & vbCrLf)
            Response.Write("strMdx = '';" & vbCrLf)
            Response.Write("</script>")

            ' Elimination needs a row axis and no empty set literal in the lower-cased query.
            If txtMDX.Value.ToLower.IndexOf("on rows") <> -1 And txtMDX.Value.ToLower.IndexOf("{}") = -1 Then
                strDimLabels = ""
                strMDX = ""
                strDimValues = ""
                objeliminate.parseMDX4Dims_Eliminate(txtMDX.Value, strDimLabels, strDimValues, strMDX, strConn)
                If strDimLabels <> "" Then
                    DimLabels = strDimLabels.Split(",")
                    DimValues = strDimValues.Split(",")
                    lstRows.Items.Clear()
                    Dim i As Integer
                    For i = 0 To DimLabels.Length - 1
                        ' Here the item value is the member itself rather than an index, so
                        ' btnOk_Click rebuilds the row axis from item values alone.
                        lstRows.Items.Add(New ListItem(DimValues(i).Substring(0, DimValues(i).IndexOf(".")) & " " & DimLabels(i), DimValues(i)))
                    Next
                Else
                    lstRows.Visible = False
                    btnOk.Visible = False
                    lblMessage.Text = "Elimination is not possible...."
                End If
            Else
                lstRows.Visible = False
                btnOk.Visible = False
                lblMessage.Text = "Elimination is not possible...."
            End If
        End If
    End Sub

    Private Sub btnOk_Click(ByVal sender As System.Object, ByVal e As System.Web.UI.ImageClickEventArgs) Handles btnOk.Click
        Dim i As Integer
        Dim sflag As Boolean
        ' sflag stays False unless at least one item is selected.
        For i = 0 To lstRows.Items.Count - 1
            If lstRows.Items(i).Selected Then
                sflag = True
                Exit For
            End If
        Next
        If sflag = True Then
            Dim strMDX As String = ""
            Dim strFirst As String = ""
            Dim strOnRows As String = ""
            Dim DimCrossJoined As String = ""
            Dim m As Integer = 0
            Dim strDim As String = ""
            strMDX = txtMDX.Value.ToLower
            If lstRows.Items.Count > 0 Then
                ' Adding 11 keeps 'on columns' plus one following character in strFirst. The old
                ' row set is cut into strOnRows and then discarded, leaving strMDX starting at 'on
                ' rows'.
                strFirst = strMDX.Substring(0, strMDX.IndexOf("on columns") + 11)
                strMDX = strMDX.Substring(strFirst.Length, strMDX.Length - strFirst.Length)
                strOnRows = strMDX.Substring(0, strMDX.IndexOf("on rows"))
                strMDX = strMDX.Substring(strOnRows.Length, strMDX.Length - strOnRows.Length)
                strOnRows = ""
                Dim j As Integer
                ' Only unselected items survive. The first opens a set, and a member whose prefix
                ' is already in DimCrossJoined joins the current set. A new prefix closes the set
                ' and starts a CROSSJOIN, adding one ')' to strDim.
                For j = 0 To lstRows.Items.Count - 1
                    If Not lstRows.Items(j).Selected Then
                        m = m + 1
                        If m > 1 Then
                            ' The prefix test is a substring search over the comma-joined earlier
                            ' values, compared in the items' own casing, since those values are
                            ' not lower-cased.
                            If DimCrossJoined.IndexOf(lstRows.Items(j).Value.Substring(0, lstRows.Items(j).Value.IndexOf("."))) <> -1 Then
                                strOnRows = strOnRows & "," & lstRows.Items(j).Value
                            Else
                                strDim += ")"
                                ' For example, unselected '[a].[x]', '[a].[y]', '[b].[z]' build
                                ' '{[a].[x],[a].[y]' and then
                                ' 'CROSSJOIN({[a].[x],[a].[y]},{[b].[z]', with strDim holding ')'.
                                strOnRows = "CROSSJOIN(" & strOnRows & "},{" & lstRows.Items(j).Value
                            End If
                        Else
                            strOnRows = "{" & lstRows.Items(j).Value
                        End If
                        DimCrossJoined = DimCrossJoined & lstRows.Items(j).Value & ","
                    End If
                Next
                ' When every item was selected, only the text from the last space onward is kept
                ' as the target. For example, '... on rows from [sales]' becomes 'SELECT FROM
                ' [sales]', keeping the double space.
                If strOnRows.Trim = "" Then
                    strMDX = "SELECT FROM " & strMDX.Substring(strMDX.LastIndexOf(" "), strMDX.Length - strMDX.LastIndexOf(" "))
                Else
                    ' Closing the last set and appending strDim gives, for the example above,
                    ' 'CROSSJOIN({[a].[x],[a].[y]},{[b].[z]})', followed directly by the 'on rows'
                    ' text.
                    strOnRows = strOnRows & "}" & strDim
                    strMDX = strFirst & strOnRows & strMDX
                End If
            End If
            ' Escaping leaves no raw quote, so the rebuilt query stays inside this double-quoted
            ' literal.
            Response.Write("<script language=""javascript"">" & vbCrLf & "strMdx = """ & ToJsString(strMDX) & """;" & vbCrLf & "</script>")
        Else
            lblMessage.Text = "Please select items from the List."
            Response.Write("<script language=""javascript"">" & vbCrLf & "strMdx = '';" & vbCrLf & "</script>")
        End If
    End Sub

    Private Shared Function ToJsString(ByVal value As String) As String
        If value Is Nothing Then Return ""
        Dim sb As New System.Text.StringBuilder(value.Length)
        For Each c As Char In value
            If Char.IsLetterOrDigit(c) OrElse c = " "c OrElse c = "."c OrElse c = ","c OrElse c = "_"c OrElse c = "-"c Then
                sb.Append(c)
            Else
                sb.Append("\u" & AscW(c).ToString("x4"))
            End If
        Next
        Return sb.ToString()
    End Function
End Class
