Imports System.Web.UI.WebControls
Imports ADODB
Imports ADOMD

Public Class frmExpand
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
    ''' <summary>
    ''' Grid helper that parses the query's row axis for the first page load and, on postback,
    ''' returns the row-axis dimension text for each dimension.
    ''' </summary>
    Protected objExpand As New clsGridActions
    Protected WithEvents lstRows As System.Web.UI.WebControls.ListBox
    Protected WithEvents btnOk As System.Web.UI.WebControls.ImageButton
    ''' <summary>
    ''' These hidden inputs carry the parse results across the postback: the query, and then
    ''' comma-separated lists of row labels, member values, dimension indexes and expand flags that
    ''' line up by position, plus the dimension count.
    ''' </summary>
    Protected WithEvents txtMDX As System.Web.UI.HtmlControls.HtmlInputHidden
    Protected WithEvents txtDimLabels As System.Web.UI.HtmlControls.HtmlInputHidden
    Protected WithEvents txtDimValues As System.Web.UI.HtmlControls.HtmlInputHidden
    Protected WithEvents txtDimBase As System.Web.UI.HtmlControls.HtmlInputHidden
    Protected WithEvents txtCount As System.Web.UI.HtmlControls.HtmlInputHidden
    Protected WithEvents txtExpandable As System.Web.UI.HtmlControls.HtmlInputHidden
    Protected WithEvents lblMessage As System.Web.UI.WebControls.Label

    ''' <summary>
    ''' Each request writes the server, database and cube as script variables, but only the first
    ''' load parses the query and fills the list.
    ''' </summary>
    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        'Put user code to initialize the page here
        Dim strRows() As String, strValues As String, strConnect As String, strDims() As String, strDim As String, strDb As String, strCube As String
        Dim i As Integer, str As String, ary() As String, strExpand As String, strExpandable() As String, lp As Integer
        str = Request.QueryString("srv")
        ' The query string encodes spaces in the database name as "_" and each "&" in the query as
        ' "___", so both are restored here.
        strDb = Replace(Request.QueryString("db"), "_", " ")
        txtMDX.Value = Replace(Request.QueryString("mdx"), "___", "&")
        strCube = Request.QueryString("cube")
        ' JsEncode keeps each value from ending the single-quoted literal or the script element.
        Response.Write("<script language=" & Chr(34) & "javascript" & Chr(34) & ">" & vbCrLf & " var strSrv='" & JsEncode(Request.QueryString("srv")) & "';" & vbCrLf)
        Response.Write("var strDb='" & JsEncode(strDb) & "';" & vbCrLf)
        Response.Write("var strCube='" & JsEncode(strCube) & "';" & vbCrLf & "</script>")
        If Not Page.IsPostBack Then
            strConnect = "Datasource=" & QuoteConnValue(str) & "; Provider=msolap; Initial Catalog=" & QuoteConnValue(strDb) & ";"
            ' Starts the client with an empty strMdx, so no rebuilt query is handed back before OK
            ' is pressed.
            Response.Write("<script language=" & Chr(34) & "javascript" & Chr(34) & ">" & vbCrLf & "strMdx = '';" & vbCrLf & "</script>")
            ' Expanding needs a row axis ("on rows") and no empty set "{}" anywhere in the query.
            If txtMDX.Value.ToLower.IndexOf("on rows") <> -1 And txtMDX.Value.ToLower.IndexOf("{}") = -1 Then
                str = "" : strDim = "" : strValues = ""
                ' The label, value, dimension, count and flag results are read back from the
                ' variables passed here.
                objExpand.parseMDX4Dims_Expand(txtMDX.Value, str, strValues, strDim, i, strExpand, strConnect)
                txtDimLabels.Value = str
                txtDimValues.Value = strValues
                txtDimBase.Value = strDim
                txtCount.Value = CStr(i)
                txtExpandable.Value = strExpand
                ' The leading comma lets the first flag match too, for example "1,0" becomes
                ' ",1,0", which contains ",1".
                If str <> "" And ("," & strExpand).IndexOf(",1") >= 0 Then
                    strRows = str.Split(CChar(","))
                    ary = strValues.Split(CChar(","))
                    strDims = strDim.Split(CChar(","))
                    strExpandable = strExpand.Split(CChar(","))
                    lstRows.Items.Clear()
                    For lp = 0 To strRows.Length - 1
                        If strExpandable(lp) = "1" Then
                            ' The text is the value up to its first "." plus the label, so
                            ' "[Time].[2004]" with label "2004" shows as "[Time] 2004". Each value
                            ' must contain a ".". The item value packs
                            ' label;value;dimension;flag;position, and the position is read back
                            ' on OK.
                            lstRows.Items.Add(New ListItem(ary(lp).Substring(0, ary(lp).IndexOf(".")) & " " & strRows(lp), strRows(lp) & ";" & ary(lp) & ";" & strDims(lp) & ";" & strExpandable(lp) & ";" & lp))
                        End If
                    Next
                Else
                    lstRows.Visible = False
                    btnOk.Visible = False
                    lblMessage.Text = "Expand is not possible...."
                End If
            Else
                lstRows.Visible = False
                btnOk.Visible = False
                lblMessage.Text = "Expand is not possible...."
            End If
        End If
    End Sub

    Private Sub btnOk_Click(ByVal sender As System.Object, ByVal e As System.Web.UI.ImageClickEventArgs) Handles btnOk.Click
        Dim flag As Boolean = False, j As Integer, strDimBase() As String, strSelValues() As String
        Dim a As Integer, strDims() As String, k As Integer, strExpandable() As String, strMdx As String
        Dim strDimLabel() As String, strValues() As String, str As String, ary_New() As String


        For j = 0 To lstRows.Items.Count - 1
            If lstRows.Items(j).Selected Then
                flag = True
                Exit For
            End If
        Next
        If flag Then
            ' There is one slot per dimension index, and the dimension indexes from txtDimBase
            ' address these slots.
            ReDim strDims(CInt(txtCount.Value) - 1)
            ReDim strSelValues(CInt(txtCount.Value) - 1)
            strMdx = txtMDX.Value.ToLower
            a = strMdx.IndexOf("on columns")
            k = strMdx.IndexOf("on rows")
            ' Keeps only the row-axis text, where 10 is the length of "on columns". For "select
            ' {a} on columns, {b} on rows" this gives ", {b}", and the next line strips the comma
            ' to leave "{b}".
            strMdx = strMdx.Substring(a + 10, k - (a + 10)).Trim
            strMdx = CStr(IIf(strMdx.Substring(0, 1) = ",", strMdx.Substring(1).Trim, strMdx))
            For j = 0 To CInt(txtCount.Value) - 1
                ' Each call gets the same row-axis text, and strDims(j) becomes the text to
                ' replace in the lowercased query.
                objExpand.parseDim_DrillDown(strMdx, strDims(j))
            Next
            ' All flags are reset so that only the items selected now get expanded.
            txtExpandable.Value = txtExpandable.Value.Replace("1", "0")
            strDimLabel = txtDimLabels.Value.Split(CChar(","))
            strValues = txtDimValues.Value.Split(CChar(","))
            strDimBase = txtDimBase.Value.Split(CChar(","))
            strExpandable = txtExpandable.Value.Split(CChar(","))
            For j = 0 To lstRows.Items.Count - 1
                If lstRows.Items(j).Selected = True Then
                    str = lstRows.Items(j).Value
                    ary_New = str.Split(CChar(";"))
                    ' Field 4 is the item's original row position, which indexes the flag list.
                    strExpandable(CInt(ary_New(4))) = "1"
                End If
            Next
            ' Builds each dimension's comma-separated member list, where an expanded member is
            ' followed by its children. For example, "[Time].[2004]" with flag 1 and
            ' "[Time].[2005]" with flag 0, both in dimension 0, give
            ' "[Time].[2004],[Time].[2004].CHILDREN,[Time].[2005]".
            For j = 0 To strDimLabel.Length - 1
                ' An unset slot is Nothing, so the first member is added without a leading comma.
                If strSelValues(CInt(strDimBase(j))) = Nothing Then
                    If strExpandable(j) = "1" Then
                        strSelValues(CInt(strDimBase(j))) += strValues(j)
                        strSelValues(CInt(strDimBase(j))) += "," & strValues(j) & ".CHILDREN"
                    Else
                        strSelValues(CInt(strDimBase(j))) += strValues(j)
                    End If
                Else
                    If strExpandable(j) = "1" Then
                        strSelValues(CInt(strDimBase(j))) += "," & strValues(j)
                        strSelValues(CInt(strDimBase(j))) += "," & strValues(j) & ".CHILDREN"
                    Else
                        strSelValues(CInt(strDimBase(j))) += "," & strValues(j)
                    End If
                End If
            Next
            ' The whole query is lowercased and so are the dimension texts, so they match, while
            ' the new member lists keep their case.
            strMdx = txtMDX.Value.ToLower
            For j = 0 To CInt(txtCount.Value) - 1
                If strSelValues(j) <> Nothing Then strMdx = strMdx.Replace(strDims(j).ToLower, strSelValues(j))
            Next
            ' Hands the rebuilt query to the client in a double-quoted literal, and JsEncode
            ' escapes double quotes as well.
            Response.Write("<script language=" & Chr(34) & "javascript" & Chr(34) & ">" & vbCrLf & "strMdx = " & Chr(34) & JsEncode(strMdx) & Chr(34) & ";" & vbCrLf & "</script>")
        Else
            lblMessage.Text = "Please select items from the List."
            ' Clears strMdx so the client does not act on a stale query.
            Response.Write("<script language=" & Chr(34) & "javascript" & Chr(34) & ">" & vbCrLf & "strMdx = '';" & vbCrLf & "</script>")
        End If
    End Sub

    Private Function JsEncode(ByVal value As String) As String
        If value Is Nothing Then Return ""
        Dim sb As New System.Text.StringBuilder(value.Length)
        Dim ch As Char
        For Each ch In value
            Dim code As Integer = AscW(ch)
            If code < 32 Or code = &H2028 Or code = &H2029 Or ch = "\"c Or ch = "'"c Or ch = """"c Or ch = "<"c Or ch = ">"c Or ch = "&"c Then
                sb.Append("\u")
                sb.Append(code.ToString("x4"))
            Else
                sb.Append(ch)
            End If
        Next
        Return sb.ToString()
    End Function
End Class
