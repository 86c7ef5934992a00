Imports System.IO

''' <summary>
''' Lists the user's .cub files from a per-user folder under users\ and accepts new uploads into
''' that folder. It opens a chosen file as a local cube by putting server, database and cube into
''' session and redirecting to frmDisplay.aspx. Choosing any other server entry sends the user to
''' frmOpenCube.aspx.
''' </summary>
Public Class frmLoadCUBFile
    Inherits System.Web.UI.Page

#Region " Web Form Designer Generated Code "

    'This call is required by the Web Form Designer.
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

    End Sub
    Protected WithEvents drpServers As System.Web.UI.WebControls.DropDownList
    Protected WithEvents lblTree As System.Web.UI.WebControls.Label
    Protected WithEvents lblTitle As System.Web.UI.WebControls.Label
    Protected WithEvents lblGrid As System.Web.UI.WebControls.Label

    'NOTE: The following placeholder declaration is required by the Web Form Designer.
    'Do not delete or move it.
    Private designerPlaceholderDeclaration As System.Object

    Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Init
        'CODEGEN: This method call is required by the Web Form Designer
        'Do not modify it using the code editor.
        InitializeComponent()
        ' User rights are reused from session when present; otherwise a fresh clsUserRight is
        ' used.
        If Not Session("User_Rights") Is Nothing Then
            objRight = Session("User_Rights")
        Else : objRight = New clsUserRight()
        End If
    End Sub

#End Region
    Protected sVersion As String
    Protected objRight As clsUserRight

    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        'Put user code to initialize the page here
        If Not IsPostBack Then
            Dim objLib As New clsCommonLib
            objLib.ShowVersionNotification(Response)
            If objLib.ValidateLicense(Server, Response, User.Identity.Name, Session) Then
                Dim objDBServer As New clsDBServer
                drpServers.DataSource = objDBServer.GetValue(Session("User_Name"))
                drpServers.DataTextField = "DisplayName"
                drpServers.DataValueField = "ServerName"
                drpServers.DataBind()
            End If
            ' These two entries are inserted after DataBind, so binding does not remove them.
            ' Bound servers therefore start at index 2, and 'Cube Files' at index 1 is the
            ' default. The SelectedIndex sent to frmOpenCube.aspx counts these two entries.
            drpServers.Items.Insert(0, New ListItem("Demo Cube", Server.MapPath("users\LocalCubes\Demo.cub")))
            drpServers.Items.Insert(1, New ListItem("Cube Files", "xCUBFILES"))

            drpServers.SelectedIndex = 1
        End If

        ' htxtFile comes back from the page, so any name that resolves outside users\<user> (for
        ' example '..\other\x.cub') is cleared before it is used.
        If htxtFile.Value <> "" AndAlso Not IsInsideFolder(Server.MapPath("users\" & Session("User_Name")), Server.MapPath("users\" & Session("User_Name")) & "\" & htxtFile.Value) Then
            htxtFile.Value = ""
        End If

        ' A file name in htxtFile means a file link was clicked. The file path serves as the
        ' server name with an empty connection, and only the first catalog and its first cube are
        ' opened.
        If htxtFile.Value <> "" Then
            Session("xCUBFile") = Server.MapPath("users\" & Session("User_Name")) & "\" & htxtFile.Value
            Dim oSTMDServer As New ClsSTMDServer
            oSTMDServer.Name = Session("xCUBFile")
            oSTMDServer.ActiveConnection = ""
            oSTMDServer.InitializeCatalogs()
            Dim oSTMDCatalogs As New ClsSTMDCatalogs
            Dim oSTMDCubeDefs As New ClsSTMDCubeDefs
            oSTMDCatalogs = oSTMDServer.Catalogs
            If oSTMDCatalogs.Count > 0 Then
                oSTMDCubeDefs = oSTMDCatalogs.Item(0).CubeDefs
            End If
            If oSTMDCubeDefs.Count = 0 Then
                lblGrid.Text = "<b>No cube found in " & Server.HtmlEncode(htxtFile.Value) & "</b>"
                Exit Sub
            End If
            Session("Current_Server") = oSTMDServer.Name
            Session("ServerName") = oSTMDServer.Name
            ' Spaces become underscores, which is the form frmIsolate expects before it turns '_'
            ' back into spaces for db.
            Session("Current_Database") = Replace(oSTMDCatalogs.Item(0).Name, " ", "_")
            Session("Current_Cube") = Replace(oSTMDCubeDefs.Item(0).Name.ToString, " ", "_")
            Dim sText As String
            ' The three values travel as one ASCII string 'srv=..&db=..&cube=..'. It is
            ' Base64-encoded and then URL-encoded, because Base64 text can contain '+', '/' and
            ' '='.
            sText = Server.UrlEncode(Convert.ToBase64String(System.Text.Encoding.ASCII.GetBytes("srv=" & Session("Current_Server") & _
            "&db=" & Session("Current_Database") & "&cube=" & _
            Session("Current_Cube"))))
            Response.Redirect("frmDisplay.aspx?id=" & sText)
            htxtFile.Value = ""
            lblGrid.Text = Session("xCUBFile")
        Else
            Try
                If (drpServers.SelectedValue = "xCUBFILES") Then

                    Dim sDir As String
                    Dim iCntr As Integer
                    Dim sFiles() As String

                    ' The folder is created when missing, so a new user sees an empty list instead
                    ' of an exception from GetFiles.
                    sDir = Server.MapPath("users\" & Session("User_Name"))
                    If Not Directory.Exists(sDir) Then
                        Directory.CreateDirectory(sDir)
                    End If

                    lblGrid.Text = "<TABLE border=0>"
                    sFiles = Directory.GetFiles(sDir, "*.cub")
                    For iCntr = 0 To sFiles.Length - 1
                        ' Only the file name is kept. It is escaped for JavaScript as the
                        ' SetAction argument, then escaped again for the HTML attribute that holds
                        ' the call; the link text itself is HTML-encoded.
                        sFiles(iCntr) = sFiles(iCntr).Substring(sFiles(iCntr).LastIndexOf(Path.DirectorySeparatorChar) + 1)
                        lblGrid.Text &= "<TR>" & _
                            "<TD width=15>&nbsp;</TD>" & _
                            "<TD class=contents width=15><img src='images2/databasesingle.gif'></TD>" & _
                            "<TD class=contents width=400>" & _
                            "<A HREF=" & """javascript:SetAction('download','" & HttpUtility.HtmlAttributeEncode(HttpUtility.JavaScriptStringEncode(sFiles(iCntr))) & "')""" & ">" & Server.HtmlEncode(sFiles(iCntr)) & "</A>" & _
                            "</TD>" & _
                            "</TR>"

                    Next
                    lblGrid.Text &= "</TABLE>"
                    ' "".Split returns one empty element, and builtServerTree writes Length - 1
                    ' database rows, so here the tree shows only the server node.
                    lblTree.Text = builtServerTree(drpServers.SelectedItem.Text, "".Split(CType(",", Char)))
                Else
                    Response.Redirect("frmOpenCube.aspx?i=" & drpServers.SelectedIndex)
                End If

            Catch ex As System.Exception
                ' Any failure while listing files or building the tree is shown in the grid label
                ' together with the exception message.
                lblGrid.Text = "<b>Cannot connect to the Analysis Server. Trace Info:</b> " & ex.Message
            End Try

        End If

    End Sub

    ''' <summary>
    ''' Builds the tree markup as nested tables: a server node whose minus icon calls ob_wk on
    ''' 'DivMain', and one builtDBTree row per database inside DivMain. The loop stops at Length -
    ''' 2, so the last element is skipped; this suits lists split from text with a trailing comma,
    ''' where 'a,b,' gives {'a','b',''} and two rows.
    ''' </summary>
    Private Function builtServerTree(ByVal strServerName As String, ByVal strDbList() As String) As String
        Dim intCnt As Integer
        Dim sResult As String

        sResult = "<table width=""100%"" border=""0"" cellspacing=""0"" cellpadding=""10"">"
        sResult = sResult & " <tr> "
        sResult = sResult & "<td align=""left"" valign=""top""><table width=""100%"" border=""0"" cellspacing=""0"" cellpadding=""0"">"
        sResult = sResult & "<tr>"
        sResult = sResult & "<td width=""29""><table border=""0"" cellspacing=""0"" cellpadding=""0"">"
        sResult = sResult & "<tr> "
        sResult = sResult & "<td width=""9""><img id=""img0"" src=""images2/subtractsymbol.gif"" alt="""" width=""9"" height=""9"" onclick=""javascript:ob_wk('DivMain', '');"" /></td>"
        sResult = sResult & "<td width=""20"" background=""images2/tmenuhdot.gif""><img src=""images2/pix.gif"" alt="""" width=""1"" height=""1"" /></td>"
        sResult = sResult & "</tr>"
        sResult = sResult & "</table></td> <td colspan=""3""><img src=""images2/icon_server.gif"" alt="""" width=""14"" height=""18"" align=""absmiddle"" /> &nbsp;" & strServerName & "</td></tr><tr><td>&nbsp;</td><td><table border=0 id='DivMain' cellspacing=0 cellpadding=0>" & vbCr
        For intCnt = 0 To strDbList.Length - 2
            sResult &= builtDBTree(strDbList(intCnt), intCnt)
        Next
        sResult &= "</table></td></tr></table></td></tr></table><!--here-->"

        Return sResult
    End Function


    ''' <summary>
    ''' Returns a spacer row plus a database row whose link calls updatedb with intIndex, which is
    ''' the item's position in the list given to builtServerTree.
    ''' </summary>
    Private Function builtDBTree(ByVal strText As String, ByVal intIndex As Integer) As String
        Dim sResult As String
        sResult = "<tr><td width=""9"" background=""images2/tmenuvdot.gif"">&nbsp;</td><td width=""29"">&nbsp;</td><td>&nbsp;</td></tr>"
        sResult &= "                                       <tr><td colspan=""2""><table width=""100%"" border=""0"" cellpadding=""0"" cellspacing=""0""><tr>"
        sResult &= "                                             <td width=""9""><img src=""images2/dotsymbol.gif"" alt="""" width=""9"" height=""9"" /></td>"
        sResult &= "                               <td width=""20"" background=""images2/tmenuhdot.gif""><img src=""images2/pix.gif"" alt="""" width=""1"" height=""1"" /></td>"
        sResult &= "            </tr>"
        sResult &= "                                  </table></td>"
        sResult &= "<td><img src=""images2/databases.gif"" alt="""" width=""19"" height=""20"" align=""absmiddle"" /> &nbsp;<a href=javascript:updatedb(" & intIndex & ")>" & strText & "</a></td>"
        sResult &= "</tr>"

        Return sResult
    End Function

    ''' <summary>
    ''' On a postback this runs after Page_Load, which has already read the new SelectedValue; this
    ''' handler only records the value under 'Server_Name'.
    ''' </summary>
    Private Sub drpServers_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles drpServers.SelectedIndexChanged
        Session("Server_Name") = drpServers.SelectedValue
    End Sub

    Protected WithEvents btnAddCUBFile As System.Web.UI.WebControls.Button
    Private Sub btnAddCUBFile_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnAddCUBFile.Click
        Response.Write("here" & fileCUB.Value)
        If fileCUB.Value <> "" Then
            Dim sDir As String
            sDir = Server.MapPath("users\" & Session("User_Name"))
            Dim sTarget As String
            ' Only the text after the last '\' is kept, because a browser may post the full client
            ' path. The file is saved only if it stays inside the user folder and ends in .cub;
            ' otherwise nothing is saved.
            sTarget = sDir & "\" & fileCUB.PostedFile.FileName.Substring(fileCUB.PostedFile.FileName.LastIndexOf("\") + 1)
            If IsInsideFolder(sDir, sTarget) AndAlso sTarget.ToLower().EndsWith(".cub") Then
                fileCUB.PostedFile.SaveAs(sTarget)
            End If
            ' Redirecting back causes a fresh request that is not a postback, so Page_Load
            ' rebuilds the file list and the new file appears.
            Response.Redirect("frmLoadCUBFile.aspx")
        End If
    End Sub

    ''' <summary>
    ''' Normalizes both paths and accepts sPath only when it lies strictly below sBase, comparing
    ''' without regard to case. The separator added to the root stops 'users\bob' from accepting
    ''' 'users\bobby\x.cub', and the length test rejects the folder itself. Any exception from
    ''' GetFullPath, such as one caused by illegal characters, returns False.
    ''' </summary>
    Private Function IsInsideFolder(ByVal sBase As String, ByVal sPath As String) As Boolean
        Try
            Dim sRoot As String = Path.GetFullPath(sBase).TrimEnd("\"c, Path.DirectorySeparatorChar) & Path.DirectorySeparatorChar
            Dim sFull As String = Path.GetFullPath(sPath)
            Return sFull.Length > sRoot.Length AndAlso sFull.ToLower().StartsWith(sRoot.ToLower())
        Catch ex As System.Exception
            Return False
        End Try
    End Function

    Private Sub Page_PreRender(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.PreRender
        ' sVersion is protected so the page markup can read it, and it is set just before
        ' rendering.
        sVersion = clsCommonLib.sgLocalVersion
    End Sub

    Protected WithEvents pnlCUBUpload As System.Web.UI.WebControls.Panel
    Protected WithEvents fileCUB As System.Web.UI.HtmlControls.HtmlInputFile
    Protected WithEvents htxtFile As System.Web.UI.HtmlControls.HtmlInputHidden



End Class
