Option Strict Off
Option Explicit On 
Imports System.Data.Odbc
Imports System.IO

''' <summary>
''' Lists saved analysis files and passes a chosen file's settings to client-side script. With no
''' query string, Page_Load writes empty script variables and Get_Files fills dtData from ST_Files
''' rows whose file exists under the users folder. Those rows are grouped under Shared Files and
''' Personal Files header rows, and the grid is bound and paged through a hidden page index. A
''' "file" query instead reads eight lines of that file into script variables. A "del" query runs
''' Delete_File and redirects back to the list, and paths taken from the query string go through
''' MapUserFile, which confines them to the users folder.
''' </summary>
Public Class frmOpenAnalysis
    Inherits System.Web.UI.Page

#Region " Web Form Designer Generated Code "

    'This call is required by the Web Form Designer.
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

    End Sub

    Private designerPlaceholderDeclaration As System.Object

    Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Init
        'CODEGEN: This method call is required by the Web Form Designer
        'Do not modify it using the code editor.
        InitializeComponent()
    End Sub

#End Region

    Protected WithEvents lblRange As System.Web.UI.WebControls.Label
    Protected WithEvents dtgData As System.Web.UI.WebControls.DataGrid
    Protected WithEvents btnStart As System.Web.UI.WebControls.LinkButton
    Protected WithEvents btnEnd As System.Web.UI.WebControls.LinkButton
    Protected WithEvents txtSrv As System.Web.UI.WebControls.TextBox
    Protected WithEvents txtDb As System.Web.UI.WebControls.TextBox
    Protected WithEvents txtCube As System.Web.UI.WebControls.TextBox
    Protected WithEvents txtMdx As System.Web.UI.WebControls.TextBox
    Protected WithEvents btnBack As System.Web.UI.WebControls.LinkButton
    Protected WithEvents btnNext As System.Web.UI.WebControls.LinkButton
    Protected WithEvents lblMessage As System.Web.UI.WebControls.Label
    Protected WithEvents txtPage As System.Web.UI.HtmlControls.HtmlInputHidden

    Protected strSQL As String
    ''' <summary>
    ''' Number of listed files in the group being built. Get_Files resets it at each group header,
    ''' so after loading it holds the count of the last group, which the range label reports.
    ''' </summary>
    Protected intCounter As Integer = 0
    Protected strColor As String
    Protected strPath As String
    ''' <summary>
    ''' Rebuilt on every request by Page_Load. Load runs before postback click handlers, so the
    ''' paging handlers rebind this freshly filled table.
    ''' </summary>
    Protected dtData As New DataTable
    Protected drRow As DataRow
    '------CHECK USER RIGHTS TO UPLOAD AND DOWNLOAD
    Protected objRight As clsUserRight

    ''' <summary>
    ''' Returns True unconditionally, whatever the user.
    ''' </summary>
    Overloads Function AllowUpload() As Boolean
        Return True
    End Function

    Overloads Function AllowDownload() As Boolean
        Return True
    End Function

    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load

        ' Delete_File checks the request against the file's record before removing anything. The
        ' redirect then ends this response, so no listing is built for a delete request.
        If Request.QueryString("del") <> "" Then
            Delete_File()
            Response.Redirect("frmOpenAnalysis.aspx")
        End If
        If Request.QueryString("file") = "" Then
            ' Declares the script variables empty so client script finds them defined even when no
            ' analysis is opened.
            Response.Write("<script language=""javascript"">" & ControlChars.NewLine)
            Response.Write("strServer = '';" & ControlChars.NewLine)
            Response.Write("strDatabase = '';" & ControlChars.NewLine)
            Response.Write("strCube = '';" & ControlChars.NewLine)
            Response.Write("strMdx = '';" & ControlChars.NewLine)
            Response.Write("strCols = '';" & ControlChars.NewLine)
            Response.Write("strRows = '';" & ControlChars.NewLine)
            Response.Write("strSlic = '';" & ControlChars.NewLine)
            Response.Write("strActivDimension = '';" & ControlChars.NewLine)
            Response.Write("</script>")
            Dim db As New clsDBConnect
            strSQL = "SELECT * FROM ST_Folders WHERE FolderID = " & CType(Session("Folder_Id"), Integer)
            '--ADD COLUMNS TO DATA TABLE
            dtData.Columns.Add(New DataColumn("Se", GetType(String)))
            ' Column captions become the grid headers; this one is raw HTML so the header shows an
            ' icon. Get_Files fills items 0 to 6 in this column order.
            dtData.Columns.Add(New DataColumn("<center><img src=""images2/folder-white-border.gif""></center>", GetType(String)))
            dtData.Columns.Add(New DataColumn("Name", GetType(String)))
            dtData.Columns.Add(New DataColumn("Type", GetType(String)))
            dtData.Columns.Add(New DataColumn("Creation Date", GetType(String)))
            dtData.Columns.Add(New DataColumn("Created By", GetType(String)))
            dtData.Columns.Add(New DataColumn("Delete", GetType(String)))
            Get_Files()
            db.DisConnect()

            dtgData.DataSource = dtData
            dtgData.DataBind()
            ' With a single page there is nothing to move to, so all four paging links are turned
            ' off.
            If dtgData.PageCount <= 1 Then
                btnStart.Enabled = False
                btnEnd.Enabled = False
                btnBack.Enabled = False
                btnNext.Enabled = False
            End If

            ' Same arithmetic as Set_RecLabel, assuming ten rows per page.
            lblRange.Text = CType((dtgData.CurrentPageIndex * 10) + 1, String) & " - "
            If intCounter > (dtgData.CurrentPageIndex * 10) + 10 Then
                lblRange.Text &= CType((dtgData.CurrentPageIndex * 10) + 10, String) & " of " & intCounter
            Else
                lblRange.Text &= intCounter & " of " & intCounter
            End If
        Else
            Try
                ' The file is read as fixed lines, in the order of the variables written below.
                ' Each line is JavaScript-string encoded before going into the script, and the
                ' server line first has doubled backslashes collapsed to single ones. MapUserFile
                ' throws for paths outside the users folder, and that message lands in lblMessage.
                Dim ObjStreamReader As New StreamReader(MapUserFile(Request.QueryString("file")))
                Response.Write("<script language=""javascript"">" & ControlChars.NewLine)
                Response.Write("  strServer = """ & HttpUtility.JavaScriptStringEncode(Replace(ObjStreamReader.ReadLine(), "\\", "\")) & """;" & ControlChars.NewLine)
                Response.Write("  strDatabase = """ & HttpUtility.JavaScriptStringEncode(ObjStreamReader.ReadLine()) & """;" & ControlChars.NewLine)
                Response.Write("  strCube = """ & HttpUtility.JavaScriptStringEncode(ObjStreamReader.ReadLine()) & """;" & ControlChars.NewLine)
                Response.Write("  strMdx = """ & HttpUtility.JavaScriptStringEncode(ObjStreamReader.ReadLine()) & """;" & ControlChars.NewLine)
                Response.Write("  strCols = """ & HttpUtility.JavaScriptStringEncode(ObjStreamReader.ReadLine()) & """;" & ControlChars.NewLine)
                Response.Write("  strRows = """ & HttpUtility.JavaScriptStringEncode(ObjStreamReader.ReadLine()) & """;" & ControlChars.NewLine)
                Response.Write("  strSlic = """ & HttpUtility.JavaScriptStringEncode(ObjStreamReader.ReadLine()) & """;" & ControlChars.NewLine)
                Response.Write("  strActiveDimension = '" & HttpUtility.JavaScriptStringEncode(ObjStreamReader.ReadLine()) & "';" & ControlChars.NewLine)
                ObjStreamReader.Close()
            Catch ex As Exception
                lblMessage.Text = ex.Message
            End Try
            ' Written outside the Try so the script block is closed even when reading fails part
            ' way.
            Response.Write("</script>")
        End If

    End Sub

    Private Sub Get_Files()
        Dim db As New clsDBConnect
        Dim dr As OdbcDataReader
        Try
            ' Single quotes in the user name are doubled for the SQL literal. Sorting by IsShared
            ' descending puts shared files first, then each group by creation date, which the
            ' header logic below relies on.
            strSQL = "SELECT * FROM ST_Files WHERE CreatedBy='" & CType(Session("User_Name"), String).Replace("'", "''") & "' OR IsShared = true Order By IsShared Desc,CreationDate"
            db.Connect()
            dr = db.ExecQueryReader(strSQL)
        Catch ex As Exception
            lblMessage.Text = ex.Message
            Exit Sub
        End Try
        ' 3 matches no IsShared value, so the first record always starts a group with a header
        ' row.
        Dim intMarker As Integer = 3
        Dim UserName As String = ""
        Dim FilePath As String = ""
        While dr.Read

            ' A change of IsShared marks the start of the next group: add a folder header row,
            ' pick the folder name under users, and restart numbering.
            If intMarker <> CType(dr.Item("IsShared"), Integer) Then
                drRow = dtData.NewRow
                drRow.Item(0) = ""
                drRow.Item(1) = "<center><img src=""images2/foldericon.gif""></center>"
                drRow.Item(2) = IIf(CType(dr.Item("IsShared"), Boolean) = True, "Shared Files", "Personal Files")
                drRow.Item(3) = "Folder"
                drRow.Item(4) = ""
                drRow.Item(5) = ""
                drRow.Item(6) = ""
                dtData.Rows.Add(drRow)
                intMarker = dr.Item("IsShared")
                UserName = IIf(CType(dr.Item("IsShared"), Boolean) = True, "Shared", CType(Session("User_Name"), String).Replace("'", "''"))
                intCounter = 0
            End If
            FilePath = "users\" & UserName & "\" & Replace(CType(dr.Item("FileName"), String), "'", "''")
            If FileExists(Server.MapPath(FilePath)) = True Then
                intCounter += 1
                Row_Color(intCounter)

                drRow = dtData.NewRow
                drRow.Item(0) = intCounter
                drRow.Item(1) = "<center><img src=""images2/page-icon.gif""></center>"
                ' The query values are URL-encoded, and the file name from the database is
                ' attribute- and HTML-encoded.
                drRow.Item(2) = "<a href=""frmOpenAnalysis.aspx?file=" & HttpUtility.UrlEncode(FilePath) & """ title=""Open " _
                                & HttpUtility.HtmlAttributeEncode(CType(dr.Item("FileName"), String)) & """>" & _
                                Server.HtmlEncode(CType(dr.Item("FileName"), String)) & "</a>"
                drRow.Item(3) = "Analysis"
                drRow.Item(4) = CType(dr.Item("CreationDate"), Date)
                drRow.Item(5) = CType(dr.Item("CreatedBy"), String)
                ' Only the creator gets a Delete link. It carries both the path and the FileId,
                ' which Delete_File checks against each other.
                If CType(dr.Item("CreatedBy"), String) = CType(Session("User_Name"), String) Then
                    drRow.Item(6) = "<a href=""frmOpenAnalysis.aspx?del=" & HttpUtility.UrlEncode(FilePath) & "&id=" & dr.Item("FileId") & """ title=""Delete " _
                                    & HttpUtility.HtmlAttributeEncode(CType(dr.Item("FileName"), String)) & """>Delete</a>"
                Else
                    drRow.Item(6) = String.Empty
                End If
                dtData.Rows.Add(drRow)
            End If
        End While
        dr.Close()
        db.DisConnect()
    End Sub

    ''' <summary>
    ''' Sets strColor by parity: row 3 gets #f1f1f1, row 4 gets #e7e7e7.
    ''' </summary>
    Private Sub Row_Color(ByVal intRow As Integer)
        If intRow Mod 2 = 0 Then
            strColor = "#e7e7e7"
        Else
            strColor = "#f1f1f1"
        End If
    End Sub

    Private Function FolderExists(ByVal FileFullPath As String) As Boolean
        '--------------------------------------------------------------------------------------------------------
        'RETURN FALSE IF A FOLDER DOES NOT EXISTS OTHERWISE RETUTN TRUE
        'INPUT PARAMETERS: FileFullPath 
        'RETURN TYPE: BOOLEAN
        '--------------------------------------------------------------------------------------------------------

        Return System.IO.Directory.Exists(FileFullPath)
    End Function

    Private Function FileExists(ByVal FileFullPath As String) As Boolean
        '--------------------------------------------------------------------------------------------------------
        'RETURN FALSE IF A FILE DOES NOT EXISTS OTHERWISE RETUTN TRUE
        'INPUT PARAMETERS: FileFullPath 
        'RETURN TYPE: BOOLEAN
        '--------------------------------------------------------------------------------------------------------

        Dim fleInfo As New System.IO.FileInfo(FileFullPath)
        ' FileInfo.Exists is False for a missing path and also when the path names a directory.
        Return (fleInfo.Exists)
        '--------------------------------------------------------------------------------------------------------
    End Function

    Private Sub btnStart_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnStart.Click
        '--------------------------------------------------------------------------------------------------------
        'DISPLAY THE FIRST PAGE
        '--------------------------------------------------------------------------------------------------------


        dtgData.CurrentPageIndex = 0

        ' txtPage is a hidden input that carries the page index across postbacks, since dtData and
        ' the grid are rebuilt on each request.
        txtPage.Value = 0
        dtgData.DataSource = dtData
        dtgData.DataBind()
        Set_RecLabel()
        btnStart.Enabled = False
        btnBack.Enabled = False
        '--------------------------------------------------------------------------------------------------------
    End Sub

    Private Sub btnEnd_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnEnd.Click
        '--------------------------------------------------------------------------------------------------------
        'DISPLAY THE LAST PAGE
        '--------------------------------------------------------------------------------------------------------

        dtgData.CurrentPageIndex = dtgData.PageCount - 1
        ' PageCount comes from the binding done in Page_Load. With 23 rows on pages of ten it is
        ' 3, so the last index is 2.
        txtPage.Value = dtgData.PageCount - 1
        dtgData.DataSource = dtData
        dtgData.DataBind()
        Set_RecLabel()
        btnEnd.Enabled = False
        btnNext.Enabled = False
        '--------------------------------------------------------------------------------------------------------
    End Sub

    ''' <summary>
    ''' Looks up a login name by id. It returns Nothing when the connect or query fails or no row
    ''' matches, since the function result is never assigned then.
    ''' </summary>
    Private Function Display_User(ByVal intUserId As Integer) As String
        Dim db As New clsDBConnect
        Dim dr As OdbcDataReader
        Dim strSQL As String
        Try
            strSQL = "SELECT LoginName FROM ST_Logins WHERE LoginId = " & intUserId
            db.Connect()
            dr = db.ExecQueryReader(strSQL)
        Catch ex As Exception
            lblMessage.Text = ex.Message
            Exit Function
        End Try

        If dr.Read Then
            Display_User = dr.Item("LoginName")
        End If

        dr.Close()
        db.DisConnect()
    End Function

    Private Sub Delete_File()
        Dim db As New clsDBConnect
        Try
            Dim strSQL As String
            '--ONLY THE CREATOR DELETES A FILE, AND ONLY THE FILE OF THAT RECORD
            Dim dtFile As DataTable = db.ExecQuery("SELECT * FROM ST_Files WHERE FileId = ? AND CreatedBy = ?", "ST_Files", New OdbcParameter() { _
                New OdbcParameter("FileId", CType(Request.QueryString("id"), Integer)), New OdbcParameter("CreatedBy", CType(Session("User_Name"), String))}).Tables(0)
            ' Exits without deleting when this user has no record with that FileId. It also exits
            ' when the del path differs from the path rebuilt from the record the way Get_Files
            ' builds it, so a FileId cannot be paired with another file's path.
            If dtFile.Rows.Count = 0 OrElse Request.QueryString("del") <> "users\" & IIf(CType(dtFile.Rows(0)("IsShared"), Boolean), "Shared", CType(Session("User_Name"), String).Replace("'", "''")) _
                & "\" & Replace(CType(dtFile.Rows(0)("FileName"), String), "'", "''") Then Exit Sub
            ' The database row goes first; a failure here is shown and the file stays on disk.
            strSQL = "DELETE FROM ST_Files WHERE FileId = " & CType(Request.QueryString("id"), Integer)
            db.Connect()
            db.ExecUpdate(strSQL)
            db.DisConnect()
        Catch ex As Exception
            lblMessage.Text = ex.Message
            Exit Sub
        End Try
        Try
            ' The file is removed only after its row; any error here, such as an already missing
            ' file, is ignored.
            Kill(MapUserFile(Request.QueryString("del")))
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' Resolves a relative path to a full one and accepts it only inside the users folder. The base
    ''' ends with a separator so a sibling such as users2 fails the prefix test, and the comparison
    ''' ignores case. For example, users\..\web.config resolves to the application root and throws
    ''' FileNotFoundException.
    ''' </summary>
    Private Function MapUserFile(ByVal strFile As String) As String
        Dim strBase As String = Path.GetFullPath(Server.MapPath("users")).TrimEnd(Path.DirectorySeparatorChar) & Path.DirectorySeparatorChar
        Dim strFull As String = Path.GetFullPath(Server.MapPath(strFile))
        If strFull.ToLower().StartsWith(strBase.ToLower()) Then
            Return strFull
        End If
        Throw New FileNotFoundException("File not found.", strFile)
    End Function

    ''' <summary>
    ''' Skips the first line and returns the next two with underscores turned to spaces, as "(a b, c
    ''' d)" for lines a_b and c_d. Any error while reading yields "()".
    ''' </summary>
    Private Function Return_Parents(ByVal strFile As String) As String
        Dim ObjStreamReader As StreamReader
        Dim Parents As String
        Dim strTemp As String
        Try
            ObjStreamReader = New StreamReader(strFile)
            strTemp = ObjStreamReader.ReadLine
            Parents = "(" & Replace(ObjStreamReader.ReadLine, "_", " ") & ", "
            Parents = Parents & Replace(ObjStreamReader.ReadLine, "_", " ") & ")"
            ObjStreamReader.Close()
        Catch
            Return "()"
        End Try
        Return Parents
    End Function

    Private Sub btnBack_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnBack.Click

        ' txtPage arrives as a string and is compared numerically. On page 0 there is nothing
        ' before, so the links are disabled instead.
        If CType(txtPage.Value, Double) <> 0 Then
            dtgData.CurrentPageIndex = CType(txtPage.Value, Double) - 1
            txtPage.Value = CType(txtPage.Value, Double) - 1
            dtgData.DataSource = dtData
            dtgData.DataBind()
            Set_RecLabel()
        Else
            btnBack.Enabled = False
            btnStart.Enabled = False
        End If
    End Sub

    Private Sub btnNext_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnNext.Click

        ' Moves forward unless already on the last index, PageCount - 1; otherwise the forward
        ' links are disabled.
        If CType(txtPage.Value, Double) <> dtgData.PageCount - 1 Then
            dtgData.CurrentPageIndex = CType(txtPage.Value, Double) + 1
            txtPage.Value = CType(txtPage.Value, Double) + 1
            dtgData.DataSource = dtData
            dtgData.DataBind()
            Set_RecLabel()
        Else
            btnEnd.Enabled = False
            btnNext.Enabled = False
        End If
    End Sub

    ''' <summary>
    ''' Builds "first - last of total" for the current page, assuming ten rows per page. Page index
    ''' 1 with intCounter 25 gives 11 - 20 of 25; with 15 it gives 11 - 15 of 15.
    ''' </summary>
    Private Sub Set_RecLabel()
        lblRange.Text = CType((dtgData.CurrentPageIndex * 10) + 1, String) & " - "
        If intCounter > (dtgData.CurrentPageIndex * 10) + 10 Then
            lblRange.Text &= CType((dtgData.CurrentPageIndex * 10) + 10, String) & " of " & intCounter
        Else
            lblRange.Text &= intCounter & " of " & intCounter
        End If
    End Sub

End Class
