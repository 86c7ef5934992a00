''' <summary>
''' Writes a client script block that describes the dimensions of one OLAP cube, chosen by the srv,
''' db and cube request values. Page_PreRender opens an ADOMD catalog and walks the cube's
''' dimensions once. From that pass it builds the JavaScript arrays strLevels, strDims and dataList
''' and the strings strTime and strMeasures. It also writes a setDims function that copies the
''' comma-joined dimension unique names into the hDims field of the first form in the fraGrid frame.
''' </summary>
Public Class frmTree2
    Inherits System.Web.UI.Page

#Region " Web Form Designer Generated Code "

    'This call is required by the Web Form Designer.
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

    End Sub
    Protected WithEvents lstSlice As System.Web.UI.WebControls.ListBox
    Protected WithEvents lstDimentions As System.Web.UI.WebControls.ListBox
    Protected WithEvents lstColumns As System.Web.UI.WebControls.ListBox
    Protected WithEvents lstRows As System.Web.UI.WebControls.ListBox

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

    End Sub

    Private Sub Page_PreRender(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.PreRender
        Dim strConnection As String
        Dim strServer As String
        Dim strCatalog As String
        Dim strCube As String
        Dim catalog As New ADOMD.Catalog

        strServer = Request("srv")
        ' Underscores in the db and cube values stand for spaces, so "Sales_Cube" names the cube
        ' "Sales Cube"; that same name is then looked up in CubeDefs.
        strCatalog = Replace(Request("db"), "_", " ")
        strCube = Replace(Request("cube"), "_", " ")

        Dim ex As Exception
        ' If setting the connection fails, only the error text is written and no script is sent.
        Try
            ' Open a new connection to the OLAP database.
            catalog.ActiveConnection = "Provider=MSOLAP.2;Data Source=" & QuoteConnValue(strServer) & ";Initial Catalog=" & QuoteConnValue(strCatalog) & ";"

        Catch ex
            ' Exit if any errors on connection.
            Response.Write(ex.Message)
            Exit Sub
        End Try

        Dim strTemp As String = ""

        strTemp &= "<SCRIPT language=javascript>" & vbCr
        ' The cube name comes from the request, so it passes through JsString before it is put
        ' inside the single-quoted literal.
        strTemp &= "  var strCube='" & JsString(strCube) & "';" & vbCr
        strTemp &= "  var strLevels = new Array();" & vbCr
        strTemp &= "  var strDims = new Array();" & vbCr


        Dim arrMain As New ArrayList

        Dim intCount As Integer
        Dim strUniqueNames As String = ""
        Dim strTime As String
        Dim strMeasures As String
        Dim strindex As String
        ' Each dimension's index is used for the strLevels, strDims and dataList entries, so
        ' entries at the same index describe the same dimension.
        For intCount = 0 To catalog.CubeDefs(strCube).Dimensions.Count - 1
            ' Each entry reads [Dimension].[first member of the first level of its first
            ' hierarchy] with a trailing comma inside the string.
            strTemp &= "  strLevels[" & intCount & "]='[" & catalog.CubeDefs(strCube).Dimensions(intCount).Name & "].[" & catalog.CubeDefs(strCube).Dimensions(intCount).Hierarchies(0).Levels(0).Members(0).Name & "],';" & vbCr
            strTemp &= "  strDims[" & intCount & "]='" & catalog.CubeDefs(strCube).Dimensions(intCount).Name & "';" & vbCr
            ' Entries are already quoted JavaScript literals such as '1=Time', so joining them
            ' with commas gives the Array arguments directly.
            arrMain.Add("'" & intCount.ToString & "=" & catalog.CubeDefs(strCube).Dimensions(intCount).Name & "'")

            If strUniqueNames = "" Then
                strUniqueNames = catalog.CubeDefs(strCube).Dimensions(intCount).UniqueName
            Else
                strUniqueNames &= "," & catalog.CubeDefs(strCube).Dimensions(intCount).UniqueName
            End If

            If catalog.CubeDefs(strCube).Dimensions(intCount).Properties("DIMENSION_TYPE").Value = 1 Then
                ' Only the first dimension with DIMENSION_TYPE 1 is kept; strTime starts as
                ' Nothing, which VB treats as equal to "".
                If strTime = "" Then
                    strTime = intCount.ToString & "=" & catalog.CubeDefs(strCube).Dimensions(intCount).Name
                End If
            End If

            ' Each later type-2 dimension overwrites this, so the last one wins.
            If catalog.CubeDefs(strCube).Dimensions(intCount).Properties("DIMENSION_TYPE").Value = 2 Then
                strMeasures = intCount.ToString & "=" & catalog.CubeDefs(strCube).Dimensions(intCount).Name
            End If

        Next

        ' Moves an entry whose name starts with Time to the front, e.g.
        ' '0=Product','1=Time','2=Store' becomes '1=Time','0=Product','2=Store'.
        For intCount = 0 To arrMain.Count - 1
            If Convert.ToString(arrMain(intCount)).IndexOf("=Time") <> -1 Then

                strindex = Convert.ToString(arrMain(intCount))

                arrMain.Remove(strindex)

                arrMain.Insert(0, strindex)
            End If

        Next

        ' Sized to the list so String.Join sees no empty slots; with no dimensions the bound is
        ' -1, the array is empty and dataList becomes new Array().
        Dim arr(arrMain.Count - 1) As String


        arrMain.CopyTo(arr)

        strTemp &= "  var dataList = new Array(" & String.Join(",", arr) & ");" & vbCr

        strTemp &= "  var strTime = '" & strTime & "';" & vbCr
        strTemp &= "  var strMeasures = '" & strMeasures & "';" & vbCr
        strTemp &= "function setDims(){ parent.frames['fraGrid'].document.forms[0].hDims.value = '" & strUniqueNames & "';}" & vbCr

        strTemp &= "</SCRIPT>" & vbCr

        Response.Write(strTemp)


    End Sub

    Private Shared Function JsString(ByVal value As String) As String
        If value Is Nothing Then Return ""
        Dim sb As New System.Text.StringBuilder
        For Each c As Char In value
            If AscW(c) < 32 OrElse c = "\"c OrElse c = "'"c OrElse c = """"c OrElse c = "<"c OrElse c = ">"c OrElse c = "&"c Then
                sb.Append("\u" & AscW(c).ToString("x4"))
            Else
                sb.Append(c)
            End If
        Next
        Return sb.ToString()
    End Function

End Class
