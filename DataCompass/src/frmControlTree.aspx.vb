Option Strict Off
Option Explicit On 

Imports System.Text
Imports ADOMD

Public Class frmControlTree
    Inherits System.Web.UI.Page

#Region " Web Form Designer Generated Code "
    Protected WithEvents lblTree As System.Web.UI.WebControls.Label
    Protected WithEvents dimension As System.Web.UI.HtmlControls.HtmlInputHidden
    ''' <summary>
    ''' Filled from the request in Page_Load and read by Page_PreRender, which runs afterwards.
    ''' </summary>
    Dim strServer, strDb, strCube As String
    Protected oConn As ADOMD.Catalog
    ''' <summary>
    ''' Index into the cube's Dimensions collection, taken from the "dimension" request value and
    ''' defaulting to 0.
    ''' </summary>
    Private iActiveDimension As Integer = 0
    ''' <summary>
    ''' Slot 0 holds the level member's index and slot 1 the child's index. They are joined with a
    ''' comma into the idx attribute of expandable rows.
    ''' </summary>
    Dim membersIdx(1) As String
    ''' <summary>
    ''' HTML is gathered here and moved into lblTree.Text in chunks, each time clearing the builder.
    ''' </summary>
    Private sb As New StringBuilder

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
        oConn = New ADOMD.Catalog
        Try
            Response.Write(" ")
            ' The Request indexer looks in the query string, form, cookies and server variables. A
            ' missing "srv" makes Replace throw, which sends control to the fallback below.
            strServer = Request("srv").Replace("\", "\\").ToString
            strDb = Replace(Request("db"), "_", " ").ToString
            strCube = Replace(Request("cube"), "_", " ").ToString
            oConn.ActiveConnection = "Provider=MSOLAP.2;Data Source=" & QuoteConnValue(strServer) & ";Initial Catalog=" & QuoteConnValue(strDb) & ";"
            Session("MDXConnectionString") = "Provider=MSOLAP.2;Data Source=" & QuoteConnValue(strServer) & ";Initial Catalog=" & QuoteConnValue(strDb) & ";"
            Session("Current_Cube") = strCube
        Catch ex As Exception
            ' The fallback reuses the connection string saved by an earlier successful request. If
            ' that also fails, the first error's message is written and the response ends.
            Try
                oConn.ActiveConnection = Session("MDXConnectionString").ToString
            Catch ex2 As Exception
                Response.Write(ex.Message)
                Response.End()
            End Try
        End Try
        ' CInt throws on a non-numeric value. Without a value, the hidden field is set to 0 so the
        ' page can post it back.
        If (Request("dimension") <> "") Then
            iActiveDimension = CInt(Request("dimension"))
        Else
            dimension.Value = iActiveDimension
        End If
    End Sub

    ''' <summary>
    ''' Writes one row per top-level member. The element id is its path with "." turned into "_" and
    ''' brackets, parentheses and spaces removed: "[Time].[Year].[1997]" becomes "Time_Year_1997".
    ''' Members with children get a trigger calling showBranch with that id. The member's children
    ''' are then rendered with the same path.
    ''' </summary>
    Private Sub builtNodewithLevels(ByVal hLevels As Members, ByVal strValue As String)
        Dim i As Int32
        Dim fullArgs, rootIdx As String
        For i = 0 To hLevels.Count - 1
            fullArgs = strValue & ".[" & hLevels(i).Name & "]"
            rootIdx = fullArgs
            membersIdx(0) = i.ToString
            rootIdx = rootIdx.Replace(".", "_")
            rootIdx = rootIdx.Replace("(", String.Empty)
            rootIdx = rootIdx.Replace(")", String.Empty)
            rootIdx = rootIdx.Replace("[", String.Empty)
            rootIdx = rootIdx.Replace("]", String.Empty)
            rootIdx = rootIdx.Replace(" ", String.Empty)
            If (hLevels(i).Children.Count > 0) Then
                sb.Append("<DIV class=trigger onclick=""showBranch('" & rootIdx & "');swapFolder('img" & rootIdx & "')""><table cellpadding=0 cellspacing=0 border=0><tr><td nowrap=true><IMG id=img" & rootIdx & " src='images2/addsymbol.gif' border=0><input type=checkbox id='root" & i.ToString & "' tag=""" & hLevels(i).UniqueName & """ onClick='boxChecked(event)'>" & hLevels(i).Name & "</td></tr></table></DIV>")
            Else
                sb.Append("<DIV class=trigger><table cellpadding=0 cellspacing=0 border=0><tr><td nowrap=true><IMG id=img" & rootIdx & " src='images2/dotsymbol.gif' border=0><input type=checkbox id='root" & i.ToString & "' tag=""" & hLevels(i).UniqueName & """ onClick='boxChecked(event)'> " & hLevels(i).Name & "</td></tr></table></DIV>")
            End If
            builtNodewithMembers(hLevels(i).Children, hLevels(i).Name, fullArgs)
        Next
    End Sub

    ''' <summary>
    ''' The third argument is the parent's full path, which is stripped exactly as in
    ''' builtNodewithLevels. The wrapping table therefore gets the id that the parent's showBranch
    ''' call targets.
    ''' </summary>
    Private Sub builtNodewithMembers(ByVal lMembers As Members, ByVal strValue As String, ByVal strName As String)
        Dim j As Int32
        Dim total As Int64
        Dim rootIdx As String
        If (lMembers.Count > 0) Then
            rootIdx = strName
            rootIdx = rootIdx.Replace(".", "_")
            rootIdx = rootIdx.Replace("(", String.Empty)
            rootIdx = rootIdx.Replace(")", String.Empty)
            rootIdx = rootIdx.Replace("[", String.Empty)
            rootIdx = rootIdx.Replace("]", String.Empty)
            rootIdx = rootIdx.Replace(" ", String.Empty)
            sb.Append("<table border=0 cellpadding=0 cellspacing=0 class=branch id='" & rootIdx & "'><tr><td nowrap=true>")
        End If
        ' Renders at most 100 children.
        If (lMembers.Count > 100) Then
            total = 100

        Else
            total = lMembers.Count
        End If
        For j = 0 To total - 1
            membersIdx(1) = j.ToString
            ' A child with its own children gets a changeFrame trigger instead of nested rows. The
            ' buffered HTML is moved into lblTree just before it is written.
            If (lMembers(j).Children.Count > 0) Then
                rootIdx = strName & ".[" & lMembers(j).Name & "]"
                rootIdx = rootIdx.Replace(".", "_")
                rootIdx = rootIdx.Replace("(", String.Empty)
                rootIdx = rootIdx.Replace(")", String.Empty)
                rootIdx = rootIdx.Replace("[", String.Empty)
                rootIdx = rootIdx.Replace("]", String.Empty)
                rootIdx = rootIdx.Replace(" ", String.Empty)
                lblTree.Text += sb.ToString
                Response.Flush()
                sb = sb.Remove(0, sb.Length)
                sb.Append("<DIV idx='" & String.Join(",", membersIdx) & "' tag='" & rootIdx & "' class=trigger onClick='changeFrame(event)'><IMG id=img" & rootIdx & " src='images2/addsymbol.gif' border=0><input type=checkbox tag=""" & lMembers(j).UniqueName & """ onClick='boxChecked(event)'> " & lMembers(j).Name & "</DIV>")
            Else
                sb.Append("<IMG src='images2/dotsymbol.gif'><input type=checkbox tag=""" & lMembers(j).UniqueName & """ onClick='boxChecked(event)'>" & lMembers(j).Name & "<BR>")
            End If
        Next
        If (lMembers.Count > 100) Then
            ' After the loop j equals 100, so the "Next" link carries idx 100 and the unique name
            ' of the 101st child.
            sb.Append("<DIV style='COLOR: red' idx='" & total & "' tag='" & lMembers(j).UniqueName & "' class=trigger onClick='changeFrame(event)'>Next</DIV>")
        End If
        If (lMembers.Count > 0) Then sb.Append("</td></tr></table>")
        lblTree.Text += sb.ToString
        Response.Flush()
        sb = sb.Remove(0, sb.Length)

    End Sub

    ''' <summary>
    ''' Builds the tree from the members of the first level of the first hierarchy in the chosen
    ''' dimension. The starting path is "[Dimension].[Level]".
    ''' </summary>
    Private Sub Page_PreRender(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.PreRender
        Dim tmpSets As Members
        tmpSets = oConn.CubeDefs(strCube).Dimensions(iActiveDimension).Hierarchies(0).Levels(0).Members

        builtNodewithLevels(tmpSets, "[" & oConn.CubeDefs(strCube).Dimensions(iActiveDimension).Name & "].[" & oConn.CubeDefs(strCube).Dimensions(iActiveDimension).Hierarchies(0).Levels(0).Name & "]")
        GC.Collect()
    End Sub

End Class
