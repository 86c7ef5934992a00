' Stand-in for COM ADOMD (ActiveX Data Objects, Multi-dimensional), which does not exist here.
' Only the members that clsGridActions, STMD_Classes and the tree, grid, exception and cube
' pages call, in their call forms; each hands on to the cube engine in stubs/OlapEngine.
' A connection (ActiveConnection) is a connection string or an open ADODB.Connection.
Imports System.Data
Imports System.Collections.Generic
Imports OlapEngine

Namespace ADOMD

    Friend Module Connections
        ' The Data Source behind an ActiveConnection; a string is opened anew.
        Friend Function SourceOf(ByVal oConnection As Object) As DataSource
            If TypeOf oConnection Is ADODB.Connection Then Return CType(oConnection, ADODB.Connection).Source
            If oConnection Is Nothing OrElse CStr(oConnection) = "" Then Throw New OlapException("No active connection")
            Return DataSource.Open(CStr(oConnection))
        End Function
    End Module

    ' A COM collection: items by position, or by name (case-insensitive) where they have one.
    Public Class NamedCollection(Of T)
        Implements IEnumerable(Of T)
        Protected ReadOnly list As New List(Of T)
        Private ReadOnly keyOf As Func(Of T, String)

        Friend Sub New(ByVal items As IEnumerable(Of T), ByVal key As Func(Of T, String))
            list.AddRange(items)
            keyOf = key
        End Sub

        Public ReadOnly Property Count() As Integer
            Get
                Return list.Count
            End Get
        End Property

        Default Public ReadOnly Property Item(ByVal index As Object) As T
            Get
                If TypeOf index Is String AndAlso keyOf IsNot Nothing Then
                    Dim s As String = CStr(index).Trim.Trim("["c, "]"c)
                    Dim found As T = list.Find(Function(x) String.Equals(keyOf(x), s, StringComparison.OrdinalIgnoreCase))
                    If found Is Nothing Then Throw New OlapException("Item not found in the collection: " & CStr(index))
                    Return found
                End If
                Return list(CInt(index))
            End Get
        End Property

        Public Function GetEnumerator() As IEnumerator(Of T) Implements IEnumerable(Of T).GetEnumerator
            Return list.GetEnumerator
        End Function

        Private Function GetEnumerator1() As System.Collections.IEnumerator Implements System.Collections.IEnumerable.GetEnumerator
            Return list.GetEnumerator
        End Function
    End Class

    Public Class [Property]
        Public ReadOnly Name As String
        Public ReadOnly Value As Object

        Friend Sub New(ByVal sName As String, ByVal oValue As Object)
            Name = sName
            Value = oValue
        End Sub
    End Class

    Public Class Properties
        Inherits NamedCollection(Of [Property])
        Friend Sub New(ByVal items As IEnumerable(Of [Property]))
            MyBase.New(items, Function(p) p.Name)
        End Sub

        ' The columns of a schema rowset's row, in the rowset's order.
        Friend Shared Function OfRow(ByVal r As DataRow) As Properties
            Dim items As New List(Of [Property])
            For Each c As DataColumn In r.Table.Columns
                items.Add(New [Property](c.ColumnName, r(c)))
            Next
            Return New Properties(items)
        End Function
    End Class

    ' ---------------------------------------------------------------- catalog and its objects

    Public Class Catalog
        Private oConn As Object
        Private ds As DataSource
        Private oCubes As CubeDefs

        ' Setting it connects (and fails for a server, file or catalog that does not exist).
        Public Property ActiveConnection() As Object
            Get
                Return oConn
            End Get
            Set(ByVal value As Object)
                ds = SourceOf(value)
                oConn = value
                oCubes = Nothing
            End Set
        End Property

        Public ReadOnly Property Name() As String
            Get
                Return Source.Catalog
            End Get
        End Property

        Public ReadOnly Property CubeDefs() As CubeDefs
            Get
                If oCubes Is Nothing Then
                    Dim items As New List(Of CubeDef)
                    For Each c As Cube In Source.Cubes()
                        items.Add(New CubeDef(Source, c))
                    Next
                    oCubes = New CubeDefs(items)
                End If
                Return oCubes
            End Get
        End Property

        Private ReadOnly Property Source() As DataSource
            Get
                If ds Is Nothing Then Throw New OlapException("The catalog has no active connection")
                Return ds
            End Get
        End Property
    End Class

    ' The creatable class of the Catalog interface.
    Public Class CatalogClass
        Inherits Catalog
    End Class

    Public Class CubeDefs
        Inherits NamedCollection(Of CubeDef)
        Friend Sub New(ByVal items As IEnumerable(Of CubeDef))
            MyBase.New(items, Function(c) c.Name)
        End Sub
    End Class

    Public Class CubeDef
        Private ReadOnly ds As DataSource
        Private ReadOnly c As Cube
        Private oDims As Dimensions

        Friend Sub New(ByVal source As DataSource, ByVal cube As Cube)
            ds = source
            c = cube
        End Sub

        Public ReadOnly Property Name() As String
            Get
                Return c.Name
            End Get
        End Property

        Public ReadOnly Property Description() As String
            Get
                Return c.Description
            End Get
        End Property

        ' The cube's row of the CUBES rowset (CATALOG_NAME, SCHEMA_NAME, CUBE_NAME, CUBE_TYPE, ...).
        Public ReadOnly Property Properties() As Properties
            Get
                Return Properties.OfRow(ds.GetSchema("CUBES", New Object() {ds.Catalog, Nothing, c.Name}).Rows(0))
            End Get
        End Property

        Public ReadOnly Property Dimensions() As Dimensions
            Get
                If oDims Is Nothing Then
                    Dim items As New List(Of Dimension)
                    For Each d As CubeDimension In c.Dimensions
                        items.Add(New Dimension(ds, d))
                    Next
                    oDims = New Dimensions(items)
                End If
                Return oDims
            End Get
        End Property
    End Class

    Public Class Dimensions
        Inherits NamedCollection(Of Dimension)
        Friend Sub New(ByVal items As IEnumerable(Of Dimension))
            MyBase.New(items, Function(d) d.Name)
        End Sub
    End Class

    Public Class Dimension
        Private ReadOnly ds As DataSource
        Private ReadOnly d As CubeDimension

        Friend Sub New(ByVal source As DataSource, ByVal dimension As CubeDimension)
            ds = source
            d = dimension
        End Sub

        Public ReadOnly Property Name() As String
            Get
                Return d.Name
            End Get
        End Property

        Public ReadOnly Property UniqueName() As String
            Get
                Return d.UniqueName
            End Get
        End Property

        Public ReadOnly Property Description() As String
            Get
                ' This stub always returns an empty string, whereas ADOMD returns the description
                ' the provider holds for the dimension.
                Return ""
            End Get
        End Property

        ' The dimension's row of the DIMENSIONS rowset (DIMENSION_TYPE: 1 time, 2 measures, 3 other).
        Public ReadOnly Property Properties() As Properties
            Get
                Return Properties.OfRow(ds.GetSchema("DIMENSIONS", New Object() {ds.Catalog, Nothing, d.Cube.Name, d.Name}).Rows(0))
            End Get
        End Property

        ' One hierarchy for each dimension.
        Public ReadOnly Property Hierarchies() As Hierarchies
            Get
                ' ADOMD lists every hierarchy a dimension has, but this stub always returns
                ' exactly one, named after the dimension.
                Return New Hierarchies(New Hierarchy() {New Hierarchy(d)})
            End Get
        End Property
    End Class

    Public Class Hierarchies
        Inherits NamedCollection(Of Hierarchy)
        Friend Sub New(ByVal items As IEnumerable(Of Hierarchy))
            MyBase.New(items, Function(h) h.Name)
        End Sub
    End Class

    Public Class Hierarchy
        Private ReadOnly d As CubeDimension

        Friend Sub New(ByVal dimension As CubeDimension)
            d = dimension
        End Sub

        Public ReadOnly Property Name() As String
            Get
                Return d.Name
            End Get
        End Property

        Public ReadOnly Property UniqueName() As String
            Get
                Return d.UniqueName
            End Get
        End Property

        Public ReadOnly Property Levels() As Levels
            Get
                Dim items As New List(Of Level)
                For Each l As CubeLevel In d.Levels
                    items.Add(New Level(l))
                Next
                Return New Levels(items)
            End Get
        End Property
    End Class

    Public Class Levels
        Inherits NamedCollection(Of Level)
        Friend Sub New(ByVal items As IEnumerable(Of Level))
            MyBase.New(items, Function(l) l.Name)
        End Sub
    End Class

    Public Class Level
        Private ReadOnly l As CubeLevel

        Friend Sub New(ByVal level As CubeLevel)
            l = level
        End Sub

        Public ReadOnly Property Name() As String
            Get
                Return l.Name
            End Get
        End Property

        Public ReadOnly Property UniqueName() As String
            Get
                Return l.UniqueName
            End Get
        End Property

        Public ReadOnly Property Description() As String
            Get
                ' This stub always returns an empty string, whereas ADOMD returns the level's
                ' description from the provider.
                Return ""
            End Get
        End Property

        Public ReadOnly Property Members() As Members
            Get
                Return Members.Of(l.Members())
            End Get
        End Property
    End Class

    Public Class Members
        Inherits NamedCollection(Of Member)
        Friend Sub New(ByVal items As IEnumerable(Of Member))
            MyBase.New(items, Function(m) m.Name)
        End Sub

        Friend Shared Function [Of](ByVal list As IEnumerable(Of CubeMember)) As Members
            Dim items As New List(Of Member)
            For Each m As CubeMember In list
                items.Add(New Member(m))
            Next
            Return New Members(items)
        End Function
    End Class

    Public Class Member
        Private ReadOnly m As CubeMember

        Friend Sub New(ByVal cm As CubeMember)
            m = cm
        End Sub

        Public ReadOnly Property Name() As String
            Get
                Return m.Name
            End Get
        End Property

        Public ReadOnly Property UniqueName() As String
            Get
                Return m.UniqueName
            End Get
        End Property

        Public ReadOnly Property Caption() As String
            Get
                Return m.Caption
            End Get
        End Property

        Public ReadOnly Property LevelDepth() As Integer
            Get
                Return m.Depth
            End Get
        End Property

        Public ReadOnly Property ChildCount() As Integer
            Get
                Return m.Children.Count
            End Get
        End Property

        Public ReadOnly Property Children() As Members
            Get
                Return Members.Of(m.Children)
            End Get
        End Property

        Public ReadOnly Property Parent() As Member
            Get
                If m.Parent Is Nothing Then Return Nothing
                Return New Member(m.Parent)
            End Get
        End Property

        ' First EXPRESSION (DBNull for a stored measure or any other member without a formula),
        ' then the member's own properties.
        Public ReadOnly Property Properties() As Properties
            Get
                Dim items As New List(Of [Property])
                items.Add(New [Property]("EXPRESSION", If(String.IsNullOrEmpty(m.Expression), CObj(DBNull.Value), m.Expression)))
                For Each kv As KeyValuePair(Of String, String) In m.Properties
                    items.Add(New [Property](kv.Key, kv.Value))
                Next
                Return New Properties(items)
            End Get
        End Property
    End Class

    ' ---------------------------------------------------------------- cellset

    Public Class Cellset
        Private r As MdxResult
        Private oAxes As Axes

        ' The MDX statement.
        Public Property Source() As Object
        Public Property ActiveConnection() As Object

        ' Open(), or Open(mdx, connection) as the callers give them.
        Public Sub Open(Optional ByVal oSource As Object = Nothing, Optional ByVal oConnection As Object = Nothing)
            If oSource IsNot Nothing Then Source = oSource
            If oConnection IsNot Nothing Then ActiveConnection = oConnection
            If r IsNot Nothing Then Throw New OlapException("The cellset is already open")
            r = SourceOf(ActiveConnection).Execute(CStr(Source))
            Dim items As New List(Of Axis)
            For Each a As MdxAxis In r.Axes
                items.Add(New Axis(a))
            Next
            oAxes = New Axes(items)
        End Sub

        Public Sub Close()
            If r Is Nothing Then Throw New OlapException("The cellset is not open")
            r = Nothing
            oAxes = Nothing
        End Sub

        Public ReadOnly Property Axes() As Axes
            Get
                Result()
                Return oAxes
            End Get
        End Property

        ' Item(column, row, ...): the first axis runs fastest; Item(ordinal) with one index.
        Default Public ReadOnly Property Item(ByVal index As Integer, ByVal ParamArray others() As Integer) As Cell
            Get
                If others.Length = 0 AndAlso Result().Axes.Count <> 1 Then Return New Cell(Result().Cells(index))
                Dim indexes As New List(Of Integer)(others)
                indexes.Insert(0, index)
                Return New Cell(Result().Cell(indexes.ToArray))
            End Get
        End Property

        Private Function Result() As MdxResult
            If r Is Nothing Then Throw New OlapException("The cellset is not open")
            Return r
        End Function
    End Class

    Public Class Axes
        Inherits NamedCollection(Of Axis)
        Friend Sub New(ByVal items As IEnumerable(Of Axis))
            MyBase.New(items, Nothing)
        End Sub
    End Class

    Public Class Axis
        Private ReadOnly a As MdxAxis

        Friend Sub New(ByVal ax As MdxAxis)
            a = ax
        End Sub

        ' The number of members in each position.
        Public ReadOnly Property DimensionCount() As Integer
            Get
                Return a.Dimensions.Count
            End Get
        End Property

        Public ReadOnly Property Positions() As Positions
            Get
                Dim items As New List(Of Position)
                For Each t As CubeMember() In a.Positions
                    items.Add(New Position(t))
                Next
                Return New Positions(items)
            End Get
        End Property
    End Class

    Public Class Positions
        Inherits NamedCollection(Of Position)
        Friend Sub New(ByVal items As IEnumerable(Of Position))
            MyBase.New(items, Nothing)
        End Sub
    End Class

    Public Class Position
        Private ReadOnly t As CubeMember()

        Friend Sub New(ByVal tuple As CubeMember())
            t = tuple
        End Sub

        Public ReadOnly Property Members() As Members
            Get
                Return Members.Of(t)
            End Get
        End Property
    End Class

    Public Class Cell
        Private ReadOnly c As MdxCell

        Friend Sub New(ByVal mc As MdxCell)
            c = mc
        End Sub

        ' A Double, or Nothing (empty) when no fact lies under the cell.
        Public ReadOnly Property Value() As Object
            Get
                Return c.Value
            End Get
        End Property

        Public ReadOnly Property FormattedValue() As String
            Get
                Return c.FormattedValue
            End Get
        End Property
    End Class

End Namespace
