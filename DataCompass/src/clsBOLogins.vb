Imports LicenceProtector24
Imports System.Windows.Forms


''' <summary>
''' Login rules over the ST_logins and ST_UserAuditLogs tables. Each helper opens its own
''' clsDBConnect, runs one statement and disconnects, so no connection is shared between calls.
''' </summary>
Public Class clsBOLogins

    ''' <summary>
    ''' Reached only through DBLogins; none of the methods below read it.
    ''' </summary>
    Private DB_Logins As clsDBLogins

    Public Property DBLogins() As clsDBLogins
        Get
            Return DB_Logins
        End Get
        Set(ByVal value As clsDBLogins)
            DB_Logins = value
        End Set
    End Property

    ''' <summary>
    ''' Returns True only when a row exists for LoginId and its IsAccountLocked column reads true,
    ''' so a login with no row counts as unlocked.
    ''' </summary>
    Private Function IsAccountLocked(ByVal LoginId As Integer) As Boolean

        Dim DBConnection As clsDBConnect = New clsDBConnect
        Dim DBReader As Odbc.OdbcDataReader
        Dim Locked As Boolean = False

        Dim strSql As String = "Select IsAccountLocked from ST_logins where LoginId=" & LoginId
        DBConnection.Connect()
        DBReader = DBConnection.ExecQueryReader(strSql)
        ' AndAlso keeps GetBoolean from running when Read finds no row, where reading a column
        ' would throw.
        If DBReader.Read() AndAlso DBReader.GetBoolean(0) = True Then
            Locked = True
        End If
        ' The reader is closed before DisConnect so the connection is released with no open reader
        ' on it.
        DBReader.Close()
        DBConnection.DisConnect()
        Return Locked

    End Function
    ''' <summary>
    ''' A single call both locks the account and records the failure. LockAccount runs and commits
    ''' on its own connection first, so the lock stays in place even if the audit insert then fails.
    ''' </summary>
    Private Sub LogLoginFailure(ByVal UserName As Integer, ByVal LoginId As Integer)

        Dim DBConnection As clsDBConnect = New clsDBConnect
        Dim records As Integer
        Dim Tran As Odbc.OdbcTransaction
        Dim strSql As String = "Insert into ST_UserAuditLogs(UserName,ErrorString) values (" & _
                               Replace(UserName, "'", "''") & ",'Login Failed')"
        LockAccount(LoginId)
        DBConnection.Connect()
        Tran = DBConnection.BeginTran
        records = DBConnection.ExecUpdate(strSql)
        DBConnection.Commit(Tran)
        DBConnection.DisConnect()

    End Sub
    ''' <summary>
    ''' Sets IsAccountLocked to 1 for LoginId inside a committed transaction, and OpenAccount below
    ''' writes 0 the same way. A LoginId with no row updates nothing.
    ''' </summary>
    Private Sub LockAccount(ByVal LoginId As Integer)

        Dim DBConnection As clsDBConnect = New clsDBConnect
        Dim records As Integer
        Dim Tran As Odbc.OdbcTransaction
        Dim strSql As String = "Update ST_Logins set IsAccountLocked = 1 where LoginId=" & LoginId
        DBConnection.Connect()
        Tran = DBConnection.BeginTran
        records = DBConnection.ExecUpdate(strSql)
        DBConnection.Commit(Tran)
        DBConnection.DisConnect()

    End Sub
    Private Sub OpenAccount(ByVal LoginId As Integer)

        Dim DBConnection As clsDBConnect = New clsDBConnect
        Dim records As Integer
        Dim Tran As Odbc.OdbcTransaction
        Dim strSql As String = "Update ST_Logins set IsAccountLocked = 0 where LoginId=" & LoginId
        DBConnection.Connect()
        Tran = DBConnection.BeginTran
        records = DBConnection.ExecUpdate(strSql)
        DBConnection.Commit(Tran)
        DBConnection.DisConnect()

    End Sub
    ''' <summary>
    ''' Builds a Collection of OlapServerName values for the user, keyed by the zero-based row index
    ''' as text, so the first server gets key "0" and the second "1". An unknown user gives an empty
    ''' collection. ExecQuery is called here without a prior Connect.
    ''' </summary>
    Private Function GetServerList(ByVal OlapUserId As String) As Collection

        Dim DBConnection As clsDBConnect = New clsDBConnect
        Dim i As Integer
        ' Single quotes are doubled so a value such as it's becomes it''s inside the SQL literal.
        Dim strSql As String = "Select OlapServerName from ST_OlapAccess where OlapUserId='" & Replace(OlapUserId, "'", "''") & "'"
        Dim ds As DataSet = DBConnection.ExecQuery(strSql, "ST_OlapAccess")
        Dim temp As New Collection

        For i = 0 To ds.Tables(0).Rows.Count - 1
            temp.Add(ds.Tables(0).Rows(i).Item(0), CStr(i))
        Next i
        Return temp

    End Function
    Private Function AuthenticateUser(ByVal UserName As String, ByVal Password As String) As Boolean

        Dim DbConnection As New clsDBConnect
        DbConnection.Connect()
        ' Both LoginName and Password must match the stored values. Quotes are doubled in the same
        ' way as in GetServerList.
        Dim strSql As String = "Select Count(*) from ST_logins where LoginName='" + Replace(UserName, "'", "''") + "' and Password='" & Replace(Password, "'", "''") & "'"
        Dim DBReader As Odbc.OdbcDataReader
        Dim Records As Integer

        Dim result As Boolean
        DBReader = DbConnection.ExecQueryReader(strSql)
        DBReader.Read()
        Records = DBReader.Item(0)
        DBReader.Close()
        DbConnection.DisConnect()

        ' Any count above zero authenticates, including a count of 2 from duplicate login rows.
        If Records = 0 Then
            result = False
        Else
            result = True
        End If

        Return result

    End Function

End Class
