Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports ADODB

''' <summary>
''' Lets a user pick a display format for each measure of the OLAP cube named in the query string,
''' then builds a local cube file from that cube and offers it for download. Page_Init reads the
''' cube over ADOMD and adds a row with a label and a format drop-down for each measure member to
''' pnlMeasures, followed by the Continue button. Continue runs Create_Cube, which calls Make_Query
''' to fill the shared statement fields from the same catalog and the chosen formats, then opens an
''' MSOLAP connection whose properties carry those statements and a LOCATION, which is what writes
''' the .cub file. The generated file name lives in the hidden txtFileName across postbacks: a later
''' postback with hdnDld set to "1" streams the file, and the cancel handlers delete it. Make_Query
''' reads DropDown1, so it depends on Page_Init having rebuilt those controls earlier in the same
''' request.
''' </summary>
Public Class frmCreateCube
    Inherits System.Web.UI.Page

#Region " Web Form Designer Generated Code "

    Protected WithEvents btnContinue As System.Web.UI.WebControls.ImageButton
    Protected WithEvents hdnDld As System.Web.UI.HtmlControls.HtmlInputHidden
    Protected WithEvents lblMessage As System.Web.UI.WebControls.Label
    Protected WithEvents btnCancel As System.Web.UI.WebControls.ImageButton
    Protected WithEvents btnCancel2 As System.Web.UI.WebControls.ImageButton
    Protected WithEvents pnlDownload As System.Web.UI.WebControls.Panel
    Protected WithEvents txtFileName As System.Web.UI.HtmlControls.HtmlInputHidden
    Protected WithEvents pnlMeasures As System.Web.UI.WebControls.Panel
    Protected WithEvents Label1 As System.Web.UI.WebControls.Label
    Protected Form1 As New System.Web.UI.HtmlControls.HtmlForm


    ''' <summary>
    ''' Indexed by measure member position h, so DropDown1(h) in Make_Query is the format chosen for
    ''' the h-th member that Page_Init listed.
    ''' </summary>
    Protected Literal1() As Literal
    Protected DropDown1() As DropDownList
    ''' <summary>
    ''' Built by Make_Query and read by Create_Cube; they only hold valid text after Make_Query has
    ''' run in the current request.
    ''' </summary>
    Protected strCreateCube As String
    Protected strInsertInto As String
    Protected strSelect As String

    'NOTE: The following placeholder declaration is required by the Web Form Designer.
    'Do not delete or move it.
    Private designerPlaceholderDeclaration As System.Object

    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
        'Do not modify the contents of this method with the code editor.
    End Sub

#End Region

    Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Init
        'CODEGEN: This method call is required by the Web Form Designer
        'Do not modify it using the code editor.

        Dim objCatalog As New ADOMD.Catalog
        Dim strConn As String
        Dim strCube As String
        Dim i As Integer, j As Integer, k As Integer, h As Integer
        Dim strDbName As String
        Dim strServerName As String

        strServerName = Request.QueryString("srv")

        ' Underscores in the query string stand for spaces, so "Sales_Db" becomes "Sales Db"; a
        ' name that really contains an underscore cannot be passed.
        strDbName = Replace(Request.QueryString("db"), "_", " ")
        strCube = Replace(Request.QueryString("cube"), "_", " ")
        strConn = "Provider=MSOLAP.2;Data Source=" & QuoteConnValue(strServerName) & ";Initial Catalog=" & QuoteConnValue(strDbName) & ";"

        ' Assigning a new instance to the WithEvents field attaches btnContinue_Click1 to it; the
        ' button only exists on the page once it is added to pnlMeasures below.
        btnContinue = New ImageButton

        ' If the catalog cannot be opened, only the error is shown: no measure rows and no
        ' Continue button are built.
        Try
            objCatalog.ActiveConnection = strConn
        Catch ex As Exception
            lblMessage.Text = ex.Message
            Exit Sub
        End Try

        pnlMeasures.Controls.Add(New LiteralControl("<Table width=100%>"))

        ' Only the dimension named "Measures" produces rows; every member of each of its levels
        ' gets one label and one drop-down.
        For i = 0 To objCatalog.CubeDefs(strCube).Dimensions.Count - 1
            If objCatalog.CubeDefs(strCube).Dimensions(i).Name = "Measures" Then
                For j = 0 To objCatalog.CubeDefs(strCube).Dimensions(i).Hierarchies.Count - 1
                    For k = 0 To objCatalog.CubeDefs(strCube).Dimensions(i).Hierarchies(j).Levels.Count - 1
                        ' The arrays are resized for each level, so they hold the members of the
                        ' last level visited; Make_Query indexes DropDown1 by the same h while
                        ' walking the same members, so both passes must list members in the same
                        ' order.
                        ReDim Literal1(objCatalog.CubeDefs(strCube).Dimensions(i).Hierarchies(j).Levels(k).Members.Count - 1)
                        ReDim DropDown1(objCatalog.CubeDefs(strCube).Dimensions(i).Hierarchies(j).Levels(k).Members.Count - 1)
                        For h = 0 To objCatalog.CubeDefs(strCube).Dimensions(i).Hierarchies(j).Levels(k).Members.Count - 1
                            pnlMeasures.Controls.Add(New LiteralControl("<tr><td valign=top>"))
                            Literal1(h) = New Literal
                            ' Fixed IDs such as "Literal0" and "DropDown0", rebuilt in Init on
                            ' every request, let the posted drop-down selections be restored to
                            ' the same controls before the Continue click is handled.
                            Literal1(h).ID = "Literal" & h
                            Literal1(h).Text = objCatalog.CubeDefs(strCube).Dimensions(i).Hierarchies(j).Levels(k).Members(h).Name & "</td><td>"
                            pnlMeasures.Controls.Add(Literal1(h))
                            DropDown1(h) = New DropDownList
                            DropDown1(h).ID = "DropDown" & h
                            DropDown1(h).Items.Add(New ListItem("Currency - $#,#.00", "$#,#.00"))
                            DropDown1(h).Items.Add(New ListItem("Number - #,#", "#,#"))
                            DropDown1(h).Items.Add(New ListItem("Percentage - #,#.00%", "#,#.00%"))
                            DropDown1(h).Items.Add(New ListItem("Real Number - #,#.00", "#,#.00"))
                            DropDown1(h).Items.Add(New ListItem("Standard - Not Specific", "Standard"))
                            ' Defaults to the last item, "Standard".
                            DropDown1(h).SelectedIndex = DropDown1(h).Items.Count - 1
                            pnlMeasures.Controls.Add(DropDown1(h))
                            pnlMeasures.Controls.Add(New LiteralControl("</td></tr>"))
                        Next
                    Next
                Next
            End If
        Next

        pnlMeasures.Controls.Add(New LiteralControl("<tr><td align=""right"">"))

        btnContinue.BackColor = System.Drawing.Color.Transparent
        btnContinue.ImageUrl = "images2/b_continue.gif"
        pnlMeasures.Controls.Add(btnContinue)

        pnlMeasures.Controls.Add(New LiteralControl("</td></tr></table><HR width=""100%"" SIZE=""1"">"))

        Me.Form1.Controls.Add(pnlMeasures)

        objCatalog = Nothing
        InitializeComponent()
    End Sub

    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        'Put user code to initialize the page here
        btnCancel.Attributes.Add("onclick", "javascript:window.close();")
        btnCancel2.Attributes.Add("onclick", "javascript:window.close();")
        ' Once the hidden field is "1", it is cleared and the whole response is replaced by the
        ' cube file; Response.End stops the rest of the page from running or rendering.
        If hdnDld.Value = "1" Then
            hdnDld.Value = ""
            Dim strCubeFile As String = LocalCubeFile(txtFileName.Value)
            Response.ContentType = "application/cub"
            ' The download name is the stored file name as is; LocalCubeFile above has already
            ' rejected it if it is not a bare file name.
            Response.AddHeader("content-disposition", "attachment; filename=" & txtFileName.Value)
            Response.WriteFile(strCubeFile)
            Response.Flush()
            Response.End()
        End If
    End Sub

    Private Sub btnCancel_Click(ByVal sender As System.Object, ByVal e As System.Web.UI.ImageClickEventArgs)
        ' An empty name means no file was produced, because Create_Cube clears it when creating
        ' the cube fails.
        If txtFileName.Value <> "" Then
            Kill(Server.MapPath(LocalCubeFile(txtFileName.Value)))
        End If
    End Sub

    ''' <summary>
    ''' GetFileName strips any directory part, so comparing the result with the input rejects any
    ''' value with a path separator: "a\b.cub" gives "b.cub", which differs, and an
    ''' ArgumentException is thrown. The result is relative to the application, so callers either
    ''' MapPath it (cancel) or hand it straight to WriteFile (download).
    ''' </summary>
    Private Function LocalCubeFile(ByVal strFile As String) As String
        Dim strName As String = System.IO.Path.GetFileName(strFile)
        If strName = "" OrElse strName <> strFile OrElse strName = "." OrElse strName = ".." _
            OrElse strName.IndexOfAny(New Char() {"*"c, "?"c}) >= 0 Then
            Throw New System.ArgumentException("Invalid file name.")
        End If
        Return "users\LocalCubes\" & strName
    End Function


    Private Sub btnContinue_Click1(ByVal sender As System.Object, ByVal e As System.Web.UI.ImageClickEventArgs) Handles btnContinue.Click
        ' Swaps the format choices for the download area before the cube is built.
        pnlMeasures.Visible = False
        pnlDownload.Visible = True
        Call Create_Cube()
    End Sub

    Private Sub Create_Cube()


        Dim cnn As New ADODB.Connection
        Dim strConn As String
        Dim strDSN As String
        Dim strServerName As String
        Dim strDbName As String
        Dim strLocation As String


        strServerName = Request.QueryString("srv")

        strDbName = Replace(Request.QueryString("db"), "_", " ")


        ' The name comes from the current time in the server's culture format, with slashes turned
        ' into dashes, colons removed and spaces turned into underscores; two cubes created in the
        ' same second get the same name.
        txtFileName.Value = Replace(Replace(Replace(System.DateTime.Now.ToString, "/", "-"), ":", ""), " ", "_") & ".cub"
        strLocation = "LOCATION=" & Server.MapPath("users\LocalCubes") & "\" & txtFileName.Value
        ' The source cube's own connection string is nested as the value of the single SOURCE_DSN
        ' property.
        strDSN = "SOURCE_DSN = " & QuoteConnValue( _
        "Provider=MSOLAP;Data Source=" & QuoteConnValue(strServerName) & ";Initial Catalog=" & QuoteConnValue(strDbName))

        ' Must run before strConn is built, because it fills strCreateCube and strInsertInto.
        Make_Query(Replace(Request.QueryString("cube"), "_", " "))

        ' The INSERTINTO value already ends with the SELECT statement that Make_Query appended on
        ' its own line.
        strConn = strLocation & ";" & vbCrLf & _
            strDSN & ";" & vbCrLf & "CREATECUBE=" & QuoteConnValue(strCreateCube) & ";" & vbCrLf & "INSERTINTO=" & QuoteConnValue(strInsertInto)

        cnn.ConnectionString = strConn
        cnn.Provider = "MSOLAP"

        ' Opening the connection is the step that creates the file at LOCATION; the connection is
        ' closed straight away. On failure the file name is cleared so the download and cancel
        ' paths have nothing to act on.
        Try
            cnn.Open()
            lblMessage.CssClass = "InfoText"
            lblMessage.Text = "Download it from here before the window is closed.<br>| <a href=""javascript:DownloadCube();""><b>Download</b></a> |"
            cnn.Close()
        Catch ex As Exception
            lblMessage.Text = ex.Message
            txtFileName.Value = ""
        End Try

        cnn = Nothing

    End Sub

    Private Sub Make_Query(ByVal strCube As String)
        Dim i As Integer, j As Integer, k As Integer, h As Integer
        Dim objCatalog As New ADOMD.Catalog
        Dim strConn As String
        Dim strDbName As String
        Dim strServerName As String
        ' strName doubles "]" for use inside bracketed identifiers, while the unescaped strCube is
        ' still used to look the cube up in the catalog.
        Dim strName As String = strCube.Replace("]", "]]")

        strServerName = Request.QueryString("srv")
        strDbName = Replace(Request.QueryString("db"), "_", " ")
        strConn = "Provider=MSOLAP.2;Data Source=" & QuoteConnValue(strServerName) & ";Initial Catalog=" & QuoteConnValue(strDbName) & ";"

        strCreateCube = "Create CUBE [" & strName & "]( "
        strInsertInto = "INSERT INTO [" & strName & "]( "
        strSelect = "SELECT "

        Try
            objCatalog.ActiveConnection = strConn
        Catch ex As Exception
            lblMessage.Text = ex.Message
        End Try

        ' First pass, over every dimension except Measures. For a dimension Time with levels (All)
        ' and Year it adds "DIMENSION [Time], LEVEL [ALL (All)] TYPE ALL, LEVEL [Year], " to the
        ' cube definition, "[Time].[Year], " to the insert list and "[cube].[Time:Year], " to the
        ' select; the (All) level is left out of both lists.
        For i = 0 To objCatalog.CubeDefs(strCube).Dimensions.Count - 1
            If objCatalog.CubeDefs(strCube).Dimensions(i).Name <> "Measures" Then
                strCreateCube = strCreateCube & "DIMENSION [" & objCatalog.CubeDefs(strCube).Dimensions(i).Name & "], "
                For j = 0 To objCatalog.CubeDefs(strCube).Dimensions(i).Hierarchies.Count - 1
                    For k = 0 To objCatalog.CubeDefs(strCube).Dimensions(i).Hierarchies(j).Levels.Count - 1
                        If objCatalog.CubeDefs(strCube).Dimensions(i).Hierarchies(j).Levels(k).Name = "(All)" Then
                            strCreateCube = strCreateCube & "LEVEL [ALL " & objCatalog.CubeDefs(strCube).Dimensions(i).Hierarchies(j).Levels(k).Name & "] TYPE ALL, "
                        Else
                            strCreateCube = strCreateCube & "LEVEL [" & objCatalog.CubeDefs(strCube).Dimensions(i).Hierarchies(j).Levels(k).Name & "], "
                            strInsertInto = strInsertInto & "[" & objCatalog.CubeDefs(strCube).Dimensions(i).Name & "].[" & objCatalog.CubeDefs(strCube).Dimensions(i).Hierarchies(j).Levels(k).Name & "], "
                            strSelect = strSelect & "[" & strName & "].[" & objCatalog.CubeDefs(strCube).Dimensions(i).Name & ":" & objCatalog.CubeDefs(strCube).Dimensions(i).Hierarchies(j).Levels(k).Name & "], "
                        End If
                    Next
                Next
            End If
        Next

        ' Second pass, over the measures. A DBNull first property makes the member a stored SUM
        ' measure that also joins the insert and select lists; otherwise that property's value
        ' becomes the expression of a calculated member created by a COMMAND clause, and it is
        ' left out of both lists. Either way the format comes from DropDown1(h).
        For i = 0 To objCatalog.CubeDefs(strCube).Dimensions.Count - 1
            If objCatalog.CubeDefs(strCube).Dimensions(i).Name = "Measures" Then
                For j = 0 To objCatalog.CubeDefs(strCube).Dimensions(i).Hierarchies.Count - 1
                    For k = 0 To objCatalog.CubeDefs(strCube).Dimensions(i).Hierarchies(j).Levels.Count - 1
                        For h = 0 To objCatalog.CubeDefs(strCube).Dimensions(i).Hierarchies(j).Levels(k).Members.Count - 1
                            If objCatalog.CubeDefs(strCube).Dimensions(i).Hierarchies(j).Levels(k).Members(h).Properties(0).Value Is DBNull.Value Then
                                strCreateCube = strCreateCube & "MEASURE [" & objCatalog.CubeDefs(strCube).Dimensions(i).Hierarchies(j).Levels(k).Members(h).Name & "] FUNCTION SUM FORMAT '" & DropDown1(h).SelectedValue & "', "
                                strInsertInto = strInsertInto & "[Measures].[" & objCatalog.CubeDefs(strCube).Dimensions(i).Hierarchies(j).Levels(k).Members(h).Name & "], "
                                strSelect = strSelect & "[" & strName & "].[Measures:" & objCatalog.CubeDefs(strCube).Dimensions(i).Hierarchies(j).Levels(k).Members(h).Name & "], "
                            Else
                                strCreateCube = strCreateCube & "COMMAND ( CREATE MEMBER [" & strName & "].[Measures].[" & objCatalog.CubeDefs(strCube).Dimensions(i).Hierarchies(j).Levels(k).Members(h).Name & "] AS '" & objCatalog.CubeDefs(strCube).Dimensions(i).Hierarchies(j).Levels(k).Members(h).Properties(0).Value & "' FORMAT '" & DropDown1(h).SelectedValue & "'), "
                            End If
                        Next
                    Next
                Next
            End If
        Next

        ' Every fragment ends with ", ", so dropping the last two characters removes the final
        ' separator before the closing bracket or FROM clause.
        strCreateCube = strCreateCube.Substring(0, strCreateCube.Length - 2) & ")"
        strInsertInto = strInsertInto.Substring(0, strInsertInto.Length - 2) & ")"
        strSelect = strSelect.Substring(0, strSelect.Length - 2) & " FROM [" & strName & "];"
        ' The INSERT INTO column list and the SELECT are joined on separate lines into the one
        ' INSERTINTO value that Create_Cube passes on.
        strInsertInto = strInsertInto & vbCrLf & strSelect

        objCatalog = Nothing
    End Sub

    ''' <summary>
    ''' Does the same as btnCancel_Click, for the second cancel button.
    ''' </summary>
    Private Sub btnCancel2_Click(ByVal sender As System.Object, ByVal e As System.Web.UI.ImageClickEventArgs)
        If txtFileName.Value <> "" Then
            Kill(Server.MapPath(LocalCubeFile(txtFileName.Value)))
        End If
    End Sub
End Class
