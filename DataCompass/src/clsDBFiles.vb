Imports LicenceProtector24
Imports System.Windows.Forms
Imports System.IO.StreamReader
Imports System.IO

''' <summary>
''' Maps one ST_Files row to properties. SetValues resolves FolderName to a FolderId, loads the file
''' text from disk and stores it with the metadata. GetValues reads a row back and resolves its
''' FolderId to FolderName with a second query.
''' </summary>
Public Class clsDBFiles

#Region " Public declarations of Data Variables "

    Private File_Id As Integer
    Private File_Name As String
    Private File_Description As String
    Private Folder_Name As String
    ''' <summary>
    ''' Stored in the DisplayPath column and also used as the directory prefix when the file is
    ''' read, so it needs its trailing separator.
    ''' </summary>
    Private Dispaly_Path As String


#End Region

#Region " Audit Declaration "

    Protected Creation_Date As DateTime
    Protected Created_By As Integer
    Protected Updated_By As Integer
    Protected Update_Date As DateTime
    Protected Table_Name As String
    Protected Is_New As Boolean

#End Region

#Region " Public Properties "

    Public Property FileId() As Integer
        Get
            Return Me.File_Id
        End Get
        Set(ByVal value As Integer)
            Me.File_Id = value
        End Set
    End Property
    Public Property FileName() As String
        Get
            Return Me.File_Name
        End Get
        Set(ByVal Value As String)
            Me.File_Name = Value
        End Set
    End Property
    Public Property FileDescription() As String
        Get
            Return Me.File_Description
        End Get
        Set(ByVal Value As String)
            Me.File_Description = Value
        End Set
    End Property
    Public Property FolderName() As String
        Get
            Return Me.Folder_Name
        End Get
        Set(ByVal Value As String)
            Me.Folder_Name = Value
        End Set
    End Property
    Public Property CreatedBy() As Integer
        Get
            Return Me.Created_By
        End Get
        Set(ByVal Value As Integer)
            Me.Created_By = Value
        End Set
    End Property
    Public Property CreationDate() As DateTime
        Get
            Return Me.Creation_Date
        End Get
        Set(ByVal Value As DateTime)
            Me.Creation_Date = Value
        End Set
    End Property
    Public Property UpdatedBy() As Integer
        Get
            Return Me.Updated_By
        End Get
        Set(ByVal Value As Integer)
            Me.Updated_By = Value
        End Set
    End Property
    Public Property UpdateDate() As DateTime
        Get
            Return Me.Update_Date
        End Get
        Set(ByVal Value As DateTime)
            Me.Update_Date = Value
        End Set
    End Property
    Public Property DispalyPath() As String
        Get
            Return Me.Dispaly_Path
        End Get
        Set(ByVal Value As String)
            Me.Dispaly_Path = Value
        End Set
    End Property
    Public Property TableName() As String
        Get
            Return Me.Table_Name
        End Get

        Set(ByVal Value As String)
            Me.Table_Name = Value
        End Set
    End Property

    Public Property IsNew() As Boolean
        Get
            Return Me.Is_New
        End Get
        Set(ByVal Value As Boolean)
            Me.Is_New = Value
        End Set
    End Property


#End Region

#Region " Function Calls "

    ''' <summary>
    ''' Returns False when FileId, FileName, FolderId, DispalyPath, CreatedBy, UpdatedBy or the file
    ''' text is zero or empty, and True once the UPDATE or INSERT has been sent. The folder lookup
    ''' and the file read run before this check, so a missing file throws instead of returning
    ''' False.
    ''' </summary>
    Public Function SetValues() As Boolean

        ' Sets the data values of ST_Files for Insert or Update ...

        Dim dbconnection As New clsDBConnect
        Dim Creation_Date, Update_Date, Str, FMode, strSql As String
        Dim FolderId As Integer

        '*************Finding FolderId******************
        strSql = "Select FolderId from ST_Folders where FolderName = '" + Replace(Me.FolderName, "'", "''") + "'"
        ' An unknown FolderName leaves FolderId at 0, which later makes the method return False.
        dbconnection.Connect()
        Dim reader As Odbc.OdbcDataReader = dbconnection.ExecQueryReader(strSql)

        If reader.Read Then

            FolderId = reader("FolderId")

        End If
        '*************************************************
        '**************Reading File********************
        FMode = "max"
        ' The path is plain concatenation with a fixed .max extension, so a DispalyPath of
        ' C:\Reports\ with a FileName of Sales reads C:\Reports\Sales.max. An empty file gives an
        ' empty Str and a False result.
        Dim sr As StreamReader = New StreamReader(Me.DispalyPath + Me.FileName + "." + FMode)
        Str = sr.ReadToEnd()
        sr.Close()
        '***********************************************
        '**************Checking Data type**************
        Creation_Date = Convert.ToString(CreationDate)
        Update_Date = Convert.ToString(UpdateDate)

        If Me.FileId = 0 Or Me.FileName = "" Or _
           FolderId = 0 Or Str = "" Or Me.DispalyPath = "" Or _
           Me.CreatedBy = 0 Or Creation_Date = "" Or _
           Update_Date = "" Or Me.UpdatedBy = 0 Then

            Return False

        Else
            'If data type is right
            strSql = "Select * from ST_Files  WHERE FileId= " + CStr(Me.FileId)
            ' This second query reuses the same connection and only decides between UPDATE and
            ' INSERT.
            Dim reader1 As Odbc.OdbcDataReader = dbconnection.ExecQueryReader(strSql)

            If reader1.Read Then

                ' The whole file text goes into fileContents with its single quotes doubled, and
                ' the dates use the sortable "s" format.
                strSql = "UPDATE ST_Files" +
                " SET FileName='" + Replace(Me.FileName, "'", "''") + "',FolderId='" + CStr(FolderId) + _
                "',fileContents='" + Replace(Str, "'", "''") + "',FileDescription='" + Replace(Me.FileDescription, "'", "''") + _
                "',DisplayPath='" + Replace(Me.DispalyPath, "'", "''") + "',LastUpdateDate='" + _
                UpdateDate.ToString("s") + "',UpdatedBy='" + _
                CStr(Me.UpdatedBy) + "' WHERE FileId= " + CStr(Me.FileId)

            Else
                'inserting new record
                strSql = "Insert into ST_Files(" +
                " FileId,FileName,FolderId,fileContents,FileDescription,DisplayPath,CreationDate,CreatedBy,LastUpdateDate,UpdatedBy" +
                ")Values (" + CStr(Me.FileId) + ",'" + Replace(Me.FileName, "'", "''") + "'," + CStr(FolderId) + _
                ",'" + Replace(Str, "'", "''") + "','" + Replace(Me.FileDescription, "'", "''") + "','" + Replace(Me.DispalyPath, "'", "''") + "','" + _
                Me.CreationDate.ToString("s") + "'," + CStr(Me.CreatedBy) + ",'" + _
                Me.UpdateDate.ToString("s") + "'," + CStr(Me.UpdatedBy) + ")"

            End If
                sr.Close()
            ' insering the record into database
            Call dbconnection.DisConnect()

                ' The statement runs through ExecQuery after DisConnect and with no new Connect,
                ' in the same way as clsDBDefaults.SetValues.
                dbconnection.ExecQuery(strSql, "ST_Files")
                Return True
        End If

    End Function

    ''' <summary>
    ''' Loads the row for F_Id into the properties, then looks up FolderName from the row's
    ''' FolderId. The file contents go into a local only and are copied to no property.
    ''' </summary>
    Public Sub GetValues(ByVal F_Id As Integer)

        ' Sets the value of properties from ST_Files
        Dim dbconnection As New clsDBConnect
        Dim Reader As Odbc.OdbcDataReader
        Dim FolderId As Integer
        Dim Str As String


        Dim strSql As String = "Select *  from St_Files where FileId=" + CStr(F_Id)
        dbconnection.Connect()

        Reader = dbconnection.ExecQueryReader(strSql)

        ' With no matching row, the properties keep their values and FolderId stays 0, so the
        ' folder query runs for id 0. A NULL column raises an invalid cast on assignment.
        If Reader.Read Then

            FileId = Reader.Item("FileId")
            FileName = Reader.Item("FileName")
            FolderId = Reader.Item("FolderId")
            Str = Reader.Item("FileContents")
            FileDescription = Reader.Item("FileDescription")
            DispalyPath = Reader.Item("DisplayPath")
            CreationDate = Reader.Item("CreationDate")
            CreatedBy = Reader.Item("CreatedBy")
            UpdateDate = Reader.Item("LastUpdateDate")
            UpdatedBy = Reader.Item("Updatedby")

        End If

        strSql = " Select FolderName from St_Folders where FolderId=" + CStr(FolderId)
        ' The first reader is closed before the second query runs on the same connection.
        Reader.Close()
        Reader = dbconnection.ExecQueryReader(strSql)

        ' FolderName changes only when the folder row is found.
        If Reader.Read Then

            FolderName = Reader.Item("FolderName")

        End If
        dbconnection.DisConnect()
    End Sub
#End Region
End Class
