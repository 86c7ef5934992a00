''' <summary>
''' Lets the user pick members from the row-axis dimensions of an MDX query and rewrites the query
''' so that each picked member is replaced by its children. On the first request, Page_Load checks
''' that the query has a columns axis and no empty set. It asks clsGridActions to list the drillable
''' members, then fills the list box from the result. The parse results are kept in hidden fields,
''' because btnOk_Click runs on a postback where Page_Load no longer parses. The click handler cuts
''' out the text between the columns and rows axes and rebuilds each touched dimension as a comma
''' list of .CHILDREN sets. It swaps those into the query and hands the new MDX to client script as
''' strMdx.
''' </summary>
Public Class frmDrillDown
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' The same helper instance serves both the first-load parse and the click-time dimension
    ''' extraction.
    ''' </summary>
    Protected objDrillDown As New clsGridActions


#Region " Web Form Designer Generated Code "

    'This call is required by the Web Form Designer.
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

    End Sub
    Protected WithEvents lstRows As System.Web.UI.WebControls.ListBox
    Protected WithEvents btnOk As System.Web.UI.WebControls.ImageButton
    Protected WithEvents txtMDX As System.Web.UI.HtmlControls.HtmlInputHidden
    Protected WithEvents txtDimLabels As System.Web.UI.HtmlControls.HtmlInputHidden
    Protected WithEvents txtDimValues As System.Web.UI.HtmlControls.HtmlInputHidden
    Protected WithEvents txtDimBase As System.Web.UI.HtmlControls.HtmlInputHidden
    Protected WithEvents txtCount As System.Web.UI.HtmlControls.HtmlInputHidden
    Protected WithEvents lblMessage As System.Web.UI.WebControls.Label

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
        Dim strSrv As String, strDb As String, strCube As String
        strSrv = Request.QueryString("srv")

        strDb = Replace(Request.QueryString("db"), "_", " ")
        ' Each "___" in the incoming mdx becomes "&", and the result is kept in a hidden field so
        ' it survives the postback.
        txtMDX.Value = Replace(Request.QueryString("mdx"), "___", "&")
        strCube = Request.QueryString("cube")

        ' These script variables are written on every request, postbacks included, and JsEncode
        ' keeps the values inside their quoted literals.
        Response.Write("<script language=""javascript"">" & vbCrLf & " var strSrv='" & JsEncode(strSrv) & "';" & vbCrLf)

        Response.Write("var strDb='" & JsEncode(strDb) & "';" & vbCrLf)
        Response.Write("var strCube='" & JsEncode(strCube) & "';" & vbCrLf & "</script>")
        Dim intCount As Integer
        Dim strConn As String
        If Not Page.IsPostBack Then
            strConn = "Datasource=" & QuoteConnValue(strSrv) & "; Provider=msolap; Initial Catalog=" & QuoteConnValue(strDb) & ";"
            Dim strDimLabels As String, strDimBase As String, strDimValues As String
            Dim arrLabels As String(), arrValues As String(), item_count As Integer, i As Integer
            Response.Write("<script language=""javascript"">" & vbCrLf)
            ' strMdx starts empty so that client script sees no rewritten query until OK produces
            ' one.
            Response.Write("strMdx = '';" & vbCrLf)
            Response.Write("</script>")

            ' Both tests run on a lower-cased copy, so keyword case in the query does not matter.
            If (txtMDX.Value.ToLower.IndexOf("on columns") <> -1) And (txtMDX.Value.ToLower.IndexOf("{}") = -1) Then


                strDimLabels = "" : strDimBase = "" : strDimValues = ""
                ' The labels, values, base indexes and count are read back from the variables
                ' passed in, then stored in hidden fields for the click handler.
                objDrillDown.parseMDX4Dims_DrillDown(txtMDX.Value, strDimLabels, strDimValues, strDimBase, intCount, strConn)

                txtDimLabels.Value = strDimLabels
                txtDimValues.Value = strDimValues
                txtDimBase.Value = strDimBase
                txtCount.Value = intCount
                ' Labels and values are parallel comma lists. Each item's value is its position i,
                ' which btnOk_Click uses to index the same lists. For example, value
                ' "[Time].[1997]" with label "1997" shows as "[Time] 1997".
                If strDimLabels <> "" Then
                    arrLabels = strDimLabels.Split(",")
                    arrValues = strDimValues.Split(",")
                    lstRows.Items.Clear()
                    For i = 0 To arrLabels.Length - 1
                        lstRows.Items.Add(New System.Web.UI.WebControls.ListItem(arrValues(i).Substring(0, arrValues(i).IndexOf(".")) & " " & arrLabels(i), i))
                    Next
                Else
                    Me.lstRows.Visible = False
                    Me.btnOk.Visible = False
                    lblMessage.Text = "Dilldown is not possible...."
                    Exit Sub
                End If
            Else
                Me.lstRows.Visible = False
                Me.btnOk.Visible = False
                lblMessage.Text = "Dilldown is not possible...."
            End If
        End If

    End Sub

    Private Sub btnOk_Click(ByVal sender As System.Object, ByVal e As System.Web.UI.ImageClickEventArgs) Handles btnOk.Click
        Dim bln As Boolean, i As Integer
        For i = 0 To lstRows.Items.Count - 1
            If lstRows.Items(i).Selected Then
                bln = True
                Exit For
            End If
        Next
        If bln Then
            ' Both arrays have one slot per dimension reported by the first-load parse.
            Dim arrDims(CInt(txtCount.Value) - 1) As String, arrNewDims(CInt(txtCount.Value) - 1) As String
            Dim strCurMdx As String, iStart As Integer, iEnd As Integer
            Dim arrDimLabels As String()
            Dim arrDimValues As String()
            Dim arrBase As String()
            strCurMdx = txtMDX.Value.ToLower()
            ' The +10 skips the ten characters of "on columns". For "select {a} on columns, {b} on
            ' rows from c", the cut text is ", {b}", and the next line drops the comma to leave
            ' "{b}".
            iStart = strCurMdx.IndexOf("on columns") + 10
            iEnd = strCurMdx.IndexOf("on rows")
            strCurMdx = strCurMdx.Substring(iStart, iEnd - iStart).Trim()
            strCurMdx = IIf(strCurMdx.Substring(0, 1) = ",", strCurMdx.Substring(1).Trim(), strCurMdx)

            ' Each call gets the same axis text and its own slot of arrDims for that dimension
            ' index.
            For i = 0 To CInt(txtCount.Value) - 1
                objDrillDown.parseDim_DrillDown(strCurMdx, arrDims(i))
            Next

            arrDimLabels = txtDimLabels.Value.Split(",")
            arrDimValues = txtDimValues.Value.Split(",")
            arrBase = txtDimBase.Value.Split(",")

            ' arrBase(i) names the dimension slot for item i. For example, two picks in slot 0
            ' build "v1.CHILDREN,v2.CHILDREN".
            For i = 0 To lstRows.Items.Count - 1
                If lstRows.Items(i).Selected Then
                    If arrNewDims(CInt(arrBase(i))) = Nothing Then
                        arrNewDims(CInt(arrBase(i))) = arrNewDims(CInt(arrBase(i))) & arrDimValues(i) & ".CHILDREN"
                    Else
                        arrNewDims(CInt(arrBase(i))) = arrNewDims(CInt(arrBase(i))) & "," & arrDimValues(i) & ".CHILDREN"
                    End If

                End If
            Next


            'Replcae with new set of dimensions
            strCurMdx = txtMDX.Value.ToLower()
            ' Matching is done against the lower-cased query, so the parsed dimension text is
            ' lowered too. Dimensions with no picks are left unchanged.
            For i = 0 To CInt(txtCount.Value) - 1
                If arrNewDims(i) = Nothing Then

                Else
                    strCurMdx = strCurMdx.Replace(arrDims(i).ToLower, arrNewDims(i))
                End If
            Next
            Response.Write("<script language=""javascript"">" & vbCrLf)
            ' The rebuilt query is lower-case apart from the inserted member values.
            Response.Write("strMdx = """ & JsEncode(strCurMdx) & """;" & vbCrLf)
            Response.Write("</script>")
        Else
            lblMessage.Text = "Please select items from the List."
            Response.Write("<script language=""javascript"">" & vbCrLf)
            Response.Write("strMdx = '';" & vbCrLf)
            Response.Write("</script>")

        End If

    End Sub

    Private Shared Function JsEncode(ByVal value As String) As String
        If value Is Nothing Then Return ""
        Dim sb As New System.Text.StringBuilder(value.Length)
        Dim c As Char
        Dim code As Integer
        For Each c In value
            code = AscW(c)
            If code < 32 Or code = &H2028 Or code = &H2029 Or c = "\"c Or c = "'"c Or c = """"c Or c = "<"c Or c = ">"c Or c = "&"c Then
                sb.Append("\u").Append(code.ToString("x4"))
            Else
                sb.Append(c)
            End If
        Next
        Return sb.ToString()
    End Function
End Class
