Imports System.Data.Odbc

Public Class clsDBServer
    Protected pServerId As Integer
    Protected pServerName As String
    Protected pDisplayName As String
    Protected pCreatedBy As String
    Protected pEveryoneAllowed As Boolean

#Region " Properties"
    Property ServerId() As Integer
        Set(ByVal value As Integer)
            pServerId = value
        End Set
        Get
            Return pServerId
        End Get
    End Property
    Property ServerName() As String
        Set(ByVal value As String)
            pServerName = value
        End Set
        Get
            Return pServerName
        End Get
    End Property

    Property DisplayName() As String
        Set(ByVal value As String)
            pDisplayName = value
        End Set
        Get
            Return pDisplayName
        End Get
    End Property

    Property CreatedBy() As String
        Set(ByVal value As String)
            pCreatedBy = value
        End Set
        Get
            Return pCreatedBy
        End Get
    End Property
    Property EveryoneAllowed() As Boolean
        Set(ByVal value As Boolean)
            pEveryoneAllowed = value
        End Set
        Get
            Return pEveryoneAllowed
        End Get
    End Property

#End Region

#Region " Methods"

    ''' <summary>
    ''' Inserts one row into ST_Servers; an empty or unset DisplayName is first replaced by
    ''' ServerName, and Nothing strings are sent as "" so no parameter holds Nothing.
    ''' </summary>
    Public Function SetValues() As Boolean

        Dim oDB As New clsDBConnect
        Dim sSQL As String


        If DisplayName = "" Then

            DisplayName = ServerName

        End If


        sSQL = "Insert into ST_Servers(ServerName, DisplayName, EveryoneAllowed, CreatedBy) values(?,?,?,?)"
        ' Fill inside ExecQuery executes the INSERT on the adapter's own connection; the
        ' connection opened here is not used by that call.
        oDB.Connect()
        ' Parameter order matches the column list because ODBC binds the ? markers by position.
        oDB.ExecQuery(sSQL, "ST_Servers", New OdbcParameter() { _
            New OdbcParameter("ServerName", If(Me.pServerName, "")), _
            New OdbcParameter("DisplayName", If(Me.pDisplayName, "")), _
            New OdbcParameter("EveryoneAllowed", Me.pEveryoneAllowed), _
            New OdbcParameter("CreatedBy", If(Me.pCreatedBy, ""))})
        oDB.DisConnect()

        oDB = Nothing
    End Function
    ''' <summary>
    ''' Returns the servers that are either flagged EveryoneAllowed or created by CreatedByUser, as
    ''' the first table of the filled DataSet; a Nothing user is sent as "", which matches only rows
    ''' whose CreatedBy is empty.
    ''' </summary>
    Public Function GetValue(ByVal CreatedByUser As String) As DataTable
        Dim oDB As New clsDBConnect
        Dim sSQL As String

        sSQL = "SELECT ServerName, DisplayName, EveryoneAllowed, CreatedBy, ServerID FROM ST_Servers"
        sSQL = sSQL & " WHERE (((EveryoneAllowed)=True)) OR (((CreatedBy)=?))"
        oDB.Connect()
        GetValue = oDB.ExecQuery(sSQL, "ServerList", New OdbcParameter() { _
            New OdbcParameter("CreatedBy", If(CreatedByUser, ""))}).Tables(0)
        oDB.DisConnect()
        oDB = Nothing
    End Function
#End Region
    ''' <summary>
    ''' The Integer id is appended to the SQL as digits; ExecUpdate runs it on the connection opened
    ''' by Connect, and no transaction is begun on this instance.
    ''' </summary>
    Sub Delete(ByVal iServerId As Integer)
        Dim oDB As New clsDBConnect
        Dim sSQL As String

        sSQL = "Delete from ST_Servers where ServerId=" & iServerId
        oDB.Connect()
        oDB.ExecUpdate(sSQL)
        oDB.DisConnect()
        oDB = Nothing
    End Sub


End Class
