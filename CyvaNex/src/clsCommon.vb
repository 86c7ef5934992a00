Imports DotNetNuke.Security.Roles

Public Class clsCommon

    ' Kept per request, so concurrent users' requests do not overwrite each other's ids.
    Public Shared Property UID()
        Get
            ' Needs a live request; a value not set earlier in the same request reads as Nothing.
            Return System.Web.HttpContext.Current.Items("clsCommon.UID")
        End Get
        Set(ByVal Value)
            System.Web.HttpContext.Current.Items("clsCommon.UID") = Value
        End Set
    End Property
    Public Shared Property PID()
        Get
            Return System.Web.HttpContext.Current.Items("clsCommon.PID")
        End Get
        Set(ByVal Value)
            System.Web.HttpContext.Current.Items("clsCommon.PID") = Value
        End Set
    End Property

    Public sNotAuthorizedText As String = "You’re not authorized to view this report, please contact support team for further assistance."

    ''' <summary>
    ''' Starts from "''" so each role can be prefixed with ", ": roles Sales and ABC give "'',
    ''' 'SALES', 'ABC'". Quoted names are compared, so core client 'ABC' does not match the role
    ''' ABCD.
    ''' </summary>
    Public Shared Function GetRolesCSV(ByVal UserId As Integer, ByVal PortalId As Integer) As String
        Dim sAuthorizedRoles As String = "''"
        Try
            For Each sRole As String In New RoleController().GetPortalRolesByUser(UserId, PortalId)
                sAuthorizedRoles &= ", " & QuoteLiteral(sRole.ToUpper)
            Next

            ' This is a substring test, so any role containing ADMINISTRATOR switches the list to
            ' every portal role name, and those names are not upper-cased.
            If sAuthorizedRoles.IndexOf("ADMINISTRATOR") > -1 Then
                sAuthorizedRoles = "''"
                For Each sRole As String In New RoleController().GetRoleNames(PortalId)
                    sAuthorizedRoles &= ", " & QuoteLiteral(sRole)
                Next
            Else
                ' Each core client found among the user's roles appends its client list built by
                ' IntializedValues.
                For i As Integer = 0 To sCoreClients.Length - 1
                    If sAuthorizedRoles.IndexOf(sCoreClients(i)) > -1 AndAlso Not sClientRoles(i) = "" Then
                        sAuthorizedRoles &= "," & sClientRoles(i)
                    End If
                Next
            End If
            Return sAuthorizedRoles.Replace("ElteVo", "ElteVo")
        Catch exp As Exception
            ' Any failure returns the exception message in place of the list.
            Return exp.Message
        End Try
    End Function
    ''' <summary>
    ''' Uses the same matching as GetRolesCSV, but with no Try, so role lookup errors reach the
    ''' caller.
    ''' </summary>
    Public Shared Function IsCoreClient(ByVal UserId As Integer, ByVal PortalId As Integer) As Boolean
        Dim sAuthorizedRoles As String = "''"
        For Each sRole As String In New RoleController().GetPortalRolesByUser(UserId, PortalId)
            sAuthorizedRoles &= ", " & QuoteLiteral(sRole.ToUpper)
        Next
        If sAuthorizedRoles.IndexOf("ADMINISTRATOR") > -1 Then
            Return True
        Else
            For i As Integer = 0 To sCoreClients.Length - 1
                If sAuthorizedRoles.IndexOf(sCoreClients(i)) > -1 Then
                    Return True
                End If
            Next
            Return False
        End If

    End Function

    Public Shared Function GetRolesStatic() As String
        ' An unset UID or PID is Nothing, which becomes 0 here.
        Return GetRolesCSV(UID, PID)
    End Function
    ''' <summary>
    ''' These are parallel arrays indexed by core client, filled once and shared by every request.
    ''' </summary>
    Private Shared sCoreClients() As String, sClientRoles() As String, i As Integer
    Private Shared Function QuoteLiteral(ByVal value As Object) As String
        ' O'Neil becomes 'O''Neil', and Nothing or DBNull becomes ''.
        Return "'" & Convert.ToString(value).Replace("'", "''") & "'"
    End Function
    ''' <summary>
    ''' Runs one client query per core client: core client 3 with clients a and b yields
    ''' "'','A','B'". With no rows, both arrays stay empty and nothing matches.
    ''' </summary>
    Public Shared Function IntializedValues()
        Dim dbManager As New clsDBManager()
        Dim sSQL As String = "SELECT CoreClient_WK,UPPER(CoreClient) as CoreClient FROM tblCoreClient"
        Dim dt As DataTable = dbManager.getDataSet(sSQL).Tables(0)
        Dim dt1 As DataTable
        ReDim sCoreClients(dt.Rows.Count - 1)
        ReDim sClientRoles(dt.Rows.Count - 1)

        For i = 0 To dt.Rows.Count - 1
            sCoreClients(i) = QuoteLiteral(dt.Rows(i).Item(1))
            sClientRoles(i) = "''"
            dt1 = dbManager.getDataSet("SELECT UPPER(Client_Name) FROM tblClients WHERE CoreClient_WK=" & dt.Rows(i).Item(0)).Tables(0)
            For j As Integer = 0 To dt1.Rows.Count - 1
                sClientRoles(i) += "," & QuoteLiteral(dt1.Rows(j).Item(0))
            Next
        Next
    End Function
    Shared Sub New()
        ' Runs before any Shared member is first used; if a query throws, the type stays unusable
        ' for the application domain.
        IntializedValues()
    End Sub
End Class
