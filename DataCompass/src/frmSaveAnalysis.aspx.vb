Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.IO

Public Class frmSaveAnalysis
    Inherits System.Web.UI.Page
    ''' <summary>
    ''' Created fresh in btnSave_Click for the single insert, then connected, used and disconnected
    ''' there.
    ''' </summary>
    Protected conMAS As clsDBConnect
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

    Protected WithEvents vsMain As System.Web.UI.WebControls.ValidationSummary
    Protected WithEvents lblMessage As System.Web.UI.WebControls.Literal
    Protected WithEvents pnlData As System.Web.UI.WebControls.Panel
    Protected WithEvents chkShared As System.Web.UI.WebControls.CheckBox
    Protected WithEvents txtName As System.Web.UI.WebControls.TextBox
    Protected WithEvents txtDescription As System.Web.UI.WebControls.TextBox
    Protected WithEvents btnSave As System.Web.UI.WebControls.ImageButton
    Protected WithEvents btnCancel As System.Web.UI.WebControls.ImageButton
    Protected sVersion As String
    Protected strQuery As String

    ''' <summary>
    ''' Calls the shared library's license check and version notice on every request, before any
    ''' button handler runs.
    ''' </summary>
    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Dim Z As New clsCommonLib
        If Not Z.ValidateLicense(Server, Response, User.Identity.Name, Session) Then
        End If
        Z.ShowVersionNotification(Response)

        If Not IsPostBack Then
            ' Added only on first load because control attributes persist across postbacks in view
            ' state; returning the client ValidateForm result lets the browser cancel the postback
            ' when it returns false.
            btnSave.Attributes.Add("onclick", "return(ValidateForm());")
        End If
    End Sub


    Private Sub btnSave_Click(ByVal sender As System.Object, ByVal e As System.Web.UI.ImageClickEventArgs) Handles btnSave.Click

        Dim strFileName As String
        Dim mySWrite As StreamWriter
        Dim strFolder As String


        ' The MDX query left in session under mdxx is what gets saved; without it the click does
        ' nothing and shows no message.
        If Session("mdxx") <> Nothing Then
            strQuery = CType(Session("mdxx"), String)
        Else
            Exit Sub
        End If

        ' Shared analyses go to users\Shared; private ones go to a folder under users named after
        ' the session user name, with single quotes doubled.
        If chkShared.Checked = True Then
            strFolder = "Shared"
        Else
            strFolder = CType(Session("User_Name"), String).Replace("'", "''")
        End If

        strFolder = Server.MapPath("users\" & strFolder)

        If Not Directory.Exists(strFolder) Then
            Directory.CreateDirectory(strFolder)
        End If

        ' The name is used as typed apart from doubled quotes, so it can contain path separators;
        ' IsInFolder below rejects any name that resolves outside strFolder.
        strFileName = strFolder & "\" & Replace(txtName.Text, "'", "''") & ".max"

        If Not IsInFolder(strFileName, strFolder) Then
            lblMessage.Text = "File name '" & Server.HtmlEncode(txtName.Text) & "' is not valid"
            Exit Sub
        End If

        ' An existing file is never overwritten. The eight lines written are, in order: server
        ' with backslashes doubled, database, cube, MDX query, then the session's column, row,
        ' slicer and level strings.
        If Not FileExists(strFileName) Then
            mySWrite = New StreamWriter(strFileName)
            mySWrite.WriteLine(Request.QueryString("srv").Replace("\", "\\"))
            mySWrite.WriteLine(Request.QueryString("db"))
            mySWrite.WriteLine(Request.QueryString("cube"))
            mySWrite.WriteLine(strQuery)
            mySWrite.WriteLine(Session("strCols"))
            mySWrite.WriteLine(Session("strRows"))
            mySWrite.WriteLine(Session("strSlic"))
            mySWrite.WriteLine(Session("strLevs"))
            mySWrite.Close()

            ' The Boolean Checked is concatenated as its text, True or False. The file is written
            ' before this insert, so if the insert throws, the file stays on disk and saving the
            ' same name again reports that it already exists.
            strQuery = "INSERT INTO ST_Files(FileName, FileDescription, CreatedBy, IsShared) " & _
                        "VALUES ('" & Replace(txtName.Text, "'", "''") & ".max','" & _
                            Replace(txtDescription.Text, "'", "''") & "', '" & _
                            CType(Session("User_Name"), String).Replace("'", "''") & "', " & _
                            chkShared.Checked & ")"
            conMAS = New clsDBConnect
            Try
                conMAS.Connect()
                conMAS.ExecUpdate(strQuery)
                conMAS.DisConnect()

                lblMessage.Text = "Analysis saved successfully"
                ' On success the input panel and Save button are hidden, so the form is not shown
                ' again.
                pnlData.Visible = False
                btnSave.Visible = False

            Catch ex As Exception
                lblMessage.Text = ex.Message
            End Try
        Else
            lblMessage.Text = "File '" & Replace(txtName.Text, "'", "''") & "' already exist"
        End If
    End Sub

    ''' <summary>
    ''' Compares the directory of the resolved file path with the resolved folder, ignoring case.
    ''' For folder users\bob and name ..\x, the path users\bob\..\x.max resolves into users, which
    ''' differs from users\bob, so it returns False.
    ''' </summary>
    Private Function IsInFolder(ByVal FileFullPath As String, ByVal Folder As String) As Boolean
        Dim strDir As String = Path.GetDirectoryName(Path.GetFullPath(FileFullPath))
        Dim strBase As String = Path.GetFullPath(Folder).TrimEnd("\"c, Path.DirectorySeparatorChar)

        Return String.Compare(strDir, strBase, True) = 0
    End Function

    Private Function FileExists(ByVal FileFullPath As String) As Boolean
        Dim fi As New FileInfo(FileFullPath)

        Return fi.Exists
    End Function

    Private Sub btnCancel_Click(ByVal sender As System.Object, ByVal e As System.Web.UI.ImageClickEventArgs) Handles btnCancel.Click
        Session("back") = "1"
        Response.Redirect("frmDisplay.aspx")
    End Sub

    Private Sub Page_PreRender(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.PreRender
        ' Set just before rendering, after any click handler has run, from the shared local
        ' version value.
        sVersion = clsCommonLib.sgLocalVersion
    End Sub
End Class
