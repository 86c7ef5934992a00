Imports System.Configuration
Imports System.Data.Odbc
Imports CyvaNex

Public Class clsDBConnect
    ''' <summary>
    ''' Created unopened in New; Connect sets its connection string and opens it, and DisConnect
    ''' closes it and clears the field, so an instance cannot reconnect after DisConnect unless
    ''' DBConnection is given a new connection.
    ''' </summary>
    Protected DB_Connection As OdbcConnection
    Public Sub New()
        'create new database connection
        DB_Connection = New System.Data.Odbc.OdbcConnection
    End Sub


    ''' <summary>
    ''' Returns 0 without reading any argument.
    ''' </summary>
    Public Shared Function CheckLicense(ByVal oServer As System.Web.HttpServerUtility, ByVal UserName As String, Optional ByVal p As String = "") As Long
        Return 0
    End Function
    ''' <summary>
    ''' Returns True without reading UserName.
    ''' </summary>
    Public Shared Function ValidatLicense(ByVal UserName As String) As Boolean
        Return True
    End Function
    Public Shared Sub DeactivateUser(ByVal UserName As String)
        Dim aUserList As ArrayList

        aUserList = New ArrayList

        If UserName <> Nothing Then

        End If

    End Sub


    Property DBConnection() As OdbcConnection

        Get
            Return DB_Connection
        End Get
        Set(ByVal value As System.Data.Odbc.OdbcConnection)
            DB_Connection = value
        End Set
    End Property

    ''' <summary>
    ''' Only stored and returned through IsActiveTransaction; no method in this class reads it.
    ''' </summary>
    Private IsActive_Transaction As Boolean
    ''' <summary>
    ''' Set by BeginTran and attached to every command ExecUpdate creates; Commit and RollBack act
    ''' on the transaction passed in and leave this field set.
    ''' </summary>
    Private DB_Transaction As OdbcTransaction
    Property IsActiveTransaction() As Boolean
        Get
            Return IsActive_Transaction
        End Get
        Set(ByVal value As Boolean)
            IsActive_Transaction = value
        End Set
    End Property
    ''' <summary>
    ''' The connection string comes from the "ConnectionString" app setting through GetDSN; calling
    ''' this on an already open connection throws.
    ''' </summary>
    Public Function Connect() As OdbcConnection
        DB_Connection.ConnectionString = Me.GetDSN()
        DB_Connection.Open()
        Return DB_Connection
    End Function

    Public Sub DisConnect()
        'close opened connection
        DB_Connection.Close()
        DB_Connection = Nothing
    End Sub

    ''' <summary>
    ''' Requires an open connection; storing the transaction is what makes later ExecUpdate calls
    ''' run inside it.
    ''' </summary>
    Public Function BeginTran() As OdbcTransaction

        BeginTran = DB_Connection.BeginTransaction
        DB_Transaction = BeginTran

    End Function

    Public Sub Commit(ByVal myTrans As OdbcTransaction)
        myTrans.Commit()
    End Sub
    Public Sub RollBack(ByVal myTrans As OdbcTransaction)
        myTrans.Rollback()
    End Sub

    ''' <summary>
    ''' The adapter is built from the connection string, not DB_Connection, so Fill opens and closes
    ''' its own connection and takes no part in a transaction begun on this instance.
    ''' </summary>
    Public Function ExecQuery(ByVal strSql As String, ByVal strTable As String) As DataSet
        'execute specific sql statement and return a dataset

        Dim oDataset As DataSet
        Dim oDataadapter As Odbc.OdbcDataAdapter

        oDataset = New DataSet
        oDataadapter = New Odbc.OdbcDataAdapter(strSql, Me.GetDSN)
        oDataadapter.Fill(oDataset, strTable)

        Return oDataset

    End Function

    ''' <summary>
    ''' ODBC binds parameters by position to the ? markers, so aParams must be in the same order as
    ''' the markers; parameter names are not used for matching. Nothing means no parameters are
    ''' added.
    ''' </summary>
    Public Function ExecQuery(ByVal strSql As String, ByVal strTable As String, ByVal aParams() As OdbcParameter) As DataSet
        'execute specific sql statement with parameters and return a dataset

        Dim oDataset As DataSet
        Dim oDataadapter As Odbc.OdbcDataAdapter

        oDataset = New DataSet
        oDataadapter = New Odbc.OdbcDataAdapter(strSql, Me.GetDSN)
        If aParams IsNot Nothing Then
            oDataadapter.SelectCommand.Parameters.AddRange(aParams)
        End If
        oDataadapter.Fill(oDataset, strTable)

        Return oDataset

    End Function

    ''' <summary>
    ''' Runs on DB_Connection, which must already be open from Connect; the reader holds that
    ''' connection, so it must be read and closed before DisConnect.
    ''' </summary>
    Public Function ExecQueryReader(ByVal strSql As String) As OdbcDataReader

        Dim oDC As Odbc.OdbcCommand

        oDC = DB_Connection.CreateCommand()
        oDC.CommandText = strSql
        Return oDC.ExecuteReader

    End Function

    ''' <summary>
    ''' Opens DB_Connection if needed but does not set its connection string, so without a prior
    ''' Connect the open fails; the command joins the transaction from BeginTran if one was started,
    ''' otherwise DB_Transaction is Nothing.
    ''' </summary>
    Public Function ExecUpdate(ByVal strSql As String) As Integer
        'use specific sql statement to update data
        'return num. of records updated
        Dim oCommand As Odbc.OdbcCommand

        If DB_Connection.State <> ConnectionState.Open Then
            DB_Connection.Open()
        End If

        oCommand = New Odbc.OdbcCommand(strSql, DB_Connection)
        oCommand.Transaction = DB_Transaction

        Return oCommand.ExecuteNonQuery()

    End Function


    Private Function GetDSN() As String
        Return ConfigurationManager.AppSettings("ConnectionString")
    End Function

End Class
