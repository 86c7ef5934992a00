Option Strict Off
Option Explicit On 

Imports System.Web.UI.WebControls

Public Class frmCollapse
    Inherits System.Web.UI.Page

#Region " Web Form Designer Generated Code "
    Protected WithEvents lstRows As System.Web.UI.WebControls.ListBox
    Protected WithEvents btnOk As System.Web.UI.WebControls.ImageButton
    Protected WithEvents lblMessage As System.Web.UI.WebControls.Label
    Protected WithEvents txtMDX As System.Web.UI.HtmlControls.HtmlInputHidden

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

    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        'Put user code to initialize the page here
        Dim strServer As String = Request.QueryString("srv").ToString
        Dim strDB, strCube As String
        strDB = Replace(Request.QueryString("db"), "_", " ").ToString
        strCube = Request.QueryString("cube")
        ' Server, database and cube names are emitted as page-script variables through JsString,
        ' so quotes and markup characters in them cannot end the string literal.
        Response.Write("<script language=""javascript"">" & vbCrLf & " var strSrv='" & JsString(strServer) & "';" & vbCrLf)
        Response.Write("var strDb='" & JsString(strDB) & "';" & vbCrLf)
        Response.Write("var strCube='" & JsString(strCube) & "';" & vbCrLf & "</script>")
        ' The list is built only on the first request. On postback, btnOk_Click works from the
        ' list items and the original MDX kept in txtMDX.
        If (Not Page.IsPostBack) Then
            Dim strTemp As String = ""
            Dim strPre As String = ""
            ' Parsing uses a lowercase copy, while txtMDX keeps the original text. btnOk_Click
            ' lowercases it again, so the list values match it.
            Dim strMDX As String = Replace(Request.QueryString("mdx"), "___", "&").ToLower
            Response.Write("<script language=""javascript"">" & vbCrLf & "strMdx = '';" & vbCrLf & "</script>")
            txtMDX.Value = Replace(Request.QueryString("mdx"), "___", "&")
            ' The text up to and including the first ".children" goes into strTemp and the rest
            ' into strMDX. For "...on columns,{[a].[b].children} on rows", strTemp ends at
            ' "{[a].[b].children" and strMDX is "} on rows".
            If (strMDX.IndexOf(".children") <> -1) Then
                strTemp = strMDX.Substring(0, strMDX.IndexOf(".children") + 9)
                strMDX = strMDX.Substring(strTemp.Length, (strMDX.Length - strTemp.Length))
                strPre = Get_Collapsable(strTemp, strMDX)
                strPre = strPre.Replace("crossjoin({", "")
                ' For ",crossjoin({[x].[y].children},{[p].[q].children})" the collected text is
                ' "[x].[y].children,[p].[q].children" once "crossjoin({" is removed, giving two
                ' entries.
                Dim arrColl() As String = strPre.Split(",")
                Dim i As Integer
                Dim tmpStr As String
                Dim lstItem As ListItem
                For i = 0 To arrColl.Length - 1
                    ' Each entry must contain ".children" and a ".", or Substring throws. The
                    ' label joins the part before the first "." with the part after the last ".":
                    ' "[x].[y].[z].children" becomes "[x] [z]". The item value keeps the full
                    ' entry.
                    tmpStr = arrColl(i).Substring(0, arrColl(i).IndexOf(".children"))
                    lstItem = New ListItem(tmpStr.Substring(0, tmpStr.IndexOf(".")) & " " & tmpStr.Substring(tmpStr.LastIndexOf(".") + 1, tmpStr.Length - tmpStr.LastIndexOf(".") - 1), arrColl(i))
                    lstRows.Items.Add(lstItem)
                Next
            Else
                lstRows.Visible = False
                btnOk.Visible = False
                lblMessage.Text = "Collapse is not possible..."
            End If
        End If

    End Sub
    ''' <summary>
    ''' Takes the text after the last comma in strTemp, drops one leading "{", and recurses while
    ''' strMDX still contains ".children", joining the pieces with commas. Both arguments are ByRef,
    ''' so each call moves the caller's strings forward to the next ".children". For
    ''' "{[a].[b].children" the result is "[a].[b].children".
    ''' </summary>
    Private Function Get_Collapsable(ByRef strTemp As String, ByRef strMDX As String) As String
        Dim AfterChange As String
        AfterChange = strTemp.Substring(strTemp.LastIndexOf(",") + 1, strTemp.Length - strTemp.LastIndexOf(",") - 1)
        If (strMDX.IndexOf(".children") <> -1) Then
            strTemp = strMDX.Substring(0, strMDX.IndexOf(".children") + 9)
            strMDX = strMDX.Substring(strTemp.Length, (strMDX.Length - strTemp.Length))
            Return IIf(AfterChange.IndexOf("{") = 0, AfterChange.Substring(1), AfterChange) & "," & Get_Collapsable(strTemp, strMDX)
        Else
            Return IIf(AfterChange.IndexOf("{") = 0, AfterChange.Substring(1), AfterChange)
        End If
    End Function

    ''' <summary>
    ''' For each selected item, its value is removed from the lowercase MDX. Every "{}" then present
    ''' is filled with the label rebuilt as a path, so "{[a].[b].children}" becomes "{}" and then
    ''' "{[a].[b]}". Only the first and last parts of a longer path survive: "[x] [z]" gives
    ''' "{[x].[z]}". Doubled and trailing commas left by the removal are then collapsed.
    ''' </summary>
    Private Sub btnOk_Click(ByVal sender As System.Object, ByVal e As System.Web.UI.ImageClickEventArgs) Handles btnOk.Click
        Dim R As Integer
        Dim tmpMDX As String = txtMDX.Value.ToLower
        For R = 0 To lstRows.Items.Count - 1
            If (lstRows.Items(R).Selected) Then
                tmpMDX = tmpMDX.Replace(lstRows.Items(R).Value, "")
                tmpMDX = tmpMDX.Replace("{}", "{" & lstRows.Items(R).Text.Replace("] [", "].[") & "}")
            End If
        Next
        tmpMDX = tmpMDX.Replace(",,", ",")
        tmpMDX = tmpMDX.Replace(",}", "}")
        Response.Write("<script language=""javascript"">" & vbCrLf & "strMdx = """ & JsString(tmpMDX) & """;" & vbCrLf & "</script>")
    End Sub

    Private Shared Function JsString(ByVal value As String) As String
        If value Is Nothing Then Return ""
        Dim sbOut As New System.Text.StringBuilder
        For Each c As Char In value
            Select Case c
                Case "\"c
                    sbOut.Append("\\")
                Case "'"c
                    sbOut.Append("\'")
                Case """"c
                    sbOut.Append("\""")
                Case Else
                    If AscW(c) < 32 OrElse c = "<"c OrElse c = ">"c OrElse c = "&"c OrElse AscW(c) = &H2028 OrElse AscW(c) = &H2029 Then
                        sbOut.Append("\u").Append(AscW(c).ToString("x4"))
                    Else
                        sbOut.Append(c)
                    End If
            End Select
        Next
        Return sbOut.ToString
    End Function
End Class
