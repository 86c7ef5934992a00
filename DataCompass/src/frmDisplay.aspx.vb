Option Explicit On 

Public Class frmDisplay
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' Page_Load fills these from session before any of the URL builders runs, so the builders must
    ''' not be called earlier in the request.
    ''' </summary>
    Protected strSrv As String, strDb As String, strCube As String, strCols As String, strRows As String, strSlic As String, strMdx As String

#Region " Web Form Designer Generated Code "

    'This call is required by the Web Form Designer.
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

    End Sub

    'NOTE: The following placeholder declaration is required by the Web Form Designer.
    'Do not delete or move it.
    Private designerPlaceholderDeclaration As System.Object

    Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Init
        'CODEGEN: This method call is required by the Web Form Designer
        'Do not modify it using the code editor.
        InitializeComponent()
    End Sub

#End Region
    ''' <summary>
    ''' Builds the base query string that is shared by most child frames. The os flag is passed on
    ''' as a fixed "os=1" only when the incoming request carries a non-empty os value, whatever that
    ''' value is. For example, ?os=abc gives "srv=…&amp;db=…&amp;cube=…&amp;os=1".
    ''' </summary>
    Private Function URL() As String
        If Request.QueryString("os") <> Nothing And Request.QueryString("os") <> "" Then
            URL = "srv=" & strSrv & "&db=" & strDb & "&cube=" & strCube & "&os=1"
        Else
            URL = "srv=" & strSrv & "&db=" & strDb & "&cube=" & strCube
        End If
    End Function


    ''' <summary>
    ''' Extends the base values with the session's column, row and slicer settings plus a fixed
    ''' Active=0. Only the tree frame on the back path uses this query string, and it never carries
    ''' the os flag.
    ''' </summary>
    Private Function URL2() As String
        URL2 = "srv=" & strSrv & "&db=" & strDb & "&cube=" & strCube & _
        "&cols=" & strCols & "&rows=" & strRows & "&slic=" & strSlic & "&Active=0"
    End Function

    ''' <summary>
    ''' Adds the session's stored query as mdx. Only the grid frame on the back path uses this.
    ''' </summary>
    Private Function URL3() As String
        URL3 = "srv=" & strSrv & "&db=" & strDb & "&cube=" & strCube & "&mdx=" & strMdx
    End Function


    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        ' A failed license check deactivates the user and redirects with endResponse True, so none
        ' of the frameset below is written for that user.
        If Not clsDBConnect.ValidatLicense(Session("User_Name")) Then
            clsDBConnect.DeactivateUser(Session("User_Name"))
            Response.Redirect("default.aspx", True)
        End If
        ' An empty session means none of the Current_* values exist, so the user is sent back to
        ' the start page before the frame URLs are built.
        If Session.Count = 0 Then

            Response.Redirect("default.aspx")
        End If

        ' These are read once into fields so that URL, URL2 and URL3 all see the same values for
        ' this request.
        strSrv = Session("Current_Server")
        strDb = Session("Current_Database")
        strCube = Session("Current_Cube")
        strCols = Session("strCols")
        strRows = Session("strRows")
        strSlic = Session("strSlic")
        strMdx = Session("mdxx")

        Response.Write("<html>")
        Response.Write("  <head>")
        Response.Write("    <TITLE>Browsing a cube</TITLE>")
        Response.Write("  </head>")

        ' The back flag is cleared as soon as it is read, so only the first request after it is
        ' set restores the earlier layout. Every later load falls to the plain branch.
        If Session("back") = "1" Then
            Session("back") = ""
            ' The layout is a 123px header row above a 321px tree column and a right area. The
            ' right area stacks a 41px cube title bar and the grid, with a 49px footer below them.
            Response.Write("    <frameset rows=""123,*"" cols=""*"" frameborder=""no"" border=""0"" framespacing=""0"">")
            Response.Write("      <frame src=""frmGridHeader.aspx?" + URL() + """name=""fraLogo"" scrolling=""No"" noresize=""noresize"" id=""fraLogo"" title=""Top Bar"" />")
            Response.Write("        <frameset rows=""*"" cols=""321,*"" framespacing=""0"" frameborder=""no"" border=""0"">")
            ' On the back path the tree is frmSetTree, which receives the saved columns, rows and
            ' slicer.
            Response.Write("        " & vbTab & "<frame src=""frmSetTree.aspx?" + URL2() + """name=""fraTree"" scrolling=""No"" noresize=""noresize"" id=""fraTree"" title=""leftFrame"" />")
            Response.Write("        " & vbTab & "<frameset rows=""*,49"" cols=""*"" framespacing=""0"" frameborder=""no"" border=""0"">")
            Response.Write("                <frameset rows=""41,*"" frameborder=""no"" scrolling=""no"" border=""0"" framespacing=""0"">")
            ' frmCubeBar reads the cube and db values from this query string, replacing
            ' underscores with spaces and HTML-encoding them for its labels.
            Response.Write("                <frame src=""frmCubeBar.aspx?" + URL() + """name=""topFrame1"" scrolling=""no"" noresize title=""Cube Title"">")
            ' Passing the stored mdx lets the grid reopen the previous query instead of starting
            ' empty.
            Response.Write("                <frame src=""GridView.aspx?" + URL3() + """name=""fraGrid"" scrolling=""no"" id=""fraGrid"" title=""DataCompass"" />")
            Response.Write("            </frameset>")
            Response.Write("            <frame src=""frmFooterGrid.aspx?" + URL() + """name=""fraFooter"" scrolling=""No"" noresize=""noresize"" id=""fraFooter"" title=""Bottom"" />")
            Response.Write("    </frameset>")
            Response.Write("    </frameset>")

            Response.Write("</frameset>")
            Response.Write("<noframes>")

            Response.Write("</html>")

        Else

            ' This has the same frame geometry as the back path. Only the tree page and the grid's
            ' query string differ.
            Response.Write("    <frameset rows=""123,*"" cols=""*"" frameborder=""no"" border=""0"" framespacing=""0"">")
            Response.Write("      <frame src=""frmGridHeader.aspx?" + URL() + """name=""fraLogo"" scrolling=""No"" noresize=""noresize"" id=""fraLogo"" title=""Top Bar"" />")

            Response.Write("        <frameset rows=""*"" cols=""321,*"" framespacing=""0"" frameborder=""no"" border=""0"">")
            ' For a fresh browse the tree is frmTree3, and it gets only server, database, cube and
            ' the optional os flag.
            Response.Write("        " & vbTab & "<frame src=""frmTree3.aspx?" + URL() + """name=""fraTree"" scrolling=""No"" noresize=""noresize"" id=""fraTree"" title=""leftFrame"" />")

            Response.Write("        " & vbTab & "<frameset rows=""*,49"" cols=""*"" framespacing=""0"" frameborder=""no"" border=""0"">")

            Response.Write("                <frameset rows=""41,*"" frameborder=""no"" scrolling=""no"" border=""0"" framespacing=""0"">")
            Response.Write("                <frame src=""frmCubeBar.aspx?" + URL() + """name=""topFrame1"" scrolling=""no"" noresize title=""Cube Title"">")
            ' Here the grid gets no mdx or axis settings, only the base query string.
            Response.Write("                <frame src=""GridView.aspx?" + URL() + """name=""fraGrid"" scrolling=""no"" id=""fraGrid"" title=""DataCompass"" />")
            Response.Write("            </frameset>")
            Response.Write("            <frame src=""frmFooterGrid.aspx?" + URL() + """name=""fraFooter"" scrolling=""No"" noresize=""noresize"" id=""fraFooter"" title=""Bottom"" />")
            Response.Write("    </frameset>")
            Response.Write("    </frameset>")


            Response.Write("</frameset>")
            Response.Write("<noframes>")

            Response.Write("</html>")
        End If
    End Sub

End Class
