Imports System.Drawing
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports ADOMD

''' <summary>
''' Page that lists the measures of one OLAP cube, named by the srv, db and cube query-string
''' values, with a format choice for each measure. On save it builds a local cube file from that
''' cube and sends it to the browser as a download. The measure rows and both buttons are created in
''' Page_Init on every request, so their posted values and click events are restored before the
''' Click handlers run.
''' </summary>
Public Class frmCreateCube2
    Inherits System.Web.UI.Page

#Region " Web Form Designer Generated Code "

    'This call is required by the Web Form Designer.
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

    End Sub

    ''' <summary>
    ''' Page_Init replaces this with a new ImageButton. Because the field is WithEvents, the Handles
    ''' btnContinue.Click clause on btnContinue_Click1 moves to the new instance.
    ''' </summary>
    Protected WithEvents btnContinue As System.Web.UI.WebControls.ImageButton
    ''' <summary>
    ''' Hidden input that is read only in Page_Load.
    ''' </summary>
    Protected WithEvents hdnDld As System.Web.UI.HtmlControls.HtmlInputHidden
    Protected WithEvents btnCancel As System.Web.UI.WebControls.ImageButton

    'NOTE: The following placeholder declaration is required by the Web Form Designer.
    'Do not delete or move it.
    Private designerPlaceholderDeclaration As System.Object

    ''' <summary>
    ''' First builds the closing page HTML into strHTML, then reads the cube's Measures dimension
    ''' and adds one label and one format drop-down per measure to pnlMeasures. strHTML goes into
    ''' the panel last, after the buttons, so it closes the page layout.
    ''' </summary>
    Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Init
        strHTML &= "</TR>"
        strHTML &= "</TABLE></table></td></tr></table><table cellSpacing=""0"" cellPadding=""0"" width=""100%""  border=""0"">"
        strHTML &= " <tr><td><IMG height=""5"" alt="""" src=""images2/pix.gif"" width=""1""></td></tr></table>"
        strHTML &= " <table cellSpacing=""0"" cellPadding=""0"" width=""100%"" border=""0"">"
        ' The version text comes from the shared clsCommonLib.sgLocalVersion.
        strHTML &= "<tr><td><IMG height=""5"" alt="""" src=""images2/pix.gif"" width=""1""></td></tr></table><table cellSpacing=""0"" cellPadding=""0"" width=""100%"" border=""0""><tr><td class=""subbox"" background=""images2/modulebgshade.gif""><table cellSpacing=""0"" cellPadding=""0"" width=""100%"" border=""0""><tr><td>Version " & clsCommonLib.sgLocalVersion & "</td>"
        strHTML &= " <td align=""right"">Copyright © 2007 Rentafen Technologies Inc.</td></tr></table></td></tr></table></td></tr></table></td><td vAlign=""top"" align=""left"" width=""1"" bgColor=""#092f56""><IMG height=""1"" alt="""" src=""images2/pix.gif"" width=""1""></td></tr></table><table cellSpacing=""0"" cellPadding=""0"" width=""100%"" border=""0"">"
        strHTML &= " <tr><td bgColor=""#092f56""><IMG height=""1"" alt="""" src=""images2/pix.gif"" width=""1""></td></tr></table></td></tr></table><table cellSpacing=""0"" cellPadding=""0"" width=""100%"" border=""0""><tr><td vAlign=""top"" background=""images2/appscrshade.gif""><IMG height=""10"" alt="""" src=""images2/pix.gif"" width=""1""></td></tr><tr>"
        strHTML &= " <td vAlign=""top"" height=""0""></td></tr></table></TD></TR></TBODY></TABLE></td></tr></table></body><HTML>"

        Dim catalogOlap As New ADOMD.Catalog
        Dim i, j, k, l As Integer
        Dim strConn, strSrv, strCube, strDB As String
        strSrv = Request.QueryString("srv")
        ' Underscores in the query-string names become spaces before the catalog lookup, so
        ' db=Sales_DB looks up "Sales DB". Make_Query and Create_Cube apply the same conversion.
        strDB = Replace(Request.QueryString("db"), "_", " ")
        strCube = Replace(Request.QueryString("cube"), "_", " ")
        ' Each value passes through QuoteConnValue before it is joined into the MSOLAP.2
        ' connection string.
        strConn = "Provider=MSOLAP.2;Data Source=" & QuoteConnValue(strSrv) & ";Initial Catalog=" & QuoteConnValue(strDB) & ";"
        ' The buttons are created here, before they are placed in the panel, so the WithEvents
        ' handlers attach to the controls that are actually rendered.
        btnContinue = New ImageButton
        btnCancel = New ImageButton

        ' If the connection fails, the error text goes to lblMessage and Page_Init returns. In
        ' that case neither the panel nor the buttons are added to the form.
        Try
            catalogOlap.ActiveConnection() = strConn
        Catch ex As Exception
            lblMessage.Text = ex.Message
            Exit Sub
        End Try

        pnlMeasures.Controls.Add(New LiteralControl("<Table width=100%>"))
        ' Scans every dimension but builds rows only for the one named "Measures".
        For i = 0 To catalogOlap.CubeDefs(strCube).Dimensions.Count - 1
            If catalogOlap.CubeDefs(strCube).Dimensions(i).Name = "Measures" Then
                For j = 0 To catalogOlap.CubeDefs(strCube).Dimensions(i).Hierarchies.Count - 1
                    For k = 0 To catalogOlap.CubeDefs(strCube).Dimensions(i).Hierarchies(j).Levels.Count - 1
                        ' Both arrays are sized to the member count of the current level and
                        ' indexed by l. Make_Query later reads DropDown1(l) with the same l, so
                        ' the member order must be the same in both catalog reads.
                        ReDim Literal1(0 To catalogOlap.CubeDefs(strCube).Dimensions(i).Hierarchies(j).Levels(k).Members.Count - 1)
                        ReDim DropDown1(0 To catalogOlap.CubeDefs(strCube).Dimensions(i).Hierarchies(j).Levels(k).Members.Count - 1)
                        For l = 0 To catalogOlap.CubeDefs(strCube).Dimensions(i).Hierarchies(j).Levels(k).Members.Count - 1
                            pnlMeasures.Controls.Add(New LiteralControl("<tr><td valign=top align=right><strong>"))
                            Literal1(l) = New Literal
                            ' The IDs are fixed by position ("Literal0", "DropDown0", ...). The
                            ' same IDs are rebuilt on each postback, which lets ASP.NET restore
                            ' each list's posted selection.
                            Literal1(l).ID = "Literal" & l
                            ' The text ends the <strong> and the label cell opened by the
                            ' LiteralControl just before it, then opens the cell that holds the
                            ' drop-down.
                            Literal1(l).Text = catalogOlap.CubeDefs(strCube).Dimensions(i).Hierarchies(j).Levels(k).Members.Item(l).Name & "</strong></td><td>"
                            pnlMeasures.Controls.Add(Literal1(l))

                            DropDown1(l) = New DropDownList
                            DropDown1(l).CssClass = "formfield"
                            DropDown1(l).ID = "DropDown" & l
                            ' Each item's value is the format string that Make_Query writes into
                            ' FORMAT '...'. For example, picking "Number - #,#" gives FORMAT
                            ' '#,#'.
                            DropDown1(l).Items.Add(New ListItem("Currency - $#,#.00", "$#,#.00"))
                            DropDown1(l).Items.Add(New ListItem("Number - #,#", "#,#"))
                            DropDown1(l).Items.Add(New ListItem("Percentage - #,#.00%", "#,#.00%"))
                            DropDown1(l).Items.Add(New ListItem("Real Number - #,#.00", "#,#.00"))
                            DropDown1(l).Items.Add(New ListItem("Standard - Not Specific", "Standard"))
                            ' Defaults to the last item, "Standard".
                            DropDown1(l).SelectedIndex = DropDown1(l).Items.Count - 1
                            pnlMeasures.Controls.Add(DropDown1(l))
                            pnlMeasures.Controls.Add(New LiteralControl("</td></tr>"))
                        Next l
                    Next k
                Next j

            End If
        Next i
        ' Adds a right-aligned row for the save and close buttons. The closing tags then end the
        ' table opened before the measure loop.
        pnlMeasures.Controls.Add(New LiteralControl("<tr><td colspan=2 align=""right"">"))
        btnContinue.BackColor = Color.Transparent
        btnContinue.ImageUrl = "images2/b_save.gif"
        pnlMeasures.Controls.Add(btnContinue)
        btnCancel.BackColor = Color.Transparent
        btnCancel.ImageUrl = "images2/b_close.gif"
        pnlMeasures.Controls.Add(New LiteralControl("&nbsp;"))
        pnlMeasures.Controls.Add(btnCancel)
        pnlMeasures.Controls.Add(New LiteralControl("</td></tr></table>"))
        pnlMeasures.Controls.Add(New LiteralControl(strHTML))
        Me.Form1.Controls.Add(pnlMeasures)

        catalogOlap = Nothing

        'CODEGEN: This method call is required by the Web Form Designer
        'Do not modify it using the code editor.
        InitializeComponent()
    End Sub

#End Region

    Protected WithEvents pnlMeasures As System.Web.UI.WebControls.Panel
    Protected WithEvents lblMessage As System.Web.UI.WebControls.Label
    Protected WithEvents Label1 As System.Web.UI.WebControls.Label
    Protected Form1 As New System.Web.UI.HtmlControls.HtmlForm
    Private strHTML As String

    Protected Literal1() As System.Web.UI.WebControls.Literal
    Protected DropDown1() As System.Web.UI.WebControls.DropDownList
    Protected strCreateCube As String
    Protected strInsertInto As String
    Protected strSelect As String


    ''' <summary>
    ''' Runs after Page_Init, so the dynamic controls already exist. It checks the license using the
    ''' user name and Session, then writes the version notification to the response.
    ''' </summary>
    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load

        Dim clsLib As clsCommonLib
        clsLib = New clsCommonLib

        If clsLib.ValidateLicense(Server, Response, User.Identity.Name, Session) = False Then
        End If

        clsLib.ShowVersionNotification(Response)

        If hdnDld.Value = "1" Then
        End If

    End Sub

    Private Sub btnCancel_Click(ByVal sender As System.Object, ByVal e As System.Web.UI.ImageClickEventArgs)

    End Sub

    ''' <summary>
    ''' This handler fires after Init and Load, so DropDown1 holds the user's posted format choices
    ''' when Create_Cube calls Make_Query.
    ''' </summary>
    Private Sub btnContinue_Click1(ByVal sender As System.Object, ByVal e As System.Web.UI.ImageClickEventArgs) Handles btnContinue.Click

        Create_Cube()

    End Sub

    ''' <summary>
    ''' Builds a provider connection string with LOCATION, SOURCE_DSN, CREATECUBE and INSERTINTO
    ''' parts. Opening the connection makes the MSOLAP provider write the local cube file at
    ''' LOCATION, and the file is then streamed back as an attachment.
    ''' </summary>
    Private Sub Create_Cube()
        Dim cnn As New ADODB.Connection
        Dim strConn, strSrv, strDB, strFile, strSource As String
        ' Every backslash in the server name is doubled, so HOST\INST becomes HOST\\INST inside
        ' SOURCE_DSN.
        strSrv = Request.QueryString("srv").Replace("\", "\\")
        strDB = Replace(Request.QueryString("db"), "_", " ")
        ' The file name comes from the current date-time text. Slashes become underscores, colons
        ' are dropped and spaces become underscores, and ".cub" is appended. The name therefore
        ' follows the server's date format.
        strFile = Replace(Replace(Replace(Date.Now.ToString, "/", "_"), ":", ""), " ", "_") & ".cub"

        ' LOCATION is the physical path of the file under the page's users\LocalCubes folder,
        ' found with Server.MapPath.
        strSource = "LOCATION=" & Server.MapPath("users\LocalCubes") & "\" & strFile
        strConn = "SOURCE_DSN = " & QuoteConnValue("Provider=MSOLAP;Data Source=" & QuoteConnValue(strSrv) & ";Initial Catalog=" & QuoteConnValue(strDB))

        'Create the Query Statments to Create the Cub.
        Make_Query(Replace(Request.QueryString("cube"), "_", " "))

        ' Uses strCreateCube and strInsertInto, which the Make_Query call just above fills.
        ' Make_Query must run before this line. Each property goes on its own line, separated by
        ' vbCrLf.
        strSource = strSource & ";" & vbCrLf & strConn & ";" & vbCrLf & "CREATECUBE=" & QuoteConnValue(strCreateCube) & ";" & vbCrLf & "INSERTINTO=" & QuoteConnValue(strInsertInto)

        cnn.ConnectionString = strSource
        cnn.Provider = "MSOLAP"

        Try
            ' A successful Open leaves the cube file on disk. It is then sent with a
            ' content-disposition header so the browser saves it under strFile.
            cnn.Open()
            Response.ContentType = "application/cub"
            Response.AddHeader("content-disposition", "attachment; filename=" & strFile)
            Response.WriteFile("users\LocalCubes\" & strFile)
            Response.Flush()
            Response.End()
        Catch ex As Exception When Not TypeOf ex Is Threading.ThreadAbortException
            lblMessage.Text = ex.Message
            strFile = ""
        End Try

        cnn = Nothing
    End Sub

    ''' <summary>
    ''' Fills strCreateCube, strInsertInto and strSelect for the named cube. Non-measure dimensions
    ''' are walked first and the Measures dimension second, so every DIMENSION/LEVEL clause comes
    ''' before any MEASURE clause.
    ''' </summary>
    Private Sub Make_Query(ByVal strCube As String)
        Dim i, j, k, l As Integer
        Dim catalogOlap As New ADOMD.Catalog
        Dim strConn, strSrv, strDB As String
        ' Doubles ] for use inside bracketed identifiers, so "A]B" becomes "[A]]B]". The unescaped
        ' strCube is still used for catalog lookups.
        Dim strName As String = strCube.Replace("]", "]]")
        strSrv = Request.QueryString("srv")
        strDB = Replace(Request.QueryString("db"), "_", " ")
        strConn = "Provider=MSOLAP.2;Data Source=" & QuoteConnValue(strSrv) & ";Initial Catalog=" & QuoteConnValue(strDB) & ";"

        strCreateCube = "Create CUBE [" & strName & "]( "
        strInsertInto = "INSERT INTO [" & strName & "]( "
        strSelect = "SELECT "

        ' A connection error is written to lblMessage, but the method carries on to the catalog
        ' walk.
        Try
            catalogOlap.ActiveConnection() = strConn
        Catch ex As Exception
            lblMessage.Text = ex.Message
        End Try

        For i = 0 To catalogOlap.CubeDefs(strCube).Dimensions.Count - 1
            If catalogOlap.CubeDefs(strCube).Dimensions(i).Name <> "Measures" Then
                'dimension section
                strCreateCube &= "DIMENSION [" & catalogOlap.CubeDefs(strCube).Dimensions(i).Name & "], "

                For j = 0 To catalogOlap.CubeDefs(strCube).Dimensions(i).Hierarchies.Count - 1
                    For k = 0 To catalogOlap.CubeDefs(strCube).Dimensions(i).Hierarchies(j).Levels.Count - 1
                        ' Example: dimension Time with levels (All), Year and Month gives
                        ' "DIMENSION [Time], LEVEL [ALL (All)] TYPE ALL, LEVEL [Year], LEVEL
                        ' [Month]". The INSERT list gets only [Time].[Year] and [Time].[Month],
                        ' and the SELECT list gets [Cube].[Time:Year] and [Cube].[Time:Month]. The
                        ' (All) level adds no column.
                        If catalogOlap.CubeDefs(strCube).Dimensions(i).Hierarchies(j).Levels(k).Name = "(All)" Then
                            strCreateCube &= "LEVEL [ALL " & catalogOlap.CubeDefs(strCube).Dimensions(i).Hierarchies(j).Levels(k).Name & "] TYPE ALL, "
                        Else
                            strCreateCube &= "LEVEL [" & catalogOlap.CubeDefs(strCube).Dimensions(i).Hierarchies(j).Levels(k).Name & "], "
                            strInsertInto &= "[" & catalogOlap.CubeDefs(strCube).Dimensions(i).Name & "]." & "[" & catalogOlap.CubeDefs(strCube).Dimensions(i).Hierarchies(j).Levels(k).Name & "], "
                            strSelect = strSelect & "[" & strName & "].[" & catalogOlap.CubeDefs(strCube).Dimensions(i).Name & ":" & catalogOlap.CubeDefs(strCube).Dimensions(i).Hierarchies(j).Levels(k).Name & "], "
                        End If
                    Next k
                Next j
            End If
        Next i


        For i = 0 To catalogOlap.CubeDefs(strCube).Dimensions.Count - 1
            If catalogOlap.CubeDefs(strCube).Dimensions(i).Name = "Measures" Then
                'measures Section
                For j = 0 To catalogOlap.CubeDefs(strCube).Dimensions(i).Hierarchies.Count - 1
                    For k = 0 To catalogOlap.CubeDefs(strCube).Dimensions(i).Hierarchies(j).Levels.Count - 1
                        For l = 0 To catalogOlap.CubeDefs(strCube).Dimensions(i).Hierarchies(j).Levels(k).Members.Count - 1
                            'Check if Calculated measure
                            If catalogOlap.CubeDefs(strCube).Dimensions(i).Hierarchies(j).Levels(k).Members.Item(l).Properties(0).Value Is DBNull.Value Then
                                'Not a calculated measure
                                strCreateCube = strCreateCube & "MEASURE [" & catalogOlap.CubeDefs(strCube).Dimensions(i).Hierarchies(j).Levels(k).Members.Item(l).Name & "] FUNCTION SUM FORMAT '" & DropDown1(l).SelectedValue & "', "
                                strInsertInto = strInsertInto & "[Measures]." & "[" & catalogOlap.CubeDefs(strCube).Dimensions(i).Hierarchies(j).Levels(k).Members.Item(l).Name & "], "
                                strSelect = strSelect & "[" & strName & "].[Measures:" & catalogOlap.CubeDefs(strCube).Dimensions(i).Hierarchies(j).Levels(k).Members.Item(l).Name & "], "
                            Else
                                'Calculated Member need to create member
                                strCreateCube = strCreateCube & "COMMAND ( CREATE MEMBER [" & strName & "].[Measures].[" & catalogOlap.CubeDefs(strCube).Dimensions(i).Hierarchies(j).Levels(k).Members.Item(l).Name & "] AS '" & catalogOlap.CubeDefs(strCube).Dimensions(i).Hierarchies(j).Levels(k).Members.Item(l).Properties(0).Value & "' FORMAT '" & DropDown1(l).SelectedValue & "'), "
                            End If
                        Next l
                    Next k
                Next j
            End If
        Next i

        ' Each list ends in ", ", so two characters are cut before the closing ")". For example,
        ' "INSERT INTO [Sales]( [Time].[Year], " becomes "INSERT INTO [Sales]( [Time].[Year])".
        strCreateCube = strCreateCube.Substring(0, strCreateCube.Length - 2) & ")"
        strInsertInto = strInsertInto.Substring(0, strInsertInto.Length - 2) & ")"
        strSelect = strSelect.Substring(0, strSelect.Length - 2) & " FROM [" & strName & "];"
        ' The INSERTINTO property carries both the column list and its SELECT source, joined by a
        ' line break.
        strInsertInto = strInsertInto & vbCrLf & strSelect

        catalogOlap = Nothing

    End Sub

    Private Sub btnCancel2_Click(ByVal sender As System.Object, ByVal e As System.Web.UI.ImageClickEventArgs)

    End Sub

    ''' <summary>
    ''' Sets Session("back") to "1" before redirecting to frmDisplay.aspx.
    ''' </summary>
    Private Sub btnCancel_Click1(ByVal sender As System.Object, ByVal e As System.Web.UI.ImageClickEventArgs) Handles btnCancel.Click
        Session("back") = "1"
        Response.Redirect("frmDisplay.aspx")
    End Sub
End Class
