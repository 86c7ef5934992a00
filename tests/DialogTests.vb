Imports System.IO
Imports System.Linq
Imports System.Collections.Generic
Imports System.Text.RegularExpressions
Imports Microsoft.AnalysisServices.AdomdClient
Imports Xunit

' The frames flow's grid dialogs (frmExpand, frmCollapse, frmDrillDown, frmDrillUp, frmEliminate,
' frmIsolate, frmSorting, frmException) through the running host, on the sample cube: each is opened
' as the grid's toolbar opens it (?srv&db&cube&mdx), posted with the chosen list values, and the query
' that it writes (strMdx) is then run as the grid does, by GridView.aspx and by the engine.
Public Class DialogTests
    Const Conn As String = "Provider=MSOLAP;Data Source=localhost;Initial Catalog=Sales;"
    Const Cols As String = "select {[measures].[revenue]} on columns,"
    Private ReadOnly web As New WebClient()

    Public Sub New()
        If Environment.GetEnvironmentVariable("DC_OLAP_ROOT") = "" Then Environment.SetEnvironmentVariable("DC_OLAP_ROOT",
            Path.GetFullPath(Path.Combine(Path.GetDirectoryName(New Uri(GetType(DialogTests).Assembly.CodeBase).LocalPath), "..", "..", "stubs", "olap")))
        web.GetPage("Default.aspx")
    End Sub

    ' Opens a dialog with the grid's query (& as ___); gives back its url, for the post.
    Private Function Open(ByVal sPage As String, ByVal sMdx As String, Optional ByVal sMore As String = "", Optional ByVal sSource As String = "srv=localhost&db=Sales") As String
        Dim sUrl As String = sPage & ".aspx?" & sSource & "&cube=Sales&mdx=" & Uri.EscapeDataString(sMdx.Replace("&", "___")) & sMore
        web.GetPage(sUrl)
        Assert.Equal(200, web.Status)
        Return sUrl
    End Function

    ' The option values of a list in the page (a ListBox or DropDownList).
    Private Function Options(ByVal sList As String) As String()
        Dim m As Match = Regex.Match(web.Body, "<select[^>]*name=""" & sList & """[^>]*>(.*?)</select>", RegexOptions.Singleline)
        If Not m.Success Then Return New String() {}
        Return Regex.Matches(m.Groups(1).Value, "value=""([^""]*)""").Cast(Of Match).Select(Function(o) Net.WebUtility.HtmlDecode(o.Groups(1).Value)).ToArray
    End Function

    ' Posts the page back as a browser does: its hidden and text inputs, the given fields, the chosen
    ' values of lstRows (a multiple choice goes as the same field name in other letter cases, since
    ' form names are read case-insensitively) and a click of the image button; gives back strMdx.
    Private Function Post(ByVal sUrl As String, ByVal chosen() As String, Optional ByVal fields As Dictionary(Of String, String) = Nothing, Optional ByVal sButton As String = "btnOk") As String
        Dim f As New Dictionary(Of String, String)
        For Each m As Match In Regex.Matches(web.Body, "<input(?=[^>]*type=""(?:hidden|text)"")[^>]*name=""([^""]+)""")
            f(m.Groups(1).Value) = web.InputValue(m.Groups(1).Value)
        Next
        Dim names() As String = {"lstRows", "LSTROWS", "lstrows", "LstRows"}
        For i As Integer = 0 To chosen.Length - 1
            f(names(i)) = chosen(i)
        Next
        If fields IsNot Nothing Then
            For Each kv In fields
                f(kv.Key) = kv.Value
            Next
        End If
        If sButton <> "" Then f(sButton & ".x") = "4" : f(sButton & ".y") = "4"
        web.PostForm(sUrl, f)
        Assert.Equal(200, web.Status)
        Return If(JsVar("strMdx"), "")
    End Function

    ' The value of a script string that the page writes (name = '...' or "..."), or Nothing.
    Private Function JsVar(ByVal sName As String) As String
        Dim q = Regex.Matches(web.Body, "\b" & sName & " ?= ?(['""])((?:\\.|(?!\1)[^\\])*)\1;").Cast(Of Match).LastOrDefault
        If q Is Nothing Then Return Nothing
        Dim s As String = Regex.Replace(q.Groups(2).Value, "\\u([0-9a-fA-F]{4})", Function(u) ChrW(Convert.ToInt32(u.Groups(1).Value, 16)))
        Return Regex.Replace(s, "\\(.)", "$1")
    End Function

    ' Runs the query as the grid does: in the engine (row captions, and the cells of the first
    ' column) and through GridView.aspx, whose page must show each row.
    Private Function Rows(ByVal sMdx As String, Optional ByRef cells As Double() = Nothing) As String
        Dim c As New AdomdConnection(Conn)
        c.Open()
        Dim cmd As AdomdCommand = c.CreateCommand()
        cmd.CommandText = sMdx
        Dim cs As CellSet = cmd.ExecuteCellSet()
        c.Close()
        Dim sRows As String = ""
        If cs.Axes.Count > 1 Then
            Dim p = cs.Axes(1).Positions
            cells = Enumerable.Range(0, p.Count).Select(Function(r) CDbl(If(cs(0, r).Value, 0))).ToArray
            sRows = String.Join(",", p.Select(Function(t) String.Join("+", t.Members.Select(Function(m) m.Caption))))
        End If
        web.GetPage("GridView.aspx?srv=localhost&db=Sales&cube=Sales&mdx=" & Uri.EscapeDataString(sMdx.Replace("&", "___")))
        Assert.Equal(200, web.Status)
        Dim heads = Regex.Matches(web.Body, "<TD class=""tblhead""[^>]*>(.*?)</TD>", RegexOptions.Singleline).Cast(Of Match)
        Assert.Equal(sRows.Replace("+", ","), String.Join(",", heads.Select(Function(h) Regex.Replace(h.Groups(1).Value, "<[^>]*>", "").Replace("&nbsp;", " ").Trim)))
        Return sRows
    End Function

    <Fact>
    Public Sub ExpandShowsChosenRowsWithTheirChildrenAndCollapseFoldsThemBack()
        Dim sUrl As String = Open("frmExpand", Cols & "{[time].[2023],[time].[2024]} on rows from [sales]")
        Dim sMdx As String = Post(sUrl, Options("lstRows").Where(Function(v) v.StartsWith("2023;")).ToArray)
        Assert.Equal(Cols & "{[Time].[2023],[Time].[2023].CHILDREN,[Time].[2024]} on rows from [sales]", sMdx)
        Assert.Equal("2023,Q1,Q2,Q3,Q4,2024", Rows(sMdx))

        sUrl = Open("frmCollapse", sMdx)
        Assert.Equal({"[time].[2023].children"}, Options("lstRows"))
        sMdx = Post(sUrl, Options("lstRows"))
        Assert.Equal("2023,2024", Rows(sMdx))

        ' Of two drilled sets, the one chosen goes and the other stays.
        sUrl = Open("frmCollapse", Cols & "{[time].[2023].children,[time].[2024].children} on rows from [sales]")
        Assert.Equal({"[time].[2023].children", "[time].[2024].children"}, Options("lstRows"))
        Assert.Contains(">[time] [2023]<", web.Body)
        Assert.Equal("Q1,Q2,Q3,Q4", Rows(Post(sUrl, {"[time].[2024].children"})))

        ' Months have no children: nothing to expand, and nothing to collapse in the first query.
        Open("frmExpand", Cols & "{[time].[2023].[q1].children} on rows from [sales]")
        Assert.Contains("Expand is not possible", web.Body)
        Assert.Empty(Options("lstRows"))
        Open("frmCollapse", sMdx)
        Assert.Contains("Collapse is not possible", web.Body)
    End Sub

    <Fact>
    Public Sub DrillDownGoesToChildrenAndDrillUpToParentsOfMembersBelowTheTop()
        Dim sAll As String = Cols & "{[time].[all time]} on rows from [sales]"
        Open("frmDrillUp", sAll)
        Assert.Contains("not possible", web.Body)
        Assert.Empty(Options("lstRows"))

        Dim sUrl As String = Open("frmDrillDown", sAll)
        Dim sMdx As String = Post(sUrl, Options("lstRows"))
        Assert.Equal("2023,2024", Rows(sMdx))

        sUrl = Open("frmDrillUp", Cols & "{[time].[all time],[time].[2024].children} on rows from [sales]")
        Assert.Equal(4, Options("lstRows").Length)
        Assert.DoesNotContain("All Time", web.Body.Substring(web.Body.IndexOf("<select")))
        sMdx = Post(sUrl, {Options("lstRows")(1)})
        Assert.Equal("2024", Rows(sMdx))
    End Sub

    <Fact>
    Public Sub EliminateAndIsolateTheChosenRows()
        Dim sRows As String = Cols & "{[product].[tools],[product].[garden]} on rows from [sales]"
        Dim sUrl As String = Open("frmEliminate", sRows)
        Assert.Equal("", Post(sUrl, {}))
        Assert.Contains("Please select items from the List.", web.Body)
        Open("frmEliminate", sRows)
        Assert.Equal("Garden", Rows(Post(sUrl, {"[Product].[Tools]"})))

        ' Every row eliminated: a query with no rows, which the engine still answers.
        Open("frmEliminate", sRows)
        Dim sMdx As String = Post(sUrl, Options("lstRows"))
        Assert.StartsWith("SELECT FROM ", sMdx)
        Assert.EndsWith("[sales]", sMdx)
        Assert.Equal("", Rows(sMdx))

        sUrl = Open("frmIsolate", Cols & "crossjoin({[product].[tools],[product].[garden]},{[region].[east],[region].[west]}) on rows from [sales]")
        Assert.Equal("", Post(sUrl, {}))
        Assert.Contains("Please select items from the List.", web.Body)
        Open("frmIsolate", Cols & "crossjoin({[product].[tools],[product].[garden]},{[region].[east],[region].[west]}) on rows from [sales]")
        sMdx = Post(sUrl, {"[Product].[Garden]", "[Region].[West]"})
        Assert.Equal("Garden+West", Rows(sMdx))
    End Sub

    <Fact>
    Public Sub SortOrdersTheRowsByAColumnMember()
        Dim sQuery As String = "select {[measures].[revenue],[measures].[units]} on columns,{[product].[tools].children} on rows from [sales]"
        For Each bAsc As Boolean In {True, False}
            Dim sUrl As String = Open("frmSorting", sQuery)
            Assert.Equal({"[Measures].[Revenue]", "[Measures].[Units]"}, Options("drpRows"))
            Dim sMdx As String = Post(sUrl, {}, New Dictionary(Of String, String) From {{"drpRows", "[Measures].[Revenue]"}, {"Order", If(bAsc, "rdbAsc", "rdbDes")}})
            Assert.Contains("order({[product].[tools].children},[Measures].[Revenue], " & If(bAsc, "ASC", "DESC") & ")", sMdx)
            Dim v() As Double = Nothing
            Rows(sMdx, v)
            Assert.Equal(3, v.Length)
            Assert.Equal(If(bAsc, v.OrderBy(Function(x) x), v.OrderByDescending(Function(x) x)).ToArray, v)
            Assert.NotEqual(v.First, v.Last)
        Next
    End Sub

    <Fact>
    Public Sub ExceptionRulesAreKeptInTheSessionAndColourTheGrid()
        Dim sQuery As String = Cols & "{[time].[2023].children} on rows from [sales]"
        Dim v() As Double = Nothing
        Rows(sQuery, v)
        Dim sMore As String = "&sel_cols=" & Uri.EscapeDataString("[measures].[revenue]") & "&sel_rows=" & Uri.EscapeDataString("[time].[2023].children")
        Dim sUrl As String = Open("frmException", sQuery, sMore)
        Assert.Equal({"Revenue", "Units", "Cost"}, Options("drpFMeasure"))
        ' Rule 1: the largest quarter red; rule 2: those between the smallest and it blue. Choosing
        ' "between" shows the second number's box; a number that is not one is refused.
        Post(sUrl, {}, New Dictionary(Of String, String) From {{"__EVENTTARGET", "drpSCriteria"}, {"drpSCriteria", "Bet"}}, "")
        Assert.Contains("id=""txtSNumber2""", web.Body)
        Dim rule As New Dictionary(Of String, String) From {{"chkFirst", "on"}, {"drpFMeasure", "Revenue"}, {"drpFCriteria", "="}, {"txtFNumber1", CStr(v.Max)}, {"txtoColor", "#ff0000"},
            {"chkSecond", "on"}, {"drpSMeasure", "Revenue"}, {"drpSCriteria", "Bet"}, {"txtSNumber1", CStr(v.Min - 1)}, {"txtSNumber2", "ten"}, {"txtpColor", "#0000ff"}}
        Post(sUrl, {}, rule, "btnSubmit")
        Assert.Matches("id=""lblSValue2""[^>]*>Enter a number.<", web.Body)
        Assert.DoesNotContain("strClose = 'Close'", web.Body)

        rule("txtSNumber2") = CStr(v.Max)
        Post(sUrl, {}, rule, "btnSubmit")
        Assert.Contains("strClose = 'Close'", web.Body)
        Rows(sQuery)
        Assert.Equal(v.Count(Function(x) x = v.Max), Regex.Matches(web.Body, "bgcolor=#ff0000 class=""tdtext2""").Count)
        Assert.Equal(v.Count(Function(x) x < v.Max), Regex.Matches(web.Body, "bgcolor=#0000ff class=""tdtext2""").Count)

        ' The dialog shows the kept rules again.
        Open("frmException", sQuery, sMore)
        Assert.Equal(CStr(v.Max), web.InputValue("txtFNumber1"))
        Assert.Equal(CStr(v.Max), web.InputValue("txtSNumber2"))
        Assert.Equal("#0000ff", web.InputValue("txtpColor"))
        Assert.Contains("<option selected=""selected"" value=""Bet"">", web.Body)

        ' Measures on rows: the rules still choose among the measures.
        Open("frmException", sQuery, "&sel_cols=Time&sel_rows=Measures")
        Assert.Equal({"Revenue", "Units", "Cost"}, Options("drpFMeasure"))
    End Sub

    <Fact>
    Public Sub DialogsOpenACubeWhoseNamesHoldQuotesApostrophesAndSemicolons()
        ' A local cube "O'Neil; Sales.cub" (catalog "O'Neil; Sales") whose item Saw is "Saw 24"".
        Dim sDir As String = Path.Combine(Path.GetTempPath, "dialogtests_" & Guid.NewGuid.ToString("N"))
        Dim sFile As String = Path.Combine(sDir, "O'Neil; Sales.cub"), sDb As String = "O'Neil; Sales"
        Dim sSource As String = "srv=" & Uri.EscapeDataString(sFile) & "&db=" & Uri.EscapeDataString(sDb)
        Dim sQuery As String = Cols & "{[product].[tools],[product].[tools].[saw 24""]} on rows from [sales]"
        Directory.CreateDirectory(sDir)
        Try
            File.WriteAllText(sFile, File.ReadAllText(Path.Combine(Environment.GetEnvironmentVariable("DC_OLAP_ROOT"), "localhost", "Sales", "Sales.cub")).Replace("Tools/Saw", "Tools/Saw 24"""))
            For Each sPage As String In {"frmDrillDown", "frmDrillUp", "frmExpand", "frmEliminate", "frmIsolate", "frmException", "frmSorting"}
                Open(sPage, sQuery, "&sel_cols=Measures&sel_rows=Product", sSource)
                Assert.Equal({sFile, sDb}, {JsVar("strSrv"), JsVar("strDb")})
                Assert.NotEmpty(Options(If(sPage = "frmSorting", "drpRows", If(sPage = "frmException", "drpFMeasure", "lstRows"))))
            Next
            Assert.Equal(sQuery, JsVar("strMdxx")) ' frmSorting's copy of the query
            Dim sUrl As String = Open("frmIsolate", sQuery, "", sSource)
            Assert.Equal(Cols & "{[product].[tools].[saw 24""]} on rows from [sales]", Post(sUrl, {"[Product].[Tools].[Saw 24""]"}))
            sUrl = Open("frmSorting", sQuery, "", sSource)
            Assert.Equal(Cols & "order({[product].[tools],[product].[tools].[saw 24""]},[Measures].[Revenue], ASC) on rows from [sales]",
                Post(sUrl, {}, New Dictionary(Of String, String) From {{"drpRows", "[Measures].[Revenue]"}, {"Order", "rdbAsc"}}))
        Finally
            Directory.Delete(sDir, True)
        End Try
    End Sub
End Class
