Option Strict Off
Option Explicit On

Imports Dundas.Charting.WebControl
Imports System.Web
Imports System
Imports System.Data.DataSet
Imports System.Drawing
Imports System.Drawing.Printing

Imports System.IO
Imports System.Security

Partial Public Class frmPrint2
	Inherits System.Web.UI.Page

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

       Protected sVersion As String
       Protected WithEvents txtQuery As System.Web.UI.HtmlControls.HtmlInputHidden
       Protected WithEvents btnPrint As System.Web.UI.WebControls.ImageButton
       Protected WithEvents lblGrid As System.Web.UI.WebControls.Label
       Protected WithEvents btnCancel As System.Web.UI.WebControls.ImageButton

       Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
           Dim mobjCommonLib As clsCommonLib = New clsCommonLib
           If Not mobjCommonLib.ValidateLicense(Server, Response, User.Identity.Name, Session) Then
           End If
           mobjCommonLib.ShowVersionNotification(Response)


           Dim strQueryScript As String
           ' The posted hidden txtQuery chooses what the label shows: "Pics" shows a chart image,
           ' any other non-empty text is rendered as a data grid, and empty text leaves the label
           ' unchanged.
           strQueryScript = Request.Form("txtQuery")

           If strQueryScript <> "" Then
               If (Request.Form("txtQuery") = "Pics") Then
                   ' The tag is appended to the label's existing text and always points to
                   ' chart0.jpg in users/Shared/ChartPreviewExport.
                   lblGrid.Text = lblGrid.Text & "<img src=""users/Shared/ChartPreviewExport/chart" & "0" & ".jpg"">"
               Else
                   ' Underscores in the session database name become spaces before the call. A new
                   ' frmMain instance is created only to run Display_Data, and the markup it
                   ' returns replaces the label text.
                   lblGrid.Text = New frmMain().Display_Data(Session("Current_Server"), Replace(Session("Current_Database"), "_", " "), Request.Form("txtQuery"), Request.Form("txtTotal"))
               End If
           End If
           ' Only on the first request, every file directly under users\xls in the application
           ' folder is deleted with Kill; GetFiles returns files only, so subfolders are left
           ' alone.
           If Not Page.IsPostBack Then

               Dim strPath As String
               Dim strArrPath() As String
               strPath = Server.MapPath("users\xls")

               strArrPath = Directory.GetFiles(strPath)

               For Each s As String In strArrPath
                   Kill(s)
               Next
           End If
       End Sub

       ''' <summary>
       ''' Picks a cell background colour from up to three session rules, each stored as
       ''' "target&amp;condition&amp;colour". A target of "Measure" applies to any column; any other
       ''' target must equal strColumn. The second rule is tried only when the first is non-empty
       ''' and did not match, and the third only when the second is non-empty and did not match. The
       ''' first rule that matches supplies the colour, otherwise Default_Color is used.
       ''' </summary>
       Private Function Set_Color(ByVal intRow As Integer, ByVal strColumn As String, ByVal strValue As String) As String
           Dim First_arr() As String
           Dim Second_arr() As String
           Dim Third_arr() As String
           Dim isPicked As Boolean = False
           Dim SetColor As String
           If Session("First_Exception") <> "" Then
               First_arr = Session("First_Exception").Split("&")
               If First_arr(0) = "Measure" Then
                   ' A condition containing "AND" is a two-sided range handled by Bet_Eval; any
                   ' other condition is "operator_value", split at the first underscore.
                   If First_arr(1).IndexOf("AND") <> -1 Then
                       If Bet_Eval(strValue, First_arr(1)) Then
                           SetColor = First_arr(2)
                           isPicked = True
                       Else
                           SetColor = Default_Color(intRow)
                       End If
                   Else
                       ' E.g. condition "<=_50" splits into operator "<=" and operand "50", so a
                       ' cell value "42" matches and gets First_arr(2) as its colour.
                       If (My_Eval(strValue, First_arr(1).Substring(0, First_arr(1).IndexOf("_")), First_arr(1).Substring(First_arr(1).IndexOf("_") + 1, First_arr(1).Length - First_arr(1).IndexOf("_") - 1))) Then
                           SetColor = First_arr(2)
                           isPicked = True
                       Else
                           SetColor = Default_Color(intRow)
                       End If
                   End If
               ElseIf First_arr(0) = strColumn Then
                   If First_arr(1).IndexOf("AND") <> -1 Then
                       If Bet_Eval(strValue, First_arr(1)) Then
                           SetColor = First_arr(2)
                           isPicked = True
                       Else
                           SetColor = Default_Color(intRow)
                       End If
                   Else
                       If (My_Eval(strValue, First_arr(1).Substring(0, First_arr(1).IndexOf("_")), First_arr(1).Substring(First_arr(1).IndexOf("_") + 1, First_arr(1).Length - First_arr(1).IndexOf("_") - 1))) Then
                           SetColor = First_arr(2)
                           isPicked = True
                       Else
                           SetColor = Default_Color(intRow)
                       End If
                   End If
               Else
                   SetColor = Default_Color(intRow)
               End If
               ' VB's And does not short-circuit, so both sides are evaluated. isPicked alone
               ' stops the second rule from overriding a colour picked by the first.
               If Session("Second_Exception") <> "" And isPicked = False Then
                   Second_arr = Session("Second_Exception").split("&")
                   If Second_arr(0) = "Measure" Then
                       If Second_arr(1).IndexOf("AND") <> -1 Then
                           If Bet_Eval(strValue, Second_arr(1)) Then
                               SetColor = Second_arr(2)
                               isPicked = True
                           Else
                               SetColor = Default_Color(intRow)
                           End If
                       Else

                           If (My_Eval(strValue, Second_arr(1).Substring(0, Second_arr(1).IndexOf("_")), Second_arr(1).Substring(Second_arr(1).IndexOf("_") + 1, Second_arr(1).Length - Second_arr(1).IndexOf("_") - 1))) Then
                               SetColor = Second_arr(2)
                               isPicked = True
                           Else
                               SetColor = Default_Color(intRow)
                           End If
                       End If
                   ElseIf Second_arr(0) = strColumn Then
                       If Second_arr(1).IndexOf("AND") <> -1 Then
                           If Bet_Eval(strValue, Second_arr(1)) Then
                               SetColor = Second_arr(2)
                               isPicked = True
                           Else
                               SetColor = Default_Color(intRow)
                           End If
                       Else
                           If (My_Eval(strValue, Second_arr(1).Substring(0, Second_arr(1).IndexOf("_")), Second_arr(1).Substring(Second_arr(1).IndexOf("_") + 1, Second_arr(1).Length - Second_arr(1).IndexOf("_") - 1))) Then
                               SetColor = Second_arr(2)
                               isPicked = True
                           Else
                               SetColor = Default_Color(intRow)
                           End If
                       End If
                   Else
                       SetColor = Default_Color(intRow)
                   End If
                   ' The third rule is the last one, so it never sets isPicked; its match or
                   ' default colour is simply the final result.
                   If Session("Third_Exception") <> "" And isPicked = False Then
                       Third_arr = Session("Third_Exception").split("&")
                       If Third_arr(0) = "Measure" Then

                           If Third_arr(1).IndexOf("AND") <> -1 Then
                               If Bet_Eval(strValue, Third_arr(1)) Then
                                   SetColor = Third_arr(2)
                               Else
                                   SetColor = Default_Color(intRow)
                               End If
                           Else
                               If (My_Eval(strValue, Third_arr(1).Substring(0, Third_arr(1).IndexOf("_")), Third_arr(1).Substring(Third_arr(1).IndexOf("_") + 1, Third_arr(1).Length - Third_arr(1).IndexOf("_") - 1))) Then
                                   SetColor = Third_arr(2)
                               Else
                                   SetColor = Default_Color(intRow)
                               End If
                           End If
                       ElseIf Third_arr(0) = strColumn Then
                           If Third_arr(1).IndexOf("AND") <> -1 Then
                               If Bet_Eval(strValue, Third_arr(1)) Then
                                   SetColor = Third_arr(2)
                               Else
                                   SetColor = Default_Color(intRow)
                               End If
                           Else
                               If (My_Eval(strValue, Third_arr(1).Substring(0, Third_arr(1).IndexOf("_")), Third_arr(1).Substring(Third_arr(1).IndexOf("_") + 1, Third_arr(1).Length - Third_arr(1).IndexOf("_") - 1))) Then
                                   SetColor = Third_arr(2)
                               Else
                                   SetColor = Default_Color(intRow)
                               End If
                           End If
                       Else
                           SetColor = Default_Color(intRow)
                       End If
                   End If
               End If
           Else

               SetColor = Default_Color(intRow)
           End If
           Return SetColor
       End Function
       ''' <summary>
       ''' intRow is not used; every row gets white.
       ''' </summary>
       Private Function Default_Color(ByVal intRow As Integer) As String
           Default_Color = "#FFFFFF"
       End Function
       ''' <summary>
       ''' Compares two numeric strings with one of six operators. An empty first operand gives
       ''' False, and an operator outside the six leaves the default result False. CDbl throws on
       ''' text that is not a number.
       ''' </summary>
       Private Function My_Eval(ByVal strOperand1 As String, ByVal strOperator As String, ByVal strOperand2 As String) As Boolean
           If strOperand1 <> "" Then
               Select Case strOperator
                   Case "="
                       My_Eval = (CDbl(strOperand1) = CDbl(strOperand2))
                   Case "<>"
                       My_Eval = (CDbl(strOperand1) <> CDbl(strOperand2))
                   Case ">"
                       My_Eval = (CDbl(strOperand1) > CDbl(strOperand2))
                   Case ">="
                       My_Eval = (CDbl(strOperand1) >= CDbl(strOperand2))
                   Case "<"
                       My_Eval = (CDbl(strOperand1) < CDbl(strOperand2))
                   Case "<="
                       My_Eval = (CDbl(strOperand1) <= CDbl(strOperand2))
               End Select
           Else
               Return False
           End If
       End Function
       ''' <summary>
       ''' Parses a condition like "&gt;10 AND &lt;20" or "&lt;10 AND &gt;20". When "&gt;" comes
       ''' first, the test is strictly inside the range; when "&lt;" comes first, it is strictly
       ''' outside. An empty value gives False.
       ''' </summary>
       Private Function Bet_Eval(ByVal strOperand1 As String, ByVal strOperator As String) As Boolean
           If strOperand1 <> "" Then

               Dim min As Double
               Dim max As Double
               If strOperator.IndexOf(">") < strOperator.IndexOf("<") Then
                   ' For ">10 AND <20" (length 11, ">" at 0, " AND" at 3), the length is
                   ' 11-0-1-(11-3)=2, so min is "10"; "<" is at 8, so max is the 2 characters from
                   ' 9, "20". Then 15 matches and 20 does not.
                   min = strOperator.Substring(strOperator.IndexOf(">") + 1, strOperator.Length - strOperator.IndexOf(">") - 1 - (strOperator.Length - strOperator.IndexOf(" AND")))
                   max = strOperator.Substring(strOperator.IndexOf("<") + 1, strOperator.Length - strOperator.IndexOf("<") - 1)
                   If CDbl(strOperand1) > CDbl(min) And CDbl(strOperand1) < CDbl(max) Then
                       Return True
                   Else
                       Return False
                   End If
               Else
                   ' For "<10 AND >20" the same arithmetic gives min 10 and max 20, so 5 and 25
                   ' match while 15 does not.
                   min = strOperator.Substring(strOperator.IndexOf("<") + 1, strOperator.Length - strOperator.IndexOf("<") - 1 - (strOperator.Length - strOperator.IndexOf(" AND")))
                   max = strOperator.Substring(strOperator.IndexOf(">") + 1, strOperator.Length - strOperator.IndexOf(">") - 1)
                   If CDbl(strOperand1) < CDbl(min) Or CDbl(strOperand1) > CDbl(max) Then
                       Return True
                   Else
                       Return False
                   End If
               End If
           Else
               Return False
           End If
       End Function
       Private Sub btnCancel_Click(ByVal sender As Object, ByVal e As System.Web.UI.ImageClickEventArgs) Handles btnCancel.Click
           ' Sets the session value "back" to "1" before returning to frmDisplay.aspx.
           Session("back") = "1"
           Response.Redirect("frmDisplay.aspx")
       End Sub

       Private Sub Page_PreRender(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.PreRender

           ' Set in PreRender so the markup can render the local version string.
           sVersion = clsCommonLib.sgLocalVersion
       End Sub
   End Class
