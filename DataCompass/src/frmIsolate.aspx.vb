''' <summary>
''' Lets a user choose row members from an MDX query passed in the query string and produces a query
''' rebuilt around that choice. Page_Load decodes the query string and writes server, database and
''' cube into client script variables. On first load it asks clsGridActions.parseMDX4Dims_Eliminate
''' for candidate row members and fills lstRows, or hides the list when the query has no usable rows
''' axis. The hidden txtMDX carries the query across postbacks. btnOk_Click builds a new rows
''' expression from the selection, updateMDX maps its sets back onto the original query through
''' getDimsFromMDX, and the result reaches the client in strMdx.
''' </summary>
Public Class frmIsolate
    Inherits System.Web.UI.Page

#Region " Web Form Designer Generated Code "

    'This call is required by the Web Form Designer.
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

    End Sub
    Protected WithEvents lstRows As System.Web.UI.WebControls.ListBox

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

        Dim objGrid As New clsGridActions
        Dim sdb, sMDX, sServer, sCube, fldNames, sFlds As String


        sServer = Request.QueryString("srv")
        ' The database name arrives with spaces written as underscores, and the query arrives with
        ' '&' written as '___', because a raw '&' would end the query-string value.
        sdb = Replace(Request.QueryString("db"), "_", " ")
        txtMDX.Value = Replace(Request.QueryString("mdx"), "___", "&")

        sCube = Request.QueryString("cube")


        Response.Write("<script language=""javascript"">" & vbCrLf & _
                        " var strSrv='" & HttpUtility.JavaScriptStringEncode(sServer) & "';" & vbCrLf)
        Response.Write("var strDb='" & HttpUtility.JavaScriptStringEncode(sdb) & "';" & vbCrLf)
        Response.Write("var strCube='" & HttpUtility.JavaScriptStringEncode(sCube) & "';" & vbCrLf & _
                        "</script>")

        ' strMdx is reset to empty on the first load, and again on a click with nothing selected,
        ' so the client only gets a query after a valid selection.
        If Not IsPostBack Then
            Dim sConnstring As String
            sConnstring = "Datasource=" & QuoteConnValue(sServer) & "; Provider=msolap; Initial Catalog=" & QuoteConnValue(sdb) & ";"
            Response.Write("<script language=""javascript"">" & vbCrLf & _
                            "strMdx = '';" & vbCrLf & _
                            "</script>")

            ' The query must have a rows axis and must not contain an empty set '{}'; the checks
            ' run on lowercase text, so keyword case does not matter.
            If txtMDX.Value.ToLower.IndexOf("on rows") <> -1 And txtMDX.Value.ToLower.IndexOf("{}") = -1 Then
                fldNames = ""
                sFlds = ""
                sMDX = ""
                ' fldNames and sMDX are read back afterwards as comma-separated lists that are
                ' paired by position; sConnstring gives the parser access to the cube.
                objGrid.parseMDX4Dims_Eliminate(txtMDX.Value, fldNames, sMDX, sFlds, sConnstring)
                If fldNames <> "" Then
                    Dim astrFlds() As String = fldNames.Split(CType(",", Char))
                    Dim astrMDX() As String = sMDX.Split(CType(",", Char))
                    Dim intCntr As Integer
                    lstRows.Items.Clear()
                    For intCntr = 0 To astrFlds.Length - 1
                        ' Each sMDX entry must contain a '.', and sMDX needs at least as many
                        ' entries as fldNames. The display text is the dimension part before the
                        ' first '.' followed by the field name, and the value keeps the whole
                        ' member.
                        lstRows.Items.Add(New ListItem(astrMDX(intCntr).Substring(0, astrMDX(intCntr).IndexOf(".")) & " " & astrFlds(intCntr), astrMDX(intCntr)))
                    Next
                Else
                    lstRows.Visible = False
                    btnOk.Visible = False
                    lblMessage.Text = "Isolation is not possible...."
                End If
            Else
                lstRows.Visible = False
                btnOk.Visible = False
                lblMessage.Text = "Isolation is not possible...."
            End If
        End If
    End Sub

    Protected WithEvents btnOk As System.Web.UI.WebControls.ImageButton
    Private Sub btnOk_Click(ByVal sender As System.Object, ByVal e As System.Web.UI.ImageClickEventArgs) Handles btnOk.Click
        Dim bRows As Boolean
        Dim intCntr, intCrsCntr, intEnd As Integer
        For intCntr = 0 To lstRows.Items.Count - 1
            If lstRows.Items(intCntr).Selected Then
                bRows = True
                Exit For
            End If
        Next
        If bRows Then
            Dim sMDX, sSelRows, sOldRows, sTemp, sResult As String
            sMDX = ""
            sSelRows = ""
            sTemp = ""
            sOldRows = txtMDX.Value.ToLower
            sResult = txtMDX.Value.ToLower
            intCntr = 0
            intCrsCntr = 0
            If lstRows.Items.Count > 0 Then
                ' Adding 11 keeps 'on columns' (10 characters) plus the character after it. The
                ' old rows expression up to 'on rows' is dropped, and sResult keeps the text from
                ' 'on rows' onward.
                sMDX = sResult.Substring(0, sResult.IndexOf("on columns") + 11)
                sResult = sResult.Substring(sMDX.Length, sResult.Length - sMDX.Length)
                sSelRows = sResult.Substring(0, sResult.IndexOf("on rows"))
                sResult = sResult.Substring(sSelRows.Length, sResult.Length - sSelRows.Length)
                sSelRows = ""
                ' Selected items are handled in list order. If an item's dimension (the text
                ' before its first '.') already appears in sTemp, the item joins the open set. A
                ' new dimension closes the set, wraps everything so far in CROSSJOIN and adds one
                ' to intEnd. For example, [a].[x], [a].[y], [b].[z] give {[a].[x], then
                ' {[a].[x],[a].[y], then CROSSJOIN({[a].[x],[a].[y]},{[b].[z]. The closing brace
                ' and one ')' are added afterwards.
                For intCntr = 0 To lstRows.Items.Count - 1
                    If lstRows.Items(intCntr).Selected Then
                        intcrscntr = intcrscntr + 1
                        If intcrscntr > 1 Then
                            If sTemp.IndexOf(lstRows.Items(intCntr).Value.Substring(0, lstRows.Items(intCntr).Value.IndexOf("."))) <> -1 Then
                                sSelRows = sSelRows & "," & lstRows.Items(intCntr).Value
                            Else
                                intEnd = intEnd + 1
                                sSelRows = "CROSSJOIN(" & sSelRows & "},{" & lstRows.Items(intCntr).Value
                            End If
                        Else
                            sSelRows = "{" & lstRows.Items(intCntr).Value
                        End If
                        sTemp = sTemp & lstRows.Items(intCntr).Value & ","
                    End If
                Next
                sSelRows = sSelRows & "}"
                For intCntr = 0 To intEnd - 1
                    sSelRows = sSelRows & ")"
                Next
                sResult = sMDX & sSelRows & sResult
            End If
            ' The original query is passed as sNew, so the original is the text that gets
            ' rewritten; the rebuilt query only supplies the contents of the sets.
            sResult = updateMDX(sOldRows, sResult)
            Response.Write("<script language=""javascript"">" & vbCrLf & _
                            "strMdx = """ & HttpUtility.JavaScriptStringEncode(sResult) & """;" & vbCrLf & _
                            "</script>")
        Else
            lblMessage.Text = "Please select items from the List."
            Response.Write("<script language=""javascript"">" & vbCrLf & _
                            "strMdx = '';" & vbCrLf & _
                            "</script>")
        End If

    End Sub
    ''' <summary>
    ''' Returns the contents of every '{...}' set found before 'from', joined with ';'. It splits on
    ''' '}' and keeps whatever follows the first '{' in each piece. For example, 'select {[a].[x]}
    ''' on columns, crossjoin({[b].[y]},{[c].[z]}) on rows from' gives '[a].[x];[b].[y];[c].[z]'.
    ''' </summary>
    Private Function getDimsFromMDX(ByVal sMDX As String) As String
        sMDX = sMDX.ToLower
        sMDX = Left(sMDX, sMDX.IndexOf("from"))
        Dim sTokens() As String
        sTokens = sMDX.Split(CType("}", Char))
        Dim sDims, sTemp As String
        sDims = ""
        For Each sTemp In sTokens
            If sTemp.IndexOf("{") <> -1 Then
                sTemp = Right(sTemp, sTemp.Length - sTemp.IndexOf("{") - 1).Trim
                If sDims = "" Then
                    sDims = sTemp
                Else
                    sDims &= ";" & sTemp
                End If
            End If
        Next
        getDimsFromMDX = sDims
    End Function

    ''' <summary>
    ''' For each set in sNew, finds the set in sOld that contains the same dimension prefix and
    ''' substitutes that set's text. For example, if sOld's sets are '[a].[x],[a].[y];[b].[z]', an
    ''' original set '[a].[q]' becomes '[a].[x],[a].[y]'. Sets whose prefix is not found stay
    ''' unchanged.
    ''' </summary>
    Private Function updateMDX(ByVal sNew As String, ByVal sOld As String) As String
        sOld = sOld.ToLower
        sNew = sNew.ToLower

        Dim sDimpos As String = getDimsFromMDX(sOld)
        Dim sTokensNew() As String
        Dim sTempNewDims As String = getDimsFromMDX(sNew)
        sTokensNew = sTempNewDims.Split(CType(";", Char))
        Dim sNewDim, sTemp As String
        Dim iPos As Integer
        For Each sNewDim In sTokensNew
            ' This is a plain substring search, so the first occurrence of the prefix wins. The
            ' next ';' after it and the last ';' before it mark the edges of the whole set.
            iPos = sDimpos.IndexOf(Left(sNewDim, sNewDim.IndexOf(".")))
            If iPos <> -1 Then
                iPos = sDimpos.IndexOf(";", iPos)
                sTemp = sDimpos
                If iPos <> -1 Then
                    sTemp = Left(sTemp, iPos)
                End If
                iPos = sTemp.LastIndexOf(";")
                If iPos <> -1 Then
                    sTemp = Right(sTemp, sTemp.Length - iPos - 1)
                End If
                sNew = sNew.Replace(sNewDim, sTemp)
            End If
        Next
        updateMDX = sNew
    End Function

#Region " Variables"
    Protected WithEvents txtMDX As System.Web.UI.HtmlControls.HtmlInputHidden
    Protected WithEvents lblMessage As System.Web.UI.WebControls.Label
#End Region

End Class
