Imports System.Text
Imports ADOMD

''' <summary>
''' Builds an HTML fragment of one cube dimension's members for a tree view and sends only that
''' fragment: Page_Load reads the session and query, picks one of two builders that fill sb, then
''' writes sb and ends the response.
''' </summary>
Public Class treeData
    Inherits System.Web.UI.Page


    Private strCube As String
    Private nodeToFind As String = String.Empty
    Private oConn As ADOMD.Catalog
    Private iActiveDimension As Integer = 0
    ''' <summary>
    ''' Path of member positions taken from the comma-separated "idx" query value; one entry is a
    ''' paging offset into the first top member's children, while several entries are a path of
    ''' child indexes down from the top level.
    ''' </summary>
    Private idxColl() As String

    ''' <summary>
    ''' Both builders append to this buffer; builtNodewithLevels also inserts its header at position
    ''' 0, so the header ends up ahead of the table it describes.
    ''' </summary>
    Private sb As New StringBuilder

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

    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        'Put user code to initialize the page here
        oConn = New CatalogClass
        nodeToFind = ""
        Dim ocls As New TData
        ' Replaces the catalog made just above; Init gives Nothing when the connection cannot be
        ' set, and the next line then stops the page with an empty response.
        oConn = ocls.Init(Session("MDXConnectionString").ToString())

        If oConn Is Nothing Then Response.End()

        strCube = Session("Current_Cube")

        ' Used only as the id and tag of the table that builtNodewithLevels emits.
        If Request.QueryString("nodeData") <> "" Then nodeToFind = Request.QueryString("nodeData").ToString

        If Request.QueryString("idx") <> "" Then
            idxColl = Request.QueryString("idx").ToString.Split(","c)
        End If

        ' Request() also searches form, cookie and server values, not only the query string; with
        ' no value the first dimension (index 0) is used.
        If Request("dimension") <> "" Then
            iActiveDimension = CInt(Request("dimension"))
        End If

        ' For example, idx=200 lists children of the first top member from position 200, while
        ' idx=0,3 opens child 3 of top member 0.
        If idxColl.Length = 1 Then
            Call builtNodewithMembers()
        Else
            Call builtNodewithLevels()
        End If

        Response.Write(sb.ToString)
        Response.End()
    End Sub

    Private Sub builtNodewithLevels()
        Dim arrMembers As Members = oConn.CubeDefs(strCube).Dimensions(iActiveDimension).Hierarchies(0).Levels(0).Members

        Dim sMemberName As String = oConn.CubeDefs(strCube).Dimensions(iActiveDimension).Hierarchies(0).Levels(0).UniqueName
        Dim iCount, i As Integer
        Dim sTagVal As String
        Dim sNodeName As String

        Try
            ' Each non-blank entry picks a member and steps down to its children, so for idx "0,3"
            ' sMemberName grows by two ".[name]" parts and sTagVal ends as the unique name of
            ' child 3; blank entries, such as one after a trailing comma, are skipped. A bad index
            ' is reported with its position and the walk stops where it failed.
            For i = 0 To idxColl.Length - 1
                If idxColl(i).Trim <> String.Empty Then
                    sMemberName = sMemberName & ".[" & arrMembers(CInt(idxColl(i))).Name & "]"
                    sTagVal = arrMembers(CInt(idxColl(i))).UniqueName
                    arrMembers = arrMembers(CInt(idxColl(i))).Children
                End If
            Next
        Catch ex As Exception
            Response.Write("Error at idx = " & i.ToString)
        End Try

        ' Flattens the path into an element id: dots become underscores and brackets, parentheses
        ' and spaces go, so "[Time].[Year].[1997]" becomes "Time_Year_1997".
        sNodeName = sMemberName
        sNodeName = sNodeName.Replace(".", "_")
        sNodeName = sNodeName.Replace("(", String.Empty)
        sNodeName = sNodeName.Replace(")", String.Empty)
        sNodeName = sNodeName.Replace("[", String.Empty)
        sNodeName = sNodeName.Replace("]", String.Empty)
        sNodeName = sNodeName.Replace(" ", String.Empty)

        ' The caption is the parent of the first child, which is the last member picked on the
        ' path, so arrMembers must hold at least one member here.
        sb.Insert(0, "<DIV idx='" + HttpUtility.HtmlAttributeEncode(String.Join(",", idxColl)) + "' class=trigger onclick=""showBranch('" & sNodeName & "');swapFolder('img" & sNodeName & "')""><IMG id=img" & sNodeName & " src='images2/addsymbol.gif' border=0><input type=checkbox tag=""" & sTagVal & """ onClick='boxChecked(event)'> " & arrMembers(0).Parent.Name & "</DIV>")
        sb.Append("<table border=0 cellpadding=0 tag='" & HttpUtility.HtmlAttributeEncode(nodeToFind) & "' cellspacing=0 class=branch id='" & HttpUtility.HtmlAttributeEncode(nodeToFind) & "'><tr><td nowrap=true>")
        ' Adds one slot so each child's idx is the parent path plus its own position, e.g. "0,3"
        ' becomes "0,3,k".
        ReDim Preserve idxColl(idxColl.Length)

        For iCount = 0 To arrMembers.Count - 1
            idxColl.SetValue(iCount.ToString, idxColl.Length - 1)
            sNodeName = sMemberName & ".[" & arrMembers(iCount).Name & "]"
            sNodeName = sNodeName.Replace(".", "_")
            sNodeName = sNodeName.Replace("(", String.Empty)
            sNodeName = sNodeName.Replace(")", String.Empty)
            sNodeName = sNodeName.Replace("[", String.Empty)
            sNodeName = sNodeName.Replace("]", String.Empty)
            sNodeName = sNodeName.Replace(" ", String.Empty)

            ' Members with children get a clickable DIV that calls changeFrame; leaves get only a
            ' dot image and a checkbox.
            If arrMembers(iCount).Children.Count > 0 Then
                sb.Append("<DIV idx='" + HttpUtility.HtmlAttributeEncode(String.Join(",", idxColl)) + "' tag='" & sNodeName & "' style='COLOR: red' class=trigger onClick='changeFrame(event)'><IMG id=img" & sNodeName & " src='images2/addsymbol.gif' border=0><input type=checkbox tag=""" & arrMembers(iCount).UniqueName & """ onClick='boxChecked(event)'> " & arrMembers(iCount).Name & "</DIV>")
            Else
                sb.Append("<IMG src='images2/dotsymbol.gif'><input type=checkbox tag=""" & arrMembers(iCount).UniqueName & """ onClick='boxChecked(event)'>" & arrMembers(iCount).Name & "<BR>")
            End If
        Next
        sb.Append("</td></tr></table>")
    End Sub

    Private Sub builtNodewithMembers()
        Dim arrMembers As Members = oConn.CubeDefs(strCube).Dimensions(iActiveDimension).Hierarchies(0).Levels(0).Members(0).Children

        Dim sMemberName As String = "[" & oConn.CubeDefs(strCube).Dimensions(iActiveDimension).Name & "].[" & oConn.CubeDefs(strCube).Dimensions(iActiveDimension).Hierarchies(0).Levels(0).Name & "].[" & oConn.CubeDefs(strCube).Dimensions(iActiveDimension).Hierarchies(0).Levels(0).Members(0).Caption & "]"
        Dim maxRows As Long
        Dim iCount As Integer
        Dim sTagVal As String

        ' Pages through at most 100 children from the offset: with 250 children, idx=100 gives
        ' rows 100 to 199 and a Next link, while idx=200 gives rows 200 to 249 and none.
        If (CDbl(idxColl(0)) + 100) > arrMembers.Count Then
            maxRows = arrMembers.Count
        Else
            maxRows = CDbl(idxColl(0)) + 100
        End If

        For iCount = CInt(idxColl(0)) To maxRows - 1
            If arrMembers(iCount).Children.Count > 0 Then
                sTagVal = sMemberName & ".[" & arrMembers(iCount).Name & "]"
                sTagVal = sTagVal.Replace(".", "_")
                sTagVal = sTagVal.Replace("(", String.Empty)
                sTagVal = sTagVal.Replace(")", String.Empty)
                sTagVal = sTagVal.Replace("[", String.Empty)
                sTagVal = sTagVal.Replace("]", String.Empty)
                sTagVal = sTagVal.Replace(" ", String.Empty)

                ' The idx "0,i" sends a later request to builtNodewithLevels with path member 0,
                ' then child i.
                sb.Append("<DIV idx='0," & CStr(iCount) & "' tag='" & sTagVal & "' class=trigger onClick='changeFrame(event)'><IMG id=img" & sTagVal & " src='images2/addsymbol.gif' border=0><input type=checkbox tag=""" & arrMembers(iCount).UniqueName & """ onClick='boxChecked(event)'> " & arrMembers(iCount).Name & "</DIV>")
            Else
                sb.Append("<IMG src='images2/dotsymbol.gif'><input type=checkbox tag=""" & arrMembers(iCount).UniqueName & """ onClick='boxChecked(event)'>" & arrMembers(iCount).Name & "<BR>")
            End If
        Next
        If maxRows <> arrMembers.Count Then
            ' After the loop iCount equals maxRows, so the tag names the first member of the next
            ' page.
            sb.Append("<DIV style='COLOR: red' idx='" & CStr(CDbl(idxColl(0)) + 100) & "' tag='" & arrMembers(iCount).UniqueName & "' class=trigger onClick='changeFrame(event)'>Next</DIV>")
        End If
    End Sub


End Class

Public Class TData
    ''' <summary>
    ''' Opens the catalog that the connection string names. Returns Nothing when it cannot connect.
    ''' </summary>
    Public Function Init(ByVal strConnection As String) As ADOMD.Catalog
        Dim oCatalog As New ADOMD.Catalog
        Try
            ' Any exception from the assignment is absorbed, so callers learn of a failed
            ' connection only through the Nothing result.
            oCatalog.ActiveConnection = strConnection
        Catch ex As Exception
            Return Nothing
        End Try
        Return oCatalog
    End Function
End Class
