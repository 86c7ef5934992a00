Option Explicit On 

Imports System.Data.Odbc

''' <summary>
''' Holds one row of ST_RoleRights, the link between a role and a right. Every method opens its own
''' connection through clsDBConnect and closes it at the end.
''' </summary>
Public Class clsDBRolesRights
    'Structure for ST_RoleRights Table
    '------------------------------------------------------------------------------------
    '<Class>clsDBRoles_Rights</Class>
    '<Included_Files></Included_Files>
    '<Uncertainities>ColumnIds</Uncertainities>
    '-------------------------------------------------------------------------------------
    'All Ids From The Corresponding Tables....not defined   
    Dim Right_RoleId As Int32           'RoleRightId, primary key, AUTO_INCR
    Dim Right_Id As Int32               'RightId
    Dim Role_Id As Int32                ' RoleId
    Protected Creation_Date As Date     ' I think you know what date is it.
    Protected Created_By As Int32       'RoleCreator User id
    Protected Updated_By As Int32       'User which updated the details of the Role,,or created the First time
    Protected Update_Date As Date       'DateTime of last updade
    Protected Table_Name As String      'Table Maping, not to be displayed to the user.
    Protected Is_New As Boolean         ' = true, for New Record; = false for existing Records.

    Public Property RightRoleId() As Int32
        Get
            Return Right_RoleId
        End Get
        Set(ByVal Value As Int32)
            Right_RoleId = Value
        End Set
    End Property

    Public Property RightId() As Int32
        Get
            Return Right_Id
        End Get
        Set(ByVal Value As Int32)
            Right_Id = Value
        End Set
    End Property

    Public Property RoleId() As Int32
        Get
            Return Role_Id
        End Get
        Set(ByVal Value As Int32)
            Role_Id = Value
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

    'This routine is used to INSERT a new record in the table ST_RoleRights.
    '----------------------------------------------------
    Public Function SetValues()
        Dim SQL As String

        Dim objConn As New clsDBConnect
        ' RightRoleId is left out of the column list, so the database must assign it. It is not
        ' read back, so the RightRoleId property keeps whatever it held. Dates go in as quoted
        ' text in the sortable ISO form, whatever the current culture.
        SQL = "Insert into ST_RoleRights(RoleId,RightId,CreationDate,CreatedBy,LastUpdateDate,UpdatedBy)values(" & _
        RoleId & "," & RightId & ",'" & CreationDate.ToString("s") & "'," & CreatedBy & ",'" & UpdateDate.ToString("s") & "'," & UpdatedBy & ")"
        objConn.Connect()
        objConn.ExecUpdate(SQL)

        objConn.DisConnect()
        objConn = Nothing
    End Function

    'This routine is used to MODIFY a existing record in the table ST_RoleRIGHTS
    '-------------------------------------------------------------
    Public Function SetValues(ByVal RR_Id As Integer) As Boolean
        Dim SQL As String

        Dim objConn As New clsDBConnect
        ' Only the audit fields change; a row's RoleId and RightId stay as inserted. RR_Id selects
        ' the row, not the RightRoleId property.
        SQL = "Update ST_RoleRights Set LastUpdateDate='" & UpdateDate.ToString("s") & "', UpdatedBy=" & UpdatedBy & " where RightRoleId=" & RR_Id

        objConn.Connect()
        objConn.ExecUpdate(SQL)

        objConn.DisConnect()
        objConn = Nothing
    End Function


    'This routine is used to RETRIEVE a specific record from the table ST_RoleRights, given RightRoleId= RR_Id.
    '----------------------------------------------------------------------------
    Public Sub GetValue(ByVal RR_Id As Integer)

        Dim dtrLoop As OdbcDataReader
        Dim SQL As String = "Select * from ST_RoleRights where RightRoleId=" & RR_Id
        Dim objConn As New clsDBConnect

        objConn.Connect()
        dtrLoop = objConn.ExecQueryReader(SQL)

        ' If no row has this id, every property keeps its previous value.
        If dtrLoop.Read Then

            RightRoleId = dtrLoop("RightRoleId")
            RoleId = dtrLoop("RoleId")
            RightId = dtrLoop("RightId")
            CreationDate = dtrLoop("CreationDate")
            CreatedBy = dtrLoop("CreatedBy")
            UpdateDate = dtrLoop("LastUpdateDate")
            UpdatedBy = dtrLoop("UpdatedBy")

        End If

        objConn.DisConnect()
        objConn = Nothing

    End Sub

    Public Sub Delete(ByVal RR_Id As Integer, ByVal Flag As Integer)
        Dim SQL As String
        ' Flag = 1 treats RR_Id as a RoleId and removes every right of that role. Any other value
        ' treats it as a RightId and removes that right from every role. No RightRoleId is used
        ' here.
        If Flag = 1 Then
            SQL = "Delete from St_RoleRights where RoleId=" & RR_Id
        Else
            SQL = "Delete from St_RoleRights where RightId=" & RR_Id
        End If

        Dim objConn As New clsDBConnect

        objConn.Connect()
        objConn.ExecUpdate(SQL)
        objConn.DisConnect()
        objConn = Nothing
    End Sub
End Class
