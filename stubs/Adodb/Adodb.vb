' Stand-in for COM ADODB (ActiveX Data Objects), which does not exist here: only the Connection
' that clsGridActions and frmCreateCube/frmCreateCube2 use. Its connection string names a Data
' Source of the cube engine in stubs/OlapEngine. A local-cube connection string
' (LOCATION=file.cub; SOURCE_DSN="source connection"; CREATECUBE="..."; INSERTINTO="...") first writes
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
            Dim parts As Dictionary(Of String, String) = DataSource.ParseConnectionString(ConnectionString)
            If parts.ContainsKey("createcube") Then
                CreateLocalCube(parts)
                ds = DataSource.OpenSource(parts("location"))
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

        ' CREATECUBE=CREATE CUBE [name]( DIMENSION [d], LEVEL [l] [TYPE ALL], ..., MEASURE [m] FUNCTION f FORMAT 'x', ...)
        ' INSERTINTO=INSERT INTO [name]( [d].[l], ..., [Measures].[m], ...) SELECT ... FROM [source cube]
        ' The dimensions are copied whole, with the measures that INSERT INTO loads; each measure
        ' takes the FUNCTION and FORMAT that CREATE CUBE gives it.
        Private Shared Sub CreateLocalCube(ByVal parts As Dictionary(Of String, String))
            Dim p As New MdxParser(parts("createcube"))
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

            Dim q As New MdxParser(parts("insertinto"))
            Dim loaded As New List(Of String)
            Dim sFrom As String = sName
            Do Until q.AtEnd
                Dim t As String = q.Take()
                If String.Equals(t, "[Measures]", StringComparison.OrdinalIgnoreCase) AndAlso q.Accept(".") Then loaded.Add(q.Take().Trim("["c, "]"c))
                If String.Equals(t, "from", StringComparison.OrdinalIgnoreCase) Then sFrom = q.Take()
            Loop

            Dim src As Cube = DataSource.Open(parts("source_dsn")).FindCube(sFrom)
            Dim sPath As String = DataSource.LocalPath(parts("location"))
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
