Option Strict Off
Imports System.IO

Partial Public Class frmExport
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' Protected rather than private so the page markup can read it; Page_PreRender fills it on
    ''' every request, after the click handlers have run.
    ''' </summary>
    Protected sVersion As String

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
    ''' Decides which controls to show from the posted txtQuery field: "Pics" shows the saved chart
    ''' image with only the Save button, any other nonempty value builds the pivot table HTML into
    ''' lblGrid with the export choices, and an empty value hides every export control.
    ''' </summary>
    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load

        'Validate current license!
        Dim tempCommonLib As New clsCommonLib
        If (Not tempCommonLib.ValidateLicense(Server, Response, User.Identity.Name, Session)) Then
        End If

        tempCommonLib.ShowVersionNotification(Response)

        ' The query text arrives as a raw form field rather than a server control, so it is read
        ' through Request.Form on every request, postbacks included.
        If Request.Form("txtQuery") <> "" Then
            If Request.Form("txtQuery") = "Pics" Then 'Display the charts
                ' The folder is created so that btnSave_Click, which opens chart0.jpg inside it,
                ' has a path to open; the image itself is not written here.
                If Not Directory.Exists(Server.MapPath("users\Shared\ChartPreviewExport")) Then
                    Directory.CreateDirectory(Server.MapPath("users\Shared\ChartPreviewExport"))
                End If
                lblGrid.Text = lblGrid.Text & "<img src=""users/Shared/ChartPreviewExport/chart0.jpg"">"
                btnOk.Visible = False
                rdbPower.Visible = False
                rdbExcel.Visible = False
                ltlLabel.Visible = False
                btnSave.Visible = True
            Else 'Display the pivot table
                ' The session keeps the database name with underscores, so they are turned back
                ' into spaces before the query and total are handed to Display_Data. The HTML it
                ' returns stays in lblGrid and is what btnOk_Click later writes to the export
                ' file.
                lblGrid.Text = New frmMain().Display_Data(Session("Current_Server"), Replace(Session("Current_Database"), "_", " "), Request.Form("txtQuery"), Request.Form("txtTotal"))
                btnOk.Visible = True
                rdbPower.Visible = True
                rdbExcel.Visible = True
                ltlLabel.Visible = True
                btnSave.Visible = False
            End If
        Else
            btnOk.Visible = False
            rdbPower.Visible = False
            rdbExcel.Visible = False
            ltlLabel.Visible = False
            btnSave.Visible = False
        End If


        'remove here powerpoint report file in path /users/XLs first time
        If Not Page.IsPostBack Then
            If Not Directory.Exists(Server.MapPath("users\xls")) Then
                Directory.CreateDirectory(Server.MapPath("users\xls"))
            End If
            Dim sItemName As String
            Dim sItems() As String = Directory.GetFiles(Server.MapPath("users\xls"))
            For Each sItemName In sItems
                Kill(sItemName)
            Next
        End If

    End Sub

    ''' <summary>
    ''' Writes the pivot table HTML held in lblGrid to a file in users\xls and streams it back as a
    ''' download. The radio buttons choose only the extension, .xls or .ppt, so the same HTML text
    ''' goes out either way.
    ''' </summary>
    Private Sub btnOk_Click(ByVal sender As System.Object, ByVal e As System.Web.UI.ImageClickEventArgs) Handles btnOk.Click
        Dim myWriter As StreamWriter
        Dim sPath As String = Server.MapPath("users\xls")
        ' The file name is the current date and time as text: slashes become dashes and colons are
        ' dropped, then spaces become underscores below, which keeps the name usable as a file
        ' name and a header value. Its exact form depends on the server's culture settings.
        Dim sFile As String = Replace(Replace(Date.Now.ToString, "/", "-"), ":", "")
        If rdbExcel.Checked Then
            sFile += ".xls"
        Else
            sFile += ".ppt"
        End If

        sFile = sFile.Replace(" ", "_")

        myWriter = New StreamWriter(sPath & "\" & sFile)
        myWriter.WriteLine(lblGrid.Text)
        myWriter.Close()

        ' Response.End stops the rest of the page from running, so the browser receives only the
        ' file bytes and not the rendered form.
        Response.ContentType = "application/zip"
        Response.AddHeader("content-disposition", "attachment; filename=" & sFile)
        Response.WriteFile("users\xls\" & sFile)
        Response.Flush()
        Response.End()

        btnOk.Visible = False
        rdbPower.Visible = False
        rdbExcel.Visible = False
        ltlLabel.Visible = False

    End Sub

    'Set the color of cell
    Private Function Set_Color(ByVal intRow As Integer, ByVal strColumn As String, ByVal strValue As String) As String
        Dim strResult As String
        Dim Conditions0() As String
        Dim Conditions1() As String
        Dim Conditions2() As String
        Dim isPicked As Boolean = False
        ' The second and third rules sit inside this block, so they are consulted only when the
        ' first rule is set; an empty First_Exception means white for every cell.
        If Session("First_Exception") <> "" Then
            Conditions0 = Session("First_Exception").Split("&")
            If Conditions0(0) = "Measure" Then
                If Conditions0(1).IndexOf("AND") <> -1 Then
                    If Bet_Eval(strValue, Conditions0(1)) Then
                        strResult = Conditions0(2)
                        isPicked = True
                    Else
                        strResult = Default_Color(intRow)
                    End If
                Else
                    ' The text before the first underscore is the operator and the rest is the
                    ' operand: ">=_50" yields ">=" and "50".
                    If My_Eval(strValue, Conditions0(1).Substring(0, Conditions0(1).IndexOf("_")), Conditions0(1).Substring(Conditions0(1).IndexOf("_") + 1, Conditions0(1).Length - Conditions0(1).IndexOf("_") - 1)) Then
                        strResult = Conditions0(2)
                        isPicked = True
                    Else
                        strResult = Default_Color(intRow)
                    End If
                End If
            ElseIf Conditions0(0) = strColumn Then
                If Conditions0(1).IndexOf("AND") <> -1 Then
                    If Bet_Eval(strValue, Conditions0(1)) Then
                        strResult = Conditions0(2)
                        isPicked = True
                    Else
                        strResult = Default_Color(intRow)
                    End If
                Else
                    If My_Eval(strValue, Conditions0(1).Substring(0, Conditions0(1).IndexOf("_")), Conditions0(1).Substring(Conditions0(1).IndexOf("_") + 1, Conditions0(1).Length - Conditions0(1).IndexOf("_") - 1)) Then
                        strResult = Conditions0(2)
                        isPicked = True
                    Else
                        strResult = Default_Color(intRow)
                    End If
                End If
            Else
                strResult = Default_Color(intRow)
            End If
            ' isPicked stops later rules from overriding a color already chosen by an earlier one,
            ' which gives the first exception priority.
            If Session("Second_Exception") <> "" And isPicked = False Then

                Conditions1 = Session("Second_Exception").split("&")
                If Conditions1(0) = "Measure" Then
                    If Conditions1(1).IndexOf("AND") <> -1 Then
                        If Bet_Eval(strValue, Conditions1(1)) Then
                            strResult = Conditions1(2)
                            isPicked = True
                        Else
                            strResult = Default_Color(intRow)
                        End If
                    Else
                        If My_Eval(strValue, Conditions1(1).Substring(0, Conditions1(1).IndexOf("_")), Conditions1(1).Substring(Conditions1(1).IndexOf("_") + 1, Conditions1(1).Length - Conditions1(1).IndexOf("_") - 1)) Then
                            strResult = Conditions1(2)
                            isPicked = True
                        Else
                            strResult = Default_Color(intRow)
                        End If
                    End If
                ElseIf Conditions1(0) = strColumn Then
                    If Conditions1(1).IndexOf("AND") <> -1 Then
                        If Bet_Eval(strValue, Conditions1(1)) Then
                            strResult = Conditions1(2)
                            isPicked = True
                        Else
                            strResult = Default_Color(intRow)
                        End If
                    Else
                        If My_Eval(strValue, Conditions1(1).Substring(0, Conditions1(1).IndexOf("_")), Conditions1(1).Substring(Conditions1(1).IndexOf("_") + 1, Conditions1(1).Length - Conditions1(1).IndexOf("_") - 1)) Then
                            strResult = Conditions1(2)
                            isPicked = True
                        Else
                            strResult = Default_Color(intRow)
                        End If
                    End If
                Else
                    strResult = Default_Color(intRow)
                End If
                If Session("Third_Exception") <> "" And isPicked = False Then

                    Conditions2 = Session("Third_Exception").split("&")
                    If Conditions2(0) = "Measure" Then
                        If Conditions2(1).IndexOf("AND") <> -1 Then
                            If Bet_Eval(strValue, Conditions2(1)) Then
                                strResult = Conditions2(2)
                            Else
                                strResult = Default_Color(intRow)
                            End If
                        Else
                            If My_Eval(strValue, Conditions2(1).Substring(0, Conditions2(1).IndexOf("_")), Conditions2(1).Substring(Conditions2(1).IndexOf("_") + 1, Conditions2(1).Length - Conditions2(1).IndexOf("_") - 1)) Then
                                strResult = Conditions2(2)
                            Else
                                strResult = Default_Color(intRow)
                            End If
                        End If
                    ElseIf Conditions2(0) = strColumn Then
                        If Conditions2(1).IndexOf("AND") <> -1 Then
                            If Bet_Eval(strValue, Conditions2(1)) Then
                                strResult = Conditions2(2)
                            Else
                                strResult = Default_Color(intRow)
                            End If
                        Else
                            If My_Eval(strValue, Conditions2(1).Substring(0, Conditions2(1).IndexOf("_")), Conditions2(1).Substring(Conditions2(1).IndexOf("_") + 1, Conditions2(1).Length - Conditions2(1).IndexOf("_") - 1)) Then
                                strResult = Conditions2(2)
                            Else
                                strResult = Default_Color(intRow)
                            End If
                        End If
                    Else
                        strResult = Default_Color(intRow)
                    End If
                End If
            End If
        Else
            strResult = Default_Color(intRow)
        End If
        Return strResult
    End Function

    'Default color; #FFFFFF is white
    Private Function Default_Color(ByVal intRow As Integer) As String
        Return "#FFFFFF"
    End Function

    'My_Eval function
    Private Function My_Eval(ByVal strOperand1 As String, ByVal strOperator As String, ByVal strOperand2 As String) As Boolean
        If strOperand1 <> "" Then
            Select Case strOperator
                Case "="
                    Return (CDbl(strOperand1) = CDbl(strOperand2))
                Case "<>"
                    Return (CDbl(strOperand1) <> CDbl(strOperand2))
                Case ">"
                    Return (CDbl(strOperand1) > CDbl(strOperand2))
                Case ">="
                    Return (CDbl(strOperand1) >= CDbl(strOperand2))
                Case "<"
                    Return (CDbl(strOperand1) < CDbl(strOperand2))
                Case "<="
                    Return (CDbl(strOperand1) <= CDbl(strOperand2))
            End Select
        Else
            Return False
        End If
    End Function

    'Bet_Eval function
    Private Function Bet_Eval(ByVal strOperand1 As String, ByVal strOperator As String) As Boolean
        If strOperand1 <> "" Then
            If strOperator.IndexOf(">") < strOperator.IndexOf("<") Then
                ' For ">10 AND <20" (length 11), ">" is at 0, "<" at 8 and " AND" at 3. The lower
                ' bound is 2 characters from index 1, "10". The upper bound is 2 characters from
                ' index 9, "20". A value of 15 passes both tests and returns True.
                If CDbl(strOperand1) > CDbl(strOperator.Substring(strOperator.IndexOf(">") + 1, strOperator.Length - strOperator.IndexOf(">") - 1 - (strOperator.Length - strOperator.IndexOf(" AND")))) And CDbl(strOperand1) < CDbl(strOperator.Substring(strOperator.IndexOf("<") + 1, strOperator.Length - strOperator.IndexOf("<") - 1)) Then
                    Return True
                Else
                    Return False
                End If
            Else
                ' For "<10 AND >20", the first bound read is 10 and the second is 20; 5 or 25
                ' returns True, while 15 returns False.
                If CDbl(strOperand1) < CDbl(strOperator.Substring(strOperator.IndexOf("<") + 1, strOperator.Length - strOperator.IndexOf("<") - 1 - (strOperator.Length - strOperator.IndexOf(" AND")))) Or CDbl(strOperand1) > CDbl(strOperator.Substring(strOperator.IndexOf(">") + 1, strOperator.Length - strOperator.IndexOf(">") - 1)) Then
                    Return True
                Else
                    Return False
                End If
            End If
        Else
            Return False
        End If
    End Function

    ''' <summary>
    ''' Sends the chart image prepared for the preview as a download named after the current time.
    ''' FileMode.Open raises an exception if chart0.jpg has not been written to the folder.
    ''' </summary>
    Private Sub btnSave_Click(ByVal sender As System.Object, ByVal e As System.Web.UI.ImageClickEventArgs) Handles btnSave.Click
        If Not Directory.Exists(Server.MapPath("users\Shared\ChartPreviewExport")) Then
            Directory.CreateDirectory(Server.MapPath("users\Shared\ChartPreviewExport"))
        End If
        Dim fs As New FileStream(Server.MapPath("users\Shared\ChartPreviewExport") & "\chart0.jpg", FileMode.Open)
        ' The array's upper bound is Length - 1, so it holds exactly the file's bytes, and a
        ' single Read fills it before the stream is closed.
        Dim imgContent(CType(fs.Length, Integer) - 1) As Byte
        fs.Read(imgContent, 0, CType(fs.Length, Int32))
        fs.Close()

        Response.AddHeader("Content-Type", "application/zip")
        Response.AddHeader("Content-Disposition", "attachment;filename=" & Replace(Replace(Date.Now.ToString, "/", "_"), ":", "").Replace(" ", "_") & ".jpg;")
        Response.BinaryWrite(imgContent)
        Response.Flush()
        Response.End()
    End Sub

    Private Sub btnCancel_Click(ByVal sender As System.Object, ByVal e As System.Web.UI.ImageClickEventArgs) Handles btnCancel.Click
        ' Sets a session flag before leaving the page; frmDisplay.aspx is the page expected to
        ' read it.
        Session("back") = "1"
        Response.Redirect("frmDisplay.aspx")
    End Sub

    ''' <summary>
    ''' Runs late in the request, after the event handlers, so sVersion is set before the markup
    ''' that reads it is rendered.
    ''' </summary>
    Private Sub Page_PreRender(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.PreRender
        sVersion = clsCommonLib.sgLocalVersion
    End Sub
End Class
