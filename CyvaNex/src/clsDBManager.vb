Imports System.Configuration
Imports System.Data.SqlClient

''' <summary>
''' Each instance owns one SqlConnection built from four appSettings keys, and the getDataSet and
''' ExecuteSQL calls open it on demand.
''' </summary>
Public Class clsDBManager
    Private cnClass As SqlConnection

    Public Sub New()
        cnClass = New SqlConnection("server=" & ConfigurationSettings.AppSettings("DBServerName") & ";uid=" & ConfigurationSettings.AppSettings("DBUser") & ";pwd=" & ConfigurationSettings.AppSettings("DBPassword") & ";database=" & ConfigurationSettings.AppSettings("DBName"))
    End Sub

    Public Function getDataSet(ByVal strSQL As String) As DataSet
        OpenConnection()
        Dim dataSet As New DataSet
        Dim dataAdapter As New SqlClient.SqlDataAdapter(strSQL, cnClass)
        ' Zero removes the command timeout, so long queries wait indefinitely.
        dataAdapter.SelectCommand.CommandTimeout = 0
        dataAdapter.Fill(dataSet)
        ' This is skipped if Fill throws, which leaves the connection open.
        CloseConnection()
        dataAdapter = Nothing
        Return dataSet
    End Function

    ''' <summary>
    ''' Passing False keeps the connection open, so a caller can run several queries and then call
    ''' CloseConnection.
    ''' </summary>
    Public Function getDataSet(ByVal strSQL As String, ByVal IsCloseConnection As Boolean) As DataSet
        OpenConnection()
        Dim dataSet As New DataSet
        Dim dataAdapter As New SqlClient.SqlDataAdapter(strSQL, cnClass)
        dataAdapter.SelectCommand.CommandTimeout = 0
        dataAdapter.Fill(dataSet)
        If IsCloseConnection Then CloseConnection()
        dataAdapter = Nothing
        Return dataSet
    End Function

    Public Sub OpenConnection()
        ' The state checks let OpenConnection and CloseConnection be called repeatedly without
        ' error.
        If Not cnClass.State = ConnectionState.Open Then
            cnClass.Open()
        End If
    End Sub
    Public Sub CloseConnection()
        If Not cnClass.State = ConnectionState.Closed Then
            cnClass.Close()
        End If
    End Sub

    ''' <summary>
    ''' Any exception yields False with no detail. By default the connection stays open after
    ''' success, and it always stays open after a failure.
    ''' </summary>
    Public Function ExecuteSQL(ByVal strSQL As String, Optional ByVal IsCloseConnection As Boolean = False) As Boolean
        Dim cmd As SqlCommand
        Try

            OpenConnection()
            cmd = New SqlClient.SqlCommand("", cnClass)
            cmd.CommandText = strSQL
            cmd.ExecuteNonQuery()
            cmd = Nothing
            If IsCloseConnection = True Then CloseConnection()
            Return True

        Catch ex As Exception
            Return False
        End Try
    End Function
End Class
