' Stand-in for the storage of the OLAP server (Analysis Services) and of its local cube files:
' the cube engine's model (cube, dimensions with one hierarchy each, levels, members, measures,
' facts) and its plain-text cube file, which is both the server's cube file and the .cub file.
'
' File format, one item a line, fields split by "|", "#" starts a comment line:
'   cube | Name | Description
'   dimension | Name | time|other | All caption (empty: no All level) | Level 1 | Level 2 ...
'   measure | Name | sum|count|min|max|avg | format string
'   member | Dimension | A/B/C | Property=Value ...   (optional: fixes order and properties)
'   facts | column | column ...   (dimension names and measure names, in any order)
' Every line after "facts" is one fact: a member path (A/B/C, below the All member) for each
' dimension column and a number (or nothing: empty) for each measure column.
Imports System.IO
Imports System.Text
Imports System.Globalization
Imports System.Collections.Generic
Imports System.Linq

Namespace OlapEngine

    Public Class OlapException
        Inherits Exception
        Public Sub New(ByVal message As String)
            MyBase.New(message)
        End Sub
    End Class

    Public Enum DimensionType
        Time = 1
        Measures = 2
        Other = 3
    End Enum

    Public Class CubeLevel
        Public Name As String
        Public Number As Integer
        Public Dimension As CubeDimension

        Public ReadOnly Property UniqueName() As String
            Get
                Return Dimension.UniqueName & ".[" & Name & "]"
            End Get
        End Property

        Public Function Members() As List(Of CubeMember)
            Return Dimension.AllMembers.FindAll(Function(m) m.Level Is Me)
        End Function
    End Class

    Public Class CubeMember
        Public Name As String
        Public UniqueName As String
        Public Level As CubeLevel
        Public Parent As CubeMember
        Public Children As New List(Of CubeMember)
        Public Dimension As CubeDimension
        Public Ordinal As Integer
        Public Properties As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
        ' Set for the members of the Measures dimension.
        Public Measure As CubeMeasure
        ' Set for calculated members (WITH MEMBER ... AS '...').
        Public Expression As String
        Public FormatString As String
        Friend Formula As MdxNode

        Public ReadOnly Property Caption() As String
            Get
                ' Caption is always the member name here. In Analysis Services a member's caption
                ' can differ from its name.
                Return Name
            End Get
        End Property

        Public ReadOnly Property Depth() As Integer
            Get
                If Level Is Nothing Then Return 0
                Return Level.Number
            End Get
        End Property

        Public ReadOnly Property IsAll() As Boolean
            Get
                Return Dimension.HasAll AndAlso Parent Is Nothing AndAlso Formula Is Nothing
            End Get
        End Property

        ' True when this member is the given one or lies below it.
        Public Function IsUnder(ByVal ancestor As CubeMember) As Boolean
            Dim m As CubeMember = Me
            Do While m IsNot Nothing
                If m Is ancestor Then Return True
                m = m.Parent
            Loop
            Return False
        End Function

        Public Function Path() As String
            If Parent Is Nothing OrElse Parent.IsAll Then Return Name
            Return Parent.Path() & "/" & Name
        End Function
    End Class

    Public Class CubeMeasure
        Public Name As String
        Public Aggregator As String = "sum"
        Public FormatString As String = ""
        Public Index As Integer
        Public Member As CubeMember

        ' The OLE DB for OLAP MEASURE_AGGREGATOR code.
        Public ReadOnly Property AggregatorCode() As Integer
            Get
                Return Array.IndexOf(New String() {"", "sum", "count", "min", "max", "avg"}, Aggregator)
            End Get
        End Property
    End Class

    Public Class CubeDimension
        Public Name As String
        Public DimType As DimensionType
        Public AllCaption As String
        Public Levels As New List(Of CubeLevel)
        Public TopMembers As New List(Of CubeMember)
        Public AllMembers As New List(Of CubeMember)
        Public Index As Integer
        Public Cube As Cube

        Public ReadOnly Property UniqueName() As String
            Get
                Return "[" & Name & "]"
            End Get
        End Property

        Public ReadOnly Property HasAll() As Boolean
            Get
                Return AllCaption <> ""
            End Get
        End Property

        Public ReadOnly Property DefaultMember() As CubeMember
            Get
                Return TopMembers(0)
            End Get
        End Property

        Public Function FindLevel(ByVal sName As String) As CubeLevel
            Return Levels.Find(Function(l) String.Equals(l.Name, sName, StringComparison.OrdinalIgnoreCase))
        End Function

        ' Finds the member at a path below the All member, adding the missing ones when asked.
        Public Function GetMember(ByVal sPath As String, ByVal bCreate As Boolean) As CubeMember
            Dim cur As CubeMember = Nothing
            If HasAll Then cur = TopMembers(0)
            For Each sPart As String In sPath.Split("/"c)
                sPart = sPart.Trim
                Dim list As List(Of CubeMember) = If(cur Is Nothing, TopMembers, cur.Children)
                Dim found As CubeMember = FindByName(list, sPart)
                If found Is Nothing Then
                    If Not bCreate Then Return Nothing
                    Dim iLevel As Integer = If(cur Is Nothing, 0, cur.Level.Number + 1)
                    If iLevel >= Levels.Count Then Throw New OlapException("Path too deep for dimension " & Name & ": " & sPath)
                    found = AddMember(sPart, cur, Levels(iLevel))
                End If
                cur = found
            Next
            Return cur
        End Function

        Friend Function AddMember(ByVal sName As String, ByVal parent As CubeMember, ByVal level As CubeLevel) As CubeMember
            Dim m As New CubeMember
            m.Name = sName
            m.Parent = parent
            m.Level = level
            m.Dimension = Me
            If parent Is Nothing OrElse parent.IsAll Then
                m.UniqueName = UniqueName & ".[" & sName & "]"
            Else
                m.UniqueName = parent.UniqueName & ".[" & sName & "]"
            End If
            If parent Is Nothing Then TopMembers.Add(m) Else parent.Children.Add(m)
            Return m
        End Function

        ' Lists the members in hierarchy order (each member before its children) and numbers them.
        Friend Sub Finish()
            AllMembers.Clear()
            For Each m As CubeMember In TopMembers
                AddTree(m)
            Next
        End Sub

        Private Sub AddTree(ByVal m As CubeMember)
            m.Ordinal = AllMembers.Count
            AllMembers.Add(m)
            For Each c As CubeMember In m.Children
                AddTree(c)
            Next
        End Sub

        Friend Shared Function FindByName(ByVal list As List(Of CubeMember), ByVal sName As String) As CubeMember
            Return list.Find(Function(m) String.Equals(m.Name, sName, StringComparison.OrdinalIgnoreCase))
        End Function
    End Class

    Public Class CubeFact
        ' One leaf (or any) member for each dimension, by dimension index; the Measures slot is unused.
        Public Members() As CubeMember
        ' One value for each measure, by measure index; NaN when empty.
        Public Values() As Double
    End Class

    Public Class Cube
        Public Name As String
        Public Description As String = ""
        Public Updated As DateTime
        Public FilePath As String
        Public Dimensions As New List(Of CubeDimension)
        Public Measures As New List(Of CubeMeasure)
        Public Facts As New List(Of CubeFact)

        Public ReadOnly Property MeasuresDimension() As CubeDimension
            Get
                Return Dimensions(Dimensions.Count - 1)
            End Get
        End Property

        Public Function FindDimension(ByVal sName As String) As CubeDimension
            sName = sName.Trim("["c, "]"c)
            Return Dimensions.Find(Function(d) String.Equals(d.Name, sName, StringComparison.OrdinalIgnoreCase))
        End Function

        Public Function FindMeasure(ByVal sName As String) As CubeMeasure
            sName = sName.Trim("["c, "]"c)
            Return Measures.Find(Function(m) String.Equals(m.Name, sName, StringComparison.OrdinalIgnoreCase))
        End Function

        ' ---------------------------------------------------------------- reading

        Private Shared ReadOnly Cache As New Dictionary(Of String, Cube)

        ' Reads a cube file, reusing the last reading while the file is unchanged.
        Public Shared Function Load(ByVal sPath As String) As Cube
            Dim sFull As String = Path.GetFullPath(sPath)
            SyncLock Cache
                Dim c As Cube = Nothing
                If Cache.TryGetValue(sFull, c) AndAlso c.Updated = File.GetLastWriteTime(sFull) Then Return c
                c = Parse(File.ReadAllLines(sFull), sFull)
                c.FilePath = sFull
                c.Updated = File.GetLastWriteTime(sFull)
                Cache(sFull) = c
                Return c
            End SyncLock
        End Function

        Public Shared Function Parse(ByVal lines() As String, ByVal sSource As String) As Cube
            Dim c As New Cube
            Dim columns As List(Of Object) = Nothing
            Dim iLine As Integer = 0
            For Each sLine As String In lines
                iLine += 1
                If sLine.Trim = "" OrElse sLine.TrimStart.StartsWith("#") Then Continue For
                Dim f() As String = sLine.Split("|"c)
                For i As Integer = 0 To f.Length - 1
                    f(i) = f(i).Trim
                Next
                Try
                    If columns IsNot Nothing Then
                        c.AddFact(columns, f)
                        Continue For
                    End If
                    Select Case f(0).ToLowerInvariant
                        Case "cube"
                            c.Name = f(1)
                            If f.Length > 2 Then c.Description = f(2)
                        Case "dimension"
                            c.AddDimension(f(1), If(f(2).ToLowerInvariant = "time", DimensionType.Time, DimensionType.Other), f(3), f.Skip(4))
                        Case "measure"
                            Dim m As New CubeMeasure
                            m.Name = f(1)
                            If f.Length > 2 AndAlso f(2) <> "" Then m.Aggregator = f(2).ToLowerInvariant
                            If f.Length > 3 Then m.FormatString = f(3)
                            ' Only sum, count, min, max and avg are accepted (AggregatorCode 1 to
                            ' 5). Analysis Services also has a distinct count aggregation, which a
                            ' line here cannot declare; it is rejected as an unknown aggregator.
                            If m.AggregatorCode < 1 Then Throw New OlapException("Unknown aggregator " & f(2))
                            m.Index = c.Measures.Count
                            c.Measures.Add(m)
                        Case "member"
                            Dim mem As CubeMember = c.DimensionOf(f(1)).GetMember(f(2), True)
                            For i As Integer = 3 To f.Length - 1
                                Dim iEq As Integer = f(i).IndexOf("="c)
                                If iEq > 0 Then mem.Properties(f(i).Substring(0, iEq).Trim) = f(i).Substring(iEq + 1).Trim
                            Next
                        Case "facts"
                            c.AddMeasuresDimension()
                            columns = New List(Of Object)
                            For i As Integer = 1 To f.Length - 1
                                Dim o As Object = c.FindDimension(f(i))
                                If o Is Nothing Then o = c.FindMeasure(f(i))
                                If o Is Nothing Then Throw New OlapException("Unknown fact column " & f(i))
                                columns.Add(o)
                            Next
                        Case Else
                            Throw New OlapException("Unknown line")
                    End Select
                Catch ex As Exception
                    Throw New OlapException(sSource & " line " & iLine & ": " & ex.Message)
                End Try
            Next
            If c.Name = "" OrElse c.Measures.Count = 0 Then Throw New OlapException(sSource & ": no cube name or no measure")
            If columns Is Nothing Then c.AddMeasuresDimension()
            For Each d As CubeDimension In c.Dimensions
                d.Finish()
            Next
            Return c
        End Function

        Private Function DimensionOf(ByVal sName As String) As CubeDimension
            Dim d As CubeDimension = FindDimension(sName)
            If d Is Nothing Then Throw New OlapException("Unknown dimension " & sName)
            Return d
        End Function

        Private Function AddDimension(ByVal sName As String, ByVal t As DimensionType, ByVal sAll As String, ByVal levelNames As IEnumerable(Of String)) As CubeDimension
            Dim d As New CubeDimension
            d.Name = sName
            d.DimType = t
            d.AllCaption = sAll
            d.Cube = Me
            d.Index = Dimensions.Count
            If d.HasAll Then levelNames = New String() {"(All)"}.Concat(levelNames)
            For Each s As String In levelNames
                Dim l As New CubeLevel
                l.Name = s
                l.Number = d.Levels.Count
                l.Dimension = d
                d.Levels.Add(l)
            Next
            If d.HasAll Then d.AddMember(sAll, Nothing, d.Levels(0))
            Dimensions.Add(d)
            Return d
        End Function

        ' The Measures dimension comes last: one level, one member for each measure.
        Private Sub AddMeasuresDimension()
            Dim d As CubeDimension = AddDimension("Measures", DimensionType.Measures, "", New String() {"MeasuresLevel"})
            For Each m As CubeMeasure In Measures
                m.Member = d.AddMember(m.Name, Nothing, d.Levels(0))
                m.Member.Measure = m
            Next
        End Sub

        Private Sub AddFact(ByVal columns As List(Of Object), ByVal f() As String)
            Dim fact As New CubeFact
            ReDim fact.Members(Dimensions.Count - 1)
            ReDim fact.Values(Measures.Count - 1)
            For i As Integer = 0 To Dimensions.Count - 2
                fact.Members(i) = Dimensions(i).DefaultMember
            Next
            For i As Integer = 0 To Measures.Count - 1
                fact.Values(i) = Double.NaN
            Next
            For i As Integer = 0 To columns.Count - 1
                Dim s As String = If(i < f.Length, f(i), "")
                If TypeOf columns(i) Is CubeDimension Then
                    Dim d As CubeDimension = columns(i)
                    If s <> "" Then fact.Members(d.Index) = d.GetMember(s, True)
                ElseIf s <> "" Then
                    fact.Values(CType(columns(i), CubeMeasure).Index) = Double.Parse(s, CultureInfo.InvariantCulture)
                End If
            Next
            Facts.Add(fact)
        End Sub

        ' ---------------------------------------------------------------- writing

        ' Writes this cube (or the given measures and dimensions of it) as a cube file.
        Public Sub Save(ByVal sPath As String, Optional ByVal sName As String = Nothing, Optional ByVal measureNames As IList(Of String) = Nothing, Optional ByVal dimensionNames As IList(Of String) = Nothing)
            Dim dims As New List(Of CubeDimension)
            Dim meas As New List(Of CubeMeasure)
            For Each d As CubeDimension In Dimensions
                If d.DimType <> DimensionType.Measures AndAlso (dimensionNames Is Nothing OrElse dimensionNames.Any(Function(n) String.Equals(n, d.Name, StringComparison.OrdinalIgnoreCase))) Then dims.Add(d)
            Next
            For Each m As CubeMeasure In Measures
                If measureNames Is Nothing OrElse measureNames.Any(Function(n) String.Equals(n, m.Name, StringComparison.OrdinalIgnoreCase)) Then meas.Add(m)
            Next
            If meas.Count = 0 Then Throw New OlapException("A cube needs at least one measure")

            Dim sb As New StringBuilder
            sb.AppendLine("# Cube file written by CREATE GLOBAL CUBE from [" & Name & "]")
            sb.AppendLine("cube | " & If(sName, Name) & " | " & Description)
            For Each d As CubeDimension In dims
                sb.Append("dimension | " & d.Name & " | " & If(d.DimType = DimensionType.Time, "time", "other") & " | " & d.AllCaption)
                For Each l As CubeLevel In d.Levels
                    If l.Number > 0 OrElse Not d.HasAll Then sb.Append(" | " & l.Name)
                Next
                sb.AppendLine()
            Next
            For Each m As CubeMeasure In meas
                sb.AppendLine("measure | " & m.Name & " | " & m.Aggregator & " | " & m.FormatString)
            Next
            For Each d As CubeDimension In dims
                For Each m As CubeMember In d.AllMembers
                    If m.IsAll Then Continue For
                    sb.Append("member | " & d.Name & " | " & m.Path())
                    For Each kv As KeyValuePair(Of String, String) In m.Properties
                        sb.Append(" | " & kv.Key & "=" & kv.Value)
                    Next
                    sb.AppendLine()
                Next
            Next
            sb.AppendLine("facts | " & String.Join(" | ", dims.Select(Function(d) d.Name).Concat(meas.Select(Function(m) m.Name))))
            For Each fact As CubeFact In Facts
                Dim parts As New List(Of String)
                For Each d As CubeDimension In dims
                    parts.Add(If(fact.Members(d.Index).IsAll, "", fact.Members(d.Index).Path()))
                Next
                For Each m As CubeMeasure In meas
                    parts.Add(If(Double.IsNaN(fact.Values(m.Index)), "", fact.Values(m.Index).ToString("R", CultureInfo.InvariantCulture)))
                Next
                sb.AppendLine(String.Join(" | ", parts))
            Next
            File.WriteAllText(sPath, sb.ToString)
        End Sub
    End Class

End Namespace
