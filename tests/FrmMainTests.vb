Imports Xunit
Imports System.Text
Imports System.Web.Script.Serialization

''' <summary>
''' frmMain (flow A) through the running host: the page opened from frmSetSession, its Ajax methods
''' called the way the page's script calls them (JSON to ajax/*.ashx with the session's cookie), its
''' Anthem methods posted back to the page, on the sample cube localhost/Sales/Sales.
''' </summary>
Public Class FrmMainTests
    ''' <summary>
    ''' Cube dimensions in order, passed wherever the page's script sends hDims.
    ''' </summary>
    Const HDims As String = "[Time],[Region],[Product],[Measures]"
    ''' <summary>
    ''' Two measures by the year members, the query most tests read back.
    ''' </summary>
    Const Years As String = "select {[measures].[revenue],[measures].[units]} on columns,{[time].[all time].children} on rows from [sales]"
    ''' <summary>
    ''' The default JSON length limit is lifted so large grid answers deserialize.
    ''' </summary>
    Private ReadOnly Json As New JavaScriptSerializer() With {.MaxJsonLength = Integer.MaxValue}
    ''' <summary>
    ''' xUnit builds a new instance for each test, so each test gets its own client and session.
    ''' </summary>
    Private ReadOnly Web As New WebClient()
    ''' <summary>
    ''' Set by Open; Anthem posts to it, so Open must run before any Anthem call.
    ''' </summary>
    Private PageUrl As String

    ' Default.aspx gives the session; frmSetSession sends on to frmMain.aspx?id=...
    Private Function Open(Optional ByVal cube As String = "srv=localhost&db=Sales&cube=Sales") As String
        Web.GetPage("Default.aspx")
        ' The time value is what the page shows as "As Of 2024-12-31"; the 302 points to frmMain
        ' with its id.
        Web.GetPage("frmSetSession.aspx?" & cube & "&time=2024-12-31")
        Assert.Equal(302, Web.Status)
        PageUrl = Web.Location
        Return Web.GetPage(PageUrl)
    End Function

    ' frmMain.Method(args..., callback) of the page's script.
    Private Function Ajax(ByVal m As String, ParamArray args() As Object) As Object
        Dim answer = Web.Ajax("DataCompass.frmMain,DataCompass", m, args)
        ' A server error is rethrown with its serialized details, so a failing test shows the
        ' server's message.
        If answer.ContainsKey("error") Then Throw New Exception(Json.Serialize(answer("error")))
        Return answer("value")
    End Function

    Private Function Strs(ByVal m As String, ParamArray args() As Object) As String()
        ' Array answers come back as lists of objects and are turned into strings one by one.
        Return CType(Ajax(m, args), IEnumerable).Cast(Of Object).Select(Function(o) CStr(o)).ToArray()
    End Function

    ' Anthem_InvokePageMethod(name, args, callback): a post back to the page; the updated panels' HTML.
    Private Function Anthem(ByVal m As String, ParamArray args() As String) As IDictionary(Of String, Object)
        ' Anthem's post-back form: the method name plus Anthem_Arg0, Anthem_Arg1, … in argument
        ' order.
        Dim fields As New Dictionary(Of String, String) From {{"Anthem_PageMethod", m}}
        For i = 0 To args.Length - 1
            fields("Anthem_Arg" & i) = args(i)
        Next
        Dim answer = CType(Json.DeserializeObject(Web.PostForm(PageUrl, fields)), IDictionary(Of String, Object))
        Assert.False(answer.ContainsKey("error"), Json.Serialize(answer))
        ' "controls" maps each updated panel's id to its new HTML.
        Return CType(answer("controls"), IDictionary(Of String, Object))
    End Function

    Private Function Grid(ByVal q As String, Optional ByVal total As String = "0") As String
        ' Element 0 of the answer is the grid's HTML; element 1 is the strLevels script.
        Return Strs("LoadGrid", "localhost", "Sales", "Sales", q, HDims, total)(0)
    End Function

    Private Shared Function Rows(ByVal html As String) As Integer
        ' Counts the header row as well, so callers subtract one to get data rows.
        Return RegularExpressions.Regex.Matches(html, "<TR>", RegularExpressions.RegexOptions.IgnoreCase).Count
    End Function

    <Fact>
    Public Sub OpenShowsTheCubeBehindTheLicenceBannerAndNeedsASession()
        Dim page = Open()
        Assert.Contains("licence", page)
        Assert.Contains("var dataList = new Array('0=Time','1=Region','2=Product','3=Measures');", page)
        Assert.Contains("var strMeasures = '3=Measures';", page)
        Assert.Contains("strLevels[1]='[Region].[All Regions],';", page)
        Assert.Contains("As Of 2024-12-31", page)
        Assert.Contains("id=""TableSrc""", page)
        Dim stranger As New WebClient()
        ' A client without the session is sent back to Default.aspx rather than shown the page.
        stranger.GetPage(PageUrl)
        Assert.Equal(302, stranger.Status)
        Assert.EndsWith("Default.aspx", stranger.Location)
    End Sub

    <Fact>
    Public Sub ALocalCubeInAFolderNamedWithAnApostropheAndASemicolonOpensAndReopensFromASavedAnalysis()
        Dim name = "t" & Guid.NewGuid().ToString("N").Substring(0, 8)
        ' The folder name holds an apostrophe and a semicolon, both of which must survive script
        ' strings and connection settings.
        Dim dir = IO.Path.Combine(OpenCubeTests.WebRoot(), "users", name & " O'Brien; Q1")
        Dim cub = IO.Path.Combine(dir, "Demo.cub")
        IO.Directory.CreateDirectory(dir)
        IO.File.Copy(IO.Path.Combine(OpenCubeTests.WebRoot(), "users", "LocalCubes", "Demo.cub"), cub)
        Try
            Dim page = Open("srv=" & Uri.EscapeDataString(cub) & "&db=Demo&cube=Demo")
            Assert.Contains("var strSvr='" & cub.Replace("'", "\u0027") & "';", page)
            Assert.Contains("var dataList = new Array('0=Time','1=Product','2=Measures');", page)
            Assert.Contains("2023", Strs("LoadGrid", cub, "Demo", "Demo", Years.Replace("[sales]", "[demo]"), "[Time],[Product],[Measures]", "0")(0))
            ' Saved and opened again, the analysis gives its script the same names.
            Assert.True(CBool(Ajax("saveAnalysisOK", cub, "Demo", "Demo", "q", "2", "0", "", "[Product].[O'Brien],", "0", name, "", False, "", "", "")))
            Dim js = CStr(Ajax("Open_File", "users\" & name & ".max"))
            Assert.Contains("strSvr='" & cub.Replace("'", "\u0027") & "';", js)
            Assert.Contains(" curTDimension = '[Product].[O\u0027Brien],';", js)
            ' showOpenAnalysis pairs each file's path with its id; the id is needed to delete it.
            Dim id = RegularExpressions.Regex.Match(CStr(Ajax("showOpenAnalysis")), name & "\.max','(\d+)'").Groups(1).Value
            Assert.True(CBool(Ajax("Delete_File", "users\" & name & ".max", CInt(id))))
        Finally
            IO.Directory.Delete(dir, True)
            ' The saved .max file sits beside the folder, not inside it, so it is deleted
            ' separately.
            IO.File.Delete(IO.Path.Combine(OpenCubeTests.WebRoot(), "users", name & ".max"))
        End Try
    End Sub

    <Fact>
    Public Sub PreferencesAreSavedLoadedAndSetWhenThePageOpens()
        Open()
        ' The arguments are empty rows, empty columns and decimals, answered as the script that
        ' applies them.
        Assert.Equal("setPreferences(true,false,3);", Ajax("PreferenceOK", True, False, "3"))
        Dim js = CStr(Ajax("LoadPreference"))
        Assert.Contains("document.getElementById('chkEmptyRow').checked = true;", js)
        Assert.Contains("document.getElementById('txtDecimal').value = 3;", js)
        ' The saved preferences' script runs after the fields that it sets.
        Dim page = Open()
        Assert.True(page.IndexOf("setPreferences(true, false, 3);") > page.IndexOf("id=""txtDecimal"""))
        ' Decimals that are not a whole number are stored, and answered, as 2.
        Assert.Equal("setPreferences(false,false,2);", Ajax("PreferenceOK", False, False, "x"))
    End Sub

    <Fact>
    Public Sub MembersOfTheChosenHierarchyAndTheirChildren()
        Open()
        ' "Rows" lists the dimension's hierarchies; the first one's unique name is used for the
        ' calls that follow.
        Dim hier = CType(Ajax("loadHierarchies", "localhost", "Sales", "Sales", "Time"), IDictionary(Of String, Object))
        Dim h = CStr(CType(CType(hier("Rows"), IList)(0), IDictionary(Of String, Object))("HIERARCHY_UNIQUE_NAME"))
        ' The answer is a single script line ending in vbCr, naming the hierarchy's All member.
        Assert.Equal("  strLevels[0]='" & h & ".[All Time],';" & vbCr, Ajax("RefreshDIM", "localhost", "Sales", "Sales", "Time", h, "0"))
        Dim top = CStr(Ajax("LoadTopLevel", "localhost", "Sales", "Sales", "Time", h))
        Assert.Contains("fetchMembers(this,0,'[Time].[(All)]','[Time].[All Time]','Time','All Time')", top)
        Dim kids = CStr(Ajax("ShowLevelMembers", 0, "[Time].[(All)]", "[Time].[All Time]", "localhost", "Sales", "Sales", "Time", "All Time"))
        Assert.StartsWith("showResult(""All_Time_0"",""", kids)
        Assert.Contains("tag='[Time].[2023]' onClick='cbChecked(event)'", kids)
        ' Each member's script ends with a backtick, which separates the entries.
        Assert.Contains("fetchMembers(this,1,'[Time].[Year]','[Time].[2024]','Time','2024');`", kids)
    End Sub

    <Fact>
    Public Sub GridShowsCellsTotalsAndDropsEmptyRows()
        Open()
        ' Total 3 gives both row and column totals; element 1 lists the years shown.
        Dim res = Strs("LoadGrid", "localhost", "Sales", "Sales", Years, HDims, "3")
        Assert.Contains("drill('[Time].[2023]',1,'down')", res(0))
        Assert.Contains("2,216", res(0))
        Assert.Contains("46,278.00", res(0))     ' row total of 2023: revenue and units
        Assert.Contains("120,903.00", res(0))    ' grand total
        Assert.Contains("strLevels[0] = '[Time].[2023],[Time].[2024],';", res(1))
        ' Total 1 keeps only the column of row totals, so the grand total is gone.
        Assert.DoesNotContain("120,903.00", Grid(Years, "1"))
        Const Jan = "select {[measures].[units]} on columns,{[region].[west].children} on rows from [sales] where ([time].[2023].[q1].[jan])"
        Assert.Contains("Bayview", Grid(Jan))
        ' Bayview has no January 2023 units, so non empty drops its row.
        Assert.DoesNotContain("Bayview", Grid(Jan.Replace("{[region].[west].children}", "non empty ({[region].[west].children})")))
    End Sub

    <Fact>
    Public Sub GridLinksDrillRowsAndColumnsDownAndUp()
        Open()
        ' Arguments are query, action, member, place, hDims and total. The answer holds the grid,
        ' a script ending in LoadTreeState, and the new query.
        Dim down = Strs("LoadGridPre", "localhost", "Sales", "Sales", Years, "down", "[Time].[2023]", "1", HDims, "0")
        Assert.Contains("{[time].[2023].children}", down(2))
        Assert.Contains("drill('[Time].[2023].[Q4]',1,'up')", down(0))
        Assert.EndsWith("LoadTreeState(1);", down(1))
        ' Drilling up starts from the drilled query, so element 2 of one answer feeds the next
        ' call.
        Dim up = Strs("LoadGridPre", "localhost", "Sales", "Sales", down(2), "up", "[Time].[2023].[Q4]", "1", HDims, "0")
        Assert.Contains("drill('[Time].[2023]',1,'down')", up(0))
        Const ByCol = "select {[region].[all regions]} on columns,{[product].[all products]} on rows from [sales]"
        Dim col = Strs("LoadGridPre", "localhost", "Sales", "Sales", ByCol, "down2", "[Region].[All Regions]", "1", HDims, "0")
        Assert.StartsWith("select {[region].[all regions].children} on columns", col(2))
        ' A column drill ends in LoadTreeState(0), while a row drill ends in LoadTreeState(1).
        Assert.EndsWith("LoadTreeState(0);", col(1))
        Assert.Contains("drill('[Region].[East]',1,'up2')", col(0))
    End Sub

    <Fact>
    Public Sub TreeViewNestsRowsOrSaysItIsNotPossible()
        Open()
        Dim tree = CStr(Ajax("LoadTreeView", "localhost", "Sales", "Sales", "select {[measures].[units]} on columns,crossjoin({[region].[all regions].children},{[time].[all time].children}) on rows from [sales]"))
        Assert.Contains("ob_wk('00', '')", tree)
        Assert.Contains("East &nbsp;&nbsp;&nbsp; 3254", tree)
        ' Rows given as explicit tuples rather than a crossjoin give the message instead of a
        ' tree.
        Assert.Equal("Tree View is not possible", Ajax("LoadTreeView", "localhost", "Sales", "Sales", "select {[measures].[units]} on columns,{([region].[east],[time].[2023]),([region].[west],[time].[2023])} on rows from [sales]"))
    End Sub

    <Fact>
    Public Sub ChartsFillTheirPanelsThroughPageCallBacks()
        Open()
        Dim panels = Anthem("LoadChart", "localhost", "Sales", "Sales", Years)
        Assert.Equal({"pnlChart"}, panels.Keys.ToArray())
        ' The chart arrives inline as a base64 PNG inside the only panel returned.
        Assert.Matches("^<div id=""pnlChart"">\s*<img src=""data:image/png;base64,", CStr(panels("pnlChart")))
        Assert.Contains("pnlPrintChart", Anthem("LoadChartPrint", "localhost", "Sales", "Sales", Years).Keys)
        Dim img As New WebClient()
        ' The print chart also writes chart0.jpg under users/Shared, which a client without a
        ' session can fetch.
        img.GetPage("users/Shared/ChartPreviewExport/chart0.jpg")
        Assert.Equal(200, img.Status)
        Assert.Equal("image/jpeg", img.ContentType)
    End Sub

    <Fact>
    Public Sub ExpandAddsTheChosenChildrenAndCollapseListsThem()
        Open()
        Const Q = "select {[measures].[units]} on columns,{[time].[2023],[time].[2024]} on rows from [sales]"
        Dim e = Strs("showExpand", "localhost", "Sales", Q)
        ' The elements are captions, unique names and two comma lists with one entry per member.
        Assert.Equal({"2023,2024", "[Time].[2023],[Time].[2024]", "0,0", "1,1"}, e)
        ' Selection "1","0" expands only 2023, so its children are inserted right after it.
        Dim q2 = CStr(Ajax("ExpandOK", New String() {"1", "0"}, e(0), e(1), e(2), e(3), Q, 1))
        Assert.Contains("{[Time].[2023],[Time].[2023].children,[Time].[2024]}", q2)
        Assert.Contains(">Q3<", Grid(q2))
        ' Collapse lists the children sets the query now holds, in lower case.
        Assert.Equal("[time].[2023].children", Ajax("showCollapse", "localhost", "Sales", q2))
    End Sub

    <Fact>
    Public Sub EliminateAndIsolateKeepTheRowsLeftOver()
        Open()
        Const Q = "select {[measures].[units]} on columns,crossjoin({[region].[all regions].children},{[time].[all time].children}) on rows from [sales]"
        Dim r = Strs("showEliminate", "localhost", "Sales", Q)
        ' Both row dimensions' members are listed, captions first, then unique names.
        Assert.Equal({"East,West,2023,2024", "[Region].[East],[Region].[West],[Time].[2023],[Time].[2024]"}, r)
        ' The region set of the rows is replaced by the isolated one, and the rest of the query is
        ' kept.
        Dim q2 = CStr(Ajax("IsolateonOK", "select {[region].[west]} from [sales]", Q))
        Assert.Equal("select {[measures].[units]} on columns,crossjoin({[region].[west]},{[time].[all time].children}) on rows from [sales]", q2)
        Dim g = Grid(q2)
        Assert.DoesNotContain("East", g)
        Assert.Contains("West", g)
    End Sub

    <Fact>
    Public Sub SortByAColumnAndCalculateANewColumn()
        Open()
        Assert.Equal({"Revenue,Units", "[Measures].[Revenue],[Measures].[Units]"}, Strs("showSort", "localhost", "Sales", Years))
        Dim g = Grid(Years.Replace("{[time].[all time].children} on rows", "order({[time].[all time].children},[measures].[revenue],desc) on rows"))
        ' Descending order by revenue puts 2024 ahead of 2023.
        Assert.True(g.IndexOf(">2024<") < g.IndexOf(">2023<"))
        Assert.Equal(Strs("showSort", "localhost", "Sales", Years), Strs("showCalculate", "localhost", "Sales", Years))
        Dim calc = "with member [measures].[margin] as '[measures].[revenue]-[measures].[cost]' " & Years.Replace("[measures].[units]}", "[measures].[cost],[measures].[margin]}")
        Assert.Matches(">margin<.*>(&nbsp;)*17,472&", Grid(calc))    ' 2023: 44,062.00 - 26,590.00
    End Sub

    <Fact>
    Public Sub FilterOfEachKindKeepsOrExcludesRows()
        Open()
        Const Q = "select {[measures].[units]} on columns,{[region].[all regions].children} on rows from [sales]"
        ' Data rows kept for filter kinds 1 to 9 when keeping. Excluding keeps the other 2 minus
        ' that count, so kind 7 leaves 2 rows when keeping and 0 when excluding.
        Dim kept = {1, 1, 1, 1, 1, 1, 2, 0, 2}
        For kind = 1 To 9
            For Each keep In {True, False}
                Dim f = CStr(Ajax("FilterOK", Q, CStr(kind), "Select a Row", "[Measures].[Units]", "[Measures].[Units]", "", "", keep, True, "1", "0", "100000", "", "", ""))
                ' Excluding wraps the row set in Except(…); keeping uses it bare.
                Assert.Contains(If(keep, "", "Except(") & "{[region].[all regions].children}", f)
                Dim g = Grid(f)
                Assert.True(Rows(g) - 1 = If(keep, kept(kind - 1), 2 - kept(kind - 1)), kind & " " & keep & ": " & g)
            Next
        Next
        ' Kind 7 with a count of 1 wraps Filter in TopCount, and the non empty around the set is
        ' kept.
        Dim two = CStr(Ajax("FilterOK", "select {[measures].[units]} on columns,non empty ({[region].[all regions].children}) on rows from [sales]", "7", "1", "[Measures].[Units]", "", "[Measures].[Units]", "", True, True, "100", "", "", "1", "", ""))
        Assert.Contains("non empty (TopCount(Filter({[region].[all regions].children},[Measures].[Units] > 100),1,[Measures].[Units]))", two)
        Assert.Contains("East", Grid(two))
    End Sub

    <Fact>
    Public Sub ExceptionRulesColourTheCells()
        Open()
        Const Q = "select {[measures].[units]} on columns,{[time].[all time].children} on rows from [sales]"
        ' Rule one colours values > 3000 red and rule two colours values between 100 and 2300
        ' green; the third rule is off.
        Ajax("ExceptionHilightOK", True, True, False, "Measure", "Measure", "Measure", ">", "Bet", "=", "3000", "100", "", "", "2300", "", "#ff0000", "#00ff00", "#0000ff")
        Dim g = Grid(Q)
        ' 2023's 2,216 is in the green range, and 2024's 3,161 is over 3000, so it is red.
        Assert.Matches("bgcolor=#00ff00 [^>]*>(&nbsp;)*2,216", g)
        Assert.Matches("bgcolor=#ff0000 [^>]*>(&nbsp;)*3,161", g)
        ' All three rules turned off clear the colours.
        Ajax("ExceptionHilightOK", False, False, False, "", "", "", "", "", "", "", "", "", "", "", "", "", "", "")
        Assert.DoesNotContain("#ff0000", Grid(Q))
    End Sub

    <Fact>
    Public Sub AnalysisIsSavedOpenedAndDeleted()
        Open()
        Dim name = "t" & Guid.NewGuid().ToString("N").Substring(0, 8)
        Dim args = New Object() {"localhost", "Sales", "Sales", Years, "3", "0", "", "[Time].[2023],|[Region].[All Regions],", "0", name & " O'Brien", "test", False, "", ",[measures].[m]", "with member [measures].[m] as '1'"}
        Assert.True(CBool(Ajax("saveAnalysisOK", args)))
        ' Saving the same name a second time is refused.
        Assert.False(CBool(Ajax("saveAnalysisOK", args)))
        args(9) = "Q1/Q2 " & name    ' no plain file name: refused
        Assert.False(CBool(Ajax("saveAnalysisOK", args)))
        ' The list's links hold the path as a script string.
        Dim list = CStr(Ajax("showOpenAnalysis"))
        ' The path is a script string, so the pattern allows backslash escapes around the name.
        Dim m = RegularExpressions.Regex.Match(list, "delFile\('((?:[^'\\]|\\.)*" & name & "(?:[^'\\]|\\.)*)','(\d+)'\)")
        Assert.True(m.Success, list)
        ' JSON unescaping turns the script string back into the plain path that Open_File expects.
        Dim path = Json.Deserialize(Of String)("""" & m.Groups(1).Value & """")
        Dim js = CStr(Ajax("Open_File", path))
        Assert.Contains(" strMdx = """ & Years & """;", js)
        Assert.Contains(" jsWithCls = ""with member [measures].[m] as '1'"";", js)
        Assert.Contains("document.getElementById(""txtCols"").value = '3';", js)
        Assert.Contains(" curTDimension = '[Time].[2023],|[Region].[All Regions],';", js)
        ' A page whose session has ended deletes nothing.
        Assert.False(CBool(New WebClient().Ajax("DataCompass.frmMain,DataCompass", "Delete_File", path, CInt(m.Groups(2).Value))("value")))
        Assert.True(CBool(Ajax("Delete_File", path, CInt(m.Groups(2).Value))))
        Assert.DoesNotContain(name, CStr(Ajax("showOpenAnalysis")))
    End Sub

    <Fact>
    Public Sub LocalCubeIsWrittenAndDownloaded()
        Open()
        Dim measures = CStr(Ajax("openCreateCube", "localhost", "Sales", "Sales"))
        Assert.Equal("<table cellspacing=0 cellpadding=0><TR><TD>Revenue</TD></TR><TR><TD>Units</TD></TR><TR><TD>Cost</TD></TR></table>", measures)
        ' The path comes back with doubled backslashes, as in a script string; they are reduced to
        ' single ones before the form post.
        Dim path = CStr(Ajax("CreateCubeOK", "localhost", "Sales", "Sales"))
        Assert.EndsWith("Sales.cub", path)
        ' hdnFlag 3 asks FileDownload to send the file at hdnPath as an attachment.
        Web.PostForm("FileDownload.aspx", New Dictionary(Of String, String) From {{"hdnPath", path.Replace("\\", "\")}, {"hdnFlag", "3"}})
        Assert.Equal(200, Web.Status)
        Assert.Contains("attachment; filename=Sales.cub", Web.Headers("Content-Disposition"))
        Assert.Contains("cube | Sales", Web.Body)
        IO.File.Delete(path.Replace("\\", "/").Replace("\", "/"))
    End Sub

    <Fact>
    Public Sub PrintViewIsAPlainTableWithTotals()
        Open()
        ' Print total 2 adds a Total row, and the table carries no drill links.
        Dim html = CStr(Ajax("Display_Data", "localhost", "Sales", Years, "2"))
        Assert.StartsWith("<Table border=""1""", html)
        Assert.DoesNotContain("drill(", html)
        Assert.Contains(">&nbsp;&nbsp;&nbsp;Total&nbsp;&nbsp;&nbsp;</td>", html)
    End Sub

    <Fact>
    Public Sub FilesOutsideTheUsersFolderAreNeitherOpenedNorDeleted()
        Open()
        ' A path outside the users folder gets the message rather than the file.
        Assert.Equal("Invalid file path.", Ajax("Open_File", "web.config"))
        ' ".." out of users is refused, so the call answers false.
        Assert.False(CBool(Ajax("Delete_File", "users\..\web.config", 0)))
    End Sub

    <Fact>
    Public Sub AQueryTheCubeRefusesComesBackInTheGrid()
        Open()
        ' The cube's refusal, naming the bad measure, takes the grid's place, and no strLevels
        ' script is returned.
        Dim res = Strs("LoadGrid", "localhost", "Sales", "Sales", "select {[measures].[nope]} on columns,{[time].[all time]} on rows from [sales]", HDims, "0")
        Assert.Contains("nope", res(0).ToLower())
        Assert.Equal("", res(1))
    End Sub
End Class
