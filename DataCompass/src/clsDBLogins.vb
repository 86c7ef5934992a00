Imports DataCompass.clsDBConnect
Imports System.text
Imports System.Data.Odbc

''' <summary>
''' Holds one ST_Logins user row: login name, password, personal names, role, folder, lock and
''' password-change flags, company and audit fields. Each method uses its own clsDBConnect for a
''' single statement.
''' </summary>
Public Class clsDBLogins
    Protected Login_Id As Integer
    Protected Login_Name As String
    Protected Pwd As String
    Protected First_Name As String
    ''' <summary>
    ''' Declared as Char, so a string assigned through MiddleName keeps only its first character.
    ''' </summary>
    Protected Middle_Name As Char
    Protected Last_Name As String
    Protected Role_Id As Integer
    Protected Company_Name As String
    Protected Folder_Id As Integer
    Protected Is_AccountLocked As Boolean
    Protected Is_PwdChangeRequired As Boolean
    Protected Role_Password As String
    Protected Created_By As Integer
    Protected Creation_Date As DateTime
    Protected Update_Date As DateTime
    Protected Updated_By As Integer
    Protected Table_Name As String
    Protected Is_New As Boolean

    Property LoginId() As Integer
        Get
            Return Login_Id
        End Get
        Set(ByVal Value As Integer)
            Login_Id = Value
        End Set
    End Property
    Property LoginName() As String
        Get
            Return Login_Name
        End Get
        Set(ByVal Value As String)
            Login_Name = Value
        End Set
    End Property
    Property Password() As String
        Get
            Return Pwd
        End Get
        Set(ByVal Value As String)
            Pwd = Value
        End Set
    End Property
    Property FirstName() As String
        Get
            Return First_Name
        End Get
        Set(ByVal Value As String)
            First_Name = Value
        End Set
    End Property
    Property MiddleName() As String
        Get
            Return Middle_Name
        End Get
        Set(ByVal Value As String)
            Middle_Name = Value
        End Set
    End Property
    Property LastName() As String
        Get
            Return Last_Name
        End Get
        Set(ByVal Value As String)
            Last_Name = Value
        End Set
    End Property
    Property RoleId() As Integer
        Get
            Return Role_Id
        End Get
        Set(ByVal Value As Integer)
            Role_Id = Value
        End Set
    End Property
    Property FolderId() As Integer
        Get
            Return Folder_Id
        End Get
        Set(ByVal Value As Integer)
            Folder_Id = Value
        End Set
    End Property

    Property IsAccountLocked() As Boolean
        Get
            Return Is_AccountLocked
        End Get
        Set(ByVal Value As Boolean)
            Is_AccountLocked = Value
        End Set
    End Property
    Property IsPwdChangeRequired() As Boolean
        Get
            Return Is_PwdChangeRequired
        End Get
        Set(ByVal Value As Boolean)
            Is_PwdChangeRequired = Value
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
    Property CompanyName() As String
        Get
            Return Company_Name
        End Get
        Set(ByVal Value As String)
            Company_Name = Value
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
    ''' Inserts a new login. The two Boolean flags are first turned into 1 or 0 because the SQL text
    ''' needs numbers; a locked account that needs no password change gives "1, 0" in those two
    ''' positions. Every string has its single quotes doubled, and LoginId is not supplied. This
    ''' insert goes through ExecQuery with the table name, while the other writers here use
    ''' ExecUpdate.
    ''' </summary>
    Function SetValues()
        Dim intIsPwdChangeRequired As Int32
        Dim objDBConnect As New clsDBConnect
        Dim intIsAccountLocked As Int32
        If Me.IsAccountLocked Then
            intIsAccountLocked = 1
        Else : intIsAccountLocked = 0
        End If
        If Me.IsPwdChangeRequired Then
            intIsPwdChangeRequired = 1
        Else : intIsPwdChangeRequired = 0
        End If
        ' The column list and value list must stay in the same order. CompanyName is last in both,
        ' after UpdatedBy.
        Dim sSaveQuery = "Insert into ST_Logins(LoginName, Password, FirstName, MiddleName, LastName, IsAccountLocked, IsPwdChangeRequired, RoleId, FolderId, CreationDate, CreatedBy, LastUpdateDate, UpdatedBy, CompanyName) values ('" & Replace(LoginName, "'", "''") & "','" & Replace(Me.Password, "'", "''") & "', '" & Replace(Me.FirstName, "'", "''") & "','" & Replace(Me.MiddleName, "'", "''") & "','" & Replace(Me.LastName, "'", "''") & "', " & intIsAccountLocked & ", " & intIsPwdChangeRequired & "," & Me.RoleId & " ," & Me.FolderId & ",'" & Me.CreationDate.ToString("s") & "'," & Me.CreatedBy & ",'" & Me.UpdateDate.ToString("s") & "'," & Me.UpdatedBy & ",'" & Replace(Me.CompanyName, "'", "''") & "')"
        objDBConnect.Connect()
        objDBConnect.ExecQuery(sSaveQuery, "ST_Logins")
        objDBConnect.DisConnect()
        objDBConnect = Nothing
    End Function
    ''' <summary>
    ''' Updates the login whose LoginId is L_Id. LoginName, FolderId, IsPwdChangeRequired and the
    ''' creation columns are not in the SET list, so they keep their stored values. Only the lock
    ''' flag is converted to 1 or 0.
    ''' </summary>
    Function SetValues(ByVal L_Id As Integer)
        Dim objDbConnect As New clsDBConnect
        Dim intIsAccountLocked As Int32
        If Me.IsAccountLocked Then
            intIsAccountLocked = 1
        Else : intIsAccountLocked = 0
        End If
        Dim sQuery As String = "Update ST_Logins set FirstName='" & Replace(Me.FirstName, "'", "''") & "', MiddleName='" & Replace(Me.MiddleName, "'", "''") & "', LastName='" & Replace(Me.LastName, "'", "''") & "', IsAccountLocked=" & intIsAccountLocked _
              & ",CompanyName='" & Replace(Me.CompanyName, "'", "''") & "'"
        ' A blank Password leaves the stored password unchanged, so other details can be edited
        ' without retyping it. In VB, a Nothing string also compares equal to "", so it is skipped
        ' as well.
        If Me.Password <> "" Then
            sQuery = sQuery & ", Password='" & Replace(Me.Password, "'", "''") & "'"
        End If
        ' The rest of the SET list and the WHERE clause are appended after the optional password
        ' part. Each optional piece starts with its own comma, so the statement stays valid with
        ' or without the password.
        sQuery = sQuery & ", RoleId=" & Me.RoleId & ", LastUpdateDate='" & Me.UpdateDate.ToString("s") & "', UpdatedBy=" & Me.UpdatedBy & " where LoginId=" & L_Id
        objDbConnect.Connect()
        objDbConnect.ExecUpdate(sQuery)
        objDbConnect.DisConnect()
        objDbConnect = Nothing
    End Function
    ''' <summary>
    ''' Loads the row whose LoginId is L_Id. With no match, every property keeps its earlier value.
    ''' The password is read back exactly as stored, and the two flag columns rely on implicit
    ''' conversion to Boolean.
    ''' </summary>
    Sub getValues(ByVal L_Id As Integer)
        Dim objDBConnect As New clsDBConnect
        Dim sQuery As String = "Select * from ST_Logins where LoginId=" & L_Id
        Dim oDataReader As OdbcDataReader
        objDBConnect.Connect()
        oDataReader = objDBConnect.ExecQueryReader(sQuery)
        If oDataReader.Read() Then
            Me.LoginId = oDataReader("LoginId")
            Me.LoginName = oDataReader("LoginName")
            Me.Password = oDataReader("Password")
            Me.FirstName = oDataReader("FirstName")
            ' This value also passes through the Char field, so only the first character of the
            ' stored middle name is kept.
            Me.MiddleName = oDataReader("MiddleName")
            Me.LastName = oDataReader("LastName")
            Me.IsAccountLocked = oDataReader("IsAccountLocked")
            Me.IsPwdChangeRequired = oDataReader("IsPwdChangeRequired")
            Me.RoleId = oDataReader("RoleId")
            Me.FolderId = oDataReader("FolderId")
            Me.CreationDate = oDataReader("CreationDate")
            Me.CreatedBy = oDataReader("CreatedBy")
            Me.UpdateDate = oDataReader("LastUpdateDate")
            Me.UpdatedBy = oDataReader("UpdatedBy")
            Me.CompanyName = oDataReader("CompanyName")
        End If
        objDBConnect.DisConnect()
        objDBConnect = Nothing
    End Sub
    ''' <summary>
    ''' Deletes only the ST_Logins row. ST_LoginAccess rows for this login are not touched by this
    ''' statement; clsDBLoginAccess.Delete with Flag 1 removes those.
    ''' </summary>
    Sub Delete(ByVal L_Id As Integer)
        Dim objDBConnect As New clsDBConnect
        Dim sQuery As String = "Delete from St_Logins where LoginId=" & L_Id
        objDBConnect.Connect()
        objDBConnect.ExecUpdate(sQuery)
        objDBConnect.DisConnect()
        objDBConnect = Nothing
    End Sub
    ''' <summary>
    ''' Locks by login name rather than id, setting IsAccountLocked to 1 on every row with that
    ''' name. The name has its quotes doubled. LastUpdateDate and UpdatedBy are not changed by this
    ''' statement.
    ''' </summary>
    Sub LockUser(ByVal L_Name As String)
        Dim objDBConnect As New clsDBConnect
        Dim sQuery As String = "Update St_Logins set IsAccountLocked=1 where LoginName='" & Replace(L_Name, "'", "''") & "'"
        objDBConnect.Connect()
        objDBConnect.ExecUpdate(sQuery)
        objDBConnect.DisConnect()
        objDBConnect = Nothing
    End Sub
End Class
