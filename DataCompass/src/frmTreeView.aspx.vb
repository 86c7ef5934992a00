Partial Public Class frmTreeView
    Inherits System.Web.UI.Page

    Protected WithEvents txtQueryNew As System.Web.UI.HtmlControls.HtmlInputHidden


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

    Protected WithEvents lblTree As System.Web.UI.WebControls.Label
    Protected WithEvents txtQuery As System.Web.UI.HtmlControls.HtmlInputHidden
    Protected WithEvents txtColumn As System.Web.UI.HtmlControls.HtmlInputHidden
    Protected WithEvents txtRow As System.Web.UI.HtmlControls.HtmlInputHidden
    Protected WithEvents txtLevels As System.Web.UI.HtmlControls.HtmlInputHidden
    Protected WithEvents txtCurrentLevel As System.Web.UI.HtmlControls.HtmlInputHidden
    ''' <summary>
    ''' Catalog used only to open the connection; Cset reuses that connection.
    ''' </summary>
    Protected Cat As ADOMD.Catalog    ' ADOMD Catalog Object
    ''' <summary>
    ''' Cellset for the MDX query; its axis 1 (rows) drives CheckValid and the tree builders.
    ''' </summary>
    Protected Cset As ADOMD.Cellset
    Private ib As Boolean = True
    ''' <summary>
    ''' Number of dimensions on the rows axis; the tree has one nesting level per dimension.
    ''' </summary>
    Private iTotalMem As Integer
    ''' <summary>
    ''' Starts at iTotalMem, then builtDBTree overwrites it with any child group size other than 1;
    ''' it bounds which recursive call reuses the parent position.
    ''' </summary>
    Private iInt As Integer
    ''' <summary>
    ''' Index of the next cell that a leaf node reads; it is shared by every call, so leaves take
    ''' cells in the order they are drawn.
    ''' </summary>
    Private iInt2 As Integer
    Private iIntTemp As Integer
    ''' <summary>
    ''' strChild is the shared buffer that builtDBTree and its recursive calls append to;
    ''' CreateGridNew4 clears it before each top-level node.
    ''' </summary>
    Private strTree, strChild As String
    Private arrMain As New ArrayList
    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Dim intCnt As Integer
        Dim strConnection As String
        Dim strServer As String
        Dim strCatalog As String
        Dim strCube As String
        Dim strMDX As String
        Dim arrTemp() As String
        Dim strTemp As String
        Dim arrTemp1() As String

        Dim strTemp1 As String
        Dim strTemp2 As String
        ' Backslashes in the server name are doubled before it goes into the connection string.
        strServer = Request.QueryString("srv").Replace("\", "\\")
        strCatalog = Replace(Request.QueryString("db"), "_", " ")
        strCube = Replace(Request.QueryString("cube"), "_", " ")
        strConnection = "Provider=MSOLAP.2;Data Source=" & QuoteConnValue(strServer) & ";Initial Catalog=" & QuoteConnValue(strCatalog) & ";"
        Dim ex As Exception
        strTemp = ""
        strTemp2 = ""
        Dim bFlag As Boolean = False
        Cat = New ADOMD.Catalog
        Cset = New ADOMD.Cellset

        Try
            Cat.ActiveConnection = strConnection
        Catch ex
            lblTree.Text = ex.Message
        End Try

        Cset.ActiveConnection = Cat.ActiveConnection

        lblTree.Text = ""
        ' On the first request the query arrives in the mdx query string; after a postback the
        ' hidden txtQuery field carries it.
        If (Request.QueryString("mdx") <> "") And (Request.Form("txtQuery") = "") Then

            ' "___" in the query string stands for "&"; the copy used here is lowercased, while
            ' txtQuery keeps the original case for later postbacks.
            strMDX = Replace(Request.QueryString("mdx"), "___", "&").ToLower
            txtQuery.Value = Replace(Request.QueryString("mdx"), "___", "&")
        Else
            strMDX = Request.Form("txtQuery")
        End If

        ' The query must contain "columns". Only the text before it loses ".children", e.g.
        ' "select [time].children on columns, ..." becomes "select [time] on columns, ...".
        If strMDX <> "" Then

            strTemp1 = strMDX.Substring(0, strMDX.ToLower.IndexOf("columns"))
            strMDX = strMDX.Substring(strMDX.ToLower.IndexOf("columns"))
            strTemp1 = strTemp1.ToLower.Replace(".children", "")
            strMDX = strTemp1 & strMDX

        End If
        Cset.Source = strMDX

        Try
            ' If the query cannot be opened, the page ends with an empty tree label.
            Cset.Open()
        Catch ex
            Exit Sub
        End Try
        ' Axis 1 is the rows axis; its dimension count sets the depth of the tree.
        iTotalMem = Cset.Axes(1).DimensionCount
        iInt = iTotalMem

        If CheckValid() Then
            Try
                lblTree.Text &= CreateGridNew4(0)
            Catch ex
                lblTree.Text = "Tree View is not possible"
            End Try
        Else
            lblTree.Text = "Tree View is not possible"
        End If


    End Sub


    ''' <summary>
    ''' Returns False when a deeper rows dimension repeats its first caption more often than the
    ''' dimension above it, because the tree builders size every group from the first run.
    ''' </summary>
    Function CheckValid() As Boolean
        CheckValid = True
        Dim iMemNo, iRecNo, iPrvRec, iColCount As Integer
        Dim strMemName As String
        For iMemNo = 0 To iTotalMem - 1


            For iRecNo = 0 To Cset.Axes(1).Positions.Count - 1

                ' strMemName is not reset between dimensions, so each dimension's first position
                ' is compared with the caption left over from the dimension before.
                If strMemName <> Cset.Axes(1).Positions(iRecNo).Members(iMemNo).Caption Then
                    strMemName = Cset.Axes(1).Positions(iRecNo).Members(iMemNo).Caption
                    If iRecNo > 0 Then
                        Exit For
                    End If
                Else
                    ' Reaching position 1 with an equal caption counts both positions 0 and 1; a
                    ' run of n≥2 equal captions gives n, and a run of one gives 0.
                    If iRecNo = 1 Then
                        iColCount += 2
                    Else
                        iColCount += 1
                    End If
                End If
            Next iRecNo
            ' Example: rows (A,x),(A,y),(B,x),(B,y) give 2 for the first dimension and 0 for the
            ' second, so the check passes.
            If iMemNo > 0 Then
                If iPrvRec < iColCount Then
                    CheckValid = False
                    Exit For
                End If
            End If
            iPrvRec = iColCount
            iColCount = 0
        Next iMemNo
    End Function


    Function CreateGridNew4(ByVal iMem As Integer) As String
        'Writes the rows of the cellset as a tree: one node for each member of the first dimension
        'on rows, the members of the next dimensions under it, each with the total of its cells.
        Dim dblTotal, dblTotal1 As Double
        Dim iStart, iRow, i As Integer
        Dim iMin As Integer = 0
        Dim strDisplay As String = ""
        Dim myMemCaption As String = ""

        Try
            ' Finds the length of the first run of equal captions in dimension iMem, counted the
            ' same way as in CheckValid; it becomes the block size for each top-level node.
            For i = 0 To Cset.Axes(1).Positions.Count - 1
                If myMemCaption <> Cset.Axes(1).Positions(i).Members(iMem).Caption Then
                    myMemCaption = Cset.Axes(1).Positions(i).Members(iMem).Caption
                    If i > 0 Then Exit For
                ElseIf i = 1 Then
                    iMin += 2
                Else
                    iMin += 1
                End If
            Next
        Catch ex As Exception
        End Try
        ' A first run of length 1 counts as 0, so it is set to 1 here to keep the Step positive.
        If iMin = 0 Then iMin = 1

        iInt2 = 0
        ' Each block of iMin positions is treated as one member, e.g. 6 positions with iMin 3 give
        ' nodes at positions 0 and 3.
        For iStart = 0 To Cset.Axes(1).Positions.Count - 1 Step iMin
            For iRow = 0 To iMin - 1
                ' Blank cells are skipped, and the block's column-0 values are summed into the
                ' node's total.
                If Cset.Item(0, iStart + iRow).FormattedValue <> "" Then dblTotal += CDbl(Cset.Item(0, iStart + iRow).FormattedValue)
            Next
            If iTotalMem > 1 Then 'First Level
                ' The toggle image and the Div share the suffix iMem & iStart, so ob_wk('03', '')
                ' targets Img03 and Div03 for iMem 0 and iStart 3.
                strDisplay &= "<Table cellspacing=0 cellpadding=0><Tr><Td valign=top width='12'><img id='Img" & iMem & iStart & "' src='images2/subtractsymbol.gif'  width='9' height='9' onclick=""ob_wk('" & iMem & iStart & "', '')""></td><td valign=top width=300px>" & vbCr
                strDisplay &= "<Img src='images2/icon_user3.gif' width=12 height=14>" & vbCr & Cset.Axes(1).Positions(iStart).Members(iMem).Caption & " &nbsp;&nbsp;&nbsp; " & dblTotal & "<Div id= 'Div" & iMem & iStart & "' style='display:block;'>" & vbCr
                strChild = ""
                strDisplay &= builtDBTree(iStart, 0)
                strDisplay &= "</Div></td></tr></table>"
            Else
                ' With a single rows dimension each position is a leaf showing its own cell, and
                ' iInt2 moves on to keep the leaf count in step.
                If Cset.Item(0, iStart).FormattedValue <> "" Then dblTotal1 = Cset.Item(0, iStart).FormattedValue Else dblTotal1 = 0
                strDisplay &= "<Table width=300px cellspacing=0 cellpadding=0><Tr><Td class=menu width='12'><img src='images2/dotsymbol.gif' width='9' height='9'></td><td class=menu nowrap valign=top width=300px><Img src='images2/icon_user3.gif' width=12 height=14>" & vbCr & Cset.Axes(1).Positions(iStart).Members(iMem).Caption & " &nbsp;&nbsp;&nbsp;" & dblTotal1 & vbCr
                iInt2 += 1
                strDisplay &= "</td></tr></table>"
            End If
            dblTotal = 0
        Next
        CreateGridNew4 = strDisplay
    End Function

    Function builtDBTree(ByVal iPosition As Integer, ByVal iMem As Integer) As String
        'Adds to strChild the members of the dimension after iMem under the node at iPosition.
        Dim dblTotal, dblTotal1 As Double
        Dim iChildCount, iStart, iCurValue, i As Integer
        Dim iParentChildren As Integer = 0
        Dim strValue As String = ""
        Dim iNext As Boolean

        Try
            ' Child block size, taken from the first run of dimension iMem counted from position
            ' 0, not from iPosition; errors from missing members are ignored.
            For i = 0 To Cset.Axes(1).Positions.Count - 1
                If strValue <> Cset.Axes(1).Positions(i).Members(iMem).Caption Then
                    strValue = Cset.Axes(1).Positions(i).Members(iMem).Caption
                    If i > 0 Then Exit For
                ElseIf i = 1 Then
                    iChildCount += 2
                Else
                    iChildCount += 1
                End If
            Next
        Catch ex As Exception
        End Try
        If iChildCount = 0 Then iChildCount = 1

        Try
            ' strValue still holds the caption where the first scan stopped, so position 0 of
            ' dimension iMem+1 normally starts a new run.
            For i = 0 To Cset.Axes(1).Positions.Count - 1
                If strValue <> Cset.Axes(1).Positions(i).Members(iMem + 1).Caption Then
                    strValue = Cset.Axes(1).Positions(i).Members(iMem + 1).Caption
                    If i > 0 Then Exit For
                    ' For a dimension that is not the last, the opening position counts, so the
                    ' result is the length of the first run; for the last dimension it is one
                    ' less.
                    If iMem + 1 <> iTotalMem - 1 Then iParentChildren += 1
                Else
                    iParentChildren += 1
                End If
            Next
        Catch ex As Exception
        End Try
        ' iNext is taken before 0 becomes 1, so it is True only when exactly one position was
        ' counted.
        iNext = (iParentChildren = 1)
        If iParentChildren = 0 Then
            iParentChildren = 1
        ElseIf iParentChildren <> 1 Then
            iInt = iParentChildren
        End If

        ' Example with rows (A,x),(A,y),(B,x),(B,y): for node A, iChildCount is 2 and
        ' iParentChildren is 0, then 1, so x and y become leaves at positions 0 and 1.
        For iStart = iPosition To iPosition + iChildCount - 1 Step iParentChildren
            For iCurValue = 0 To iParentChildren - 1
                Try
                    ' A blank cell makes the addition fail; the exception is ignored, so that cell
                    ' adds nothing.
                    dblTotal += Cset.Item(0, iCurValue + iStart).FormattedValue
                Catch ex As Exception
                End Try
            Next
            Try
                If iParentChildren > 1 Or iNext = True Then
                    strChild &= "<Table cellspacing=0 cellpadding=0><Tr><Td valign=top width='12'><img id='Img" & (iMem + 1) & iStart & "' src='images2/subtractsymbol.gif'  width='9' height='9' onclick=""ob_wk('" & (iMem + 1) & iStart & "', '')""></td><td valign=top width=300px>" & vbCr
                    strChild &= "<Img src='images2/icon_user3.gif' width=12 height=14>" & vbCr & Cset.Axes(1).Positions(iStart).Members(iMem + 1).Caption & " &nbsp;&nbsp;&nbsp;" & dblTotal & "<Div id='Div" & (iMem + 1) & iStart & "' style='display:block;'>" & vbCr
                Else
                    ' Leaves read the cell at the shared iInt2 rather than iStart; in the example
                    ' above, the leaves of B read cells 2 and 3 because A's leaves already
                    ' advanced iInt2.
                    If Cset.Item(0, iInt2).FormattedValue <> "" Then dblTotal1 = Cset.Item(0, iInt2).FormattedValue Else dblTotal1 = 0
                    strChild &= "<Table cellspacing=0 cellpadding=0><Tr><Td class=menu width='12'><img src='images2/dotsymbol.gif' width='9' height='9' ></td><td class=menu nowrap valign=top><Img src='images2/icon_user3.gif' width=12 height=14>" & vbCr & Cset.Axes(1).Positions(iStart).Members(iMem + 1).Caption & " &nbsp;&nbsp;&nbsp;" & dblTotal1 & vbCr
                    iInt2 += 1
                    strChild &= "</td></tr></table>"
                End If
            Catch ex As Exception
            End Try
            dblTotal = 0
            ' Deeper dimensions recurse; the first positions, below iInt past iPosition, reuse the
            ' parent position and the rest start at iStart. Results are appended to strChild, so
            ' the return value is not needed.
            If (iMem + 1 < iTotalMem - 1) And iStart < (iInt + iPosition) Then
                builtDBTree(iPosition, iMem + 1)
            ElseIf iMem + 1 < iTotalMem - 1 Then
                builtDBTree(iStart, iMem + 1)
            End If
            ' The Div is closed after the recursive calls, so their nodes nest inside this node's
            ' collapsible Div.
            If iParentChildren > 1 Or iNext = True Then strChild &= "</Div></td></tr></table>"
        Next
        ' Returns the whole shared buffer, which holds every node appended since CreateGridNew4
        ' last cleared it.
        builtDBTree = strChild
    End Function
End Class
