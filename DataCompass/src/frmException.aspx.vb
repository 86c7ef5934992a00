Imports System.Web.UI.WebControls

''' <summary>
''' Page for defining up to three exception rules, each a measure, a comparison with one or two
''' numbers, and a colour. Submitted rules are stored in session as delimited strings, and on first
''' load they are parsed back into the controls.
''' </summary>
Public Class frmException
    Inherits System.Web.UI.Page
    ''' <summary>
    ''' Controls whose names start with F, S and T belong to the first, second and third rule; each
    ''' row has a checkbox, a measure list, a criterion list and two number boxes.
    ''' </summary>
    Protected WithEvents chkFirst As System.Web.UI.WebControls.CheckBox
    Protected WithEvents drpFMeasure As System.Web.UI.WebControls.DropDownList
    Protected WithEvents drpFCriteria As System.Web.UI.WebControls.DropDownList
    Protected WithEvents chkSecond As System.Web.UI.WebControls.CheckBox
    Protected WithEvents drpSMeasure As System.Web.UI.WebControls.DropDownList
    Protected WithEvents drpSCriteria As System.Web.UI.WebControls.DropDownList
    Protected WithEvents ChkThird As System.Web.UI.WebControls.CheckBox
    Protected WithEvents drpTMeasure As System.Web.UI.WebControls.DropDownList
    Protected WithEvents drpTCriteria As System.Web.UI.WebControls.DropDownList
    Protected WithEvents btnSubmit As System.Web.UI.WebControls.ImageButton
    ''' <summary>
    ''' Number1 is always read, while Number2 is only validated and used when the criterion is "Bet"
    ''' or "NBet".
    ''' </summary>
    Protected WithEvents txtFNumber1 As System.Web.UI.WebControls.TextBox
    Protected WithEvents txtFNumber2 As System.Web.UI.WebControls.TextBox
    Protected WithEvents txtSNumber1 As System.Web.UI.WebControls.TextBox
    Protected WithEvents txtSNumber2 As System.Web.UI.WebControls.TextBox
    Protected WithEvents txtTNumber1 As System.Web.UI.WebControls.TextBox
    Protected WithEvents txtTNumber2 As System.Web.UI.WebControls.TextBox
    ''' <summary>
    ''' Buttons o, p and q pair with the first, second and third rule; their colour values live in
    ''' the hidden inputs txtoColor, txtpColor and txtqColor.
    ''' </summary>
    Protected WithEvents oColor As System.Web.UI.HtmlControls.HtmlInputButton
    Protected WithEvents pColor As System.Web.UI.HtmlControls.HtmlInputButton
    Protected WithEvents qColor As System.Web.UI.HtmlControls.HtmlInputButton
    ''' <summary>
    ''' Build_Crietaria reads these hidden inputs when a rule is submitted, and Build_State refills
    ''' them from session on first load.
    ''' </summary>
    Protected WithEvents txtoColor As System.Web.UI.HtmlControls.HtmlInputHidden
    Protected WithEvents txtpColor As System.Web.UI.HtmlControls.HtmlInputHidden
    Protected WithEvents txtqColor As System.Web.UI.HtmlControls.HtmlInputHidden
    ''' <summary>
    ''' Validation messages. Check_Validate hides all six, then shows only the one for the first
    ''' failing box.
    ''' </summary>
    Protected WithEvents lblFValue1 As System.Web.UI.WebControls.Label
    Protected WithEvents lblFValue2 As System.Web.UI.WebControls.Label
    Protected WithEvents lblSValue1 As System.Web.UI.WebControls.Label
    Protected WithEvents lblSValue2 As System.Web.UI.WebControls.Label
    Protected WithEvents lblTValue1 As System.Web.UI.WebControls.Label
    Protected WithEvents lblTValue2 As System.Web.UI.WebControls.Label
    ''' <summary>
    ''' Each literal is shown together with the matching second number box whenever a between-style
    ''' criterion is selected.
    ''' </summary>
    Protected WithEvents litAndOr1 As System.Web.UI.WebControls.Literal
    Protected WithEvents litAndOr2 As System.Web.UI.WebControls.Literal
    ''' <summary>
    ''' Receives the exception text if setting the OLAP connection fails.
    ''' </summary>
    Protected WithEvents lblMessage As System.Web.UI.WebControls.Label
    Protected WithEvents litAndOr3 As System.Web.UI.WebControls.Literal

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
    ''' Runs on every request: it re-emits the connection context as script variables. On first load
    ''' it also fills the measure lists, records where measures sit in the query axes, and restores
    ''' saved rules.
    ''' </summary>
    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Dim strSrv, strCube, strDb, strMdx, strConn As String
        Dim catalog As ADOMD.Catalog
        strSrv = Request.QueryString("srv")
        ' Underscores in db, cube and mdx become spaces; srv is used as given.
        strDb = Replace(Request.QueryString("db"), "_", " ")
        strCube = Replace(Request.QueryString("cube"), "_", " ")
        strMdx = Replace(Request.QueryString("mdx"), "_", " ")

        ' Each value is escaped with JavaScriptStringEncode, so quotes in it cannot end the
        ' single- or double-quoted script literal early. This block is written on postbacks as
        ' well.
        Response.Write("<script language=""javascript"">" & vbCrLf & " var strSrv='" & System.Web.HttpUtility.JavaScriptStringEncode(Request.QueryString("srv")) & "';" & vbCrLf)
        Response.Write("var strDb='" & System.Web.HttpUtility.JavaScriptStringEncode(strDb) & "';" & vbCrLf)
        Response.Write("var strMdx=""" & System.Web.HttpUtility.JavaScriptStringEncode(strMdx) & """;" & vbCrLf)
        Response.Write("var strCube='" & System.Web.HttpUtility.JavaScriptStringEncode(strCube) & "';" & vbCrLf & "</script>")
        ' The measure lists, colours and restored state are built only once. On postbacks, view
        ' state keeps the user's current choices.
        If Not Page.IsPostBack Then
            Dim bMeasure As Boolean = False
            ' strClose is set to 'Close' only after a fully valid submit; every other render
            ' resets it to empty.
            Response.Write("<script language=""javascript"">" & vbCrLf & "strClose = '';" & vbCrLf & "</script>")
            catalog = New ADOMD.Catalog
            ' Both sel_cols and sel_rows must be in the query string. The test is
            ' case-insensitive, and Or evaluates both sides, so each value is read.
            If Request.QueryString("sel_cols").ToLower.IndexOf("measures") <> -1 Or Request.QueryString("sel_rows").ToLower.IndexOf("measures") <> -1 Then
                bMeasure = True
            End If
            ' Real cube measures are listed only when an axis mentions measures. Otherwise each
            ' list gets a single placeholder entry.
            If bMeasure Then

                Dim i, j, k As Integer
                Dim strLabel, strMeasure As String
                ' Server and catalog values pass through QuoteConnValue before being placed in the
                ' MSOLAP.2 connection string.
                strConn = "Provider=MSOLAP.2;Data Source=" & QuoteConnValue(strSrv) & ";Initial Catalog=" & QuoteConnValue(strDb) & ";"
                ' A failed connection only puts its message in lblMessage; execution then
                ' continues into the catalog walk below.
                Try
                    catalog.ActiveConnection = strConn
                Catch ex As Exception
                    lblMessage.Text = ex.Message
                End Try
                ' Walks every dimension of the named cube but descends only into the one named
                ' exactly "Measures". Every member of every level of every hierarchy in it becomes
                ' a list entry.
                For i = 0 To catalog.CubeDefs(strCube).Dimensions.Count - 1
                    If catalog.CubeDefs(strCube).Dimensions(i).Name = "Measures" Then
                        For j = 0 To catalog.CubeDefs(strCube).Dimensions(i).Hierarchies.Count - 1
                            For k = 0 To catalog.CubeDefs(strCube).Dimensions(i).Hierarchies(j).Levels.Count - 1
                                strLabel = "[" & catalog.CubeDefs(strCube).Dimensions(i).Name & "].[" & catalog.CubeDefs(strCube).Dimensions(i).Hierarchies(j).Levels(k).Name & "].members"
                                For l As Integer = 0 To catalog.CubeDefs(strCube).Dimensions(i).Hierarchies(j).Levels(k).Members.Count - 1
                                    strMeasure = catalog.CubeDefs(strCube).Dimensions(i).Hierarchies(j).Levels(k).Members(l).Name
                                    ' The same member name is used as both text and value, in all
                                    ' three lists. Build_State relies on this when it matches
                                    ' saved values against item text.
                                    drpFMeasure.Items.Add(New ListItem(strMeasure, strMeasure))
                                    drpSMeasure.Items.Add(New ListItem(strMeasure, strMeasure))
                                    drpTMeasure.Items.Add(New ListItem(strMeasure, strMeasure))
                                Next
                            Next
                        Next
                    End If
                Next
            Else
                ' The value "Measure" acts as a marker. Build_State sees it in a saved rule and
                ' skips re-selecting the measure list.
                drpFMeasure.Items.Add(New ListItem("Default Measure", "Measure"))
                drpSMeasure.Items.Add(New ListItem("Default Measure", "Measure"))
                drpTMeasure.Items.Add(New ListItem("Default Measure", "Measure"))
            End If
            ' Colours start empty, so only a saved rule can give them a value through Build_State.
            txtoColor.Value = ""
            txtpColor.Value = ""
            txtqColor.Value = ""
            ' Build_State must run after the lists are filled, because it sets SelectedValue on
            ' them.
            Save_Measure()
            Build_State()
            catalog = Nothing
        End If
    End Sub

    ''' <summary>
    ''' Clears all three saved rules, then rebuilds them in order. The second counts only if the
    ''' first is checked, and the third only if the first two are.
    ''' </summary>
    Private Sub btnSubmit_Click(ByVal sender As Object, ByVal e As System.Web.UI.ImageClickEventArgs) Handles btnSubmit.Click
        Dim strFirst, strSecond, strThird As String
        strFirst = ""
        strSecond = ""
        strThird = ""
        ' Clearing first means an unchecked or skipped rule leaves an empty string in its session
        ' key.
        Session("First_Exception") = ""
        Session("Second_Exception") = ""
        Session("Third_Exception") = ""
        ' On a validation failure the handler returns at once. Rules saved before that point stay
        ' set, later ones stay empty, and strClose is not set. Example: first rule valid, second
        ' rule missing a number gives First_Exception set and Second_Exception empty.
        If chkFirst.Checked = True Then
            If Check_Validate("1") = True Then
                strFirst = Build_Crietaria("1")
                Session("First_Exception") = strFirst
            Else
                Exit Sub
            End If
        End If
        ' A checked second rule is ignored when the first is unchecked. Build_State restores rules
        ' in the same nested order.
        If chkSecond.Checked = True And chkFirst.Checked = True Then
            If Check_Validate("2") = True Then
                strSecond = Build_Crietaria("2")
                Session("Second_Exception") = strSecond
            Else
                Exit Sub
            End If
        End If
        ' The third rule needs all three boxes checked.
        If ChkThird.Checked = True And chkSecond.Checked = True And chkFirst.Checked = True Then
            If Check_Validate("3") = True Then
                strThird = Build_Crietaria("3")
                Session("Third_Exception") = strThird
            Else
                Exit Sub
            End If
        End If
        ' Reached only when every checked rule passed validation.
        Response.Write("<script language=""javascript"">" & vbCrLf & "strClose = 'Close';" & vbCrLf & "</script>")
    End Sub

    ''' <summary>
    ''' Takes "1", "2" or "3" for the rule row and returns True when its number boxes hold what its
    ''' criterion needs. Any other argument returns True without checking.
    ''' </summary>
    Private Function Check_Validate(ByVal strCheck As String) As Boolean
        ' Clears messages left over from an earlier rule, so at most one message shows after this
        ' call.
        Hide_Labels()
        Select Case strCheck
            Case "1"
                ' Between-style criteria need both boxes to be non-empty and numeric. Box 1 is
                ' checked first, so when both are bad only its message shows.
                If drpFCriteria.SelectedValue = "Bet" Or drpFCriteria.SelectedValue = "NBet" Then
                    If txtFNumber1.Text = "" Or IsNumeric(txtFNumber1.Text) = False Then
                        lblFValue1.Visible = True
                        Return False
                    End If
                    If txtFNumber2.Text = "" Or IsNumeric(txtFNumber2.Text) = False Then
                        lblFValue2.Visible = True
                        Return False
                    End If
                Else
                    If txtFNumber1.Text = "" Or IsNumeric(txtFNumber1.Text) = False Then
                        lblFValue1.Visible = True
                        Return False
                    End If
                End If
            Case "2"
                If drpSCriteria.SelectedValue = "Bet" Or drpSCriteria.SelectedValue = "NBet" Then
                    If txtSNumber1.Text = "" Or IsNumeric(txtSNumber1.Text) = False Then
                        lblSValue1.Visible = True
                        Return False
                    End If
                    If txtSNumber2.Text = "" Or IsNumeric(txtSNumber2.Text) = False Then
                        lblSValue2.Visible = True
                        Return False
                    End If
                Else
                    If txtSNumber1.Text = "" Or IsNumeric(txtSNumber1.Text) = False Then
                        lblSValue1.Visible = True
                        Return False
                    End If
                End If
            Case "3"
                If drpTCriteria.SelectedValue = "Bet" Or drpTCriteria.SelectedValue = "NBet" Then
                    If txtTNumber1.Text = "" Or IsNumeric(txtTNumber1.Text) = False Then
                        lblTValue1.Visible = True
                        Return False
                    End If
                    If txtTNumber2.Text = "" Or IsNumeric(txtTNumber2.Text) = False Then
                        lblTValue2.Visible = True
                        Return False
                    End If
                Else
                    If txtTNumber1.Text = "" Or IsNumeric(txtTNumber1.Text) = False Then
                        lblTValue1.Visible = True
                        Return False
                    End If
                End If
        End Select
        ' Reached when the selected row passed, or when strCheck matched no case.
        Return True
    End Function

    ''' <summary>
    ''' Resets all six validation messages. Each Check_Validate call starts with this.
    ''' </summary>
    Private Sub Hide_Labels()
        lblFValue1.Visible = False
        lblFValue2.Visible = False
        lblSValue1.Visible = False
        lblSValue2.Visible = False
        lblTValue1.Visible = False
        lblTValue2.Visible = False
    End Sub

    ''' <summary>
    ''' Encodes one rule as "measure&amp;condition&amp;#colour". Build_State splits on "&amp;" to
    ''' reverse this, so neither the measure nor the numbers may contain "&amp;". Returns Nothing
    ''' for an unknown row.
    ''' </summary>
    Private Function Build_Crietaria(ByVal strCheck As String) As String

        Dim strReturn As String
        Select Case strCheck
            Case "1"
                ' Uses the selected value; for cube measures it equals the item text (see
                ' Page_Load).
                strReturn = drpFMeasure.SelectedValue & "&"
                ' "Bet" with numbers 10 and 20 gives ">10 AND <20". Build_State's parser depends
                ' on ">" appearing before "<" here.
                If drpFCriteria.SelectedValue = "Bet" Then
                    strReturn = strReturn & ">" & txtFNumber1.Text & " AND <" & txtFNumber2.Text
                ElseIf drpFCriteria.SelectedValue = "NBet" Then
                    ' "NBet" reverses the signs, so 10 and 20 give "<10 AND >20". The "<" first is
                    ' how Build_State tells it apart from "Bet".
                    strReturn = strReturn & "<" & txtFNumber1.Text & " AND >" & txtFNumber2.Text
                Else
                    ' Any other criterion is stored as its value, "_", then the single number. For
                    ' example, criterion value x with number 5 gives "x_5".
                    strReturn = strReturn & drpFCriteria.SelectedValue & "_" & txtFNumber1.Text
                End If
                ' Any "#" is stripped before exactly one is prefixed, so "abc" and "#abc" both
                ' store "#abc".
                strReturn = strReturn & "&#" & txtoColor.Value.Replace("#", "")
            Case "2"
                strReturn = drpSMeasure.SelectedValue & "&"
                If drpSCriteria.SelectedValue = "Bet" Then
                    strReturn = strReturn & ">" & txtSNumber1.Text & " AND <" & txtSNumber2.Text
                ElseIf drpSCriteria.SelectedValue = "NBet" Then
                    strReturn = strReturn & "<" & txtSNumber1.Text & " AND >" & txtSNumber2.Text
                Else
                    strReturn = strReturn & drpSCriteria.SelectedValue & "_" & txtSNumber1.Text
                End If
                strReturn = strReturn & "&#" & txtpColor.Value.Replace("#", "")
            Case "3"
                strReturn = drpTMeasure.SelectedValue & "&"
                If drpTCriteria.SelectedValue = "Bet" Then
                    strReturn = strReturn & ">" & txtTNumber1.Text & " AND <" & txtTNumber2.Text
                ElseIf drpTCriteria.SelectedValue = "NBet" Then
                    strReturn = strReturn & "<" & txtTNumber1.Text & " AND >" & txtTNumber2.Text
                Else
                    strReturn = strReturn & drpTCriteria.SelectedValue & "_" & txtTNumber1.Text
                End If
                strReturn = strReturn & "&#" & txtqColor.Value.Replace("#", "")
        End Select
        ' Example for rule 1: measure Sales, "Bet", 10, 20 and colour abc give "Sales&>10 AND
        ' <20&#abc".
        Return strReturn
    End Function

    ''' <summary>
    ''' Stores in session which axis holds measures ("row" or "col") and its zero-based position in
    ''' the comma-separated axis list. If neither axis mentions measures, the previous session
    ''' values are left as they were.
    ''' </summary>
    Private Sub Save_Measure()
        Dim i As Integer
        ' Rows are checked before columns. When both axes mention measures, the column result
        ' overwrites the row result.
        If Request.QueryString("sel_rows").IndexOf(",") <> -1 Then
            Dim vRows As String() = Request.QueryString("sel_rows").Split(","c)
            For i = 0 To vRows.Length() - 1
                ' Only the first matching entry is used. For example, sel_rows "[Time],[Measures]"
                ' stores "row" and 1.
                If vRows(i).ToLower.IndexOf("measures") <> -1 Then
                    Session("Measure_Exist") = "row"
                    Session("Measure_Position") = i
                    Exit For
                End If
            Next
        Else
            If Request.QueryString("sel_rows").ToLower.IndexOf("measures") <> -1 Then
                Session("Measure_Exist") = "row"
                Session("Measure_Position") = 0
            End If
        End If
        ' Same search on columns. It also needs sel_cols to be present, or the IndexOf call fails.
        If Request.QueryString("sel_cols").IndexOf(",") <> -1 Then
            Dim vcols As String() = Request.QueryString("sel_cols").Split(","c)
            For i = 0 To vcols.Length() - 1
                If vcols(i).ToLower.IndexOf("measures") <> -1 Then
                    Session("Measure_Exist") = "col"
                    Session("Measure_Position") = i
                    Exit For
                End If
            Next
        Else
            If Request.QueryString("sel_cols").ToLower.IndexOf("measures") <> -1 Then
                Session("Measure_Exist") = "col"
                Session("Measure_Position") = 0
            End If
        End If
    End Sub

    ''' <summary>
    ''' Parses the session strings written by btnSubmit_Click back into the controls. It is nested,
    ''' so the second rule is restored only when the first exists, and the third only when the
    ''' second does.
    ''' </summary>
    Private Sub Build_State()
        Dim i As Integer
        Dim strMeasure As String
        Dim strValues As String()
        ' An empty or unset key counts as no rule.
        If Session("First_Exception") <> "" Then
            chkFirst.Checked = True
            ' Splitting "measure&condition&#colour" gives the measure, the condition and the
            ' colour at indexes 0 to 2.
            strValues = Session("First_Exception").Split("&")
            ' Placeholder rules keep the single "Measure" entry. Otherwise the saved name is
            ' matched against item text to find the value to select.
            If strValues(0) <> "Measure" Then
                For i = 0 To drpFMeasure.Items.Count - 1
                    If drpFMeasure.Items(i).Text = strValues(0) Then
                        strMeasure = drpFMeasure.Items(i).Value
                    End If
                Next
                drpFMeasure.SelectedValue = strMeasure
            End If
            ' Only between-style conditions contain "AND". Single-number conditions contain "_"
            ' instead.
            If strValues(1).IndexOf("AND") <> -1 Then
                ' A ">" before "<" means the condition was built from "Bet"; otherwise it came
                ' from "NBet".
                If strValues(1).IndexOf(">") < strValues(1).IndexOf("<") Then
                    drpFCriteria.SelectedValue = "Bet"
                    ' The length works out to IndexOf(" AND") minus IndexOf(">") minus 1. For ">10
                    ' AND <20": ">" is at 0 and " AND" at 3, so Substring(1, 2) gives "10".
                    txtFNumber1.Text = strValues(1).Substring(strValues(1).IndexOf(">") + 1, strValues(1).Length - strValues(1).IndexOf(">") - 1 - (strValues(1).Length - strValues(1).IndexOf(" AND")))
                    ' Takes everything after "<". For ">10 AND <20", "<" is at 8, so Substring(9,
                    ' 2) gives "20".
                    txtFNumber2.Text = strValues(1).Substring(strValues(1).IndexOf("<") + 1, strValues(1).Length - strValues(1).IndexOf("<") - 1)
                Else
                    drpFCriteria.SelectedValue = "NBet"
                    txtFNumber1.Text = strValues(1).Substring(strValues(1).IndexOf("<") + 1, strValues(1).Length - strValues(1).IndexOf("<") - 1 - (strValues(1).Length - strValues(1).IndexOf(" AND")))
                    txtFNumber2.Text = strValues(1).Substring(strValues(1).IndexOf(">") + 1, strValues(1).Length - strValues(1).IndexOf(">") - 1)
                End If
                ' Shown here because setting SelectedValue from code does not raise the
                ' SelectedIndexChanged handler that normally shows these controls.
                litAndOr1.Visible = True
                txtFNumber2.Visible = True
            Else
                ' Splits at the first "_". For example, "x_5" selects criterion x and puts 5 in
                ' the number box.
                drpFCriteria.SelectedValue = strValues(1).Substring(0, strValues(1).IndexOf("_"))
                txtFNumber1.Text = strValues(1).Substring(strValues(1).IndexOf("_") + 1, strValues(1).Length - strValues(1).IndexOf("_") - 1)
            End If
            ' The colour keeps the "#" that Build_Crietaria prefixed.
            txtoColor.Value = strValues(2)
            ' Same parsing for the second rule, into the S controls and the p colour.
            If Session("Second_Exception") <> "" Then
                chkSecond.Checked = True
                strValues = Session("Second_Exception").split("&")
                If strValues(0) <> "Measure" Then
                    For i = 0 To drpSMeasure.Items.Count - 1
                        If drpSMeasure.Items(i).Text = strValues(0) Then
                            strMeasure = drpSMeasure.Items(i).Value
                        End If
                    Next
                    drpSMeasure.SelectedValue = strMeasure
                End If
                If strValues(1).IndexOf("AND") <> -1 Then
                    If strValues(1).IndexOf(">") < strValues(1).IndexOf("<") Then
                        drpSCriteria.SelectedValue = "Bet"
                        txtSNumber1.Text = strValues(1).Substring(strValues(1).IndexOf(">") + 1, strValues(1).Length - strValues(1).IndexOf(">") - 1 - (strValues(1).Length - strValues(1).IndexOf(" AND")))
                        txtSNumber2.Text = strValues(1).Substring(strValues(1).IndexOf("<") + 1, strValues(1).Length - strValues(1).IndexOf("<") - 1)
                    Else
                        drpSCriteria.SelectedValue = "NBet"
                        txtSNumber1.Text = strValues(1).Substring(strValues(1).IndexOf("<") + 1, strValues(1).Length - strValues(1).IndexOf("<") - 1 - (strValues(1).Length - strValues(1).IndexOf(" AND")))
                        txtSNumber2.Text = strValues(1).Substring(strValues(1).IndexOf(">") + 1, strValues(1).Length - strValues(1).IndexOf(">") - 1)
                    End If
                    litAndOr2.Visible = True
                    txtSNumber2.Visible = True
                Else
                    drpSCriteria.SelectedValue = strValues(1).Substring(0, strValues(1).IndexOf("_"))
                    txtSNumber1.Text = strValues(1).Substring(strValues(1).IndexOf("_") + 1, strValues(1).Length - strValues(1).IndexOf("_") - 1)
                End If
                txtpColor.Value = strValues(2)
                ' Same parsing for the third rule, into the T controls and the q colour.
                If Session("Third_Exception") <> "" Then
                    ChkThird.Checked = True
                    strValues = Session("Third_Exception").split("&")
                    If strValues(0) <> "Measure" Then
                        For i = 0 To drpTMeasure.Items.Count - 1
                            If drpTMeasure.Items(i).Text = strValues(0) Then
                                strMeasure = drpTMeasure.Items(i).Value
                            End If
                        Next
                        drpTMeasure.SelectedValue = strMeasure
                    End If
                    If strValues(1).IndexOf("AND") <> -1 Then
                        If strValues(1).IndexOf(">") < strValues(1).IndexOf("<") Then
                            drpTCriteria.SelectedValue = "Bet"
                            txtTNumber1.Text = strValues(1).Substring(strValues(1).IndexOf(">") + 1, strValues(1).Length - strValues(1).IndexOf(">") - 1 - (strValues(1).Length - strValues(1).IndexOf(" AND")))
                            txtTNumber2.Text = strValues(1).Substring(strValues(1).IndexOf("<") + 1, strValues(1).Length - strValues(1).IndexOf("<") - 1)
                        Else
                            drpTCriteria.SelectedValue = "NBet"
                            txtTNumber1.Text = strValues(1).Substring(strValues(1).IndexOf("<") + 1, strValues(1).Length - strValues(1).IndexOf("<") - 1 - (strValues(1).Length - strValues(1).IndexOf(" AND")))
                            txtTNumber2.Text = strValues(1).Substring(strValues(1).IndexOf(">") + 1, strValues(1).Length - strValues(1).IndexOf(">") - 1)
                        End If
                        litAndOr3.Visible = True
                        txtTNumber2.Visible = True
                    Else
                        drpTCriteria.SelectedValue = strValues(1).Substring(0, strValues(1).IndexOf("_"))
                        txtTNumber1.Text = strValues(1).Substring(strValues(1).IndexOf("_") + 1, strValues(1).Length - strValues(1).IndexOf("_") - 1)
                    End If
                    txtqColor.Value = strValues(2)
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Shows the second number box and its literal only for between-style criteria, so the visible
    ''' fields match what Check_Validate requires.
    ''' </summary>
    Private Sub drpFCriteria_SelectedIndexChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles drpFCriteria.SelectedIndexChanged
        If drpFCriteria.SelectedValue = "Bet" Or drpFCriteria.SelectedValue = "NBet" Then
            litAndOr1.Visible = True
            txtFNumber2.Visible = True
        Else
            litAndOr1.Visible = False
            txtFNumber2.Visible = False
        End If
        ' This postback is not a submit, so strClose is reset to empty.
        Response.Write("<script language=""javascript"">" & vbCrLf & "strClose = '';" & vbCrLf & "</script>")
    End Sub

    ''' <summary>
    ''' Same toggle for the second rule's number box and literal.
    ''' </summary>
    Private Sub drpSCriteria_SelectedIndexChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles drpSCriteria.SelectedIndexChanged
        If drpSCriteria.SelectedValue = "Bet" Or drpSCriteria.SelectedValue = "NBet" Then
            litAndOr2.Visible = True
            txtSNumber2.Visible = True
        Else
            litAndOr2.Visible = False
            txtSNumber2.Visible = False
        End If
        Response.Write("<script language=""javascript"">" & vbCrLf & "strClose = '';" & vbCrLf & "</script>")
    End Sub

    ''' <summary>
    ''' Same toggle for the third rule's number box and literal.
    ''' </summary>
    Private Sub drpTCriteria_SelectedIndexChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles drpTCriteria.SelectedIndexChanged
        If drpTCriteria.SelectedValue = "Bet" Or drpTCriteria.SelectedValue = "NBet" Then
            litAndOr3.Visible = True
            txtTNumber2.Visible = True
        Else
            litAndOr3.Visible = False
            txtTNumber2.Visible = False
        End If
        Response.Write("<script language=""javascript"">" & vbCrLf & "strClose = '';" & vbCrLf & "</script>")
    End Sub

End Class
