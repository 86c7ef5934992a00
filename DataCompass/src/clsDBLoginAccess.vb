Imports DataCompass.clsDBConnect
Imports System.text
Imports System.Data.Odbc
''' <summary>
''' Holds one ST_LoginAccess row, which links a LoginId to an AccessId and carries audit columns.
''' Every method uses its own clsDBConnect from Connect to DisConnect.
''' </summary>
Public Class clsDBLoginAccess

    ''' <summary>
    ''' Key of the link row itself, separate from the LoginId and AccessId it joins. getValue and
    ''' SetValues(L_Id) select by this key.
    ''' </summary>
    Protected Login_AccessId As Integer
    Protected Access_Id As Integer
    Protected Login_Id As Integer
    Protected Creation_Date As DateTime
    Protected Created_By As Integer
    Protected Updated_By As Integer
    Protected Update_Date As DateTime

    Protected Table_Name As String
    Protected Is_New As Boolean
    Property LoginAccessId() As Integer
        Get
            Return Login_AccessId
        End Get
        Set(ByVal Value As Integer)
            Login_AccessId = Value
        End Set
    End Property
    Property AccessId() As Integer
        Get
            Return Access_Id
        End Get
        Set(ByVal Value As Integer)
            Access_Id = Value
        End Set
    End Property
    Property LoginId() As Integer
        Get
            Return Login_Id
        End Get
        Set(ByVal Value As Integer)
            Login_Id = Value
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
    ''' Inserts a link row from LoginId, AccessId and the audit fields. Ids are concatenated as bare
    ''' numbers, dates are written in the "s" pattern, and LoginAccessId is not supplied. The body
    ''' never assigns a result, so the Boolean return is always False.
    ''' </summary>
    Function SetValues() As Boolean
        Dim objDBConnect As New clsDBConnect
        Dim sSaveQuery = "Insert into ST_LoginAccess( LoginId,AccessId,CreationDate,CreatedBy,LastUpdateDate,Updatedby)values(" & Me.LoginId & "," & Me.AccessId & ",'" & Me.CreationDate.ToString("s") & "'," & Me.CreatedBy & ",'" & Me.UpdateDate.ToString("s") & "'," & Me.UpdatedBy & ")"
        objDBConnect.Connect()
        objDBConnect.ExecUpdate(sSaveQuery)
        objDBConnect.DisConnect()
        objDBConnect = Nothing
    End Function
    ''' <summary>
    ''' Changes only LastUpdateDate and UpdatedBy on the row whose LoginAccessId is L_Id. LoginId
    ''' and AccessId of that row keep their stored values, so re-pointing a link means deleting and
    ''' inserting.
    ''' </summary>
    Function SetValues(ByVal L_Id As Integer) As Boolean
        Dim objDBConnect As New clsDBConnect
        Dim sQuery As String = "Update ST_LoginAccess Set LastUpdateDate='" & Me.UpdateDate.ToString("s") & "', UpdatedBy=" & Me.UpdatedBy & " where LoginAccessId=" & L_Id
        objDBConnect.Connect()
        objDBConnect.ExecUpdate(sQuery)
        objDBConnect.DisConnect()
        objDBConnect = Nothing
    End Function
    ''' <summary>
    ''' Fills the properties from the row whose LoginAccessId equals L_Id. With no matching row,
    ''' every property is left as it was. Only the first row read is used.
    ''' </summary>
    Sub getValue(ByVal L_Id As Integer)
        Dim objDBConnect As New clsDBConnect
        Dim sQuery As String = "Select * from ST_LoginAccess where LoginAccessId=" & L_Id
        Dim oDataReader As OdbcDataReader
        objDBConnect.Connect()
        oDataReader = objDBConnect.ExecQueryReader(sQuery)
        If oDataReader.Read() Then
            Me.LoginAccessId = oDataReader("LoginAccessId")
            Me.LoginId = oDataReader("LoginId")
            Me.AccessId = oDataReader("AccessId")
            Me.CreationDate = oDataReader("CreationDate")
            Me.CreatedBy = oDataReader("CreatedBy")
            Me.UpdateDate = oDataReader("LastUpdateDate")
            Me.UpdatedBy = oDataReader("Updatedby")

        End If
        objDBConnect.DisConnect()
        objDBConnect = Nothing
    End Sub
    ''' <summary>
    ''' Deletes every link for one login when Flag is 1, and every link for one access entry for any
    ''' other Flag. For example, Delete(7, 1) removes all access links of login 7, while Delete(7,
    ''' 0) removes access 7 from all logins.
    ''' </summary>
    Sub Delete(ByVal L_Id As Integer, ByVal Flag As Integer)
        Dim objDBConnect As New clsDBConnect
        Dim sQuery As String
        If Flag = 1 Then
            sQuery = "Delete from St_LoginAccess where LoginId=" & L_Id
        Else
            sQuery = "Delete from St_LoginAccess where AccessId=" & L_Id
        End If
        objDBConnect.Connect()
        objDBConnect.ExecUpdate(sQuery)
        objDBConnect.DisConnect()
        objDBConnect = Nothing
    End Sub
End Class
