''' <summary>
''' Holds one ST_UserServer row, which links a user to a server, along with creation and update
''' audit fields.
''' </summary>
Public Class clsDBUserServer
    Private User_ServerId As Integer
    Private User_Id As Integer
    Private Server_Id As Integer
    Protected Creation_Date As Date
    Protected Created_By As Integer
    Protected Updated_By As Integer
    Protected Update_Date As Date

    Public Property UserServerId() As Integer
        Get
            Return User_ServerId
        End Get
        Set(ByVal Value As Integer)
            User_ServerId = Value

        End Set
    End Property
    Public Property UserId() As Integer
        Get
            Return User_Id
        End Get
        Set(ByVal Value As Integer)
            User_Id = Value
        End Set
    End Property
    Public Property ServerId() As Integer
        Get
            Return Server_Id
        End Get
        Set(ByVal Value As Integer)
            Server_Id = Value
        End Set
    End Property
    Public Property CreatedBy() As Integer
        Get
            Return Created_By
        End Get
        Set(ByVal Value As Integer)
            Created_By = Value
        End Set
    End Property
    Public Property CreationDate() As DateTime
        Get
            Return Creation_Date
        End Get
        Set(ByVal Value As DateTime)
            Creation_Date = Value
        End Set
    End Property
    Public Property UpdatedBy() As Integer
        Get
            Return Updated_By
        End Get
        Set(ByVal Value As Integer)
            Updated_By = Value
        End Set
    End Property
    Public Property UpdateDate() As DateTime
        Get
            Return Update_Date
        End Get
        Set(ByVal Value As DateTime)
            Update_Date = Value
        End Set
    End Property

    ''' <summary>
    ''' Inserts a new link row. UserServerId is left out of the insert. Dates are written in the
    ''' sortable ISO form, whatever the current culture. No Return is set, so the result is
    ''' always False.
    ''' </summary>
    Public Function SetValues() As Boolean
        Dim S_Object As New clsDBConnect
        Dim strQuery As String
        strQuery = "Insert into ST_UserServer(UserId,ServerId,CreationDate,CreatedBy,LastUpdateDate,UpdatedBy)values(" & UserId & "," & ServerId & ",'" & CreationDate.ToString("s") & "'," & CreatedBy & ",'" & UpdateDate.ToString("s") & "'," & UpdatedBy & ")"
        S_Object.Connect()
        S_Object.ExecQuery(strQuery, "ST_UserServer")

        S_Object.DisConnect()
        S_Object = Nothing

    End Function
    Public Sub GetValue()
        Dim S_Object As New clsDBConnect
        Dim strQuery As String
        Dim smReader As System.Data.Odbc.OdbcDataReader
        ' Loads the link whose id is in UserServerId, so that property must be set before the
        ' call. If there is no such row, the properties keep their previous values. A NULL column
        ' throws when converted to Integer or Date.
        strQuery = "Select * from ST_UserServer where UserServerId=" & UserServerId
        S_Object.Connect()
        smReader = S_Object.ExecQueryReader(strQuery)
        If smReader.Read Then
            UserServerId = smReader("UserServerId")
            UserId = smReader("UserId")
            ServerId = smReader("ServerId")
            CreationDate = smReader("CreationDate")
            CreatedBy = smReader("CreatedBy")
            UpdateDate = smReader("LastUpdateDate")
            UpdatedBy = smReader("UpdatedBy")
        End If
        S_Object.DisConnect()
        S_Object = Nothing
    End Sub
    ''' <summary>
    ''' With Flag = 1, U_Id is a user id and all of that user's server links are deleted. Any other
    ''' Flag treats U_Id as a UserServerId and deletes that single link.
    ''' </summary>
    Public Sub Delete(ByVal U_Id As Integer, ByVal Flag As Integer)
        Dim S_Object As New clsDBConnect
        Dim strQuery As String
        Dim smReader As System.Data.Odbc.OdbcDataReader
        If Flag = 1 Then
            strQuery = "Delete from ST_UserServer where UserId=" & U_Id
        Else
            strQuery = "Delete from ST_UserServer where UserServerId=" & U_Id
        End If
        S_Object.Connect()
        S_Object.ExecUpdate(strQuery)
        S_Object.DisConnect()
        S_Object = Nothing
    End Sub


End Class
