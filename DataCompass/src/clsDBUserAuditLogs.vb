''' <summary>
''' Holds one audit-log record for the ST_UserAuditLogs table and moves it to and from the database
''' through clsDBConnect. Each database method creates its own clsDBConnect, runs one SQL statement
''' built by string concatenation, and then disconnects, so calls share no connection. SetValues
''' inserts the current property values, GetValue fills the properties from the row with a given
''' AuditId, and Delete removes that row.
''' </summary>
Public Class clsDBUserAuditLogs

    Private Audit_Id As Integer
    Private Login_Id As Integer
    Private User_Name As String
    Private User_Ip As String
    Private Error_String As String
    ''' <summary>
    ''' Backs the Counter property. GetValue writes this field directly, which has the same effect
    ''' as setting Counter.
    ''' </summary>
    Private Count As Integer
    ''' <summary>
    ''' Declared as Date, which in Visual Basic is the same type as the DateTime used by the
    ''' CreationDate property.
    ''' </summary>
    Protected Creation_Date As Date
    Protected Table_Name As String
    Protected Is_New As Boolean

    Public Property AuditId() As Integer
        Get
            Return Audit_Id
        End Get
        Set(ByVal Value As Integer)
            Audit_Id = Value
        End Set
    End Property
    Public Property LoginId() As Integer
        Get
            Return Login_Id
        End Get
        Set(ByVal Value As Integer)
            Login_Id = Value
        End Set
    End Property
    Public Property UserName() As String
        Get
            Return User_Name
        End Get
        Set(ByVal Value As String)
            User_Name = Value
        End Set
    End Property
    Public Property UserIp() As String
        Get
            Return User_Ip
        End Get
        Set(ByVal Value As String)
            User_Ip = Value
        End Set
    End Property
    Public Property ErrorString() As String
        Get
            Return Error_String
        End Get
        Set(ByVal Value As String)
            Error_String = Value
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
    Public Property TableName() As String
        Get
            Return Table_Name
        End Get
        Set(ByVal Value As String)
            Table_Name = Value
        End Set
    End Property
    Public Property IsNew() As Boolean
        Get
            Return Is_New
        End Get
        Set(ByVal Value As Boolean)
            Is_New = Value
        End Set
    End Property
    Public Property Counter() As Integer
        Get
            Return Count
        End Get
        Set(ByVal Value As Integer)
            Count = Value
        End Set
    End Property
    ''' <summary>
    ''' Declared with no return type, so it returns Object. It reaches Return True only after
    ''' ExecUpdate has run. A failure in Connect or ExecUpdate surfaces as an exception, because no
    ''' path returns False.
    ''' </summary>
    Public Function SetValues()
        Dim S_DBConnect As New clsDBConnect
        Dim strQuery As String
        ' Single quotes in the text values are doubled, so they stay inside the SQL string
        ' literals. AuditId and LoginId are not written. The brackets quote the Counter column
        ' name. CreationDate is written in the sortable ISO form.
        strQuery = "Insert into ST_UserAuditLogs( UserName,ErrorString,UserIp,CreationDate,[Counter])values('" & Replace(UserName, "'", "''") & "','" & Replace(ErrorString, "'", "''") & "','" & Replace(UserIp, "'", "''") & "','" & CreationDate.ToString("s") & "'," & Counter & ")"
        S_DBConnect.Connect()
        S_DBConnect.ExecUpdate(strQuery)
        S_DBConnect.DisConnect()
        S_DBConnect = Nothing
        Return True
    End Function
    Public Function SetValues(ByVal A_Id As Integer)
        Dim S_DBConnect As New clsDBConnect
        S_DBConnect.Connect()
        Dim strQuery As String
        S_DBConnect.ExecUpdate(strQuery)
        S_DBConnect.DisConnect()
        S_DBConnect = Nothing
    End Function
    Public Sub GetValue(ByVal A_Id As Integer)
        Dim S_DBConnect As New clsDBConnect
        Dim strQuery As String
        Dim smReader As Odbc.OdbcDataReader
        ' A_Id is an Integer, so concatenating it into the WHERE clause can only produce a number.
        strQuery = "Select * from ST_UserAuditLogs where AuditId=" & A_Id
        S_DBConnect.Connect()
        smReader = S_DBConnect.ExecQueryReader(strQuery)
        ' Only the first matching row is read. When nothing matches, every property keeps its
        ' previous value. A NULL column throws when its Object value is converted to the
        ' property's type.
        If smReader.Read Then
            AuditId = smReader("AuditId")
            LoginId = smReader("LoginId")
            UserName = smReader("UserName")
            ErrorString = smReader("ErrorString")
            UserIp = smReader("UserIp")
            CreationDate = smReader("CreationDate")
            Count = smReader("Counter")
        End If
        S_DBConnect.DisConnect()
        S_DBConnect = Nothing
    End Sub
    Public Sub Delete(ByVal A_Id As Integer)
        Dim S_DBConnect As New clsDBConnect
        Dim strQuery As String
        ' Removes the rows whose AuditId equals A_Id. An id with no row matches nothing.
        strQuery = "Delete from St_UserAuditLogs where AuditId=" & A_Id
        S_DBConnect.Connect()
        S_DBConnect.ExecUpdate(strQuery)
        S_DBConnect.DisConnect()
        S_DBConnect = Nothing
    End Sub
End Class
