Imports Microsoft.VisualBasic
Imports Microsoft.AnalysisServices.AdomdClient
Imports System.Web.UI.WebControls
Imports System.Web.UI
Imports System.Web.UI.HtmlControls
Imports System.Data.SqlClient
Imports System.Drawing
Imports System.Web
Imports System.Text
Imports System.IO
Imports ZalviRel
Imports Anthem

Partial Public Class frmMain
    Inherits System.Web.UI.Page
    ''' <summary>
    ''' Version text that the page markup can read. Page_PreRender fills it from
    ''' clsCommonLib.sgLocalVersion on every request, so it stays empty until that event has run.
    ''' </summary>
    Protected sVersion As String

    ''' <summary>
    ''' Runs on every request, including the Ajax callbacks it registers. It gates access before any
    ''' cube work: a request without Session("User_Name") is sent to Default.aspx, then the license
    ''' is checked, and last the user's saved display preferences are sent to the browser as a
    ''' script that calls setPreferences.
    ''' </summary>
    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        ' Both registrations happen during load so that browser script on this page can call the
        ' Ajax.AjaxMethod and Anthem.Method members below.
        Ajax.Utility.RegisterTypeForAjax(GetType(frmMain))
        Anthem.Manager.Register(Me)

        Dim obj As New clsCommonLib
        obj.ShowVersionNotification(Response)
        If Session("User_Name") Is Nothing Then
            ' Passing True ends the response here, so the preference query below never runs
            ' without a user name.
            Response.Redirect("Default.aspx", True)
        End If
        obj.ValidateLicense(Server, Response, CStr(Session("User_Name")), Session)

        Dim objDB As New clsDBConnect
        Dim dtPref As DataTable, sQuery As String = ""
        sQuery = "SELECT IsEmptyRow, IsEmptyCol, RoundToDecimal from ST_Preferences"
        ' Single quotes in the user name are doubled so the name stays inside the SQL string
        ' literal; O'Neil becomes O''Neil.
        sQuery += " WHERE CreatedBy='" & Replace(CStr(Session("User_Name")), "'", "''") & "'"
        objDB.Connect()
        dtPref = objDB.ExecQuery(sQuery, "Pref").Tables(0)
        objDB.DisConnect()
        ' With no saved row nothing is emitted and the client keeps its own defaults. A row of
        ' True, False, 3 produces a script whose eval runs setPreferences(true, false, 3).
        ' PreferenceOK returns a call of the same shape after a save.
        If dtPref.Rows.Count > 0 Then
            Me.lblScript.Text = "<script language='javascript'>" & _
                 "eval(""setPreferences(" & IIf(CBool(dtPref.Rows(0).Item(0)), "true", "false") & ", " & _
                 IIf(CBool(dtPref.Rows(0).Item(1)), "true", "false") & ", " & _
                 dtPref.Rows(0).Item(2) & ");"");" & _
                  "</script>"
        End If

    End Sub

    ''' <summary>
    ''' Builds the first level of a dimension's member tree as HTML. Each level-0 member from
    ''' getMembers, optionally limited to sUniqueHierarchy, becomes a one-row table with a checkbox.
    ''' A member with children also gets a clickable plus image that calls the client fetchMembers
    ''' with its level number, level and member unique names, dimension and caption. That call is
    ''' what leads to ShowLevelMembers for the next level down.
    ''' </summary>
    <Ajax.AjaxMethod(Ajax.HttpSessionStateRequirement.ReadWrite)> _
        Public Function LoadTopLevel(ByVal sSvr As String, ByVal sDB As String, ByVal sCube As String, ByVal sDimension As String, ByVal sUniqueHierarchy As String) As String
        Dim strInnerHtml As String = "", sAttr As String = ""
        ' Doubled backslashes in a named instance sent from script are collapsed, so "srv\\inst"
        ' reaches the connection as "srv\inst". The same replace comes before every
        ' clsDBConnection created in this page.
        Dim cdb As New clsDBConnection(sSvr.Replace("\\", "\"))
        Dim iChildCount As Integer = 0
        Dim dtMem As DataTable = cdb.getMembers(sDB, sCube, "[" & sDimension & "]", 0, Nothing, Nothing, Nothing, sUniqueHierarchy)
        Dim x As Integer
        For x = 0 To dtMem.Rows.Count - 1
            ' CHILDREN_CARDINALITY decides the row shape. Zero gives a leaf row with a blank
            ' spacer image; any other value gives the expandable row with the plus image.
            iChildCount = dtMem.Rows(x)("CHILDREN_CARDINALITY")
            ' Only the first member's checkbox gets id root0, which gives client script one fixed
            ' element to find in the returned fragment.
            If x = 0 Then
                sAttr = "id='root0'"
            Else
                sAttr = ""
            End If

            If iChildCount = 0 Then
                ' The unique name sits in a single-quoted tag attribute, so its single quotes are
                ' swapped for "!". For example, "[Cust].[O'Neil]" is stored as "[Cust].[O!Neil]".
                strInnerHtml += "<table cellspacing=0 cellpadding=0><tr><td><img height=""9"" src=""image/em.gif"" /></td><TD><input " & sAttr & _
                    " type='checkbox' tag='" & dtMem.Rows(x)("MEMBER_UNIQUE_NAME").ToString().Replace("'", "!") & "' onClick='cbChecked(event)' location='root'>&nbsp;" & _
                    dtMem.Rows(x)("MEMBER_CAPTION") & "</tD></TR></TABLE>"
            Else
                strInnerHtml += "<table cellspacing=0 cellpadding=0><tr><TD onclick=""javascript:fetchMembers(this," & dtMem.Rows(x)("LEVEL_NUMBER") & ",'" & dtMem.Rows(x)("LEVEL_UNIQUE_NAME") & "','" & dtMem.Rows(x)("MEMBER_UNIQUE_NAME") & _
                    "','" & sDimension & "','" & dtMem.Rows(x)("MEMBER_CAPTION") & "');""><img height=""9"" src=""image/add.gif"" /></TD><td><input " & sAttr & _
                    " type='checkbox' location='root' tag='" & dtMem.Rows(x)("MEMBER_UNIQUE_NAME").ToString().Replace("'", "!") & "' onClick='cbChecked(event)'></td><TD>" & dtMem.Rows(x)("MEMBER_CAPTION") & "</tD></TR></TABLE>"
            End If
        Next
        cdb.CloseConn()
        Return strInnerHtml
    End Function

    ''' <summary>
    ''' Returns the level under one member as a JavaScript statement rather than bare HTML:
    ''' showResult(id, html). The id is the caption with spaces turned into underscores, then "_"
    ''' and the level, so caption "North America" at level 2 gives "North_America_2". Rows follow
    ''' the same leaf and expandable rule as LoadTopLevel. Expandable rows call fetchMembers again,
    ''' so the tree grows by one level per callback.
    ''' </summary>
    <Ajax.AjaxMethod(Ajax.HttpSessionStateRequirement.ReadWrite)> _
    Public Function ShowLevelMembers(ByVal iLevel As Integer, ByVal sUniqueLevelName As String, ByVal sMemberUniqueName As String, ByVal sSvr As String, ByVal sDB As String, ByVal sCube As String, ByVal sDimension As String, ByVal sMemCAP As String) As String
        Dim strInnerHtml As String = ""
        Dim cdb As New clsDBConnection(sSvr.Replace("\\", "\"))
        Dim iChildCount As Integer = 0
        ' Passing the level number, level unique name, member unique name and "1" asks getMembers
        ' for members relative to the clicked member rather than for the dimension's top level.
        Dim dtMem As DataTable = cdb.getMembers(sDB, sCube, "[" & sDimension & "]", iLevel, sUniqueLevelName, sMemberUniqueName, "1", Nothing)
        Dim x As Integer
        strInnerHtml = "<table cellspacing=0 cellpadding=0>"
        For x = 0 To dtMem.Rows.Count - 1
            iChildCount = dtMem.Rows(x)("CHILDREN_CARDINALITY")
            If iChildCount = 0 Then
                strInnerHtml += "<tr><td><img height='9' src='image/em.gif' /></TD><TD><input type='checkbox' tag='" & dtMem.Rows(x)("MEMBER_UNIQUE_NAME").ToString().Replace("'", "!") & "' onClick='cbChecked(event)'>&nbsp;" & _
                    dtMem.Rows(x)("MEMBER_CAPTION") & "</tD></TR>"
            Else
                ' The whole fragment ends up inside a double-quoted JavaScript string in the
                ' returned showResult call. That is why this onclick is delimited with backticks
                ' and the other attributes use single quotes: a double quote here would close the
                ' string early.
                strInnerHtml += "<tr><TD onclick=`javascript:fetchMembers(this," & dtMem.Rows(x)("LEVEL_NUMBER") & ",'" & dtMem.Rows(x)("LEVEL_UNIQUE_NAME") & "','" & dtMem.Rows(x)("MEMBER_UNIQUE_NAME") & _
                    "','" & sDimension & "','" & dtMem.Rows(x)("MEMBER_CAPTION") & "');`><img height='9' src='image/add.gif' /></TD><td ><input type='checkbox' tag='" & dtMem.Rows(x)("MEMBER_UNIQUE_NAME").ToString().Replace("'", "!") & "' onClick='cbChecked(event)'></td><TD>" & dtMem.Rows(x)("MEMBER_CAPTION") & "</tD></TR>"
            End If
        Next
        strInnerHtml += "</table>"
        cdb.CloseConn()
        ' Example return for caption "Europe" at level 1: showResult("Europe_1","<table
        ' ...>...</table>");
        Return "showResult(""" & sMemCAP.Replace(" ", "_") & "_" & iLevel & """,""" & strInnerHtml & """);"
    End Function

    ''' <summary>
    ''' Writes the script block that seeds the client with the cube's connection names and
    ''' per-dimension arrays before the page body renders. The query string "id" carries the server,
    ''' database, cube and an as-of label. For every dimension of that cube, its default level
    ''' string goes into strLevels and strResetLevels, and its unique name goes into the hidden
    ''' field hDims. CreateGrid and AddDimLevel later use hDims as their list of dimension roots.
    ''' reloadDIM builds the same arrays when a saved analysis is opened.
    ''' </summary>
    Private Sub Page_PreRender(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.PreRender
        sVersion = clsCommonLib.sgLocalVersion
        Dim cdb As ZalviRel.clsDBConnection
        Dim alDims As ArrayList
        Dim dtDimensions As DataTable
        Dim i As Integer
        Dim arMembers() As String
        Dim arDims() As String
        Dim sSQLDims As String
        Dim sTimeDimID As String = ""
        Dim sMeasureDimID As String = ""
        Dim skey As String
        Dim sDim As String
        Dim strSQL As String = ""
        Dim sMeasureDimension As String = ""
        Dim sTimeDimension As String = ""
        Dim sSvr As String
        Dim sDB As String
        Dim sCube As String

        sTimeDimension = ""
        Dim arQuery() As String
        Dim arKey() As String
        Dim sTempQuery As String
        Try
            ' The id parameter holds Base64 of ASCII text. A missing or malformed value falls back
            ' to an empty string, which fails the four-part check below and leaves sSvr, sDB and
            ' sCube unset.
            sTempQuery = System.Text.Encoding.ASCII.GetString(Convert.FromBase64String(Request.QueryString("id")))
        Catch ex As Exception
            sTempQuery = ""
        End Try
        arQuery = sTempQuery.Split("&")

        ' Only the text after "=" in each part is used and the keys are ignored, so the parts must
        ' come in this order: server, database, cube, label. For example
        ' "s=Srv1&d=Sales&c=Orders&u=Q1" gives server Srv1, database Sales, cube Orders and the
        ' label "As Of Q1".
        If arQuery.Length = 4 Then
            arKey = arQuery(0).Split("=")
            If arKey.Length = 2 Then
                sSvr = arKey(1)
            End If
            arKey = arQuery(1).Split("=")
            If arKey.Length = 2 Then
                sDB = arKey(1)
            End If
            arKey = arQuery(2).Split("=")
            If arKey.Length = 2 Then
                sCube = arKey(1)
            End If
            arKey = arQuery(3).Split("=")
            If arKey.Length = 2 Then
                ' The label text is HTML-encoded because it comes straight from the query string.
                lblUpdateDate.Text = "As Of " + Server.HtmlEncode(arKey(1))
            End If
        End If

        cdb = New ZalviRel.clsDBConnection(sSvr.Replace("\\", "\"))
        dtDimensions = cdb.getDimensions(sDB, sCube)
        sSQLDims = ""
        ' These globals are declared with var here; reloadDIM later reassigns the same names
        ' without var. JavaScriptStringEncode keeps quotes and backslashes in the names from
        ' breaking the single-quoted literals.
        sSQLDims = sSQLDims & "<SCRIPT language=javascript>" & vbCr & _
                     "  var strCube='" & HttpUtility.JavaScriptStringEncode(sCube.Replace("\\", "\")) & "';" & vbCr & _
                     "  var strSvr='" & HttpUtility.JavaScriptStringEncode(sSvr.Replace("\\", "\")) & "';" & vbCr & _
                     "  var strDB='" & HttpUtility.JavaScriptStringEncode(sDB.Replace("\\", "\")) & "';" & vbCr & _
                     "  var strLevels = new Array();" & vbCr & _
                     "  var strResetLevels = new Array();" & vbCr & _
                     "  var strDims = new Array();" & vbCr

        alDims = New ArrayList
        skey = ""
        ' For each dimension row i this fills client arrays that share the index i. strLevels[i]
        ' and strResetLevels[i] start out equal, and strDims[i] holds the name from column 3. A
        ' quoted "i=name" item goes into alDims, and column 4 is appended to skey, so the order of
        ' hDims matches these indexes.
        For i = 0 To dtDimensions.Rows.Count - 1
            sDim = dtDimensions.Rows(i)(3)
            Try
                ' Each entry is the column 4 value, a dot, then the column 8 value of the first
                ' level-0 member in brackets, then a comma. For example, "[Time]" with member
                ' value "Year" gives strLevels[0]='[Time].[Year],';. The trailing comma matches
                ' the comma-terminated lists that CreateGrid later writes into strLevels.
                sSQLDims += "  strLevels[" & i & "]='" & dtDimensions.Rows(i)(4) & ".[" & cdb.getMembers(sDB, sCube, "[" & sDim & "]", 0, Nothing, Nothing, Nothing, Nothing).Rows(0)(8) & "],';" & vbCr
                sSQLDims += "  strResetLevels[" & i & "]='" & dtDimensions.Rows(i)(4) & ".[" & cdb.getMembers(sDB, sCube, "[" & sDim & "]", 0, Nothing, Nothing, Nothing, Nothing).Rows(0)(8) & "],';" & vbCr
            Catch ex As Exception
                ' If the member lookup fails for one dimension, the whole page stops. Only that
                ' dimension's name is written, the response ends, and nothing after this loop
                ' runs.
                Response.Write(sDim)
                Response.End()
            End Try
            sSQLDims = sSQLDims + "  strDims[" & i & "]='" & sDim & "';" & vbCr
            alDims.Add("'" & i.ToString() & "=" & dtDimensions.Rows(i)(3) + "'")
            If skey = "" Then
                skey = dtDimensions.Rows(i)(4)
            Else
                skey = skey + "," + dtDimensions.Rows(i)(4)
            End If
            ' Column 8 picks out two special dimensions. A value of 1 sets sTimeDimID, but only
            ' for the first such row. A value of 2 sets sMeasureDimID, and a later match
            ' overwrites an earlier one. Both are stored as "index=name", for example "2=Time".
            If dtDimensions.Rows(i)(8) = 1 Then
                If sTimeDimID = "" Then sTimeDimID = i.ToString() & "=" & sDim
            End If
            If dtDimensions.Rows(i)(8) = 2 Then
                sMeasureDimID = i.ToString() & "=" & sDim
            End If

        Next

        Dim sTemp As String
        ' Moves every item containing "=Time" to the front, so the client's dataList starts with
        ' it. For example, '0=Measures','1=Time','2=Product' becomes
        ' '1=Time','0=Measures','2=Product', and the index inside each item still points at the
        ' original dimension position. Removing and reinserting while counting forward skips
        ' nothing, because the move only pushes already-checked items back one place.
        For i = 0 To alDims.Count - 1
            If Convert.ToString(alDims(i)).IndexOf("=Time") <> -1 Then
                sTemp = Convert.ToString(alDims(i))
                alDims.Remove(sTemp)
                alDims.Insert(0, sTemp)
            End If
        Next

        ' Each item already carries its own quotes, so String.Join yields new
        ' Array('1=Time','0=Measures',...) directly.
        Dim arrItems(alDims.Count - 1) As String
        alDims.CopyTo(arrItems)
        sSQLDims = sSQLDims & "  var dataList = new Array(" & String.Join(",", arrItems) & ");" & vbCr
        sSQLDims = sSQLDims & "  var strTime = '" & sTimeDimID & "';" & vbCr
        sSQLDims = sSQLDims & "  var strMeasures = '" & sMeasureDimID & "';" & vbCr

        ' hDims receives the comma list of column 4 values in dimension order. CreateGrid splits
        ' it back into arrDims, so its strLevels indexes line up with these rows.
        Me.hDims.Value = skey

        sSQLDims = sSQLDims & "</SCRIPT>" & vbCr

        ' Writing during PreRender places the script ahead of the page's rendered markup, so the
        ' variables exist before any page script that reads them.
        Response.Write(sSQLDims)
        cdb.CloseConn()

    End Sub

    ''' <summary>
    ''' Rebuilds the client state for a saved analysis and returns it as script text for the page to
    ''' run. It first repeats Page_PreRender's dimension arrays as plain assignments. It then
    ''' restores the saved query, hierarchy, clause strings and axis text fields, and calls cAll on
    ''' the five layout tables. Open_File feeds it the twelve lines written by saveAnalysisOK, in
    ''' the same order. Any failure returns the exception message and stack trace text instead of
    ''' the script.
    ''' </summary>
    <Ajax.AjaxMethod(Ajax.HttpSessionStateRequirement.ReadWrite)> _
    Public Function reloadDIM(ByVal strSvr As String, ByVal strDB As String, ByVal strCube As String, ByVal strMDX As String, ByVal strCols As String, ByVal strRows As String, ByVal strSlics As String, ByVal strLevs As String, ByVal strDimText As String, ByVal iHierarchy As String, ByVal strAddCls As String, ByVal strWithCls As String) As String
        Dim cdb As New clsDBConnection(strSvr.Replace("\\", "\"))
        Try
            Dim alDims As ArrayList
            Dim dtDimensions As DataTable
            Dim i As Integer
            Dim arMembers() As String
            Dim arDims() As String
            Dim sSQLDims As String
            Dim sTimeDimID As String = ""
            Dim sMeasureDimID As String = ""
            Dim skey As String
            Dim sDim As String


            sTimeDimID = ""
            sMeasureDimID = ""
            dtDimensions = cdb.getDimensions(strDB, strCube)
            sSQLDims = ""
            sSQLDims = sSQLDims & "  strCube='" & HttpUtility.JavaScriptStringEncode(strCube) & "';" & vbCr & _
                         "  strSvr='" & HttpUtility.JavaScriptStringEncode(strSvr) & "';" & vbCr & _
                         "  strDB='" & HttpUtility.JavaScriptStringEncode(strDB) & "';" & vbCr & _
                         "  strLevels = new Array();" & vbCr & _
                         "  strResetLevels = new Array();" & vbCr & _
                         "  strDims = new Array();" & vbCr

            alDims = New ArrayList
            skey = ""
            For i = 0 To dtDimensions.Rows.Count - 1
                sDim = dtDimensions.Rows(i)(3)
                ' Unlike Page_PreRender, a failing member lookup is ignored here. That dimension
                ' gets no strLevels or strResetLevels entry, but strDims and the other lists still
                ' include it.
                Try

                    sSQLDims += "  strLevels[" & i & "]='" & dtDimensions.Rows(i)(4) & ".[" & cdb.getMembers(strDB, strCube, "[" & sDim & "]", 0, Nothing, Nothing, Nothing, Nothing).Rows(0)(8) & "],';" & vbCr
                    sSQLDims += "  strResetLevels[" & i & "]='" & dtDimensions.Rows(i)(4) & ".[" & cdb.getMembers(strDB, strCube, "[" & sDim & "]", 0, Nothing, Nothing, Nothing, Nothing).Rows(0)(8) & "],';" & vbCr

                Catch ex As Exception

                End Try

                sSQLDims = sSQLDims + "  strDims[" & i & "]='" & sDim & "';" & vbCr
                alDims.Add("'" & i.ToString() & "=" & dtDimensions.Rows(i)(3) + "'")

                If skey = "" Then
                    skey = dtDimensions.Rows(i)(4)
                Else
                    skey = skey + "," + dtDimensions.Rows(i)(4)
                End If

                If dtDimensions.Rows(i)(8) = 1 Then
                    If sTimeDimID = "" Then sTimeDimID = i.ToString() & "=" & sDim
                End If
                If dtDimensions.Rows(i)(8) = 2 Then
                    sMeasureDimID = i.ToString() & "=" & sDim
                End If
            Next

            Dim sTemp As String
            For i = 0 To alDims.Count - 1
                If Convert.ToString(alDims(i)).IndexOf("=Time") <> -1 Then
                    sTemp = Convert.ToString(alDims(i))
                    alDims.Remove(sTemp)
                    alDims.Insert(0, sTemp)
                End If
            Next

            Dim arrItems(alDims.Count - 1) As String
            alDims.CopyTo(arrItems)

            sSQLDims = sSQLDims & "  dataList = new Array(" & String.Join(",", arrItems) & ");" & vbCr
            sSQLDims = sSQLDims & "  strTime = '" & sTimeDimID & "';" & vbCr
            sSQLDims = sSQLDims & "  strMeasures = '" & sMeasureDimID & "';" & vbCr

            ' The hidden field is set in the browser directly, because this runs in a callback and
            ' the server control's value cannot be changed from here.
            sSQLDims = sSQLDims & "document.getElementById(""hDims"").value = '" & skey & "';" & vbCr

            ' The saved query and the two clause strings go into double-quoted literals, and the
            ' axis values into single-quoted ones, exactly as received. The names above and the
            ' level text below pass through JavaScriptStringEncode.
            sSQLDims = sSQLDims & " strMdx = """ & strMDX & """;" & vbCr
            sSQLDims = sSQLDims & " iHierarchy = '" & iHierarchy & "';" & vbCr
            sSQLDims = sSQLDims & " sTDimension = '" & strDimText & "';" & vbCr
            sSQLDims = sSQLDims & " jsAddCls = """ & strAddCls & """;" & vbCr
            sSQLDims = sSQLDims & " jsWithCls = """ & strWithCls & """;" & vbCr
            ' Statement order is the run order in the browser. The five cAll calls on the layout
            ' tables run before txtCols, txtRows, txtSlic, txtActiveDimension and curTDimension
            ' are assigned.
            sSQLDims = sSQLDims & " cAll(TableSrc);" & vbCr
            sSQLDims = sSQLDims & " cAll(TableMsr);" & vbCr
            sSQLDims = sSQLDims & " cAll(TableRow);" & vbCr
            sSQLDims = sSQLDims & " cAll(TableCol);" & vbCr
            sSQLDims = sSQLDims & " cAll(TableSlice);" & vbCr
            sSQLDims = sSQLDims & " document.getElementById(""txtCols"").value = '" & strCols & "';" & vbCr
            sSQLDims = sSQLDims & " document.getElementById(""txtRows"").value = '" & strRows & "';" & vbCr
            sSQLDims = sSQLDims & " document.getElementById(""txtSlic"").value = '" & strSlics & "';" & vbCr
            sSQLDims = sSQLDims & " document.getElementById(""txtActiveDimension"").value = '" & HttpUtility.JavaScriptStringEncode(strLevs) & "';" & vbCr
            sSQLDims = sSQLDims & " curTDimension = '" & HttpUtility.JavaScriptStringEncode(strLevs) & "';" & vbCr

            cdb.CloseConn()
            Return sSQLDims
        Catch ex As Exception
            cdb.CloseConn()
            Return ex.Message + ex.StackTrace
        End Try
    End Function
    ''' <summary>
    ''' Rebuilds a single strLevels entry after the user switches hierarchy; sID is the client array
    ''' index. The entry is sUniqueHierarchy plus the column 8 value of that hierarchy's first
    ''' level-0 member, in the same "prefix.[value]," shape as Page_PreRender. If no member comes
    ''' back, Rows(0) throws and the callback fails.
    ''' </summary>
    <Ajax.AjaxMethod(Ajax.HttpSessionStateRequirement.ReadWrite)> _
    Public Function RefreshDIM(ByVal strSvr As String, ByVal strDB As String, ByVal strCube As String, ByVal strDimension As String, ByVal sUniqueHierarchy As String, ByVal sID As String) As String
        Dim skey As String = ""
        Dim sDim As String = ""
        Dim cdb As New clsDBConnection(strSvr.Replace("\\", "\"))
        Dim sSQLLevels As String = ""
        sSQLLevels = sSQLLevels & "  strLevels[" & sID & "]='" & sUniqueHierarchy & ".[" & cdb.getMembers(strDB, strCube, "[" & strDimension & "]", 0, Nothing, Nothing, Nothing, sUniqueHierarchy).Rows(0)(8) & "],';" & vbCr
        cdb.CloseConn()
        Return sSQLLevels
    End Function

    ''' <summary>
    ''' Returns one dimension's hierarchy table unchanged to the calling script.
    ''' </summary>
    <Ajax.AjaxMethod(Ajax.HttpSessionStateRequirement.ReadWrite)> _
    Public Function loadHierarchies(ByVal strSvr As String, ByVal strDB As String, ByVal strCube As String, ByVal strDimension As String) As DataTable
        Dim cdb As New clsDBConnection(strSvr.Replace("\\", "\"))
        Dim dt As DataTable = cdb.getHierarchies(strDB, strCube, "[" & strDimension & "]")
        cdb.CloseConn()
        Return dt
    End Function

    ''' <summary>
    ''' Rewrites the current MDX for one drill click, then renders it through LoadGrid. sDrillNum is
    ''' the position that MakeRowCaption or MakeColCaption put into the drill link, and it picks
    ''' which brace group to change. That group's text is replaced everywhere in the lowercased
    ''' query by the member's .children (drill down) or .Parent (drill up). "down" and "up" come
    ''' from row captions, "down2" and "up2" from column headers. Returns the grid HTML, the grid
    ''' script plus a LoadTreeState call, and the rewritten query.
    ''' </summary>
    <Ajax.AjaxMethod(Ajax.HttpSessionStateRequirement.ReadWrite)> _
    Public Function LoadGridPre(ByVal sServer As String, ByVal sDB As String, ByVal sCube As String, ByVal strQuery As String, ByVal sDrillAction As String, ByVal sDrillDim As String, ByVal sDrillNum As String, ByVal hDims As String, ByVal txtTotal As String) As String()

        Dim arrRes(2) As String
        Dim arrData() As String
        Dim scallTree As String = ""
        ReDim arrData(1)

        If sDrillAction = "down" Then

            Dim strselect As String = strQuery.ToLower
            Dim strRefDim As String = sDrillDim.ToLower + ".children"
            Dim sDimList As String = ""
            Dim idrillNum As Integer = CInt(sDrillNum)
            Dim arDims() As String
            ' Strings.Right with length Len minus IndexOf keeps the text from "on columns,"
            ' onward. Splitting on "{" leaves the text before the first brace in element 0, so
            ' drill number 1 is the first row set. Example: "select {[m].[s]} on columns,
            ' {[t].[2004]} on rows from [c]" with number 1 gives sDimList "[t].[2004]". Drilling
            ' down on [t].[2004] then yields "... {[t].[2004].children} on rows from [c]".
            strselect = Strings.Right(strselect, Len(strselect) - strselect.IndexOf("on columns,"))


            arDims = strselect.Split("{")
            sDimList = Strings.Left(arDims(idrillNum), arDims(idrillNum).IndexOf("}"))
            ' The replacement hits every occurrence of the set text, and the query stays entirely
            ' lowercase from this point on.
            strQuery = strQuery.ToLower.Replace(sDimList, strRefDim)
            sDrillAction = ""

            ' Row drills ask for LoadTreeState(1) and column drills for LoadTreeState(0). The call
            ' is appended to the script part of the result, so it runs after the grid script.
            scallTree = "LoadTreeState(1);"
        ElseIf sDrillAction = "down2" Then
            ' accomodating analyze - crossjoin
            Dim strselect As String = ""
            ' For column drills the search starts at "select crossjoin" when it is present, so any
            ' text before it is not counted. The text is then cut before "on columns,". Element 0
            ' of the split is again the text before the first brace, which matches the j + 1
            ' numbering that MakeColCaption writes into its links.
            If strQuery.ToLower.IndexOf("select crossjoin") >= 0 Then
                strselect = strQuery.ToLower.Substring(strQuery.ToLower.IndexOf("select crossjoin"))
            Else
                strselect = strQuery.ToLower
            End If

            Dim strRefDim As String = sDrillDim.ToLower + ".children"
            Dim sDimList As String = ""
            Dim idrillNum As Integer = CInt(sDrillNum)
            Dim arDims() As String

            strselect = Strings.Left(strselect, strselect.IndexOf("on columns,"))

            arDims = strselect.Split("{")
            sDimList = Strings.Left(arDims(idrillNum), arDims(idrillNum).IndexOf("}"))
            strQuery = strQuery.ToLower.Replace(sDimList, strRefDim)
            scallTree = "LoadTreeState(0);"
        ElseIf sDrillAction = "up" Then

            Dim strselect As String = strQuery.ToLower
            Dim strRefDim As String = sDrillDim.ToLower + ".Parent"
            Dim sDimList As String = ""
            Dim idrillNum As Integer = CInt(sDrillNum)
            Dim arDims() As String
            strselect = Strings.Right(strselect, Len(strselect) - strselect.IndexOf("on columns,"))


            arDims = strselect.Split("{")
            sDimList = Strings.Left(arDims(idrillNum), arDims(idrillNum).IndexOf("}"))
            strQuery = strQuery.ToLower.Replace(sDimList, strRefDim)
            sDrillAction = ""

            scallTree = "LoadTreeState(1);"

        ElseIf sDrillAction = "up2" Then
            Dim strselect As String = ""
            If strQuery.ToLower.IndexOf("select crossjoin") >= 0 Then
                strselect = strQuery.ToLower.Substring(strQuery.ToLower.IndexOf("select crossjoin"))
            Else
                strselect = strQuery.ToLower
            End If

            Dim strRefDim As String = sDrillDim.ToLower + ".Parent"
            Dim sDimList As String = ""
            Dim idrillNum As Integer = CInt(sDrillNum)
            Dim arDims() As String
            strselect = Strings.Left(strselect, strselect.IndexOf("on columns,"))


            arDims = strselect.Split("{")
            sDimList = Strings.Left(arDims(idrillNum), arDims(idrillNum).IndexOf("}"))
            strQuery = strQuery.ToLower.Replace(sDimList, strRefDim)
            scallTree = "LoadTreeState(0);"
        End If

        ' All four branches end up here. Any other action value, including an empty one, renders
        ' strQuery unchanged and adds no tree call.
        arrData = LoadGrid(sServer, sDB, sCube, strQuery, hDims, txtTotal)

        arrRes(0) = arrData(0)
        arrRes(1) = arrData(1) + vbCr + scallTree
        arrRes(2) = strQuery
        Return arrRes
    End Function

    ''' <summary>
    ''' Runs an MDX query against the OLAP server and renders it with CreateGrid. txtTotal selects
    ''' totals: "0" none, "1" row totals, "2" column totals, "3" both, and any other value leaves
    ''' both off. The result is always a pair. It holds either the grid HTML and script, or two
    ''' empty strings when the query is empty or lacks "on columns" or "on rows", or an error
    ''' message and stack trace in the first slot.
    ''' </summary>
    <Ajax.AjaxMethod(Ajax.HttpSessionStateRequirement.ReadWrite)> _
    Public Function LoadGrid(ByVal sServer As String, ByVal sDB As String, ByVal sCube As String, ByVal sMDX As String, ByVal hDims As String, ByVal txtTotal As String) As String()
        Dim blnRowTotal As Boolean = False
        Dim blnColTotal As Boolean = False
        Dim cstMDX As CellSet
        Dim catMDX As AdomdConnection
        Dim cmd As AdomdCommand
        Dim strChild As String = ""

        Dim arrGrid(1) As String

        ' A connection is opened per call and closed in Finally, so nothing is held between
        ' callbacks.
        catMDX = New AdomdConnection("Provider=MSOLAP;Data Source=" & QuoteConnValue(sServer) & ";Initial Catalog=" & QuoteConnValue(sDB) & ";")
        Try
            catMDX.Open()
            ' CREATING THE GRID
            If txtTotal = "0" Then
                blnRowTotal = False
                blnColTotal = False
            ElseIf txtTotal = "1" Then
                blnRowTotal = True
                blnColTotal = False
            ElseIf txtTotal = "2" Then
                blnRowTotal = False
                blnColTotal = True
            ElseIf txtTotal = "3" Then
                blnRowTotal = True
                blnColTotal = True
            End If

            If sMDX <> "" Then
                ' Both axis keywords are searched in lowercase, so any casing in the query passes.
                ' A query with only a column axis is never executed.
                If (sMDX.ToLower.IndexOf("on columns") <> -1) And (sMDX.ToLower.IndexOf("on rows") <> -1) Then

                    cmd = catMDX.CreateCommand
                    cmd.CommandText = sMDX
                    cstMDX = cmd.ExecuteCellSet

                    ReDim arrGrid(1)


                    ' CreateGrid returns {html, script}; LoadGridPre copies these into the first
                    ' two slots of its own result.
                    arrGrid = CreateGrid(catMDX, cstMDX, blnRowTotal, blnColTotal, hDims)
                    cstMDX = Nothing
                    Return arrGrid
                Else
                    Dim strs(1) As String
                    strs(0) = ""
                    strs(1) = ""
                    Return strs
                End If
            End If
        Catch ex As Exception
            Dim strs(1) As String
            strs(0) = ex.Message + ex.StackTrace
            strs(1) = ""
            Return strs
        Finally
            catMDX.Close()
        End Try
        catMDX.Close()
        arrGrid(0) = ""
        arrGrid(1) = ""
        Return arrGrid
    End Function

    ''' <summary>
    ''' Reports whether any column name contains colName, ignoring case. Because this is a substring
    ''' test, "Sales" also matches "[Measures].[Sales Amount]". A table with no columns gives False.
    ''' </summary>
    Function checkExist(ByRef dt As DataTable, ByVal colName As String) As Boolean


        If dt.Columns.Count > 0 Then
            Dim i As Integer

            For i = 0 To dt.Columns.Count - 1
                If dt.Columns(i).ColumnName.ToLower.IndexOf(colName.ToLower) >= 0 Then
                    Return True
                End If
            Next

            Return False
        Else
            Return False
        End If

    End Function

    ''' <summary>
    ''' Turns a two-axis CellSet into the HTML grid plus a script that updates strLevels. Axis 0
    ''' (columns) supplies the header rows, one per hierarchy; axis 1 (rows) supplies the leading
    ''' caption columns; cells are read as Item(column, row). While captions are built,
    ''' MakeRowCaption and MakeColCaption record each member's unique name per dimension in
    ''' arrGridCap through AddDimLevel, using hDims as the roots. Returns {html, script}, or Nothing
    ''' if the axes cannot be read.
    ''' </summary>
    Function CreateGrid(ByVal catMDX As AdomdConnection, ByVal cstMDX As CellSet, ByVal blnRowTotal As Boolean, ByVal blnColTotal As Boolean, ByVal hDims As String) As String()
        Dim strGrid As String
        Dim lngValue As Double
        Dim strVerify As String
        Dim dblColTotal() As Double
        Dim dblRowTotal As Double
        Dim dblGTotal As Double
        Dim i As Integer
        Dim j As Integer
        Dim k As Integer
        Dim x As Integer
        Dim lngIndent As Integer
        Dim strCaption As String
        Dim lngLevel As Integer
        Dim strUniqueName As String
        Dim blnChildren As Boolean
        Dim strTemp As String
        Dim iCols As Integer
        Dim iRows As Integer
        Dim intTotalCol As Integer
        Dim intRowHeaders As Integer
        Dim intColHeaders As Integer
        Dim k2, row, col, i2 As Integer
        Dim strArrows As String

        Dim arrGridCap() As String
        Dim arrHeader() As String
        ' hDims is the comma list written by Page_PreRender or reloadDIM, so index x of arrGridCap
        ' lines up with client strLevels index x.
        Dim arrDims() As String = hDims.Split(",")
        ReDim arrGridCap(arrDims.Length - 1)

        Dim arrCaption(1) As String
        Dim strOnLoadScript As String = ""
        lngValue = 0
        dblGTotal = 0


        Try
            ' intRowHeaders counts header rows (column-axis hierarchies, minus one) and
            ' intColHeaders counts caption columns (row-axis hierarchies, minus one). For example,
            ' Measures on columns with Year and Quarter on rows gives intRowHeaders 0 and
            ' intColHeaders 1.
            intRowHeaders = cstMDX.Axes(0).Set.Hierarchies.Count - 1
            intColHeaders = cstMDX.Axes(1).Set.Hierarchies.Count - 1
            iCols = cstMDX.Axes(0).Positions.Count - 1
            iRows = cstMDX.Axes(1).Positions.Count - 1
        Catch ex As Exception
            Return Nothing
        End Try

        ' With no column positions, dblColTotal still gets one slot so that the array exists.
        If iCols >= 0 Then
            ReDim dblColTotal(iCols)
        Else
            ReDim dblColTotal(0)
        End If
        strGrid = strGrid & "<Table border=""0"" cellspacing=""1"" cellpadding=""1"" bgcolor=""#666666"">"

        dblRowTotal = 0

        ' Each header row starts with blank cells above the row-caption columns, one per row-axis
        ' hierarchy.
        For j = 0 To intRowHeaders
            strGrid = strGrid & "<TR>"

            For k = 0 To intColHeaders
                strGrid = strGrid & "<TD  bgcolor=""#FFFFFF"">&nbsp;</TD>"
            Next

            ' The innermost header row shows each column's caption separately. Outer header rows
            ' merge runs of equal captions into one cell with a colspan.
            If j = intRowHeaders Then
                For k = 0 To iCols
                    strGrid = strGrid & "<TH class=""tblhead"" nowrap>"
                    strGrid = strGrid & MakeColCaption(cstMDX.Axes(0).Positions(k).Members(j).LevelDepth, cstMDX.Axes(0).Positions(k).Members(j).Caption, cstMDX.Axes(0).Positions(k).Members(j).UniqueName, (cstMDX.Axes(0).Positions(k).Members(j).ChildCount > 0), j, arrDims, arrGridCap)
                    strGrid = strGrid & "</TH>"
                Next
            Else
                k2 = 1
                strCaption = cstMDX.Axes(0).Positions(0).Members(j).Caption
                lngLevel = cstMDX.Axes(0).Positions(0).Members(j).LevelDepth
                strUniqueName = cstMDX.Axes(0).Positions(0).Members(j).UniqueName
                blnChildren = cstMDX.Axes(0).Positions(0).Members(j).ChildCount > 0
                strGrid = strGrid & "<TH nowrap class=""tblhead"""

                ' Walks positions 1 to iCols, comparing each with the caption of the open run.
                ' Example with captions A, B, B: position 1 differs and is not last, so
                ' "colspan=1>A" is closed and a run for B starts. Position 2 matches, k2 becomes
                ' 2, and since it is the last position it closes "colspan=2>B".
                For k = 1 To iCols
                    If strCaption = cstMDX.Axes(0).Positions(k).Members(j).Caption Then
                        k2 = k2 + 1
                        If k = iCols Then
                            strGrid = strGrid & " colspan=" & k2 & ">" & MakeColCaption(lngLevel, strCaption, strUniqueName, blnChildren, j, arrDims, arrGridCap) & "</TH>"
                        End If
                    Else
                        If k = iCols Then
                            strGrid = strGrid & " colspan=" & k2 & ">" & MakeColCaption(lngLevel, strCaption, strUniqueName, blnChildren, j, arrDims, arrGridCap) & "</TH><TH nowrap class=""tblhead"""
                            strCaption = cstMDX.Axes(0).Positions(k).Members(j).Caption
                            lngLevel = cstMDX.Axes(0).Positions(k).Members(j).LevelDepth
                            strUniqueName = cstMDX.Axes(0).Positions(k).Members(j).UniqueName
                            blnChildren = cstMDX.Axes(0).Positions(k).Members(j).ChildCount > 0
                            strGrid = strGrid & " colspan=" & k2 & ">" & MakeColCaption(lngLevel, strCaption, strUniqueName, blnChildren, j, arrDims, arrGridCap) & "</TH>"
                        Else
                            strGrid = strGrid & " colspan=" & k2 & ">" & MakeColCaption(lngLevel, strCaption, strUniqueName, blnChildren, j, arrDims, arrGridCap) & "</TH><TH nowrap class=""tblhead"""
                            k2 = 1
                            strCaption = cstMDX.Axes(0).Positions(k).Members(j).Caption
                            lngLevel = cstMDX.Axes(0).Positions(k).Members(j).LevelDepth
                            strUniqueName = cstMDX.Axes(0).Positions(k).Members(j).UniqueName
                            blnChildren = cstMDX.Axes(0).Positions(k).Members(j).ChildCount > 0
                        End If
                    End If
                Next
                ' A For loop that never runs leaves its variable at the start value, so k is still
                ' 1 only when iCols is 0. In that case the single open cell is closed here with
                ' colspan=1.
                If k = 1 Then
                    strGrid = strGrid & " colspan=" & k2 & ">" & MakeColCaption(lngLevel, strCaption, strUniqueName, blnChildren, j, arrDims, arrGridCap) & "</TH>"
                End If
            End If
            If blnRowTotal = True Then
                strGrid = strGrid & "<TH nowrap class=""tblhead"">Total</TH>"
            End If
            strGrid = strGrid & "</TR>"
        Next

        ' arrHeader holds one slot per outer row caption per row: intColHeaders times (iRows + 1).
        ' With 2 row hierarchies and 3 rows that is 1 × 3 = 3 slots, indexes 0 to 2.
        intTotalCol = 0
        For j = 1 To intColHeaders
            intTotalCol = intTotalCol + (iRows + 1)
        Next
        intTotalCol = intTotalCol - 1

        ReDim arrHeader(intTotalCol)
        col = 0
        For j = 0 To iRows
            row = 0
            strGrid = strGrid & "<TR>"
            ' The innermost row caption is always printed. Outer captions are stored in arrHeader
            ' in visiting order, so arrHeader(col - intColHeaders) is the same hierarchy on the
            ' previous row, and a repeated caption prints an empty cell instead. Example rows
            ' (2004,Q1), (2004,Q2), (2005,Q1): 2004 is printed, then a blank, then 2005.
            For k = 0 To intColHeaders
                If k = intColHeaders Then
                    MakeRowCaption("&nbsp;&nbsp;&nbsp;", strGrid, cstMDX.Axes(1).Positions(j).Members(k), row, arrDims, arrGridCap)
                Else

                    arrHeader(col) = cstMDX.Axes(1).Positions(j).Members(k).Caption

                    If col < intColHeaders Then
                        MakeRowCaption("&nbsp;&nbsp;&nbsp;", strGrid, cstMDX.Axes(1).Positions(j).Members(k), row, arrDims, arrGridCap)
                        col = col + 1
                    Else
                        If arrHeader(col) = arrHeader(col - intColHeaders) Then
                            ' row still advances on a blank cell, so later captions in the same
                            ' row keep the position number their drill link needs.
                            row = row + 1
                            strGrid = strGrid & "<TD bgcolor=""#FFFFFF"">&nbsp;</TD>"
                            col = col + 1
                        Else

                            MakeRowCaption("&nbsp;&nbsp;&nbsp;", strGrid, cstMDX.Axes(1).Positions(j).Members(k), row, arrDims, arrGridCap)
                            col = col + 1
                        End If
                    End If
                End If
            Next

            dblRowTotal = 0
            Dim strBGColor As String
            ' Measure_Exist is emptied before each row's cells. As a result, when First_Exception
            ' is set, this method always colors through Set_Color with position 0; with no first
            ' rule the cell gets the default color.
            Session("Measure_Exist") = ""
            For i = 0 To iCols
                'Check if formeasure
                Try
                    ' Any exception while choosing the color, such as a value Set_Color cannot
                    ' convert, falls back to Default_Color.
                    If Session("First_Exception") <> "" Then
                        If Session("Measure_Exist") <> "" Then
                            'Handle same measure
                            Dim strMeasureAxis As String
                            Dim iMeasurePosition As Integer
                            strMeasureAxis = Session("Measure_Exist")
                            iMeasurePosition = Session("Measure_Position")
                            If strMeasureAxis = "row" Then
                                strBGColor = Set_Color(j + 1, "", cstMDX.Item(i, j).FormattedValue, iMeasurePosition)
                            ElseIf strMeasureAxis = "col" Then
                                strBGColor = Set_Color(j + 1, "", cstMDX.Item(i, j).FormattedValue, iMeasurePosition)
                            End If
                        Else
                            'Handle both copy
                            strBGColor = Set_Color(j + 1, "", cstMDX.Item(i, j).FormattedValue, 0)
                        End If
                    Else
                        strBGColor = Default_Color(j + 1)
                    End If
                Catch ex As Exception
                    strBGColor = Default_Color(j + 1)

                End Try
                strGrid = strGrid & "<TD align=right bgcolor="
                strGrid = strGrid & strBGColor
                strGrid = strGrid & " class=""tdtext2"" nowrap>&nbsp;&nbsp;&nbsp;"

                ' A cell with no formatted value is left blank instead of failing the whole grid.
                Try
                    strGrid = strGrid & cstMDX.Item(i, j).FormattedValue
                Catch ex As Exception

                End Try


                strGrid = strGrid & "&nbsp;&nbsp;&nbsp;</TD>"

                ' Totals add the raw Value and skip nulls, so a row holding 10, null and 5 sums to
                ' 15.
                If blnRowTotal = True Then
                    If cstMDX.Item(i, j).Value IsNot DBNull.Value Then dblRowTotal = dblRowTotal + CDbl(cstMDX.Item(i, j).Value)
                End If
                If blnColTotal = True Then
                    If cstMDX.Item(i, j).Value IsNot DBNull.Value Then dblColTotal(i) = dblColTotal(i) + CDbl(cstMDX.Item(i, j).Value)
                End If

                ' Records the first non-digit character of a string value, or the second when the
                ' value starts with "(". Display_Data runs the same step to prefix its totals;
                ' here, totals are formatted by the "$" test below.
                Try
                    If cstMDX.Item(i, j).Value.Chars(0) = "(" Then
                        'alternative color pattern
                        If IsNumeric(cstMDX.Item(i, j).Value.Chars(1)) Then
                            strVerify = ""
                        Else
                            strVerify = cstMDX.Item(i, j).Value.Chars(1)
                        End If
                    Else
                        If IsNumeric(cstMDX.Item(i, j).Value.Chars(0)) Then
                            strVerify = ""
                        Else
                            strVerify = cstMDX.Item(i, j).Value.Chars(0)
                        End If
                    End If
                Catch ex As Exception
                    strVerify = ""
                End Try
            Next


            If blnRowTotal = True Then
                ' Currency format is chosen when a "$" appears anywhere after the first character
                ' of the HTML built so far, for example in an earlier formatted cell. Then 1234.5
                ' is shown in currency format with two decimals; otherwise it shows as 1,234.50.
                strGrid = strGrid & "<td align=right class=""tdtext"" nowrap>&nbsp;&nbsp;&nbsp;" & IIf(strGrid.IndexOf("$") > 0, FormatCurrency(dblRowTotal, 2), FormatNumber(dblRowTotal, 2)) & "&nbsp;&nbsp;&nbsp;</td>"
                dblGTotal = dblGTotal + dblRowTotal
            End If
            strGrid = strGrid & "</TR>"
        Next

        ' The totals row spans the caption columns and prints each column sum. When row totals are
        ' also on, it adds the grand total of all row totals.
        If blnColTotal = True Then
            strGrid = strGrid & "<tr><td colspan=" & intColHeaders + 1 & " class=""tblhead"" nowrap>&nbsp;&nbsp;&nbsp;Total&nbsp;&nbsp;&nbsp;</td>"
            For i = LBound(dblColTotal) To UBound(dblColTotal)
                strGrid = strGrid & "<td align=right class=""tdtext"" nowrap>&nbsp;&nbsp;&nbsp;" & IIf(strGrid.IndexOf("$") > 0, FormatCurrency(dblColTotal(i), 2), FormatNumber(dblColTotal(i), 2)) & "&nbsp;&nbsp;&nbsp;</td>"
                dblColTotal(i) = 0
            Next
            If blnRowTotal = True Then
                strGrid = strGrid & "<td align=right bgcolor=""#FFFFFF"">&nbsp;&nbsp;&nbsp;" & IIf(strGrid.IndexOf("$") > 0, FormatCurrency(dblGTotal, 2), FormatNumber(dblGTotal, 2)) & "&nbsp;&nbsp;&nbsp;</td>"
            End If
            strGrid = strGrid & "</tr>"
            dblGTotal = 0
        End If

        strGrid = strGrid & "</Table>"

        'Run array to append
        strArrows = ""
        ' Each arrGridCap entry is the comma-terminated list AddDimLevel built. Splitting and
        ' rejoining drops pieces containing "|" and the empty piece after the final comma, then
        ' terminates the rest again, so "[a].[x],[a].[y]," stays "[a].[x],[a].[y],". No statement
        ' is written for an entry that ends up empty.
        For x = 0 To arrGridCap.Length - 1
            If arrGridCap(x) <> "" Then
                Dim arrTempDims() As String
                arrTempDims = arrGridCap(x).Split(",")
                arrGridCap(x) = ""


                For row = 0 To arrTempDims.Length - 1
                    If arrTempDims(row).ToLower.IndexOf("|") < 0 Then
                        If arrTempDims(row).LastIndexOf(",") = arrTempDims(row).Length - 1 Then
                            arrGridCap(x) = arrGridCap(x) + arrTempDims(row)
                        Else
                            arrGridCap(x) = arrGridCap(x) + arrTempDims(row) + ","
                        End If
                    End If
                Next


                If arrGridCap(x) <> "" Then
                    ' Single quotes in unique names are escaped because the list goes into a
                    ' single-quoted script literal.
                    strArrows = strArrows & "strLevels[" & x & "] = '" + arrGridCap(x).Replace("'", "\'") & "';" & vbCr
                End If
            End If
        Next


        arrCaption(0) = strGrid
        arrCaption(1) = strArrows

        Return arrCaption
    End Function

    ''' <summary>
    ''' Writes one row caption cell and registers its member. iCaptionCount is ByRef and is
    ''' incremented first, so the caller's counter yields the 1-based position within the row, which
    ''' becomes LoadGridPre's drill number. A member below the top level (LevelDepth &gt; 0) gets an
    ''' up-arrow link with action 'up'. A member with children has its caption wrapped in a 'down'
    ''' link.
    ''' </summary>
    Sub MakeRowCaption(ByVal strSpaces As String, ByRef strGrid As String, ByRef oMember As Member, ByRef iCaptionCount As Integer, ByVal arDimRoot() As String, ByRef arDimLevels() As String)

        Dim strTemp As String = ""

        iCaptionCount = iCaptionCount + 1

        strGrid = strGrid & "<TD class=""tblhead"" nowrap>" & strSpaces

        If oMember.LevelDepth > 0 Then
            strGrid &= "<A Href=""javascript:drill('" + oMember.UniqueName.Replace("'", "\'") + "'," & iCaptionCount & ",'up')""><Img src='image/arrow.gif' border=0 alt='Drill Up' class=""menuicon""></A>&nbsp;"
        End If

        If oMember.ChildCount > 0 Then
            strGrid &= "<A Href=""javascript:drill('" + oMember.UniqueName.Replace("'", "\'") + "'," & iCaptionCount & ",'down')""><span class=tblhead>"
            strTemp = "</span></A>"
        End If

        strGrid = strGrid + oMember.Caption & strTemp

        strGrid = strGrid & strSpaces & "</TD>"

        ' Every caption is registered, drillable or not, so strLevels covers every member shown on
        ' the rows.
        AddDimLevel(oMember.UniqueName, arDimRoot, arDimLevels)

    End Sub

    ''' <summary>
    ''' Column-header counterpart of MakeRowCaption. iCaptionCount arrives as the header row index j
    ''' and is passed by value, so the drill number is j + 1, matching the brace group that the
    ''' 'down2' and 'up2' branches of LoadGridPre select. The drill-down link wraps the caption
    ''' first and the up arrow is then put in front, so a member with both shows the arrow followed
    ''' by the linked caption.
    ''' </summary>
    Function MakeColCaption(ByVal iLastLevelDepth As Integer, ByVal sCaption As String, ByVal sUnique As String, ByVal bDrillable As Boolean, ByVal iCaptionCount As Integer, ByVal arDimRoot() As String, ByRef arDimLevels() As String) As String
        iCaptionCount = iCaptionCount + 1

        AddDimLevel(sUnique, arDimRoot, arDimLevels)

        If bDrillable Then
            sCaption = "<A Href=""javascript:drill('" + sUnique.Replace("'", "\'") & "'," & iCaptionCount & ",'down2')""><span class=tblhead>" & sCaption & "</span></A>"
        End If

        If iLastLevelDepth > 0 Then
            sCaption = "<A Href=""javascript:drill('" + sUnique.Replace("'", "\'") & "'," & iCaptionCount & ",'up2')""><Img src='image/arrow.gif' border=0 alt='Drill Up' class=""menuicon""></A>&nbsp;" & sCaption
        End If

        Return sCaption
    End Function


    ''' <summary>
    ''' Appends sUniqueName to the list of the dimension whose root equals the text before the first
    ''' "."; for example "[Time].[2004]" goes to the "[Time]" entry. The name must contain a dot,
    ''' since Strings.Left rejects a negative length. A name already found in the list, even inside
    ''' a longer name, is not added again. A root missing from arDimRoot is ignored.
    ''' </summary>
    Sub AddDimLevel(ByVal sUniqueName As String, ByVal arDimRoot() As String, ByRef arDimLevels() As String)
        Dim sDimRoot As String = Strings.Left(sUniqueName, sUniqueName.IndexOf("."))
        Dim x As Integer
        For x = 0 To arDimRoot.Length - 1
            If sDimRoot = arDimRoot(x) Then
                ' Entries are Nothing after the ReDim in CreateGrid, so they become empty strings
                ' before IndexOf is called on them.
                If arDimLevels(x) = Nothing Then
                    arDimLevels(x) = ""
                End If
                If arDimLevels(x).IndexOf(sUniqueName) = -1 Then
                    arDimLevels(x) = arDimLevels(x) & sUniqueName & ","
                End If
                Exit For
            End If
        Next
    End Sub

    ''' <summary>
    ''' Picks a cell background from up to three highlight rules that ExceptionHilightOK stores in
    ''' session, each in Build_Crietaria's "measure&amp;criterion&amp;#color" form. The first
    ''' matching rule wins; the second is tried only if the first fails, and the third only if the
    ''' second fails. A criterion containing "AND" goes to Bet_Eval; any other is split at the first
    ''' "_" into an operator and a number for My_Eval. With no match or no first rule, the result is
    ''' Default_Color.
    ''' </summary>
    Function Set_Color(ByVal intRow As Integer, ByVal strColumn As String, ByVal strValue As String, Optional ByVal iMem As Integer = 0) As String
        Dim strTemp As String
        Dim arTemp() As String
        Dim arTemp2() As String
        Dim arTemp3() As String
        Dim blnCheck As Boolean = False
        If Session("First_Exception") <> "" Then
            ' Example: the rule "[Measures].[Sales]&>_100&#FF0000" splits into the measure, the
            ' criterion ">_100" (operator ">", number "100") and the color "#FF0000". A value of
            ' 150 returns "#FF0000".
            arTemp = Session("First_Exception").Split("&")
            If arTemp(0) = "Measure" Then
                If arTemp(1).IndexOf("AND") <> -1 Then
                    If Bet_Eval(strValue, arTemp(1)) = True Then
                        strTemp = arTemp(2)
                        blnCheck = True
                    Else
                        strTemp = Default_Color(intRow)
                    End If
                    'Process Between
                Else
                    If My_Eval(strValue, arTemp(1).Substring(0, arTemp(1).IndexOf("_")), arTemp(1).Substring(arTemp(1).IndexOf("_") + 1, arTemp(1).Length - arTemp(1).IndexOf("_") - 1)) Then
                        strTemp = arTemp(2)
                        blnCheck = True
                    Else
                        strTemp = Default_Color(intRow)
                    End If
                    'Process another
                End If
            Else
                ' Because of "Or True", this test passes whatever the first part holds, so a rule
                ' for any measure name is evaluated the same way as in the "Measure" branch.
                If arTemp(0) = strColumn Or True Then
                    If arTemp(1).IndexOf("AND") <> -1 Then
                        If Bet_Eval(strValue, arTemp(1)) = True Then
                            strTemp = arTemp(2)
                            blnCheck = True
                        Else
                            strTemp = Default_Color(intRow)
                        End If
                        'Process Between
                    Else
                        If My_Eval(strValue, arTemp(1).Substring(0, arTemp(1).IndexOf("_")), arTemp(1).Substring(arTemp(1).IndexOf("_") + 1, arTemp(1).Length - arTemp(1).IndexOf("_") - 1)) Then
                            strTemp = arTemp(2)
                            blnCheck = True
                        Else
                            strTemp = Default_Color(intRow)
                        End If
                        'Process another
                    End If
                Else
                    strTemp = Default_Color(intRow)
                End If
            End If
            ' Reached only when the first rule did not match. If the second rule fails too, the
            ' color is set back to the default.
            If Session("Second_Exception") <> "" And blnCheck = False Then
                arTemp2 = Session("Second_Exception").split("&")
                If arTemp2(0) = "Measure" Then
                    If arTemp2(1).IndexOf("AND") <> -1 Then
                        If Bet_Eval(strValue, arTemp2(1)) = True Then
                            strTemp = arTemp2(2)
                            blnCheck = True
                        Else
                            strTemp = Default_Color(intRow)
                        End If
                        'Process Between
                    Else
                        If My_Eval(strValue, arTemp2(1).Substring(0, arTemp2(1).IndexOf("_")), arTemp2(1).Substring(arTemp2(1).IndexOf("_") + 1, arTemp2(1).Length - arTemp2(1).IndexOf("_") - 1)) Then
                            strTemp = arTemp2(2)
                            blnCheck = True
                        Else
                            strTemp = Default_Color(intRow)
                        End If
                        'Process another
                    End If
                Else
                    If arTemp2(0) = strColumn Or True Then
                        If arTemp2(1).IndexOf("AND") <> -1 Then
                            If Bet_Eval(strValue, arTemp2(1)) = True Then
                                strTemp = arTemp2(2)
                                blnCheck = True
                            Else
                                strTemp = Default_Color(intRow)
                            End If
                            'Process Between
                        Else
                            If My_Eval(strValue, arTemp2(1).Substring(0, arTemp2(1).IndexOf("_")), arTemp2(1).Substring(arTemp2(1).IndexOf("_") + 1, arTemp2(1).Length - arTemp2(1).IndexOf("_") - 1)) Then
                                strTemp = arTemp2(2)
                                blnCheck = True
                            Else
                                strTemp = Default_Color(intRow)
                            End If
                            'Process another
                        End If
                    Else
                        strTemp = Default_Color(intRow)
                    End If
                End If
                ' The third rule is nested inside the second rule's block, so it is tried only
                ' when a second rule exists and neither earlier rule matched.
                If Session("Third_Exception") <> "" And blnCheck = False Then
                    arTemp3 = Session("Third_Exception").split("&")
                    If arTemp3(0) = "Measure" Then
                        If arTemp3(1).IndexOf("AND") <> -1 Then
                            If Bet_Eval(strValue, arTemp3(1)) = True Then
                                strTemp = arTemp3(2)
                            Else
                                strTemp = Default_Color(intRow)
                            End If
                            'Process Between
                        Else
                            If My_Eval(strValue, arTemp3(1).Substring(0, arTemp3(1).IndexOf("_")), arTemp3(1).Substring(arTemp3(1).IndexOf("_") + 1, arTemp3(1).Length - arTemp3(1).IndexOf("_") - 1)) Then
                                strTemp = arTemp3(2)
                            Else
                                strTemp = Default_Color(intRow)
                            End If
                            'Process another
                        End If
                    Else
                        If arTemp3(0) = strColumn Or True Then
                            If arTemp3(1).IndexOf("AND") <> -1 Then
                                If Bet_Eval(strValue, arTemp3(1)) = True Then
                                    strTemp = arTemp3(2)
                                Else
                                    strTemp = Default_Color(intRow)
                                End If
                                'Process Between
                            Else
                                If My_Eval(strValue, arTemp3(1).Substring(0, arTemp3(1).IndexOf("_")), arTemp3(1).Substring(arTemp3(1).IndexOf("_") + 1, arTemp3(1).Length - arTemp3(1).IndexOf("_") - 1)) Then
                                    strTemp = arTemp3(2)
                                Else
                                    strTemp = Default_Color(intRow)
                                End If
                                'Process another
                            End If
                        Else
                            strTemp = Default_Color(intRow)
                        End If
                    End If
                End If
            End If
        Else
            strTemp = Default_Color(intRow)
        End If
        Return strTemp
    End Function

    ''' <summary>
    ''' Always returns white, whatever row number is passed.
    ''' </summary>
    Function Default_Color(ByVal intRow As Integer) As String
        Default_Color = "#FFFFFF"
    End Function

    ''' <summary>
    ''' Compares two strings as numbers using CDbl. An empty first value gives False, and so does an
    ''' operator other than the six listed, because the function value is then never assigned. Text
    ''' that CDbl cannot read throws to the caller. Example: ("150", "&gt;=", "100") gives True.
    ''' </summary>
    Function My_Eval(ByVal strOperand1 As String, ByVal strOperator As String, ByVal strOperand2 As String) As Boolean
        If strOperand1 <> "" Then
            Select Case strOperator
                Case "="
                    My_Eval = CDbl(strOperand1) = CDbl(strOperand2)
                Case "<>"
                    My_Eval = CDbl(strOperand1) <> CDbl(strOperand2)
                Case ">"
                    My_Eval = CDbl(strOperand1) > CDbl(strOperand2)
                Case ">="
                    My_Eval = CDbl(strOperand1) >= CDbl(strOperand2)
                Case "<"
                    My_Eval = CDbl(strOperand1) < CDbl(strOperand2)
                Case "<="
                    My_Eval = CDbl(strOperand1) <= CDbl(strOperand2)
            End Select
        Else
            Return False
        End If
    End Function

    ''' <summary>
    ''' Evaluates a range criterion built by Build_Crietaria. When "&gt;" comes before "&lt;", the
    ''' form is "&gt;low AND &lt;high" and the result is low &lt; value &lt; high, with both ends
    ''' excluded. Otherwise the form is "&lt;low AND &gt;high" and the result is True when the value
    ''' is below low or above high. An empty value gives False.
    ''' </summary>
    Function Bet_Eval(ByVal strOperand1 As String, ByVal strOperator As String) As Boolean
        If strOperand1 <> "" Then
            If strOperator.IndexOf(">") < strOperator.IndexOf("<") Then
                ' The first bound is the text between ">" and " AND", whose length works out to
                ' IndexOf(" AND") - IndexOf(">") - 1. For ">10 AND <20" that is 3 - 0 - 1 = 2
                ' characters, "10". The second bound is everything after "<", which is "20". A
                ' value of 15 returns True and 20 returns False.
                If CDbl(strOperand1) > CDbl(strOperator.Substring(strOperator.IndexOf(">") + 1, strOperator.Length - strOperator.IndexOf(">") - 1 - (strOperator.Length - strOperator.IndexOf(" AND")))) And CDbl(strOperand1) < CDbl(strOperator.Substring(strOperator.IndexOf("<") + 1, strOperator.Length - strOperator.IndexOf("<") - 1)) Then
                    Bet_Eval = True
                Else
                    Bet_Eval = False
                End If
            Else
                If CDbl(strOperand1) < CDbl(strOperator.Substring(strOperator.IndexOf("<") + 1, strOperator.Length - strOperator.IndexOf("<") - 1 - (strOperator.Length - strOperator.IndexOf(" AND")))) Or CDbl(strOperand1) > CDbl(strOperator.Substring(strOperator.IndexOf(">") + 1, strOperator.Length - strOperator.IndexOf(">") - 1)) Then
                    Bet_Eval = True
                Else
                    Bet_Eval = False
                End If
            End If
        Else
            Return False
        End If
    End Function

    ''' <summary>
    ''' Renders the query as a collapsible tree instead of a grid. ".children" suffixes are stripped
    ''' from the part before "columns", then the query runs. CheckValid decides whether the row axis
    ''' nests cleanly; if it does, CreateGridNew4 builds nested tables, one level per row-axis
    ''' hierarchy, showing column-0 totals. Otherwise, or if building fails, the text "Tree View is
    ''' not possible" comes back. Failures to open the connection happen before the Try and reach
    ''' the caller.
    ''' </summary>
    <Ajax.AjaxMethod(Ajax.HttpSessionStateRequirement.ReadWrite)> _
    Public Function LoadTreeView(ByVal sServer As String, ByVal sDB As String, ByVal sCube As String, ByVal strQuery As String) As String
        Dim cstMDX As CellSet
        Dim catMDX As New AdomdConnection("Provider=MSOLAP;Data Source=" & QuoteConnValue(sServer) & ";Initial Catalog=" & QuoteConnValue(sDB) & ";")
        Dim cmd As AdomdCommand
        Dim strTreeView As String
        Dim strCrosstab As String
        Dim strDimension As String = ""
        Dim strRows As String
        Dim iTotalMem As Integer
        Dim i As Integer
        Dim iLimit As Integer
        Dim blnValid As Boolean = False
        Dim sDimList As String = ""
        catMDX.Open()
        Try
            If strQuery <> "" Then
                ' Only the text before the first "columns" is lowercased and cleaned; the rest
                ' keeps its original casing. For example, "SELECT {[m].[s].children} ON COLUMNS,
                ' ..." becomes "select {[m].[s]} ON COLUMNS, ...". An empty query skips this step
                ' and is sent unchanged.
                strCrosstab = strQuery.Substring(0, strQuery.ToLower.IndexOf("columns"))
                strQuery = strQuery.Substring(strQuery.ToLower.IndexOf("columns"))
                strCrosstab = strCrosstab.ToLower.Replace(".children", "")
                strQuery = strCrosstab & strQuery
            End If
            cmd = catMDX.CreateCommand
            cmd.CommandText = strQuery
            cstMDX = cmd.ExecuteCellSet
            ' iTotalMem is the number of row-axis hierarchies, which sets how many tree levels are
            ' drawn.
            iTotalMem = cstMDX.Axes(1).Set.Hierarchies.Count

            iLimit = iTotalMem
            i = iTotalMem

            If CheckValid(iLimit, cstMDX) = True Then
                Try
                    ' i is passed as iInt, which builtDBTree overwrites with the last group size
                    ' greater than one.
                    strTreeView = CreateGridNew4(0, cstMDX, iLimit, i)
                Catch ex As Exception
                    strTreeView = "Tree View is not possible"
                End Try
            Else
                Return "Tree View is not possible"
            End If
            Return strTreeView
        Finally
            catMDX.Close()
        End Try
    End Function

    ''' <summary>
    ''' Checks that the row axis nests from outer to inner. For each row-axis hierarchy it counts
    ''' how many leading positions share the first caption, and it fails if an inner hierarchy's
    ''' leading run is longer than an outer one's. A run of 1 scores 0, because the scan stops at
    ''' the first change after position 0. Example rows (2004,Q1), (2004,Q2), (2005,Q1): hierarchy 0
    ''' scores 2 and hierarchy 1 scores 0, so the check passes.
    ''' </summary>
    Function CheckValid(ByRef iTotalMem As Integer, ByRef Cset As CellSet) As Boolean
        Dim iMem As Integer
        Dim iVal As Integer
        Dim iPrev As Integer
        Dim iCurrent As Integer
        Dim iPosition As Integer
        Dim strValue As String = ""
        CheckValid = True
        For iMem = 0 To iTotalMem - 1
            For iPosition = 0 To Cset.Axes(1).Positions.Count - 1
                If strValue <> Cset.Axes(1).Positions(iPosition).Members(iMem).Caption Then
                    strValue = Cset.Axes(1).Positions(iPosition).Members(iMem).Caption
                    If iPosition > 0 Then
                        Exit For
                    Else
                        iCurrent = iCurrent
                    End If
                Else
                    ' Reaching position 1 with an unchanged caption means positions 0 and 1 match,
                    ' which scores 2. Each further match adds 1, so a run of 3 scores 3.
                    If iPosition = 1 Then
                        iCurrent = iCurrent + 2
                    Else
                        iCurrent = iCurrent + 1
                    End If
                End If
            Next
            If iMem > 0 Then
                If iPrev < iCurrent Then
                    CheckValid = False
                    Exit For
                Else
                    iPrev = iCurrent
                    iCurrent = 0
                End If
            Else
                iPrev = iCurrent
                iCurrent = 0
            End If
        Next
    End Function

    ''' <summary>
    ''' Builds the top level of the tree. First it measures iMin, the length of the run of equal
    ''' captions for hierarchy iMem at the start of the row axis. It then walks the row positions in
    ''' steps of iMin, summing the column-0 values of each step. With more than one row hierarchy,
    ''' each step becomes an expandable node whose body comes from builtDBTree; with one, each step
    ''' is a leaf showing its own cell. iCellIndex is shared ByRef with builtDBTree as the running
    ''' leaf index.
    ''' </summary>
    Function CreateGridNew4(ByVal iMem As Integer, ByRef cset As CellSet, ByRef iTotalMem As Integer, ByRef iInt As Integer) As String
        Dim dblTotal, dblTotal1 As Double
        Dim iStart, iPrevMin, iRow, iAdditional As Integer
        Dim strDisplay As String = ""
        Dim i As Integer
        Dim myMemCaption As String = ""
        Dim myPosCaption As String = ""
        Dim iCellIndex As Integer = 0
        Dim iTotalCells As Integer
        Dim iMin As Integer

        myPosCaption = ""

        iMin = 0
        Try
            ' The counting repeats for each column-axis position and keeps adding to iMin, because
            ' myMemCaption is not reset between passes. With a single column, a leading run of 3
            ' gives iMin 3.
            For iRow = 0 To cset.Axes(0).Positions.Count - 1
                For i = 0 To cset.Axes(1).Positions.Count - 1
                    If myMemCaption <> cset.Axes(1).Positions(i).Members(iMem).Caption Then
                        myMemCaption = cset.Axes(1).Positions(i).Members(iMem).Caption

                        If i > 0 Then
                            Exit For
                        Else
                            iAdditional = iAdditional
                        End If
                    Else
                        If i = 1 Then
                            iMin = iMin + 2
                        Else
                            iMin = iMin + 1
                        End If
                    End If
                Next
            Next
        Catch ex As Exception

        End Try

        ' A run of one scores 0, so iMin is raised to 1 to keep the Step positive and draw one row
        ' per node.
        If iMin = 0 Then
            iMin = 1
        End If

        Dim strMem As String
        Dim strPos As String

        strMem = ""
        strPos = ""
        myMemCaption = ""
        iTotalCells = 0
        ' The outer loop moves over the row positions iMin at a time, and the inner loop sums that
        ' group's column-0 values, skipping empty ones. For example, iMin 2 with values 5 and 7
        ' gives 12 for the first node.
        For iStart = 0 To cset.Axes(1).Positions.Count - 1 Step iMin
            For iRow = 0 To iMin - 1
                If cset.Item(0, iStart + iRow).FormattedValue <> "" Then
                    dblTotal = dblTotal + CDbl(cset.Item(0, iStart + iRow).FormattedValue)
                End If
            Next

            If iTotalMem > 1 Then 'First Level
                ' Node ids are "Img" and "Div" followed by the level and the start position; level
                ' 0 at position 4 gives Img04 and Div04. The plus/minus image passes the same
                ' suffix to the client ob_wk to toggle the div.
                strDisplay = strDisplay & "<Table cellspacing=0 cellpadding=0><Tr><Td valign=top width='12'><img id='Img" & iMem & iStart & "' src='images2/subtractsymbol.gif'  width='9' height='9' onclick=""ob_wk('" & iMem & iStart & "', '')""></td><td valign=top width=300px>" & vbCr
                strDisplay = strDisplay & "<Img src='images2/icon_user3.gif' width=12 height=14>" & vbCr & cset.Axes(1).Positions(iStart).Members(iMem).Caption & " &nbsp;&nbsp;&nbsp; " & dblTotal & "<Div id= 'Div" & iMem & iStart & "' style='display:block;'>" & vbCr

                strDisplay = strDisplay & builtDBTree(iStart, 0, cset, iTotalMem, iInt, strMem, iCellIndex)

                dblTotal = 0
                strMem = ""
                strDisplay = strDisplay & "</Div></td></tr></table>"
            Else
                ' An empty leaf value shows as 0. Any other value is converted to Double
                ' implicitly, so non-numeric text throws, and LoadTreeView turns that into its
                ' "not possible" text.
                If Not cset(0, iStart).FormattedValue = "" Then
                    dblTotal1 = cset(0, iStart).FormattedValue
                Else
                    dblTotal1 = 0
                End If
                strDisplay = strDisplay & "<Table width=300px cellspacing=0 cellpadding=0><Tr><Td class=menu width='12'><img src='images2/dotsymbol.gif' width='9' height='9'></td><td class=menu nowrap valign=top width=300px><Img src='images2/icon_user3.gif' width=12 height=14>" & vbCr & cset.Axes(1).Positions(iStart).Members(iMem).Caption & " &nbsp;&nbsp;&nbsp;" & dblTotal1 & vbCr
                iCellIndex = iCellIndex + 1
                strDisplay = strDisplay & "</td></tr></table>"
            End If
        Next

        CreateGridNew4 = strDisplay


    End Function

    ''' <summary>
    ''' Recursively writes the nested levels under one node. iChildCount is the leading run length
    ''' of hierarchy iMem, and iParentChildren is that of hierarchy iMem + 1. Positions from
    ''' iPosition are walked in steps of iParentChildren, and each step sums its column-0 values. A
    ''' step grouping several positions becomes an expandable node and recursion goes one level
    ''' deeper. A single position becomes a leaf whose value is read at the shared counter iInt2,
    ''' which then advances. strChild is ByRef, and the return value is that same accumulated
    ''' string.
    ''' </summary>
    Function builtDBTree(ByVal iPosition As Integer, ByVal iMem As Integer, ByRef Cset As CellSet, ByRef iTotalMem As Integer, ByRef iInt As Integer, ByRef strChild As String, ByRef iInt2 As Integer) As String
        Dim dblTotal As Double
        Dim iChildCount As Integer
        Dim iStart As Integer
        Dim iCurValue As Integer
        Dim strValue As String
        Dim row As Integer
        Dim i As Integer
        Dim iParentChildren As Integer
        Dim dblTotal1 As Double
        Dim iNext As Boolean = False

        iChildCount = 0
        strValue = ""

        Try
            ' Run lengths are measured from position 0 of the whole axis, not from iPosition, so
            ' every node at one level uses the same group size.
            For i = 0 To Cset.Axes(1).Positions.Count - 1
                If strValue <> Cset.Axes(1).Positions(i).Members(iMem).Caption Then
                    strValue = Cset.Axes(1).Positions(i).Members(iMem).Caption

                    If i > 0 Then
                        Exit For
                    Else
                        iChildCount = iChildCount
                    End If
                Else
                    If i = 1 Then
                        iChildCount = iChildCount + 2
                    Else
                        iChildCount = iChildCount + 1
                    End If
                End If
            Next
        Catch ex As Exception

        End Try

        If iChildCount = 0 Then
            iChildCount = 1
        End If

        Try

            ' For the next hierarchy, position 0 counts as one member unless that hierarchy is the
            ' last. At the leaf level, a run of distinct captions therefore gives 0, which is
            ' raised to 1 below. strValue still holds the caption where the previous scan stopped.
            For i = 0 To Cset.Axes(1).Positions.Count - 1
                If strValue <> Cset.Axes(1).Positions(i).Members(iMem + 1).Caption Then
                    strValue = Cset.Axes(1).Positions(i).Members(iMem + 1).Caption
                    If i > 0 Then
                        Exit For
                    Else
                        If iMem + 1 <> iTotalMem - 1 Then
                            iParentChildren = iParentChildren + 1
                        End If
                    End If
                Else
                    iParentChildren = iParentChildren + 1
                End If

            Next
        Catch ex As Exception

        End Try

        ' iNext marks a single-member group that is still drawn as an expandable node. iInt keeps
        ' the last group size greater than 1 for the recursion test below.
        If iParentChildren = 1 Then
            iNext = True
        Else
            iNext = False
        End If

        If iParentChildren = 0 Then
            iParentChildren = 1
        ElseIf iParentChildren <> 1 Then
            iInt = iParentChildren
        End If

        For iStart = iPosition To iPosition + iChildCount - 1 Step iParentChildren
            If iParentChildren = 0 Then
                iParentChildren = 1
            ElseIf iParentChildren <> 1 Then
                iInt = iParentChildren
            End If
            For iCurValue = 0 To iParentChildren - 1
                Try
                    ' Adding FormattedValue to a Double converts it implicitly. Empty or
                    ' non-numeric cells throw inside the empty Catch, so they add nothing.
                    dblTotal = dblTotal + Cset.Item(0, iCurValue + iStart).FormattedValue
                Catch ex As Exception

                End Try

            Next

            Try
                If iParentChildren > 1 Or iNext = True Then
                    strChild = strChild & "<Table cellspacing=0 cellpadding=0><Tr><Td valign=top width='12'><img id='Img" & (iMem + 1) & iStart & "' src='images2/subtractsymbol.gif'  width='9' height='9' onclick=""ob_wk('" & (iMem + 1) & iStart & "', '')""></td><td valign=top width=300px>" & vbCr
                    strChild = strChild & "<Img src='images2/icon_user3.gif' width=12 height=14>" & vbCr & Cset.Axes(1).Positions(iStart).Members(iMem + 1).Caption & " &nbsp;&nbsp;&nbsp;" & dblTotal & "<Div id='Div" & (iMem + 1) & iStart & "' style='display:block;'>" & vbCr
                Else
                    ' Leaves read the cell at the shared counter iInt2 rather than at iStart, so
                    ' leaf values follow the order in which leaves are drawn across the whole
                    ' tree.
                    If Cset.Item(0, iInt2).FormattedValue <> "" Then
                        dblTotal1 = Cset.Item(0, iInt2).FormattedValue
                    Else
                        dblTotal1 = 0
                    End If
                    strChild = strChild & "<Table cellspacing=0 cellpadding=0><Tr><Td class=menu width='12'><img src='images2/dotsymbol.gif' width='9' height='9' ></td><td class=menu nowrap valign=top><Img src='images2/icon_user3.gif' width=12 height=14>" & vbCr & Cset.Axes(1).Positions(iStart).Members(iMem + 1).Caption & " &nbsp;&nbsp;&nbsp;" & dblTotal1 & vbCr
                    iInt2 = iInt2 + 1
                    strChild = strChild & "</td></tr></table>"
                End If
            Catch ex As Exception
            End Try

            dblTotal = 0
            ' Recursion continues while the next hierarchy is not the last one. Steps still within
            ' the first iInt positions after iPosition start the child call at iPosition; later
            ' steps start it at iStart.
            If (iMem + 1 < iTotalMem - 1) And iStart < (iInt + iPosition) Then
                strChild = builtDBTree(iPosition, iMem + 1, Cset, iTotalMem, iInt, strChild, iInt2)
            ElseIf iMem + 1 < iTotalMem - 1 Then
                strChild = builtDBTree(iStart, iMem + 1, Cset, iTotalMem, iInt, strChild, iInt2)
            End If
            ' The div and table opened for an expandable node are closed only after its children
            ' have been appended, so the child markup sits inside the collapsible div.
            If iParentChildren > 1 Or iNext = True Then
                strChild = strChild & "</Div></td></tr></table>"
            End If
        Next


        builtDBTree = strChild
    End Function

    ''' <summary>
    ''' Anthem callback for the print view. It renders the chart into pnlPrintChart when the query
    ''' has both axes.
    ''' </summary>
    <Anthem.Method()> _
    Public Sub LoadChartPrint(ByVal sSvr As String, ByVal sDB As String, ByVal sCube As String, ByVal strQuery As String)
        Dim strError As String = ""
        If strQuery <> "" Then
            If (strQuery.ToLower.IndexOf("on columns") <> -1) And (strQuery.ToLower.IndexOf("on rows") <> -1) Then
                CreateChart(sSvr, sDB, strQuery, pnlPrintChart, strError)
            End If
        End If
    End Sub


    ''' <summary>
    ''' Same as LoadChartPrint but targets the on-screen panel pnlChart. sCube is not passed on; the
    ''' chart needs only the server, database and query.
    ''' </summary>
    <Anthem.Method()> _
    Public Sub LoadChart(ByVal sSvr As String, ByVal sDB As String, ByVal sCube As String, ByVal strQuery As String)
        Dim strError As String = ""
        If strQuery <> "" Then
            If (strQuery.ToLower.IndexOf("on columns") <> -1) And (strQuery.ToLower.IndexOf("on rows") <> -1) Then
                CreateChart(sSvr, sDB, strQuery, pnlChart, strError)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Runs the query and draws it as a 3D stacked-bar chart. Each column position becomes an
    ''' X-axis label of its member captions joined with "\". Each row position becomes one series
    ''' with one point per column, and nulls are drawn as 0. The chart is saved to
    ''' users\Shared\ChartPreviewExport\chart0.jpg, added to the panel, and flagged so Anthem sends
    ''' the panel back after the callback. Errors go to ErrorDesc, and the connection is closed in
    ''' every case.
    ''' </summary>
    Sub CreateChart(ByVal ServerName As String, ByVal DBName As String, ByVal strMDXQuery As String, ByRef PanelName As Anthem.Panel, ByRef ErrorDesc As String)
        Dim conn As New AdomdConnection("Provider=MSOLAP;Data Source=" & QuoteConnValue(ServerName) & ";Initial Catalog=" & QuoteConnValue(DBName) & ";")
        Dim cstMDX As CellSet
        Dim oCommand As AdomdCommand
        Try
            Dim chtReport As New Dundas.Charting.WebControl.Chart
            Dim i As Integer
            Dim j As Integer
            Dim o As Integer
            Dim strLabel As String
            Dim sValue As Single

            conn.Open()
            Dim dNewSeries As Dundas.Charting.WebControl.Series
            oCommand = conn.CreateCommand
            oCommand.CommandText = strMDXQuery
            cstMDX = oCommand.ExecuteCellSet

            chtReport.Legends("Default").AutoFitText = True
            chtReport.Legends("Default").Font = New Font("Arial", 7, FontStyle.Bold)

            chtReport.ChartAreas.Add("MDXChartArea")
            chtReport.ChartAreas("MDXChartArea").Area3DStyle.Enable3D = True
            chtReport.ChartAreas("MDXChartArea").AxisX.LabelsAutoFit = True
            chtReport.ChartAreas("MDXChartArea").AxisX.LabelsAutoFitStyle = Dundas.Charting.WebControl.LabelsAutoFitStyle.IncreaseFont Or Dundas.Charting.WebControl.LabelsAutoFitStyle.LabelsAngleStep30

            For i = 0 To cstMDX.Axes(0).Positions.Count - 1
                strLabel = ""
                For j = 0 To cstMDX.Axes(0).Positions(i).Members.Count - 1
                    If strLabel <> "" Then strLabel = strLabel + "\"
                    strLabel = strLabel + cstMDX.Axes(0).Positions(i).Members(j).Caption
                Next
                ' Custom label i covers the axis range from i to i + 2 and carries the joined
                ' captions, for example "2004\Q1".
                chtReport.ChartAreas(0).AxisX.CustomLabels.Add(i, i + 2, strLabel)

            Next
            For o = 0 To cstMDX.Axes(1).Positions.Count - 1
                strLabel = ""
                For j = 0 To cstMDX.Axes(1).Positions(o).Members.Count - 1
                    If strLabel <> "" Then strLabel = strLabel + "\"
                    strLabel = strLabel + cstMDX.Axes(1).Positions(o).Members(j).Caption
                Next
                ' Each series is created as "S" plus the row index and then renamed to the joined
                ' row captions, which also become its legend text.
                dNewSeries = New Dundas.Charting.WebControl.Series("S" & o)
                dNewSeries.Name = strLabel
                dNewSeries.ChartArea = "MDXChartArea"
                dNewSeries.Type = Dundas.Charting.WebControl.SeriesChartType.StackedBar
                dNewSeries.BorderWidth = 3
                dNewSeries.ShadowOffset = 2
                For i = 0 To cstMDX.Axes(0).Positions.Count - 1
                    strLabel = strLabel & " - "
                    If cstMDX.Item(i, o).Value Is DBNull.Value Then
                        dNewSeries.Points.AddY(0)
                    Else
                        sValue = cstMDX.Item(i, o).Value
                        dNewSeries.Points.AddY(sValue)
                    End If

                Next
                chtReport.Series.Add(dNewSeries)
                dNewSeries = Nothing
            Next

            Dim iHeight As New Unit(400, UnitType.Pixel)
            ' After the loops, i equals the column count and o the row count, so the width grows
            ' by 20 pixels per cell. For example, 3 columns and 4 rows give 600 + 3 × 4 × 20 = 840
            ' pixels.
            Dim iWidth As New Unit(600 + (i * o * 20), UnitType.Pixel)

            chtReport.Height = iHeight
            chtReport.Width = iWidth

            If Not IO.Directory.Exists(Server.MapPath("users\Shared\ChartPreviewExport")) Then IO.Directory.CreateDirectory(Server.MapPath("users\Shared\ChartPreviewExport"))

            Dim StrDirPath As String = Server.MapPath("users\Shared\ChartPreviewExport")
            ' The export folder is created on first use. Because the file name is fixed, each
            ' chart request overwrites the previous chart0.jpg.
            chtReport.Save(StrDirPath & "\chart0.jpg")

            PanelName.Controls.Add(chtReport)
            PanelName.UpdateAfterCallBack = True

        Catch myException As Exception
            ErrorDesc = myException.Message
        Finally
            conn.Close()
        End Try
    End Sub

    ''' <summary>
    ''' Has clsFunctions.parseMDX4Dims_Expand analyse the query's row dimensions and returns its
    ''' four outputs: strRDim, strExpandable, strDims and strRowOnly, in that order. A query without
    ''' "on rows", or containing the empty set "{}", is not parsed, and four empty strings come
    ''' back.
    ''' </summary>
    <Ajax.AjaxMethod(Ajax.HttpSessionStateRequirement.ReadWrite)> _
    Public Function showExpand(ByVal strSvr As String, ByVal strDB As String, ByVal strMDX As String) As String()

        Dim strRDim As String = ""
        Dim iDimCount As Integer
        Dim strDims As String = ""
        Dim strExpandable As String = ""
        Dim strRowOnly As String = ""
        Dim cFunc As New clsFunctions
        Dim arrDims(3) As String

        If Not ((strMDX.ToLower.IndexOf("on rows") = -1) Or (strMDX.ToLower.IndexOf("{}") <> -1)) Then
            strRDim = ""
            strDims = ""
            strExpandable = ""

            cFunc.parseMDX4Dims_Expand(strSvr, strDB, strMDX, strRDim, strExpandable, strDims, iDimCount, strRowOnly)

            If (strRDim <> "") Or (strRowOnly.IndexOf(",1") < 0) Then
                Dim arDim() As String = strRDim.Split(",")
                Dim arExp() As String = strExpandable.Split(",")
                Dim arDimRowOnly() As String = strDims.Split(",")
                Dim arDimMenu() As String = strRowOnly.Split(",")
            End If
        End If

        arrDims(0) = strRDim
        arrDims(1) = strExpandable
        arrDims(2) = strDims
        arrDims(3) = strRowOnly
        Return arrDims
    End Function


    ''' <summary>
    ''' Rewrites the row axis so that chosen members are followed by their children. The row set
    ''' between "on columns" and "on rows" is split into per-dimension parts. Each chosen value is
    ''' appended to the list of the dimension that txtDimBase maps it to, with value.children added
    ''' when its arDimExpandable flag is "1". Each original part is then replaced in the lowercased
    ''' query by its new list; dimensions with no chosen value are left unchanged.
    ''' </summary>
    <Ajax.AjaxMethod(Ajax.HttpSessionStateRequirement.ReadWrite)> _
    Public Function ExpandOK(ByVal arDimExpandable() As String, ByVal txtDimLabels As String, ByVal txtDimValues As String, ByVal txtDimBase As String, ByVal txtExpandable As String, ByVal strQuery As String, ByVal iCount As Integer) As String
        Dim cFunc As New clsFunctions

        Dim arDims(iCount - 1) As String
        Dim arDimsWithChildren(iCount - 1) As String

        ' parse row dims
        ' build drill down dims
        ' find dim level position
        ' use col def to row head
        Dim strMDX As String = strQuery.ToLower
        Dim iStart As Integer, iEnd As Integer

        ' Adding 10 skips the length of "on columns". For "select {[m].[s]} on columns, {[a].[x]}
        ' on rows from [c]" the slice is ", {[a].[x]}", which the trim and comma removal turn into
        ' "{[a].[x]}".
        iStart = strMDX.IndexOf("on columns") + 10
        iEnd = strMDX.IndexOf("on rows")
        strMDX = strMDX.Substring(iStart, iEnd - iStart).Trim
        strMDX = IIf(strMDX.Substring(0, 1) = ",", strMDX.Substring(1).Trim, strMDX)

        Dim arLabels() As String
        Dim arVal() As String
        Dim arDimMap() As String
        Dim iPos As Integer


        Dim x As Integer

        ' assume no dim maps to col
        For x = 0 To iCount - 1
            ' Each call passes parseDim_DrillDown the same row-set text and fills arDims(x), the
            ' text that is later searched for and replaced.
            cFunc.parseDim_DrillDown(strMDX, arDims(x))
        Next

        arLabels = txtDimLabels.Split(",")
        arVal = txtDimValues.Split(",")
        arDimMap = txtDimBase.Split(",")

        ' Labels, values, the dimension map and the expandable flags line up by position. For
        ' example, map "0,0", values "[a].[x],[a].[y]" and flags "1","0" give
        ' arDimsWithChildren(0) = "[a].[x],[a].[x].children,[a].[y]". The map text becomes an
        ' array index by implicit conversion, so it must be a whole number below iCount.
        For x = 0 To arLabels.Length - 1
            If arDimsWithChildren(arDimMap(x)) = Nothing Then
                If arDimExpandable(x) = "1" Then
                    arDimsWithChildren(arDimMap(x)) &= arVal(x)
                    arDimsWithChildren(arDimMap(x)) &= "," & arVal(x) & ".children"
                Else
                    arDimsWithChildren(arDimMap(x)) &= arVal(x)
                End If
            Else
                If arDimExpandable(x) = "1" Then
                    arDimsWithChildren(arDimMap(x)) = arDimsWithChildren(arDimMap(x)) & "," & arVal(x)
                    arDimsWithChildren(arDimMap(x)) &= "," & arVal(x) & ".children"
                Else
                    arDimsWithChildren(arDimMap(x)) = arDimsWithChildren(arDimMap(x)) & "," & arVal(x)
                End If
            End If
        Next

        strMDX = strQuery.ToLower
        For x = 0 To iCount - 1
            If arDimsWithChildren(x) <> Nothing Then
                strMDX = strMDX.Replace(arDims(x).ToLower, arDimsWithChildren(x))
            End If
        Next

        Return strMDX
    End Function
    ''' <summary>
    ''' Collects the sets in the query that end in ".children". In the incoming text "___" stands
    ''' for "&amp;" and is turned back first, and then the query is lowercased. Get_Collapsable
    ''' walks each ".children" in turn, and "crossjoin({" is removed from the joined result. A query
    ''' without ".children" returns an empty string.
    ''' </summary>
    <Ajax.AjaxMethod(Ajax.HttpSessionStateRequirement.ReadWrite)> _
    Public Function showCollapse(ByVal strSvr As String, ByVal strDB As String, ByVal strMDX As String) As String
        Dim strTemp As String = ""
        Dim strDims As String = ""
        strMDX = Replace(strMDX, "___", "&").ToLower
        If strMDX.IndexOf(".children") <> -1 Then
            ' 9 is the length of ".children", so strTemp runs up to and including the first
            ' occurrence, and strMDX keeps only the text after it.
            strTemp = strMDX.Substring(0, strMDX.IndexOf(".children") + 9)
            strMDX = strMDX.Substring(strTemp.Length, strMDX.Length - strTemp.Length)
            strDims = Get_Collapsable(strTemp, strMDX)
            strDims = strDims.Replace("crossjoin({", "")
            Dim arDims() As String = strDims.Split(",")
        End If
        Return strDims
    End Function

    ''' <summary>
    ''' Takes the text after the last comma of the current chunk; if another ".children" follows, it
    ''' cuts the next chunk and recurses, joining the results with commas. Only the final piece has
    ''' a leading "{" removed, and only when "{" is its first character. Example: chunks
    ''' "x,{[a].[p].children" and ",{[b].[q].children" give "{[a].[p].children,[b].[q].children".
    ''' </summary>
    Private Function Get_Collapsable(ByRef strTemp As String, ByRef strMDX As String) As String
        Dim strDims As String = strTemp.Substring(strTemp.LastIndexOf(",") + 1, strTemp.Length - strTemp.LastIndexOf(",") - 1)
        If strMDX.IndexOf(".children") <> -1 Then
            strTemp = strMDX.Substring(0, strMDX.IndexOf(".children") + 9)
            strMDX = strMDX.Substring(strTemp.Length, strMDX.Length - strTemp.Length)
            Get_Collapsable = strDims & "," & Get_Collapsable(strTemp, strMDX)
        Else
            Get_Collapsable = IIf(strDims.IndexOf("{") = 0, strDims.Substring(1), strDims)
        End If
    End Function

    ''' <summary>
    ''' Has clsFunctions.parseMDX4Dims_Eliminate produce the column and row dimension lists of the
    ''' query and returns them as a two-item array. The connection text uses "Datasource=" with
    ''' doubled backslashes collapsed. A query without "on rows", or containing "{}", returns two
    ''' empty strings.
    ''' </summary>
    <Ajax.AjaxMethod(Ajax.HttpSessionStateRequirement.ReadWrite)> _
    Public Function showEliminate(ByVal strSrv As String, ByVal strDB As String, ByVal strMDX As String) As String()
        Dim strOCol As String = ""
        Dim strORow As String = ""
        Dim strOTemp As String = ""
        Dim sConn As String
        Dim cFunc As New clsFunctions
        Dim arrDimsEliminate(2) As String

        sConn = "Datasource=" & QuoteConnValue(strSrv.Replace("\\", "\")) & "; Provider=msolap; Initial Catalog=" & QuoteConnValue(strDB) & ";"

        ' clear previous settings
        If Not ((strMDX.ToLower.IndexOf("on rows") = -1) Or (strMDX.ToLower.IndexOf("{}") <> -1)) Then
            strOCol = ""
            strOTemp = ""
            strORow = ""

            cFunc.parseMDX4Dims_Eliminate(strMDX, strOCol, strORow, strOTemp, sConn)
        End If

        ' ReDim without Preserve resizes the array to two slots, so the third slot declared above
        ' is dropped.
        ReDim arrDimsEliminate(1)
        arrDimsEliminate(0) = strOCol
        arrDimsEliminate(1) = strORow

        Return arrDimsEliminate
    End Function

    ''' <summary>
    ''' Argument order matters: the raw query is the one rewritten, and each dimension's set is
    ''' taken from strMDX through updateMDX.
    ''' </summary>
    <Ajax.AjaxMethod(Ajax.HttpSessionStateRequirement.ReadWrite)> _
    Public Function IsolateonOK(ByVal strMDX As String, ByVal strMDXRaw As String) As String
        Return updateMDX(strMDXRaw, strMDX)
    End Function

    ''' <summary>
    ''' Returns the contents of each {...} set before "from", lowercased and joined with ";". For
    ''' example, "select {[m].[s]} on columns, {[t].[2004]} on rows from [c]" gives
    ''' "[m].[s];[t].[2004]". A piece with nested braces keeps only what follows its first "{". The
    ''' query must contain "from", or Left receives a negative length.
    ''' </summary>
    Function getDimsFromMDX(ByVal sMDX As String) As String
        Dim sDims As String
        sMDX = sMDX.ToLower
        sMDX = Left(sMDX, sMDX.IndexOf("from"))
        Dim arDims() As String = sMDX.Split("}")
        sDims = ""
        For Each sDim As String In arDims
            If sDim.IndexOf("{") <> -1 Then
                sDim = Right(sDim, sDim.Length - sDim.IndexOf("{") - 1).Trim
                If sDims = "" Then
                    sDims = sDim
                Else
                    sDims = sDims + ";" + sDim
                End If
            End If
        Next
        Return sDims
    End Function

    ''' <summary>
    ''' For each set in sNew, finds the old set of the same dimension (the text before the first
    ''' ".") and substitutes it, so a dimension keeps its earlier selection. Example: with old sets
    ''' "[m].[s];[t].[2004]" and new set "[t].[2005]", "[t]" is found at 8 and the entry runs from
    ''' after the ";" at 7 to the end. "[t].[2005]" is then replaced by "[t].[2004]". New sets with
    ''' no match stay as they are, and both queries are lowercased first.
    ''' </summary>
    Function updateMDX(ByVal sNew As String, ByVal sOld As String) As String
        Dim idx As Integer
        sOld = sOld.ToLower
        sNew = sNew.ToLower

        ' handle new/remaining dim for isolate/eliminate else dim disappears
        Dim sDimsOld As String = getDimsFromMDX(sOld)
        Dim sDimsNew As String = getDimsFromMDX(sNew)
        Dim idx2 As Integer
        Dim arDimsNew() As String = sDimsNew.Split(";")

        Dim sDimNew As String
        Dim sDimVal As String
        For Each sDimNew In arDimsNew
            idx = sDimsOld.IndexOf(Left(sDimNew, sDimNew.IndexOf(".")))
            If idx <> -1 Then
                idx2 = sDimsOld.IndexOf(";", idx)
                sDimVal = sDimsOld
                If idx2 <> -1 Then
                    sDimVal = Left(sDimVal, idx2)
                End If
                idx = sDimVal.LastIndexOf(";")
                If idx <> -1 Then
                    sDimVal = Right(sDimVal, sDimVal.Length - idx - 1)
                End If
                sNew = sNew.Replace(sDimNew, sDimVal)
            End If
        Next

        Return sNew
    End Function

    ''' <summary>
    ''' Returns the column and row lists from clsFunctions.parseMDX4Dims_Sort, the same parser
    ''' showSort uses, when the query has "on columns" and no "{}". Otherwise it returns two empty
    ''' strings.
    ''' </summary>
    <Ajax.AjaxMethod(Ajax.HttpSessionStateRequirement.ReadWrite)> _
    Public Function showCalculate(ByVal strSvr As String, ByVal strDB As String, ByVal strMDX As String) As String()
        Dim strOCol As String = ""
        Dim strORow As String = ""
        Dim strOTemp As String = ""
        Dim sConn As String


        Dim arDims(1) As String
        sConn = "Datasource=" & QuoteConnValue(strSvr.Replace("\\", "\")) & "; Provider=msolap; Initial Catalog=" & QuoteConnValue(strDB) & ";"

        Dim cFunc As New clsFunctions
        If Not ((strMDX.ToLower.IndexOf("on columns") = -1) Or (strMDX.ToLower.IndexOf("{}") <> -1)) Then
            strOCol = ""
            strOTemp = ""
            strORow = ""
            cFunc.parseMDX4Dims_Sort(strMDX, strOCol, strORow, strOTemp, sConn)
        End If

        ReDim arDims(1)
        arDims(0) = strOCol
        arDims(1) = strORow
        Return arDims

    End Function

    ''' <summary>
    ''' Same result shape as showCalculate: {column list, row list} from parseMDX4Dims_Sort, or two
    ''' empty strings when the query lacks "on columns" or contains "{}".
    ''' </summary>
    <Ajax.AjaxMethod(Ajax.HttpSessionStateRequirement.ReadWrite)> _
    Public Function showSort(ByVal strSvr As String, ByVal strDB As String, ByVal strMDX As String) As String()
        Dim strOCol As String = ""
        Dim strORow As String = ""
        Dim strOTemp As String = ""
        Dim sConn As String

        Dim arDims(1) As String
        sConn = "Datasource=" & QuoteConnValue(strSvr.Replace("\\", "\")) & "; Provider=msolap; Initial Catalog=" & QuoteConnValue(strDB) & ";"

        Dim cFunc As New clsFunctions
        If Not ((strMDX.ToLower.IndexOf("on columns") = -1) Or (strMDX.ToLower.IndexOf("{}") <> -1)) Then
            cFunc.parseMDX4Dims_Sort(strMDX, strOCol, strORow, strOTemp, sConn)
        End If
        ReDim arDims(1)

        arDims(0) = strOCol
        arDims(1) = strORow
        Return arDims
    End Function

    ''' <summary>
    ''' Stores up to three highlight rules in session for Set_Color. All three are cleared first, so
    ''' older rules never survive a save. The second rule is stored only when the first is checked,
    ''' and the third only when the first two are, so the rules always fill from the first slot
    ''' without gaps.
    ''' </summary>
    <Ajax.AjaxMethod(Ajax.HttpSessionStateRequirement.ReadWrite)> _
    Public Sub ExceptionHilightOK(ByVal chkFirst As Boolean, ByVal chkSecond As Boolean, ByVal ChkThird As Boolean, ByVal drpFMeasure As String, ByVal drpSMeasure As String, ByVal drpTMeasure As String, ByVal drpFCriteria As String, ByVal drpSCriteria As String, ByVal drpTCriteria As String, ByVal txtFNumber1 As String, ByVal txtSNumber1 As String, ByVal txtTNumber1 As String, ByVal txtFNumber2 As String, ByVal txtSNumber2 As String, ByVal txtTNumber2 As String, ByVal txtoColor As String, ByVal txtpColor As String, ByVal txtqColor As String)
        Dim strTemp As String = ""
        Dim strTemp2 As String = ""
        Dim strTemp3 As String = ""

        Session("First_Exception") = ""
        Session("Second_Exception") = ""
        Session("Third_Exception") = ""
        If chkFirst = True Then
            strTemp = Build_Crietaria("1", drpFMeasure, drpSMeasure, drpTMeasure, drpFCriteria, drpSCriteria, drpTCriteria, txtFNumber1, txtSNumber1, txtTNumber1, txtFNumber2, txtSNumber2, txtTNumber2, txtoColor, txtpColor, txtqColor)
            Session("First_Exception") = strTemp
        End If
        If chkSecond = True And chkFirst = True Then
            strTemp2 = Build_Crietaria("2", drpFMeasure, drpSMeasure, drpTMeasure, drpFCriteria, drpSCriteria, drpTCriteria, txtFNumber1, txtSNumber1, txtTNumber1, txtFNumber2, txtSNumber2, txtTNumber2, txtoColor, txtpColor, txtqColor)
            Session("Second_Exception") = strTemp2
        End If
        If ChkThird = True And chkSecond = True And chkFirst = True Then
            strTemp3 = Build_Crietaria("3", drpFMeasure, drpSMeasure, drpTMeasure, drpFCriteria, drpSCriteria, drpTCriteria, txtFNumber1, txtSNumber1, txtTNumber1, txtFNumber2, txtSNumber2, txtTNumber2, txtoColor, txtpColor, txtqColor)
            Session("Third_Exception") = strTemp3
        End If
    End Sub

    ''' <summary>
    ''' Serializes one rule as "measure&amp;criterion&amp;#color", using the first, second or third
    ''' group of inputs according to strCheck. "Bet" gives "&gt;n1 AND &lt;n2", "NBet" gives "&lt;n1
    ''' AND &gt;n2", and any other criterion gives "op_n1". Example: measure "[Measures].[Sales]",
    ''' criterion "&gt;", 100 and color "FF0000" give "[Measures].[Sales]&amp;&gt;_100&amp;#FF0000".
    ''' Any strCheck other than "1", "2" or "3" returns an empty string.
    ''' </summary>
    Private Function Build_Crietaria(ByVal strCheck As String, ByVal drpFMeasure As String, ByVal drpSMeasure As String, ByVal drpTMeasure As String, ByVal drpFCriteria As String, ByVal drpSCriteria As String, ByVal drpTCriteria As String, ByVal txtFNumber1 As String, ByVal txtSNumber1 As String, ByVal txtTNumber1 As String, ByVal txtFNumber2 As String, ByVal txtSNumber2 As String, ByVal txtTNumber2 As String, ByVal txtoColor As String, ByVal txtpColor As String, ByVal txtqColor As String) As String
        Dim strTemp As String = ""
        Select Case strCheck
            Case "1"
                strTemp = drpFMeasure + "&"
                If drpFCriteria = "Bet" Then
                    strTemp = strTemp + ">" & txtFNumber1 & " AND <" & txtFNumber2
                ElseIf drpFCriteria = "NBet" Then
                    strTemp = strTemp + "<" & txtFNumber1 & " AND >" & txtFNumber2
                Else
                    strTemp = strTemp + drpFCriteria + "_" + txtFNumber1
                End If
                ' Any "#" in the color is removed before one is added, so "FF0000" and "#FF0000"
                ' both end up as "#FF0000".
                strTemp = strTemp + "&#" + txtoColor.Replace("#", "")
            Case "2"
                strTemp = drpSMeasure + "&"
                If drpSCriteria = "Bet" Then
                    strTemp = strTemp + ">" & txtSNumber1 & " AND <" & txtSNumber2
                ElseIf drpSCriteria = "NBet" Then
                    strTemp = strTemp + "<" & txtSNumber1 & " AND >" & txtSNumber2
                Else
                    strTemp = strTemp + drpSCriteria + "_" + txtSNumber1
                End If
                strTemp = strTemp + "&#" + txtpColor.Replace("#", "")
            Case "3"
                strTemp = drpTMeasure + "&"
                If drpTCriteria = "Bet" Then
                    strTemp = strTemp + ">" & txtTNumber1 & " AND <" & txtTNumber2
                ElseIf drpTCriteria = "NBet" Then
                    strTemp = strTemp + "<" & txtTNumber1 & " AND >" & txtTNumber2
                Else
                    strTemp = strTemp + drpTCriteria + "_" + txtTNumber1
                End If
                strTemp = strTemp + "&#" + txtqColor.Replace("#", "")
        End Select
        Build_Crietaria = strTemp
    End Function

    ''' <summary>
    ''' Returns the Measures members as two comma lists, captions and unique names, in the same
    ''' order so the client can pair them by position. Every item is followed by a comma, including
    ''' the last, as in "Sales,Cost,".
    ''' </summary>
    <Ajax.AjaxMethod(Ajax.HttpSessionStateRequirement.ReadWrite)> _
    Public Function showFilter(ByVal strSrv As String, ByVal strDB As String, ByVal strCube As String) As String()
        Dim cdb As ZalviRel.clsDBConnection
        Dim dtMeasures As DataTable
        Dim i As Integer
        Dim arrCap(1) As String
        Dim strCaption As String = ""
        Dim strName As String = ""

        cdb = New ZalviRel.clsDBConnection(strSrv.Replace("\\", "\"))
        i = 0
        dtMeasures = cdb.getMembers(strDB, strCube, "[Measures]", 0, Nothing, Nothing, Nothing, Nothing)
        For i = 0 To dtMeasures.Rows.Count - 1
            strCaption = strCaption + dtMeasures.Rows(i)("MEMBER_CAPTION")
            strName = strName + dtMeasures.Rows(i)("MEMBER_UNIQUE_NAME")
            If i <= dtMeasures.Rows.Count - 1 Then
                strCaption = strCaption & ","
                strName = strName & ","
            End If
        Next
        arrCap(0) = strCaption
        arrCap(1) = strName
        cdb.CloseConn()
        Return arrCap
    End Function
    ''' <summary>
    ''' Wraps the query's row set in up to two MDX filter functions. Codes 1 to 9 select TopCount,
    ''' BottomCount, TopPercent, BottomPercent, TopSum, BottomSum, Filter with "&gt;", Filter with
    ''' "&lt;", and Filter with a range. With the isolate option the function's result replaces the
    ''' set; otherwise Except removes those members from it. The second filter wraps the first one's
    ''' output and is applied only when both are chosen. The description text is stored in
    ''' Session("Filter_Criteria").
    ''' </summary>
    <Ajax.AjaxMethod(Ajax.HttpSessionStateRequirement.ReadWrite)> _
    Public Function FilterOK(ByVal strQuery As String, ByVal drpFirst As String, ByVal drpSecond As String, ByVal drpFAColumns As String, ByVal drpFBColumns As String, ByVal drpSAColumns As String, ByVal drpSBColumns As String, ByVal rdoFirstIsolate As Boolean, ByVal rdoSecondIsolate As Boolean, ByVal txtFAValue As String, ByVal txtFBValue1 As String, ByVal txtFBValue2 As String, ByVal txtSAValue As String, ByVal txtSBValue1 As String, ByVal txtSBValue2 As String) As String
        Dim strTemp As String = ""
        Dim strTemp1 As String
        Dim strFilter As String = ""
        Dim strCrietaria As String = ""
        Dim strPOS As String
        Dim blnNon As Boolean
        Dim strMDX As String

        ' The searches are case-sensitive, so the query must use lowercase "on columns" and "on
        ' rows". strTemp keeps everything through "on columns" plus one more character, normally
        ' the comma. strFilter is the row set, and strPOS starts at "on rows".
        strTemp = strQuery.Substring(0, strQuery.IndexOf("on columns") + 11)
        strPOS = strQuery.Substring(strTemp.Length, strQuery.Length - strTemp.Length)
        strQuery = strPOS
        strFilter = strQuery.Substring(0, strQuery.IndexOf("on rows"))
        strPOS = strQuery.Substring(strFilter.Length, strQuery.Length - strFilter.Length)

        'Bug 110 Start
        If InStr(strFilter, "non empty") > 0 Then
            ' The "non empty (" wrapper is removed here and put back around the filtered set at
            ' the end, so the filter functions receive the bare set.
            strFilter = strFilter.Replace("non empty (", "")
            strFilter = strFilter.Substring(0, strFilter.LastIndexOf(")")).Trim
            blnNon = True
        End If
        'Bug 110 End
        If drpFirst <> "Select a Row" Then
            strCrietaria = "Measures:" & drpFAColumns & ", Filtered on " & drpFAColumns
            ' Example for code 1 on "{[p].members}" with value 10 and measure
            ' "[measures].[sales]". Isolate gives "TopCount({[p].members},10,[measures].[sales])".
            ' The other option gives
            ' "Except({[p].members},TopCount({[p].members},10,[measures].[sales]))".
            Select Case drpFirst
                Case "1"
                    If rdoFirstIsolate = True Then
                        strFilter = "TopCount(" & strFilter & "," & txtFAValue & "," & drpFAColumns & ")"
                    Else
                        strFilter = "Except(" & strFilter & ",TopCount(" & strFilter & "," & txtFAValue & "," & drpFAColumns & "))"
                    End If
                Case "2"
                    If rdoFirstIsolate = True Then
                        strFilter = "BottomCount(" & strFilter & "," & txtFAValue & "," & drpFAColumns & ")"
                    Else
                        strFilter = "Except(" & strFilter & ",BottomCount(" & strFilter & "," & txtFAValue & "," & drpFAColumns & "))"
                    End If
                Case "3"
                    If rdoFirstIsolate = True Then
                        strFilter = "TopPercent(" & strFilter & "," & txtFAValue & "," & drpFAColumns & ")"
                    Else
                        strFilter = "Except(" & strFilter & ",TopPercent(" & strFilter & "," & txtFAValue & "," & drpFAColumns & "))"
                    End If
                Case "4"
                    If rdoFirstIsolate = True Then
                        strFilter = "BottomPercent(" & strFilter & "," & txtFAValue & "," & drpFAColumns & ")"
                    Else
                        strFilter = "Except(" & strFilter & ",BottomPercent(" & strFilter & "," & txtFAValue & "," & drpFAColumns & "))"
                    End If
                Case "5"
                    If rdoFirstIsolate = True Then
                        strFilter = "TopSum(" & strFilter & "," & txtFAValue & "," & drpFAColumns & ")"
                    Else
                        strFilter = "Except(" & strFilter & ",TopSum(" & strFilter & "," & txtFAValue & "," & drpFAColumns & "))"
                    End If
                Case "6"
                    If rdoFirstIsolate = True Then
                        strFilter = "BottomSum(" & strFilter & "," & txtFAValue & "," & drpFAColumns & ")"
                    Else
                        strFilter = "Except(" & strFilter & ",BottomSum(" & strFilter & "," & txtFAValue & "," & drpFAColumns & "))"
                    End If
                Case "7"
                    If rdoFirstIsolate = True Then
                        strFilter = "Filter(" & strFilter & "," & drpFAColumns & " > " & txtFAValue & ")"
                    Else
                        strFilter = "Except(" & strFilter & ",Filter(" & strFilter & "," & drpFAColumns & " > " & txtFAValue & "))"
                    End If
                Case "8"
                    If rdoFirstIsolate = True Then
                        strFilter = "Filter(" & strFilter & "," & drpFAColumns & " < " & txtFAValue & ")"
                    Else
                        strFilter = "Except(" & strFilter & ",Filter(" & strFilter & "," & drpFAColumns & " < " & txtFAValue & "))"
                    End If
                Case "9"
                    If rdoFirstIsolate = True Then
                        ' The range case uses the B column with two values and keeps members
                        ' strictly between them: drpFBColumns > value1 AND drpFBColumns < value2.
                        strFilter = "Filter(" & strFilter & "," & drpFBColumns & " > " & txtFBValue1 & " AND " & drpFBColumns & " < " & txtFBValue2 & ")"
                    Else
                        strFilter = "Except(" & strFilter & ",Filter(" & strFilter & "," & drpFBColumns & " > " & txtFBValue1 & " AND " & drpFBColumns & " < " & txtFBValue2 & "))"
                    End If
            End Select
        End If

        If drpFirst <> "Select a Row" And drpSecond <> "Select a Row" Then
            strCrietaria = strCrietaria & " Then " & drpSAColumns
            ' strFilter already holds the first filter's result, so the second function is applied
            ' to that filtered set rather than to the original one.
            Select Case drpSecond
                Case "1"
                    If rdoSecondIsolate = True Then
                        strFilter = "TopCount(" & strFilter & "," & txtSAValue & "," & drpSAColumns & ")"
                    Else
                        strFilter = "Except(" & strFilter & ",TopCount(" & strFilter & "," & txtSAValue & "," & drpSAColumns & "))"
                    End If
                Case "2"
                    If rdoSecondIsolate = True Then
                        strFilter = "BottomCount(" & strFilter & "," & txtSAValue & "," & drpSAColumns & ")"
                    Else
                        strFilter = "Except(" & strFilter & ",BottomCount(" & strFilter & "," & txtSAValue & "," & drpSAColumns & "))"
                    End If
                Case "3"
                    If rdoSecondIsolate = True Then
                        strFilter = "TopPercent(" & strFilter & "," & txtSAValue & "," & drpSAColumns & ")"
                    Else
                        strFilter = "Except(" & strFilter & ",TopPercent(" & strFilter & "," & txtSAValue & "," & drpSAColumns & "))"
                    End If
                Case "4"
                    If rdoSecondIsolate = True Then
                        strFilter = "BottomPercent(" & strFilter & "," & txtSAValue & "," & drpSAColumns & ")"
                    Else
                        strFilter = "Except(" & strFilter & ",BottomPercent(" & strFilter & "," & txtSAValue & "," & drpSAColumns & "))"
                    End If
                Case "5"
                    If rdoSecondIsolate = True Then
                        strFilter = "TopSum(" & strFilter & "," & txtSAValue & "," & drpSAColumns & ")"
                    Else
                        strFilter = "Except(" & strFilter & ",TopSum(" & strFilter & "," & txtSAValue & "," & drpSAColumns & "))"
                    End If
                Case "6"
                    If rdoSecondIsolate = True Then
                        strFilter = "BottomSum(" & strFilter & "," & txtSAValue & "," & drpSAColumns & ")"
                    Else
                        strFilter = "Except(" & strFilter & ",BottomSum(" & strFilter & "," & txtSAValue & "," & drpSAColumns & "))"
                    End If
                Case "7"
                    If rdoSecondIsolate = True Then
                        strFilter = "Filter(" & strFilter & "," & drpSAColumns & " > " & txtSAValue & ")"
                    Else
                        strFilter = "Except(" & strFilter & ",Filter(" & strFilter & "," & drpSAColumns & " > " & txtSAValue & "))"
                    End If
                Case "8"
                    If rdoSecondIsolate = True Then
                        strFilter = "Filter(" & strFilter & "," & drpSAColumns & " < " & txtSAValue & ")"
                    Else
                        strFilter = "Except(" & strFilter & ",Filter(" & strFilter & "," & drpSAColumns & " < " & txtSAValue & "))"
                    End If
                Case "9"
                    If rdoSecondIsolate = True Then
                        strFilter = "Filter(" & strFilter & "," & drpSBColumns & " > " & txtSBValue1 & " AND " & drpSBColumns & " < " & txtSBValue2 & ")"
                    Else
                        strFilter = "Except(" & strFilter & ",Filter(" & strFilter & "," & drpSBColumns & " > " & txtSBValue1 & " AND " & drpSBColumns & " < " & txtSBValue2 & "))"
                    End If
            End Select
        End If
        If blnNon = True Then 'Bug 110 Start
            strFilter = "non empty (" & strFilter & ")" 'Bug 110 End
        End If
        If strCrietaria <> "" Then
            Session("Filter_Criteria") = strCrietaria
        End If
        strQuery = strTemp + strFilter + strPOS
        Return strQuery
    End Function

    ''' <summary>
    ''' Saves the current analysis as a .max text file under users\Shared or users\&lt;user name&gt;
    ''' and records it in ST_Files. The file holds twelve lines, in the order Open_File reads them
    ''' back into reloadDIM. An existing file of the same name, or a name containing "\" or "/", is
    ''' refused with False. True is returned only after both the file write and the database insert
    ''' succeed.
    ''' </summary>
    <Ajax.AjaxMethod(Ajax.HttpSessionStateRequirement.ReadWrite)> _
    Public Function saveAnalysisOK(ByVal strSrv As String, ByVal strDB As String, ByVal strCube As String, ByVal strQuery As String, ByVal strCols As String, ByVal strRows As String, ByVal strSlic As String, ByVal strLevs As String, ByVal sDim As String, ByVal strFilename As String, ByVal strDesc As String, ByVal chkShared As Boolean, ByVal iHierarchy As String, ByVal strAddCls As String, ByVal strWithCls As String) As Boolean
        Dim objConn As New clsDBConnect
        Dim strPath As String
        Dim strFolder As String
        If chkShared = True Then
            strFolder = "Shared"
        Else
            ' Single quotes in the user folder name are doubled, the same form showOpenAnalysis
            ' and Delete_File use when they rebuild the path.
            strFolder = CStr(Session("User_Name")).Replace("'", "''")
        End If
        strFolder = Server.MapPath("..") & "\users\" & strFolder
        If Not System.IO.Directory.Exists(strFolder) Then
            System.IO.Directory.CreateDirectory(strFolder)
        End If
        ' Quotes in the file name are doubled too, so "Q1's view" is saved as "Q1''s view.max".
        ' showOpenAnalysis rebuilds paths the same way.
        strPath = strFolder & "\" & Replace(strFilename, "'", "''") & ".max"
        If FileExists(strPath) = False AndAlso strFilename.IndexOfAny(New Char() {"\"c, "/"c}) < 0 Then
            Dim sw As StreamWriter = New StreamWriter(strPath)
            sw.WriteLine(strSrv)
            sw.WriteLine(strDB)
            sw.WriteLine(strCube)
            sw.WriteLine(strQuery)
            sw.WriteLine(strCols)
            sw.WriteLine(strRows)
            sw.WriteLine(strSlic)
            sw.WriteLine(strLevs)
            sw.WriteLine(sDim)
            sw.WriteLine(iHierarchy)
            sw.WriteLine(strAddCls)
            sw.WriteLine(strWithCls)
            sw.Close()

            ' Concatenating the Boolean chkShared writes its text form, True or False, as the
            ' IsShared value.
            strQuery = "INSERT INTO ST_Files(FileName, FileDescription, CreatedBy, IsShared) VALUES ('" & _
                Replace(strFilename, "'", "''") & ".max','" & _
                Replace(strDesc, "'", "''") & "', '" & _
                CStr(Session("User_Name")).Replace("'", "''") & "', " & _
                chkShared & ")"
            objConn = New clsDBConnect
            Try
                objConn.Connect()
                objConn.ExecUpdate(strQuery)
                objConn.DisConnect()
                saveAnalysisOK = True
            Catch ex As Exception
                saveAnalysisOK = False
            End Try
        Else
            saveAnalysisOK = False
        End If
    End Function

    ''' <summary>
    ''' FileInfo.Exists is False for a directory of that name, so only files count.
    ''' </summary>
    Private Function FileExists(ByVal FileFullPath As String) As Boolean
        Dim fInfo As New System.IO.FileInfo(FileFullPath)
        Return fInfo.Exists
    End Function

    ''' <summary>
    ''' Builds the HTML table of saved analyses: the user's own files and all shared ones, shared
    ''' first, then by creation date. A folder row is inserted each time the shared flag changes,
    ''' and a file row appears only if its .max file still exists. Only the creator gets a Delete
    ''' link. Names are HTML-encoded, and the paths passed to OpenFile and delFile are encoded for a
    ''' JavaScript string inside an HTML attribute.
    ''' </summary>
    <Ajax.AjaxMethod(Ajax.HttpSessionStateRequirement.ReadWrite)> _
    Public Function showOpenAnalysis() As String
        Dim objConn As New clsDBConnect
        Dim dt As DataTable
        Dim i As Integer
        Dim strRow As String
        Dim strTemp As String = ""
        Dim strFilePath As String = ""
        Dim strFolder As String = ""
        Dim s As String
        dt = Nothing
        ' -2 equals neither CInt(True), which is -1, nor CInt(False), which is 0, so the first
        ' record always opens a folder row.
        Dim iShared As Integer = -2
        Dim iCounter As Integer = 1

        strTemp = "SELECT * FROM ST_Folders WHERE FolderID = " & CInt(Session("Folder_Id"))

        s = "tdtext"
        strRow = " <table width=""100%"" border=""0"" cellpadding=""1"" cellspacing=""1"" bgcolor=""#666666"">"
        strRow = strRow + "<tr>"
        strRow = strRow + "<td bgcolor=""#FFFFFF"" class=""tblhead"">Sr</td>"
        strRow = strRow + "<td class=""tblhead""><center><img src=""image/folder-white-border.gif""></center></td>"
        strRow = strRow + "<td class=""tblhead"">Name </td>"
        strRow = strRow + "<td class=""tblhead"">Type</td>"
        strRow = strRow + "<td class=""tblhead"">Creation Date</td>"
        strRow = strRow + "<td class=""tblhead"">Created By</td>"
        strRow = strRow + "<td class=""tblhead"">Delete</td></tr>"

        strTemp = "SELECT * FROM ST_Files WHERE CreatedBy='" & CStr(Session("User_Name")).Replace("'", "''") & "' OR IsShared = true Order By IsShared Desc,CreationDate"

        objConn.Connect()
        dt = objConn.ExecQuery(strTemp, "dt").Tables(0)
        objConn.DisConnect()
        For i = 0 To dt.Rows.Count - 1
            ' Row shading alternates on the record index, which also counts records whose file is
            ' missing and not shown.
            If (i Mod 2 = 0) Then
                s = "tdalttext"
            Else
                s = "tdtext"
            End If
            If iShared <> CInt(dt.Rows(i)("isshared")) Then
                iShared = CInt(dt.Rows(i)("isshared"))
                strRow = strRow & "<tr>"
                strRow = strRow & "<td class=""" & s & """>&nbsp;</td>"
                strRow = strRow & "<td class=""" & s & """><center><img src=""image/foldericon.gif""></center></td>"
                strRow = strRow & "<td class=""" & s & """>" & IIf(dt.Rows(i)("IsShared"), "Shared Files", "Personal Files") & "</td>"
                strRow = strRow & "<td class=""" & s & """>Folder</td>"
                strRow = strRow & "<td class=""" & s & """>&nbsp;</td>"
                strRow = strRow & "<td class=""" & s & """>&nbsp;</td>"
                strRow = strRow & "<td class=""" & s & """>&nbsp;</td>"
                strRow = strRow & " </tr>"
                strFolder = IIf(dt.Rows(i)("IsShared"), "Shared", CStr(Session("User_Name")).Replace("'", "''"))
            End If
            ' This relative path "users\<folder>\<name>" is what Open_File and Delete_File
            ' receive, and they resolve it through GetUsersFilePath.
            strFilePath = "users\" & strFolder & "\" & Replace(dt.Rows(i)("FileName"), "'", "''")
            If FileExists(Server.MapPath("..") & "\" & strFilePath) = True Then
                strRow = strRow & "<tr>"
                strRow = strRow & "<td class=""" & s & """>" & iCounter & "</td>"
                strRow = strRow & "<td class=""" & s & """><center><img src=""image/page-icon.gif""></center></td>"
                strRow = strRow & "<td class=""" & s & """><a href=""javascript:OpenFile('" & _
                    HttpUtility.HtmlAttributeEncode(HttpUtility.JavaScriptStringEncode(strFilePath)) & "');"" title=""Open " & _
                    Server.HtmlEncode(Replace(dt.Rows(i)("FileName"), "'", "''")) & """>" & _
                    Server.HtmlEncode(Replace(dt.Rows(i)("FileName"), "'", "''")) & "</a></td>"
                strRow = strRow & "<td class=""" & s & """>Analysis</td>"
                strRow = strRow & "<td class=""" & s & """>" & _
                    CDate(dt.Rows(i)("CreationDate")) & "</td>"
                strRow = strRow & "<td class=""" & s & """>" & _
                    Server.HtmlEncode(dt.Rows(i)("CreatedBy")) & "</td>"
                If CStr(dt.Rows(i)("CreatedBy")) = CStr(Session("User_Name")) Then
                    strRow = strRow & "<td class=""" & s & """>" & _
                        "<a href=""javascript:delFile('" & HttpUtility.HtmlAttributeEncode(HttpUtility.JavaScriptStringEncode(strFilePath)) & _
                        "','" & dt.Rows(i)("FileId") & "');"" title=""Delete " & _
                        Server.HtmlEncode(Replace(dt.Rows(i)("FileName"), "'", "''")) & """>Delete</a></td>"
                Else
                    strRow = strRow & "<td class=""" & s & """>&nbsp;</td>"
                End If
                iCounter = iCounter + 1
                strRow = strRow & " </tr>"
            End If
        Next
        strRow = strRow & " </table>"
        Return strRow
    End Function

    ''' <summary>
    ''' Deletes a saved analysis only when every check passes. There must be a logged-in user, the
    ''' path must stay inside the users folder, a ST_Files row with this id must have been created
    ''' by the current user, and that row's folder and file name must resolve to exactly the
    ''' requested path, ignoring case. The database row is removed first and the file second. Any
    ''' failure before the row delete returns False and removes nothing.
    ''' </summary>
    <Ajax.AjaxMethod(Ajax.HttpSessionStateRequirement.ReadWrite)> _
    Public Function Delete_File(ByVal sFile As String, ByVal id As Integer) As Boolean
        Dim objConn As New clsDBConnect
        Dim strFullPath As String
        Dim dt As DataTable
        If Session("User_Name") Is Nothing Then Return False
        Try
            strFullPath = GetUsersFilePath(sFile)
        Catch ex As Exception
            Return False
        End Try
        Try
            ' ODBC parameters are positional, so the order of the array must match the order of
            ' the two "?" marks.
            dt = objConn.ExecQuery("SELECT FileName, IsShared FROM ST_Files WHERE FileId = ? AND CreatedBy = ?", "dt", New System.Data.Odbc.OdbcParameter() { _
                New System.Data.Odbc.OdbcParameter("FileId", id), New System.Data.Odbc.OdbcParameter("CreatedBy", CStr(Session("User_Name")))}).Tables(0)
            If dt.Rows.Count = 0 Then Return False
            ' The path rebuilt from the database row uses the same quote doubling as
            ' saveAnalysisOK, so a request naming a different folder or file name fails this
            ' comparison.
            If Not String.Equals(strFullPath, GetUsersFilePath("users\" & IIf(dt.Rows(0)("IsShared"), "Shared", CStr(Session("User_Name")).Replace("'", "''")) & "\" & Replace(dt.Rows(0)("FileName"), "'", "''")), StringComparison.OrdinalIgnoreCase) Then Return False
            ' id is declared Integer, so the text placed in the statement is always a number.
            Dim strQuery As String = "DELETE FROM ST_Files WHERE FileId = " & id
            objConn.Connect()
            objConn.ExecUpdate(strQuery)
            objConn.DisConnect()
        Catch ex As Exception
            Return False
        End Try
        ' File.Delete runs outside the Try, so an I/O error here reaches the caller after the row
        ' is already gone.
        System.IO.File.Delete(strFullPath)
        Return True
    End Function

    ''' <summary>
    ''' Turns a relative path into a full path under the application's parent folder and throws
    ''' ArgumentException unless the result stays inside that folder's users directory. GetFullPath
    ''' resolves ".." segments first, so "users\a\..\..\x.txt" resolves outside and is refused,
    ''' while "users\a\r.max" passes.
    ''' </summary>
    Private Function GetUsersFilePath(ByVal sFile As String) As String
        Dim strBase As String = System.IO.Path.GetFullPath(Server.MapPath("..") & "\users\")
        Dim strFull As String = System.IO.Path.GetFullPath(Server.MapPath("..") & "\" & sFile)
        If Not strFull.StartsWith(strBase, System.StringComparison.OrdinalIgnoreCase) Then
            Throw New ArgumentException("Invalid file path.")
        End If
        Return strFull
    End Function

    ''' <summary>
    ''' Reopens a saved analysis by passing the file's twelve lines, in order, to reloadDIM and
    ''' returning its script. Arguments are evaluated left to right, so the ReadLine calls supply
    ''' the server, database, cube, query, columns, rows, slicers, levels, dimension text, hierarchy
    ''' and the two clause strings in the order saveAnalysisOK wrote them. A path outside the users
    ''' folder, or a read error, returns the exception message.
    ''' </summary>
    <Ajax.AjaxMethod(Ajax.HttpSessionStateRequirement.ReadWrite)> _
    Public Function Open_File(ByVal sFile As String) As String
        Dim strRemSess As String = ""
        Try
            Dim iStreamReader As New System.IO.StreamReader(GetUsersFilePath(sFile))
            strRemSess = reloadDIM(iStreamReader.ReadLine, iStreamReader.ReadLine, iStreamReader.ReadLine, iStreamReader.ReadLine, iStreamReader.ReadLine, iStreamReader.ReadLine, iStreamReader.ReadLine, iStreamReader.ReadLine, iStreamReader.ReadLine, iStreamReader.ReadLine, iStreamReader.ReadLine, iStreamReader.ReadLine)
            iStreamReader.Close()
        Catch ex As Exception
            Return ex.Message
        End Try
        Return strRemSess
    End Function

    ''' <summary>
    ''' Returns a one-column HTML table listing the caption of each Measures member of the cube.
    ''' </summary>
    <Ajax.AjaxMethod(Ajax.HttpSessionStateRequirement.ReadWrite)> _
    Public Function openCreateCube(ByVal strSrv As String, ByVal strDB As String, ByVal strCube As String) As String
        Dim cdb As ZalviRel.clsDBConnection
        Dim dtMeasures As DataTable
        Dim i As Integer
        Dim strCaption As String = ""
        Dim strName As String = ""
        Dim strInnerHtml As String = ""

        cdb = New ZalviRel.clsDBConnection(strSrv.Replace("\\", "\"))
        i = 0
        dtMeasures = cdb.getMembers(strDB, strCube, "[Measures]", 0, Nothing, Nothing, Nothing, Nothing)
        strInnerHtml = "<table cellspacing=0 cellpadding=0>"
        For i = 0 To dtMeasures.Rows.Count - 1
            strCaption = dtMeasures.Rows(i)("MEMBER_CAPTION")
            strName = dtMeasures.Rows(i)("MEMBER_UNIQUE_NAME")
            strInnerHtml = strInnerHtml & "<TR><TD>" & strCaption & "</TD></TR>"
        Next
        strInnerHtml = strInnerHtml & "</table>"

        cdb.CloseConn()

        Return strInnerHtml
    End Function

    ''' <summary>
    ''' Writes a local cube file for the chosen cube under users\&lt;user name&gt;\ using a CREATE
    ''' GLOBAL CUBE statement. It returns the file path with backslashes doubled for use inside a
    ''' script string, or "ERROR " plus the message. Cube names containing "\" or "/" are refused
    ''' before any folder is created.
    ''' </summary>
    <Ajax.AjaxMethod(Ajax.HttpSessionStateRequirement.ReadWrite)> _
    Public Function CreateCubeOK(ByVal strSrv As String, ByVal strDB As String, ByVal strCube As String) As String
        Dim Conn As AdomdConnection
        Dim cmd As AdomdCommand
        Dim i As Integer = 0
        Dim sSQL As String
        Dim strPath As String
        Dim listOfItems() As String
        Dim dtMeasures As DataTable
        Dim cdb As ZalviRel.clsDBConnection
        Dim strDim As String = ""

        cdb = New ZalviRel.clsDBConnection(strSrv.Replace("\\", "\"))

        strPath = Server.MapPath("..") & "\users\"
        strPath = strPath & Session("User_Name") & "\"
        If strCube.IndexOfAny(New Char() {"\"c, "/"c}) >= 0 Then Return "ERROR Invalid cube name."
        If Not System.IO.Directory.Exists(strPath) Then
            System.IO.Directory.CreateDirectory(strPath)
        End If

        sSQL = ""
        ' The statement takes the form CREATE GLOBAL CUBE [c] Storage '<folder>c.cub' FROM [c] (
        ' MEASURE [c].[m1], ..., DIMENSION [c].[d1], ... ). Only measures whose MEASURE_AGGREGATOR
        ' is 7 or less are listed, and dimensions whose DIMENSION_TYPE is "2" are left out.
        sSQL = " CREATE GLOBAL CUBE [" & strCube & "]" & _
                    " Storage '" & strPath & strCube & ".cub'"


        sSQL = sSQL & " FROM [" & strCube & "] ( "
        dtMeasures = cdb.getMeasures(strDB, strCube)
        For i = 0 To dtMeasures.Rows.Count - 1
            If CInt(dtMeasures.Rows(i)("MEASURE_AGGREGATOR")) <= 7 Then
                sSQL = sSQL + " MEASURE" & " [" & strCube & "].[" & _
                        dtMeasures.Rows(i)("MEASURE_CAPTION") & "],"
            End If
        Next

        dtMeasures = cdb.getDimensions(strDB, strCube)
        For i = 0 To dtMeasures.Rows.Count - 1
            strDim = dtMeasures.Rows(i)(3)
            If CStr(dtMeasures.Rows(i)("DIMENSION_TYPE")) <> "2" Then
                sSQL = sSQL & " DIMENSION [" & strCube & "].[" & strDim & "]"
                ' A comma follows each dimension except one from the last table row. Every measure
                ' already ends with a comma, which the first DIMENSION item then follows.
                If i <> dtMeasures.Rows.Count - 1 Then sSQL = sSQL & ","
            End If
        Next

        sSQL = sSQL & " )"
        cdb.CloseConn()

        Conn = New AdomdConnection("Provider=MSOLAP;Data Source=" & QuoteConnValue(strSrv) & ";Initial Catalog=" & QuoteConnValue(strDB) & ";")

        Try
            ' An older .cub of the same name is deleted before the statement runs; File.Delete
            ' does not throw when the file is absent.
            System.IO.File.Delete(strPath & strCube & ".cub")
            Conn.Open()
            cmd = Conn.CreateCommand
            cmd.CommandText = sSQL
            cmd.ExecuteNonQuery()
        Catch ex As Exception
            Return "ERROR " & ex.Message
        Finally
            Conn.Close()
        End Try

        strPath = (strPath & strCube & ".cub").Replace("\", "\\")

        Return strPath


    End Function

    ''' <summary>
    ''' Renders the query as a plain grid without drill links or level tracking, using the same
    ''' header merging, caption suppression, highlight colors and totals as CreateGrid. Totals are
    ''' rounded to two decimals and prefixed with strVerify. Any failure to open, run or read the
    ''' axes returns an empty string.
    ''' </summary>
    <Ajax.AjaxMethod(Ajax.HttpSessionStateRequirement.ReadWrite)> _
    Public Function Display_Data(ByVal strSvr As String, ByVal strDB As String, ByVal strMDX As String, ByVal txtTotal As String) As String
        Dim iLevel As Integer
        Dim sCaption As String
        Dim sName As String
        Dim bChildren As Boolean

        Dim cstMDX As CellSet
        Dim catMDX As New AdomdConnection("Provider=MSOLAP;Data Source=" & QuoteConnValue(strSvr) & ";Initial Catalog=" & QuoteConnValue(strDB) & ";")

        Dim cmd As AdomdCommand
        Dim intTotalCol As Integer
        Dim strGrid As String
        Dim blnColTotal As Boolean
        Dim blnRowTotal As Boolean
        Dim strBGColor As String

        Dim lngValue As Double
        Dim strVerify As String
        Dim dblColTotal() As Double
        Dim dblRowTotal As Double
        Dim dblGTotal As Double
        Dim i As Integer
        Dim j As Integer
        Dim k As Integer
        Dim x As Integer
        Dim lngIndent As Integer

        Dim arrGridCap() As String
        Dim intRowHeaders As Integer
        Dim intColHeaders As Integer
        Dim iCols As Integer
        Dim iRows As Integer
        Dim arrHeader() As String
        Dim k2, row, col, i2 As Integer
        Dim strCover As String

        Try
            catMDX.Open()

            cmd = catMDX.CreateCommand
            cmd.CommandText = strMDX
            cstMDX = cmd.ExecuteCellSet


        Catch
            catMDX.Close()
            Return ""
        End Try

        If txtTotal = "0" Then
            blnRowTotal = False
            blnColTotal = False
        ElseIf txtTotal = "1" Then
            blnRowTotal = True
            blnColTotal = False
        ElseIf txtTotal = "2" Then
            blnRowTotal = False
            blnColTotal = True
        ElseIf txtTotal = "3" Then
            blnRowTotal = True
            blnColTotal = True
        End If

        lngValue = 0

        dblGTotal = 0


        Try
            intRowHeaders = cstMDX.Axes(0).Set.Hierarchies.Count - 1
            intColHeaders = cstMDX.Axes(1).Set.Hierarchies.Count - 1
            iCols = cstMDX.Axes(0).Positions.Count - 1
            iRows = cstMDX.Axes(1).Positions.Count - 1
        Catch ex As Exception
            catMDX.Close()
            Return ""
        End Try

        If iCols >= 0 Then
            ReDim dblColTotal(iCols)
        Else
            ReDim dblColTotal(0)
        End If
        strGrid = strGrid & "<Table border=""1"" cellspacing=""0"" cellpadding=""0"" bordercolor=""#666666"">"

        dblRowTotal = 0

        For j = 0 To intRowHeaders
            strGrid = strGrid & "<TR>"

            For k = 0 To intColHeaders
                strGrid = strGrid & "<TD bgcolor=""#FFFFFF"">&nbsp;</TD>"
            Next

            If j = intRowHeaders Then
                For k = 0 To iCols
                    strGrid = strGrid & "<TH class=""tblhead"" nowrap>"
                    strGrid = strGrid & cstMDX.Axes(0).Positions(k).Members(j).Caption
                    strGrid = strGrid & "</TH>"
                Next
            Else
                k2 = 1
                sCaption = cstMDX.Axes(0).Positions(0).Members(j).Caption
                iLevel = cstMDX.Axes(0).Positions(0).Members(j).LevelDepth
                sName = cstMDX.Axes(0).Positions(0).Members(j).UniqueName
                bChildren = cstMDX.Axes(0).Positions(0).Members(j).ChildCount > 0
                strGrid = strGrid & "<TH nowrap class=""tblhead"""

                ' Same run merging as CreateGrid: neighbouring equal captions on an outer header
                ' row share one cell with a colspan.
                For k = 1 To iCols
                    If sCaption = cstMDX.Axes(0).Positions(k).Members(j).Caption Then
                        k2 = k2 + 1
                        If k = iCols Then
                            strGrid = strGrid & " colspan=" & k2 & ">" & sCaption & "</TH>"
                        End If
                    Else
                        If k = iCols Then
                            strGrid = strGrid & " colspan=" & k2 & ">" & sCaption & "</TH><TH nowrap class=""tblhead"""
                            sCaption = cstMDX.Axes(0).Positions(k).Members(j).Caption
                            iLevel = cstMDX.Axes(0).Positions(k).Members(j).LevelDepth
                            sName = cstMDX.Axes(0).Positions(k).Members(j).UniqueName
                            bChildren = cstMDX.Axes(0).Positions(k).Members(j).ChildCount > 0
                            strGrid = strGrid & " colspan=" & k2 & ">" & sCaption & "</TH>"
                        Else
                            strGrid = strGrid & " colspan=" & k2 & ">" & sCaption & "</TH><TH nowrap class=""tblhead"""
                            k2 = 1
                            sCaption = cstMDX.Axes(0).Positions(k).Members(j).Caption
                            iLevel = cstMDX.Axes(0).Positions(k).Members(j).LevelDepth
                            sName = cstMDX.Axes(0).Positions(k).Members(j).UniqueName
                            bChildren = cstMDX.Axes(0).Positions(k).Members(j).ChildCount > 0
                        End If
                    End If
                Next
                If k = 1 Then
                    strGrid = strGrid & " colspan=" & k2 & ">" & sCaption & "</TH>"
                End If
            End If
            If blnRowTotal = True Then
                strGrid = strGrid & "<TH nowrap class=""tblhead"">Total</TH>"
            End If
            strGrid = strGrid & "</TR>"
        Next

        intTotalCol = 0
        For j = 1 To intColHeaders
            intTotalCol = intTotalCol + (iRows + 1)
        Next
        intTotalCol = intTotalCol - 1

        ReDim arrHeader(intTotalCol)
        col = 0
        For j = 0 To iRows
            row = 0
            strGrid = strGrid & "<TR>"
            For k = 0 To intColHeaders
                If k = intColHeaders Then
                    strGrid = strGrid & "<TD class=""tblhead"" nowrap>&nbsp;&nbsp;&nbsp;"
                    strGrid = strGrid & cstMDX.Axes(1).Positions(j).Members(k).Caption
                    strGrid = strGrid & "&nbsp;&nbsp;&nbsp;</TD>"
                Else

                    arrHeader(col) = cstMDX.Axes(1).Positions(j).Members(k).Caption

                    If col < intColHeaders Then
                        strGrid = strGrid & "<TD class=""tblhead"" nowrap>&nbsp;&nbsp;&nbsp;"
                        strGrid = strGrid & cstMDX.Axes(1).Positions(j).Members(k).Caption
                        strGrid = strGrid & "&nbsp;&nbsp;&nbsp;</TD>"
                        col = col + 1
                    Else
                        ' An outer caption equal to the same hierarchy's caption on the previous
                        ' row prints an empty cell.
                        If arrHeader(col) = arrHeader(col - intColHeaders) Then
                            row = row + 1
                            strGrid = strGrid & "<TD bgcolor=""#FFFFFF"">&nbsp;</TD>"
                            col = col + 1
                        Else

                            strGrid = strGrid & "<TD class=""tblhead"" nowrap>&nbsp;&nbsp;&nbsp;"
                            strGrid = strGrid & cstMDX.Axes(1).Positions(j).Members(k).Caption
                            strGrid = strGrid & "&nbsp;&nbsp;&nbsp;</TD>"
                            col = col + 1
                        End If
                    End If
                End If
            Next

            dblRowTotal = 0
            ' For each cell, when a first highlight rule is stored and Session("Measure_Exist") is
            ' empty, the color comes from Set_Color with position 0. Without a rule the cell is
            ' white.
            For i = 0 To iCols
                'Check if formeasure
                If Session("First_Exception") <> "" Then
                    If Session("Measure_Exist") <> "" Then
                        'Handle same measure
                        Dim strMeasureAxis As String
                        Dim iMeasurePosition As Integer
                        strMeasureAxis = Session("Measure_Exist")
                        iMeasurePosition = Session("Measure_Position")
                    Else
                        'Handle both copy
                        strBGColor = Set_Color(j + 1, "", cstMDX.Item(i, j).FormattedValue, 0)
                    End If

                Else
                    strBGColor = Default_Color(j + 1)
                End If

                strGrid = strGrid & "<TD align=right bgcolor="
                strGrid = strGrid & strBGColor

                strGrid = strGrid & " class=""tdtext2"" nowrap>&nbsp;&nbsp;&nbsp;"
                strGrid = strGrid & cstMDX.Item(i, j).FormattedValue
                strGrid = strGrid & "&nbsp;&nbsp;&nbsp;</TD>"

                If blnRowTotal = True Then
                    If cstMDX.Item(i, j).Value IsNot DBNull.Value Then dblRowTotal = dblRowTotal + CDbl(cstMDX.Item(i, j).Value)
                End If
                If blnColTotal = True Then
                    If cstMDX.Item(i, j).Value IsNot DBNull.Value Then dblColTotal(i) = dblColTotal(i) + CDbl(cstMDX.Item(i, j).Value)
                End If

                ' For a string Value, strVerify takes its first non-digit character, or the second
                ' when the value starts with "(", such as "$". The value from a row's last cell
                ' prefixes that row's total and, after the loop, the column totals. A Value
                ' without a Chars member throws here, and strVerify is set to empty.
                Try
                    If cstMDX.Item(i, j).Value.Chars(0) = "(" Then
                        'alternative color pattern
                        If IsNumeric(cstMDX.Item(i, j).Value.Chars(1)) Then
                            strVerify = ""
                        Else
                            strVerify = cstMDX.Item(i, j).Value.Chars(1)
                        End If
                    Else
                        If IsNumeric(cstMDX.Item(i, j).Value.Chars(0)) Then
                            strVerify = ""
                        Else
                            strVerify = cstMDX.Item(i, j).Value.Chars(0)
                        End If
                    End If


                Catch ex As Exception
                    strVerify = ""
                End Try

            Next


            If blnRowTotal = True Then

                ' The row total is rounded to two decimals, so 10.456 shows as 10.46, with
                ' strVerify in front.
                strGrid = strGrid & "<td align=right class=""tdtext"" nowrap>&nbsp;&nbsp;&nbsp;" _
                                   & strVerify & Math.Round(dblRowTotal, 2) _
                                   & "&nbsp;&nbsp;&nbsp;</td>"

                dblGTotal = dblGTotal + dblRowTotal
            End If
            strGrid = strGrid & "</TR>"
        Next

        If blnColTotal = True Then
            strGrid = strGrid & "<tr><td colspan=" & intColHeaders + 1 & " class=""tblhead"" nowrap>&nbsp;&nbsp;&nbsp;Total&nbsp;&nbsp;&nbsp;</td>"
            For i = LBound(dblColTotal) To UBound(dblColTotal)
                strGrid = strGrid & "<td align=right class=""tdtext"" nowrap>&nbsp;&nbsp;&nbsp;" _
                       & strVerify & Math.Round(dblColTotal(i), 2) _
                       & "&nbsp;&nbsp;&nbsp;</td>"
                dblColTotal(i) = 0
            Next
            If blnRowTotal = True Then
                strGrid = strGrid & "<td align=right nowrap>&nbsp;&nbsp;&nbsp;" _
                       & strVerify & Math.Round(dblGTotal, 2) _
                       & "&nbsp;&nbsp;&nbsp;</td>"
            End If
            strGrid = strGrid & "</tr>"
        End If

        strGrid = strGrid & "</Table>"


        Try
            catMDX.Close()
            catMDX = Nothing
        Catch
        End Try
        Return strGrid
    End Function

    ''' <summary>
    ''' Returns script statements that set chkEmptyRow, chkEmptyCol and txtDecimal from the user's
    ''' ST_Preferences row, or an empty string when none is saved. CStr of a Boolean gives "True" or
    ''' "False", which is lowercased here into the JavaScript literals true and false.
    ''' </summary>
    <Ajax.AjaxMethod(Ajax.HttpSessionStateRequirement.ReadWrite)> _
    Public Function LoadPreference() As String
        Dim objConn As New clsDBConnect
        Dim dtPref As DataTable
        Dim strPreference As String = ""
        Dim strSQL As String = ""
        strSQL = "SELECT IsEmptyRow, IsEmptyCol, RoundToDecimal from ST_Preferences"
        strSQL = strSQL + " WHERE CreatedBy='" & Replace(CStr(Session("User_Name")), "'", "''") & "'"
        objConn.Connect()
        dtPref = objConn.ExecQuery(strSQL, "Pref").Tables(0)
        If dtPref.Rows.Count > 0 Then
            strPreference = "document.getElementById('chkEmptyRow').checked = " & _
                    CStr(dtPref.Rows(0).Item(0)).ToLower & ";" & vbCrLf
            strPreference = strPreference & _
                "document.getElementById('chkEmptyCol').checked = " & _
                    CStr(dtPref.Rows(0).Item(1)).ToLower & ";" & vbCrLf
            strPreference = strPreference & _
                "document.getElementById('txtDecimal').value = " & dtPref.Rows(0).Item(2) & ";" & vbCrLf
        End If
        objConn.DisConnect()
        Return strPreference
    End Function
    ''' <summary>
    ''' Replaces the user's preferences by deleting any existing row and inserting a new one, so
    ''' this call leaves one row for the user. A decimal count that is not a whole number becomes 2.
    ''' Returns the same setPreferences call that Page_Load emits, for example
    ''' setPreferences(true,false,2);.
    ''' </summary>
    <Ajax.AjaxMethod(Ajax.HttpSessionStateRequirement.ReadWrite)> _
    Public Function PreferenceOK(ByVal bRow As Boolean, ByVal bCol As Boolean, ByVal txtDecimal As String) As String
        Dim objConn As New clsDBConnect
        Dim strSQL As String = ""
        Dim sUser As String = Replace(CStr(Session("User_Name")), "'", "''")
        Dim iDecimal As Integer
        If Not Integer.TryParse(txtDecimal, iDecimal) Then iDecimal = 2
        objConn.Connect()
        strSQL = "Delete from ST_Preferences WHERE CreatedBy='" & sUser & "'"
        objConn.ExecUpdate(strSQL)
        strSQL = "INSERT into ST_Preferences (CreatedBy, IsEmptyRow, IsEmptyCol, RoundToDecimal) " & _
            "VALUES('" & sUser & "', " & bRow & ", " & bCol & ", " & _
                    iDecimal & ")"
        objConn.ExecUpdate(strSQL)
        objConn.DisConnect()
        Return "setPreferences(" & IIf(bRow = True, "true", "false") & "," & _
        IIf(bCol = True, "true", "false") & "," & iDecimal & ");"
    End Function

    ''' <summary>
    ''' Shortens each column name containing "]" to everything before its last bracketed part, so
    ''' "[Product].[Category].[MEMBER_CAPTION]" becomes "[Product].[Category]". A rename that fails,
    ''' for example because another column already has that name, is skipped and the old name stays.
    ''' </summary>
    Private Sub setCaptions(ByRef dt As DataTable)
        Dim i As Integer
        Dim strCol As String
        For i = 0 To dt.Columns.Count - 1
            strCol = dt.Columns(i).ColumnName
            If strCol.IndexOf("]") >= 0 Then
                strCol = strCol.Substring(0, strCol.LastIndexOf("]"))
                Try
                    strCol = strCol.Substring(0, strCol.LastIndexOf("]") + 1)
                    dt.Columns(i).ColumnName = strCol
                Catch ex As Exception

                End Try
            End If
        Next
    End Sub


End Class
