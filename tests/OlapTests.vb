Imports System.IO
Imports System.Data
Imports System.Linq
Imports System.Globalization
Imports Microsoft.AnalysisServices.AdomdClient
Imports Xunit

' Tests of the OLAP server's stand-in (stubs/OlapEngine, stubs/AdomdClient) and of its callers
' ZalviRel.clsDBConnection and DataCompass.clsFunctions, on the sample server stubs/olap/localhost.
' Expected numbers come from the sample cube file itself (FactSum), never from the engine.
Public Class OlapTests

    Const Conn As String = "Provider=MSOLAP;Data Source=localhost;Initial Catalog=Sales;"
    Shared ReadOnly Root As String = FindRoot()

    ' Walks up from the test assembly's folder (before xunit's shadow copy) to stubs/olap.
    Private Shared Function FindRoot() As String
        Dim d As New DirectoryInfo(Path.GetDirectoryName(New Uri(GetType(OlapTests).Assembly.CodeBase).LocalPath))
        Do Until d Is Nothing OrElse Directory.Exists(Path.Combine(d.FullName, "stubs", "olap"))
            d = d.Parent
        Loop
        If d Is Nothing Then Return Environment.GetEnvironmentVariable("DC_OLAP_ROOT")
        Return Path.Combine(d.FullName, "stubs", "olap")
    End Function

    Public Sub New()
        Environment.SetEnvironmentVariable("DC_OLAP_ROOT", Root)
    End Sub

    ' Sums a measure column of the sample cube file over the facts whose member paths start with
    ' the given ones ("Time=2023", "Region=East/Riverton"); Nothing when no fact matches.
    Private Shared Function FactSum(ByVal sMeasure As String, ByVal ParamArray conds() As String) As Object
        Dim lines() As String = File.ReadAllLines(Path.Combine(Root, "localhost", "Sales", "Sales.cub"))
        Dim iHead As Integer = Array.FindIndex(lines, Function(l) l.StartsWith("facts"))
        Dim cols As List(Of String) = lines(iHead).Split("|"c).Skip(1).Select(Function(s) s.Trim).ToList
        Dim total As Double = 0, n As Integer = 0
        For Each sLine As String In lines.Skip(iHead + 1)
            Dim f() As String = sLine.Split("|"c).Select(Function(s) s.Trim).ToArray
            If conds.All(Function(c) (f(cols.IndexOf(c.Split("="c)(0))) & "/").StartsWith(c.Split("="c)(1) & "/")) Then
                total += Double.Parse(f(cols.IndexOf(sMeasure)), CultureInfo.InvariantCulture)
                n += 1
            End If
        Next
        If n = 0 Then Return Nothing
        Return total
    End Function

    Private Shared Function Run(ByVal sMdx As String, Optional ByVal sConn As String = Conn) As CellSet
        Dim c As New AdomdConnection(sConn)
        c.Open()
        Dim cmd As AdomdCommand = c.CreateCommand()
        cmd.CommandText = sMdx
        Dim cs As CellSet = cmd.ExecuteCellSet()
        c.Close()
        Return cs
    End Function

    Private Shared Function Captions(ByVal cs As CellSet, ByVal iAxis As Integer) As String
        Return String.Join(",", cs.Axes(iAxis).Positions.Select(Function(p) String.Join("+", p.Members.Select(Function(m) m.Caption))))
    End Function

    Private Shared Function RowValues(ByVal cs As CellSet) As Double()
        Return Enumerable.Range(0, cs.Axes(1).Positions.Count).Select(Function(j) CDbl(cs(0, j).Value)).ToArray
    End Function

    ' ---------------------------------------------------------------- clsDBConnection

    <Fact>
    Public Sub DBConnection_MetadataRowsets()
        Dim db As New ZalviRel.clsDBConnection("localhost")
        Assert.Equal("Sales", db.getDatabases().Rows(0)(0))
        Dim cubes As DataTable = db.getCubes("sales")
        Assert.Equal(New Object() {"Sales", "Sales", "CUBE"}, New Object() {cubes.Rows(0)(0), cubes.Rows(0)(2), cubes.Rows(0)(3)})
        Assert.IsType(Of DateTime)(cubes.Rows(0)(6))
        Assert.Equal("Sales by month, region and product", cubes.Rows(0)(10))
        Dim dims As DataTable = db.getDimensions("Sales", "Sales")
        Assert.Equal("Time,Region,Product,Measures", String.Join(",", dims.Rows.Cast(Of DataRow).Select(Function(r) r(3))))
        Assert.Equal("[Time]", dims.Rows(0)(4))
        Assert.Equal("1,3,3,2", String.Join(",", dims.Rows.Cast(Of DataRow).Select(Function(r) r(8))))
        Assert.Equal("[Region]", db.getHierarchies("Sales", "Sales", "[Region]").Rows(0)("HIERARCHY_UNIQUE_NAME"))
        Dim levels As DataTable = db.getLevels("Sales", "Sales", "[Time]")
        Assert.Equal("[Time].[(All)],[Time].[Year],[Time].[Quarter],[Time].[Month]", String.Join(",", levels.Rows.Cast(Of DataRow).Select(Function(r) r("LEVEL_UNIQUE_NAME"))))
        Dim meas As DataTable = db.getMeasures("Sales", "Sales")
        Assert.Equal("Revenue,Units,Cost", String.Join(",", meas.Rows.Cast(Of DataRow).Select(Function(r) r("MEASURE_CAPTION"))))
        Assert.Equal(1, meas.Rows(0)("MEASURE_AGGREGATOR"))
        Dim props As DataTable = db.getMemberProperties("Sales", "Sales", "[Product]")
        Assert.Equal("[Product].[Item]|Colour", props.Rows(0)("LEVEL_UNIQUE_NAME") & "|" & props.Rows(0)("PROPERTY_NAME"))
        db.CloseConn()
    End Sub

    <Fact>
    Public Sub DBConnection_MembersTopLevelAndTreeOpChildren()
        Dim db As New ZalviRel.clsDBConnection("localhost")
        Dim top As DataTable = db.getMembers("Sales", "Sales", "[Time]", 0, Nothing, Nothing, Nothing, "[Time]")
        Assert.Equal(1, top.Rows.Count)
        Assert.Equal("All Time", top.Rows(0)(8))
        Assert.Equal("[Time].[All Time]", top.Rows(0)("MEMBER_UNIQUE_NAME"))
        Assert.Equal(2, top.Rows(0)("CHILDREN_CARDINALITY"))
        ' As frmMain.ShowLevelMembers asks: the clicked member's level, level name and TREE_OP 1.
        Dim years As DataTable = db.getMembers("Sales", "Sales", "[Time]", 0, "[Time].[(All)]", "[time].[all time]", "1", Nothing)
        Assert.Equal("2023,2024", String.Join(",", years.Rows.Cast(Of DataRow).Select(Function(r) r("MEMBER_CAPTION"))))
        Dim quarters As DataTable = db.getMembers("Sales", "Sales", "[Time]", 1, "[Time].[Year]", "[Time].[2024]", "1", Nothing)
        Assert.Equal("[Time].[2024].[Q1],[Time].[2024].[Q2],[Time].[2024].[Q3],[Time].[2024].[Q4]", String.Join(",", quarters.Rows.Cast(Of DataRow).Select(Function(r) r("MEMBER_UNIQUE_NAME"))))
        Assert.Equal(2, quarters.Rows(0)("LEVEL_NUMBER"))
        Dim measures As DataTable = db.getMembers("Sales", "Sales", "[Measures]", 0, Nothing, Nothing, Nothing, Nothing)
        Assert.Equal("[Measures].[Revenue],[Measures].[Units],[Measures].[Cost]", String.Join(",", measures.Rows.Cast(Of DataRow).Select(Function(r) r("MEMBER_UNIQUE_NAME"))))
        db.CloseConn()
    End Sub

    <Fact>
    Public Sub DBConnection_UnknownServerOrCatalogRaises()
        Assert.ThrowsAny(Of Exception)(Sub() Call New ZalviRel.clsDBConnection("nosuchserver").getDatabases())
        Assert.ThrowsAny(Of Exception)(Sub() Call New ZalviRel.clsDBConnection("localhost").getCubes("NoSuchCatalog"))
        Assert.ThrowsAny(Of Exception)(Sub() Call New ZalviRel.clsDBConnection("localhost").getDimensions("NoSuchCatalog", "Sales"))
        Assert.ThrowsAny(Of Exception)(Sub() Run("select from [sales]", "Data Source=localhost;Initial Catalog=Nope"))
    End Sub

    ' ---------------------------------------------------------------- clsFunctions

    Const TwoDimRows As String = "select {[measures].[revenue],[measures].[units]} on columns, crossjoin({[time].[all time].children},{[product].[tools],[product].[tools].[saw]}) on rows from [sales]"

    <Fact>
    Public Sub Functions_ExpandListsRowMembers()
        Dim sLabels As String = "", sValues As String = "", sBase As String = "", sExp As String = "", n As Integer
        Call New DataCompass.clsFunctions().parseMDX4Dims_Expand("localhost", "Sales", TwoDimRows, sLabels, sValues, sBase, n, sExp)
        Assert.Equal("2023,2024,Tools,Saw", sLabels)
        Assert.Equal("[Time].[2023],[Time].[2024],[Product].[Tools],[Product].[Tools].[Saw]", sValues)
        Assert.Equal("0,0,1,1", sBase)
        Assert.Equal("1,1,1,0", sExp)
        Assert.Equal(2, n)
    End Sub

    <Fact>
    Public Sub Functions_EliminateListsRowsAndSortListsColumns()
        Dim sLabels As String = "", sValues As String = "", sBase As String = ""
        Dim f As New DataCompass.clsFunctions()
        f.parseMDX4Dims_Eliminate(TwoDimRows, sLabels, sValues, sBase, Conn)
        Assert.Equal("2023,2024,Tools,Saw|0,0,1,1", sLabels & "|" & sBase)
        sLabels = "" : sValues = "" : sBase = ""
        f.parseMDX4Dims_Sort(TwoDimRows, sLabels, sValues, sBase, "Datasource=localhost; Provider=msolap; Initial Catalog=Sales;")
        Assert.Equal("Revenue,Units|[Measures].[Revenue],[Measures].[Units]|0,0", sLabels & "|" & sValues & "|" & sBase)
    End Sub

    <Fact>
    Public Sub Functions_DrillDownSplitsSets()
        Dim sMdx As String = "crossjoin({[time].[2023]},{[product].[tools],[product].[garden]})"
        Dim s1 As String = "", s2 As String = ""
        Dim f As New DataCompass.clsFunctions()
        f.parseDim_DrillDown(sMdx, s1)
        f.parseDim_DrillDown(sMdx, s2)
        Assert.Equal("[time].[2023]|[product].[tools],[product].[garden]|", s1 & "|" & s2 & "|" & sMdx)
    End Sub

    ' ---------------------------------------------------------------- engine rules

    <Fact>
    Public Sub Cells_AggregateFactsAtEveryLevel()
        Dim cs As CellSet = Run("select {[measures].[revenue],[measures].[units]} on columns, {[region].[all regions],[region].[east],[region].[west].[bayview]} on rows from [sales] where ([time].[2024].[q2])")
        Assert.Equal("All Regions,East,Bayview", Captions(cs, 1))
        Assert.Equal(FactSum("Revenue", "Time=2024/Q2"), cs(0, 0).Value)
        Assert.Equal(FactSum("Revenue", "Time=2024/Q2", "Region=East"), cs(0, 1).Value)
        Assert.Equal(FactSum("Units", "Time=2024/Q2", "Region=West/Bayview"), cs(1, 2).Value)
        Assert.Equal(CDbl(FactSum("Revenue", "Time=2024/Q2")).ToString("$#,##0.00"), cs(0, 0).FormattedValue)
        ' Bayview has no 2023 facts: an empty cell.
        Dim empty As CellSet = Run("select {[measures].[cost]} on columns, {[region].[bayview]} on rows from [sales] where [time].[2023]")
        Assert.Null(empty(0, 0).Value)
        Assert.Equal("", empty(0, 0).FormattedValue)
    End Sub

    <Fact>
    Public Sub Cells_CountMinMaxAvgAggregators()
        Dim sFile As String = Path.Combine(Path.GetTempPath(), "olap_aggr_" & Guid.NewGuid.ToString("N") & ".cub")
        File.WriteAllLines(sFile, {"cube | Shop", "dimension | Item | other | All Items | Item",
            "measure | N | count | 0", "measure | Low | min | 0.0", "measure | High | max | 0.0", "measure | Mean | avg | 0.00",
            "facts | Item | N | Low | High | Mean", "A | 1 | 5 | 5 | 5", "A | 1 | 2 | 2 | 2", "B | 1 | 9 | 9 |"})
        Try
            Dim cs As CellSet = Run("select {[measures].members} on columns, {[item].[all items], [item].[a]} on rows from [shop]", "Data Source=" & sFile)
            Assert.Equal("3|2.0|9.0|", cs(0, 0).FormattedValue & "|" & cs(1, 0).FormattedValue & "|" & cs(2, 0).FormattedValue & "|")
            Assert.Equal(3.5, cs(3, 0).Value)
            Assert.Equal("2|2.0|5.0|3.50", cs(0, 1).FormattedValue & "|" & cs(1, 1).FormattedValue & "|" & cs(2, 1).FormattedValue & "|" & cs(3, 1).FormattedValue)
        Finally
            File.Delete(sFile)
        End Try
    End Sub

    <Fact>
    Public Sub Sets_DrillChildrenParentAndCrossjoin()
        Dim cs As CellSet = Run("select {[measures].[units]} on columns, crossjoin({[time].[2023].[q3].children},{[product].[garden].children}) on rows from [sales]")
        Assert.Equal(2, cs.Axes(1).Set.Hierarchies.Count)
        Assert.Equal("Jul+Rake,Jul+Hose,Aug+Rake,Aug+Hose,Sep+Rake,Sep+Hose", Captions(cs, 1))
        Assert.Equal(3, cs.Axes(1).Positions(0).Members(0).LevelDepth)
        Assert.Equal(0, cs.Axes(1).Positions(0).Members(0).ChildCount)
        Assert.Equal(FactSum("Units", "Time=2023/Q3/Aug", "Product=Garden/Hose"), cs(0, 3).Value)
        Dim up As CellSet = Run("select {[measures].[units]} on columns, {[time].[2023].[q3].[aug].parent} on rows from [sales]")
        Assert.Equal("[Time].[2023].[Q3]", up.Axes(1).Positions(0).Members(0).UniqueName)
    End Sub

    <Fact>
    Public Sub Sets_OrderTopCountBottomCount()
        Dim byDesc As CellSet = Run("select {[measures].[revenue]} on columns, order({[product].[tools].children,[product].[garden].children},[measures].[revenue], desc) on rows from [sales]")
        Dim v() As Double = RowValues(byDesc)
        Assert.Equal(5, v.Length)
        Assert.Equal(v.OrderByDescending(Function(x) x).ToArray, v)
        Dim top As CellSet = Run("select {[measures].[revenue]} on columns, topcount({[product].[tools].children,[product].[garden].children},2,[measures].[revenue]) on rows from [sales]")
        Assert.Equal(Captions(byDesc, 1).Split(","c).Take(2), Captions(top, 1).Split(","c))
        Dim bottom As CellSet = Run("select {[measures].[revenue]} on columns, bottomcount({[product].[tools].children,[product].[garden].children},1,[measures].[revenue]) on rows from [sales]")
        Assert.Equal(Captions(byDesc, 1).Split(","c).Last, Captions(bottom, 1))
    End Sub

    <Fact>
    Public Sub Sets_FilterExceptTopPercentTopSum()
        Dim sAll As String = "{[time].[2024].children}"
        Dim all As CellSet = Run("select {[measures].[units]} on columns, " & sAll & " on rows from [sales]")
        Dim v() As Double = RowValues(all)
        Dim lo As Double = v.Min + 1, hi As Double = v.Max
        Dim filt As CellSet = Run("select {[measures].[units]} on columns, filter(" & sAll & ",[measures].[units] > " & lo & " and [measures].[units] < " & hi & ") on rows from [sales]")
        Assert.Equal(v.Where(Function(x) x > lo AndAlso x < hi).ToArray, RowValues(filt))
        Dim exc As CellSet = Run("select {[measures].[units]} on columns, except(" & sAll & ",filter(" & sAll & ",[measures].[units] > " & lo & ")) on rows from [sales]")
        Assert.Equal(v.Where(Function(x) Not x > lo).ToArray, RowValues(exc))
        ' TopPercent 50 takes the largest until half of the total is reached; TopSum the same with a sum.
        Dim pct As CellSet = Run("select {[measures].[units]} on columns, toppercent(" & sAll & ",50,[measures].[units]) on rows from [sales]")
        Dim p() As Double = RowValues(pct)
        Assert.True(p.Sum >= v.Sum / 2 AndAlso p.Sum - p.Last < v.Sum / 2)
        Dim tsum As CellSet = Run("select {[measures].[units]} on columns, bottomsum(" & sAll & "," & v.Min & ",[measures].[units]) on rows from [sales]")
        Assert.Equal(New Double() {v.Min}, RowValues(tsum))
    End Sub

    <Fact>
    Public Sub Query_CalculatedMemberNonEmptyAndSelectFrom()
        Dim cs As CellSet = Run("with member [measures].[margin] as '[measures].[revenue]-[measures].[cost]' member [measures].[price] as '[measures].[revenue]/[measures].[units]', format_string = '0.00' select {[measures].[margin],[measures].[price]} on columns, non empty ({[region].[west].children}) on rows from [sales] where ([time].[2023])")
        Assert.Equal("Hillcrest", Captions(cs, 1))
        Assert.Equal(CDbl(FactSum("Revenue", "Time=2023", "Region=West/Hillcrest")) - CDbl(FactSum("Cost", "Time=2023", "Region=West/Hillcrest")), CDbl(cs(0, 0).Value), 6)
        Dim price As Double = CDbl(FactSum("Revenue", "Time=2023", "Region=West/Hillcrest")) / CDbl(FactSum("Units", "Time=2023", "Region=West/Hillcrest"))
        Assert.Equal(price.ToString("0.00"), cs(1, 0).FormattedValue)
        Dim total As CellSet = Run("SELECT FROM [Sales]")
        Assert.Equal(FactSum("Revenue"), total(0).Value)
    End Sub

    ' ---------------------------------------------------------------- local cubes

    <Fact>
    Public Sub GlobalCube_GivesTheSameCellsAsTheServer()
        Dim sFile As String = Path.Combine(Path.GetTempPath(), "olap_copy_" & Guid.NewGuid.ToString("N") & ".cub")
        Try
            Dim c As New AdomdConnection(Conn)
            c.Open()
            Dim cmd As AdomdCommand = c.CreateCommand()
            cmd.CommandText = "CREATE GLOBAL CUBE [Sales] Storage '" & sFile & "' FROM [Sales] ( MEASURE [Sales].[Revenue], MEASURE [Sales].[Units], DIMENSION [Sales].[Time], DIMENSION [Sales].[Product],)"
            cmd.ExecuteNonQuery()
            c.Close()
            Dim sQuery As String = "select non empty ({[measures].[revenue],[measures].[units]}) on columns, crossjoin({[time].[2024].children},{[product].[all products].children}) on rows from [sales]"
            Dim server As CellSet = Run(sQuery)
            Dim local As CellSet = Run(sQuery, "Data Source=" & sFile & ";Initial Catalog=" & Path.GetFileNameWithoutExtension(sFile))
            Assert.Equal(Captions(server, 1), Captions(local, 1))
            For i As Integer = 0 To 1
                For j As Integer = 0 To server.Axes(1).Positions.Count - 1
                    Assert.Equal(server(i, j).FormattedValue, local(i, j).FormattedValue)
                Next
            Next
            Dim db As New ZalviRel.clsDBConnection(sFile)
            Assert.Equal("Time,Product,Measures", String.Join(",", db.getDimensions(Path.GetFileNameWithoutExtension(sFile), "Sales").Rows.Cast(Of DataRow).Select(Function(r) r(3))))
        Finally
            File.Delete(sFile)
        End Try
    End Sub

End Class
