Imports LicenceProtector24
Imports System.Windows.Forms

''' <summary>
''' Generic helpers that run caller-built SQL, each on a new clsDBConnect.
''' </summary>
Public Class clsDBDataAccess

    '<<<<<<<<<<<<<<<<<<<<<<<<ReadRecord>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>

    Private Function ReadRecord(ByVal strSql As String) As Odbc.OdbcDataReader

        ' The reader is opened with CommandBehavior.CloseConnection and DisConnect is not called
        ' here, so the caller must close the reader to release the connection.
        Dim DBConnection As clsDBConnect = New clsDBConnect
        DBConnection.Connect()
        Return New Odbc.OdbcCommand(strSql, DBConnection.DBConnection).ExecuteReader(CommandBehavior.CloseConnection)

    End Function
    '<<<<<<<<<<<<<<<<<<<<<<<<SaveRecord>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>

    Private Function SaveRecord(ByVal strSql As String) As Integer

        ' Runs one write statement inside a transaction, commits it, and returns the affected-row
        ' count from ExecUpdate.
        Dim DBConnection As clsDBConnect = New clsDBConnect
        Dim records As Integer
        Dim Tran As Odbc.OdbcTransaction

        DBConnection.Connect()
        Tran = DBConnection.BeginTran
        records = DBConnection.ExecUpdate(strSql)
        DBConnection.Commit(Tran)
        DBConnection.DisConnect()
        Return records

    End Function
    '<<<<<<<<<<<<<<<<<<<<<<<<DeleteRecord>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>
    Private Function DeleteRecord(ByVal Query As String) As Integer

        ' Deletes take the same transactional path as SaveRecord, and the query text alone decides
        ' what is removed.
        Return Me.SaveRecord(Query)

    End Function
    '<<<<<<<<<<<<<<<<<<<<<<<<IsValids>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>

    Private Function IsValid(ByVal strSql As String) As Boolean

        ' Reads the result to its end to count the rows. The result is True for one or more rows
        ' and False for none, so a query that returns 3 rows gives True.
        Dim DBConnection As clsDBConnect = New clsDBConnect
        Dim records As Integer
        Dim DBReader As Odbc.OdbcDataReader
        Dim Valid As Boolean = True

        DBConnection.Connect()
        DBReader = DBConnection.ExecQueryReader(strSql)
        records = 0
        While DBReader.Read
            records = records + 1
        End While
        If records = 0 Then
            Valid = False
        End If
        DBReader.Close()
        DBConnection.DisConnect()
        Return Valid

    End Function

End Class
