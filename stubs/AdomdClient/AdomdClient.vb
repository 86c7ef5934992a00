' Stand-in for ADOMD.NET (Microsoft.AnalysisServices.AdomdClient), whose served package fails on
' Mono. Only the members that ZalviRel.clsDBConnection, clsFunctions and frmMain call; each hands
' on to the cube engine in stubs/OlapEngine.
Imports System.Data
Imports System.Collections.Generic
Imports OlapEngine

Namespace Microsoft.AnalysisServices.AdomdClient

    ' The OLE DB for OLAP schema rowset GUIDs.
    Public NotInheritable Class AdomdSchemaGuid
        Public Shared ReadOnly Catalogs As New Guid("C8B52211-5CF3-11CE-ADE5-00AA0044773D")
        Public Shared ReadOnly Cubes As New Guid("C8B522D8-5CF3-11CE-ADE5-00AA0044773D")
        Public Shared ReadOnly Dimensions As New Guid("C8B522D9-5CF3-11CE-ADE5-00AA0044773D")
        Public Shared ReadOnly Hierarchies As New Guid("C8B522DA-5CF3-11CE-ADE5-00AA0044773D")
        Public Shared ReadOnly Levels As New Guid("C8B522DB-5CF3-11CE-ADE5-00AA0044773D")
        Public Shared ReadOnly Measures As New Guid("C8B522DC-5CF3-11CE-ADE5-00AA0044773D")
        Public Shared ReadOnly MemberProperties As New Guid("C8B522DD-5CF3-11CE-ADE5-00AA0044773D")
        Public Shared ReadOnly Members As New Guid("C8B522DE-5CF3-11CE-ADE5-00AA0044773D")

        Friend Shared Function RowsetName(ByVal g As Guid) As String
            If g = Catalogs Then Return "CATALOGS"
            If g = Cubes Then Return "CUBES"
            If g = Dimensions Then Return "DIMENSIONS"
            If g = Hierarchies Then Return "HIERARCHIES"
            If g = Levels Then Return "LEVELS"
            If g = Measures Then Return "MEASURES"
            If g = MemberProperties Then Return "PROPERTIES"
            If g = Members Then Return "MEMBERS"
            ' Only these eight rowsets are known here, and any other GUID throws
            ' ArgumentException; ADOMD.NET also answers its other schema rowsets, such as sets or
            ' KPIs.
            Throw New ArgumentException("Unknown schema rowset " & g.ToString)
        End Function
    End Class

    Public Class AdomdConnection
        Implements IDisposable

        Private ds As DataSource

        Public Property ConnectionString As String

        Public Sub New()
        End Sub

        Public Sub New(ByVal sConnectionString As String)
            ConnectionString = sConnectionString
        End Sub

        Public ReadOnly Property State() As ConnectionState
            Get
                Return If(ds Is Nothing, ConnectionState.Closed, ConnectionState.Open)
            End Get
        End Property

        ' The current catalog.
        Public ReadOnly Property Database() As String
            Get
                Return Source.Catalog
            End Get
        End Property

        Public Sub Open()
            If ds IsNot Nothing Then Throw New InvalidOperationException("The connection is already open")
            ds = DataSource.Open(ConnectionString)
        End Sub

        Public Sub Close()
            ds = Nothing
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            Close()
        End Sub

        Public Sub ChangeDatabase(ByVal sDatabase As String)
            Source.Catalog = sDatabase
        End Sub

        Public Function CreateCommand() As AdomdCommand
            Return New AdomdCommand("", Me)
        End Function

        Public Function GetSchemaDataSet(ByVal schema As Guid, ByVal restrictions() As Object) As DataSet
            Dim dset As New DataSet
            dset.Tables.Add(Source.GetSchema(AdomdSchemaGuid.RowsetName(schema), restrictions))
            Return dset
        End Function

        Friend ReadOnly Property Source() As DataSource
            Get
                If ds Is Nothing Then Throw New InvalidOperationException("The connection is not open")
                Return ds
            End Get
        End Property
    End Class

    Public Class AdomdCommand
        Public Property CommandText As String
        Public Property Connection As AdomdConnection

        Public Sub New()
        End Sub

        Public Sub New(ByVal sCommandText As String, ByVal conn As AdomdConnection)
            CommandText = sCommandText
            Connection = conn
        End Sub

        Public Function ExecuteCellSet() As CellSet
            Return New CellSet(Connection.Source.Execute(CommandText))
        End Function

        Public Function ExecuteNonQuery() As Integer
            Return Connection.Source.ExecuteNonQuery(CommandText)
        End Function
    End Class

    Public Class CellSet
        Private ReadOnly r As MdxResult
        Public ReadOnly Axes As New List(Of Axis)

        Friend Sub New(ByVal result As MdxResult)
            r = result
            For Each a As MdxAxis In r.Axes
                Axes.Add(New Axis(a))
            Next
        End Sub

        ' Item(column, row): the first axis runs fastest.
        Default Public ReadOnly Property Item(ByVal column As Integer, ByVal row As Integer) As Cell
            Get
                Return New Cell(r.Cell(column, row))
            End Get
        End Property

        ' Item(ordinal): one axis, or none (the single cell of SELECT FROM [cube]).
        Default Public ReadOnly Property Item(ByVal ordinal As Integer) As Cell
            Get
                Return New Cell(r.Cells(ordinal))
            End Get
        End Property
    End Class

    Public Class Axis
        Public ReadOnly Positions As New List(Of Position)
        Private ReadOnly s As [Set]

        Friend Sub New(ByVal a As MdxAxis)
            For Each t As CubeMember() In a.Positions
                Positions.Add(New Position(t))
            Next
            s = New [Set](a)
        End Sub

        Public ReadOnly Property [Set]() As [Set]
            Get
                Return s
            End Get
        End Property
    End Class

    Public Class [Set]
        Public ReadOnly Hierarchies As New List(Of Hierarchy)

        Friend Sub New(ByVal a As MdxAxis)
            For Each d As CubeDimension In a.Dimensions
                Hierarchies.Add(New Hierarchy(d))
            Next
        End Sub
    End Class

    Public Class Hierarchy
        Public ReadOnly Name As String
        Public ReadOnly UniqueName As String

        Friend Sub New(ByVal d As CubeDimension)
            ' The hierarchy takes its dimension's name and unique name, so each dimension shows as
            ' one hierarchy; in ADOMD.NET a hierarchy has its own names, which can differ from its
            ' dimension's.
            Name = d.Name
            UniqueName = d.UniqueName
        End Sub
    End Class

    Public Class Position
        Public ReadOnly Members As New List(Of Member)

        Friend Sub New(ByVal t As CubeMember())
            For Each m As CubeMember In t
                Members.Add(New Member(m))
            Next
        End Sub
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

        Public ReadOnly Property Caption() As String
            Get
                Return m.Caption
            End Get
        End Property

        Public ReadOnly Property UniqueName() As String
            Get
                Return m.UniqueName
            End Get
        End Property

        Public ReadOnly Property LevelName() As String
            Get
                Return m.Level.UniqueName
            End Get
        End Property

        Public ReadOnly Property LevelDepth() As Integer
            Get
                Return m.Depth
            End Get
        End Property

        Public ReadOnly Property ChildCount() As Long
            Get
                Return m.Children.Count
            End Get
        End Property
    End Class

    Public Class Cell
        Private ReadOnly c As MdxCell

        Friend Sub New(ByVal mc As MdxCell)
            c = mc
        End Sub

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
