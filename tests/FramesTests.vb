Imports System.Data.Odbc
Imports System.IO
Imports System.Text.RegularExpressions
Imports Xunit

''' <summary>
''' The frames flow through the running host: frmStartSession -> frmDisplay and its frames, the grid
''' page (GridView.aspx), the header's toolbar and session keeping, the way back through frmSetTree,
''' the member tree (frmControlTree, treeData) and the tree view. Sample cube: localhost/Sales/Sales.
''' </summary>
Public Class FramesTests
    ''' <summary>
    ''' Query-string tail that names the sample cube; every page URL in these tests appends it after
    ''' "?" so the page receives srv, db and cube.
    ''' </summary>
    Private Const Cube As String = "srv=localhost&db=Sales&cube=Sales"

    ''' <summary>
    ''' Runs one SQL statement against the host's SQLite database under App_Data and returns
    ''' last_insert_rowid() from that same connection. After an INSERT this is the new row's id, as
    ''' used for the login's uid; callers ignore the result after a DELETE.
    ''' </summary>
    Private Shared Function Sql(ByVal text As String, ParamArray args() As Object) As Long
        ' A fresh connection is opened and disposed for each statement, so no statement shares a
        ' connection or transaction with another.
        Using cn As New OdbcConnection("Driver=SQLite3;Database=" & Path.Combine(OpenCubeTests.WebRoot(), "App_Data", "MDC.db"))
            cn.Open()
            Dim cmd As New OdbcCommand(text, cn)
            ' ODBC binds parameters by position to the "?" placeholders, so the empty names are
            ' fine but args must follow the placeholder order.
            For Each a In args
                cmd.Parameters.Add(New OdbcParameter("", a))
            Next
            cmd.ExecuteNonQuery()
            ' last_insert_rowid() is kept per connection, so it must be read on cn before the
            ' Using block closes it.
            Return CLng(New OdbcCommand("SELECT last_insert_rowid()", cn).ExecuteScalar())
        End Using
    End Function

    ''' <summary>
    ''' Fetching Default.aspx first gives the client its session; every later request from this
    ''' client runs in that session.
    ''' </summary>
    Private Shared Function NewSession() As WebClient
        Dim web As New WebClient()
        web.GetPage("Default.aspx")
        Return web
    End Function

    ''' <summary>Keeps a session value as the header's Ajax SetSession does.</summary>
    Private Shared Sub SetSession(ByVal web As WebClient, ByVal name As String, ByVal value As String)
        ' The header's SetSession answers no value, so a non-null "value" would mean the call went
        ' wrong.
        Assert.Null(web.Ajax("DataCompass.frmGridHeader,DataCompass", "SetSession", name, value)("value"))
    End Sub

    ''' <summary>Posts the grid page back as its script does, with the page's own hidden fields.</summary>
    Private Shared Function PostGrid(ByVal web As WebClient, ByVal url As String, ParamArray fields() As String) As String
        ' Starts from the five state fields of the page last loaded into web. The grid URL must
        ' therefore be fetched before the first post, and each post's answer becomes the page
        ' whose state the next post carries forward.
        Dim f As New Dictionary(Of String, String)
        For Each n In {"__VIEWSTATE", "txtQuery", "txtTotal", "hDims", "txtQueryNew"}
            f(n) = web.InputValue(n)
        Next
        ' The extra fields come as name, value pairs and overwrite copied fields of the same name
        ' (for example hDims). An odd count would fail on fields(i + 1).
        For i = 0 To fields.Length - 1 Step 2
            f(fields(i)) = fields(i + 1)
        Next
        Return web.PostForm(url, f)
    End Function

    ''' <summary>Posts the page back as a browser does: its hidden and text inputs and the given fields.</summary>
    Private Shared Function PostBack(ByVal web As WebClient, ByVal url As String, ParamArray fields() As String) As String
        ' Collects the name of every input whose tag declares type hidden or text, in any
        ' attribute order, and reads its current value. Distinct is needed because ToDictionary
        ' throws on a repeated name.
        Dim f = Regex.Matches(web.Body, "<input(?=[^>]*type=""(?:hidden|text)"")[^>]*name=""([^""]+)""").Cast(Of Match).Select(Function(m) m.Groups(1).Value).Distinct.ToDictionary(Function(n) n, Function(n) web.InputValue(n))
        For i = 0 To fields.Length - 1 Step 2
            f(fields(i)) = fields(i + 1)
        Next
        Return web.PostForm(url, f)
    End Function

    Private Shared Function Grid(ByVal mdx As String) As String
        ' "&" in the MDX becomes "___" before escaping, the same substitution the header's script
        ' makes. For example "a&b" is sent as "a___b", so a literal "&" never splits the query
        ' string.
        Return "GridView.aspx?" & Cube & "&mdx=" & Uri.EscapeDataString(mdx.Replace("&", "___"))
    End Function

    ''' <summary>The grid's cells as text: header captions and values, row by row.</summary>
    Private Shared Function Cells(ByVal body As String) As String
        ' Takes the grid label's inner HTML up to "</span></div>". Singleline lets the lazy match
        ' span lines, and an empty or missing label yields "".
        Dim g = Regex.Match(body, "<span id=""lblGrid"">(.*?)</span></div>", RegexOptions.Singleline).Groups(1).Value
        ' Rows are joined with "|" and cells with ";" after tags and &nbsp; are stripped. The
        ' empty corner cell gives the leading ";" in ";Units|East;3,254|West;2,123".
        Dim rows = Regex.Matches(g, "<TR>(.*?)</TR>", RegexOptions.IgnoreCase Or RegexOptions.Singleline)
        Return String.Join("|", rows.Cast(Of Match).Select(Function(r) String.Join(";",
            Regex.Matches(r.Value, "<t[dh][^>]*>(.*?)</t[dh]>", RegexOptions.IgnoreCase).Cast(Of Match).
                Select(Function(c) Regex.Replace(c.Groups(1).Value, "<[^>]+>|&nbsp;", "").Trim))))
    End Function

    <Fact>
    Public Sub StartSessionOpensTheFramesetWithAllFiveFramesFilled()
        ' A random suffix makes the company caption unique to this run, so the header's match
        ' cannot hit an earlier run's login.
        Dim name = "f" & Guid.NewGuid().ToString("N").Substring(0, 10)
        ' The visitor's own login: the host's visitor is anonymous (name "").
        Dim id = Sql("INSERT INTO ST_Logins(LoginName, FirstName, LastName, RoleId, CompanyName, FolderId) VALUES ('',?,?,?,?,?)", "F", "L", 1, "Acme " & name, 1)
        ' Leaves exactly one preferences row for the anonymous user: empty rows on, empty columns
        ' off, three decimals. The tree frame later echoes these as setPreferences(true, false,
        ' 3).
        Sql("DELETE FROM ST_Preferences WHERE CreatedBy = ''")
        Sql("INSERT INTO ST_Preferences(CreatedBy, IsEmptyRow, IsEmptyCol, RoundToDecimal) VALUES ('',1,0,3)")
        Dim web = NewSession()
        ' Binds the new login's id to this session; the header then shows that login's company
        ' name.
        web.GetPage("SetSession.aspx?uid=" & id)

        ' Posting server, database and cube answers with a 302 to frmDisplay carrying an id; the
        ' frameset is read from that Location.
        web.PostForm("frmStartSession.aspx", New Dictionary(Of String, String) From {{"txtSrv", "localhost"}, {"txtDb", "Sales"}, {"txtCube", "Sales"}})
        Assert.Equal(302, web.Status)
        Assert.StartsWith("/frmDisplay.aspx?id=", web.Location)
        web.GetPage(web.Location)
        ' The pattern needs src immediately followed by name, as the frameset writes them, and
        ' maps each frame name to its URL.
        Dim frames = Regex.Matches(web.Body, "src=""([^""]+)""name=""(\w+)""").Cast(Of Match).ToDictionary(Function(m) m.Groups(2).Value, Function(m) m.Groups(1).Value)
        Assert.Equal({"fraLogo", "fraTree", "topFrame1", "fraGrid", "fraFooter"}, frames.Keys.ToArray)
        Assert.Equal("frmTree3.aspx?" & Cube, frames("fraTree"))

        ' The logo frame shows the update date as "As Of" with a month/day/four-digit-year date.
        Assert.Matches("id=""lblUpdateDate"">As Of \d+/\d+/\d{4}", web.GetPage(frames("fraLogo")))
        web.GetPage(frames("fraTree"))
        Assert.Contains("var dataList = new Array('0=Time','1=Region','2=Product','3=Measures');", web.Body)
        Assert.Contains("setPreferences(true, false, 3);", web.Body)
        Assert.Matches("lblCube"">Sales<.*lblComp"">Acme " & name & "<.*lblSrv"">localhost<.*lblDb"">Sales<", web.GetPage(frames("topFrame1")).Replace(vbLf, ""))
        ' With no query the grid frame still loads and still carries its hDims field.
        web.GetPage(frames("fraGrid"))
        Assert.Equal(200, web.Status)
        Assert.Contains("id=""hDims""", web.Body)
        Assert.Matches("version \d+\.\d+", web.GetPage(frames("fraFooter")))
    End Sub

    <Fact>
    Public Sub GridShowsTheCellsWithTheTotalsChosenAndTheSessionsExceptionColours()
        Dim web = NewSession()
        Dim url = Grid("select {[Measures].[Units]} on columns, {[Region].[All Regions].children} on rows from [Sales]")
        web.GetPage(url)
        ' With no total chosen the grid shows only the cube's cells.
        Assert.Equal(";Units|East;3,254|West;2,123", Cells(web.Body))

        ' txtTotal 1 adds a Total column, 2 a Total row, 3 both and 0 none. Totals carry two
        ' decimals, and the row total is 3,254 + 2,123 = 5,377.00.
        PostGrid(web, url, "txtTotal", "1")
        Assert.Equal(";Units;Total|East;3,254;3,254.00|West;2,123;2,123.00", Cells(web.Body))
        PostGrid(web, url, "txtTotal", "2")
        Assert.Equal(";Units|East;3,254|West;2,123|Total;5,377.00", Cells(web.Body))
        PostGrid(web, url, "txtTotal", "3")
        Assert.Equal(";Units;Total|East;3,254;3,254.00|West;2,123;2,123.00|Total;5,377.00;5,377.00", Cells(web.Body))
        PostGrid(web, url, "txtTotal", "0")
        Assert.Equal(";Units|East;3,254|West;2,123", Cells(web.Body))

        ' Exceptions set in frmException: Units > 3000 red, between 2000 and 2500 green
        Dim exc = "frmException.aspx?" & Cube & "&mdx=&sel_cols=" & Uri.EscapeDataString("[Measures].[Units]") & "&sel_rows=" & Uri.EscapeDataString("[Region].[All Regions].children")
        ' The dialog is loaded first so that PostBack has its hidden and text inputs to send.
        web.GetPage(exc)
        ' A postback raised by the second criterion's list set to "Bet", sent before the full
        ' submit.
        PostBack(web, exc, "__EVENTTARGET", "drpSCriteria", "drpSCriteria", "Bet")
        ' Rule one colours Units > 3000 red, rule two colours Units between 2000 and 2500 green.
        ' The .x/.y pair is what an image button sends when clicked.
        PostBack(web, exc, "chkFirst", "on", "drpFMeasure", "Units", "drpFCriteria", ">", "txtFNumber1", "3000", "txtoColor", "#FF0000",
                 "chkSecond", "on", "drpSMeasure", "Units", "drpSCriteria", "Bet", "txtSNumber1", "2000", "txtSNumber2", "2500", "txtpColor", "#00FF00", "btnSubmit.x", "1", "btnSubmit.y", "1")
        Assert.Contains("strClose = 'Close'", web.Body)
        ' The header's SetSession keeps only the query and axes, not the rules
        SetSession(web, "First_Exception", "Units&>_3000&#0000FF")
        web.GetPage(url)
        ' 3,254 exceeds 3000 and so is red; 2,123 lies between 2000 and 2500 and so is green.
        Assert.Contains("bgcolor=#FF0000 class=""tdtext2"" nowrap>&nbsp;&nbsp;&nbsp;3,254", web.Body)
        Assert.Contains("bgcolor=#00FF00 class=""tdtext2"" nowrap>&nbsp;&nbsp;&nbsp;2,123", web.Body)
    End Sub

    <Fact>
    Public Sub GridDrillsDownAndUpOnRowsAndColumns()
        Dim web = NewSession()
        Dim url = Grid("select {[Time].[All Time]} on columns, crossjoin({[Region].[All Regions]},{[Product].[All Products]}) on rows from [Sales] where ([Measures].[Units])")
        web.GetPage(url)
        Assert.Equal(";;All Time|All Regions;All Products;5,377", Cells(web.Body))
        ' The drill link passes the member and its place among the rows' dimensions: Product is
        ' second in the crossjoin, so 2.
        Assert.Contains("javascript:drilldown('[Product].[All Products]',2)", web.Body)

        ' hDims is set on the first post and then carried forward. Drilling down on rows replaces
        ' All Products by Tools and Garden: 4,045 + 1,332 = 5,377.
        PostGrid(web, url, "hDims", "[Time],[Region],[Product],[Measures]", "txtDrillAction", "down", "txtDrillDim", "[Product].[All Products]", "txtDrillNum", "2")
        Assert.Equal(";;All Time|All Regions;Tools;4,045|;Garden;1,332", Cells(web.Body))
        ' The members shown go back to the tree frame's strLevels
        Assert.Contains("strLevels[2] = '[Product].[Tools],[Product].[Garden],';", web.Body)

        ' down2 drills a column member: All Time becomes 2023 and 2024, and Tools splits as 1,649
        ' + 2,396 = 4,045.
        PostGrid(web, url, "txtDrillAction", "down2", "txtDrillDim", "[Time].[All Time]", "txtDrillNum", "1")
        Assert.Equal(";;2023;2024|All Regions;Tools;1,649;2,396|;Garden;567;765", Cells(web.Body))
        Assert.Contains("javascript:drillup2('[Time].[2023]',1)", web.Body)

        ' Drilling up from Tools restores All Products. For 2023 that gives 1,649 + 567 = 2,216,
        ' and for 2024 2,396 + 765 = 3,161.
        PostGrid(web, url, "txtDrillAction", "up", "txtDrillDim", "[Product].[Tools]", "txtDrillNum", "2")
        Assert.Equal(";;2023;2024|All Regions;All Products;2,216;3,161", Cells(web.Body))
        ' up2 on 2023 folds the columns back to All Time, returning the grid to its first state.
        PostGrid(web, url, "txtDrillAction", "up2", "txtDrillDim", "[Time].[2023]", "txtDrillNum", "1")
        Assert.Equal(";;All Time|All Regions;All Products;5,377", Cells(web.Body))
    End Sub

    <Fact>
    Public Sub GridShowsNothingForAQueryWithoutBothAxesAndTheErrorOfABadOne()
        Dim web = NewSession()
        ' A query with only a columns axis leaves the grid label empty.
        web.GetPage(Grid("select {[Measures].[Units]} on columns from [Sales]"))
        Assert.Contains("<span id=""lblGrid""></span>", web.Body)
        web.GetPage(Grid("select {[Measures].[Nothing]} on columns, {[Region].[All Regions]} on rows from [Sales]"))
        ' An unknown measure puts text rather than a table in the label.
        Assert.Matches("<span id=""lblGrid"">[^<]+</span>", web.Body)
    End Sub

    <Fact>
    Public Sub HeaderToolbarOpensTheDialogsAndSetSessionKeepsTheQuery()
        Dim web = NewSession()
        ' The header is opened in a session that frmStartSession has started on the sample cube.
        web.PostForm("frmStartSession.aspx", New Dictionary(Of String, String) From {{"txtSrv", "localhost"}, {"txtDb", "Sales"}, {"txtCube", "Sales"}})
        web.GetPage("frmGridHeader.aspx?" & Cube)
        ' The licence check stays: its message shows, and the header goes on behind it
        Assert.Contains("AppActivation.aspx", web.Body)
        ' Each toolbar dialog is opened through openDialog with its page name.
        For Each d In {"frmExpand", "frmCollapse", "frmDrillDown", "frmDrillUp", "frmEliminate", "frmIsolate", "frmSorting", "frmChart", "frmTreeView", "frmSaveAnalysis"}
            Assert.Contains("openDialog('" & d & ".aspx')", web.Body)
        Next
        Assert.Contains("'&mdx=' + encodeURIComponent(q.replace(/&/g, '___'))", web.Body)
        Assert.Contains("postDialog('frmExport.aspx')", web.Body)

        ' The query and axes that SetSession keeps come back as the way back's frames
        Dim mdx = "select {[Measures].[Units]} on columns, {[Region].[All Regions].children} on rows from [Sales]"
        ' Query and axes are kept through the header's Ajax call, and back=1 makes the next
        ' frmDisplay take the way back.
        SetSession(web, "mdxx", mdx)
        SetSession(web, "strCols", "Measures")
        SetSession(web, "strRows", "Region,Product")
        SetSession(web, "strSlic", "Time")
        SetSession(web, "back", "1")
        web.GetPage("frmDisplay.aspx")
        Dim tree = Regex.Match(web.Body, "src=""(frmSetTree[^""]+)""").Groups(1).Value
        ' frmSetTree's URL is built from strCols, strRows and strSlic, with Active=0.
        Assert.Equal("frmSetTree.aspx?" & Cube & "&cols=Measures&rows=Region,Product&slic=Time&Active=0", tree)
        Dim gridUrl = Regex.Match(web.Body, "src=""(GridView[^""]+)""").Groups(1).Value
        ' The kept query appears unescaped in the grid frame's src, so the comparison uses the raw
        ' MDX.
        Assert.Equal("GridView.aspx?" & Cube & "&mdx=" & mdx, gridUrl)
        web.GetPage(gridUrl)
        Assert.Equal(";Units|East;3,254|West;2,123", Cells(web.Body))

        ' Coming back: frmSetTree posts the axes to frmTree3, which puts them back in its lists
        web.GetPage(tree)
        Assert.Contains("action=""frmTree3.aspx?" & Cube & """", web.Body)
        ' Posts every name/value pair on the frmSetTree page, with the name quoted or not, to
        ' frmTree3, just as that page's form would.
        web.PostForm("frmTree3.aspx?" & Cube, Regex.Matches(web.Body, "name=""?(\w+)""? value=""([^""]*)""").Cast(Of Match).ToDictionary(Function(m) m.Groups(1).Value, Function(m) m.Groups(2).Value))
        Assert.Contains("var sCols = 'Measures';", web.Body)
        Assert.Contains("var sRows = 'Region,Product';", web.Body)
        Assert.Contains("var sSlic = 'Time';", web.Body)

        ' frmDisplay used the way back once; RemoveSession clears one set again
        web.GetPage("frmDisplay.aspx")
        Assert.Contains("src=""frmTree3.aspx?", web.Body)
        ' back is set again only so that RemoveSession has something to clear.
        SetSession(web, "back", "1")
        web.Ajax("DataCompass.frmTree3,DataCompass", "RemoveSession")
        web.GetPage("frmDisplay.aspx")
        Assert.Contains("src=""frmTree3.aspx?", web.Body)
        Assert.DoesNotContain("frmSetTree", web.Body)
    End Sub

    <Fact>
    Public Sub ControlTreeShowsAHundredMembersAtATimeAndTreeDataTheNextBranchOrPage()
        ' A local cube with 150 areas of two towns each
        Dim file = Path.Combine(Path.GetTempPath(), "FramesPlaces.cub")
        ' Cube file lines: cube header, a Place dimension with All Places, Area and Town levels, a
        ' summed Count measure, and the fact layout. 150 areas with two towns each give 300 facts.
        Dim lines As New List(Of String) From {"cube | Places | Test", "dimension | Place | other | All Places | Area | Town", "measure | Count | sum | #,##0", "facts | Place | Count"}
        For i = 0 To 149
            ' {0:000} pads to three digits: i = 7 gives A007 with towns A007x and A007y.
            lines.Add(String.Format("A{0:000}/A{0:000}x | 1", i))
            lines.Add(String.Format("A{0:000}/A{0:000}y | 1", i))
        Next
        IO.File.WriteAllLines(file, lines)
        Dim web = NewSession()
        ' For a local cube srv is the file path, escaped for the query string.
        web.GetPage("frmControlTree.aspx?srv=" & Uri.EscapeDataString(file) & "&db=FramesPlaces&cube=Places&dimension=0")
        Dim tags = Regex.Matches(web.Body, "tag=""(\[Place\][^""]*)""").Cast(Of Match).Select(Function(m) m.Groups(1).Value).ToList
        ' 101 tags: All Places followed by the first hundred areas, A000 to A099.
        Assert.Equal(101, tags.Count)
        Assert.Equal("[Place].[All Places]", tags(0))
        Assert.Equal("[Place].[A099]", tags(100))
        ' The Next link's idx 100 and tag A100 say where the following page begins.
        Assert.Contains("idx='100' tag='[Place].[A100]' class=trigger onClick='changeFrame(event)'>Next</DIV>", web.Body)

        ' From index 100 only A100 to A149 remain, 50 members, so no further Next link appears.
        web.GetPage("treeData.aspx?idx=100&dimension=0")
        tags = Regex.Matches(web.Body, "tag=""(\[Place\][^""]*)""").Cast(Of Match).Select(Function(m) m.Groups(1).Value).ToList
        Assert.Equal(50, tags.Count)
        Assert.Equal("[Place].[A100]", tags(0))
        Assert.DoesNotContain(">Next<", web.Body)

        ' idx "0,7" with that nodeData asks for A007's branch: the node itself and its two towns.
        web.GetPage("treeData.aspx?idx=0,7&nodeData=Place_All_AllPlaces_A007&dimension=0")
        Assert.Contains("id='Place_All_AllPlaces_A007'", web.Body)
        tags = Regex.Matches(web.Body, "tag=""(\[Place\][^""]*)""").Cast(Of Match).Select(Function(m) m.Groups(1).Value).ToList
        Assert.Equal({"[Place].[A007]", "[Place].[A007].[A007x]", "[Place].[A007].[A007y]"}, tags.ToArray)
    End Sub

    <Fact>
    Public Sub FramesOpenACubeFileWhoseNameHoldsASemicolonAndKeepNamesWithQuotes()
        ' A local cube whose file (so catalog) name holds a semicolon, and a member name an apostrophe
        Dim file = Path.Combine(Path.GetTempPath(), "Plan;2025.cub")
        IO.File.WriteAllLines(file, {"cube | Plan | Test", "dimension | Place | other | All Places | Area | Town", "measure | Count | sum | #,##0", "facts | Place | Count", "Kid's Area/Kid's Town | 1", "North/Northtown | 2"})
        ' Both the path and the catalog name containing ";" are escaped as query values.
        Dim q = "srv=" & Uri.EscapeDataString(file) & "&db=" & Uri.EscapeDataString("Plan;2025") & "&cube=Plan"
        Dim web = NewSession()
        Try
            Assert.Contains("strDims[0]='Place';", web.GetPage("frmTree3.aspx?" & q))
            Assert.Contains("strDims[0]='Place';", web.GetPage("frmTree2.aspx?" & q))
            Assert.Contains("As Of ", web.GetPage("frmGridHeader.aspx?" & q))
            Assert.Contains("North &nbsp;&nbsp;&nbsp;2", web.GetPage("frmTreeView.aspx?" & q & "&mdx=" & Uri.EscapeDataString("select {[Measures].[Count]} on columns, {[Place].[All Places].children} on rows from [Plan]")))
            Assert.Contains("tag=""[Place].[North]""", web.GetPage("frmControlTree.aspx?" & q & "&dimension=0"))
            ' treeData answers the branch of the node asked for
            web.GetPage("treeData.aspx?idx=0,0&nodeData=" & Uri.EscapeDataString("Place_All_AllPlaces_Kid'sArea") & "&dimension=0")
            Assert.Contains("id='Place_All_AllPlaces_Kid&#39;sArea'", web.Body)
            Assert.Contains("tag=""[Place].[Kid's Area].[Kid's Town]""", web.Body)
            ' The way back keeps an axis whose dimension name holds a quote
            web.GetPage("frmSetTree.aspx?" & q & "&cols=Measures&rows=" & Uri.EscapeDataString("Place,Size 1/2""") & "&slic=&Active=0")
            ' The action and values are HTML-decoded before posting, so frmTree3 receives the
            ' quote exactly as typed.
            web.PostForm(Net.WebUtility.HtmlDecode(Regex.Match(web.Body, "action=""([^""]+)""").Groups(1).Value), Regex.Matches(web.Body, "name=""?(\w+)""? value=""([^""]*)""").Cast(Of Match).ToDictionary(Function(m) m.Groups(1).Value, Function(m) Net.WebUtility.HtmlDecode(m.Groups(2).Value)))
            ' frmTree3 writes the double quote backslash-escaped inside its single-quoted script
            ' string.
            Assert.Contains("var sRows = 'Place,Size 1/2\""';", web.Body)
            Assert.Contains("strDims[0]='Place';", web.Body)
        Finally
            ' Runs even when an assertion fails, so the temporary cube file is always removed.
            IO.File.Delete(file)
        End Try
    End Sub

    <Fact>
    Public Sub TreeViewShowsTheRowsAsATreeOrItsMessage()
        Dim web = NewSession()
        Dim mdx = "select {[Measures].[Units]} on columns, crossjoin({[Region].[All Regions].children},{[Product].[All Products].children}) on rows from [Sales]"
        web.GetPage("frmTreeView.aspx?" & Cube & "&mdx=" & Uri.EscapeDataString(mdx))
        ' Tags, &nbsp; and whitespace become spaces and are then collapsed, leaving the captions
        ' and values in tree order.
        Dim tree = Regex.Replace(Regex.Match(web.Body, "<span id=""lblTree"">(.*?)</span>", RegexOptions.Singleline).Groups(1).Value, "<[^>]+>|&nbsp;|\s+", " ")
        ' Children nest under each region and add up to it: 2471 + 783 = 3254 for East and 1574 +
        ' 549 = 2123 for West.
        Assert.Equal("East 3254 Tools 2471 Garden 783 West 2123 Tools 1574 Garden 549", Regex.Replace(tree, " +", " ").Trim)
        ' The first branch's Div is rendered open.
        Assert.Contains("<Div id= 'Div00' style='display:block;'>", web.Body)

        mdx = "select {[Measures].[Units]} on columns, crossjoin({[Time].[All Time].children},{[Region].[East]}) on rows from [Sales]"
        web.GetPage("frmTreeView.aspx?" & Cube & "&mdx=" & Uri.EscapeDataString(mdx))
        ' With years crossed with one region, the page shows its message instead of a tree.
        Assert.Contains("<span id=""lblTree"">Tree View is not possible</span>", web.Body)
    End Sub
End Class
