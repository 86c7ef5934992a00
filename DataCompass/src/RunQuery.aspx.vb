Imports System.Web

''' <summary>
''' Page that runs an MDX query through ADOMD and shows the returned cellset as an HTML grid with
''' drill links. Page_Load always runs before Page_PreRender, so a drill request has already
''' rewritten txtQuery by the time PreRender opens the cellset with it.
''' </summary>
Public Class GridView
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
    ''' Returns the rights object stored in session, or a new default clsUserRight when none is
    ''' stored, so callers never receive Nothing.
    ''' </summary>
    Public Function GetRight() As clsUserRight
        If Session("User_Rights") Is Nothing Then
            Return New clsUserRight
        Else
            Return CType(Session("User_Rights"), clsUserRight)
        End If
    End Function

    Private Sub IsSessionExpired()
        ' An empty session contents collection is taken as the sign of an expired session;
        ' otherwise any Expired cookie queued on this response is dropped.
        If Session.Contents.Count = 0 Then
            Dim objCookie As New HttpCookie("Expired", "1")
            Response.SetCookie(objCookie)
        Else
            Response.Cookies.Remove("Expired")
        End If

    End Sub

    ''' <summary>
    ''' The catalog and cellset are created fresh in Page_PreRender and released in Close_Conn;
    ''' CreateGrid reads cstMDX between those two points.
    ''' </summary>
    Protected catMDX As ADOMD.Catalog
    Protected cstMDX As ADOMD.Cellset
    ''' <summary>
    ''' These flags are set from the posted txtTotal value in Page_PreRender. They add a Total
    ''' column (row totals) and a Total row (column totals) in CreateGrid.
    ''' </summary>
    Protected blnRowTotal As Boolean
    Protected blnColTotal As Boolean
    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load

        ' Outputs are cleared on every request, so only a successful PreRender run fills them
        ' again.
        lblGrid.Text = ""
        txtData.Value = ""
        litFilter.Visible = False

        IsSessionExpired() ' Call this function to check if session empty, if yes, expired the cookies, it will bring the user to default page
        With New clsCommonLib
            .checkSession(Session, Response)
        End With
        If IsPostBack Then
            lblDrillUp.Text = ""
            'Check if this is a new run query or just return the updated
            If txtQueryNew.Value.Trim <> "" Then
                txtQuery.Value = txtQueryNew.Value
            ElseIf txtDrillAction.Value = "down" Then
                ' The four drill branches share one parsing scheme. "down" and "up" work on the
                ' row axis (text from "on columns," onward), while "down2" and "up2" work on the
                ' column axis (text before it). txtDrillNum picks which brace-enclosed set to
                ' replace.
                Dim oldQuery As String = txtQuery.Value.ToLower
                Dim newQuery As String = txtDrillDim.Value.ToLower & ".children"
                Dim arParts() As String
                Dim strElement As String = ""

                'Get the targeted Element from the Drilldown
                Dim i As Integer = CInt(txtDrillNum.Value)
                ' Keeps the text starting at "on columns,". For "select {a.b} on columns, {c.d} on
                ' rows from x" this leaves "on columns, {c.d} on rows from x".
                oldQuery = Right(oldQuery, Len(oldQuery) - oldQuery.IndexOf("on columns,"))
                arParts = oldQuery.Split("{"c)
                ' Splitting on "{" gives ["on columns, ", "c.d} on rows from x"]. With txtDrillNum
                ' 1 this takes "c.d", the text before "}". The number comes from MakeRowCaption's
                ' counter, which is the member's 1-based position in the row tuple.
                strElement = Left(arParts(i), arParts(i).IndexOf("}"))
                'Replace element with element.children
                txtQuery.Value = txtQuery.Value.ToLower.Replace(strElement, newQuery)

                ' The action is cleared so a later postback does not repeat the drill.
                txtDrillAction.Value = ""
            ElseIf txtDrillAction.Value = "down2" Then
                Dim oldQuery As String = txtQuery.Value.ToLower
                Dim newQuery As String = txtDrillDim.Value.ToLower & ".children"
                Dim arParts() As String
                Dim strElement As String = ""
                'Get the targeted Element from the Drilldown
                Dim i As Integer = CInt(txtDrillNum.Value)
                ' Keeps only the text before "on columns,". For "select {a.b} on columns, ..."
                ' splitting gives ["select ", "a.b} "], and txtDrillNum 1 selects "a.b".
                ' MakeColCaption supplies that number as the axis dimension index plus one.
                oldQuery = Left(oldQuery, oldQuery.IndexOf("on columns,"))
                arParts = oldQuery.Split("{"c)
                strElement = Left(arParts(i), arParts(i).IndexOf("}"))
                'Replace element with element.children
                txtQuery.Value = txtQuery.Value.ToLower.Replace(strElement, newQuery)

                txtDrillAction.Value = ""
            ElseIf txtDrillAction.Value = "up" Then
                Dim oldQuery As String = txtQuery.Value.ToLower
                ' Same row-axis parsing as the "down" branch, but the element is replaced with the
                ' drill dimension's parent instead of its children.
                Dim newQuery As String = txtDrillDim.Value.ToLower & ".Parent"
                Dim arParts() As String
                Dim strElement As String = ""
                'Get the targeted Element from the Drilldown
                Dim i As Integer = CInt(txtDrillNum.Value)
                oldQuery = Right(oldQuery, Len(oldQuery) - oldQuery.IndexOf("on columns,"))
                arParts = oldQuery.Split("{"c)
                strElement = Left(arParts(i), arParts(i).IndexOf("}"))
                'Replace element with element.Parent
                txtQuery.Value = txtQuery.Value.ToLower.Replace(strElement, newQuery)

                txtDrillAction.Value = ""
            ElseIf txtDrillAction.Value = "up2" Then
                Dim oldQuery As String = txtQuery.Value.ToLower
                ' Same column-axis parsing as "down2", replacing the element with the drill
                ' dimension's parent.
                Dim newQuery As String = txtDrillDim.Value.ToLower & ".Parent"
                Dim arParts() As String
                Dim strElement As String = ""
                'Get the targeted Element from the Drilldown
                Dim i As Integer = CInt(txtDrillNum.Value)
                oldQuery = Left(oldQuery, oldQuery.IndexOf("on columns,"))
                arParts = oldQuery.Split("{"c)
                strElement = Left(arParts(i), arParts(i).IndexOf("}"))
                'Replace element with element.Parent
                txtQuery.Value = txtQuery.Value.ToLower.Replace(strElement, newQuery)

                txtDrillAction.Value = ""
            End If

        End If


    End Sub
#Region " Get Grid "
    ''' <summary>
    ''' Appends one row-header cell to strGrid. iCaptionCount is ByRef and is incremented before
    ''' use, so each caption in a row gets the next 1-based number. That number is passed to
    ''' drillup/drilldown and later read back as txtDrillNum.
    ''' </summary>
    Private Sub MakeRowCaption(ByVal strSpaces As String, ByRef strGrid As String, ByRef oMember As ADOMD.Member, ByRef iCaptionCount As Integer)
        iCaptionCount += 1
        strGrid &= "<TD class=""tblhead"" nowrap>" & strSpaces
        Dim strEndDrilldown As String
        ' A member below the top level (depth above 0) gets an up-arrow link. A member with
        ' children gets its caption wrapped in a drill-down link. Single quotes in the unique name
        ' are escaped for the JavaScript string.
        If oMember.LevelDepth > 0 Then
            strGrid &= "<A Href=""javascript:drillup('" & _
                oMember.UniqueName.Replace("'", "\'") & "'," & iCaptionCount & ")""><Img src='images2/arrow.gif' border=0 alt='Drill Up' class=""menuicon""></A>&nbsp;"

        End If
        If oMember.ChildCount > 0 Then
            strGrid &= "<A Href=""javascript:drilldown('" & _
                oMember.UniqueName.Replace("'", "\'") & "'," & iCaptionCount & ")""><span class=tblhead>"
            strEndDrilldown = "</span></A>"
        End If
        strGrid &= oMember.Caption & strEndDrilldown
        strGrid &= strSpaces & "</TD>"
        ' Records the member under its dimension so CreateGrid can send the shown members to the
        ' tree frame.
        AddDimLevel(oMember.UniqueName)
    End Sub

    ''' <summary>
    ''' Builds a column-header caption. iCaptionCount is ByVal, so the increment here only turns the
    ''' 0-based dimension index into the 1-based set number expected by drilldown2 and drillup2.
    ''' </summary>
    Private Function MakeColCaption(ByVal iLastLevelDepth As Integer, ByVal sCaption As String, ByVal sUnique As String, ByVal bDrillable As Boolean, ByVal iCaptionCount As Integer) As String
        iCaptionCount += 1
        AddDimLevel(sUnique)
        If bDrillable Then
            sCaption = "<A Href=""javascript:drilldown2('" & _
                   sUnique.Replace("'", "\'") & "'," & iCaptionCount & ")""><span class=tblhead>" & sCaption & "</span></A>"
        End If
        ' The drill-up link is placed before the caption, which may already be wrapped in the
        ' drill-down link.
        If iLastLevelDepth > 0 Then
            sCaption = "<A Href=""javascript:drillup2('" & _
               sUnique.Replace("'", "\'") & "'," & iCaptionCount & ")""><Img src='images2/arrow.gif' border=0 alt='Drill Up' class=""menuicon""></A>&nbsp;" & sCaption
        End If
        Return sCaption
    End Function
    ''' <summary>
    ''' Errors from Close are swallowed so that releasing the cellset cannot stop the page. Both
    ''' references are set to Nothing afterwards.
    ''' </summary>
    Private Sub Close_Conn()
        catMDX = Nothing
        Try
            cstMDX.Close()
        Catch
        End Try
        cstMDX = Nothing
    End Sub
    ''' <summary>
    ''' arDimRoot holds the dimension names posted in hDims. arDimLevels is a parallel array of
    ''' comma-terminated unique names shown for each dimension, filled by AddDimLevel.
    ''' </summary>
    Private arDimRoot() As String
    Private arDimLevels() As String

    Private Function CreateGrid() As String
        'Writes the cellset as an HTML table: column headers (one cell for each run of a member),
        'row headers, the cells coloured by the exceptions, and the totals asked for.
        Dim strGrid As String = ""
        Dim dblColTotal() As Double
        Dim dblRowTotal As Double
        Dim dblGTotal As Double = 0
        ' Loop variables are shared by the header and body passes: j walks axis dimensions or row
        ' positions, and k2 counts the current run of equal captions.
        Dim i, j, k, k2, row As Integer
        Dim iCols, iRows, intRowHeaders, intColHeaders As Integer
        Dim strBGColor As String
        Dim strLevels As String = ""

        arDimRoot = hDims.Value.Split(","c)
        ReDim arDimLevels(arDimRoot.Length - 1)
        Try
            ' Axis 0 (columns) has one header row per dimension. Axis 1 (rows) has one header
            ' column per dimension. Counts are stored as upper bounds, so an axis with one
            ' position gives 0. Any failure reading the axes returns an empty grid.
            intRowHeaders = cstMDX.Axes(0).DimensionCount - 1
            intColHeaders = cstMDX.Axes(1).DimensionCount - 1
            iCols = cstMDX.Axes(0).Positions.Count - 1
            iRows = cstMDX.Axes(1).Positions.Count - 1
        Catch ex As Exception
            Return ""
        End Try
        ' Keeps at least one slot for column totals even when the column axis has no positions.
        If iCols >= 0 Then
            ReDim dblColTotal(iCols)
        Else
            ReDim dblColTotal(0)
        End If
        strGrid &= "<Table border=""0"" cellspacing=""1"" cellpadding=""1"" bgcolor=""#666666"">"

        For j = 0 To intRowHeaders
            strGrid &= "<TR>"
            ' Blank cells fill the corner above the row-header columns, one per row-axis
            ' dimension.
            For k = 0 To intColHeaders
                strGrid &= "<TD  bgcolor=""#FFFFFF"">&nbsp;</TD>"
            Next
            k2 = 0
            For k = 0 To iCols
                k2 += 1
                ' A header cell is emitted when the caption changes at the next position, at the
                ' last position, or always on the innermost dimension. Its colspan is the run
                ' length. For captions A, A, B: k=0 has no output, k=1 emits A with colspan 2, k=2
                ' emits B with colspan 1. Only the caption at level j is compared.
                If j = intRowHeaders OrElse k = iCols OrElse cstMDX.Axes(0).Positions(k + 1).Members(j).Caption <> cstMDX.Axes(0).Positions(k).Members(j).Caption Then
                    With cstMDX.Axes(0).Positions(k).Members(j)
                        strGrid &= "<TH nowrap class=""tblhead"" colspan=" & k2 & ">" & MakeColCaption(.LevelDepth, .Caption, .UniqueName, (.ChildCount > 0), j) & "</TH>"
                    End With
                    k2 = 0
                End If
            Next
            If blnRowTotal = True Then strGrid &= "<TH nowrap class=""tblhead"">Total</TH>"
            strGrid &= "</TR>"
        Next

        For j = 0 To iRows
            row = 0
            strGrid &= "<TR>"
            For k = 0 To intColHeaders
                ' On every row-axis dimension except the innermost, a caption equal to the one in
                ' the previous row is shown as a blank cell. It still advances row, so caption
                ' numbering stays aligned with the tuple position.
                If k < intColHeaders AndAlso j > 0 AndAlso cstMDX.Axes(1).Positions(j).Members(k).Caption = cstMDX.Axes(1).Positions(j - 1).Members(k).Caption Then
                    row += 1
                    strGrid &= "<TD bgcolor=""#FFFFFF"">&nbsp;</TD>"
                Else
                    MakeRowCaption("&nbsp;&nbsp;&nbsp;", strGrid, cstMDX.Axes(1).Positions(j).Members(k), row)
                End If
            Next

            dblRowTotal = 0
            For i = 0 To iCols
                Try
                    ' Cells are coloured by the session exception rules when a first rule exists.
                    ' Any error while evaluating a rule, such as a non-numeric value, falls back
                    ' to the default colour.
                    If Session("First_Exception") <> "" Then
                        strBGColor = Set_Color(j + 1, "", cstMDX.Item(i, j).FormattedValue, CInt(Session("Measure_Position")))
                    Else
                        strBGColor = Default_Color(j + 1)
                    End If
                Catch ex As Exception
                    strBGColor = Default_Color(j + 1)
                End Try
                strGrid &= "<TD align=right bgcolor=" & strBGColor & " class=""tdtext2"" nowrap>&nbsp;&nbsp;&nbsp;"
                Try
                    strGrid &= cstMDX.Item(i, j).FormattedValue
                Catch ex As Exception
                End Try
                strGrid &= "&nbsp;&nbsp;&nbsp;</TD>"
                ' Only numeric cell values add to the totals. Text and empty cells are shown but
                ' not summed.
                If IsNumeric(cstMDX.Item(i, j).Value) Then
                    If blnRowTotal = True Then dblRowTotal += CDbl(cstMDX.Item(i, j).Value)
                    If blnColTotal = True Then dblColTotal(i) += CDbl(cstMDX.Item(i, j).Value)
                End If
            Next
            If blnRowTotal = True Then
                ' Totals use currency format if a "$" appears anywhere after the first character
                ' of the HTML built so far, for example from a formatted cell value; otherwise
                ' they use two-decimal number format.
                strGrid &= "<td align=right class=""tdtext"" nowrap>&nbsp;&nbsp;&nbsp;" & IIf(strGrid.IndexOf("$") > 0, FormatCurrency(dblRowTotal, 2), FormatNumber(dblRowTotal, 2)) & "&nbsp;&nbsp;&nbsp;</td>"
                dblGTotal += dblRowTotal
            End If
            strGrid &= "</TR>"
        Next

        If blnColTotal = True Then
            ' The Total label spans all row-header columns. One total follows per column, and the
            ' grand total (the sum of the row totals) appears only when row totals are also on.
            strGrid &= "<tr><td colspan=" & intColHeaders + 1 & " class=""tblhead"" nowrap>&nbsp;&nbsp;&nbsp;Total&nbsp;&nbsp;&nbsp;</td>"
            For i = 0 To UBound(dblColTotal)
                strGrid &= "<td align=right class=""tdtext"" nowrap>&nbsp;&nbsp;&nbsp;" & IIf(strGrid.IndexOf("$") > 0, FormatCurrency(dblColTotal(i), 2), FormatNumber(dblColTotal(i), 2)) & "&nbsp;&nbsp;&nbsp;</td>"
            Next
            If blnRowTotal = True Then
                strGrid &= "<td align=right bgcolor=""#FFFFFF"">&nbsp;&nbsp;&nbsp;" & IIf(strGrid.IndexOf("$") > 0, FormatCurrency(dblGTotal, 2), FormatNumber(dblGTotal, 2)) & "&nbsp;&nbsp;&nbsp;</td>"
            End If
            strGrid &= "</tr>"
        End If
        strGrid &= "</Table>"

        'The members shown on each dimension go back to the tree frame
        For i = 0 To arDimLevels.Length - 1
            ' Emits JavaScript assignments such as strLevels[0] = 'x,y,'; for each dimension that
            ' had members shown. The script is written into lblDrillUp, and failures in the frame
            ' access are caught in the browser.
            If arDimLevels(i) <> "" Then strLevels &= "strLevels[" & i & "] = '" & arDimLevels(i).Replace("'", "\'") & "';" & vbCr
        Next
        If strLevels <> "" Then lblDrillUp.Text = "<script language=javascript>try { with (parent.frames['fraTree']) {" & vbCr & strLevels & "} } catch (e) { }</script>"

        Return strGrid
    End Function




    ''' <summary>
    ''' Rules come from session strings of the form field&amp;test&amp;colour. The test is either
    ''' op_value, such as &gt;_100, or a range containing AND. For
    ''' "Measure&amp;&gt;_100&amp;#FF0000" and cell "150", My_Eval("150", "&gt;", "100") is true and
    ''' the cell gets #FF0000. The second rule is tried only if the first did not match, and the
    ''' third only if the second did not.
    ''' </summary>
    Private Function Set_Color(ByVal intRow As Integer, ByVal strColumn As String, ByVal strValue As String, Optional ByVal iMem As Integer = 0) As String
        'This is the color picker function.  It assigns a color to a cellvalue based upon its
        'value in the cell, the row number, the column header, and a rule.
        Dim blnMatched As Boolean = False
        If Session("First_Exception") <> "" Then
            Dim arFirst() As String = Session("First_Exception").Split("&")
            ' A rule naming Measure and any other rule follow the same evaluation. Because the
            ' non-Measure condition also holds through 1 = 1, the column name does not change the
            ' outcome.
            If arFirst(0) = "Measure" Then
                If arFirst(1).IndexOf("AND") <> -1 Then
                    If Bet_Eval(strValue, arFirst(1)) Then Set_Color = arFirst(2) : blnMatched = True Else Set_Color = Default_Color(intRow)
                Else
                    ' The text before "_" is the operator and the text after it is the comparison
                    ' value. A test without "_" makes Substring throw, which CreateGrid turns into
                    ' the default colour.
                    If My_Eval(strValue, arFirst(1).Substring(0, arFirst(1).IndexOf("_")), arFirst(1).Substring(arFirst(1).IndexOf("_") + 1, arFirst(1).Length - arFirst(1).IndexOf("_") - 1)) Then Set_Color = arFirst(2) : blnMatched = True Else Set_Color = Default_Color(intRow)
                End If
            Else
                If arFirst(0) = strColumn Or 1 = 1 Then
                    If arFirst(1).IndexOf("AND") <> -1 Then
                        If Bet_Eval(strValue, arFirst(1)) Then Set_Color = arFirst(2) : blnMatched = True Else Set_Color = Default_Color(intRow)
                    Else
                        If My_Eval(strValue, arFirst(1).Substring(0, arFirst(1).IndexOf("_")), arFirst(1).Substring(arFirst(1).IndexOf("_") + 1, arFirst(1).Length - arFirst(1).IndexOf("_") - 1)) Then Set_Color = arFirst(2) : blnMatched = True Else Set_Color = Default_Color(intRow)
                    End If
                Else
                    Set_Color = Default_Color(intRow)

                End If

            End If
            ' Checked inside the first-rule block, so a second rule without a first rule is never
            ' evaluated.
            If Session("Second_Exception") <> "" And Not blnMatched Then
                Dim arSecond() As String = Session("Second_Exception").split("&")
                If arSecond(0) = "Measure" Then
                    If arSecond(1).IndexOf("AND") <> -1 Then
                        If Bet_Eval(strValue, arSecond(1)) Then Set_Color = arSecond(2) : blnMatched = True Else Set_Color = Default_Color(intRow)
                    Else
                        If My_Eval(strValue, arSecond(1).Substring(0, arSecond(1).IndexOf("_")), arSecond(1).Substring(arSecond(1).IndexOf("_") + 1, arSecond(1).Length - arSecond(1).IndexOf("_") - 1)) Then Set_Color = arSecond(2) : blnMatched = True Else Set_Color = Default_Color(intRow)
                    End If
                Else
                    If arSecond(0) = strColumn Or 1 = 1 Then
                        If arSecond(1).IndexOf("AND") <> -1 Then
                            If Bet_Eval(strValue, arSecond(1)) Then Set_Color = arSecond(2) : blnMatched = True Else Set_Color = Default_Color(intRow)
                        Else
                            If My_Eval(strValue, arSecond(1).Substring(0, arSecond(1).IndexOf("_")), arSecond(1).Substring(arSecond(1).IndexOf("_") + 1, arSecond(1).Length - arSecond(1).IndexOf("_") - 1)) Then Set_Color = arSecond(2) : blnMatched = True Else Set_Color = Default_Color(intRow)
                        End If
                    Else
                        Set_Color = Default_Color(intRow)
                    End If
                End If
                If Session("Third_Exception") <> "" And Not blnMatched Then
                    Dim arThird() As String = Session("Third_Exception").split("&")
                    If arThird(0) = "Measure" Then
                        If arThird(1).IndexOf("AND") <> -1 Then
                            If Bet_Eval(strValue, arThird(1)) Then Set_Color = arThird(2) Else Set_Color = Default_Color(intRow)
                        Else
                            If My_Eval(strValue, arThird(1).Substring(0, arThird(1).IndexOf("_")), arThird(1).Substring(arThird(1).IndexOf("_") + 1, arThird(1).Length - arThird(1).IndexOf("_") - 1)) Then Set_Color = arThird(2) Else Set_Color = Default_Color(intRow)
                        End If
                    Else
                        If arThird(0) = strColumn Or 1 = 1 Then
                            If arThird(1).IndexOf("AND") <> -1 Then
                                If Bet_Eval(strValue, arThird(1)) Then Set_Color = arThird(2) Else Set_Color = Default_Color(intRow)
                            Else
                                If My_Eval(strValue, arThird(1).Substring(0, arThird(1).IndexOf("_")), arThird(1).Substring(arThird(1).IndexOf("_") + 1, arThird(1).Length - arThird(1).IndexOf("_") - 1)) Then Set_Color = arThird(2) Else Set_Color = Default_Color(intRow)
                            End If
                        Else
                            Set_Color = Default_Color(intRow)
                        End If
                    End If
                End If
            End If
        Else
            Set_Color = Default_Color(intRow)
        End If

    End Function
    ''' <summary>
    ''' Every non-matching cell is white, whatever the row number.
    ''' </summary>
    Private Function Default_Color(ByVal intRow As Integer) As String
        'This function is hit when no other color clicker returns a value.
        Default_Color = "#FFFFFF"


    End Function
    ''' <summary>
    ''' Compares the cell text with the value as Doubles. An empty cell is never a match. An
    ''' operator outside the six listed leaves the function's default result of False. Non-numeric
    ''' text makes the conversion throw to the caller.
    ''' </summary>
    Private Function My_Eval(ByVal strOperand1 As String, ByVal strOperator As String, ByVal strOperand2 As String) As Boolean
        If strOperand1 <> "" Then
            Select Case strOperator
                Case "="
                    Return CType(strOperand1, Double) = CType(strOperand2, Double)
                Case "<>"
                    Return CType(strOperand1, Double) <> CType(strOperand2, Double)
                Case ">"
                    Return CType(strOperand1, Double) > CType(strOperand2, Double)
                Case ">="
                    Return CType(strOperand1, Double) >= CType(strOperand2, Double)
                Case "<"
                    Return CType(strOperand1, Double) < CType(strOperand2, Double)
                Case "<="
                    Return CType(strOperand1, Double) <= CType(strOperand2, Double)
            End Select

        Else
            Return False
        End If
    End Function
    Private Function Bet_Eval(ByVal strOperand1 As String, ByVal strOperator As String) As Boolean
        If strOperand1 <> "" Then
            ' When ">" comes before "<", the test is an open range. For ">10 AND <20", the lower
            ' bound is the text between ">" and " AND" ("10") and the upper bound is the text
            ' after "<" ("20"), so only 10 < value < 20 matches.
            If strOperator.IndexOf(">") < strOperator.IndexOf("<") Then
                If CType(strOperand1, Double) > CType(strOperator.Substring(strOperator.IndexOf(">") + 1, strOperator.Length - strOperator.IndexOf(">") - 1 - (strOperator.Length - strOperator.IndexOf(" AND"))), Double) _
                    And CType(strOperand1, Double) < CType(strOperator.Substring(strOperator.IndexOf("<") + 1, strOperator.Length - strOperator.IndexOf("<") - 1), Double) Then
                    Return True
                Else
                    Return False
                End If
            Else
                ' With "<" first, as in "<10 AND >20", the test matches values outside the range:
                ' below 10 or above 20.
                If CType(strOperand1, Double) < CType(strOperator.Substring(strOperator.IndexOf("<") + 1, strOperator.Length - strOperator.IndexOf("<") - 1 - (strOperator.Length - strOperator.IndexOf(" AND"))), Double) _
                    Or CType(strOperand1, Double) > CType(strOperator.Substring(strOperator.IndexOf(">") + 1, strOperator.Length - strOperator.IndexOf(">") - 1), Double) Then
                    Return True
                Else
                    Return False
                End If
            End If
        Else
            Return False

        End If
    End Function


#End Region

    Private Sub Page_PreRender(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.PreRender


        Dim strQuery As String = ""
        catMDX = New ADOMD.Catalog

        cstMDX = New ADOMD.Cellset

        ' Values 0 to 3 select no totals, row totals, column totals, or both. Any other value
        ' leaves both flags False on this new page instance. The value is echoed back into
        ' txtTotal so it survives the next postback.
        If Request.Form("txtTotal") = "0" Then
            blnRowTotal = False
            blnColTotal = False
        ElseIf Request.Form("txtTotal") = "1" Then
            blnRowTotal = True
            blnColTotal = False
        ElseIf Request.Form("txtTotal") = "2" Then
            blnRowTotal = False
            blnColTotal = True
        ElseIf Request.Form("txtTotal") = "3" Then
            blnRowTotal = True
            blnColTotal = True
        End If
        txtTotal.Value = Request.Form("txtTotal")

        ' The query string supplies the query only on the first request, before txtQuery is
        ' posted. "___" in it stands for "&", which is restored before the query is run.
        If Request.QueryString.Item("mdx") <> "" And Request.Form("txtQuery") = "" Then
            strQuery = Replace(Request.QueryString.Item("mdx"), "___", "&")
            txtQuery.Value = Replace(Request.QueryString.Item("mdx"), "___", "&")
        Else
            strQuery = txtQuery.Value
        End If
        If strQuery <> "" Then
            ' Both axis clauses must be present. Otherwise the grid stays empty and no connection
            ' is made.
            If strQuery.ToLower.IndexOf("on columns") <> -1 And strQuery.ToLower.IndexOf("on rows") <> -1 Then


                lblFilter.Text = ""
                ' Queries using these set functions show the filter description stored in session.
                If strQuery.IndexOf("TopCount") <> -1 Or strQuery.IndexOf("BottomCount") <> -1 Or _
                    strQuery.IndexOf("TopPercent") <> -1 Or strQuery.IndexOf("BottomPercent") <> -1 Or strQuery.IndexOf("TopSum") <> -1 Or strQuery.IndexOf("BottomSum") <> -1 Or strQuery.IndexOf("Filter") <> -1 Then
                    litFilter.Visible = True
                    lblFilter.Text = CType(Session("Filter_Criteria"), String)
                End If
                cstMDX.Source = strQuery
                Try

                    ' The server comes from srv and the database from db, with underscores turned
                    ' into spaces. The cellset reuses the catalog's connection string.
                    catMDX.ActiveConnection = "Provider=MSOLAP.2;Data Source=" & QuoteConnValue(Request.QueryString.Item("srv")) & ";Initial Catalog=" & QuoteConnValue(Replace(Request.QueryString.Item("db"), "_", " ")) & ";"
                    cstMDX.ActiveConnection = catMDX.ActiveConnection
                    cstMDX.Open()

                Catch ex As Exception
                    ' On failure the provider message is shown in place of the grid and Close_Conn
                    ' is skipped.
                    lblGrid.Text = ex.Message
                    Exit Sub
                End Try

                lblGrid.Text = CreateGrid()

                txtData.Value = ""

                ' The grid HTML is copied into txtData so the client side has it alongside the
                ' label.
                txtData.Value = lblGrid.Text

                Call Close_Conn()
            Else

                lblGrid.Text = ""


            End If

        End If



    End Sub

    ''' <summary>
    ''' Collects the text inside each {...} before "from", joined by ";". For "select {a.b} on
    ''' columns, {c.d} on rows from x" the result is "a.b;c.d". The input must contain "from".
    ''' </summary>
    Private Function getDimsFromMDX(ByVal sMDX As String) As String
        sMDX = sMDX.ToLower
        sMDX = Left(sMDX, sMDX.IndexOf("from"))

        Dim piece As String
        Dim ar() As String = sMDX.Split("}"c)
        Dim sDimList As String = ""
        For Each piece In ar
            If piece.IndexOf("{") <> -1 Then
                piece = Right(piece, piece.Length - piece.IndexOf("{") - 1).Trim
                If sDimList = "" Then
                    sDimList = piece
                Else
                    sDimList &= ";" & piece
                End If
            End If
        Next
        Return sDimList
    End Function
    ''' <summary>
    ''' For each set in the new query, finds the old set whose text before the first "." matches and
    ''' puts it in place of the new one. With old sets "[t].[2001];[p].[x]" and new set "[t].[all]",
    ''' the old entry "[t].[2001]" is cut out between its neighbouring ";" marks and replaces
    ''' "[t].[all]".
    ''' </summary>
    Private Function updateMDX(ByVal sNew As String, ByVal sOld As String) As String
        sOld = sOld.ToLower
        sNew = sNew.ToLower
        Dim piece As String
        Dim sDimsOld As String = getDimsFromMDX(sOld)
        Dim sDimsNew As String = getDimsFromMDX(sNew)
        Dim i As Integer
        Dim s As String

        For Each piece In sDimsNew.Split(";"c)
            i = sDimsOld.IndexOf(Left(piece, piece.IndexOf(".")))
            If i <> -1 Then
                i = sDimsOld.IndexOf(";", i)
                s = sDimsOld
                If i <> -1 Then s = Left(s, i)
                i = s.LastIndexOf(";")
                If i <> -1 Then s = Right(s, s.Length - i - 1)
                sNew = sNew.Replace(piece, s)
            End If
        Next
        Return sNew
    End Function

    Private Sub AddDimLevel(ByVal sUniqueName As String)
        ' The dimension is the unique name's text before its first ".", compared exactly with the
        ' hDims entries. A name is appended, with a trailing comma, only if the text is not
        ' already found in that dimension's list.
        Dim i As Integer, s As String = Left(sUniqueName, sUniqueName.IndexOf("."))
        For i = 0 To arDimRoot.Length - 1
            If s = arDimRoot(i) Then
                If arDimLevels(i) = Nothing Then arDimLevels(i) = ""
                If arDimLevels(i).IndexOf(sUniqueName) = -1 Then arDimLevels(i) &= sUniqueName & ","
                Exit Sub
            End If
        Next
    End Sub
End Class
