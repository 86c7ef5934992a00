' Keeps one row of ST_Roles in properties and reads and writes it through clsDBConnect. It offers
' an insert, an update of description and update stamp by id, a load by id and a delete, each on
' its own connection, with -1 stored for an empty description. SetRights and GetRights work on the
' role's links in ST_RoleRights. SetRights turns the true flags of a clsUserRight into lowercase
' right texts and relinks the role to the ST_Rights rows whose RightConstant matches; GetRights
' reads those constants back and sets the matching flags. Both use the Role_Id field, so RoleId
' must be set, for example by GetValue, before either is called.
Option Explicit On 

Imports System.Data.Odbc

Public Class clsDBRoles
    'Structure for ST_Roles Table
    '------------------------------------------------------------------------------------------------
    '<Class>clsDBrole</Class>
    '<Included_Files></Included_Files>
    '<Uncertainities></Uncertainities>

    '------------------------------------------------------------------------------------------------

    Protected Role_Id As Int32              'primary key, to be shown too as a serail number but must be invisible to the users.
    Protected Role_Name As String           'Name of the Role, Unique Key, should not be empty, shall be shown to the user.
    Protected Role_Description As String    'Description of the role, format Varchar(200), can be blank.
    Protected Creation_Date As Date         ' I think you know what date is it.
    Protected Created_By As Int32           'RoleCreator User id
    Protected Updated_By As Int32           'User which updated the details of the Role,,or created the First time
    Protected Update_Date As Date           'DateTime of last updade
    Protected Table_Name As String          'Table Maping, not to be displayed to the user.
    Protected Is_New As Boolean             ' = true, for New Record; = false for existing Records.

    Public Property RoleId() As Int32
        Get
            Return Role_Id
        End Get
        Set(ByVal Value As Int32)
            Role_Id = Value
        End Set
    End Property

    ''' <summary>
    ''' Written only by the insert; the update by id leaves the stored RoleName unchanged.
    ''' </summary>
    Public Property RoleName() As String
        Get
            Return Role_Name
        End Get
        Set(ByVal Value As String)
            Role_Name = Value
        End Set
    End Property

    Public Property RoleDescription() As String
        Get
            Return Role_Description
        End Get
        Set(ByVal Value As String)
            Role_Description = Value
        End Set
    End Property

    Public Property CreatedBy() As Int32
        Get
            Return Created_By
        End Get
        Set(ByVal Value As Int32)
            Created_By = Value
        End Set
    End Property

    Public Property CreationDate() As Date
        Get
            Return Creation_Date
        End Get
        Set(ByVal Value As Date)
            Creation_Date = Value
        End Set
    End Property

    Public Property UpdatedBy() As Int32
        Get
            Return Updated_By
        End Get
        Set(ByVal Value As Int32)
            Updated_By = Value
        End Set
    End Property

    Public Property UpdateDate() As Date
        Get
            Return Update_Date
        End Get
        Set(ByVal Value As Date)
            Update_Date = Value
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

    ''' <summary>
    ''' Inserts a new ST_Roles row. RoleId is left for the database to assign and is not read back,
    ''' so Role_Id still holds its earlier value, and SetRights or GetRights called next would act
    ''' on that id. Quotes are doubled and dates go in the culture-independent "s" form.
    ''' </summary>
    Public Function SetValues()
        Dim SQL As String

        Dim objConn As New clsDBConnect
        ' An empty description is stored as -1, which GetValue turns back into an empty string; a
        ' description of exactly -1 also comes back empty.
        If RoleDescription <> "" Then
            SQL = "Insert into ST_Roles( RoleName,RoleDescription,CreationDate,CreatedBy,LastUpdateDate,UpdatedBy)values('" & Replace(RoleName, "'", "''") & "','" & Replace(RoleDescription, "'", "''") & "','" & CreationDate.ToString("s") & "'," & CreatedBy & ",'" & UpdateDate.ToString("s") & "'," & UpdatedBy & ")"
        Else
            SQL = "Insert into ST_Roles( RoleName,RoleDescription,CreationDate,CreatedBy,LastUpdateDate,UpdatedBy)values('" & Replace(RoleName, "'", "''") & "','-1" & "','" & CreationDate.ToString("s") & "'," & CreatedBy & ",'" & UpdateDate.ToString("s") & "'," & UpdatedBy & ")"
        End If
        objConn.Connect()
        objConn.ExecUpdate(SQL)

        objConn.DisConnect()
        objConn = Nothing
    End Function

    ''' <summary>
    ''' Rewrites only RoleDescription, LastUpdateDate and Updatedby of row R_Id; RoleName, the
    ''' creation fields and the RoleId property are not used. An id with no row changes nothing.
    ''' </summary>
    Public Function SetValues(ByVal R_Id As Integer)
        Dim SQL As String

        Dim objConn As New clsDBConnect
        If RoleDescription <> "" Then
            SQL = "UPDATE ST_Roles SET RoleDescription= '" & Replace(RoleDescription, "'", "''") & "',LastUpdateDate= '" & UpdateDate.ToString("s") & "' ,Updatedby= " & UpdatedBy & " WHERE RoleId =" & R_Id
        Else
            SQL = "UPDATE ST_Roles SET RoleDescription= '" & "-1" & "',LastUpdateDate= '" & UpdateDate.ToString("s") & "' ,Updatedby= " & UpdatedBy & " WHERE RoleId =" & R_Id
        End If
        objConn.Connect()
        objConn.ExecUpdate(SQL)

        objConn.DisConnect()
        objConn = Nothing
    End Function

    ''' <summary>
    ''' Loads the row with RoleId = R_Id into the properties, which also sets Role_Id for SetRights
    ''' and GetRights. With no matching row, Read returns False and all properties keep their
    ''' previous values.
    ''' </summary>
    Public Sub GetValue(ByVal R_Id As Integer)

        Dim dtrLoop As OdbcDataReader
        Dim SQL As String = "Select * from ST_Roles where RoleId=" & R_Id
        Dim objConn As New clsDBConnect

        objConn.Connect()
        dtrLoop = objConn.ExecQueryReader(SQL)

        If dtrLoop.Read Then
            RoleId = dtrLoop("RoleId")
            RoleName = dtrLoop("RoleName")
            If dtrLoop("RoleDescription") = "-1" Then
                RoleDescription = ""
            Else
                RoleDescription = dtrLoop("RoleDescription")
            End If
            CreationDate = dtrLoop("CreationDate")
            CreatedBy = dtrLoop("CreatedBy")
            UpdateDate = dtrLoop("LastUpdateDate")
            UpdatedBy = dtrLoop("UpdatedBy")

        End If

        objConn.DisConnect()
        objConn = Nothing

    End Sub

    ''' <summary>
    ''' Deletes the ST_Roles row only; its ST_RoleRights links stay, and clsDBRolesRights.Delete
    ''' with Flag 1 removes those by RoleId.
    ''' </summary>
    Public Sub Delete(ByVal R_Id As Integer)
        Dim SQL As String

        SQL = "Delete from St_Roles where RoleId=" & R_Id
        Dim objConn As New clsDBConnect

        objConn.Connect()
        objConn.ExecUpdate(SQL)
        objConn.DisConnect()
        objConn = Nothing
    End Sub

    ''' <summary>
    ''' Replaces the role's whole set of links rather than adding to it. Every existing
    ''' ST_RoleRights row for Role_Id is deleted first, then one row is inserted for each ST_Rights
    ''' row whose constant matches a true flag. UserID is written as both CreatedBy and UpdatedBy,
    ''' and both statements run on the one connection opened here.
    ''' </summary>
    Public Function SetRights(ByVal objRight As clsUserRight, ByVal UserID As Integer) As Boolean
        Dim objDB As New clsDBConnect
        objDB.Connect()

        ' delete rigts entries of the given role, then add all rigts marked true from the right object
        Dim strSQL As String
        ' Runs before the list is built, so a clsUserRight with no flag set leaves the role with
        ' no links at all.
        strSQL = "DELETE FROM ST_RoleRights WHERE ST_RoleRights.RoleId = " & Role_Id.ToString
        objDB.ExecUpdate(strSQL)

        ' Collects the texts of the true flags as quoted SQL literals, each followed by a comma,
        ' in the order the checks appear. The texts are lowercase to match the
        ' LOWER(RightConstant) test below, and they must equal the ones GetRights looks for.
        Dim strRights As String = ""

        If objRight.DELETE_OLAP_SERVER = True Then
            strRights = strRights & "'delete olap server'" & ","
        End If

        If objRight.ADD_ROLE = True Then
            strRights = strRights & "'add role'" & ","
        End If

        ' A flag and its text do not always read alike: ADD_A_NEW_CUBE maps to add new cube,
        ' ALLOW_PRINT_REPORT to allow print and CREATE_A_LOCAL_CUBE to create local cube.
        ' GetRights uses the same texts, so a change here must be made there as well.
        If objRight.ADD_A_NEW_CUBE = True Then
            strRights = strRights & "'add new cube'" & ","
        End If

        If objRight.ADD_NEW_USER = True Then
            strRights = strRights & "'add new user'" & ","
        End If

        If objRight.ADD_OLAP_SERVER_TO_SYSTEM = True Then
            strRights = strRights & "'add olap server to system'" & ","
        End If

        If objRight.ADD_RIGHTS = True Then
            strRights = strRights & "'add rights'" & ","
        End If

        If objRight.ALLOW_CHANGE_PROFILE = True Then
            strRights = strRights & "'allow change profile'" & ","
        End If

        If objRight.ALLOW_DOWNLOAD_ANALYSIS = True Then
            strRights = strRights & "'allow download analysis'" & ","
        End If

        If objRight.ALLOW_EXPORT_ANALYSIS = True Then
            strRights = strRights & "'allow export analysis'" & ","
        End If

        If objRight.ALLOW_PRINT_REPORT = True Then
            strRights = strRights & "'allow print'" & ","
        End If


        If objRight.ALLOW_SHARE_ANALYSIS = True Then
            strRights = strRights & "'allow share analysis'" & ","
        End If

        If objRight.ALLOW_SAVE_ANALYSIS = True Then
            strRights = strRights & "'allow save analysis'" & ","
        End If

        If objRight.ALLOW_UPLOAD_ANALYSIS = True Then
            strRights = strRights & "'allow upload analysis'" & ","
        End If

        If objRight.ASSIGN_OLAP_SERVER_TO_USER = True Then
            strRights = strRights & "'assign olap server to user'" & ","
        End If

        If objRight.ASSIGN_RIGHTS_TO_ROLE = True Then
            strRights = strRights & "'assign rights to role'" & ","
        End If

        If objRight.CREATE_A_LOCAL_CUBE = True Then
            strRights = strRights & "'create local cube'" & ","
        End If

        If objRight.DELETE_ANALYSIS = True Then
            strRights = strRights & "'delete analysis'" & ","
        End If

        If objRight.DELETE_CUBE = True Then
            strRights = strRights & "'delete cube'" & ","
        End If

        If objRight.DELETE_EXISTING_USER = True Then
            strRights = strRights & "'delete existing user'" & ","
        End If

        If objRight.DELETE_RIGHTS = True Then
            strRights = strRights & "'delete rights'" & ","
        End If

        If objRight.DELETE_ROLE = True Then
            strRights = strRights & "'delete role'" & ","
        End If

        If objRight.MANAGE_LOG = True Then
            strRights = strRights & "'manage log'" & ","
        End If

        If objRight.MODIFY_EXISTING_ANALYSIS = True Then
            strRights = strRights & "'modify existing analysis'" & ","
        End If

        If objRight.MODIFY_EXISTING_OLAP_SERVER = True Then
            strRights = strRights & "'modify existing olap server'" & ","
        End If

        If objRight.MODIFY_EXISTING_USER = True Then
            strRights = strRights & "'modify existing user'" & ","
        End If

        If objRight.MODIFY_RIGHTS_OF_ROLE = True Then
            strRights = strRights & "'modify rights of role'" & ","
        End If

        If objRight.MODIFY_ROLE = True Then
            strRights = strRights & "'modify role'" & ","
        End If

        If objRight.OPEN_CUBE = True Then
            strRights = strRights & "'open cube'" & ","
        End If

        If objRight.VIEW_ALL_OLAP_SERVERS = True Then
            strRights = strRights & "'view all olap servers'" & ","
        End If

        If objRight.VIEW_ALL_RIGHTS = True Then
            strRights = strRights & "'view all rights'" & ","
        End If

        If objRight.VIEW_ALL_USERS = True Then
            strRights = strRights & "'view all users'" & ","
        End If

        If objRight.VIEW_ANALYSIS = True Then
            strRights = strRights & "'view analysis'" & ","
        End If

        If objRight.VIEW_CUBE = True Then
            strRights = strRights & "'view cube'" & ","
        End If

        If objRight.VIEW_DETAILS = True Then
            strRights = strRights & "'view details'" & ","
        End If

        If objRight.VIEW_LIST_OF_ROLES = True Then
            strRights = strRights & "'view list of roles'" & ","
        End If

        ' Drops the trailing comma to form the IN list. With only ADD_ROLE and VIEW_CUBE true,
        ' strRights is 'add role','view cube', and Remove(Length - 1, 1) gives 'add role','view
        ' cube'. With no flag true the string stays empty and the insert is skipped, since IN ()
        ' is not valid SQL.
        If strRights.Length > 0 Then
            strRights = strRights.Remove(strRights.Length - 1, 1)

            ' One INSERT ... SELECT adds a link for every ST_Rights row whose RightConstant,
            ' lowercased, is in the list. A text with no matching row adds nothing and raises no
            ' error, and two rows with the same constant give two links. CURRENT_TIMESTAMP takes
            ' CreationDate from the database clock; LastUpdateDate is not written.
            strSQL = "INSERT INTO ST_RoleRights (RoleId, RightId, CreationDate,CreatedBy,UpdatedBy) " & _
            "SELECT " & Role_Id.ToString & ",RightId,CURRENT_TIMESTAMP," & UserID.ToString & "," & UserID.ToString & " FROM ST_Rights  WHERE LOWER(RightConstant) IN (" & strRights & ")"

            objDB.ExecUpdate(strSQL)
        End If
        ' The connection is released here. The result is True on every path that returns normally,
        ' so callers learn nothing about how many links were written.
        objDB.DisConnect()
        Return True
    End Function

    ''' <summary>
    ''' Builds a clsUserRight for Role_Id by joining ST_RoleRights to ST_Rights and reading each
    ''' linked RightConstant. Flags with no matching link stay as a new clsUserRight leaves them.
    ''' Unknown constants are ignored, and two links to the same constant just set one flag twice.
    ''' </summary>
    Function GetRights() As clsUserRight
        Dim userRight As New clsUserRight
        Dim objdb As New clsDBConnect
        Dim strSQL As String
        strSQL = "SELECT ST_Rights.RightConstant " & _
                 " FROM ST_RoleRights INNER JOIN ST_Rights ON ST_RoleRights.RightId = ST_Rights.RightId " & _
                  " WHERE ST_RoleRights.RoleId = " & Role_Id.ToString

        objdb.Connect()
        Dim dtrRole As Odbc.OdbcDataReader
        dtrRole = objdb.ExecQueryReader(strSQL)
        Dim strRight As String
        With userRight
            Do While dtrRole.Read
                ' A NULL RightConstant is skipped, since CStr cannot convert DBNull.
                If Not dtrRole.Item(0) Is System.DBNull.Value Then
                    ' Lowercasing makes the match case-insensitive, as in SetRights: a stored
                    ' constant of View Cube becomes view cube and sets VIEW_CUBE. Each text
                    ' appears once in the chain, so the order of the ElseIf branches does not
                    ' change the result.
                    strRight = CStr(dtrRole.Item(0)).ToLower
                    If strRight = "delete olap server" Then
                        .DELETE_OLAP_SERVER = True
                    ElseIf strRight = "add role" Then
                        .ADD_ROLE = True
                    ElseIf strRight = "open cube" Then
                        .OPEN_CUBE = True
                    ElseIf strRight = "add new cube" Then
                        .ADD_A_NEW_CUBE = True
                    ElseIf strRight = "add new user" Then
                        .ADD_NEW_USER = True
                    ElseIf strRight = "add olap server to system" Then
                        .ADD_OLAP_SERVER_TO_SYSTEM = True
                    ElseIf strRight = "add rights" Then
                        .ADD_RIGHTS = True
                    ElseIf strRight = "allow change profile" Then
                        .ALLOW_CHANGE_PROFILE = True
                    ElseIf strRight = "allow download analysis" Then
                        .ALLOW_DOWNLOAD_ANALYSIS = True
                    ElseIf strRight = "allow export analysis" Then
                        .ALLOW_EXPORT_ANALYSIS = True
                    ElseIf strRight = "allow print" Then
                        .ALLOW_PRINT_REPORT = True
                    ElseIf strRight = "allow share analysis" Then
                        .ALLOW_SHARE_ANALYSIS = True
                    ElseIf strRight = "allow upload analysis" Then
                        .ALLOW_UPLOAD_ANALYSIS = True
                    ElseIf strRight = "assign olap server to user" Then
                        .ASSIGN_OLAP_SERVER_TO_USER = True
                    ElseIf strRight = "assign rights to role" Then
                        .ASSIGN_RIGHTS_TO_ROLE = True
                    ElseIf strRight = "create local cube" Then
                        .CREATE_A_LOCAL_CUBE = True
                    ElseIf strRight = "delete analysis" Then
                        .DELETE_ANALYSIS = True
                    ElseIf strRight = "delete cube" Then
                        .DELETE_CUBE = True
                    ElseIf strRight = "delete existing user" Then
                        .DELETE_EXISTING_USER = True
                    ElseIf strRight = "delete rights" Then
                        .DELETE_RIGHTS = True
                    ElseIf strRight = "delete role" Then
                        .DELETE_ROLE = True
                    ElseIf strRight = "manage log" Then
                        .MANAGE_LOG = True
                    ElseIf strRight = "modify existing analysis" Then
                        .MODIFY_EXISTING_ANALYSIS = True
                    ElseIf strRight = "modify existing olap server" Then
                        .MODIFY_EXISTING_OLAP_SERVER = True
                    ElseIf strRight = "modify existing user" Then
                        .MODIFY_EXISTING_USER = True
                    ElseIf strRight = "modify rights of role" Then
                        .MODIFY_RIGHTS_OF_ROLE = True
                    ElseIf strRight = "modify role" Then
                        .MODIFY_ROLE = True
                    ElseIf strRight = "view all olap servers" Then
                        .VIEW_ALL_OLAP_SERVERS = True
                    ElseIf strRight = "view all rights" Then
                        .VIEW_ALL_RIGHTS = True
                    ElseIf strRight = "view all users" Then
                        .VIEW_ALL_USERS = True
                    ElseIf strRight = "view analysis" Then
                        .VIEW_ANALYSIS = True
                    ElseIf strRight = "view cube" Then
                        .VIEW_CUBE = True
                    ElseIf strRight = "view details" Then
                        .VIEW_DETAILS = True
                    ElseIf strRight = "view list of roles" Then
                        .VIEW_LIST_OF_ROLES = True
                    ElseIf strRight = "allow save analysis" Then
                        .ALLOW_SAVE_ANALYSIS = True
                    End If
                End If
            Loop
        End With
        ' Releases the connection once all rows are read, then hands back the filled object.
        objdb.DisConnect()
        objdb = Nothing
        Return userRight
    End Function

End Class
