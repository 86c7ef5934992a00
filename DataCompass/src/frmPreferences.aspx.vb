Imports System.Web


''' <summary>
''' Page that loads and saves the current user's three grid preferences (hide empty rows, hide empty
''' columns, decimals to round to) in ST_Preferences, with one row per CreatedBy value taken from
''' the session user name.
''' </summary>
Public Class frmPreferences
	Inherits System.Web.UI.Page
	Protected WithEvents Hidden1 As System.Web.UI.HtmlControls.HtmlInputHidden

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

       Protected WithEvents btnSave As System.Web.UI.WebControls.ImageButton
       Protected WithEvents txtQuery As System.Web.UI.HtmlControls.HtmlInputHidden
       Protected WithEvents txtTotal As System.Web.UI.HtmlControls.HtmlInputHidden
       Protected WithEvents chkEmptyCol As System.Web.UI.WebControls.CheckBox
       Protected WithEvents chkEmptyRow As System.Web.UI.WebControls.CheckBox
       Protected WithEvents btnCancel As System.Web.UI.WebControls.ImageButton
       Protected WithEvents txtDecimal As System.Web.UI.WebControls.TextBox
       Protected sVersion As String

       Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
           Dim mobjCommonLib As clsCommonLib = New clsCommonLib
           If Not mobjCommonLib.ValidateLicense(Server, Response, User.Identity.Name, Session) Then
           End If
           mobjCommonLib.ShowVersionNotification(Response)


           Dim objDB As New clsDBConnect
           Dim strQuery As String
           Dim dtPref As DataTable

           ' Each keydown in the decimal box calls the client-side checkInput(event), and its
           ' return value decides whether the key reaches the box; the attribute is added on every
           ' request.
           txtDecimal.Attributes.Add("onkeydown", "return checkInput(event);")
           ' The database is read only on the first request, so on a postback the controls keep
           ' what the user posted instead of being reset to the stored values.
           If Not IsPostBack Then
               strQuery = ""
               strQuery = "SELECT IsEmptyRow, IsEmptyCol, RoundToDecimal from ST_Preferences"

               ' Single quotes in the user name are doubled so the name stays inside the SQL
               ' string literal, e.g. ab'c becomes 'ab''c'.
               strQuery = strQuery + (" WHERE CreatedBy='" & Replace(CStr(Session("User_Name")), "'", "''") & "'")
               objDB.Connect()


               dtPref = objDB.ExecQuery(strQuery, "Pref").Tables(0)
               ' ViewState("bExist") survives the postback from the Save button and tells
               ' btnSave_Click whether to INSERT a new row or UPDATE the existing one.
               If dtPref.Rows.Count > 0 Then
                   ViewState("bExist") = True
                   ' The columns are read by position, so their order must match the SELECT list:
                   ' IsEmptyRow, IsEmptyCol, RoundToDecimal.
                   chkEmptyRow.Checked = CBool(dtPref.Rows(0).Item(0))
                   chkEmptyCol.Checked = CBool(dtPref.Rows(0).Item(1))
                   txtDecimal.Text = CStr(dtPref.Rows(0).Item(2))
               Else
                   ' With no stored row the page shows both boxes checked and 2 decimals, but
                   ' nothing is written until the user clicks Save.
                   ViewState("bExist") = False
                   chkEmptyRow.Checked = True
                   chkEmptyCol.Checked = True
                   txtDecimal.Text = "2"
               End If
               objDB.DisConnect()
           End If


       End Sub

       Private Sub btnSave_Click(ByVal sender As System.Object, ByVal e As System.Web.UI.ImageClickEventArgs) Handles btnSave.Click
           Dim objDB As New clsDBConnect
           Dim strQuery As String = ""
           objDB.Connect()
           If ViewState("bExist") = False Then
               ' The Booleans are concatenated as the text True or False. An empty decimal box
               ' stores 2. Otherwise Val takes the leading numeric part, e.g. "3.5x" gives 3.5 and
               ' "abc" gives 0, and the invariant culture keeps "." as the decimal separator in
               ' the SQL.
               strQuery = "INSERT into ST_Preferences (CreatedBy, IsEmptyRow, IsEmptyCol, RoundToDecimal) " & _
                       "VALUES('" & Replace(CStr(Session("User_Name")), "'", "''") & "', " & chkEmptyRow.Checked & ", " & chkEmptyCol.Checked & ", " & IIf(txtDecimal.Text.Length = 0, "2", Val(txtDecimal.Text).ToString(System.Globalization.CultureInfo.InvariantCulture)) & ")"
           Else
               strQuery = "UPDATE ST_Preferences set IsEmptyRow = " & CStr(chkEmptyRow.Checked) & ", " & _
                   "IsEmptyCol = " & CStr(chkEmptyCol.Checked) & ", " & _
                   "RoundToDecimal=" & IIf(txtDecimal.Text.Length = 0, "2", Val(txtDecimal.Text).ToString(System.Globalization.CultureInfo.InvariantCulture)) & _
                   " WHERE CreatedBy ='" & Replace(CStr(Session("User_Name")), "'", "''") & "'"
           End If
           objDB.ExecUpdate(strQuery)
           objDB.DisConnect()

           ' Save and Cancel both end on frmOpenCube.aspx; Cancel writes nothing.
           Response.Redirect("frmOpenCube.aspx")

       End Sub

       Private Sub btnCancel_Click(ByVal sender As System.Object, ByVal e As System.Web.UI.ImageClickEventArgs) Handles btnCancel.Click
           Response.Redirect("frmOpenCube.aspx")
       End Sub

       Private Sub Page_PreRender(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.PreRender

           ' sVersion is set late in the page cycle so the markup can render the local version
           ' string.
           sVersion = clsCommonLib.sgLocalVersion
       End Sub
   End Class
