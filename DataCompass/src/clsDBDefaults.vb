Imports LicenceProtector24
Imports System.Windows.Forms

''' <summary>
''' Maps one ST_Defaults row, keyed by DefaultId, to properties. getValues loads the properties from
''' the row, and SetValues writes them back as an update or an insert.
''' </summary>
Public Class clsDBDefaults


#Region " Public Defaults of data variables "

    Private Default_Id As Integer
    Private Default_Value As String
    Private Default_Name As String
    Private Default_Description As String

#End Region

#Region " Audit Declaration "

    ''' <summary>
    ''' The audit fields are Protected so derived classes can set them directly. SetValues writes
    ''' the creation fields only when it inserts.
    ''' </summary>
    Protected Creation_Date As DateTime
    Protected Created_By As Integer
    Protected Updated_By As Integer
    Protected Update_Date As DateTime
    Protected Table_Name As String
    Protected Is_New As Boolean

#End Region

#Region " Public Properties "

    Public Property DefaultId() As Integer
        Get
            Return Me.Default_Id
        End Get
        Set(ByVal Value As Integer)
            Me.Default_Id = Value
        End Set
    End Property
    Public Property DefaultValue() As String
        Get
            Return Me.Default_Value
        End Get
        Set(ByVal Value As String)
            Me.Default_Value = Value
        End Set
    End Property
    Public Property DefaultName() As String
        Get
            Return Me.Default_Name
        End Get
        Set(ByVal Value As String)
            Me.Default_Name = Value
        End Set
    End Property

    Public Property DefaultDescription() As String
        Get
            Return Me.Default_Description
        End Get
        Set(ByVal Value As String)
            Me.Default_Description = Value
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

#Region " Functional Methods "

    ''' <summary>
    ''' Returns False without touching the database when DefaultId, CreatedBy, DefaultName or
    ''' DefaultValue is zero or empty; DefaultDescription may be blank. Otherwise it checks whether
    ''' the row exists, builds an UPDATE or an INSERT, and returns True once that statement has been
    ''' sent.
    ''' </summary>
    Public Function SetValues() As Boolean

        ' Sets the data values of ST_Defaults for Insert or Update ...
        Dim dbconnection As New clsDBConnect
        Dim strSql As String
        ' These locals shadow the Protected fields of the same name and are used only in the
        ' empty-string checks below.
        Dim Creation_Date As String = Convert.ToString(CreationDate)
        Dim Update_Date As String = Convert.ToString(UpdateDate)
        If Me.DefaultId = 0 Or Me.DefaultName = "" Or _
           Me.DefaultValue = "" Or Creation_Date = "" Or _
           Me.CreatedBy = 0 Or Update_Date = "" Then
            Return False
        Else
            ' This lookup only decides between UPDATE and INSERT; the row's columns are not read.
            strSql = "Select * from ST_Defaults  WHERE DefaultId =" & Me.DefaultId
            dbconnection.Connect()
            Dim reader As Odbc.OdbcDataReader = dbconnection.ExecQueryReader(strSql)
            If reader.Read Then
                ' Dates use the "s" format, yyyy-MM-ddTHH:mm:ss, and every text value has its
                ' quotes doubled, so a DefaultName of it's goes into the literal as it''s.
                strSql = "UPDATE ST_Defaults SET DefaultName='" & _
                Replace(Me.DefaultName, "'", "''") & "',DefaultValue='" & _
                Replace(Me.DefaultValue, "'", "''") & "',DefaultDescription='" & _
                Replace(Me.DefaultDescription, "'", "''") & "',LastUpdateDate='" & _
                UpdateDate.ToString("s") & "',Updatedby='" & CStr(UpdatedBy) & " 'WHERE DefaultId =" & CStr(DefaultId)
            Else
                ' The insert also sets CreationDate and CreatedBy, which the update leaves
                ' unchanged on an existing row.
                strSql = "Insert Into  ST_Defaults( DefaultId,DefaultName,DefaultValue," & _
                         " DefaultDescription,CreationDate,CreatedBy," & _
                         "LastUpdateDate,UpdatedBy )" & _
                         " values(" & CStr(DefaultId) & ",'" & _
                         Replace(DefaultName, "'", "''") & "','" & _
                         Replace(DefaultValue, "'", "''") & "','" & _
                         Replace(DefaultDescription, "'", "''") & "','" & _
                        CreationDate.ToString("s") & "'," & CStr(CreatedBy) & _
                         ",'" & (UpdateDate.ToString("s")) & "'," & (CStr(UpdatedBy)) & ")"
            End If
            'Closing open reader
            reader.Close()
            ' insering the record into database
            Call dbconnection.DisConnect()
            ' The statement runs through ExecQuery after DisConnect and with no new Connect, the
            ' same way GetServerList calls it.
            dbconnection.ExecQuery(strSql, "ST_Defaults")
            Return True
        End If

    End Function

    ''' <summary>
    ''' Loads every property from the row for a DefaultId that is already set. When DefaultId is 0
    ''' it writes an error message into DefaultName and returns without running a query.
    ''' </summary>
    Public Sub getValues()

        ' Sets the value of properties from ST_Defaults

        If DefaultId = 0 Then
            Me.DefaultName = "Error Default Id values must be set"
            Exit Sub

        End If
        Dim dbconnection As New clsDBConnect
        Dim strSql As String = "Select * from ST_Defaults WHERE defaultId=" & CStr(DefaultId)
        dbconnection.Connect()
        Dim Reader As Odbc.OdbcDataReader = dbconnection.ExecQueryReader(strSql)

        ' When no row matches, every property keeps its prior value. Each column is converted to
        ' the property's type on assignment, so a NULL in any of these columns raises an invalid
        ' cast.
        If Reader.Read Then

            DefaultName = Reader.Item("DefaultName")
            DefaultValue = Reader.Item("DefaultValue")
            DefaultDescription = Reader.Item("DefaultDescription")
            CreationDate = Reader.Item("CreationDate")
            CreatedBy = Reader.Item("CreatedBy")
            UpdateDate = Reader.Item("LastUpdateDate")
            UpdatedBy = Reader.Item("UpdatedBy")

        End If
        Reader.Close()
        dbconnection.DisConnect()

    End Sub
#End Region
End Class
