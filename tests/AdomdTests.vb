Imports System.IO
Imports System.Linq
Imports System.Globalization
Imports Xunit

' Tests of the program's classes on the COM ADOMD and ADODB stand-ins (stubs/Adomd, stubs/Adodb):
' clsGridActions' member lists, ClsSTMDServer on a .cub file, TData, and a local cube written
' through ADODB as frmCreateCube2 asks for it. In process, on the sample server stubs/olap/localhost
' (OlapTests' constructor sets DC_OLAP_ROOT) and on cube files the tests write.
Public Class AdomdTests
    Implements IDisposable

    ''' <summary>
    ''' Connection string handed to every clsGridActions parse call below; the member names they
    ''' return come back in the server's own case (for example [Time].[2023] for the query's
    ''' [time].[2023]).
    ''' </summary>
    Const Conn As String = "Datasource=localhost; Provider=msolap; Initial Catalog=Sales;"
    ' Rows: crossjoin of the years with the All member and a leaf city.
    Const Mdx As String = "select {[measures].[revenue],[measures].[units]} on columns, crossjoin({[time].[all time].children},{[region].[all regions],[region].[east].[riverton]}) on rows from [sales]"
    ''' <summary>
    ''' Base folder of the sample server, read from DC_OLAP_ROOT; the local-cube test finds the
    ''' source Sales.cub under it to compute expected totals.
    ''' </summary>
    ReadOnly Root As String
    ''' <summary>
    ''' xUnit makes a new instance for each test, so each test gets its own temp folder and cube
    ''' files written by different tests never meet.
    ''' </summary>
    ReadOnly Dir As String = Path.Combine(Path.GetTempPath, "adomdtests_" & Guid.NewGuid.ToString("N"))

    Public Sub New()
        ' The instance is kept only for the side effect of its constructor; it must run before the
        ' environment variable is read on the next line.
        Dim o As New OlapTests()
        Root = Environment.GetEnvironmentVariable("DC_OLAP_ROOT")
        Directory.CreateDirectory(Dir)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' Recursive, so the .cub files the tests wrote go with the folder.
        Directory.Delete(Dir, True)
    End Sub

    ' Sums a measure column over all facts of a cube file.
    Private Shared Function Total(ByVal sFile As String, ByVal sMeasure As String) As Double
        Dim lines() As String = File.ReadAllLines(sFile)
        ' The first line starting with "facts" is the header of the fact rows; every line after it
        ' is taken as a data row.
        Dim iHead As Integer = Array.FindIndex(lines, Function(l) l.StartsWith("facts"))
        ' Skip(1) drops the "facts" label, so header positions line up with data fields: for
        ' "facts | Day | Store | Amount", Amount gets index 2, which is the "5" in "2024/Jan |
        ' North | 5".
        Dim iCol As Integer = lines(iHead).Split("|"c).Skip(1).Select(Function(s) s.Trim).ToList.IndexOf(sMeasure)
        ' Blank cells are left out and numbers parse with the invariant culture, so "." is the
        ' decimal point on any machine; for the Shop rows, Amount sums to 5 + 7 = 12.
        Return lines.Skip(iHead + 1).Select(Function(l) l.Split("|"c)(iCol).Trim).Where(Function(s) s <> "").Sum(Function(s) Double.Parse(s, CultureInfo.InvariantCulture))
    End Function

    <Fact>
    Public Sub GridActions_ListRowAndColumnMembers()
        Dim g As New DataCompass.clsGridActions
        Dim sL As String = "", sV As String = "", sB As String = "", sE As String = "", n As Integer
        ' frmExpand: every row member, "1" where it has children.
        g.parseMDX4Dims_Expand(Mdx, sL, sV, sB, n, sE, Conn)
        Assert.Equal("2023,2024,All Regions,Riverton", sL)
        Assert.Equal("[Time].[2023],[Time].[2024],[Region].[All Regions],[Region].[East].[Riverton]", sV)
        ' As these values show, sB gives the crossjoin set each member came from (0 for time, 1
        ' for region), sE the has-children flag, and n the number of sets on rows.
        Assert.Equal("0,0,1,1|1,1,1,0|2", sB & "|" & sE & "|" & n)
        ' frmDrillDown: only members with children.
        sL = "" : sV = "" : sB = "" : n = 0
        g.parseMDX4Dims_DrillDown(Mdx, sL, sV, sB, n, Conn)
        ' Riverton is a leaf, so it drops out; n still counts both sets.
        Assert.Equal("2023,2024,All Regions|0,0,1|2", sL & "|" & sB & "|" & n)
        ' frmDrillUp: only members below the top level.
        sL = "" : sV = "" : sB = "" : n = 0
        g.parseMDX4Dims_DrillUp(Mdx, sL, sV, sB, n, Conn)
        ' All Regions is at the top of its hierarchy and drops out, while the years sit below All
        ' Time and stay.
        Assert.Equal("2023,2024,Riverton|[Time].[2023],[Time].[2024],[Region].[East].[Riverton]|0,0,1", sL & "|" & sV & "|" & sB)
        ' frmEliminate and frmIsolate: every row member once.
        sL = "" : sV = "" : sB = ""
        g.parseMDX4Dims_Eliminate(Mdx, sL, sV, sB, Conn)
        ' The crossjoin makes four tuples that repeat each member, yet each member appears once.
        Assert.Equal("2023,2024,All Regions,Riverton|0,0,1,1", sL & "|" & sB)
        ' frmSorting: the column members.
        sL = "" : sV = "" : sB = ""
        g.parseMDX4Dims_Sort(Mdx, sL, sV, sB, Conn)
        ' Sort lists the column axis instead, and both measures come from the one set, hence 0,0.
        Assert.Equal("Revenue,Units|[Measures].[Revenue],[Measures].[Units]|0,0", sL & "|" & sV & "|" & sB)
        ' The dialogs' OK: the sets of a rows expression, one by one.
        Dim sRows As String = "{[time].[2023]}, {[region].[east],[region].[west]}", s1 As String = "", s2 As String = ""
        ' sRows is passed by reference: each call moves its first braced set, without the braces,
        ' into the output and leaves the rest.
        g.parseDim_DrillDown(sRows, s1)
        g.parseDim_DrillDown(sRows, s2)
        ' Trace: the first call gives "[time].[2023]", the second takes the region set, and sRows
        ' ends empty.
        Assert.Equal("[time].[2023]|[region].[east],[region].[west]|", s1 & "|" & s2 & "|" & sRows)
        ' A set written without braces is taken whole.
        sRows = "[time].[2023].children"
        g.parseDim_DrillDown(sRows, s1)
        ' With no braces the whole expression is the one set, and sRows is emptied.
        Assert.Equal("[time].[2023].children|", s1 & "|" & sRows)
        ' A parent listed after its child is listed too.
        Const ParentLast As String = "select {[time].[2024].[q1],[time].[2024]} on columns, {[region].[east].[riverton],[region].[east]} on rows from [sales]"
        sL = "" : sV = "" : sB = ""
        ' The child comes first on both axes; the parent that follows is still listed, in query
        ' order.
        g.parseMDX4Dims_Eliminate(ParentLast, sL, sV, sB, Conn)
        Assert.Equal("Riverton,East", sL)
        sL = "" : sV = "" : sB = ""
        g.parseMDX4Dims_Sort(ParentLast, sL, sV, sB, Conn)
        Assert.Equal("Q1,2024", sL)
    End Sub

    <Fact>
    Public Sub GridActions_DrillDownOnEmptyRowsListsNothing()
        Dim sL As String = "", sV As String = "", sB As String = "", n As Integer
        ' Riverton has no children, so the rows set is empty and no member is listed.
        Call New DataCompass.clsGridActions().parseMDX4Dims_DrillDown("select {[measures].[units]} on columns, {[region].[east].[riverton].children} on rows from [sales]", sL, sV, sB, n, Conn)
        ' All three output strings stay empty.
        Assert.Equal("||", sL & "|" & sV & "|" & sB)
    End Sub

    <Fact>
    Public Sub STMDServer_ListsCatalogCubeAndDimensionsOfCubFile()
        Dim sFile As String = Path.Combine(Dir, "Shop.cub")
        File.WriteAllLines(sFile, {"cube | Shop | Test shop", "dimension | Day | time | All Days | Year | Month", "dimension | Store | other | All Stores | Store",
                                   "measure | Amount | sum | #,##0", "facts | Day | Store | Amount", "2024/Jan | North | 5", "2024/Feb | South | 7"})
        Dim oServer As New DataCompass.ClsSTMDServer
        oServer.Name = sFile
        oServer.ActiveConnection = ""
        ' The server reads the .cub file named by Name directly, with no connection string.
        oServer.InitializeCatalogs()
        Assert.Equal(1, oServer.Catalogs.Count)
        ' "Shop" is both the file's base name and the name on the cube line, so this does not show
        ' which one the catalog takes.
        Assert.Equal("Shop", oServer.Catalogs.Item(0).Name)
        Dim oCube As DataCompass.ClsSTMDCube = oServer.Catalogs.Item(0).CubeDefs.Item(0)
        Assert.Equal("Shop|Test shop|CUBE|Shop", oCube.Name & "|" & oCube.Description & "|" & oCube.CubeType & "|" & oCube.CatalogName)
        ' The schema update time is taken from the file's last write time.
        Assert.Equal(File.GetLastWriteTime(sFile), oCube.LastSchemaUpdate)
        Assert.Equal("SELECT FROM [Shop]", oCube.DefaultCommand)
        Dim names As New List(Of String)
        For i As Integer = 0 To oCube.Dimensions.Count - 1
            names.Add(oCube.Dimensions.Item(i).Name)
        Next
        ' Measures is added after the file's two dimensions.
        Assert.Equal("Day,Store,Measures", String.Join(",", names))
        ' A dimension's hierarchy and levels, as the tree reads them.
        Dim oDim As DataCompass.ClsSTMDDimension = oCube.Dimensions.Item(0)
        ' Hierarchies are loaded explicitly before they are read.
        oDim.InitializeHierarchies()
        Dim oLevels As DataCompass.ClsSTMDLevels = oDim.Hierarchies.Item(0).Levels
        ' The hierarchy name is bracketed, unlike the dimension's, and an (All) level comes before
        ' the file's levels.
        Assert.Equal("[Day]|(All),Year,Month", oDim.Hierarchies.Item(0).Name & "|" & oLevels.Item(0).Name & "," & oLevels.Item(1).Name & "," & oLevels.Item(2).Name)
    End Sub

    <Fact>
    Public Sub TData_InitGivesCatalogOrNothing()
        Dim oCat As ADOMD.Catalog = New DataCompass.TData().Init("Provider=MSOLAP.2;Data Source=localhost;Initial Catalog=Sales;")
        Assert.Equal("All Time", oCat.CubeDefs("Sales").Dimensions(0).Hierarchies(0).Levels(0).Members(0).Name)
        ' An unknown server, like an unknown catalog on the next line, gives Nothing rather than
        ' an exception.
        Assert.Null(New DataCompass.TData().Init("Provider=MSOLAP.2;Data Source=nosuchserver;Initial Catalog=Sales;"))
        Assert.Null(New DataCompass.TData().Init("Provider=MSOLAP.2;Data Source=localhost;Initial Catalog=NoSuchCatalog;"))
    End Sub

    <Fact>
    Public Sub LocalCube_CreatedThroughAdodbGivesSourceTotals()
        ' The connection string as frmCreateCube2.Create_Cube and Make_Query build it.
        Dim sFile As String = Dir & "\15_12_2026_101500_PM.cub"
        ' Doubled quotes inside the VB literals become literal quotes, so each value after
        ' SOURCE_DSN, CREATECUBE and INSERTINTO is a quoted string; the parts are joined with
        ' CrLf.
        Dim sConn As String = "LOCATION=" & sFile & ";" & vbCrLf &
            "SOURCE_DSN = ""Provider=MSOLAP;Data Source=localhost;Initial Catalog=Sales"";" & vbCrLf &
            "CREATECUBE=""Create CUBE [Sales]( DIMENSION [Time], LEVEL [ALL (All)] TYPE ALL, LEVEL [Year], LEVEL [Quarter], LEVEL [Month], " &
            "DIMENSION [Region], LEVEL [ALL (All)] TYPE ALL, LEVEL [Area], LEVEL [City], " &
            "MEASURE [Revenue] FUNCTION SUM FORMAT 'Standard', MEASURE [Units] FUNCTION SUM FORMAT '#,#')"";" & vbCrLf &
            "INSERTINTO=""INSERT INTO [Sales]( [Time].[Year], [Time].[Quarter], [Time].[Month], [Region].[Area], [Region].[City], [Measures].[Revenue], [Measures].[Units])" & vbCrLf &
            "SELECT [Sales].[Time:Year], [Sales].[Time:Quarter], [Sales].[Time:Month], [Sales].[Region:Area], [Sales].[Region:City], [Sales].[Measures:Revenue], [Sales].[Measures:Units] FROM [Sales];"""
        Dim cnn As New ADODB.Connection
        cnn.ConnectionString = sConn
        cnn.Provider = "MSOLAP"
        ' Opening the connection is what writes the local cube to LOCATION; it is closed straight
        ' away.
        cnn.Open()
        cnn.Close()
        ' Same path as sFile, built with Path.Combine instead of a hard-coded backslash.
        Dim sLocal As String = Path.Combine(Dir, "15_12_2026_101500_PM.cub")
        Assert.True(File.Exists(sLocal))

        ' The local cube opens as a Data Source: its dimensions, and the source cube's totals.
        Dim sSource As String = Path.Combine(Root, "localhost", "Sales", "Sales.cub")
        Dim oCat As New ADOMD.Catalog
        oCat.ActiveConnection = "Provider=MSOLAP.2;Data Source=" & sLocal & ";Initial Catalog=15_12_2026_101500_PM;"
        ' The dimensions come back in CREATECUBE order, with Measures last.
        Assert.Equal("Time,Region,Measures", String.Join(",", oCat.CubeDefs("Sales").Dimensions.Select(Function(d) d.Name)))
        Dim cs As New ADOMD.Cellset
        cs.Source = "select {[measures].[revenue],[measures].[units]} on columns from [sales]"
        cs.ActiveConnection = oCat.ActiveConnection
        cs.Open()
        ' Revenue is compared to 6 decimal places, since sums of fractional values may differ in
        ' the last bits; Units on the next line is compared exactly.
        Assert.Equal(Total(sSource, "Revenue"), CDbl(cs(0).Value), 6)
        Assert.Equal(Total(sSource, "Units"), CDbl(cs(1).Value))
        ' The formatted values follow the CREATECUBE FORMAT clauses: '#,#' for Units here, and
        ' 'Standard' for Revenue, checked as N2 (group separators, two decimals).
        Assert.Equal(Total(sSource, "Units").ToString("#,#"), cs(1).FormattedValue)
        Assert.Equal(Total(sSource, "Revenue").ToString("N2"), cs(0).FormattedValue)
        cs.Close()
    End Sub

End Class
