Option Strict Off
Option Explicit On 

''' <summary>
''' Follows the same pattern as clsDBManager but over ODBC, with the connection string supplied by
''' the caller and the connection field public.
''' </summary>
Public Class clsDBManagerODBC
    Public cnClass As Data.Odbc.OdbcConnection
    Public Sub New(ByVal sConnectionString As String)
        cnClass = New Data.Odbc.OdbcConnection(sConnectionString)
    End Sub

    Public Function getDataSet(ByVal strSQL As String) As Data.DataSet
        Dim dataSet As Data.DataSet
        Dim dataAdapter As Data.Odbc.OdbcDataAdapter

        ' Reuses an already open connection, but closes it after Fill even when the caller opened
        ' it.
        If Not cnClass.State = ConnectionState.Open Then
            cnClass.Open()
        End If
        dataSet = New Data.DataSet
        dataAdapter = New Data.Odbc.OdbcDataAdapter(strSQL, cnClass)
        dataAdapter.SelectCommand.CommandTimeout = 0
        dataAdapter.Fill(dataSet)
        cnClass.Close()
        dataAdapter = Nothing
        Return dataSet
    End Function

    ''' <summary>
    ''' Inside this body, CloseConnection names the Boolean parameter, which hides the method of the
    ''' same name.
    ''' </summary>
    Public Function getDataSet(ByVal strSQL As String, ByVal CloseConnection As Boolean) As Data.DataSet
        Dim dataSet As Data.DataSet
        Dim dataAdapter As Data.Odbc.OdbcDataAdapter

        If Not cnClass.State = ConnectionState.Open Then
            cnClass.Open()
        End If
        dataSet = New Data.DataSet
        dataAdapter = New Data.Odbc.OdbcDataAdapter(strSQL, cnClass)
        dataAdapter.SelectCommand.CommandTimeout = 0
        dataAdapter.Fill(dataSet)
        ' False leaves the connection open for later calls on this instance.
        If CloseConnection Then cnClass.Close()
        dataAdapter = Nothing
        Return dataSet
    End Function

    ''' <summary>
    ''' No value is assigned, so callers get Nothing; only the state change matters.
    ''' </summary>
    Public Function OpenConnection() As String
        If Not cnClass.State = ConnectionState.Open Then
            cnClass.Open()
        End If
    End Function
    Public Function CloseConnection() As String
        If Not cnClass.State = ConnectionState.Closed Then
            cnClass.Close()
        End If
    End Function

    ''' <summary>
    ''' Unlike clsDBManager, the close flag is required here. Any exception returns False, and a
    ''' connection opened before the failure stays open.
    ''' </summary>
    Public Function ExecuteSQL(ByVal strSQL As String, ByVal CloseConnection As Boolean) As Boolean
        Dim cmd As Data.Odbc.OdbcCommand
        Try
            If Not cnClass.State = ConnectionState.Open Then
                cnClass.Open()
            End If
            cmd = New Data.Odbc.OdbcCommand("", cnClass)
            cmd.CommandText = strSQL
            cmd.ExecuteNonQuery()
            cmd = Nothing
            If CloseConnection Then
                cnClass.Close()
            End If
            Return True
        Catch ex1 As Exception
            Return False
        End Try
    End Function
End Class
