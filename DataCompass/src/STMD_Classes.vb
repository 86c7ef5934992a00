''' <summary>
''' Builds an in-memory tree of OLAP metadata from an ADOMD Catalog, and defines containers for the
''' parts of a pivot command. ClsSTMDCatalog.InitializaCubes opens a catalog on its ActiveConnection
''' string and creates one ClsSTMDCube per cube def; each cube then fills its dimensions with
''' InitializeDimensions. Hierarchies and levels are loaded by InitializeHierarchies and
''' InitializeLevel, which InitializeDimensions does not call, so each dimension needs that call
''' separately. Every node passes the same connection string down and opens its own ADOMD.Catalog
''' from it, and each child collection stays Nothing until its Initialize method runs. The
''' collection classes wrap CollectionBase with typed Add, Item, Remove and Exists, while the
''' ClsSTCmd classes hold axes, filter and sort member sets as plain properties.
''' </summary>
Public Class ClsSTMDLevels
    Inherits System.Collections.CollectionBase
    Protected mobjLevel As ClsSTMDLevel
    ''' <summary>
    ''' Adds to the end of the underlying list with no duplicate check, so the same level can be
    ''' added twice and is then held at two indexes.
    ''' </summary>
    Public Sub Add(ByVal Value As ClsSTMDLevel)
        Me.List.Add(Value)
    End Sub

    ''' <summary>
    ''' The cast is safe for items added through Add; an index outside 0 to Count - 1 makes the
    ''' underlying list raise ArgumentOutOfRangeException instead of returning Nothing.
    ''' </summary>
    Public Function Item(ByVal index As Integer) As ClsSTMDLevel
        Return CType(Me.List.Item(index), ClsSTMDLevel)
    End Function

    ''' <summary>
    ''' Unlike Item, an out-of-range index is ignored without an error; for example, with Count = 3
    ''' a call with index 3 or -1 returns and leaves the list unchanged.
    ''' </summary>
    Public Sub Remove(ByVal index As Integer)
        If index > Me.Count - 1 Or index < 0 Then Exit Sub
        Me.List.RemoveAt(index)
    End Sub

    ''' <summary>
    ''' Tests only whether the index is a valid position, not whether the item stored there is
    ''' Nothing; with an empty collection every index gives False.
    ''' </summary>
    Public Function Exists(ByVal index As Integer) As Boolean
        If index > Me.Count - 1 Or index < 0 Then
            Return False
        Else
            Return True
        End If
    End Function

End Class

''' <summary>
''' Metadata for one level of a hierarchy, filled field by field from the server by
''' ClsSTMDHierarchy.InitializeLevel.
''' </summary>
Public Class ClsSTMDLevel
    Protected mstrMember As String
    Protected mstrActiveConnection As String
    Protected mstrName As String
    Protected mstrHierarchy As String
    Protected mstrDimension As String
    Protected mbolKeysUnique As Boolean
    Protected mbolNamesUnique As Boolean
    Protected mstrDescription As String
    Protected mintCount As Integer
    ''' <summary>
    ''' Stays Nothing until InitializeMembers runs.
    ''' </summary>
    Protected mobjMemberset As ClsSTCmdMemberSet


    Public Property Member() As String
        Get
            Return mstrMember
        End Get
        Set(ByVal Value As String)
            Me.mstrMember = Value
        End Set
    End Property

    Public Property ActiveConnection() As String
        Get
            Return Me.mstrActiveConnection
        End Get
        Set(ByVal Value As String)
            Me.mstrActiveConnection = Value
        End Set
    End Property

    Public Property Name() As String
        Get
            Return Me.mstrName
        End Get
        Set(ByVal Value As String)
            Me.mstrName = Value
        End Set
    End Property

    Public Property Hierarchy() As String
        Get
            Return Me.mstrHierarchy
        End Get
        Set(ByVal Value As String)
            Me.mstrHierarchy = Value
        End Set
    End Property

    Public Property Dimension() As String
        Get
            Return Me.mstrDimension
        End Get
        Set(ByVal Value As String)
            Me.mstrDimension = Value
        End Set
    End Property

    Public Property IsMemberKeysUnique() As Boolean
        Get
            Return Me.mbolKeysUnique
        End Get
        Set(ByVal Value As Boolean)
            Me.mbolKeysUnique = Value
        End Set
    End Property

    Public Property IsMemberNamesUnique() As Boolean
        Get
            Return Me.mbolNamesUnique
        End Get
        Set(ByVal Value As Boolean)
            Me.mbolNamesUnique = Value
        End Set
    End Property

    Public Property Description() As String
        Get
            Return Me.mstrDescription
        End Get
        Set(ByVal Value As String)
            Me.mstrDescription = Value
        End Set
    End Property

    ''' <summary>
    ''' InitializeLevel always stores 1 here instead of a count read from the server.
    ''' </summary>
    Public Property MemberCount() As Integer
        Get
            Return Me.mintCount
        End Get
        Set(ByVal Value As Integer)
            Me.mintCount = Value
        End Set
    End Property

    ''' <summary>
    ''' Each call replaces any earlier member set with a new empty one, so members added before a
    ''' repeat call are lost.
    ''' </summary>
    Public Sub InitializeMembers()
        mobjMemberset = New ClsSTCmdMemberSet
    End Sub

End Class

''' <summary>
''' One hierarchy of a dimension; Cube, Dimension and ActiveConnection must be set before
''' InitializeLevel, which uses them to find the levels on the server.
''' </summary>
Public Class ClsSTMDHierarchy
    Protected mstrName As String
    Protected mstrDescription As String
    Protected mstrDimension As String
    ''' <summary>
    ''' Nothing until InitializeLevel runs, and replaced by a new collection on every call.
    ''' </summary>
    Protected mobjLevels As ClsSTMDLevels
    Protected mstrActiveConnection As String
    Protected mstrCube As String

    Public Property Name() As String
        Get
            Return Me.mstrName
        End Get
        Set(ByVal Value As String)
            Me.mstrName = Value
        End Set
    End Property

    Public Property Description() As String
        Get
            Return Me.mstrDescription
        End Get
        Set(ByVal Value As String)
            Me.mstrDescription = Value
        End Set
    End Property

    Public Property Dimension() As String
        Get
            Return Me.mstrDimension
        End Get
        Set(ByVal Value As String)
            Me.mstrDimension = Value
        End Set
    End Property

    ''' <summary>
    ''' Returns Nothing if InitializeLevel has not been called yet.
    ''' </summary>
    Public ReadOnly Property Levels() As ClsSTMDLevels
        Get
            Return Me.mobjLevels
        End Get
    End Property

    Public Property ActiveConnection() As String
        Get
            Return Me.mstrActiveConnection
        End Get
        Set(ByVal Value As String)
            Me.mstrActiveConnection = Value
        End Set
    End Property

    Public Property Cube() As String
        Get
            Return Me.mstrCube
        End Get
        Set(ByVal Value As String)
            Me.mstrCube = Value
        End Set
    End Property

    ''' <summary>
    ''' Reads the levels of the dimension named by Dimension in the cube named by Cube, always from
    ''' hierarchy index 0 whatever this object's Name holds, and adds one ClsSTMDLevel per level in
    ''' server order.
    ''' </summary>
    Public Sub InitializeLevel()
        Dim intLevel As Integer
        ' The collection is replaced before connecting, so if the catalog cannot be opened or a
        ' name is not found the error goes to the caller and Levels is left empty.
        mobjLevels = New ClsSTMDLevels
        Dim objConn As ADOMD.Catalog
        objConn = New ADOMD.Catalog
        ' Assigning the connection string opens the catalog; the whole CubeDefs, Dimensions and
        ' Hierarchies path is then looked up again for each property below.
        objConn.ActiveConnection = Me.mstrActiveConnection
        ' The upper bound is evaluated once; a level count of 0 gives a range of 0 To -1, so no
        ' iterations run and Levels stays empty.
        For intLevel = 0 To objConn.CubeDefs(mstrCube).Dimensions(mstrDimension).Hierarchies(0).Levels.Count - 1
            Dim objHCollection As ClsSTMDLevel
            objHCollection = New ClsSTMDLevel
            ' Member and Name both receive the level name.
            objHCollection.Member = objConn.CubeDefs(Me.mstrCube).Dimensions(Me.mstrDimension).Hierarchies(0).Levels(intLevel).Name
            objHCollection.ActiveConnection = Me.mstrActiveConnection
            objHCollection.Name = objConn.CubeDefs(Me.mstrCube).Dimensions(Me.mstrDimension).Hierarchies(0).Levels(intLevel).Name
            ' The hierarchy name comes from the server's hierarchy 0, not from this object's Name
            ' property.
            objHCollection.Hierarchy = objConn.CubeDefs(Me.mstrCube).Dimensions(Me.mstrDimension).Hierarchies.Item(0).Name
            objHCollection.Dimension = objConn.CubeDefs(Me.mstrCube).Dimensions(Me.mstrDimension).Name
            ' Both uniqueness flags are fixed to True here rather than read from the server.
            objHCollection.IsMemberKeysUnique = True
            objHCollection.IsMemberNamesUnique = True
            objHCollection.Description = objConn.CubeDefs(Me.mstrCube).Dimensions(Me.mstrDimension).Hierarchies(0).Levels(intLevel).Description
            objHCollection.MemberCount = 1
            ' Gives each level its own empty member set.
            objHCollection.InitializeMembers()
            mobjLevels.Add(objHCollection)
        Next intLevel
    End Sub
End Class

''' <summary>
''' Typed list of ClsSTMDHierarchy.
''' </summary>
Public Class ClsSTMDHierarchies
    Inherits System.Collections.CollectionBase
    Protected mobjHierarchy As ClsSTMDHierarchy

    Public Sub Add(ByVal Value As ClsSTMDHierarchy)
        Me.List.Add(Value)
    End Sub

    Public Function Item(ByVal index As Integer) As ClsSTMDHierarchy
        Return CType(Me.List.Item(index), ClsSTMDHierarchy)
    End Function

    Public Sub Remove(ByVal index As Integer)
        ' Does the same range check as ClsSTMDLevels.Remove with the condition inverted: RemoveAt
        ' runs only for 0 to Count - 1, and any other index is ignored.
        If index <= Me.Count - 1 And index >= 0 Then Me.List.RemoveAt(index)
    End Sub

    Public Function Exists(ByVal index As Integer) As Boolean
        If index > Me.Count - 1 Or index < 0 Then
            Return False
        Else
            Return True
        End If
    End Function
End Class

''' <summary>
''' Typed list of ClsSTMDDimension, filled by ClsSTMDCube.InitializeDimensions.
''' </summary>
Public Class ClsSTMDDimensions
    Inherits System.Collections.CollectionBase
    Protected mobjDimension As ClsSTMDDimension

    Public Sub Add(ByVal Value As ClsSTMDDimension)
        Me.List.Add(Value)
    End Sub

    Public Function Item(ByVal index As Integer) As ClsSTMDDimension
        Return CType(Me.List.Item(index), ClsSTMDDimension)
    End Function

    Public Sub Remove(ByVal index As Integer)
        ' Indexes outside 0 to Count - 1 are ignored without an error.
        If index <= Me.Count - 1 And index >= 0 Then Me.List.RemoveAt(index)
    End Sub

    Public Function Exists(ByVal index As Integer) As Boolean
        If index > Me.Count - 1 Or index < 0 Then
            Return False
        Else
            Return True
        End If
    End Function
End Class

''' <summary>
''' One dimension of a cube; Cube, Name and ActiveConnection must be set before
''' InitializeHierarchies, which looks the dimension up by these names.
''' </summary>
Public Class ClsSTMDDimension
    Protected mobjHierarchies As ClsSTMDHierarchies
    Protected mstrActiveConnection As String
    Protected mstrName As String
    ''' <summary>
    ''' ClsSTMDCube.InitializeDimensions always stores 1 here.
    ''' </summary>
    Protected mintType As Integer
    Protected mstrDescription As String
    Protected mstrCube As String

    ''' <summary>
    ''' Returns Nothing until InitializeHierarchies has been called.
    ''' </summary>
    Public ReadOnly Property Hierarchies() As ClsSTMDHierarchies
        Get
            Return Me.mobjHierarchies
        End Get
    End Property

    Public Property ActiveConnection() As String
        Get
            Return Me.mstrActiveConnection
        End Get
        Set(ByVal Value As String)
            Me.mstrActiveConnection = Value
        End Set
    End Property

    Public Property Name() As String
        Get
            Return Me.mstrName
        End Get
        Set(ByVal Value As String)
            Me.mstrName = Value
        End Set
    End Property

    Public Property Type() As Integer
        Get
            Return Me.mintType
        End Get
        Set(ByVal Value As Integer)
            Me.mintType = Value
        End Set
    End Property

    Public Property Description() As String
        Get
            Return Me.mstrDescription
        End Get
        Set(ByVal Value As String)
            Me.mstrDescription = Value
        End Set
    End Property

    Public Property Cube() As String
        Get
            Return Me.mstrCube
        End Get
        Set(ByVal Value As String)
            Me.mstrCube = Value
        End Set
    End Property

    ''' <summary>
    ''' Builds exactly one hierarchy, taken from index 0 of the named dimension, and loads its
    ''' levels right away, so the Hierarchies collection always ends with one item after a
    ''' successful call.
    ''' </summary>
    Public Sub InitializeHierarchies()
        Dim objConn As ADOMD.Catalog
        Dim objHCollection As ClsSTMDHierarchy
        mobjHierarchies = New ClsSTMDHierarchies
        objConn = New ADOMD.Catalog
        objConn.ActiveConnection = Me.mstrActiveConnection
        objHCollection = New ClsSTMDHierarchy
        ' The hierarchy's Name holds the server's unique name; InitializeLevel does not use it
        ' because it looks the dimension up by Dimension.
        objHCollection.Name = objConn.CubeDefs(mstrCube).Dimensions(Me.mstrName).Hierarchies(0).UniqueName
        objHCollection.Description = ""
        objHCollection.Cube = objConn.CubeDefs(mstrCube).Name
        ' Dimension and Cube are copied from the server objects, so InitializeLevel below finds
        ' the same cube and dimension by name.
        objHCollection.Dimension = objConn.CubeDefs(mstrCube).Dimensions(mstrName).Name
        objHCollection.ActiveConnection = Me.mstrActiveConnection
        ' Must come after Cube, Dimension and ActiveConnection are assigned, since InitializeLevel
        ' opens its own catalog and looks up by those values; called earlier it would look up with
        ' Nothing.
        objHCollection.InitializeLevel()
        ' The hierarchy is added only after its levels load, so if InitializeLevel raises an error
        ' the collection stays empty.
        Me.mobjHierarchies.Add(objHCollection)
        objHCollection = Nothing
        objConn = Nothing
    End Sub
End Class

''' <summary>
''' Typed list of ClsSTMDCube, filled by ClsSTMDCatalog.InitializaCubes.
''' </summary>
Public Class ClsSTMDCubeDefs
    Inherits System.Collections.CollectionBase
    Protected mobjCube As ClsSTMDCube

    Public Sub Add(ByVal Value As ClsSTMDCube)
        Me.List.Add(Value)
    End Sub

    Public Function Item(ByVal index As Integer) As ClsSTMDCube
        Return CType(Me.List.Item(index), ClsSTMDCube)
    End Function

    Public Sub Remove(ByVal index As Integer)
        ' Indexes outside 0 to Count - 1 are ignored without an error.
        If index <= Me.Count - 1 And index >= 0 Then Me.List.RemoveAt(index)
    End Sub

    Public Function Exists(ByVal index As Integer) As Boolean
        If index > Me.Count - 1 Or index < 0 Then
            Return False
        Else
            Return True
        End If
    End Function
End Class

''' <summary>
''' One cube of a catalog; Name and ActiveConnection must be set before InitializeDimensions.
''' </summary>
Public Class ClsSTMDCube
    Protected mstrName As String
    Protected mstrDescription As String
    Protected mstrCubeType As String
    Protected mstrCatalog As String
    Protected mdatLastUpdate As DateTime
    Protected mobjDimensions As ClsSTMDDimensions
    Protected mstrDefault As String
    Protected mstrActiveConnection As String
    ''' <summary>
    ''' Holds the catalog only while InitializeDimensions runs; it is set back to Nothing at the
    ''' end.
    ''' </summary>
    Protected oConn As ADOMD.Catalog

    Public Property Name() As String
        Get
            Return Me.mstrName
        End Get
        Set(ByVal Value As String)
            Me.mstrName = Value
        End Set
    End Property

    Public Property Description() As String
        Get
            Return Me.mstrDescription
        End Get
        Set(ByVal Value As String)
            Me.mstrDescription = Value
        End Set
    End Property

    Public Property CubeType() As String
        Get
            Return Me.mstrCubeType
        End Get
        Set(ByVal Value As String)
            Me.mstrCubeType = Value
        End Set
    End Property

    Public Property CatalogName() As String
        Get
            Return Me.mstrCatalog
        End Get
        Set(ByVal Value As String)
            Me.mstrCatalog = Value
        End Set
    End Property

    Public Property LastSchemaUpdate() As DateTime
        Get
            Return Me.mdatLastUpdate
        End Get
        Set(ByVal Value As DateTime)
            Me.mdatLastUpdate = Value
        End Set
    End Property

    ''' <summary>
    ''' Returns Nothing until InitializeDimensions has been called.
    ''' </summary>
    Public ReadOnly Property Dimensions() As ClsSTMDDimensions
        Get
            Return Me.mobjDimensions
        End Get
    End Property

    Public Property DefaultCommand() As String
        Get
            Return Me.mstrDefault
        End Get
        Set(ByVal Value As String)
            Me.mstrDefault = Value
        End Set
    End Property

    Public Property ActiveConnection() As String
        Get
            Return Me.mstrActiveConnection
        End Get
        Set(ByVal Value As String)
            Me.mstrActiveConnection = Value
        End Set
    End Property

    ''' <summary>
    ''' Lists every dimension of the cube named by Name in server order, giving each the cube name,
    ''' the connection string and Type 1; their hierarchies are not loaded here.
    ''' </summary>
    Public Sub InitializeDimensions()
        Dim intRow As Integer
        Dim objDCollection As ClsSTMDDimension
        mobjDimensions = New ClsSTMDDimensions
        oConn = New ADOMD.Catalog
        oConn.ActiveConnection = Me.mstrActiveConnection
        ' The cube is looked up by name on each access; if no cube has that name the error goes to
        ' the caller and Dimensions is left partly filled or empty.
        For intRow = 0 To oConn.CubeDefs.Item(mstrName).Dimensions.Count - 1
            objDCollection = New ClsSTMDDimension
            objDCollection.Name = oConn.CubeDefs.Item(mstrName).Dimensions(intRow).Name
            objDCollection.Cube = Me.mstrName
            objDCollection.Description = oConn.CubeDefs.Item(mstrName).Dimensions(intRow).Description
            objDCollection.ActiveConnection = Me.mstrActiveConnection
            objDCollection.Type = 1
            Me.mobjDimensions.Add(objDCollection)
            ' Clearing the local reference does not affect the dimension, which the collection
            ' still holds.
            objDCollection = Nothing
        Next
        oConn = Nothing
    End Sub

    Public Sub GetDefaultCommand()

    End Sub

    Public Sub SaveXML()

    End Sub
End Class

''' <summary>
''' Typed list of ClsSTMDCatalog.
''' </summary>
Public Class ClsSTMDCatalogs
    Inherits System.Collections.CollectionBase
    Protected mobjCatalog As ClsSTMDCatalog

    Public Sub Add(ByVal Value As ClsSTMDCatalog)
        Me.List.Add(Value)
    End Sub

    Public Function Item(ByVal index As Integer) As ClsSTMDCatalog
        Return CType(Me.List.Item(index), ClsSTMDCatalog)
    End Function

    Public Sub Remove(ByVal index As Integer)
        ' Indexes outside 0 to Count - 1 are ignored without an error.
        If index <= Me.Count - 1 And index >= 0 Then Me.List.RemoveAt(index)
    End Sub

    Public Function Exists(ByVal index As Integer) As Boolean
        If index > Me.Count - 1 Or index < 0 Then
            Return False
        Else
            Return True
        End If
    End Function
End Class

''' <summary>
''' Root of the metadata tree; setting ActiveConnection and calling InitializaCubes loads cubes and
''' their dimensions in one pass.
''' </summary>
Public Class ClsSTMDCatalog
    Protected mstrName As String
    Protected mobjCubeDefs As ClsSTMDCubeDefs
    Protected mstrActiveConnection As String
    Protected mstrServerName As String
    Protected oConn As ADOMD.Catalog

    Public Property Name() As String
        Get
            Return Me.mstrName
        End Get
        Set(ByVal Value As String)
            Me.mstrName = Value
        End Set
    End Property

    Public ReadOnly Property CubeDefs() As ClsSTMDCubeDefs
        Get
            Return Me.mobjCubeDefs
        End Get
    End Property

    Public Property ActiveConnection() As String
        Get
            Return Me.mstrActiveConnection
        End Get
        Set(ByVal Value As String)
            Me.mstrActiveConnection = Value
        End Set
    End Property

    Public Property ServerName() As String
        Get
            Return Me.mstrServerName
        End Get
        Set(ByVal Value As String)
            Me.mstrServerName = Value
        End Set
    End Property

    ''' <summary>
    ''' Walks the cube defs by position; because each cube then runs InitializeDimensions, one call
    ''' opens 1 + N catalogs for N cubes, and any lookup or conversion error stops the loop with the
    ''' cubes added so far kept.
    ''' </summary>
    Public Sub InitializaCubes()
        Dim intRow As Integer
        Dim objCCollection As ClsSTMDCube
        mobjCubeDefs = New ClsSTMDCubeDefs
        oConn = New ADOMD.Catalog
        oConn.ActiveConnection = Me.mstrActiveConnection
        For intRow = 0 To oConn.CubeDefs.Count - 1
            objCCollection = New ClsSTMDCube
            objCCollection.Name = oConn.CubeDefs(intRow).Name
            ' A blank description is stored as a single space rather than passed through.
            If oConn.CubeDefs(intRow).Description = "" Then
                objCCollection.Description = " "
            Else
                objCCollection.Description = oConn.CubeDefs(intRow).Description
            End If
            ' These three values are read by ordinal position in the cube's property collection;
            ' if a value cannot be converted, CType raises InvalidCastException and the loop
            ' stops.
            objCCollection.CubeType = CType((oConn.CubeDefs(intRow).Properties(3).Value), String)
            objCCollection.CatalogName = CType((oConn.CubeDefs(intRow).Properties(0).Value), String)
            objCCollection.LastSchemaUpdate = CType((oConn.CubeDefs(intRow).Properties(6).Value), DateTime)
            ' Builds an MDX query over the whole cube by name, for example a cube named Sales
            ' gives SELECT FROM [Sales].
            objCCollection.DefaultCommand = "SELECT FROM [" & oConn.CubeDefs(intRow).Name & "]"
            objCCollection.ActiveConnection = Me.ActiveConnection
            ' Runs after Name and ActiveConnection are set, since InitializeDimensions finds the
            ' cube by Name through its own connection.
            objCCollection.InitializeDimensions()
            ' The cube is added only after its dimensions load, so a cube whose dimension load
            ' fails never appears in CubeDefs.
            Me.mobjCubeDefs.Add(objCCollection)
            objCCollection = Nothing
        Next
        oConn = Nothing
    End Sub

End Class

''' <summary>
''' Typed list of ClsSTCmdMember that also carries an MDX expression string; the expression is
''' stored as given and is not built from the items.
''' </summary>
Public Class ClsSTCmdMemberSet
    Inherits System.Collections.CollectionBase
    Protected mstrExpression As String
    Protected mobjMember As ClsSTCmdMember

    Public Property MDXExpression() As String
        Get
            Return Me.mstrExpression
        End Get
        Set(ByVal Value As String)
            Me.mstrExpression = Value
        End Set
    End Property

    Public Sub Add(ByVal Value As ClsSTCmdMember)
        Me.List.Add(Value)
    End Sub

    Public Function Item(ByVal index As Integer) As ClsSTCmdMember
        Return CType(Me.List.Item(index), ClsSTCmdMember)
    End Function

    Public Sub Remove(ByVal index As Integer)
        ' Indexes outside 0 to Count - 1 are ignored without an error.
        If index > Me.Count - 1 Or index < 0 Then Exit Sub
        Me.List.RemoveAt(index)
    End Sub

    Public Function Exists(ByVal index As Integer) As Boolean
        If index > Me.Count - 1 Or index < 0 Then
            Return False
        Else
            Return True
        End If
    End Function
End Class

''' <summary>
''' All fields are Protected and exposed only through read-only properties or functions, so they can
''' be assigned only inside this class or a derived one.
''' </summary>
Public Class ClsSTCmdMember
    Protected mstrParent As String
    Protected mstrName As String
    Protected mintLevelNum As Integer
    Protected mstrLevel As String
    Protected mbolHasChildern As Boolean
    Protected mstrHierarchy As String
    Protected mstrDimension As String
    Protected mintChilderns As Integer
    Protected mcolChilderns As Collection

    Public ReadOnly Property Parent() As String
        Get
            Return Me.mstrParent
        End Get
    End Property

    Public ReadOnly Property Name() As String
        Get
            Return Me.mstrName
        End Get
    End Property

    Public ReadOnly Property LevelNumber() As Integer
        Get
            Return Me.mintLevelNum
        End Get
    End Property

    Public ReadOnly Property Level() As String
        Get
            Return Me.mstrLevel
        End Get
    End Property

    Public ReadOnly Property HasChildern() As Boolean
        Get
            Return Me.mbolHasChildern
        End Get
    End Property

    Public ReadOnly Property Hierarchy() As String
        Get
            Return Me.mstrHierarchy
        End Get
    End Property

    Public ReadOnly Property Dimension() As String
        Get
            Return Me.mstrDimension
        End Get
    End Property

    ''' <summary>
    ''' Returns the stored Collection reference itself, so changes made by the caller show up in
    ''' this member; it is Nothing unless assigned.
    ''' </summary>
    Public Function GetChildern() As Collection
        Return Me.mcolChilderns
    End Function

    ''' <summary>
    ''' Returns the separately stored count, not the Count of the collection from GetChildern, so
    ''' the two values are not kept in step here.
    ''' </summary>
    Public Function GetChildCount() As Integer
        Return Me.mintChilderns
    End Function

End Class

''' <summary>
''' Typed list of ClsSTCmdDimension.
''' </summary>
Public Class ClsSTCmdDimensionSet
    Inherits System.Collections.CollectionBase
    ''' <summary>
    ''' Each set creates one ClsSTCmdDimension when constructed, which is kept apart from the list
    ''' items and builds its own ClsSTCmdAxis in turn.
    ''' </summary>
    Protected mobjDimensions As New ClsSTCmdDimension
 

    Public Sub Add(ByVal Value As ClsSTCmdDimension)
        Me.List.Add(Value)
    End Sub

    Public Function Item(ByVal index As Integer) As ClsSTCmdDimension
        Return CType(Me.List.Item(index), ClsSTCmdDimension)
    End Function

    Public Sub Remove(ByVal index As Integer)
        ' Indexes outside 0 to Count - 1 are ignored without an error.
        If index > Me.Count - 1 Or index < 0 Then Exit Sub
        Me.List.RemoveAt(index)
    End Sub

    Public Function Exists(ByVal index As Integer) As Boolean
        If index > Me.Count - 1 Or index < 0 Then
            Return False
        Else
            Return True
        End If
    End Function
End Class

Public Class ClsSTCmdDimension
    Protected mcolMembers As Collection
    Protected mobjAxis As New ClsSTCmdAxis

    ''' <summary>
    ''' Returns the stored Collection reference, which is Nothing unless assigned inside this class
    ''' or a derived one.
    ''' </summary>
    Public ReadOnly Property MemberSet() As Collection
        Get
            Return Me.mcolMembers
        End Get

    End Property

    ''' <summary>
    ''' Each dimension owns its own axis object, created when the dimension is constructed.
    ''' </summary>
    Public ReadOnly Property Axis() As ClsSTCmdAxis
        Get
            Return Me.mobjAxis
        End Get

    End Property


End Class


''' <summary>
''' Holds a pivot command's MDX text, its XML form and its axes.
''' </summary>
Public Class ClsSTCmdCommand

    Protected mstrMDXString As String    'Pivot Command Mdx String

    Protected mstrMDXXML As String   'Pivot Command Mdx xml

    Protected mobjAxes As ClsSTCmdAxes    'Pivot Command Axes

    Protected mstrResult As String   'Pivot Command Result note : This is to get Result is suc or fail

    Protected mstrExecute As String  'Execute Pivot Command

    Public Property MDXString() As String
        Get
            Return Me.mstrMDXString

        End Get
        Set(ByVal Value As String)
            Me.mstrMDXString = Value
        End Set
    End Property

    Public Property MDXXML() As String
        Get
            Return Me.mstrMDXXML

        End Get
        Set(ByVal Value As String)
            Me.mstrMDXXML = Value
        End Set
    End Property

    ''' <summary>
    ''' The setter stores the given axes reference without copying it, so later changes through
    ''' either reference are shared.
    ''' </summary>
    Public Property CmdAxes() As ClsSTCmdAxes
        Get
            Return Me.mobjAxes

        End Get
        Set(ByVal Value As ClsSTCmdAxes)
            Me.mobjAxes = Value

        End Set
    End Property

    Public ReadOnly Property Result() As String
        Get
            Return Me.mstrResult
        End Get
    End Property


    ''' <summary>
    ''' Returns the stored string without running a query.
    ''' </summary>
    Public Function Execute() As String
        Return Me.mstrExecute
    End Function

    Public Sub SaveXML()

    End Sub

    Public Sub LoadXML()

    End Sub

    Public Sub CheckMDXSyntax()

    End Sub
End Class
''' <summary>
''' One axis of a pivot command, with two filters each made of two values and a member set, plus a
''' sort member set and a dimension set.
''' </summary>
Public Class ClsSTCmdAxis
    Protected mstrAxisType As String 'row or column or filter
    Protected mbolFilter1Elim As Boolean
    Protected mstr1Val1 As String
    Protected mstr1Val2 As String
    ''' <summary>
    ''' Both filter member sets and the sort set are created with the axis, so they are non-Nothing
    ''' until a setter replaces them, and a setter may store Nothing.
    ''' </summary>
    Protected mobj1Set As New ClsSTCmdMemberSet
    Protected mbolFilter2Elim As Boolean
    Protected mstr2Val1 As String
    Protected mstr2Val2 As String
    Protected mobj2Set As New ClsSTCmdMemberSet
    Protected mstrSortType As String
    Protected mobjSort As New ClsSTCmdMemberSet
    ''' <summary>
    ''' Has no New, so building a ClsSTCmdDimensionSet, its ClsSTCmdDimension and that dimension's
    ''' ClsSTCmdAxis stops here instead of creating a set again in a loop; this property is Nothing
    ''' until assigned.
    ''' </summary>
    Protected mobjdimensionset As ClsSTCmdDimensionSet
    Protected mbolEmpty As Boolean


    Public ReadOnly Property AxisType() As String
        Get
            Return Me.mstrAxisType
        End Get
    End Property

    ''' <summary>
    ''' Read-only; the flag can change only inside this class or a derived one.
    ''' </summary>
    Public ReadOnly Property Filter1IsEliminate() As Boolean
        Get
            Return Me.mbolFilter1Elim
        End Get
    End Property

    Public Property Filter1Val1() As String
        Get
            Return Me.mstr1Val1
        End Get
        Set(ByVal Value As String)
            Me.mstr1Val1 = Value
        End Set
    End Property

    Public Property Filter1Val2() As String
        Get
            Return Me.mstr1Val2
        End Get
        Set(ByVal Value As String)
            Me.mstr1Val2 = Value
        End Set
    End Property

    Public Property Filter1MemberSet() As ClsSTCmdMemberSet
        Get
            Return Me.mobj1Set
        End Get
        Set(ByVal Value As ClsSTCmdMemberSet)
            Me.mobj1Set = Value
        End Set
    End Property

    Public ReadOnly Property Filter2IsEliminate() As Boolean
        Get
            Return Me.mbolFilter2Elim
        End Get
    End Property

    Public Property Filter2Val1() As String
        Get
            Return Me.mstr2Val1
        End Get
        Set(ByVal Value As String)
            Me.mstr2Val1 = Value
        End Set
    End Property

    Public Property Filter2Val2() As String
        Get
            Return Me.mstr2Val2
        End Get
        Set(ByVal Value As String)
            Me.mstr2Val2 = Value
        End Set
    End Property

    Public Property Filter2MemberSet() As ClsSTCmdMemberSet
        Get
            Return Me.mobj2Set
        End Get
        Set(ByVal Value As ClsSTCmdMemberSet)
            Me.mobj2Set = Value
        End Set
    End Property

    Public Property SortType() As String
        Get
            Return Me.mstrSortType
        End Get
        Set(ByVal Value As String)
            Me.mstrSortType = Value
        End Set
    End Property

    Public Property SortMemberSet() As ClsSTCmdMemberSet
        Get
            Return Me.mobjSort
        End Get
        Set(ByVal Value As ClsSTCmdMemberSet)
            Me.mobjSort = Value
        End Set
    End Property

    Public Property DimensionSet() As ClsSTCmdDimensionSet
        Get
            Return Me.mobjdimensionset
        End Get
        Set(ByVal Value As ClsSTCmdDimensionSet)
            Me.mobjdimensionset = Value
        End Set
    End Property

    ''' <summary>
    ''' Read-only; mbolEmpty is not derived from the member sets, so it does not follow their
    ''' contents.
    ''' </summary>
    Public ReadOnly Property IsEmpty() As Boolean
        Get
            Return Me.mbolEmpty
        End Get
    End Property

End Class

''' <summary>
''' Typed list of ClsSTCmdAxis, the type held by ClsSTCmdCommand.CmdAxes.
''' </summary>
Public Class ClsSTCmdAxes
    Inherits System.Collections.CollectionBase
    ''' <summary>
    ''' Creates one axis when the collection is constructed; it is separate from the list, so Count
    ''' starts at 0.
    ''' </summary>
    Protected mobjAxis As New ClsSTCmdAxis

    Public Sub Add(ByVal Value As ClsSTCmdAxis)
        Me.List.Add(Value)
    End Sub

    Public Function Item(ByVal index As Integer) As ClsSTCmdAxis
        Return CType(Me.List.Item(index), ClsSTCmdAxis)
    End Function

    Public Sub Remove(ByVal index As Integer)
        ' Indexes outside 0 to Count - 1 are ignored without an error.
        If index > Me.Count - 1 Or index < 0 Then Exit Sub
        Me.List.RemoveAt(index)
    End Sub

    ''' <summary>
    ''' Tests only whether the index is a valid position in the list.
    ''' </summary>
    Public Function Exists(ByVal index As Integer) As Boolean
        If index > Me.Count - 1 Or index < 0 Then
            Return False
        Else
            Return True
        End If
    End Function
End Class
