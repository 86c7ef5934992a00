' Stand-in for COM ADODB (ActiveX Data Objects), which does not exist here: only the Connection
' that clsGridActions and frmCreateCube/frmCreateCube2 use. Its connection string names a Data
' Source of the cube engine in stubs/OlapEngine. A local-cube connection string
' (LOCATION=file.cub; SOURCE_DSN="source connection"; CREATECUBE=...; INSERTINTO=...) first writes
' that .cub file from the source cube through the engine, then opens it.
Imports System.IO
Imports System.Collections.Generic
Imports OlapEngine

Namespace ADODB

    Public Class Connection
        Private ds As DataSource

        Public Property ConnectionString() As String = ""
        Public Property Provider() As String = ""

        ' The user and password are not checked: the engine has no logins.
        Public Sub Open(Optional ByVal sConnectionString As String = "", Optional ByVal sUserID As String = "", Optional ByVal sPassword As String = "")
            If sConnectionString <> "" Then ConnectionString = sConnectionString
            If ds IsNot Nothing Then Throw New OlapException("The connection is already open")
            Dim parts As Dictionary(Of String, String) = SplitParts(ConnectionString)
            If parts.ContainsKey("CREATECUBE") Then
                CreateLocalCube(parts)
                ds = DataSource.OpenSource(parts("LOCATION"))
            Else
                ds = DataSource.Open(ConnectionString)
            End If
        End Sub

        Public Sub Close()
            ds = Nothing
        End Sub

        Friend ReadOnly Property Source() As DataSource
            Get
                If ds Is Nothing Then Throw New OlapException("The connection is not open")
                Return ds
            End Get
        End Property

        ' key=value parts split at the semicolons that lie outside quotes; keys upper case without
        ' spaces, values without their outer double quotes (a quote doubled inside them read as one).
        Private Shared Function SplitParts(ByVal s As String) As Dictionary(Of String, String)
            Dim d As New Dictionary(Of String, String)
            Dim q As Char = ControlChars.NullChar
            Dim iStart As Integer = 0
            For i As Integer = 0 To s.Length
                If i < s.Length AndAlso (s(i) = "'"c OrElse s(i) = """"c) Then
                    If q = ControlChars.NullChar Then
                        q = s(i)
                    ElseIf q = s(i) Then
                        q = ControlChars.NullChar
                    End If
                ElseIf i = s.Length OrElse (s(i) = ";"c AndAlso q = ControlChars.NullChar) Then
                    Dim sPart As String = s.Substring(iStart, i - iStart)
                    iStart = i + 1
                    Dim iEq As Integer = sPart.IndexOf("="c)
                    If iEq < 0 Then Continue For
                    Dim sValue As String = sPart.Substring(iEq + 1).Trim
                    If sValue.Length >= 2 AndAlso sValue.StartsWith("""") AndAlso sValue.EndsWith("""") Then sValue = sValue.Substring(1, sValue.Length - 2).Replace("""""", """")
                    d(sPart.Substring(0, iEq).Replace(" ", "").Trim.ToUpperInvariant) = sValue
                End If
            Next
            Return d
        End Function

        ' CREATECUBE=CREATE CUBE [name]( DIMENSION [d], LEVEL [l] [TYPE ALL], ..., MEASURE [m] FUNCTION f FORMAT 'x', ...)
        ' INSERTINTO=INSERT INTO [name]( [d].[l], ..., [Measures].[m], ...) SELECT ... FROM [source cube]
        ' The dimensions are copied whole, with the measures that INSERT INTO loads; each measure
        ' takes the FUNCTION and FORMAT that CREATE CUBE gives it.
        Private Shared Sub CreateLocalCube(ByVal parts As Dictionary(Of String, String))
            Dim p As New MdxParser(parts("CREATECUBE"))
            p.Expect("create")
            p.Expect("cube")
            Dim sName As String = p.Take().Trim("["c, "]"c)
            Dim dims As New List(Of String)
            Dim measures As New Dictionary(Of String, String())(StringComparer.OrdinalIgnoreCase)
            p.Expect("(")
            Do Until p.Accept(")")
                Select Case p.Take().ToLowerInvariant
                    Case "dimension"
                        dims.Add(p.Take().Trim("["c, "]"c))
                    Case "measure"
                        Dim m() As String = {p.Take().Trim("["c, "]"c), "sum", ""}
                        Do Until p.Peek() = "," OrElse p.Peek() = ")"
                            Select Case p.Take().ToLowerInvariant
                                Case "function" : m(1) = p.Take().ToLowerInvariant
                                Case "format" : m(2) = p.Take().Trim("'"c)
                            End Select
                        Loop
                        measures(m(0)) = m
                    Case "command"
                        ' A calculated member: the engine keeps none in a cube file.
                        Dim iDepth As Integer = 0
                        Do
                            Dim t As String = p.Take()
                            If t = "(" Then iDepth += 1
                            If t = ")" Then iDepth -= 1
                        Loop Until iDepth = 0
                End Select
            Loop

            Dim q As New MdxParser(parts("INSERTINTO"))
            Dim loaded As New List(Of String)
            Dim sFrom As String = sName
            Do Until q.AtEnd
                Dim t As String = q.Take()
                If String.Equals(t, "[Measures]", StringComparison.OrdinalIgnoreCase) AndAlso q.Accept(".") Then loaded.Add(q.Take().Trim("["c, "]"c))
                If String.Equals(t, "from", StringComparison.OrdinalIgnoreCase) Then sFrom = q.Take()
            Loop

            Dim src As Cube = DataSource.Open(parts("SOURCE_DSN")).FindCube(sFrom)
            Dim sPath As String = DataSource.LocalPath(parts("LOCATION"))
            src.Save(sPath, sName, loaded.FindAll(Function(m) measures.ContainsKey(m)), dims)
            Dim c As Cube = Cube.Parse(File.ReadAllLines(sPath), sPath)
            For Each m As CubeMeasure In c.Measures
                m.Aggregator = measures(m.Name)(1)
                m.FormatString = measures(m.Name)(2)
            Next
            c.Save(sPath)
        End Sub
    End Class

End Namespace
