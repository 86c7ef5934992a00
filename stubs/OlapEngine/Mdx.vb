' Stand-in for the OLAP server's query processor: parses the MDX that the program builds and
' computes every cell from the cube's facts. Names, keywords and functions match
' case-insensitively; results carry the cube's own case.
'   [WITH MEMBER name AS 'expression' [, FORMAT_STRING = '..'] ...]
'   SELECT [[NON EMPTY] set ON COLUMNS|ROWS|PAGES|AXIS(n) [, ...]] FROM [cube] [WHERE tuple]
'   CREATE GLOBAL CUBE [name] STORAGE 'path' FROM [cube] (MEASURE [c].[m], DIMENSION [c].[d], ...)
' Sets: {a, b}, (a, b) tuples, names, x.Children, x.Parent, x.Members, CrossJoin, Order,
' TopCount, BottomCount, TopPercent, BottomPercent, TopSum, BottomSum, Filter, Except, Union.
' Values: numbers, members and tuples (their cell), + - * /, comparisons, AND, OR, NOT.
Imports System.Text
Imports System.Globalization
Imports System.Collections.Generic
Imports System.Linq

Namespace OlapEngine

    ''' <summary>
    ''' MdxParser turns MDX text into a tree of MdxNode values. MdxQuery then evaluates that tree
    ''' against one cube. Set nodes resolve through Resolve into lists of member tuples. Each cell
    ''' comes from CellValue, which runs a calculated member's formula or aggregates the cube's
    ''' facts. Calculated members and the slicer must be added before Run. Run builds the axes,
    ''' applies NON EMPTY, and formats each cell by the measure at its coordinates.
    ''' </summary>
    Friend Class MdxNode
        ' num, str, name, set, tuple, fn, bin, neg, not
        Public Kind As String
        ' The function name or operator (lower case), or the text of a string.
        Public Text As String
        Public Number As Double
        ' For names: the parts, with a leading "!" on parts that were not in brackets.
        Public Parts As New List(Of String)
        Public Args As New List(Of MdxNode)

        Public Sub New(ByVal sKind As String, Optional ByVal sText As String = "")
            Kind = sKind
            Text = sText
        End Sub

        Public ReadOnly Property Word() As String
            Get
                If Kind = "name" AndAlso Parts.Count = 1 Then Return Parts(0).TrimStart("!"c).ToLowerInvariant
                Return ""
            End Get
        End Property
    End Class

    Friend Class MdxParser
        Private ReadOnly toks As New List(Of String)
        Private pos As Integer

        ' Tokens: "[name]" kept with brackets, "'text'" kept with quotes, numbers, words, symbols.
        Public Sub New(ByVal s As String)
            Dim i As Integer = 0
            Do While i < s.Length
                Dim c As Char = s(i)
                If Char.IsWhiteSpace(c) Then
                    i += 1
                ElseIf c = "["c Then
                    Dim sb As New StringBuilder("[")
                    i += 1
                    Do
                        If i >= s.Length Then Throw New OlapException("Missing ] in " & s)
                        If s(i) = "]"c Then
                            If i + 1 < s.Length AndAlso s(i + 1) = "]"c Then
                                sb.Append("]")
                                i += 2
                                Continue Do
                            End If
                            Exit Do
                        End If
                        sb.Append(s(i))
                        i += 1
                    Loop
                    i += 1
                    toks.Add(sb.ToString & "]")
                ElseIf c = "'"c OrElse c = """"c Then
                    Dim j As Integer = s.IndexOf(c, i + 1)
                    If j < 0 Then Throw New OlapException("Missing quote in " & s)
                    toks.Add("'" & s.Substring(i + 1, j - i - 1) & "'")
                    i = j + 1
                ElseIf Char.IsDigit(c) OrElse (c = "."c AndAlso i + 1 < s.Length AndAlso Char.IsDigit(s(i + 1)) AndAlso Not PrevIsName()) Then
                    Dim j As Integer = i
                    Do While j < s.Length AndAlso (Char.IsDigit(s(j)) OrElse s(j) = "."c OrElse s(j) = "e"c OrElse s(j) = "E"c)
                        j += 1
                    Loop
                    toks.Add(s.Substring(i, j - i))
                    i = j
                ElseIf Char.IsLetter(c) OrElse c = "_"c Then
                    Dim j As Integer = i
                    Do While j < s.Length AndAlso (Char.IsLetterOrDigit(s(j)) OrElse s(j) = "_"c)
                        j += 1
                    Loop
                    toks.Add(s.Substring(i, j - i))
                    i = j
                ElseIf i + 1 < s.Length AndAlso (s.Substring(i, 2) = "<=" OrElse s.Substring(i, 2) = ">=" OrElse s.Substring(i, 2) = "<>") Then
                    toks.Add(s.Substring(i, 2))
                    i += 2
                Else
                    toks.Add(c.ToString)
                    i += 1
                End If
            Loop
        End Sub

        Private Function PrevIsName() As Boolean
            Return toks.Count > 0 AndAlso (toks(toks.Count - 1).EndsWith("]") OrElse Char.IsLetter(toks(toks.Count - 1)(0)))
        End Function

        Public ReadOnly Property AtEnd() As Boolean
            Get
                Return pos >= toks.Count
            End Get
        End Property

        Public Function Peek(Optional ByVal ahead As Integer = 0) As String
            If pos + ahead >= toks.Count Then Return ""
            Return toks(pos + ahead)
        End Function

        Public Function IsWord(ByVal w As String, Optional ByVal ahead As Integer = 0) As Boolean
            Return String.Equals(Peek(ahead), w, StringComparison.OrdinalIgnoreCase)
        End Function

        Public Function Take() As String
            If AtEnd Then Throw New OlapException("Unexpected end of the query")
            pos += 1
            Return toks(pos - 1)
        End Function

        Public Sub Expect(ByVal w As String)
            Dim t As String = Take()
            If Not String.Equals(t, w, StringComparison.OrdinalIgnoreCase) Then Throw New OlapException("Expected " & w & " but found " & t)
        End Sub

        Public Function Accept(ByVal w As String) As Boolean
            If IsWord(w) Then
                pos += 1
                Return True
            End If
            Return False
        End Function

        ' ---------------------------------------------------------------- expressions

        Public Function ParseExpr() As MdxNode
            Dim n As MdxNode = ParseAnd()
            Do While Accept("or")
                n = Bin("or", n, ParseAnd())
            Loop
            Return n
        End Function

        Private Function ParseAnd() As MdxNode
            Dim n As MdxNode = ParseNot()
            Do While Accept("and")
                n = Bin("and", n, ParseNot())
            Loop
            Return n
        End Function

        Private Function ParseNot() As MdxNode
            If Accept("not") Then
                Dim n As New MdxNode("not")
                n.Args.Add(ParseNot())
                Return n
            End If
            Dim left As MdxNode = ParseAdd()
            Dim op As String = Peek()
            If op = "<" OrElse op = ">" OrElse op = "=" OrElse op = "<=" OrElse op = ">=" OrElse op = "<>" Then
                Take()
                Return Bin(op, left, ParseAdd())
            End If
            Return left
        End Function

        Private Function ParseAdd() As MdxNode
            Dim n As MdxNode = ParseMul()
            Do While Peek() = "+" OrElse Peek() = "-"
                Dim op As String = Take()
                n = Bin(op, n, ParseMul())
            Loop
            Return n
        End Function

        Private Function ParseMul() As MdxNode
            Dim n As MdxNode = ParseUnary()
            Do While Peek() = "*" OrElse Peek() = "/"
                Dim op As String = Take()
                n = Bin(op, n, ParseUnary())
            Loop
            Return n
        End Function

        Private Function ParseUnary() As MdxNode
            If Accept("-") Then
                Dim n As New MdxNode("neg")
                n.Args.Add(ParseUnary())
                Return n
            End If
            Accept("+")
            Return ParsePostfix(ParsePrimary())
        End Function

        Private Function ParsePrimary() As MdxNode
            Dim t As String = Take()
            Dim n As MdxNode
            If t = "{" Then
                n = New MdxNode("set")
                If Not Accept("}") Then
                    n.Args = ParseList()
                    Expect("}")
                End If
            ElseIf t = "(" Then
                Dim items As List(Of MdxNode) = ParseList()
                Expect(")")
                If items.Count = 1 Then Return items(0)
                n = New MdxNode("tuple")
                n.Args = items
            ElseIf t.StartsWith("'") Then
                n = New MdxNode("str", t.Substring(1, t.Length - 2))
            ElseIf Char.IsDigit(t(0)) OrElse t(0) = "."c Then
                n = New MdxNode("num")
                n.Number = Double.Parse(t, CultureInfo.InvariantCulture)
            ElseIf t.StartsWith("[") Then
                n = New MdxNode("name")
                n.Parts.Add(t.Substring(1, t.Length - 2))
            ElseIf Char.IsLetter(t(0)) OrElse t(0) = "_"c Then
                If Peek() = "(" Then
                    Take()
                    n = New MdxNode("fn", t.ToLowerInvariant)
                    If Not Accept(")") Then
                        n.Args = ParseList()
                        Expect(")")
                    End If
                Else
                    n = New MdxNode("name")
                    n.Parts.Add("!" & t)
                End If
            Else
                Throw New OlapException("Unexpected " & t)
            End If
            Return n
        End Function

        ' Dotted names, and .Children, .Parent, .Members and the like after any expression.
        Private Function ParsePostfix(ByVal n As MdxNode) As MdxNode
            Do While Peek() = "."
                Take()
                Dim t As String = Take()
                If t.StartsWith("[") Then
                    If n.Kind <> "name" Then Throw New OlapException("Unexpected " & t)
                    n.Parts.Add(t.Substring(1, t.Length - 2))
                ElseIf n.Kind = "name" AndAlso Not IsMemberFunction(t) Then
                    n.Parts.Add("!" & t)
                Else
                    Dim f As New MdxNode("fn", t.ToLowerInvariant)
                    f.Args.Add(n)
                    n = f
                End If
            Loop
            Return n
        End Function

        Private Shared Function IsMemberFunction(ByVal t As String) As Boolean
            Return New String() {"children", "parent", "members", "firstchild", "lastchild"}.Contains(t.ToLowerInvariant)
        End Function

        Public Function ParseList() As List(Of MdxNode)
            Dim items As New List(Of MdxNode)
            items.Add(ParseExpr())
            Do While Accept(",")
                items.Add(ParseExpr())
            Loop
            Return items
        End Function

        Private Shared Function Bin(ByVal op As String, ByVal a As MdxNode, ByVal b As MdxNode) As MdxNode
            Dim n As New MdxNode("bin", op)
            n.Args.Add(a)
            n.Args.Add(b)
            Return n
        End Function

        Public Shared Function NameText(ByVal n As MdxNode) As String
            If n.Kind <> "name" Then Throw New OlapException("A name was expected")
            Return "[" & String.Join("].[", n.Parts.Select(Function(p) p.TrimStart("!"c))) & "]"
        End Function
    End Class

    ' One cell of a result.
    Public Class MdxCell
        ' A Double, or Nothing when no fact lies under the cell.
        Public Value As Object
        Public FormattedValue As String = ""
    End Class

    ' One axis of a result: its positions, each a tuple of members, one for each dimension.
    Public Class MdxAxis
        Public Positions As New List(Of CubeMember())
        Public Dimensions As New List(Of CubeDimension)
    End Class

    Public Class MdxResult
        Public Cube As Cube
        Public Axes As New List(Of MdxAxis)
        ' Cells in order: the first axis runs fastest.
        Public Cells As New List(Of MdxCell)

        Public Function Cell(ByVal ParamArray indexes() As Integer) As MdxCell
            Dim ordinal As Integer = 0, factor As Integer = 1
            For i As Integer = 0 To indexes.Length - 1
                If i < Axes.Count Then
                    If indexes(i) < 0 OrElse indexes(i) >= Axes(i).Positions.Count Then Throw New ArgumentOutOfRangeException("indexes")
                    ordinal += indexes(i) * factor
                    factor *= Axes(i).Positions.Count
                End If
            Next
            Return Cells(ordinal)
        End Function
    End Class

    ' Runs one SELECT on one cube.
    Friend Class MdxQuery
        Private ReadOnly cube As Cube
        Private ReadOnly calcs As New Dictionary(Of String, CubeMember)(StringComparer.OrdinalIgnoreCase)
        Private slicer() As CubeMember
        Private depth As Integer

        Public Sub New(ByVal c As Cube)
            cube = c
            ReDim slicer(c.Dimensions.Count - 1)
            For Each d As CubeDimension In c.Dimensions
                slicer(d.Index) = d.DefaultMember
            Next
        End Sub

        ' WITH MEMBER [Dim].[..].[Name] AS 'expression'
        Public Sub AddCalculatedMember(ByVal sName As String, ByVal sExpr As String, ByVal sFormat As String)
            Dim nameNode As MdxNode = New MdxParser(sName).ParseExpr()
            Dim d As CubeDimension = cube.FindDimension(nameNode.Parts(0).TrimStart("!"c))
            If d Is Nothing Then Throw New OlapException("Unknown dimension in " & sName)
            Dim m As New CubeMember
            m.Name = nameNode.Parts(nameNode.Parts.Count - 1).TrimStart("!"c)
            m.UniqueName = MdxParser.NameText(nameNode)
            m.Dimension = d
            m.Level = d.Levels(0)
            m.Expression = sExpr
            m.FormatString = sFormat
            Dim p As New MdxParser(sExpr)
            m.Formula = p.ParseExpr()
            If Not p.AtEnd Then Throw New OlapException("Unexpected " & p.Peek() & " in " & sExpr)
            calcs(m.UniqueName) = m
        End Sub

        Public Sub SetSlicer(ByVal n As MdxNode)
            Dim tuples As List(Of CubeMember()) = EvalSet(n)
            If tuples.Count = 0 Then Return
            For Each m As CubeMember In tuples(0)
                slicer(m.Dimension.Index) = m
            Next
        End Sub

        Public Function Run(ByVal axisNodes As List(Of MdxNode), ByVal nonEmpty As List(Of Boolean)) As MdxResult
            Dim r As New MdxResult
            r.Cube = cube
            For Each n As MdxNode In axisNodes
                Dim a As New MdxAxis
                a.Positions = EvalSet(n)
                If a.Positions.Count > 0 Then
                    For Each m As CubeMember In a.Positions(0)
                        a.Dimensions.Add(m.Dimension)
                    Next
                End If
                r.Axes.Add(a)
            Next
            Dim values As List(Of Object) = AllCells(r.Axes)
            ' NON EMPTY drops the positions whose cells are all empty, the other axes taken whole.
            If nonEmpty.Contains(True) Then
                Dim hit As New List(Of Boolean())
                For Each a As MdxAxis In r.Axes
                    hit.Add(New Boolean(a.Positions.Count - 1) {})
                Next
                For o As Integer = 0 To values.Count - 1
                    If values(o) Is Nothing Then Continue For
                    For i As Integer = 0 To r.Axes.Count - 1
                        hit(i)(IndexOn(r.Axes, o, i)) = True
                    Next
                Next
                For i As Integer = 0 To r.Axes.Count - 1
                    Dim h() As Boolean = hit(i)
                    If nonEmpty(i) Then r.Axes(i).Positions = r.Axes(i).Positions.Where(Function(t, p) h(p)).ToList
                Next
                values = AllCells(r.Axes)
            End If
            Dim measures As Integer = cube.MeasuresDimension.Index
            Dim o2 As Integer = 0
            For Each v As Object In values
                Dim c As New MdxCell
                c.Value = v
                c.FormattedValue = FormatValue(v, CoordsAt(r.Axes, o2)(measures))
                r.Cells.Add(c)
                o2 += 1
            Next
            Return r
        End Function

        Private Shared Function IndexOn(ByVal axes As List(Of MdxAxis), ByVal ordinal As Integer, ByVal axis As Integer) As Integer
            For i As Integer = 0 To axis - 1
                ordinal \= Math.Max(1, axes(i).Positions.Count)
            Next
            Return ordinal Mod Math.Max(1, axes(axis).Positions.Count)
        End Function

        Private Function CoordsAt(ByVal axes As List(Of MdxAxis), ByVal ordinal As Integer) As CubeMember()
            Dim coords() As CubeMember = CType(slicer.Clone, CubeMember())
            For i As Integer = 0 To axes.Count - 1
                If axes(i).Positions.Count = 0 Then Continue For
                For Each m As CubeMember In axes(i).Positions(IndexOn(axes, ordinal, i))
                    coords(m.Dimension.Index) = m
                Next
            Next
            Return coords
        End Function

        Private Function AllCells(ByVal axes As List(Of MdxAxis)) As List(Of Object)
            Dim n As Integer = 1
            For Each a As MdxAxis In axes
                n *= a.Positions.Count
            Next
            Dim values As New List(Of Object)
            For o As Integer = 0 To n - 1
                values.Add(CellValue(CoordsAt(axes, o)))
            Next
            Return values
        End Function

        Private Shared Function FormatValue(ByVal v As Object, ByVal measure As CubeMember) As String
            If v Is Nothing Then Return ""
            If Not TypeOf v Is Double Then Return v.ToString
            Dim f As String = If(measure.Measure IsNot Nothing, measure.Measure.FormatString, measure.FormatString)
            Select Case If(f, "").ToLowerInvariant
                Case "" : f = "#,##0.##"
                Case "currency" : f = "C"
                Case "standard" : f = "N2"
                Case "percent" : f = "0.00%"
                Case "fixed" : f = "0.00"
                Case "general number" : f = "G"
            End Select
            Return CDbl(v).ToString(f, CultureInfo.CurrentCulture)
        End Function

        ' ---------------------------------------------------------------- cells

        ' The value of one cell: a calculated member's formula, or the measure's aggregate of
        ' the facts that lie under every coordinate.
        Public Function CellValue(ByVal coords() As CubeMember) As Object
            For Each m As CubeMember In coords
                If m.Formula IsNot Nothing Then
                    depth += 1
                    Try
                        If depth > 64 Then Throw New OlapException("Calculated member refers to itself: " & m.UniqueName)
                        Dim inner() As CubeMember = CType(coords.Clone, CubeMember())
                        inner(m.Dimension.Index) = m.Dimension.DefaultMember
                        Return EvalValue(m.Formula, inner)
                    Finally
                        depth -= 1
                    End Try
                End If
            Next
            Dim measure As CubeMeasure = coords(cube.MeasuresDimension.Index).Measure
            Dim iCount As Integer = 0
            Dim total As Double = 0
            For Each f As CubeFact In cube.Facts
                Dim v As Double = f.Values(measure.Index)
                If Double.IsNaN(v) Then Continue For
                Dim bIn As Boolean = True
                For i As Integer = 0 To coords.Length - 2
                    If Not coords(i).IsAll AndAlso Not f.Members(i).IsUnder(coords(i)) Then
                        bIn = False
                        Exit For
                    End If
                Next
                If Not bIn Then Continue For
                Select Case measure.Aggregator
                    Case "min" : total = If(iCount = 0, v, Math.Min(total, v))
                    Case "max" : total = If(iCount = 0, v, Math.Max(total, v))
                    Case Else : total += v
                End Select
                iCount += 1
            Next
            If iCount = 0 Then Return Nothing
            If measure.Aggregator = "count" Then Return CDbl(iCount)
            If measure.Aggregator = "avg" Then Return total / iCount
            Return total
        End Function

        Private Function EvalValue(ByVal n As MdxNode, ByVal ctx() As CubeMember) As Object
            Select Case n.Kind
                Case "num" : Return n.Number
                Case "str" : Return n.Text
                Case "name", "tuple"
                    Dim coords() As CubeMember = CType(ctx.Clone, CubeMember())
                    Dim items As List(Of MdxNode) = If(n.Kind = "tuple", n.Args, New List(Of MdxNode)({n}))
                    For Each item As MdxNode In items
                        Dim m As CubeMember = EvalMember(item)
                        coords(m.Dimension.Index) = m
                    Next
                    Return CellValue(coords)
                Case "neg"
                    Dim v As Object = EvalValue(n.Args(0), ctx)
                    If v Is Nothing Then Return Nothing
                    Return -CDbl(v)
                Case "not"
                    Return Not ToBool(EvalValue(n.Args(0), ctx))
                Case "bin"
                    Dim a As Object = EvalValue(n.Args(0), ctx)
                    If n.Text = "and" AndAlso Not ToBool(a) Then Return False
                    If n.Text = "or" AndAlso ToBool(a) Then Return True
                    Dim b As Object = EvalValue(n.Args(1), ctx)
                    If n.Text = "and" OrElse n.Text = "or" Then Return ToBool(b)
                    If (n.Text = "+" OrElse n.Text = "-" OrElse n.Text = "*" OrElse n.Text = "/") AndAlso a Is Nothing AndAlso b Is Nothing Then Return Nothing
                    ' A string operand goes through CDbl here, so comparing with a non-numeric
                    ' string raises InvalidCastException. MDX compares strings as text.
                    Dim x As Double = ToNum(a), y As Double = ToNum(b)
                    Select Case n.Text
                        Case "+" : Return x + y
                        Case "-" : Return x - y
                        Case "*" : Return x * y
                        ' A zero or empty divisor gives an empty cell in this stub. In MDX, a
                        ' nonzero number divided by zero gives infinity, and zero divided by zero
                        ' gives NaN.
                        Case "/" : If y = 0 Then Return Nothing Else Return x / y
                        Case "<" : Return x < y
                        Case ">" : Return x > y
                        Case "<=" : Return x <= y
                        Case ">=" : Return x >= y
                        Case "=" : Return x = y
                        Case "<>" : Return x <> y
                    End Select
                Case "fn"
                    If n.Args.Count = 1 AndAlso (n.Text = "parent" OrElse n.Text = "firstchild" OrElse n.Text = "lastchild") Then
                        Dim coords() As CubeMember = CType(ctx.Clone, CubeMember())
                        Dim m As CubeMember = EvalMember(n)
                        coords(m.Dimension.Index) = m
                        Return CellValue(coords)
                    End If
            End Select
            Throw New OlapException("Not a value: " & n.Kind & " " & n.Text)
        End Function

        Private Shared Function ToNum(ByVal v As Object) As Double
            If v Is Nothing Then Return 0
            If TypeOf v Is Boolean Then Return If(CBool(v), 1, 0)
            Return CDbl(v)
        End Function

        Private Shared Function ToBool(ByVal v As Object) As Boolean
            If TypeOf v Is Boolean Then Return CBool(v)
            Return ToNum(v) <> 0
        End Function

        ' ---------------------------------------------------------------- sets

        Private Function EvalMember(ByVal n As MdxNode) As CubeMember
            Dim s As List(Of CubeMember()) = EvalSet(n)
            If s.Count <> 1 OrElse s(0).Length <> 1 Then Throw New OlapException("A member was expected")
            Return s(0)(0)
        End Function

        Public Function EvalSet(ByVal n As MdxNode) As List(Of CubeMember())
            Dim result As New List(Of CubeMember())
            Select Case n.Kind
                Case "set"
                    For Each a As MdxNode In n.Args
                        result.AddRange(EvalSet(a))
                    Next
                Case "tuple"
                    Dim t As New List(Of CubeMember)
                    For Each a As MdxNode In n.Args
                        t.Add(EvalMember(a))
                    Next
                    result.Add(t.ToArray)
                Case "name"
                    Dim o As Object = Resolve(n)
                    If TypeOf o Is CubeMember Then
                        result.Add(New CubeMember() {o})
                    ElseIf TypeOf o Is CubeLevel Then
                        result.AddRange(Singles(CType(o, CubeLevel).Members))
                    Else
                        result.AddRange(Singles(CType(o, CubeDimension).TopMembers))
                    End If
                Case "fn"
                    Return EvalFunction(n)
                Case Else
                    Throw New OlapException("Not a set: " & n.Kind & " " & n.Text)
            End Select
            Return result
        End Function

        Private Shared Function Singles(ByVal list As IEnumerable(Of CubeMember)) As List(Of CubeMember())
            Return list.Select(Function(m) New CubeMember() {m}).ToList
        End Function

        Private Function EvalFunction(ByVal n As MdxNode) As List(Of CubeMember())
            Dim a As List(Of MdxNode) = n.Args
            Select Case n.Text
                Case "children", "parent", "firstchild", "lastchild"
                    Dim result As New List(Of CubeMember)
                    For Each t As CubeMember() In EvalSet(a(0))
                        Dim m As CubeMember = t(0)
                        Select Case n.Text
                            Case "children" : result.AddRange(m.Children)
                            Case "parent" : If m.Parent IsNot Nothing Then result.Add(m.Parent)
                            Case "firstchild" : If m.Children.Count > 0 Then result.Add(m.Children(0))
                            Case "lastchild" : If m.Children.Count > 0 Then result.Add(m.Children(m.Children.Count - 1))
                        End Select
                    Next
                    Return Singles(result)
                Case "members"
                    Dim o As Object = If(a(0).Kind = "name", Resolve(a(0)), Nothing)
                    If TypeOf o Is CubeDimension Then Return Singles(CType(o, CubeDimension).AllMembers)
                    If TypeOf o Is CubeLevel Then Return Singles(CType(o, CubeLevel).Members)
                    Throw New OlapException(".Members needs a dimension or a level")
                Case "crossjoin"
                    Dim result As List(Of CubeMember()) = EvalSet(a(0))
                    For i As Integer = 1 To a.Count - 1
                        Dim other As List(Of CubeMember()) = EvalSet(a(i))
                        result = (From x In result From y In other Select x.Concat(y).ToArray).ToList
                    Next
                    Return result
                Case "union"
                    ' Duplicates already inside the first set are kept, and a trailing ALL flag is
                    ' taken as a set and fails. MDX Union drops every duplicate from the tail
                    ' unless ALL is given.
                    Dim result As List(Of CubeMember()) = EvalSet(a(0))
                    For i As Integer = 1 To a.Count - 1
                        For Each t As CubeMember() In EvalSet(a(i))
                            If Not result.Any(Function(x) SameTuple(x, t)) Then result.Add(t)
                        Next
                    Next
                    Return result
                Case "except"
                    Dim other As List(Of CubeMember()) = EvalSet(a(1))
                    ' Duplicates inside the first set survive here, and no ALL flag is read. MDX
                    ' Except removes duplicates from both sets first unless ALL is given.
                    Return EvalSet(a(0)).Where(Function(t) Not other.Any(Function(x) SameTuple(x, t))).ToList
                Case "filter"
                    Return EvalSet(a(0)).Where(Function(t) ToBool(EvalValue(a(1), Within(t)))).ToList
                Case "order"
                    ' ASC and DESC sort the whole set flat here, exactly like BASC and BDESC. In
                    ' MDX, ASC and DESC keep each member grouped under its parent and sort within
                    ' each level.
                    Dim sDir As String = If(a.Count > 2, a(2).Word, "asc")
                    Dim bDesc As Boolean = sDir.EndsWith("desc")
                    Return Sorted(EvalSet(a(0)), a(1), bDesc)
                Case "topcount", "bottomcount"
                    ' The third argument is required here, and leaving it out raises an index
                    ' error. MDX lets TopCount and BottomCount omit it and then returns the first
                    ' members in set order without sorting.
                    Dim items As List(Of CubeMember()) = Sorted(EvalSet(a(0)), a(2), n.Text = "topcount")
                    Return items.Take(CInt(ToNum(EvalValue(a(1), slicer)))).ToList
                Case "toppercent", "bottompercent", "topsum", "bottomsum"
                    Dim items As List(Of CubeMember()) = Sorted(EvalSet(a(0)), a(2), n.Text.StartsWith("top"))
                    Dim limit As Double = ToNum(EvalValue(a(1), slicer))
                    If n.Text.EndsWith("percent") Then limit = limit / 100 * items.Sum(Function(t) ToNum(EvalValue(a(2), Within(t))))
                    Dim result As New List(Of CubeMember())
                    Dim run As Double = 0
                    For Each t As CubeMember() In items
                        If run >= limit AndAlso result.Count > 0 Then Exit For
                        result.Add(t)
                        run += ToNum(EvalValue(a(2), Within(t)))
                    Next
                    Return result
            End Select
            Throw New OlapException("Unknown function " & n.Text)
        End Function

        ' Stable sort of a set by a value; empty cells count as 0.
        Private Function Sorted(ByVal items As List(Of CubeMember()), ByVal key As MdxNode, ByVal bDesc As Boolean) As List(Of CubeMember())
            Dim keyed = items.Select(Function(t, i) New With {.T = t, .K = ToNum(EvalValue(key, Within(t))), .I = i}).ToList
            If bDesc Then
                Return keyed.OrderByDescending(Function(x) x.K).ThenBy(Function(x) x.I).Select(Function(x) x.T).ToList
            End If
            Return keyed.OrderBy(Function(x) x.K).ThenBy(Function(x) x.I).Select(Function(x) x.T).ToList
        End Function

        ' The slicer's coordinates with a tuple's members put in.
        Private Function Within(ByVal t As CubeMember()) As CubeMember()
            Dim coords() As CubeMember = CType(slicer.Clone, CubeMember())
            For Each m As CubeMember In t
                coords(m.Dimension.Index) = m
            Next
            Return coords
        End Function

        Private Shared Function SameTuple(ByVal x As CubeMember(), ByVal y As CubeMember()) As Boolean
            If x.Length <> y.Length Then Return False
            For i As Integer = 0 To x.Length - 1
                If x(i) IsNot y(i) Then Return False
            Next
            Return True
        End Function

        ' ---------------------------------------------------------------- names

        ' A name is a calculated member, a dimension, a level, or a member found along its path
        ' (from the top members, or the All member's children), else anywhere below by name.
        Private Function Resolve(ByVal n As MdxNode) As Object
            Dim sFull As String = MdxParser.NameText(n)
            Dim calc As CubeMember = Nothing
            If calcs.TryGetValue(sFull, calc) Then Return calc
            Dim parts As List(Of String) = n.Parts.Select(Function(p) p.TrimStart("!"c)).ToList
            Dim d As CubeDimension = cube.FindDimension(parts(0))
            If d Is Nothing Then Throw New OlapException("Unknown dimension " & parts(0) & " in " & sFull)
            Dim cur As CubeMember = Nothing
            Dim lvl As CubeLevel = Nothing
            For i As Integer = 1 To parts.Count - 1
                Dim found As CubeMember = Nothing
                If cur IsNot Nothing Then
                    found = CubeDimension.FindByName(cur.Children, parts(i))
                ElseIf lvl IsNot Nothing Then
                    found = CubeDimension.FindByName(lvl.Members, parts(i))
                Else
                    found = CubeDimension.FindByName(d.TopMembers, parts(i))
                    If found Is Nothing AndAlso d.HasAll Then found = CubeDimension.FindByName(d.TopMembers(0).Children, parts(i))
                    If found Is Nothing AndAlso i = 1 Then
                        lvl = d.FindLevel(parts(i))
                        If lvl IsNot Nothing Then Continue For
                    End If
                End If
                If found Is Nothing Then
                    Dim under As CubeMember = cur, sPart As String = parts(i)
                    found = d.AllMembers.Find(Function(m) (under Is Nothing OrElse m.IsUnder(under)) AndAlso String.Equals(m.Name, sPart, StringComparison.OrdinalIgnoreCase))
                End If
                If found Is Nothing Then Throw New OlapException("Unknown member " & sFull)
                cur = found
            Next
            If cur IsNot Nothing Then Return cur
            If lvl IsNot Nothing Then Return lvl
            Return d
        End Function
    End Class

End Namespace
