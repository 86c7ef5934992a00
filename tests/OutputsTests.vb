Imports System.Net
Imports System.Text
Imports System.Text.RegularExpressions
Imports Xunit

''' <summary>The frames flow's outputs: frmChart, frmExport, frmPrint2, frmSaveAnalysis, frmOpenAnalysis,
''' frmCreateCube/2 and frmLoadCUBFile, on the sample cube (localhost, Sales).</summary>
Public Class OutputsTests
    ''' <summary>
    ''' Query string naming the sample server, database and cube; it is appended to page URLs, and
    ''' Target is expected to decode a redirect back to exactly this text.
    ''' </summary>
    Const Cube As String = "srv=localhost&db=Sales&cube=Sales"
    ''' <summary>
    ''' One measure on columns and the children of All Regions on rows; the grid tests read the
    ''' East, West and Total rows from its result, and the chart test widens the column set to two
    ''' measures.
    ''' </summary>
    Const ByRegion As String = "select {[Measures].[Revenue]} on columns, {[Region].[All Regions].children} on rows from [Sales]"

    ' A user's session with the sample cube as its current one (as frmOpenAnalysis opens it).
    Private Shared Function Session() As WebClient
        ' The first GET lets the host set its cookies in the client's container before the session
        ' form is posted with them.
        Dim web As New WebClient()
        web.GetPage("Default.aspx")
        web.PostForm("frmStartSession.aspx", New Dictionary(Of String, String) From {{"txtSrv", "localhost"}, {"txtDb", "Sales"}, {"txtCube", "Sales"}})
        Return web
    End Function

    ' Posts the last page back (its view state) with the given fields, as a click on it does.
    Private Shared Function PostBack(ByVal web As WebClient, ByVal path As String, ByVal ParamArray fields() As String) As String
        ' Only __VIEWSTATE is carried over from the last body; any other hidden input of that page
        ' is not posted unless passed in fields. Fields come as name, value pairs, so an odd count
        ' makes fields(i + 1) throw, and a repeated name keeps its last value.
        Dim f As New Dictionary(Of String, String) From {{"__VIEWSTATE", web.InputValue("__VIEWSTATE")}}
        For i = 0 To fields.Length - 1 Step 2
            f(fields(i)) = fields(i + 1)
        Next
        Return web.PostForm(path, f)
    End Function

    Private Shared Function Grid(ByVal body As String) As String
        ' The lazy match with Singleline stops at the first </span> after lblGrid, across line
        ' breaks; a page with no lblGrid gives an empty string.
        Return Regex.Match(body, "<span id=""lblGrid"">(.*?)</span>", RegexOptions.Singleline).Groups(1).Value
    End Function

    Private Shared Function Cell(ByVal grid As String, ByVal row As String) As Double
        ' Finds the row's label cell, allowing &nbsp; padding, then lazily the first later nowrap
        ' cell that starts with a number, optionally after $. Without Singleline, the label and
        ' its value must be on one line. Commas are dropped and the invariant culture is used, so
        ' "$1,234.50" gives 1234.5. No match gives Double.Parse("") and a FormatException.
        Return Double.Parse(Regex.Match(grid, ">(?:&nbsp;)*" & row & "(?:&nbsp;)*</t[dh]>.*?nowrap>(?:&nbsp;)*\$?([\d,.]+)", RegexOptions.IgnoreCase).Groups(1).Value.Replace(",", ""), Globalization.CultureInfo.InvariantCulture)
    End Function

    ' What frmDisplay.aspx?id= names: the base64 of srv=..&db=..&cube=..
    Private Shared Function Target(ByVal location As String) As String
        ' Takes the text after "?id=" (the + 4 skips those four characters), URL-unescapes it,
        ' base64-decodes it and reads it as ASCII.
        Return Encoding.ASCII.GetString(Convert.FromBase64String(Uri.UnescapeDataString(location.Substring(location.IndexOf("?id=") + 4))))
    End Function

    Private Shared Function IsJpegAfterNotice(ByVal bytes As Byte()) As Boolean
        ' The first 0xFF byte is taken as the start of the image, so any text the host writes
        ' before it is skipped.
        Dim i = Array.IndexOf(bytes, CByte(&HFF))
        ' Checks the JPEG start marker FF D8 at that byte and the end marker FF D9 as the last two
        ' bytes. If the first 0xFF is the final byte, bytes(i + 1) throws.
        Return i >= 0 AndAlso bytes(i + 1) = &HD8 AndAlso bytes(bytes.Length - 2) = &HFF AndAlso bytes(bytes.Length - 1) = &HD9
    End Function

    <Fact>
    Public Sub ChartDrawsTheQueryCellsShowsItsFilterAndKeepsItsImageForExportAndPrint()
        Dim web = Session()
        ' Units is added to the column set so the chart has two measures over the two regions; the
        ' MDX is URL-escaped because it holds spaces, braces and brackets.
        web.GetPage("frmChart.aspx?" & Cube & "&mdx=" & Uri.EscapeDataString(ByRegion.Replace("{[Measures].[Revenue]}", "{[Measures].[Revenue],[Measures].[Units]}")))
        Assert.Contains("<img src=""data:image/png;base64,", web.Body)
        Assert.Contains("width:680px", web.Body) ' 600 + 2 measures x 2 regions x 20
        Assert.DoesNotContain("Filter criteria:", web.Body)

        ' The filter dialog keeps its criteria in the session; the chart of the filtered query shows them.
        Dim topOne = CStr(web.Ajax("DataCompass.frmMain,DataCompass", "FilterOK", ByRegion, "1", "Select a Row", "[Measures].[Revenue]", "", "", "", True, False, "1", "", "", "", "", "")("value"))
        web.GetPage("frmChart.aspx?" & Cube & "&mdx=" & Uri.EscapeDataString(topOne))
        Assert.Contains("Filter criteria:", web.Body)
        Assert.Contains("Filtered on [Measures].[Revenue]", web.Body)
        Assert.Contains("width:620px", web.Body) ' one cell left

        ' The chart page is expected to leave its image under the shared preview folder as
        ' chart0.jpg, and the export and print pages below reuse it.
        web.GetPage("users/Shared/ChartPreviewExport/chart0.jpg")
        Assert.Equal(200, web.Status)
        Assert.True(IsJpegAfterNotice(web.Bytes))

        ' "Pics" as the query makes the export page show the chart image instead of a grid.
        web.PostForm("frmExport.aspx", New Dictionary(Of String, String) From {{"txtQuery", "Pics"}})
        Assert.Contains("<img src=""users/Shared/ChartPreviewExport/chart0.jpg"">", Grid(web.Body))
        ' An image button's click arrives as its .x and .y coordinates, posted with the export
        ' page's view state.
        PostBack(web, "frmExport.aspx", "btnSave.x", "1", "btnSave.y", "1")
        ' This header has no space after the semicolon, unlike the grid downloads checked below.
        Assert.Matches("attachment;filename=.*\.jpg", web.Headers("Content-Disposition"))
        Assert.True(IsJpegAfterNotice(web.Bytes))

        web.PostForm("frmPrint2.aspx", New Dictionary(Of String, String) From {{"txtQuery", "Pics"}})
        Assert.Contains("<img src=""users/Shared/ChartPreviewExport/chart0.jpg"">", Grid(web.Body))
    End Sub

    <Fact>
    Public Sub GridOfThePostedQueryDownloadsAsExcelOrPowerPointAndPrints()
        Dim web = Session()
        ' The Total row must equal East plus West, so the sample cube's regions under All Regions
        ' are expected to be exactly these two.
        web.PostForm("frmExport.aspx", New Dictionary(Of String, String) From {{"txtQuery", ByRegion}, {"txtTotal", "2"}})
        Dim table = Grid(web.Body)
        Assert.True(Cell(table, "East") > 0 AndAlso Cell(table, "West") > 0)
        Assert.Equal(Cell(table, "East") + Cell(table, "West"), Cell(table, "Total"))
        ' The view state is read once, because after the first download the body is the file,
        ' which has no __VIEWSTATE input.
        Dim vs = web.InputValue("__VIEWSTATE")
        For Each kind In {"rdbExcel.xls", "rdbPower.ppt"}
            ' Both radio names are eight characters long, so Substring(0, 8) gives "rdbExcel" or
            ' "rdbPower" and Substring(8) the extension ".xls" or ".ppt".
            web.PostForm("frmExport.aspx", New Dictionary(Of String, String) From {{"__VIEWSTATE", vs}, {"grpType", kind.Substring(0, 8)}, {"btnOk.x", "1"}, {"btnOk.y", "1"}})
            ' The "\" before the extension escapes its dot in the pattern, for example "\.xls$".
            Assert.Matches("attachment; filename=\S+\" & kind.Substring(8) & "$", web.Headers("content-disposition"))
            ' The download is expected to end with the same grid markup the page showed; both
            ' sides are HTML-decoded and trailing whitespace is trimmed before they are compared.
            Assert.EndsWith(WebUtility.HtmlDecode(table), WebUtility.HtmlDecode(web.Body.TrimEnd()))
        Next

        web.PostForm("frmPrint2.aspx", New Dictionary(Of String, String) From {{"txtQuery", ByRegion}, {"txtTotal", "1"}})
        table = Grid(web.Body)
        Assert.Contains("<TH nowrap class=""tblhead"">Total</TH>", table)
        Assert.Contains("window.print()", web.Body)
        ' Cancel answers with a redirect, which the client does not follow, so the 302 status and
        ' its Location can be checked.
        PostBack(web, "frmPrint2.aspx", "btnCancel.x", "1", "btnCancel.y", "1")
        Assert.Equal(302, web.Status)
        Assert.EndsWith("/frmDisplay.aspx", web.Location)
    End Sub

    ' What the grid header keeps in the session (its Ajax SetSession), name and value pairs.
    Private Shared Sub Keep(ByVal web As WebClient, ByVal ParamArray kv() As String)
        ' Arguments come as name, value pairs; an odd count makes kv(i + 1) throw.
        For i = 0 To kv.Length - 1 Step 2
            web.Ajax("DataCompass.frmGridHeader,DataCompass", "SetSession", kv(i), kv(i + 1))
        Next
    End Sub

    ' frmSaveAnalysis?srv&db&cube: saves the session's query and axes (kept there by the grid header).
    Private Shared Function Save(ByVal web As WebClient, ByVal name As String, ByVal isShared As Boolean) As String
        ' The GET gives PostBack the save page's view state.
        web.GetPage("frmSaveAnalysis.aspx?" & Cube)
        Dim f = New List(Of String) From {"txtName", name, "txtDescription", "test", "btnSave.x", "1", "btnSave.y", "1"}
        ' The shared checkbox is posted only when checked, as a browser leaves out an unchecked
        ' box.
        If isShared Then f.AddRange({"chkShared", "on"})
        ' The outcome is the text of the first paragraph on the page after saving.
        Return Regex.Match(PostBack(web, "frmSaveAnalysis.aspx?" & Cube, f.ToArray), "<p>(.*?)</p>").Groups(1).Value
    End Function

    ' Walks frmOpenAnalysis' pages (Next) to the one that lists the file; gives the href of its Open or Delete link.
    Private Shared Function Find(ByVal web As WebClient, ByVal link As String, ByVal file As String) As String
        web.GetPage("frmOpenAnalysis.aspx")
        ' In VB, Nothing equals "" in a string comparison, so if the first page's range label is
        ' empty the loop never runs and Nothing is returned.
        Dim range As String = Nothing
        ' The loop stops when a Next post leaves the range label unchanged, meaning the last page
        ' was already searched.
        Do Until range = Regex.Match(web.Body, "id=""lblRange"">([^<]*)").Groups(1).Value
            range = Regex.Match(web.Body, "id=""lblRange"">([^<]*)").Groups(1).Value
            ' The link title is the action and the file name, HTML-encoded as the page writes it,
            ' so names with an apostrophe or ampersand still match.
            Dim m = Regex.Match(web.Body, "href=""([^""]+)"" title=""" & link & " " & WebUtility.HtmlEncode(file) & """")
            ' The href is decoded so entities such as &amp; in its query become plain characters.
            If m.Success Then Return WebUtility.HtmlDecode(m.Groups(1).Value)
            PostBack(web, "frmOpenAnalysis.aspx", "__EVENTTARGET", "btnNext", "__EVENTARGUMENT", "", "txtPage", web.InputValue("txtPage"))
        Loop
        Return Nothing
    End Function

    <Fact>
    Public Sub AnalysisIsSavedOnceOpensBackIntoTheFramesAndIsDeletedByItsOwner()
        Dim web = Session()
        Dim query = "select {[Measures].[Units]} on columns, {[Time].[All Time].children} on rows from [Sales]"
        Keep(web, "mdxx", query, "strCols", "[Measures]", "strRows", "[Time]", "strSlic", "", "strLevs", "0")
        ' A random suffix keeps each run's files apart from those left by other runs.
        Dim name = "An" & Guid.NewGuid().ToString("N").Substring(0, 8)
        Assert.Equal("Analysis saved successfully", Save(web, name, False))
        ' A second save under the same name must be refused.
        Assert.Equal("File '" & name & "' already exist", Save(web, name, False))
        Assert.Equal("Analysis saved successfully", Save(web, name & "s", True))
        ' A name that climbs out of the folder with ..\ must be refused.
        Assert.Equal("File name '..\" & name & "' is not valid", Save(web, "..\" & name, False))

        ' A shared save is listed under users\Shared with the .max extension.
        Assert.Equal("frmOpenAnalysis.aspx?file=users\Shared\" & name & "s.max", System.Web.HttpUtility.UrlDecode(Find(web, "Open", name & "s.max")))
        Dim file = Find(web, "Open", name & ".max")

        ' Opening writes the saved analysis for the page's script, which keeps it in the session and posts the cube on.
        web.GetPage(file.Replace("\", "%5C"))
        ' Reads a JavaScript string assignment from the page script; the greedy group runs to the
        ' last "; on that line.
        Dim v = Function(n As String) Regex.Match(web.Body, n & " = ""(.*)"";").Groups(1).Value
        Assert.Equal(query, v("strMdx"))
        Dim opened As New Dictionary(Of String, String) From {{"txtSrv", v("strServer")}, {"txtDb", v("strDatabase")}, {"txtCube", v("strCube")}}
        ' Replays what the page script does: stores the opened query and axes in the session,
        ' flagged with back, and then posts the cube to start the session.
        Keep(web, "mdxx", v("strMdx"), "strCols", v("strCols"), "strRows", v("strRows"), "strSlic", v("strSlic"), "back", "1")
        web.PostForm("frmStartSession.aspx", opened)
        ' The redirect names the opened cube in base64, which must match the saved analysis's
        ' source.
        Assert.Equal("srv=localhost&db=Sales&cube=Sales", Target(web.Location))
        web.GetPage(web.Location)
        ' The frames page is expected to carry the saved axes to the tree and the saved query to
        ' the grid.
        Assert.Contains("frmSetTree.aspx?" & Cube & "&cols=[Measures]&rows=[Time]", web.Body)
        Assert.Contains("GridView.aspx?" & Cube & "&mdx=" & query, web.Body)

        For Each n In {name, name & "s"}
            ' Deleting redirects back to the list, after which Find must no longer find an Open
            ' link for the file.
            web.GetPage(Find(web, "Delete", n & ".max").Replace("\", "%5C"))
            Assert.EndsWith("frmOpenAnalysis.aspx", web.Location)
            Assert.Null(Find(web, "Open", n & ".max"))
        Next
    End Sub

    <Fact>
    Public Sub AnalysisNamedWithAnApostropheAndAnAmpersandIsListedAsNamedAndItsQueryWithAQuoteOpensWhole()
        Dim web = Session()
        ' The member name holds a double quote, so the page script must escape it for the whole
        ' query to come back.
        Dim query = "select {[Measures].[Units]} on columns, {[Product].[All Products].[Tools].[12"" Saw]} on rows from [Sales]"
        Keep(web, "mdxx", query, "strCols", "[Measures]", "strRows", "[Product]", "strSlic", "", "strLevs", "0")
        Dim name = "O'Hara & Co" & Guid.NewGuid().ToString("N").Substring(0, 8)
        Assert.Equal("Analysis saved successfully", Save(web, name, False))
        web.GetPage(Find(web, "Open", name & ".max").Replace("\", "%5C"))
        ' The group accepts backslash escapes inside the script string, and Regex.Unescape turns
        ' \" back into a quote before comparing.
        Assert.Equal(query, Regex.Unescape(Regex.Match(web.Body, "strMdx = ""((?:[^""\\]|\\.)*)"";").Groups(1).Value))
        web.GetPage(Find(web, "Delete", name & ".max").Replace("\", "%5C"))
        Assert.Null(Find(web, "Open", name & ".max"))
    End Sub

    <Fact>
    Public Sub AnalysesAreListedTenToAPage()
        Dim web = Session()
        Keep(web, "mdxx", ByRegion)
        Dim prefix = "Pg" & Guid.NewGuid().ToString("N").Substring(0, 6)
        For i = 1 To 10
            Save(web, prefix & i, False)
        Next
        web.GetPage("frmOpenAnalysis.aspx")
        ' Counts the <tr> tags in the dtgData table, which spans lines and so needs Singleline,
        ' minus one for the header row.
        Dim rows = Function() Regex.Matches(Regex.Match(web.Body, "id=""dtgData"".*?</table>", RegexOptions.Singleline).Value, "<tr>").Count - 1
        Assert.Equal(10, rows())
        Assert.StartsWith("1 - ", Regex.Match(web.Body, "id=""lblRange"">([^<]*)").Groups(1).Value)
        ' Moving to the next page must start the range at 11, after ten rows on the first page.
        PostBack(web, "frmOpenAnalysis.aspx", "__EVENTTARGET", "btnNext", "__EVENTARGUMENT", "", "txtPage", "0")
        Assert.StartsWith("11 - ", Regex.Match(web.Body, "id=""lblRange"">([^<]*)").Groups(1).Value)
        Assert.InRange(rows(), 1, 10)
        For i = 1 To 10
            ' Each saved analysis is removed through its Delete link.
            web.GetPage(Find(web, "Delete", prefix & i & ".max").Replace("\", "%5C"))
        Next
    End Sub

    <Fact>
    Public Sub LocalCubeKeepsTheChosenFormatsDownloadsAndOpensFromTheUsersFolder()
        Dim web = Session()
        web.GetPage("frmCreateCube.aspx?" & Cube)
        For Each m In {"Revenue", "Units", "Cost"}
            ' Each measure row must offer a select named DropDown followed by one digit.
            Assert.Matches(m & "</td><td><select name=""DropDown\d""", web.Body)
        Next
        ' The assertions below show DropDown0 setting Revenue's format and DropDown1 setting
        ' Units'.
        PostBack(web, "frmCreateCube.aspx?" & Cube, "DropDown0", "$#,#.00", "DropDown1", "#,#", "DropDown2", "Standard", "ctl00.x", "1", "ctl00.y", "1")
        Assert.Contains("javascript:DownloadCube();", web.Body)
        Dim fileName = web.InputValue("txtFileName")
        ' Posts the hidden download flag with the file name the page generated, and the response
        ' is the cube file.
        PostBack(web, "frmCreateCube.aspx?" & Cube, "hdnDld", "1", "txtFileName", fileName)
        Assert.Equal("attachment; filename=" & fileName, web.Headers("content-disposition"))
        Assert.Contains("measure | Revenue | sum | $#,#.00", web.Body)
        Assert.Contains("measure | Units | sum | #,#", web.Body)
        ' The downloaded bytes are kept and uploaded below.
        Dim cub = web.Bytes

        web.GetPage("frmCreateCube2.aspx?" & Cube)
        ' The second page sends the cube straight back in response to the click.
        PostBack(web, "frmCreateCube2.aspx?" & Cube, "DropDown0", "Standard", "DropDown1", "Standard", "DropDown2", "#,#.00", "ctl00.x", "1", "ctl00.y", "1")
        Assert.EndsWith(".cub", web.Headers("content-disposition"))
        Assert.Contains("measure | Cost | sum | #,#.00", web.Body)
        ' The download is the written cube file, after the licence notice, and nothing of the page follows it.
        Dim written = IO.File.ReadAllBytes(IO.Path.Combine(OpenCubeTests.WebRoot(), "users", "LocalCubes", web.Headers("content-disposition").Split("="c)(1)))
        ' The last bytes of the response must be exactly the file written under LocalCubes.
        Assert.Equal(written, web.Bytes.Skip(web.Bytes.Length - written.Length))
        ' Whatever comes before the file must end with </DIV>.
        Assert.EndsWith("</DIV>", Encoding.UTF8.GetString(web.Bytes, 0, web.Bytes.Length - written.Length))

        ' The downloaded cube, uploaded to the user's folder, is listed and opens in the frames.
        Dim name = "Up" & Guid.NewGuid().ToString("N").Substring(0, 8)
        web.GetPage("frmLoadCUBFile.aspx")
        ' The upload names a full Windows path; the list below is expected to show only the file
        ' name.
        web.PostFile("frmLoadCUBFile.aspx", New Dictionary(Of String, String) From {{"__VIEWSTATE", web.InputValue("__VIEWSTATE")}, {"drpServers", "xCUBFILES"}, {"btnAddCUBFile", "Add cube file"}}, "fileCUB", "C:\cubes\" & name & ".cub", cub)
        web.GetPage("frmLoadCUBFile.aspx")
        Assert.Contains("javascript:SetAction('download','" & name & ".cub')", web.Body)
        ' Only cube files are added; a name with an apostrophe is listed whole for the link's script.
        For Each f In {name & ".txt", "O'" & name & ".cub"}
            web.PostFile("frmLoadCUBFile.aspx", New Dictionary(Of String, String) From {{"__VIEWSTATE", web.InputValue("__VIEWSTATE")}, {"drpServers", "xCUBFILES"}, {"btnAddCUBFile", "Add cube file"}}, "fileCUB", "C:\cubes\" & f, cub)
            web.GetPage("frmLoadCUBFile.aspx")
        Next
        ' Whether the .txt file landed in users is recorded before both files are deleted, so the
        ' cleanup runs before any assertion can fail.
        Dim txt = IO.Path.Combine(OpenCubeTests.WebRoot(), "users", name & ".txt"), kept = IO.File.Exists(txt)
        IO.File.Delete(txt)
        IO.File.Delete(IO.Path.Combine(OpenCubeTests.WebRoot(), "users", "O'" & name & ".cub"))
        Assert.False(kept)
        ' Collects every SetAction download argument, HTML-decoded and then regex-unescaped so an
        ' escaped \' becomes an apostrophe again.
        Assert.Contains("O'" & name & ".cub", Regex.Matches(web.Body, "SetAction\('download','((?:[^'\\]|\\.)*)'\)").Cast(Of Match).Select(Function(x) Regex.Unescape(WebUtility.HtmlDecode(x.Groups(1).Value))))
        ' htxtFile names the uploaded cube to open, and the page answers with a redirect to the
        ' frames.
        PostBack(web, "frmLoadCUBFile.aspx", "drpServers", "xCUBFILES", "htxtFile", name & ".cub")
        Dim opened = Target(web.Location)
        ' The server part must be a path ending in the cube file, with the file's name as the
        ' database.
        Assert.Matches("^srv=\S+" & name & "\.cub&db=" & name & "&cube=Sales$", opened)
        web.GetPage(web.Location)
        ' Substring(4) skips "srv=" and stops before "&db=", giving the server value to pass to
        ' the tree page.
        web.GetPage("frmTree3.aspx?srv=" & Uri.EscapeDataString(opened.Substring(4, opened.IndexOf("&db=") - 4)) & "&db=" & name & "&cube=Sales")
        Assert.Contains("strDims[0]='Time';", web.Body)

        ' A file outside the user's folder is not opened.
        web.GetPage("frmLoadCUBFile.aspx")
        ' A path that climbs out of the user's folder must give the page back with status 200, not
        ' a redirect.
        PostBack(web, "frmLoadCUBFile.aspx", "drpServers", "xCUBFILES", "htxtFile", "..\..\..\stubs\olap\localhost\Sales\Sales.cub")
        Assert.Equal(200, web.Status)

        ' Choosing a registered source (the demo cube) goes to the cube page.
        web.GetPage("frmLoadCUBFile.aspx")
        ' The demo cube's option value is read from the list and HTML-decoded before it is posted.
        Dim demo = WebUtility.HtmlDecode(Regex.Match(web.Body, "<option value=""([^""]+)"">Demo Cube").Groups(1).Value)
        ' Setting __EVENTTARGET to drpServers posts the list change as its auto postback would.
        PostBack(web, "frmLoadCUBFile.aspx", "__EVENTTARGET", "drpServers", "__EVENTARGUMENT", "", "drpServers", demo, "htxtFile", "")
        Assert.EndsWith("/frmOpenCube.aspx?i=0", web.Location)
    End Sub

    <Fact>
    Public Sub LocalCubeIsMadeFromACatalogAndCubeNamedWithAnApostropheAndASemicolon()
        ' The database and cube names hold an apostrophe and a semicolon; the suffix keeps each
        ' run's directory apart.
        Dim db = "Bob's; Sales " & Guid.NewGuid().ToString("N").Substring(0, 6), cube = "Bob's; Cube"
        Dim dir = IO.Path.Combine(OpenCubeTests.WebRoot(), "..", "..", "stubs", "olap", "localhost", db)
        IO.Directory.CreateDirectory(dir)
        ' Copies the sample cube's stub file into the new catalog, renaming the cube on its "cube
        ' |" line.
        IO.File.WriteAllText(IO.Path.Combine(dir, "Sales.cub"), IO.File.ReadAllText(IO.Path.Combine(dir, "..", "Sales", "Sales.cub")).Replace("cube | Sales |", "cube | " & cube & " |"))
        ' Both names are URL-escaped so the apostrophe, semicolon and spaces reach the pages as
        ' plain values.
        Dim q = "srv=localhost&db=" & Uri.EscapeDataString(db) & "&cube=" & Uri.EscapeDataString(cube), web = Session()
        Try
            web.GetPage("frmCreateCube.aspx?" & q)
            Assert.Contains("name=""DropDown2""", web.Body)
            PostBack(web, "frmCreateCube.aspx?" & q, "DropDown0", "#,#", "ctl00.x", "1", "ctl00.y", "1")
            Assert.Contains("javascript:DownloadCube();", web.Body)
            ' Only the page's answer is checked here, so the generated file is removed.
            IO.File.Delete(IO.Path.Combine(OpenCubeTests.WebRoot(), "users", "LocalCubes", web.InputValue("txtFileName")))
            web.GetPage("frmCreateCube2.aspx?" & q)
            PostBack(web, "frmCreateCube2.aspx?" & q, "DropDown0", "#,#", "ctl00.x", "1", "ctl00.y", "1")
            Assert.Contains("cube | " & cube, web.Body)
            Assert.Contains("measure | Revenue | sum | #,#", web.Body)
            IO.File.Delete(IO.Path.Combine(OpenCubeTests.WebRoot(), "users", "LocalCubes", web.Headers("content-disposition").Split("="c)(1)))
        Finally
            ' The stub catalog is removed even when an assertion fails.
            IO.Directory.Delete(dir, True)
        End Try
    End Sub
End Class
