Imports System.Data.Odbc
Imports System.IO
Imports Xunit

''' <summary>
''' The program's database jobs through the running host: SetSession, frmPreferences, Register. The
''' tests make their rows directly in the host's database file (App_Data/MDC.db under the web root).
''' </summary>
Public Class DbTests
    Private Shared ReadOnly ConnStr As String = "Driver=SQLite3;Database=" & Path.Combine(OpenCubeTests.WebRoot(), "App_Data", "MDC.db")

    ''' <summary>Runs one statement with ? parameters; gives back the first value, or the new row's id.</summary>
    Private Shared Function Sql(ByVal text As String, ParamArray args() As Object) As Object
        Using cn As New OdbcConnection(ConnStr)
            cn.Open()
            Dim cmd As New OdbcCommand(text, cn)
            For Each a In args
                cmd.Parameters.Add(New OdbcParameter("", a))
            Next
            If text.StartsWith("SELECT") Then Return cmd.ExecuteScalar()
            cmd.ExecuteNonQuery()
            Return New OdbcCommand("SELECT last_insert_rowid()", cn).ExecuteScalar()
        End Using
    End Function

    Private Shared Function NewName() As String
        Return "t" & Guid.NewGuid().ToString("N").Substring(0, 10)
    End Function

    Private Shared Function NewLogin(ByVal name As String, ByVal roleId As Long) As Long
        Return CLng(Sql("INSERT INTO ST_Logins(LoginName, FirstName, LastName, RoleId, CompanyName, FolderId) VALUES (?,?,?,?,?,?)",
                        name, "First " & name, "Last " & name, roleId, "Company " & name, 7))
    End Function

    Private Shared Function NewRole(ByVal ParamArray rights() As String) As Long
        Dim roleId = CLng(Sql("INSERT INTO ST_Roles(RoleName) VALUES (?)", NewName()))
        For Each r In rights
            Sql("INSERT INTO ST_RoleRights(RoleId, RightId) SELECT ?, RightId FROM ST_Rights WHERE RightConstant = ?", roleId, r)
        Next
        Return roleId
    End Function

    Private Shared Function Post(ByVal web As WebClient, ByVal page As String, ByVal ParamArray fields() As String) As String
        Dim f As New Dictionary(Of String, String) From {
            {"__VIEWSTATE", web.InputValue("__VIEWSTATE")}, {"__EVENTVALIDATION", web.InputValue("__EVENTVALIDATION")}}
        For i = 0 To fields.Length - 1 Step 2
            f(fields(i)) = fields(i + 1)
        Next
        Return web.PostForm(page, f)
    End Function

    ''' <summary>The preferences that frmPreferences shows: row box, column box, decimals.</summary>
    Private Shared Function Shown(ByVal web As WebClient) As String
        web.GetPage("frmPreferences.aspx")
        Assert.Equal(200, web.Status)
        Dim isChecked = Function(id As String) System.Text.RegularExpressions.Regex.IsMatch(web.Body, "id=""" & id & """[^>]*checked")
        Return isChecked("chkEmptyRow") & "," & isChecked("chkEmptyCol") & "," & web.InputValue("txtDecimal")
    End Function

    <Fact>
    Public Sub SetSessionMakesTheVisitorsOwnLoginTheSessionWithItsRolesRights()
        ' The host's visitor is anonymous: the login named "" is the visitor's own.
        Dim roleId = NewRole("open cube", "allow print")
        Dim id = NewLogin("", roleId), other = NewLogin(NewName(), roleId)
        Sql("DELETE FROM ST_Preferences WHERE CreatedBy = ''")
        Sql("INSERT INTO ST_Preferences(CreatedBy, IsEmptyRow, IsEmptyCol, RoundToDecimal) VALUES ('',0,1,4)")
        Dim web As New WebClient()
        web.GetPage("Default.aspx")

        ' Another login's uid, and a uid with no row, change nothing: the session stays the visitor's.
        web.GetPage("SetSession.aspx?uid=" & other)
        Assert.Equal(200, web.Status)
        Assert.Equal("False,True,4", Shown(web))
        web.GetPage("SetSession.aspx?uid=" & (other + 100000))
        Assert.Equal(200, web.Status)

        web.GetPage("SetSession.aspx?uid=" & id)
        Assert.Equal(302, web.Status)
        Assert.EndsWith("default.aspx?val=1", web.Location)
        Assert.Equal("False,True,4", Shown(web))

        ' No page shows Session("User_Rights") over HTTP (the pages that read it are not in the build,
        ' frmGridHeader's rights functions answer True). So the role's rights are read as SetSession
        ' reads them, by clsDBRoles.GetRights, in a domain whose appSettings give the host's database.
        Dim cfg = Path.GetTempFileName()
        File.WriteAllText(cfg, "<configuration><appSettings><add key=""ConnectionString"" value=""" & ConnStr & """ /></appSettings></configuration>")
        Dim dom = AppDomain.CreateDomain("rights", Nothing, New AppDomainSetup With {
            .ApplicationBase = Path.GetDirectoryName(GetType(DbTests).Assembly.Location), .ConfigurationFile = cfg})
        Try
            Dim reader = CType(dom.CreateInstanceAndUnwrap(GetType(RightsReader).Assembly.FullName, GetType(RightsReader).FullName), RightsReader)
            Assert.Equal("ALLOW_PRINT_REPORT,OPEN_CUBE", reader.RightsOn(CInt(roleId)))
        Finally
            AppDomain.Unload(dom)
            File.Delete(cfg)
        End Try
    End Sub

    <Fact>
    Public Sub PreferencesShowTheDefaultsThenStoreAndUpdateTheUsersChoice()
        Sql("DELETE FROM ST_Preferences WHERE CreatedBy = ''")
        Dim web As New WebClient()
        web.GetPage("Default.aspx")
        Assert.Equal("True,True,2", Shown(web))

        Post(web, "frmPreferences.aspx", "chkEmptyCol", "on", "txtDecimal", "3", "btnSave.x", "4", "btnSave.y", "4")
        Assert.Equal(302, web.Status)
        Assert.EndsWith("frmOpenCube.aspx", web.Location)
        Assert.Equal("False,True,3", Shown(web))

        ' The second Save updates the row; an empty decimals box stores 2.
        Post(web, "frmPreferences.aspx", "chkEmptyRow", "on", "txtDecimal", "", "btnSave.x", "4", "btnSave.y", "4")
        Assert.Equal("True,False,2", Shown(web))
        Assert.Equal(1L, CLng(Sql("SELECT COUNT(*) FROM ST_Preferences WHERE CreatedBy = ''")))
    End Sub

    <Fact>
    Public Sub RegisterStoresAServerAndListsTheOpenOnesAndTheUsersOwn()
        Dim n = NewName()
        Sql("INSERT INTO ST_Servers(ServerName, DisplayName, EveryoneAllowed, CreatedBy) VALUES (?,?,1,'other')", n & "pub", n & "Pub")
        Sql("INSERT INTO ST_Servers(ServerName, DisplayName, EveryoneAllowed, CreatedBy) VALUES (?,?,0,'other')", n & "priv", n & "Priv")
        Dim web As New WebClient()
        web.GetPage("Default.aspx")
        web.GetPage("Register.aspx")
        ' The licence check refuses here and disables the form; the test posts its fields all the same.
        Assert.Matches("name=""btnRegister""[^>]*disabled", web.Body)
        Post(web, "Register.aspx", "txtOLAPServer", n & "mine", "txtDisplayName", n & "Mine", "btnRegister", "Register")
        Assert.Contains("Server registered successfully", web.Body)
        Assert.Contains(">" & n & "Mine<", web.Body)
        Assert.Contains(">" & n & "Pub<", web.Body)
        Assert.DoesNotContain(n & "Priv", web.Body)
        Assert.False(CBool(Sql("SELECT EveryoneAllowed FROM ST_Servers WHERE ServerName = ? AND CreatedBy = ''", n & "mine")))

        ' For everyone, with no display name: the server name stands for it.
        Post(web, "Register.aspx", "txtOLAPServer", n & "all", "txtDisplayName", "", "chkAccess", "on", "btnRegister", "Register")
        Assert.True(CBool(Sql("SELECT EveryoneAllowed FROM ST_Servers WHERE DisplayName = ?", n & "all")))
    End Sub

    <Fact>
    Public Sub RegisterWithoutASessionGoesToDefault()
        Dim web As New WebClient()
        web.GetPage("Register.aspx")
        Assert.Equal(302, web.Status)
        Assert.EndsWith("Default.aspx", web.Location)
    End Sub
End Class

''' <summary>Reads a role's rights with the program's own clsDBRoles (in its own domain).</summary>
Public Class RightsReader
    Inherits MarshalByRefObject
    ''' <summary>The names of the clsUserRight flags that are on, sorted, comma-separated.</summary>
    Public Function RightsOn(ByVal roleId As Integer) As String
        Dim r = New DataCompass.clsDBRoles With {.RoleId = roleId}.GetRights()
        Return String.Join(",", GetType(DataCompass.clsUserRight).GetProperties().Where(Function(p) CBool(p.GetValue(r))).Select(Function(p) p.Name).OrderBy(Function(n) n))
    End Function
End Class
