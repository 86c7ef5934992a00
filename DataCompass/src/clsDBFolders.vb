Imports DataCompass.clsDBConnect
Imports System.text
Imports System.Data.Odbc
''' <summary>
''' Holds one ST_Folders row in memory. Each database method creates its own clsDBConnect and calls
''' Connect, then one statement, then DisConnect, so no connection is kept between calls.
''' </summary>
Public Class clsDBFolders
    Private Folder_Id As Integer
    Private Folder_Name As String
    ''' <summary>
    ''' Written into the SQL as a bare number. It refers to another folder's FolderId, and zero is
    ''' sent as-is when it was never set.
    ''' </summary>
    Private ParentFolder_Id As Integer
    Private Folder_Description As String

    Protected Creation_Date As DateTime
    Protected Created_By As Integer
    Protected Updated_By As Integer
    Protected Update_Date As DateTime
    Protected Table_Name As String
    Protected Is_New As Boolean
    Property FolderId() As Integer
        Get
            Return Folder_Id
        End Get
        Set(ByVal Value As Integer)
            Folder_Id = Value
        End Set
    End Property
    Property FolderName() As String
        Get
            Return Folder_Name
        End Get
        Set(ByVal Value As String)
            Folder_Name = Value
        End Set
    End Property
    Property ParentFolderId() As Integer
        Get
            Return ParentFolder_Id
        End Get
        Set(ByVal Value As Integer)
            ParentFolder_Id = Value
        End Set
    End Property
    Property FolderDescription() As String
        Get
            Return Folder_Description
        End Get
        Set(ByVal Value As String)
            Folder_Description = Value
        End Set
    End Property
    Property CreatedBy() As Integer
        Get
            Return Created_By
        End Get
        Set(ByVal Value As Integer)
            Created_By = Value
        End Set
    End Property
    Property CreationDate() As DateTime
        Get
            Return Creation_Date
        End Get
        Set(ByVal Value As DateTime)
            Creation_Date = Value
        End Set
    End Property
    Property UpdatedBy() As Integer
        Get
            Return Updated_By
        End Get
        Set(ByVal Value As Integer)
            Updated_By = Value
        End Set
    End Property
    Property UpdateDate() As DateTime
        Get
            Return Update_Date
        End Get
        Set(ByVal Value As DateTime)
            Update_Date = Value
        End Set
    End Property

    Property TableName() As String
        Get
            Return Table_Name
        End Get
        Set(ByVal Value As String)
            Table_Name = Value
        End Set
    End Property
    Property IsNew() As Boolean
        Get
            Return Is_New
        End Get
        Set(ByVal Value As Boolean)
            Is_New = Value
        End Set
    End Property


    ''' <summary>
    ''' Inserts the current property values as a new ST_Folders row. Each text value has every
    ''' single quote doubled, so a name such as O'Neil becomes O''Neil and the string literal stays
    ''' closed. Dates use the sortable "s" pattern yyyy-MM-ddTHH:mm:ss. FolderId is not in the
    ''' column list.
    ''' </summary>
    Function SetValues()
        Dim objDBConnect As New clsDBConnect
        Dim sQuery As String = "Insert into ST_Folders(FolderName,ParentFolderId,FolderDescription,CreationDate,CreatedBy,LastUpdateDate,UpdatedBy)Values('" & Replace(FolderName, "'", "''") & "'," & ParentFolderId & ",'" & Replace(FolderDescription, "'", "''") & "','" & CreationDate.ToString("s") & "'," & CreatedBy & ",'" & UpdateDate.ToString("s") & "'," & UpdatedBy & ")"
        objDBConnect.Connect()
        objDBConnect.ExecUpdate(sQuery)
        objDBConnect.DisConnect()
        objDBConnect = Nothing
    End Function
    Function SetValues(ByVal F_Id As Integer)
        Dim objDBConnect As New clsDBConnect
        objDBConnect.Connect()
        Dim sSaveQuery As String
        objDBConnect.ExecQuery(sSaveQuery, "ST_Folders")
        objDBConnect.DisConnect()
        objDBConnect = Nothing
    End Function

    ''' <summary>
    ''' Loads the first ST_Folders row whose FolderName equals F_Name, doubling quotes in the name
    ''' as the insert does. If no row matches, every property keeps its earlier value. If several
    ''' rows share the name, only the first row the reader returns is used.
    ''' </summary>
    Sub getValues(ByVal F_Name As String)
        Dim objDBConnect As New clsDBConnect
        Dim sQuery As String = "Select * from St_Folders where FolderName='" & Replace(F_Name, "'", "''") & "'"
        Dim oDataReader As OdbcDataReader
        objDBConnect.Connect()
        oDataReader = objDBConnect.ExecQueryReader(sQuery)
        If oDataReader.Read() Then
            ' Columns are read by name and converted implicitly to each property's type, so a
            ' renamed column makes this lookup fail when it runs.
            Me.FolderId = oDataReader("FolderId")
            Me.FolderName = oDataReader("FolderName")
            Me.ParentFolderId = oDataReader("ParentFolderId")
            Me.FolderDescription = oDataReader("FolderDescription")

            Me.CreationDate = oDataReader("CreationDate")
            Me.CreatedBy = oDataReader("CreatedBy")
            ' The table column is LastUpdateDate, matching the name used by the insert, while the
            ' property is UpdateDate.
            Me.UpdateDate = oDataReader("LastUpdateDate")
            Me.UpdatedBy = oDataReader("UpdatedBy")

        End If
        ' The reader is closed before the connection is dropped.
        oDataReader.Close()
        objDBConnect.DisConnect()
        objDBConnect = Nothing
    End Sub
    ''' <summary>
    ''' Removes only the folder whose FolderId equals F_Id. Rows whose ParentFolderId points at it
    ''' are not touched by this statement.
    ''' </summary>
    Sub Delete(ByVal F_Id As Integer)
        Dim objDBConnect As New clsDBConnect
        Dim sQuery As String = "Delete from St_Folders where FolderId=" & F_Id
        objDBConnect.Connect()
        objDBConnect.ExecUpdate(sQuery)
        objDBConnect.DisConnect()
        objDBConnect = Nothing
    End Sub

End Class
