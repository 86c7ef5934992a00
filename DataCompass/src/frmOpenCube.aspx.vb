Imports System.IO
Imports ZalviRel
''' <summary>
''' Builds the page's tree: the servers registered for the signed-in user, then the .cub files in
''' that user's folder, then those in the shared DemoCube folder, all written as one HTML string
''' into lblTree. GetDatabases and GetCubes are Ajax methods that the tree's client script calls to
''' expand a server or a database. Each returns a JavaScript call to showResult carrying an HTML
''' fragment. Session("User_Name") ties everything together: it picks the server list and the folder
''' that uploads go to. An upload requested through hdnUpload is saved before the listing is built,
''' so the new file shows up in the same response.
''' </summary>
Public Class frmOpenCube
    Inherits System.Web.UI.Page
    ''' <summary>
    ''' Set during PreRender rather than Load, and Protected so the page markup can read it.
    ''' </summary>
    Protected sVersion As String
    Protected Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        ' Registers this page type with the Ajax library so that client script can call the
        ' AjaxMethod members below.
        Ajax.Utility.RegisterTypeForAjax(GetType(frmOpenCube))
        If Session("User_Name") Is Nothing Then
            ' Passing True ends the response here, so nothing below runs without a signed-in user.
            Response.Redirect("Default.aspx", True)
        End If
        ' Client script sets hdnUpload to "1". Clearing it after saving stops a later postback
        ' from saving the same file again.
        If hdnUpload.Value = "1" Then
            Upload()
            hdnUpload.Value = ""
        End If

        Dim objclsCommonLib As New clsCommonLib
        objclsCommonLib.ShowVersionNotification(Response)

        ' When validation fails, no tree is built and only bValidate = false is emitted for the
        ' client script.
        If objclsCommonLib.ValidateLicense(Server, Response, Session("User_Name"), Session) Then
            Dim objclsDB As New clsDBServer

            Dim dt As DataTable = objclsDB.GetValue(Session("User_Name"))
            Dim sTable As String = ""
            sTable = "<DIV id=dvTemp><table border='0' cellpadding='0' cellspacing='0' id='tblTree'>"
            For i As Integer = 0 To dt.Rows.Count - 1
                sTable = sTable & "<tr>"
                ' Backslashes are doubled so the names survive as JavaScript string literals; for
                ' example, "HOST\INST" is emitted as 'HOST\\INST'.
                sTable = sTable & "<td class=dbtpm onclick=""om(this,'" & CType(dt.Rows(i)("ServerName"), String).Replace("\", "\\") & "','" & CType(dt.Rows(i)("DisplayName"), String).Replace("\", "\\") & "');""><img height=""9"" src=""image/add.gif"" /></td>"
                sTable = sTable & "<td class=dbtn><img class=tdbi src=""image/icon_server.gif"" />"
                sTable = sTable & "&nbsp;" & CType(dt.Rows(i)("DisplayName"), String) & "</td>"
                sTable = sTable & "</tr>"
            Next

            ' The folder is created on first visit so that GetFiles below has a directory to read.
            Dim sDirName As String = Server.MapPath("users\" & Session("User_Name"))
            If (Not System.IO.Directory.Exists(sDirName)) Then
                System.IO.Directory.CreateDirectory(sDirName)
            End If
            Dim sList() As String = System.IO.Directory.GetFiles(sDirName, "*.cub")
            ' The heading rows appear only when the user has files of their own; demo cubes are
            ' then listed under that same heading, or straight after the servers when the user has
            ' none.
            If sList.Length > 0 Then
                sTable = sTable & "<tr>"
                sTable = sTable & "<td colspan='2'><strong>&nbsp;</strong></td></tr>"
                sTable = sTable & "<tr>"
                sTable = sTable & "<td colspan='2'><strong>CUBE FILES</strong></td></tr>"
                sTable = sTable & "<tr>"
                sTable = sTable & "<td colspan='2'><hr style='width:100%'></td></tr>"


            End If
            For i As Integer = 0 To sList.Length - 1
                sTable = sTable & "<tr>"
                sTable = sTable & "<td class=dbtpm onclick=""om(this,'" & sList(i).Replace("\", "\\") & "','" & sList(i).Substring(sList(i).LastIndexOf("\") + 1).Replace("\", "\\") & "');""><img height=""9"" src=""image/add.gif"" /></td>"
                sTable = sTable & "<td class=dbtn><img class=tdbi src=""image/icon_server.gif"" />"
                sTable = sTable & "&nbsp;" & sList(i).Substring(sList(i).LastIndexOf("\") + 1) & "</td>"
                sTable = sTable & "</tr>"
            Next

            ' The shared demo folder is listed for every user after their own files.
            sDirName = Server.MapPath("users\DemoCube")
            If (Not System.IO.Directory.Exists(sDirName)) Then
                System.IO.Directory.CreateDirectory(sDirName)
            End If
            sList = System.IO.Directory.GetFiles(sDirName, "*.cub")
            For i As Integer = 0 To sList.Length - 1
                sTable = sTable & "<tr>"
                sTable = sTable & "<td class=dbtpm onclick=""om(this,'" & sList(i).Replace("\", "\\") & "','" & sList(i).Substring(sList(i).LastIndexOf("\") + 1).Replace("\", "\\") & "');""><img height=""9"" src=""image/add.gif"" /></td>"
                sTable = sTable & "<td class=dbtn><img class=tdbi src=""image/icon_server.gif"" />"
                sTable = sTable & "&nbsp;" & sList(i).Substring(sList(i).LastIndexOf("\") + 1) & "</td>"
                sTable = sTable & "</tr>"
            Next
            sTable = sTable & "</Table></DIV>"
            lblTree.Text = sTable
            Response.Write("<script language='javascript'>eval(""var bValidate = true;"");</script>")
        Else
            Response.Write("<script language='javascript'>eval(""var bValidate = false;"");</script>")
        End If
    End Sub
    <Ajax.AjaxMethod(Ajax.HttpSessionStateRequirement.ReadWrite)> _
Public Sub Upload()
        Dim sDirName As String = Server.MapPath("users\" & Session("User_Name"))
        ' Browsers may send a full client path, so everything up to the last "\" and then the last
        ' "/" is cut off; for example, "C:\docs\a.cub" becomes "a.cub". Files not ending in .cub,
        ' in any letter case, are dropped without saving.
        Dim sFileName As String = CubeFile.PostedFile.FileName.Substring(CubeFile.PostedFile.FileName.LastIndexOf("\") + 1)
        sFileName = sFileName.Substring(sFileName.LastIndexOf("/") + 1)
        If Not sFileName.EndsWith(".cub", StringComparison.OrdinalIgnoreCase) Then
            Exit Sub
        End If
        CubeFile.PostedFile.SaveAs(sDirName & "\" & sFileName)
    End Sub
    <Ajax.AjaxMethod(Ajax.HttpSessionStateRequirement.ReadWrite)> _
    Public Function GetDatabases(ByVal svr As String, ByVal strDname As String) As String
        ' With no session, the result is the same "Unable to Connect" message as a failed
        ' connection, so the client handles both alike.
        If Session("User_Name") Is Nothing Then Return "showResult(""svr_" & svr.Replace("\", "\\") & """,""Unable to Connect"",0);"
        Dim objclsDBConnection As New ZalviRel.clsDBConnection(svr)

        Try
            Dim dt As DataTable
            dt = objclsDBConnection.getDatabases()
            Dim str As String = "<TABLE border=0 cellpadding=2 cellspacing=0>"

            For i As Integer = 0 To dt.Rows.Count - 1
                ' The onclick value is delimited with ` and ~ rather than quotes, so the fragment
                ' holds no double quote that would end the showResult string literal it is
                ' embedded in. Values are JavaScript-encoded twice because they pass through two
                ' levels of string literal.
                str = str & "<tr><td align='left'><img height=25 width=15 src='image/turn.gif' /></td><td><img align='absMiddle' height='20' src='image/databases.gif' width=19></td><td style='cursor:pointer' onclick=`javascript:getCubes(this,~" & HttpUtility.JavaScriptStringEncode(HttpUtility.JavaScriptStringEncode(svr)) & "~,~" & HttpUtility.JavaScriptStringEncode(HttpUtility.JavaScriptStringEncode(dt.Rows(i)(0))) & "~,~" & HttpUtility.JavaScriptStringEncode(HttpUtility.JavaScriptStringEncode(strDname)) & "~);`>" & HttpUtility.JavaScriptStringEncode(HttpUtility.HtmlEncode(dt.Rows(i)(0))) & "</td></tr>"
            Next
            str = str & "</TABLE>"
            ' The connection is closed on both the success and the failure path before returning.
            objclsDBConnection.CloseConn()
            Return "showResult(""svr_" & svr.Replace("\", "\\") & """,""" & str & """,0);"
        Catch ex As Exception
            objclsDBConnection.CloseConn()
            Return "showResult(""svr_" & svr.Replace("\", "\\") & """,""Unable to Connect"",0);"
        End Try
    End Function
    <Ajax.AjaxMethod(Ajax.HttpSessionStateRequirement.ReadWrite)> _
    Public Function GetCubes(ByVal svr As String, ByVal sDB As String) As String
        ' The target id is the database name with spaces turned into underscores, then "_" and the
        ' server; for example, "Sales DB" on "SRV1" becomes "Sales_DB_SRV1". The trailing 1 marks
        ' a cube result, against 0 for databases.
        If Session("User_Name") Is Nothing Then Return "showResult(""" & HttpUtility.JavaScriptStringEncode(sDB.Replace(" ", "_") & "_" & svr) & """,""Unable to load cubes"",1);"
        Dim objclsDBConnection As New ZalviRel.clsDBConnection(svr)

        Try
            Dim blnTr As Boolean = True
            Dim Style As String
            Dim dt As DataTable
            dt = objclsDBConnection.getCubes(sDB)
            Dim str As String = "<table width='100%' border='0' align='center' cellspacing='1' cellpadding='1' bgcolor='#666666'>" & _
                  "<tr>" & _
                              "<th class='sectionboxhead' width=20%>Cube Name</th>" & _
                              "<th class='sectionboxhead' width=20%>Catalog</th>" & _
                              "<th class='sectionboxhead' width=30%>Description</th>" & _
                              "<th class='sectionboxhead' width=20%>Date Updated</th>" & _
                              "<th class='sectionboxhead' width=15%>Type</th>" & _
                            "</tr>"
            For i As Integer = 0 To dt.Rows.Count - 1
                If (blnTr = True) Then
                    Style = "tdtext"
                Else
                    Style = "tdalttext"
                End If
                ' Flipping the flag after each row alternates the tdtext and tdalttext styles.
                blnTr = Not blnTr

                ' Uses columns 0, 2, 6, 10 and 3 of the getCubes result as catalog, cube name,
                ' date, description and type, matching the headers above. srv, db and cube are
                ' URL-escaped, while the date only has its backslashes doubled.
                str = str & "<tr><td class=" & Style & " nowrap ><img src='image/databasesingle.gif' alt='' width='12' height='13' align='absmiddle' class='menuicon' /> <a href='frmSetSession.aspx?srv=" _
                & Uri.EscapeDataString(svr) & "&db=" & Uri.EscapeDataString(chkNull(dt.Rows(i)(0))) & "&cube=" & Uri.EscapeDataString(chkNull(dt.Rows(i)(2))) & "&time=" _
                & chkNull(dt.Rows(i)(6)).Replace("\", "\\") & "'>" & _
                HttpUtility.JavaScriptStringEncode(HttpUtility.HtmlEncode(chkNull(dt.Rows(i)(2)))) & "</a></td>" & _
                            "<td class=" & Style & " nowrap >" & HttpUtility.JavaScriptStringEncode(HttpUtility.HtmlEncode(chkNull(dt.Rows(i)(0)))) & "</td>" & _
                            "<td class=" & Style & " nowrap >" & HttpUtility.JavaScriptStringEncode(HttpUtility.HtmlEncode(chkNull(dt.Rows(i)(10)))) & "</td>" & _
                            "<td class=" & Style & " nowrap >" & chkNull(dt.Rows(i)(6)) & "</td>" & _
                            "<td class=" & Style & " nowrap >" & HttpUtility.JavaScriptStringEncode(HttpUtility.HtmlEncode(chkNull(dt.Rows(i)(3)))) & "</td>" & _
                          "</tr>"
            Next
            str = str & "</TABLE>"
            objclsDBConnection.CloseConn()
            Return "showResult(""" & HttpUtility.JavaScriptStringEncode(sDB.Replace(" ", "_") & "_" & svr) & """,""" & str & """,1);"
        Catch ex As Exception
            objclsDBConnection.CloseConn()
            Return "showResult(""" & HttpUtility.JavaScriptStringEncode(sDB.Replace(" ", "_") & "_" & svr) & """,""Unable to load cubes"",1);"
        End Try
    End Function
    ''' <summary>
    ''' A DBNull becomes a single space rather than an empty string, and a DateTime becomes
    ''' MM/dd/yyyy text with two-digit month and day. Any other value is returned as is and
    ''' converted to String on return.
    ''' </summary>
    Private Function chkNull(ByVal obj As Object) As String
        If obj Is DBNull.Value Then
            Return " "
        ElseIf obj.GetType.FullName = "System.String" Then
            Return obj
        ElseIf obj.GetType.FullName = "System.DateTime" Then
            Return Format(CDate(obj), "MM/dd/yyyy")
        Else
            Return obj
        End If
    End Function

    ''' <summary>
    ''' Runs after Load, so sVersion holds the value read here when the page renders.
    ''' </summary>
    Protected Sub Page_PreRender(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.PreRender
        ' Get version
        sVersion = clsCommonLib.sgLocalVersion
    End Sub

End Class
