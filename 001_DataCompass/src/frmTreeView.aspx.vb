Partial Public Class frmTreeView
    Inherits System.Web.UI.Page

    Protected WithEvents txtQueryNew As System.Web.UI.HtmlControls.HtmlInputHidden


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

    Protected WithEvents lblTree As System.Web.UI.WebControls.Label
    Protected WithEvents txtQuery As System.Web.UI.HtmlControls.HtmlInputHidden
    Protected WithEvents txtColumn As System.Web.UI.HtmlControls.HtmlInputHidden
    Protected WithEvents txtRow As System.Web.UI.HtmlControls.HtmlInputHidden
    Protected WithEvents txtLevels As System.Web.UI.HtmlControls.HtmlInputHidden
    Protected WithEvents txtCurrentLevel As System.Web.UI.HtmlControls.HtmlInputHidden
    Protected Cat As ADOMD.Catalog    ' ADOMD Catalog Object
    Protected Cset As ADOMD.Cellset
    Private ib As Boolean = True
    Private iTotalMem As Integer
    Private iInt As Integer
    Private iInt2 As Integer
    Private iIntTemp As Integer
    Private strTree, strChild As String
    Private arrMain As New ArrayList
    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Dim intCnt As Integer
        Dim strConnection As String
        Dim strServer As String
        Dim strCatalog As String
        Dim strCube As String
        Dim strMDX As String
        Dim arrTemp() As String
        Dim strTemp As String
        Dim arrTemp1() As String

        Dim strTemp1 As String
        Dim strTemp2 As String
        strServer = Request.QueryString("srv").Replace("\", "\\")
        strCatalog = Replace(Request.QueryString("db"), "_", " ")
        strCube = Replace(Request.QueryString("cube"), "_", " ")
        strConnection = "Provider=MSOLAP.2;Data Source=" & strServer & ";Initial Catalog=" & strCatalog & ";"
        Dim ex As Exception
        strTemp = ""
        strTemp2 = ""
        Dim bFlag As Boolean = False
        Cat = New ADOMD.Catalog
        Cset = New ADOMD.Cellset

        Try
            Cat.ActiveConnection = strConnection
        Catch ex
            lblTree.Text = ex.Message
        End Try

        Cset.ActiveConnection = Cat.ActiveConnection

        lblTree.Text = ""
        If (Request.QueryString("mdx") <> "") And (Request.Form("txtQuery") = "") Then

            strMDX = Replace(Request.QueryString("mdx"), "___", "&").ToLower
            txtQuery.Value = Replace(Request.QueryString("mdx"), "___", "&")
        Else
            strMDX = Request.Form("txtQuery")
        End If

        If strMDX <> "" Then

            strTemp1 = strMDX.Substring(0, strMDX.ToLower.IndexOf("columns"))
            strMDX = strMDX.Substring(strMDX.ToLower.IndexOf("columns"))
            strTemp1 = strTemp1.ToLower.Replace(".children", "")
            strMDX = strTemp1 & strMDX

        End If
        Cset.Source = strMDX

        Try
            Cset.Open()
        Catch ex
            Exit Sub
        End Try
        iTotalMem = Cset.Axes(1).DimensionCount
        iInt = iTotalMem

        If CheckValid() Then
            Try
                lblTree.Text &= CreateGridNew4(0)
            Catch ex
                lblTree.Text = "Tree View is not possible"
            End Try
        Else
            lblTree.Text = "Tree View is not possible"
        End If


    End Sub


    Function CheckValid() As Boolean
        CheckValid = True
        Dim iMemNo, iRecNo, iPrvRec, iColCount As Integer
        Dim strMemName As String
        For iMemNo = 0 To iTotalMem - 1


            For iRecNo = 0 To Cset.Axes(1).Positions.Count - 1

                If strMemName <> Cset.Axes(1).Positions(iRecNo).Members(iMemNo).Caption Then
                    strMemName = Cset.Axes(1).Positions(iRecNo).Members(iMemNo).Caption
                    If iRecNo > 0 Then
                        Exit For
                    End If
                Else
                    If iRecNo = 1 Then
                        iColCount += 2
                    Else
                        iColCount += 1
                    End If
                End If
            Next iRecNo
            If iMemNo > 0 Then
                If iPrvRec < iColCount Then
                    CheckValid = False
                    Exit For
                End If
            End If
            iPrvRec = iColCount
            iColCount = 0
        Next iMemNo
    End Function

End Class
