Imports System.Web.UI
Imports System.Web.UI.WebControls

Public Class frmDrillUp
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
    Dim strSrv As String
    Dim strDb As String
    Dim strDimLabels As String
    Dim strDimValues As String
    Dim strDimBase As String
    Dim intCount As Integer
    Dim strCube As String
    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        'Put user code to initialize the page here

        strSrv = Request.QueryString("srv")
        ' Underscores in db become spaces, and each run of three underscores in mdx becomes '&',
        ' before either value is used.
        strDb = Replace(Request.QueryString("db"), "_", " ")
        txtMDX.Value = Replace(Request.QueryString("mdx"), "___", "&")
        strCube = Request.QueryString("cube")
        ' These script variables are written on every request, postbacks included. Each value goes
        ' through ToJsString so it stays inside its single-quoted literal.
        Response.Write("<script language=""javascript"">" & vbCrLf & " var strSrv='" & ToJsString(strSrv) & "';" & vbCrLf)
        Response.Write("var strDb='" & ToJsString(strDb) & "';" & vbCrLf)
        Response.Write("var strCube='" & ToJsString(strCube) & "';" & vbCrLf & "</script>")
        If Not Page.IsPostBack Then
            Dim strConn As String = "Datasource=" & QuoteConnValue(strSrv) & "; Provider=msolap; Initial Catalog=" & QuoteConnValue(strDb) & ";"
            Dim DimLabels() As String, DimValues() As String

            Response.Write("<script language=""javascript"">" & vbCrLf)
            ' On first load the client variable strMdx starts empty; only btnOk_Click later writes
            ' a rebuilt query into it.
            Response.Write("strMdx = '';" & vbCrLf)
            Response.Write("</script>")

            ' Drill-up is offered only when the lower-cased query has a column axis and no empty
            ' set literal.
            If txtMDX.Value.ToLower.IndexOf("on columns") <> -1 And txtMDX.Value.ToLower.IndexOf("{}") = -1 Then
                strDimLabels = ""
                strDimBase = ""
                strDimValues = ""
                ' The parser fills three comma-separated strings and intCount. These are kept in
                ' the page controls so that index i lines up across labels, values and base on
                ' postback.
                objDrillUp.parseMDX4Dims_DrillUp(txtMDX.Value, strDimLabels, strDimValues, strDimBase, intCount, strConn)
                txtDimLabels.Value = strDimLabels
                txtDimValues.Value = strDimValues
                txtDimBase.Value = strDimBase
                txtCount.Value = CStr(intCount)
                If strDimLabels <> "" Then
                    DimLabels = strDimLabels.Split(",")
                    DimValues = strDimValues.Split(",")
                    lstRows.Items.Clear()
                    Dim i As Integer
                    For i = 0 To DimLabels.Length - 1
                        ' Item text is the value's prefix before its first '.' plus the label,
                        ' e.g. '[Time].[1997]' with label '1997' shows '[Time] 1997'. Each value
                        ' must contain a '.'. The item value is the index i, used later to look up
                        ' DimValues and DimBase.
                        lstRows.Items.Add(New ListItem(DimValues(i).Substring(0, DimValues(i).IndexOf(".")) & " " & DimLabels(i), CStr(i)))
                    Next
                Else
                    lstRows.Visible = False
                    btnOk.Visible = False
                    lblMessage.Text = "DillUp is not possible...."
                End If
            Else
                lstRows.Visible = False
                btnOk.Visible = False
                lblMessage.Text = "DilldUp is not possible...."
            End If
        End If
    End Sub

    Private Sub btnOk_Click(ByVal sender As System.Object, ByVal e As System.Web.UI.ImageClickEventArgs) Handles btnOk.Click
        Dim i As Integer
        Dim sflag As Boolean
        Dim DimLabels() As String
        Dim DimValues() As String
        Dim DimBase() As String

        ' sflag stays False unless at least one item is selected; the loop stops at the first hit.
        For i = 0 To lstRows.Items.Count - 1
            If lstRows.Items(i).Selected Then
                sflag = True
                Exit For
            End If
        Next
        If sflag = True Then
            Dim Dimension() As String
            Dim DrillUp() As String
            Dim strMdx As String
            Dim p, q As Integer
            ' Both arrays have one slot per counted dimension, so every DimBase entry must be an
            ' index below txtCount.
            ReDim Dimension(CInt(txtCount.Value) - 1), DrillUp(CInt(txtCount.Value) - 1)
            Dim strONCol As String
            strMdx = txtMDX.Value.ToLower
            ' Adding 10, the length of 'on columns', starts the slice just after that keyword. For
            ' example, 'select {[m]} on columns, {[a].[b]} on rows from c' yields ', {[a].[b]}',
            ' which is trimmed and stripped of its leading comma to give '{[a].[b]}'.
            p = strMdx.IndexOf("on columns") + 10
            q = strMdx.IndexOf("on rows")
            strONCol = strMdx.Substring(p, q - p).Trim
            strONCol = CStr(IIf(strONCol.Substring(0, 1) = ",", strONCol.Substring(1).Trim, strONCol))
            Dim k As Integer
            For k = 0 To CInt(txtCount.Value) - 1
                objDrillUp.parseDim_DrillDown(strONCol, Dimension(k))
            Next
            DimLabels = txtDimLabels.Value.Split(",")
            DimValues = txtDimValues.Value.Split(",")
            DimBase = txtDimBase.Value.Split(",")
            Dim j As Integer
            For j = 0 To lstRows.Items.Count - 1
                If lstRows.Items(j).Selected Then
                    ' Selected members are grouped by their DimBase index. For example,
                    ' '[t].[1997]' and '[t].[1998]' both with base 1 give DrillUp(1) =
                    ' '[t].[1997].Parent,[t].[1998].Parent'. The comparison with Nothing is also
                    ' True for an empty string.
                    If DrillUp(CInt(DimBase(j))) = Nothing Then
                        DrillUp(CInt(DimBase(j))) = DrillUp(CInt(DimBase(j))) & DimValues(j) & ".Parent"
                    Else
                        DrillUp(CInt(DimBase(j))) = DrillUp(CInt(DimBase(j))) & "," & DimValues(j) & ".Parent"
                    End If
                End If
            Next
            strMdx = txtMDX.Value.ToLower
            Dim l As Integer
            For l = 0 To CInt(txtCount.Value) - 1
                If DrillUp(l) <> Nothing Then
                    ' Each filled slot replaces every occurrence of the lower-cased Dimension(l)
                    ' in the lower-cased query, so the result is lower-case apart from the
                    ' inserted DrillUp text.
                    strMdx = strMdx.Replace(Dimension(l).ToLower, DrillUp(l))
                End If
            Next
            ' ToJsString emits no raw quote characters, so the query text cannot end this
            ' double-quoted literal early.
            Response.Write("<script language=""javascript"">" & vbCrLf & "strMdx = """ & ToJsString(strMdx) & """;" & vbCrLf & "</script>")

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
