Imports DataCompass.clsDBConnect
Imports System.text
Imports System.Data.Odbc
''' <summary>
''' Holds one ST_OlapAccess row: the user id, password, server name and IP address used to reach a
''' server, plus flags for whether it is on the internet and whether it is a SQL Server, and audit
''' data. AccessId is the value that ST_LoginAccess rows refer to.
''' </summary>
Public Class clsDBOlapAccess

    Protected Access_Id As Integer
    Protected Olap_UserId As String
    Protected Olap_Password As String
    Protected Olap_ServerName As String
    Protected Is_ServerOnInternet As Boolean
    Protected Is_sqlServer As Boolean
    Protected Creation_Date As DateTime
    Protected Created_By As Integer
    Protected Updated_By As Integer
    Protected Server_IPAddress As String
    Protected Update_Date As DateTime

    Protected Table_Name As String
    Protected Is_New As Boolean

    Property AccessId() As Integer
        Get
            Return Access_Id
        End Get
        Set(ByVal Value As Integer)
            Access_Id = Value
        End Set
    End Property
    Property OlapUserId() As String
        Get
            Return Olap_UserId
        End Get
        Set(ByVal Value As String)
            Olap_UserId = Value
        End Set
    End Property
    Property OlapPassword() As String
        Get
            Return Olap_Password
        End Get
        Set(ByVal Value As String)
            Olap_Password = Value
        End Set
    End Property
    Property OlapServerName() As String
        Get
            Return Olap_ServerName
        End Get
        Set(ByVal Value As String)
            Olap_ServerName = Value
        End Set
    End Property
    Property IsServerOnInternet() As Boolean
        Get
            Return Is_ServerOnInternet
        End Get
        Set(ByVal Value As Boolean)
            Is_ServerOnInternet = Value
        End Set
    End Property
    Property IsSqlServer() As Boolean
        Get
            Return Is_sqlServer
        End Get
        Set(ByVal Value As Boolean)
            Is_sqlServer = Value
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
    Property ServerIPAddress() As String
        Get
            Return Server_IPAddress
        End Get
        Set(ByVal Value As String)
            Server_IPAddress = Value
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
    ''' Loads the row whose AccessId is A_Id; with no match, the properties are left unchanged. Both
    ''' flag columns are read as integers, and only the value 1 gives True. Zero, or any other
    ''' number such as 2, gives False.
    ''' </summary>
    Sub GetValues(ByVal A_Id As Integer)
        Dim objDBConnect As New clsDBConnect
        Dim sQuery As String = "Select * from ST_OlapAccess where AccessId=" & A_Id
        Dim oDataReader As OdbcDataReader
        Dim IsSvrOnInternet As Integer
        Dim IsSqlSvr As Integer
        objDBConnect.Connect()
        oDataReader = objDBConnect.ExecQueryReader(sQuery)
        If oDataReader.Read() Then
            Me.AccessId = oDataReader("AccessId")
            Me.OlapUserId = oDataReader("OlapUserId")
            Me.OlapPassword = oDataReader("OlapPassword")
            Me.OlapServerName = oDataReader("OlapServername")
            ' CInt makes the comparison with 1 below numeric whatever type the driver returns for
            ' this column.
            IsSvrOnInternet = CInt(oDataReader("IsServerOnInternet"))
            Me.ServerIPAddress = oDataReader("ServerIPAddress")
            If IsSvrOnInternet = 1 Then
                IsServerOnInternet = True
            Else
                IsServerOnInternet = False
            End If
            IsSqlSvr = oDataReader("IsSqlServer")
            If IsSqlSvr = 1 Then
                Me.IsSqlServer = True
            Else
                Me.IsSqlServer = False
            End If
            Me.CreationDate = oDataReader("CreationDate")
            Me.CreatedBy = oDataReader("Createdby")
            Me.UpdateDate = oDataReader("LastUpdateDate")
            Me.UpdatedBy = oDataReader("Updatedby")
            Me.AccessId = oDataReader("AccessId")
        End If
        objDBConnect.DisConnect()
        objDBConnect = Nothing
    End Sub
    ''' <summary>
    ''' Inserts a new access row. The Booleans are mapped to 1 or 0 first; a SQL Server not on the
    ''' internet gives IsServerOnInternet 0 and IsSqlServer 1. Every string, including the password
    ''' and IP address, has its single quotes doubled. AccessId is not supplied.
    ''' </summary>
    Function SetValues()
        Dim objDBConnect As New clsDBConnect
        Dim IsSvrInternet As Integer
        Dim IsSqlSvr As Integer

        If Me.IsSqlServer Then
            IsSqlSvr = 1
        Else : IsSqlSvr = 0
        End If

        If Me.IsServerOnInternet Then
            IsSvrInternet = 1
        Else : IsSvrInternet = 0
        End If
        ' The column order must match the value order. ServerIPAddress is last in both lists,
        ' after Updatedby.
        Dim sSaveQuery = "Insert into ST_OlapAccess(OlapUserId,OlapPassword,OlapServername,IsServerOnInternet,IsSqlServer,CreationDate,Createdby,LastUpdateDate,Updatedby,ServerIPAddress) values('" & Replace(Me.OlapUserId, "'", "''") & "','" & Replace(Me.OlapPassword, "'", "''") & "','" & Replace(Me.OlapServerName, "'", "''") & "'," & IsSvrInternet & "," & IsSqlSvr & ",'" & Me.CreationDate.ToString("s") & "'," & Me.CreatedBy & ",'" & Me.UpdateDate.ToString("s") & "'," & Me.UpdatedBy & ",'" & Replace(Me.ServerIPAddress, "'", "''") & "')"
        objDBConnect.Connect()

        objDBConnect.ExecUpdate(sSaveQuery)
        objDBConnect.DisConnect()
        objDBConnect = Nothing
    End Function
    ''' <summary>
    ''' Rewrites the user id, password, server name, both flags, IP address and the update audit
    ''' columns of the row whose AccessId is A_Id. Unlike clsDBLogins.SetValues(L_Id), there is no
    ''' skip for an empty password, so whatever OlapPassword holds is stored. CreationDate and
    ''' Createdby keep their stored values.
    ''' </summary>
    Function SetValues(ByVal A_Id As Integer)
        Dim objDbConnect As New clsDBConnect
        Dim IsSvrInternet As Integer
        Dim IsSqlSvr As Integer

        If Me.IsSqlServer Then
            IsSqlSvr = 1
        Else : IsSqlSvr = 0
        End If

        If Me.IsServerOnInternet Then
            IsSvrInternet = 1
        Else : IsSvrInternet = 0
        End If
        ' The Booleans were already mapped to 1 or 0 above, so they are concatenated as numbers.
        ' A_Id is appended through ToString, which gives the same digits as the & operator would.
        Dim sQuery As String = "UPDATE ST_OlapAccess set OlapUserId='" & Replace(Me.OlapUserId, "'", "''") & "',OlapPassword='" & Replace(Me.OlapPassword, "'", "''") _
        & "', OlapServername='" & Replace(Me.OlapServerName, "'", "''") & "',IsServerOnInternet= " & IsSvrInternet & ",IsSqlServer=" _
             & IsSqlSvr & ",LastUpdateDate='" & UpdateDate.ToString("s") & "',Updatedby='" & UpdatedBy & "',ServerIPAddress= '" & Replace(Me.ServerIPAddress, "'", "''") & "' WHERE AccessId =" + A_Id.ToString
        objDbConnect.Connect()
        objDbConnect.ExecUpdate(sQuery)
        objDbConnect.DisConnect()
        objDbConnect = Nothing
    End Function
    ''' <summary>
    ''' Deletes only the ST_OlapAccess row. Links in ST_LoginAccess that use this AccessId are not
    ''' touched by this statement; clsDBLoginAccess.Delete with a Flag other than 1 removes them.
    ''' </summary>
    Sub Delete(ByVal A_Id As Integer)
        Dim objDBConnect As New clsDBConnect
        Dim sQuery As String = "Delete from St_OlapAccess where AccessId=" & A_Id
        objDBConnect.Connect()
        objDBConnect.ExecUpdate(sQuery)
        objDBConnect.DisConnect()
        objDBConnect = Nothing
    End Sub
End Class
