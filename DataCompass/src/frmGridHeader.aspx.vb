Imports System.Web
Imports System.Web.UI
Imports Microsoft.VisualBasic.Compatibility.VB6
Imports System.Drawing
Imports DataCompass.clsCommonLib

''' <summary>
''' Renders the header frame of a grid view over an OLAP cube. On load it checks the license through
''' clsCommonLib and clsDBConnect, flags an empty session with a cookie, and opens an ADOMD catalog
''' on the server and database named in the query string. It then writes a script variable that
''' lists each cube dimension with a first member, and shows the cube's update date. Client frames
''' call SetSession through Ajax to keep a fixed set of query values in the session.
''' </summary>
Public Class frmGridHeader
    Inherits System.Web.UI.Page

    Protected WithEvents lblCubeName As System.Web.UI.WebControls.Label
    Protected WithEvents lblInfo As System.Web.UI.WebControls.Label
    Protected WithEvents lblUpdateDate As System.Web.UI.WebControls.Label

    ''' <summary>
    ''' Taken from the "User_Rights" session entry, or a new clsUserRight when that entry is absent.
    ''' </summary>
    Private objRight As clsUserRight

#Region " Web Form Designer Generated Code "

    'This call is required by the Web Form Designer.
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

    End Sub

    'NOTE: The following placeholder declaration is required by the Web Form Designer.
    'Do not delete or move it.
    Private designerPlaceholderDeclaration As Object

    Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Init
        'CODEGEN: This method call is required by the Web Form Designer
        'Do not modify it using the code editor.
        If Session.Contents.Count = 0 Then
            Response.Write("user_id=" & CInt(Session("User_Id")))
            Response.Redirect("default.aspx")
        End If
        InitializeComponent()
    End Sub

#End Region

    ''' <summary>
    ''' Sets an "Expired" cookie of "1" when the session is empty, and otherwise removes that cookie
    ''' from this response's collection only.
    ''' </summary>
    Private Sub IsSessionExpired()

        If Session.Contents.Count = 0 Then
            Response.SetCookie(New HttpCookie("Expired", "1"))
        Else
            Response.Cookies.Remove("Expired")
        End If

    End Sub

    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        ' Registers this page type so that its AjaxMethod members can be called from client
        ' script.
        Ajax.Utility.RegisterTypeForAjax(GetType(frmGridHeader))

        Dim objclsUtil As New clsCommonLib
        Dim sScript As String

        With objclsUtil
            If .ValidateLicense(Server, Response, User.Identity.Name, Session) = False Then
            End If
            .ShowVersionNotification(Response)
        End With

        ' When this license check fails, the user is deactivated, and Redirect with True ends the
        ' request.
        If Not clsDBConnect.ValidatLicense(Session("User_Name")) Then
            clsDBConnect.DeactivateUser(Session("User_Name"))
            Response.Redirect("default.aspx", True)
        End If

        IsSessionExpired()

        If Not (Session("User_Rights") Is Nothing) Then
            objRight = Session("User_Rights")
        Else
            objRight = New clsUserRight
        End If

        Dim Cat As New ADOMD.Catalog
        Dim strDB, strCube, strSrv As String

        ' Backslashes in the server name are doubled, and underscores in the database and cube
        ' names become spaces, so "Sales_Data" becomes "Sales Data".
        strSrv = Request("srv").Replace("\", "\\")
        strDB = Replace(Request("db"), "_", " ")
        strCube = Replace(Request("cube"), "_", " ")
        Try
            Cat.ActiveConnection = "Provider=MSOLAP.2;Data Source=" & QuoteConnValue(strSrv) & ";Initial Catalog=" & QuoteConnValue(strDB) & ";"
        Catch ex As Exception
            ' When the connection fails, the message is written and loading stops, leaving the
            ' date label unset.
            Response.Write(ex.Message)
            Exit Sub
        End Try

        '-----------Write the dimensions and their first members into a script------------------'
        Dim i As Integer
        sScript = ""
        sScript &= "<SCRIPT language=javascript>" & vbCr
        sScript &= "  var strLevels = '"
        ' A cube with dimensions Time and Product yields "[Time].[m1],[Product].[m2],", with a
        ' trailing comma. Each m is member 0 of level 0 of hierarchy 0.
        For i = 0 To Cat.CubeDefs(strCube).Dimensions.Count - 1
            sScript &= "[" & Cat.CubeDefs(strCube).Dimensions(i).Name & "].[" & Cat.CubeDefs(strCube).Dimensions(i).Hierarchies(0).Levels(0).Members(0).Name & "],"
        Next i
        sScript &= "';" & vbCr

        sScript &= "</SCRIPT>" & vbCr
        Response.Write(sScript)

        lblUpdateDate.Text = "As Of " & Cat.CubeDefs(strCube).Properties(6).Value

    End Sub

    ''' <summary>
    ''' Session access is ReadWrite so that this method can store values; a name outside the list is
    ''' ignored.
    ''' </summary>
    <Ajax.AjaxMethod(Ajax.HttpSessionStateRequirement.ReadWrite)> _
     Public Sub SetSession(ByVal strName As String, ByVal strVal As String)
        ' Only the query, the axes and the way back that the frames keep
        If Array.IndexOf(New String() {"mdxx", "strCols", "strRows", "strSlic", "strLevs", "back"}, strName) >= 0 Then Session(strName) = strVal
    End Sub

    '--------------------- Access Rights ---------------------
    Public Function ViewAnalysis() As Boolean
        ' Each of these rights returns True, whatever objRight holds.
        Return True
    End Function

    Public Function SaveAnalysis() As Boolean
        Return True
    End Function

    Public Function ChangeProfile() As Boolean
        Return True
    End Function

    Public Function AllowExport() As Boolean
        Return True
    End Function

    Public Function AllowPrint() As Boolean
        Return True
    End Function

    Public Function AllowCreateCube() As Boolean
        Return True
    End Function

End Class
