''' <summary>
''' An OLAP server, or a local cube file named by its path, with its catalogs. Name must be set
''' before InitializeCatalogs. Catalogs stays Nothing until it runs.
''' </summary>
Public Class ClsSTMDServer
    Protected mstrName As String
    Protected mstrActiveConnection As String
    Protected mobjCatalogs As ClsSTMDCatalogs

    Public Property Name() As String
        Get
            Return Me.mstrName
        End Get
        Set(ByVal Value As String)
            Me.mstrName = Value
        End Set
    End Property

    ''' <summary>
    ''' The connection string of the server. When it is empty, one is built from Name.
    ''' </summary>
    Public Property ActiveConnection() As String
        Get
            Return Me.mstrActiveConnection
        End Get
        Set(ByVal Value As String)
            Me.mstrActiveConnection = Value
        End Set
    End Property

    Public ReadOnly Property Catalogs() As ClsSTMDCatalogs
        Get
            Return Me.mobjCatalogs
        End Get
    End Property

    ''' <summary>
    ''' Builds every catalog of the server and, through InitializaCubes, every cube of each
    ''' catalog with its dimensions.
    ''' </summary>
    Public Sub InitializeCatalogs()
        Dim intRow As Integer
        Dim objCCollection As ClsSTMDCatalog
        Dim strConn As String
        Dim objDB As New ZalviRel.clsDBConnection(Me.mstrName)
        Dim dtbCatalogs As System.Data.DataTable
        mobjCatalogs = New ClsSTMDCatalogs
        dtbCatalogs = objDB.getDatabases()
        objDB.CloseConn()
        strConn = Me.mstrActiveConnection
        If strConn = "" Then strConn = "Provider=MSOLAP.2;Data Source=" & QuoteConnValue(Me.mstrName) & ";"
        For intRow = 0 To dtbCatalogs.Rows.Count - 1
            objCCollection = New ClsSTMDCatalog
            objCCollection.Name = CType(dtbCatalogs.Rows(intRow)(0), String)
            objCCollection.ServerName = Me.mstrName
            objCCollection.ActiveConnection = strConn & "Initial Catalog=" & QuoteConnValue(objCCollection.Name) & ";"
            objCCollection.InitializaCubes()
            Me.mobjCatalogs.Add(objCCollection)
            objCCollection = Nothing
        Next
    End Sub
End Class
