' Stand-in for the OLAP server itself and its provider's connection: a Data Source is an
' existing .cub file (a local cube: one catalog named after the file, one cube) or a server,
' which is a folder under the root that the setting DC_OLAP_ROOT names; its subfolders are
' catalogs, each holding cube files (*.cub). Gives the schema rowsets in the OLE DB for OLAP
' column order, runs SELECT statements and CREATE GLOBAL CUBE.
Imports System.IO
Imports System.Data
Imports System.Collections.Generic
Imports System.Linq

Namespace OlapEngine

    Public Class DataSource
        Public Const RootSetting As String = "DC_OLAP_ROOT"

        ' The server's folder, or Nothing for a local cube file.
        Public ReadOnly ServerFolder As String
        ' The local cube file, or Nothing for a server.
        Public ReadOnly CubeFile As String
        Private sCatalog As String

        Private Sub New(ByVal sFolder As String, ByVal sFile As String)
            ServerFolder = sFolder
            CubeFile = sFile
        End Sub

        ' Keys are lower case and without spaces ("datasource", "initialcatalog"); a value may be
        ' quoted ("..." or '...', the quote doubled inside), and then holds semicolons too.
        Public Shared Function ParseConnectionString(ByVal s As String) As Dictionary(Of String, String)
            Dim d As New Dictionary(Of String, String)
            Dim b As New System.Data.Common.DbConnectionStringBuilder()
            b.ConnectionString = If(s, "")
            For Each sKey As String In b.Keys
                d(sKey.Replace(" ", "").ToLowerInvariant) = CStr(b(sKey))
            Next
            Return d
        End Function

        ' Opens the Data Source of a connection string; fails for a server, file or catalog that
        ' does not exist.
        Public Shared Function Open(ByVal sConnectionString As String) As DataSource
            Dim cs As Dictionary(Of String, String) = ParseConnectionString(sConnectionString)
            Dim sSource As String = ""
            If Not cs.TryGetValue("datasource", sSource) Then cs.TryGetValue("location", sSource)
            Dim ds As DataSource = OpenSource(sSource)
            Dim sCat As String = ""
            If cs.TryGetValue("initialcatalog", sCat) AndAlso sCat <> "" Then ds.Catalog = sCat
            Return ds
        End Function

        Public Shared Function OpenSource(ByVal sSource As String) As DataSource
            sSource = If(sSource, "").Trim.Replace("\\", "\")
            If sSource = "" Then Throw New OlapException("No Data Source given")
            If sSource.EndsWith(".cub", StringComparison.OrdinalIgnoreCase) Then
                Dim sFile As String = LocalPath(sSource)
                If Not File.Exists(sFile) Then Throw New OlapException("Cube file not found: " & sSource)
                Return New DataSource(Nothing, Path.GetFullPath(sFile))
            End If
            Dim sRoot As String = Environment.GetEnvironmentVariable(RootSetting)
            If sRoot = "" OrElse Not Directory.Exists(sRoot) Then Throw New OlapException("The OLAP root (" & RootSetting & ") is not set or not found")
            Dim sFolder As String = FindEntry(Directory.GetDirectories(sRoot), sSource)
            If sFolder Is Nothing Then Throw New OlapException("Cannot connect to the server '" & sSource & "'")
            Return New DataSource(sFolder, Nothing)
        End Function

        ' A path given with Windows separators works here too.
        Public Shared Function LocalPath(ByVal s As String) As String
            If Path.DirectorySeparatorChar = "/"c Then Return s.Replace("\", "/")
            Return s
        End Function

        Private Shared Function FindEntry(ByVal entries() As String, ByVal sName As String) As String
            Return entries.FirstOrDefault(Function(e) String.Equals(Path.GetFileName(e), sName, StringComparison.OrdinalIgnoreCase))
        End Function

        ' ---------------------------------------------------------------- catalogs and cubes

        Public Function CatalogNames() As List(Of String)
            If CubeFile IsNot Nothing Then Return New List(Of String)({Path.GetFileNameWithoutExtension(CubeFile)})
            Return Directory.GetDirectories(ServerFolder).Select(Function(d) Path.GetFileName(d)).OrderBy(Function(n) n, StringComparer.OrdinalIgnoreCase).ToList
        End Function

        ' The current catalog: the one set, or else the first.
        Public Property Catalog() As String
            Get
                If sCatalog Is Nothing Then
                    Dim names As List(Of String) = CatalogNames()
                    If names.Count = 0 Then Throw New OlapException("The server has no catalog")
                    sCatalog = names(0)
                End If
                Return sCatalog
            End Get
            Set(ByVal value As String)
                sCatalog = CanonicalCatalog(value)
            End Set
        End Property

        Private Function CanonicalCatalog(ByVal sName As String) As String
            Dim s As String = CatalogNames().Find(Function(n) String.Equals(n, If(sName, "").Trim, StringComparison.OrdinalIgnoreCase))
            If s Is Nothing Then Throw New OlapException("The catalog '" & sName & "' does not exist")
            Return s
        End Function

        Public Function Cubes(Optional ByVal sCatalogName As String = Nothing) As List(Of Cube)
            If CubeFile IsNot Nothing Then
                CanonicalCatalog(If(sCatalogName, Catalog))
                Return New List(Of Cube)({Cube.Load(CubeFile)})
            End If
            Dim sDir As String = Path.Combine(ServerFolder, If(sCatalogName Is Nothing, Catalog, CanonicalCatalog(sCatalogName)))
            Return Directory.GetFiles(sDir, "*.cub").OrderBy(Function(f) f, StringComparer.Ordinal).Select(Function(f) Cube.Load(f)).ToList
        End Function

        Public Function FindCube(ByVal sName As String, Optional ByVal sCatalogName As String = Nothing) As Cube
            sName = sName.Trim.Trim("["c, "]"c)
            Dim c As Cube = Cubes(sCatalogName).Find(Function(x) String.Equals(x.Name, sName, StringComparison.OrdinalIgnoreCase))
            If c Is Nothing Then Throw New OlapException("The cube '" & sName & "' does not exist")
            Return c
        End Function

        ' ---------------------------------------------------------------- statements

        ' Runs a SELECT and gives its axes and cells.
        Public Function Execute(ByVal sMdx As String) As MdxResult
            Dim p As New MdxParser(sMdx)
            If p.IsWord("create") Then Throw New OlapException("CREATE GLOBAL CUBE returns no cells")
            Dim withs As New List(Of String())
            If p.Accept("with") Then
                ' Only WITH MEMBER definitions are read in this stub. MDX also allows WITH SET,
                ' which is not parsed here, so such a query stops at the Expect("select") error
                ' below.
                Do While p.Accept("member")
                    Dim sName As String = MdxParser.NameText(p.ParseExpr())
                    p.Expect("as")
                    Dim t As String = p.Take()
                    If Not t.StartsWith("'") Then Throw New OlapException("Expected a quoted formula after AS")
                    Dim sFormat As String = ""
                    Do While p.Peek() = "," AndAlso Not p.IsWord("member", 1)
                        p.Take()
                        Dim sProp As String = p.Take().ToLowerInvariant
                        p.Expect("=")
                        Dim v As String = p.Take()
                        ' Calculated member properties other than FORMAT_STRING, such as
                        ' SOLVE_ORDER, are read and then dropped in this stub. MDX uses
                        ' SOLVE_ORDER to decide which calculation wins where calculated members
                        ' cross.
                        If sProp = "format_string" Then sFormat = v.Trim("'"c)
                    Loop
                    p.Accept(",")
                    withs.Add(New String() {sName, t.Substring(1, t.Length - 2), sFormat})
                Loop
            End If
            p.Expect("select")
            Dim axes As New SortedDictionary(Of Integer, MdxNode)
            Dim nonEmpty As New Dictionary(Of Integer, Boolean)
            Do Until p.IsWord("from")
                Dim bNonEmpty As Boolean = False
                If p.IsWord("non") AndAlso p.IsWord("empty", 1) Then
                    p.Take()
                    p.Take()
                    bNonEmpty = True
                End If
                Dim setNode As MdxNode = p.ParseExpr()
                p.Expect("on")
                Dim sAxis As String = p.Take().ToLowerInvariant
                Dim iAxis As Integer = Array.IndexOf(New String() {"columns", "rows", "pages", "sections", "chapters"}, sAxis)
                If sAxis = "axis" Then
                    p.Expect("(")
                    iAxis = CInt(p.Take())
                    p.Expect(")")
                ElseIf iAxis < 0 AndAlso IsNumeric(sAxis) Then
                    iAxis = CInt(sAxis)
                End If
                If iAxis < 0 OrElse axes.ContainsKey(iAxis) Then Throw New OlapException("Bad axis " & sAxis)
                axes(iAxis) = setNode
                nonEmpty(iAxis) = bNonEmpty
                If Not p.Accept(",") Then Exit Do
            Loop
            If axes.Count > 0 AndAlso axes.Keys.Last <> axes.Count - 1 Then Throw New OlapException("Axes must follow one another from COLUMNS on")
            p.Expect("from")
            Dim c As Cube = FindCube(p.Take())
            Dim q As New MdxQuery(c)
            For Each w As String() In withs
                q.AddCalculatedMember(w(0), w(1), w(2))
            Next
            If p.Accept("where") Then q.SetSlicer(p.ParseExpr())
            If Not p.AtEnd Then Throw New OlapException("Unexpected " & p.Peek())
            Return q.Run(axes.Values.ToList, axes.Keys.Select(Function(k) nonEmpty(k)).ToList)
        End Function

        ' Runs CREATE GLOBAL CUBE [name] STORAGE 'path' FROM [cube] (MEASURE [c].[m], DIMENSION [c].[d], ...).
        Public Function ExecuteNonQuery(ByVal sMdx As String) As Integer
            Dim p As New MdxParser(sMdx)
            p.Expect("create")
            p.Accept("global")
            p.Expect("cube")
            Dim sName As String = p.Take().Trim("["c, "]"c)
            p.Expect("storage")
            Dim sPath As String = p.Take().Trim("'"c)
            p.Expect("from")
            Dim src As Cube = FindCube(p.Take())
            Dim measures As New List(Of String)
            Dim dims As New List(Of String)
            p.Expect("(")
            Do Until p.Accept(")")
                If p.Accept(",") Then Continue Do
                Dim sKind As String = p.Take().ToLowerInvariant
                Dim n As MdxNode = p.ParseExpr()
                Dim sLast As String = n.Parts(n.Parts.Count - 1).TrimStart("!"c)
                If sKind = "measure" Then
                    If src.FindMeasure(sLast) Is Nothing Then Throw New OlapException("Unknown measure " & sLast)
                    measures.Add(sLast)
                ElseIf sKind = "dimension" Then
                    If src.FindDimension(sLast) Is Nothing Then Throw New OlapException("Unknown dimension " & sLast)
                    dims.Add(sLast)
                    ' A list of levels after a dimension is accepted; whole dimensions are copied.
                    If p.Peek() = "(" Then
                        Do Until p.Take() = ")"
                        Loop
                    End If
                Else
                    Throw New OlapException("Expected MEASURE or DIMENSION but found " & sKind)
                End If
            Loop
            src.Save(LocalPath(sPath), sName, measures, dims)
            Return 0
        End Function

        ' ---------------------------------------------------------------- schema rowsets

        Private Shared ReadOnly Columns As New Dictionary(Of String, String) From {
            {"CATALOGS", "CATALOG_NAME DESCRIPTION ROLES DATE_MODIFIED"},
            {"CUBES", "CATALOG_NAME SCHEMA_NAME CUBE_NAME CUBE_TYPE CUBE_GUID CREATED_ON LAST_SCHEMA_UPDATE SCHEMA_UPDATED_BY LAST_DATA_UPDATE DATA_UPDATED_BY DESCRIPTION"},
            {"DIMENSIONS", "CATALOG_NAME SCHEMA_NAME CUBE_NAME DIMENSION_NAME DIMENSION_UNIQUE_NAME DIMENSION_GUID DIMENSION_CAPTION DIMENSION_ORDINAL DIMENSION_TYPE DIMENSION_CARDINALITY DEFAULT_HIERARCHY DESCRIPTION"},
            {"HIERARCHIES", "CATALOG_NAME SCHEMA_NAME CUBE_NAME DIMENSION_UNIQUE_NAME HIERARCHY_NAME HIERARCHY_UNIQUE_NAME HIERARCHY_GUID HIERARCHY_CAPTION DIMENSION_TYPE HIERARCHY_CARDINALITY DEFAULT_MEMBER ALL_MEMBER DESCRIPTION"},
            {"LEVELS", "CATALOG_NAME SCHEMA_NAME CUBE_NAME DIMENSION_UNIQUE_NAME HIERARCHY_UNIQUE_NAME LEVEL_NAME LEVEL_UNIQUE_NAME LEVEL_GUID LEVEL_CAPTION LEVEL_NUMBER LEVEL_CARDINALITY LEVEL_TYPE DESCRIPTION"},
            {"MEMBERS", "CATALOG_NAME SCHEMA_NAME CUBE_NAME DIMENSION_UNIQUE_NAME HIERARCHY_UNIQUE_NAME LEVEL_UNIQUE_NAME LEVEL_NUMBER MEMBER_ORDINAL MEMBER_NAME MEMBER_UNIQUE_NAME MEMBER_TYPE MEMBER_GUID MEMBER_CAPTION CHILDREN_CARDINALITY PARENT_LEVEL PARENT_UNIQUE_NAME PARENT_COUNT DESCRIPTION"},
            {"MEASURES", "CATALOG_NAME SCHEMA_NAME CUBE_NAME MEASURE_NAME MEASURE_UNIQUE_NAME MEASURE_CAPTION MEASURE_GUID MEASURE_AGGREGATOR DATA_TYPE NUMERIC_PRECISION NUMERIC_SCALE MEASURE_UNITS DESCRIPTION EXPRESSION DEFAULT_FORMAT_STRING"},
            {"PROPERTIES", "CATALOG_NAME SCHEMA_NAME CUBE_NAME DIMENSION_UNIQUE_NAME HIERARCHY_UNIQUE_NAME LEVEL_UNIQUE_NAME MEMBER_UNIQUE_NAME PROPERTY_TYPE PROPERTY_NAME PROPERTY_CAPTION DATA_TYPE CHARACTER_MAXIMUM_LENGTH CHARACTER_OCTET_LENGTH NUMERIC_PRECISION NUMERIC_SCALE DESCRIPTION"}}

        ' Restriction columns, by position, as the OLE DB for OLAP rowsets define them.
        Private Shared ReadOnly RestrictionColumns As New Dictionary(Of String, String) From {
            {"CATALOGS", "CATALOG_NAME"},
            {"CUBES", "CATALOG_NAME SCHEMA_NAME CUBE_NAME"},
            {"DIMENSIONS", "CATALOG_NAME SCHEMA_NAME CUBE_NAME DIMENSION_NAME DIMENSION_UNIQUE_NAME"},
            {"HIERARCHIES", "CATALOG_NAME SCHEMA_NAME CUBE_NAME DIMENSION_UNIQUE_NAME HIERARCHY_NAME HIERARCHY_UNIQUE_NAME"},
            {"LEVELS", "CATALOG_NAME SCHEMA_NAME CUBE_NAME DIMENSION_UNIQUE_NAME HIERARCHY_UNIQUE_NAME LEVEL_NAME LEVEL_UNIQUE_NAME"},
            {"MEMBERS", "CATALOG_NAME SCHEMA_NAME CUBE_NAME DIMENSION_UNIQUE_NAME HIERARCHY_UNIQUE_NAME LEVEL_UNIQUE_NAME LEVEL_NUMBER MEMBER_NAME MEMBER_UNIQUE_NAME MEMBER_CAPTION MEMBER_TYPE TREE_OP"},
            {"MEASURES", "CATALOG_NAME SCHEMA_NAME CUBE_NAME MEASURE_NAME MEASURE_UNIQUE_NAME"},
            {"PROPERTIES", "CATALOG_NAME SCHEMA_NAME CUBE_NAME DIMENSION_UNIQUE_NAME HIERARCHY_UNIQUE_NAME LEVEL_UNIQUE_NAME MEMBER_UNIQUE_NAME PROPERTY_NAME PROPERTY_TYPE"}}

        Private Shared ReadOnly IntColumns As String() = {"DIMENSION_ORDINAL", "DIMENSION_TYPE", "DIMENSION_CARDINALITY", "HIERARCHY_CARDINALITY", "LEVEL_NUMBER", "LEVEL_CARDINALITY", "LEVEL_TYPE", "MEMBER_ORDINAL", "MEMBER_TYPE", "CHILDREN_CARDINALITY", "PARENT_LEVEL", "PARENT_COUNT", "MEASURE_AGGREGATOR", "DATA_TYPE", "NUMERIC_PRECISION", "NUMERIC_SCALE", "PROPERTY_TYPE", "CHARACTER_MAXIMUM_LENGTH", "CHARACTER_OCTET_LENGTH"}

        Private Shared Function NewTable(ByVal sRowset As String) As DataTable
            Dim t As New DataTable(sRowset)
            For Each sCol As String In Columns(sRowset).Split(" "c)
                Dim type As Type = GetType(String)
                If IntColumns.Contains(sCol) Then type = GetType(Integer)
                If sCol.StartsWith("DATE_") OrElse sCol.StartsWith("LAST_") OrElse sCol = "CREATED_ON" Then type = GetType(DateTime)
                If sCol.EndsWith("_GUID") Then type = GetType(Guid)
                t.Columns.Add(sCol, type)
            Next
            Return t
        End Function

        Private Shared Function AddRow(ByVal t As DataTable, ByVal ParamArray values() As Object) As DataRow
            Dim r As DataRow = t.NewRow
            For i As Integer = 0 To values.Length - 2 Step 2
                r(CStr(values(i))) = If(values(i + 1), DBNull.Value)
            Next
            t.Rows.Add(r)
            Return r
        End Function

        ' One schema rowset (CATALOGS, CUBES, DIMENSIONS, HIERARCHIES, LEVELS, MEMBERS, MEASURES,
        ' PROPERTIES) narrowed by restrictions given by position; Nothing or "" leaves a column
        ' free. A catalog that does not exist is an error. MEMBERS with TREE_OP gives the
        ' relatives (1 children, 2 siblings, 4 parent, 8 self, 16 descendants, 32 ancestors) of
        ' the members that the other restrictions name.
        Public Function GetSchema(ByVal sRowset As String, ByVal restrictions() As Object) As DataTable
            sRowset = sRowset.ToUpperInvariant
            If Not Columns.ContainsKey(sRowset) Then Throw New OlapException("Unknown schema rowset " & sRowset)
            Dim rNames() As String = RestrictionColumns(sRowset).Split(" "c)
            Dim given As New Dictionary(Of String, String)
            If restrictions IsNot Nothing Then
                For i As Integer = 0 To Math.Min(restrictions.Length, rNames.Length) - 1
                    If restrictions(i) IsNot Nothing AndAlso Not IsDBNull(restrictions(i)) AndAlso CStr(restrictions(i)) <> "" Then given(rNames(i)) = CStr(restrictions(i))
                Next
            End If
            Dim t As DataTable = NewTable(sRowset)
            If sRowset = "CATALOGS" Then
                For Each sName As String In CatalogNames()
                    Dim dt As DateTime = If(CubeFile IsNot Nothing, File.GetLastWriteTime(CubeFile), Directory.GetLastWriteTime(Path.Combine(ServerFolder, sName)))
                    AddRow(t, "CATALOG_NAME", sName, "DESCRIPTION", "", "DATE_MODIFIED", dt)
                Next
                Return Narrow(t, given)
            End If
            Dim sCat As String = Nothing
            If given.TryGetValue("CATALOG_NAME", sCat) Then sCat = CanonicalCatalog(sCat) Else sCat = Catalog
            Dim rowMembers As New List(Of CubeMember)
            For Each c As Cube In Cubes(sCat)
                AddCubeRows(t, sRowset, sCat, c, rowMembers)
            Next
            Dim sTreeOp As String = Nothing
            If sRowset = "MEMBERS" AndAlso given.TryGetValue("TREE_OP", sTreeOp) Then
                given.Remove("TREE_OP")
                Dim refs As New List(Of CubeMember)
                For i As Integer = 0 To t.Rows.Count - 1
                    If Matches(t.Rows(i), given) Then refs.Add(rowMembers(i))
                Next
                Dim result As DataTable = NewTable(sRowset)
                For Each m As CubeMember In Relatives(refs, CInt(sTreeOp))
                    MemberRow(result, sCat, m)
                Next
                Return result
            End If
            Return Narrow(t, given)
        End Function

        Private Shared Function Matches(ByVal r As DataRow, ByVal given As Dictionary(Of String, String)) As Boolean
            For Each kv As KeyValuePair(Of String, String) In given
                If r.Table.Columns.Contains(kv.Key) AndAlso Not String.Equals(Convert.ToString(r(kv.Key)), kv.Value, StringComparison.OrdinalIgnoreCase) Then Return False
            Next
            Return True
        End Function

        Private Shared Function Narrow(ByVal t As DataTable, ByVal given As Dictionary(Of String, String)) As DataTable
            For i As Integer = t.Rows.Count - 1 To 0 Step -1
                If Not Matches(t.Rows(i), given) Then t.Rows.RemoveAt(i)
            Next
            Return t
        End Function

        Private Shared Function Relatives(ByVal refs As List(Of CubeMember), ByVal iOp As Integer) As List(Of CubeMember)
            Dim result As New List(Of CubeMember)
            For Each m As CubeMember In refs
                Dim siblings As List(Of CubeMember) = If(m.Parent Is Nothing, m.Dimension.TopMembers, m.Parent.Children)
                If (iOp And 32) <> 0 Then
                    Dim a As CubeMember = m.Parent
                    Do While a IsNot Nothing
                        result.Insert(0, a)
                        a = a.Parent
                    Loop
                End If
                If (iOp And 4) <> 0 AndAlso m.Parent IsNot Nothing Then result.Add(m.Parent)
                If (iOp And 2) <> 0 Then result.AddRange(siblings.Where(Function(x) x IsNot m))
                If (iOp And 8) <> 0 Then result.Add(m)
                If (iOp And 1) <> 0 Then result.AddRange(m.Children)
                If (iOp And 16) <> 0 Then result.AddRange(m.Dimension.AllMembers.Where(Function(x) x IsNot m AndAlso x.IsUnder(m)))
            Next
            Return result
        End Function

        Private Sub AddCubeRows(ByVal t As DataTable, ByVal sRowset As String, ByVal sCat As String, ByVal c As Cube, ByVal rowMembers As List(Of CubeMember))
            Select Case sRowset
                Case "CUBES"
                    AddRow(t, "CATALOG_NAME", sCat, "CUBE_NAME", c.Name, "CUBE_TYPE", "CUBE", "CREATED_ON", c.Updated, "LAST_SCHEMA_UPDATE", c.Updated, "LAST_DATA_UPDATE", c.Updated, "DESCRIPTION", c.Description)
                Case "MEASURES"
                    For Each m As CubeMeasure In c.Measures
                        ' In this stub every measure gets the same fixed DATA_TYPE, whatever its
                        ' values. The OLE DB for OLAP MEASURES rowset reports each measure's own
                        ' data type.
                        AddRow(t, "CATALOG_NAME", sCat, "CUBE_NAME", c.Name, "MEASURE_NAME", m.Name, "MEASURE_UNIQUE_NAME", m.Member.UniqueName, "MEASURE_CAPTION", m.Name, "MEASURE_AGGREGATOR", m.AggregatorCode, "DATA_TYPE", 5, "DEFAULT_FORMAT_STRING", m.FormatString)
                    Next
                Case "MEMBERS"
                    For Each d As CubeDimension In c.Dimensions
                        For Each m As CubeMember In d.AllMembers
                            MemberRow(t, sCat, m)
                            rowMembers.Add(m)
                        Next
                    Next
                Case Else
                    For Each d As CubeDimension In c.Dimensions
                        Select Case sRowset
                            Case "DIMENSIONS"
                                AddRow(t, "CATALOG_NAME", sCat, "CUBE_NAME", c.Name, "DIMENSION_NAME", d.Name, "DIMENSION_UNIQUE_NAME", d.UniqueName, "DIMENSION_CAPTION", d.Name, "DIMENSION_ORDINAL", d.Index, "DIMENSION_TYPE", CInt(d.DimType), "DIMENSION_CARDINALITY", d.AllMembers.Count, "DEFAULT_HIERARCHY", d.UniqueName)
                            Case "HIERARCHIES"
                                ' In this stub each dimension has exactly one hierarchy, which
                                ' reuses the dimension's name and unique name. OLE DB for OLAP
                                ' lets a dimension hold several hierarchies, each with its own row
                                ' and unique name.
                                AddRow(t, "CATALOG_NAME", sCat, "CUBE_NAME", c.Name, "DIMENSION_UNIQUE_NAME", d.UniqueName, "HIERARCHY_NAME", d.Name, "HIERARCHY_UNIQUE_NAME", d.UniqueName, "HIERARCHY_CAPTION", d.Name, "DIMENSION_TYPE", CInt(d.DimType), "HIERARCHY_CARDINALITY", d.AllMembers.Count, "DEFAULT_MEMBER", d.DefaultMember.UniqueName, "ALL_MEMBER", If(d.HasAll, d.DefaultMember.UniqueName, Nothing))
                            Case "LEVELS"
                                For Each l As CubeLevel In d.Levels
                                    AddRow(t, "CATALOG_NAME", sCat, "CUBE_NAME", c.Name, "DIMENSION_UNIQUE_NAME", d.UniqueName, "HIERARCHY_UNIQUE_NAME", d.UniqueName, "LEVEL_NAME", l.Name, "LEVEL_UNIQUE_NAME", l.UniqueName, "LEVEL_CAPTION", l.Name, "LEVEL_NUMBER", l.Number, "LEVEL_CARDINALITY", l.Members.Count, "LEVEL_TYPE", If(l.Number = 0 AndAlso d.HasAll, 1, 0))
                                Next
                            Case "PROPERTIES"
                                For Each l As CubeLevel In d.Levels
                                    For Each sProp As String In l.Members.SelectMany(Function(m) m.Properties.Keys).Distinct(StringComparer.OrdinalIgnoreCase)
                                        AddRow(t, "CATALOG_NAME", sCat, "CUBE_NAME", c.Name, "DIMENSION_UNIQUE_NAME", d.UniqueName, "HIERARCHY_UNIQUE_NAME", d.UniqueName, "LEVEL_UNIQUE_NAME", l.UniqueName, "PROPERTY_TYPE", 1, "PROPERTY_NAME", sProp, "PROPERTY_CAPTION", sProp, "DATA_TYPE", 130)
                                    Next
                                Next
                        End Select
                    Next
            End Select
        End Sub

        Private Shared Sub MemberRow(ByVal t As DataTable, ByVal sCat As String, ByVal m As CubeMember)
            Dim d As CubeDimension = m.Dimension
            Dim iType As Integer = If(m.Measure IsNot Nothing, 3, If(m.IsAll, 2, 1))
            AddRow(t, "CATALOG_NAME", sCat, "CUBE_NAME", d.Cube.Name, "DIMENSION_UNIQUE_NAME", d.UniqueName, "HIERARCHY_UNIQUE_NAME", d.UniqueName, "LEVEL_UNIQUE_NAME", m.Level.UniqueName, "LEVEL_NUMBER", m.Depth, "MEMBER_ORDINAL", m.Ordinal, "MEMBER_NAME", m.Name, "MEMBER_UNIQUE_NAME", m.UniqueName, "MEMBER_TYPE", iType, "MEMBER_CAPTION", m.Caption, "CHILDREN_CARDINALITY", m.Children.Count, "PARENT_LEVEL", If(m.Parent Is Nothing, 0, m.Parent.Depth), "PARENT_UNIQUE_NAME", If(m.Parent Is Nothing, Nothing, m.Parent.UniqueName), "PARENT_COUNT", If(m.Parent Is Nothing, 0, 1))
        End Sub

    End Class

End Namespace
