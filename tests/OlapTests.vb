Imports System.IO
Imports System.Data
Imports System.Linq
Imports Microsoft.AnalysisServices.AdomdClient
Imports Xunit

' Tests of ZalviRel.clsDBConnection and DataCompass.clsFunctions over the OLAP server's stand-in,
' on the sample server stubs/olap/localhost.
Public Class OlapTests

    ''' <summary>
    ''' Connection string for the Sales catalog on localhost. Run uses it by default and the
    ''' Eliminate test passes it as is.
    ''' </summary>
    Const Conn As String = "Provider=MSOLAP;Data Source=localhost;Initial Catalog=Sales;"
    ''' <summary>
    ''' Initialised once, before any instance exists, so every test instance publishes the same
    ''' root.
    ''' </summary>
    Shared ReadOnly Root As String = FindRoot()

    ' Walks up from the test assembly's folder (before xunit's shadow copy) to stubs/olap.
    Private Shared Function FindRoot() As String
        ' CodeBase is a file URI, so it is parsed and LocalPath yields the built assembly's folder
        ' as a plain path.
        Dim d As New DirectoryInfo(Path.GetDirectoryName(New Uri(GetType(OlapTests).Assembly.CodeBase).LocalPath))
        ' Stops at the first folder, starting with the assembly's own, that holds stubs\olap, or
        ' once Parent of the drive root gives Nothing.
        Do Until d Is Nothing OrElse Directory.Exists(Path.Combine(d.FullName, "stubs", "olap"))
            d = d.Parent
        Loop
        ' When no ancestor has the folder, whatever DC_OLAP_ROOT already holds is kept, and that
        ' may itself be Nothing.
        If d Is Nothing Then Return Environment.GetEnvironmentVariable("DC_OLAP_ROOT")
        Return Path.Combine(d.FullName, "stubs", "olap")
    End Function

    Public Sub New()
        ' Each test instance sets this process-wide variable before its test runs. The assembly
        ' attribute runs tests one at a time, so no two tests set it at once.
        Environment.SetEnvironmentVariable("DC_OLAP_ROOT", Root)
    End Sub

    ''' <summary>
    ''' Opens a fresh connection per query and closes it once ExecuteCellSet returns, so the CellSet
    ''' is read after its connection is gone. sConn lets a test aim at another source, such as a
    ''' local cube file.
    ''' </summary>
    Private Shared Function Run(ByVal sMdx As String, Optional ByVal sConn As String = Conn) As CellSet
        Dim c As New AdomdConnection(sConn)
        c.Open()
        Dim cmd As AdomdCommand = c.CreateCommand()
        cmd.CommandText = sMdx
        Dim cs As CellSet = cmd.ExecuteCellSet()
        c.Close()
        Return cs
    End Function

    ''' <summary>
    ''' Joins an axis's positions with commas and each position's member captions with "+". For
    ''' example, a crossjoined row of Q1 and Tools gives "Q1+Tools".
    ''' </summary>
    Private Shared Function Captions(ByVal cs As CellSet, ByVal iAxis As Integer) As String
        Return String.Join(",", cs.Axes(iAxis).Positions.Select(Function(p) String.Join("+", p.Members.Select(Function(m) m.Caption))))
    End Function

    ' ---------------------------------------------------------------- clsDBConnection

    <Fact>
    Public Sub DBConnection_MetadataRowsets()
        ' Built from a server name alone. Each getter returns a schema rowset as a DataTable, read
        ' here by column position or by column name.
        Dim db As New ZalviRel.clsDBConnection("localhost")
        Assert.Equal("Sales", db.getDatabases().Rows(0)(0))
        ' The catalog is given in lower case and the row still reads "Sales", so the catalog
        ' lookup ignores case.
        Dim cubes As DataTable = db.getCubes("sales")
        Assert.Equal(New Object() {"Sales", "Sales", "CUBE"}, New Object() {cubes.Rows(0)(0), cubes.Rows(0)(2), cubes.Rows(0)(3)})
        Assert.IsType(Of DateTime)(cubes.Rows(0)(6))
        Assert.Equal("Sales by month, region and product", cubes.Rows(0)(10))
        Dim dims As DataTable = db.getDimensions("Sales", "Sales")
        ' Column 3 is the dimension name, and Measures comes after the three cube dimensions.
        Assert.Equal("Time,Region,Product,Measures", String.Join(",", dims.Rows.Cast(Of DataRow).Select(Function(r) r(3))))
        Assert.Equal("[Time]", dims.Rows(0)(4))
        ' Column 8 is checked value by value, one per dimension in the same order.
        Assert.Equal("1,3,3,2", String.Join(",", dims.Rows.Cast(Of DataRow).Select(Function(r) r(8))))
        ' The dimension is passed by its unique name, brackets included.
        Assert.Equal("[Region]", db.getHierarchies("Sales", "Sales", "[Region]").Rows(0)("HIERARCHY_UNIQUE_NAME"))
        Dim levels As DataTable = db.getLevels("Sales", "Sales", "[Time]")
        ' Levels come back in depth order, starting at the (All) level.
        Assert.Equal("[Time].[(All)],[Time].[Year],[Time].[Quarter],[Time].[Month]", String.Join(",", levels.Rows.Cast(Of DataRow).Select(Function(r) r("LEVEL_UNIQUE_NAME"))))
        Dim meas As DataTable = db.getMeasures("Sales", "Sales")
        Assert.Equal("Revenue,Units,Cost", String.Join(",", meas.Rows.Cast(Of DataRow).Select(Function(r) r("MEASURE_CAPTION"))))
        Assert.Equal(1, meas.Rows(0)("MEASURE_AGGREGATOR"))
        ' The property row carries the level that owns it, so a caller can tell which level of
        ' Product has Colour.
        Dim props As DataTable = db.getMemberProperties("Sales", "Sales", "[Product]")
        Assert.Equal("[Product].[Item]|Colour", props.Rows(0)("LEVEL_UNIQUE_NAME") & "|" & props.Rows(0)("PROPERTY_NAME"))
        db.CloseConn()
    End Sub

    <Fact>
    Public Sub DBConnection_MembersTopLevelAndTreeOpChildren()
        Dim db As New ZalviRel.clsDBConnection("localhost")
        ' With only the hierarchy given in the last argument, the rowset is the single top member.
        ' Its children cardinality of 2 counts the two years.
        Dim top As DataTable = db.getMembers("Sales", "Sales", "[Time]", 0, Nothing, Nothing, Nothing, "[Time]")
        Assert.Equal(1, top.Rows.Count)
        Assert.Equal("All Time", top.Rows(0)(8))
        Assert.Equal("[Time].[All Time]", top.Rows(0)("MEMBER_UNIQUE_NAME"))
        Assert.Equal(2, top.Rows(0)("CHILDREN_CARDINALITY"))
        ' As frmMain.ShowLevelMembers asks: the clicked member's level, level name and TREE_OP 1.
        Dim years As DataTable = db.getMembers("Sales", "Sales", "[Time]", 0, "[Time].[(All)]", "[time].[all time]", "1", Nothing)
        Assert.Equal("2023,2024", String.Join(",", years.Rows.Cast(Of DataRow).Select(Function(r) r("MEMBER_CAPTION"))))
        ' The children of 2024 are its four quarters, one level deeper. LEVEL_NUMBER is 2, under
        ' Year at 1 and (All) at 0.
        Dim quarters As DataTable = db.getMembers("Sales", "Sales", "[Time]", 1, "[Time].[Year]", "[Time].[2024]", "1", Nothing)
        Assert.Equal("[Time].[2024].[Q1],[Time].[2024].[Q2],[Time].[2024].[Q3],[Time].[2024].[Q4]", String.Join(",", quarters.Rows.Cast(Of DataRow).Select(Function(r) r("MEMBER_UNIQUE_NAME"))))
        Assert.Equal(2, quarters.Rows(0)("LEVEL_NUMBER"))
        ' A level's members, with the level number left at its default.
        Dim years2 As DataTable = db.getMembers("Sales", "Sales", "[Time]", levelUniqueName:="[Time].[Year]")
        Assert.Equal("2023,2024", String.Join(",", years2.Rows.Cast(Of DataRow).Select(Function(r) r("MEMBER_CAPTION"))))
        ' With no restriction on Measures, every measure is listed in cube order.
        Dim measures As DataTable = db.getMembers("Sales", "Sales", "[Measures]", 0, Nothing, Nothing, Nothing, Nothing)
        Assert.Equal("[Measures].[Revenue],[Measures].[Units],[Measures].[Cost]", String.Join(",", measures.Rows.Cast(Of DataRow).Select(Function(r) r("MEMBER_UNIQUE_NAME"))))
        db.CloseConn()
    End Sub

    <Fact>
    Public Sub DBConnection_UnknownServerOrCatalogRaises()
        ' Each case only has to throw some exception, of any type. Call lets a method run straight
        ' on a New expression inside a one-line Sub lambda.
        Assert.ThrowsAny(Of Exception)(Sub() Call New ZalviRel.clsDBConnection("nosuchserver").getDatabases())
        Assert.ThrowsAny(Of Exception)(Sub() Call New ZalviRel.clsDBConnection("localhost").getCubes("NoSuchCatalog"))
        Assert.ThrowsAny(Of Exception)(Sub() Call New ZalviRel.clsDBConnection("localhost").getDimensions("NoSuchCatalog", "Sales"))
        ' Run on a catalog that does not exist must throw as well.
        Assert.ThrowsAny(Of Exception)(Sub() Run("select from [sales]", "Data Source=localhost;Initial Catalog=Nope"))
    End Sub

    ' ---------------------------------------------------------------- clsFunctions

    Const TwoDimRows As String = "select {[measures].[revenue],[measures].[units]} on columns, crossjoin({[time].[all time].children},{[product].[tools],[product].[tools].[saw]}) on rows from [sales]"

    <Fact>
    Public Sub Functions_ExpandListsRowMembers()
        Dim sLabels As String = "", sValues As String = "", sBase As String = "", sExp As String = "", n As Integer
        ' The rows crossjoin is split back into its two sets. Labels and unique names are listed
        ' set by set. sBase gives each member's set index (0 for Time, 1 for Product), and n
        ' counts the sets. sExp has one flag per member, 0 only for Saw.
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
        ' Lists the same row members as Expand, without flags, and takes a whole connection string
        ' instead of server and catalog.
        f.parseMDX4Dims_Eliminate(TwoDimRows, sLabels, sValues, sBase, Conn)
        Assert.Equal("2023,2024,Tools,Saw|0,0,1,1", sLabels & "|" & sBase)
        ' Outputs are emptied before each call, so each assert sees only that call's result.
        sLabels = "" : sValues = "" : sBase = ""
        ' Sort lists the column members instead. This connection string differs in key spelling
        ' and spacing, yet reaches the same catalog.
        f.parseMDX4Dims_Sort(TwoDimRows, sLabels, sValues, sBase, "Datasource=localhost; Provider=msolap; Initial Catalog=Sales;")
        Assert.Equal("Revenue,Units|[Measures].[Revenue],[Measures].[Units]|0,0", sLabels & "|" & sValues & "|" & sBase)
        ' A parent listed after its child is listed too.
        Const ParentLast As String = "select {[time].[2024].[q1],[time].[2024]} on columns, {[product].[tools].[saw],[product].[tools]} on rows from [sales]"
        sLabels = "" : sValues = "" : sBase = ""
        ' Rows stay in query order, so Saw comes before its parent Tools.
        f.parseMDX4Dims_Eliminate(ParentLast, sLabels, sValues, sBase, Conn)
        Assert.Equal("Saw,Tools", sLabels)
        sLabels = "" : sValues = "" : sBase = ""
        ' Columns also keep their written order: Q1, then 2024.
        f.parseMDX4Dims_Sort(ParentLast, sLabels, sValues, sBase, Conn)
        Assert.Equal("Q1,2024", sLabels)
    End Sub

    <Fact>
    Public Sub Functions_DrillDownSplitsSets()
        Dim sMdx As String = "crossjoin({[time].[2023]},{[product].[tools],[product].[garden]})"
        Dim s1 As String = "", s2 As String = ""
        Dim f As New DataCompass.clsFunctions()
        ' Each call takes the first braced set off the front of sMdx by reference. The first call
        ' yields the Time set, the second the Product set, and sMdx is then empty.
        f.parseDim_DrillDown(sMdx, s1)
        f.parseDim_DrillDown(sMdx, s2)
        Assert.Equal("[time].[2023]|[product].[tools],[product].[garden]|", s1 & "|" & s2 & "|" & sMdx)
        ' A set written without braces is taken whole.
        sMdx = "[time].[2023].children"
        ' As with the braced case, sMdx is emptied once its set is taken.
        f.parseDim_DrillDown(sMdx, s1)
        Assert.Equal("[time].[2023].children|", s1 & "|" & sMdx)
    End Sub

    ' ---------------------------------------------------------------- local cubes

    <Fact>
    Public Sub GlobalCube_GivesTheSameCellsAsTheServer()
        ' A GUID in the name keeps each run's cube file apart from leftovers of earlier runs, and
        ' Finally removes it.
        Dim sFile As String = Path.Combine(Path.GetTempPath(), "olap_copy_" & Guid.NewGuid.ToString("N") & ".cub")
        Try
            Dim c As New AdomdConnection(Conn)
            c.Open()
            Dim cmd As AdomdCommand = c.CreateCommand()
            ' Writes a local cube with two of the three measures (Cost left out) and two of the
            ' three dimensions (Region left out). The Storage path becomes the file the local
            ' connection opens.
            cmd.CommandText = "CREATE GLOBAL CUBE [Sales] Storage '" & sFile & "' FROM [Sales] ( MEASURE [Sales].[Revenue], MEASURE [Sales].[Units], DIMENSION [Sales].[Time], DIMENSION [Sales].[Product],)"
            cmd.ExecuteNonQuery()
            c.Close()
            ' The query uses only measures and dimensions copied into the file, so both sources
            ' can answer it.
            Dim sQuery As String = "select non empty ({[measures].[revenue],[measures].[units]}) on columns, crossjoin({[time].[2024].children},{[product].[all products].children}) on rows from [sales]"
            Dim server As CellSet = Run(sQuery)
            ' The local connection takes the file as Data Source and its base name as catalog, the
            ' same pair clsDBConnection uses below.
            Dim local As CellSet = Run(sQuery, "Data Source=" & sFile & ";Initial Catalog=" & Path.GetFileNameWithoutExtension(sFile))
            Assert.Equal(Captions(server, 1), Captions(local, 1))
            ' i runs over the two measure columns and j over every row position, and cells are
            ' compared by their formatted text.
            For i As Integer = 0 To 1
                For j As Integer = 0 To server.Axes(1).Positions.Count - 1
                    Assert.Equal(server(i, j).FormattedValue, local(i, j).FormattedValue)
                Next
            Next
            Dim db As New ZalviRel.clsDBConnection(sFile)
            ' Region is absent because it was not copied, and Measures still comes last.
            Assert.Equal("Time,Product,Measures", String.Join(",", db.getDimensions(Path.GetFileNameWithoutExtension(sFile), "Sales").Rows.Cast(Of DataRow).Select(Function(r) r(3))))
        Finally
            File.Delete(sFile)
        End Try
    End Sub

End Class
