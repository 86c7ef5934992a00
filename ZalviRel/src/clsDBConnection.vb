' Reads metadata from an Analysis Services server over one ADOMD.NET connection, using schema
' rowsets for catalogs, cubes, dimensions, hierarchies, levels, members, measures and member
' properties. Each getter opens the connection if it is closed, fills a positional restriction
' array and returns the first table of the schema data set. All getters except getDatabases and
' getMemberProperties first try to switch the connection's database and ignore any failure. The
' connection stays open between calls until CloseConn closes it.
Imports Microsoft.AnalysisServices.AdomdClient
Imports System.Data

Public Class clsDBConnection

    ''' <summary>
    ''' The one connection every method shares; the constructor creates it but leaves it unopened
    ''' until first use.
    ''' </summary>
    Dim objConnection As AdomdConnection

    ''' <summary>
    ''' Only builds the connection string, so a bad server name fails later, at the first Open.
    ''' Embedded quotes are doubled, so a"b becomes Data Source="a""b".
    ''' </summary>
    Sub New(ByVal sServer As String)
        ' The server name is quoted, so that it stays one value of the connection string.
        objConnection = New AdomdConnection("Provider=MSOLAP;Data Source=""" & sServer.Replace("""", """""") & """;")
    End Sub

    Public Function getDatabases() As DataTable

        ' Only the Closed state triggers OpenConn, so a caller may also open the connection in
        ' advance.
        If objConnection.State = ConnectionState.Closed Then OpenConn()
        ' Passing Nothing as restrictions returns every catalog row unfiltered.
        Dim dtbDBs As System.Data.DataTable = objConnection.GetSchemaDataSet(AdomdSchemaGuid.Catalogs, Nothing).Tables(0)
        getDatabases = dtbDBs

    End Function

    Public Function getCubes(ByVal sDB As String) As DataTable

        If objConnection.State = ConnectionState.Closed Then OpenConn()
        ' A failed ChangeDatabase, for example for an unknown name, is swallowed, so the call
        ' continues against the previous database and relies on restrictions(0) to pick the
        ' catalog.
        Try
            objConnection.ChangeDatabase(sDB)
        Catch ex As Exception
        End Try
        ' Restrictions are positional: index 0 is the catalog, 1 the schema and 2 the cube name,
        ' and Nothing leaves that column unfiltered, so all cubes of sDB come back.
        Dim restrictions(2) As String
        restrictions(0) = sDB
        restrictions(1) = Nothing
        restrictions(2) = Nothing

        Dim dtbCubes As System.Data.DataTable = objConnection.GetSchemaDataSet(AdomdSchemaGuid.Cubes, restrictions).Tables(0)
        getCubes = dtbCubes

    End Function

    Public Function getDimensions(ByVal sDB As String, ByVal sCube As String) As DataTable

        If objConnection.State = ConnectionState.Closed Then OpenConn()
        Dim dtbDimensions As Object
        ' Index 2 limits the result to one cube, and the later slots stay open, so every dimension
        ' of that cube is returned.
        Dim restrictions(4) As String
        restrictions(0) = sDB
        restrictions(1) = Nothing
        restrictions(2) = sCube
        restrictions(3) = Nothing
        restrictions(4) = Nothing
        Try
            objConnection.ChangeDatabase(sDB)
        Catch ex As Exception
        End Try
        dtbDimensions = objConnection.GetSchemaDataSet(AdomdSchemaGuid.Dimensions, restrictions).Tables(0)
        getDimensions = dtbDimensions

    End Function

    Public Function getHierarchies(ByVal sDB As String, ByVal sCube As String, ByVal sDimension As String) As DataTable

        If objConnection.State = ConnectionState.Closed Then OpenConn()
        Dim dtbHierarchies As Object
        ' Index 3 narrows the hierarchies to a single dimension of the cube.
        Dim restrictions(5) As String
        restrictions(0) = sDB
        restrictions(1) = Nothing
        restrictions(2) = sCube
        restrictions(3) = sDimension
        restrictions(4) = Nothing
        restrictions(5) = Nothing
        Try
            objConnection.ChangeDatabase(sDB)
        Catch ex As Exception
        End Try

        dtbHierarchies = objConnection.GetSchemaDataSet(AdomdSchemaGuid.Hierarchies, restrictions).Tables(0)

        getHierarchies = dtbHierarchies

    End Function

    Public Function getLevels(ByVal sDB As String, ByVal sCube As String, ByVal sDimension As String) As DataTable

        If objConnection.State = ConnectionState.Closed Then OpenConn()
        Dim dtbLevels As Object
        ' The hierarchy slot stays Nothing, so the levels of all hierarchies in the dimension come
        ' back in one table.
        Dim restrictions(6) As String
        restrictions(0) = sDB
        restrictions(1) = Nothing
        restrictions(2) = sCube
        restrictions(3) = sDimension
        restrictions(4) = Nothing
        restrictions(5) = Nothing
        restrictions(6) = Nothing
        Try
            objConnection.ChangeDatabase(sDB)
        Catch ex As Exception
        End Try

        dtbLevels = objConnection.GetSchemaDataSet(AdomdSchemaGuid.Levels, restrictions).Tables(0)

        getLevels = dtbLevels

    End Function

    Public Function getMembers(ByVal sDB As String, ByVal sCube As String, ByVal sDimension As String, Optional ByVal iLevel As Integer = -1, Optional ByVal levelUniqueName As String = Nothing, Optional ByVal memberUniqueName As String = Nothing, Optional ByVal treeOp As String = Nothing, Optional ByVal hierarchyUniqueName As String = Nothing) As DataTable

        If objConnection.State = ConnectionState.Closed Then OpenConn()
        Dim dtbMembers As Object
        ' The optional arguments map one to one onto the twelve slots; any argument left at its
        ' default leaves its slot unfiltered. For example, iLevel 2 puts "2" into index 6.
        Dim restrictions(11) As String
        restrictions(0) = sDB                   '1
        restrictions(1) = Nothing               '2
        restrictions(2) = sCube                 '3
        restrictions(3) = sDimension            '4
        restrictions(4) = hierarchyUniqueName   '5
        restrictions(5) = levelUniqueName       '6    LEVEL_UNIQUE_NAME
        ' The default iLevel -1 leaves the level number free.
        restrictions(6) = If(iLevel < 0, Nothing, CStr(iLevel)) '7    LEVEL_NUMBER
        restrictions(7) = Nothing               '8
        restrictions(8) = memberUniqueName      '9    MEMBER_UNIQUE_NAME
        restrictions(9) = Nothing               '10
        restrictions(10) = Nothing              '11   MEMBER_TYPE
        restrictions(11) = treeOp               '12   TREE_OP

        Try
            objConnection.ChangeDatabase(sDB)
        Catch ex As Exception
        End Try

        dtbMembers = objConnection.GetSchemaDataSet(AdomdSchemaGuid.Members, restrictions).Tables(0)

        getMembers = dtbMembers

    End Function

    Public Function getMeasures(ByVal sDB As String, ByVal sCube As String) As DataTable

        If objConnection.State = ConnectionState.Closed Then OpenConn()
        Dim dtbMeasures As Object
        Dim restrictions(4) As String
        restrictions(0) = sDB
        restrictions(1) = Nothing
        restrictions(2) = sCube
        restrictions(3) = Nothing
        restrictions(4) = Nothing
        Try
            objConnection.ChangeDatabase(sDB)
        Catch ex As Exception
        End Try

        dtbMeasures = objConnection.GetSchemaDataSet(AdomdSchemaGuid.Measures, restrictions).Tables(0)

        getMeasures = dtbMeasures

    End Function

    Public Function getMemberProperties(ByVal sDB As String, ByVal sCube As String, ByVal sDimension As String, Optional ByVal iLevel As Integer = 0, Optional ByVal hierarchyUniqueName As String = Nothing, Optional ByVal levelUniqueName As String = Nothing) As DataTable

        If objConnection.State = ConnectionState.Closed Then OpenConn()
        Dim dtbMemberProperties As Object
        ' Unlike the other cube-level getters, this one makes no ChangeDatabase attempt, so only
        ' restrictions(0) selects the catalog.
        Dim restrictions(8) As String
        restrictions(0) = sDB
        restrictions(1) = Nothing
        restrictions(2) = sCube
        restrictions(3) = sDimension
        restrictions(4) = hierarchyUniqueName
        restrictions(5) = levelUniqueName
        restrictions(6) = Nothing
        restrictions(7) = Nothing
        restrictions(8) = Nothing

        dtbMemberProperties = objConnection.GetSchemaDataSet(AdomdSchemaGuid.MemberProperties, restrictions).Tables(0)

        getMemberProperties = dtbMemberProperties

    End Function

    ''' <summary>
    ''' Public so that callers can open early; the getters call it themselves whenever the state is
    ''' Closed.
    ''' </summary>
    Public Sub OpenConn()

        objConnection.Open()

    End Sub

    ''' <summary>
    ''' After this call the State is Closed again, so the next getter reopens the same connection
    ''' object.
    ''' </summary>
    Public Sub CloseConn()

        objConnection.Close()

    End Sub

End Class
