Imports System.IO
Imports System.Text
Imports Xunit

''' <summary>The home page (frmOpenCube) and its Ajax calls, frmSetSession, FileDownload and the small pages.</summary>
Public Class OpenCubeTests
    ''' <summary>
    ''' Assembly-qualified type name passed to every Ajax call, along with the method name and its
    ''' arguments.
    ''' </summary>
    Const OpenCube As String = "DataCompass.frmOpenCube,DataCompass"

    ''' <summary>
    ''' Walks up from the test assembly to the first folder that contains DataCompass\src. Upload
    ''' and download tests use this web root to find files the site reads and writes.
    ''' </summary>
    Friend Shared Function WebRoot() As String
        Dim d As New DirectoryInfo(Path.GetDirectoryName(New Uri(GetType(OpenCubeTests).Assembly.CodeBase).LocalPath))
        Do Until Directory.Exists(Path.Combine(d.FullName, "DataCompass", "src"))
            d = d.Parent
        Loop
        Return Path.Combine(d.FullName, "DataCompass", "src")
    End Function

    ''' <summary>
    ''' The first GET of Default.aspx gives the client its session cookie. Pages and Ajax calls that
    ''' need a session are reached through this client.
    ''' </summary>
    Private Shared Function Session() As WebClient
        Dim web As New WebClient()
        web.GetPage("Default.aspx")
        Return web
    End Function

    <Fact>
    Public Sub RefusedLicenceLeavesTheServerListEmptyAndLinksToHelp()
        Dim web = Session()
        ' With the licence refused, the page still renders. The validation flag is false, no row
        ' with an om( handler is written, and the GetDatabases Ajax proxy is still emitted.
        web.GetPage("frmOpenCube.aspx")
        Assert.Equal(200, web.Status)
        Assert.Contains("frmhelp.aspx#License", web.Body)
        Assert.Contains("var bValidate = false;", web.Body)
        Assert.DoesNotContain("om(this,", web.Body)
        Assert.Contains("frmOpenCube.GetDatabases = function", web.Body)
        ' The help page must hold the License anchor that the home page links to.
        web.GetPage("frmhelp.aspx")
        Assert.Equal(200, web.Status)
        Assert.Contains("id=""License""", web.Body)
        Assert.Contains("id=""Setting_required_NTFS_permissions""", web.Body)
    End Sub

    <Fact>
    Public Sub ServerOpensToItsCatalogsAndACatalogToItsCubes()
        Dim web = Session()
        ' The Ajax reply is parsed JSON. Its value is a showResult script whose first argument
        ' names the target, "svr_" plus the server.
        Dim dbs = CStr(web.Ajax(OpenCube, "GetDatabases", "localhost", "Local")("value"))
        Assert.StartsWith("showResult(""svr_localhost"",", dbs)
        ' Each catalog row calls getCubes with the server, the catalog and the type argument
        ' passed in, each written between tildes.
        Assert.Contains("onclick=`javascript:getCubes(this,~localhost~,~Sales~,~Local~);`>Sales</td>", dbs)
        Dim cubes = CStr(web.Ajax(OpenCube, "GetCubes", "localhost", "Sales")("value"))
        ' The cubes reply targets the catalog name joined to the server by an underscore.
        Assert.StartsWith("showResult(""Sales_localhost"",", cubes)
        ' Group 1 captures the date in the cube link, so the table's date cell can be checked
        ' against the same value.
        Dim dated = Text.RegularExpressions.Regex.Match(cubes, "<a href='frmSetSession.aspx\?srv=localhost&db=Sales&cube=Sales&time=(\d\d/\d\d/\d{4})'>Sales</a>")
        Assert.True(dated.Success, cubes)
        Assert.Contains("nowrap >Sales by month, region and product</td><td class=tdtext nowrap >" & dated.Groups(1).Value & "</td><td class=tdtext nowrap >CUBE</td>", cubes)
    End Sub

    <Fact>
    Public Sub UnknownServerIsUnableToConnect()
        Dim web = Session()
        ' An unknown server gives this exact script from GetDatabases. GetCubes only has to
        ' mention the failure.
        Assert.Equal("showResult(""svr_nosuchserver"",""Unable to Connect"",0);", web.Ajax(OpenCube, "GetDatabases", "nosuchserver", "x")("value"))
        Assert.Contains("Unable to load cubes", CStr(web.Ajax(OpenCube, "GetCubes", "nosuchserver", "x")("value")))
    End Sub

    <Fact>
    Public Sub WithoutASessionNoServerIsOpened()
        Dim web As New WebClient()
        ' Without the session cookie even localhost fails, with exact messages from both calls.
        Assert.Equal("showResult(""svr_localhost"",""Unable to Connect"",0);", web.Ajax(OpenCube, "GetDatabases", "localhost", "Local")("value"))
        Assert.Equal("showResult(""Sales_localhost"",""Unable to load cubes"",1);", web.Ajax(OpenCube, "GetCubes", "localhost", "Sales")("value"))
    End Sub

    <Fact>
    Public Sub CubeNameAndDescriptionWithQuotesKeepTheScriptWhole()
        ' The file name holds an apostrophe and a space. The cube line holds a slash, quotes, an
        ' ampersand and angle brackets, so every escaping step is tested.
        Dim cub = Path.Combine(Path.GetTempPath(), "O'Neil Pipes.cub")
        ' The cube file's path is used as the server. Its lines give a cube with a description,
        ' one dimension, one measure and a single fact row.
        File.WriteAllLines(cub, {"cube | Pipe 1/2"" | 12"" pipes & <fittings>", "dimension | Size | other | All Sizes | Size", "measure | Count | sum | #,##0", "facts | Size | Count", "Small | 1"})
        Try
            ' The catalog's name reaches getCubes whole, once the answer and then the click are evaluated.
            Assert.Contains("~,~O\\u0027Neil Pipes~,~", CStr(Session().Ajax(OpenCube, "GetDatabases", cub, "Local")("value")))
            Dim cubes = CStr(Session().Ajax(OpenCube, "GetCubes", cub, "O'Neil Pipes")("value"))
            ' The pattern accepts exactly one call: two double-quoted strings whose inner quotes
            ' and backslashes are escaped, the second without raw line breaks, then the flag 1.
            Assert.Matches("^showResult\(""(?:[^""\\]|\\.)*"",""(?:[^""\\\r\n]|\\.)*"",1\);$", cubes)
            ' In the link's query string the apostrophe, space, slash and quote become %27, %20,
            ' %2F and %22.
            Assert.Contains("&db=O%27Neil%20Pipes&cube=Pipe%201%2F2%22&time=", cubes)
            Assert.Contains(">Pipe 1/2&quot;</a>", cubes)
            ' In the HTML text the quote, the ampersand and the brackets become entities.
            Assert.Contains("nowrap >12&quot; pipes &amp; &lt;fittings&gt;</td>", cubes)
        Finally
            File.Delete(cub)
        End Try
    End Sub

    <Fact>
    Public Sub ServerExceptionComesBackAsAnError()
        Dim web = Session()
        ' Upload called with no arguments fails on the server. The reply is then an HTTP 500
        ' carrying an error object and no value.
        Dim res = web.Ajax(OpenCube, "Upload")
        Assert.Equal(500, web.Status)
        Assert.False(res.ContainsKey("value"))
        Assert.Contains("Object reference", CStr(CType(res("error"), Dictionary(Of String, Object))("Message")))
    End Sub

    <Fact>
    Public Sub UploadedCubeLandsInTheUserFolderAndOpensOtherFilesAreIgnored()
        Dim web = Session()
        ' A random eight-hex name keeps the uploaded file from clashing with others in the users
        ' folder.
        Dim name = "up" & Guid.NewGuid().ToString("N").Substring(0, 8)
        Dim saved = Path.Combine(WebRoot(), "users", name & ".cub")
        Try
            ' The .txt file is posted first and the .cub second, on the same session. Only the
            ' .cub may be stored.
            For Each ext In {".txt", ".cub"}
                ' Each post needs a fresh GET for the page's current view state and, when present,
                ' its event validation value.
                web.GetPage("frmOpenCube.aspx")
                Dim fields As New Dictionary(Of String, String) From {{"__VIEWSTATE", web.InputValue("__VIEWSTATE")}, {"hdnUpload", "1"}}
                If web.InputValue("__EVENTVALIDATION") IsNot Nothing Then fields("__EVENTVALIDATION") = web.InputValue("__EVENTVALIDATION")
                web.PostFile("frmOpenCube.aspx", fields, "CubeFile", "C:\My Cubes\" & name & ext, File.ReadAllBytes(Path.Combine(WebRoot(), "users", "LocalCubes", "Demo.cub")))
                Assert.Equal(200, web.Status)
            Next
            Assert.False(File.Exists(Path.ChangeExtension(saved, ".txt")))
            Assert.True(File.Exists(saved))
            ' The saved path then works as a server for GetDatabases, and its catalog is named
            ' after the file without its extension.
            Assert.Contains("getCubes(this,~" & saved & "~,~" & name & "~", CStr(web.Ajax(OpenCube, "GetDatabases", saved, name & ".cub")("value")))
        Finally
            ' Both deletes run even if an assert fails. File.Delete does not throw when the file
            ' is missing.
            File.Delete(saved)
            File.Delete(Path.ChangeExtension(saved, ".txt"))
        End Try
    End Sub

    <Fact>
    Public Sub SetSessionSendsTheCubeToFrmMainEncoded()
        Dim web = Session()
        ' The server name carries a backslash, escaped for the request.
        web.GetPage("frmSetSession.aspx?srv=" & Uri.EscapeDataString("corp\olap") & "&db=Sales&cube=Sales&time=12/15/2026")
        Assert.Equal(302, web.Status)
        Dim m = Text.RegularExpressions.Regex.Match(web.Location, "frmMain\.aspx\?id=(.+)$")
        Assert.True(m.Success, web.Location)
        ' The id is URL-unescaped, Base64-decoded as ASCII and compared to the query. The server's
        ' backslash comes back doubled: corp\olap becomes corp\\olap.
        Assert.Equal("srv=corp\\olap&db=Sales&cube=Sales&time=12/15/2026", Encoding.ASCII.GetString(Convert.FromBase64String(Uri.UnescapeDataString(m.Groups(1).Value))))
    End Sub

    <Fact>
    Public Sub FileDownloadSendsEachKindAsAnAttachment()
        Dim root = WebRoot()
        ' The chart export folder is created if absent, and a chart0.jpg is written there for flag
        ' 2.
        Dim chartDir = Path.Combine(root, "users", "Shared", "ChartPreviewExport")
        Directory.CreateDirectory(chartDir)
        Dim chart = New Byte() {&HFF, &HD8, &HFF, &HE0, 1, 2, 3}
        File.WriteAllBytes(Path.Combine(chartDir, "chart0.jpg"), chart)
        ' The path is kept with backslashes, as the form sends it, and slashes are used only when
        ' writing the file here.
        Dim pdf = "users\manual" & Guid.NewGuid().ToString("N").Substring(0, 8) & ".pdf"
        File.WriteAllText(Path.Combine(root, pdf.Replace("\", "/")), "%PDF-1.4 test")
        Dim web = Session()
        Try
            ' One case per flag. Flag 1 with hdnCheck true or false gives .xls or .ppt from
            ' hdnHTML, flag 2 the chart, flag 3 the file named by hdnPath and flag 4 the pdf. For
            ' flag 4, Substring(6) drops "users\", leaving manualXXXXXXXX.pdf as the expected
            ' ending.
            For Each c In {New With {.Flag = "1", .Path = "", .Check = "true", .Ext = ".xls", .Bytes = Encoding.UTF8.GetBytes("<table><tr><td>42</td></tr></table>" & Environment.NewLine)},
                           New With {.Flag = "1", .Path = "", .Check = "false", .Ext = ".ppt", .Bytes = Encoding.UTF8.GetBytes("<table><tr><td>42</td></tr></table>" & Environment.NewLine)},
                           New With {.Flag = "2", .Path = "", .Check = "", .Ext = ".jpg;", .Bytes = chart},
                           New With {.Flag = "3", .Path = "users\DemoCube\SalesDemo.cub", .Check = "", .Ext = "SalesDemo.cub", .Bytes = File.ReadAllBytes(Path.Combine(root, "users", "DemoCube", "SalesDemo.cub"))},
                           New With {.Flag = "4", .Path = pdf, .Check = "", .Ext = pdf.Substring(6), .Bytes = Encoding.ASCII.GetBytes("%PDF-1.4 test")}}
                web.PostForm("FileDownload.aspx", New Dictionary(Of String, String) From {{"hdnFlag", c.Flag}, {"hdnPath", c.Path}, {"hdnCheck", c.Check}, {"hdnHTML", "<table><tr><td>42</td></tr></table>"}})
                Assert.Equal(200, web.Status)
                Dim disposition = web.Headers("Content-Disposition")
                ' The optional space accepts both header spellings.
                Assert.Matches("attachment; ?filename=", disposition)
                Assert.EndsWith(c.Ext, disposition)
                ' For flag 1 the body is hdnHTML followed by a line break.
                Assert.Equal(c.Bytes, web.Bytes)
                ' Flag 1 leaves a copy in users\xls under the header's file name, so it is removed
                ' here.
                If c.Flag = "1" Then File.Delete(Path.Combine(root, "users", "xls", disposition.Substring(disposition.IndexOf("=") + 1)))
            Next
        Finally
            File.Delete(Path.Combine(root, pdf.Replace("\", "/")))
            File.Delete(Path.Combine(chartDir, "chart0.jpg"))
        End Try
    End Sub

    <Fact>
    Public Sub FileDownloadRefusesAPathOutsideTheApplication()
        ' The file is created in the temp folder, outside the web root.
        Dim outside = Path.Combine(Path.GetTempPath(), "outside" & Guid.NewGuid().ToString("N").Substring(0, 8) & ".cub")
        File.WriteAllText(outside, "secret")
        Try
            Dim web = Session()
            ' Both an absolute path and a relative path that climbs two folders are posted.
            For Each p In {outside, "..\..\" & Path.GetFileName(outside)}
                web.PostForm("FileDownload.aspx", New Dictionary(Of String, String) From {{"hdnFlag", "3"}, {"hdnPath", p}})
                Assert.Equal(200, web.Status)
                ' A refused path gives a 200 page with no attachment header and none of the file's
                ' text.
                Assert.Null(web.Headers("Content-Disposition"))
                Assert.DoesNotContain("secret", web.Body)
            Next
        Finally
            File.Delete(outside)
        End Try
    End Sub

    <Fact>
    Public Sub LogoffEndsTheSessionAndTheErrorPageClearsTheUser()
        For Each page In {"frmLogoff.aspx", "frmError.aspx"}
            ' Each page gets its own fresh session.
            Dim web = Session()
            web.GetPage("frmOpenCube.aspx")
            Assert.Equal(200, web.Status)
            web.GetPage(page)
            Assert.Equal(200, web.Status)
            Assert.Contains("id=""pnlMain""", web.Body)
            ' After either page the same client is sent back to Default.aspx, so its session no
            ' longer opens the home page.
            web.GetPage("frmOpenCube.aspx")
            Assert.Equal(302, web.Status)
            Assert.EndsWith("Default.aspx", web.Location)
        Next
    End Sub

    <Fact>
    Public Sub TestAndTempPagesAnswer()
        Dim web = Session()
        web.GetPage("test1.aspx")
        Assert.Equal(200, web.Status)
        Assert.Contains("window.close();", web.Body)
        web.GetPage("frmTemp.aspx")
        Assert.Equal(200, web.Status)
    End Sub
End Class
