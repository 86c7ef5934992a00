Imports System
Imports System.Data.SqlClient
Imports System.IO
Imports Microsoft.Win32

Public Class clsCommonLib
    ''' <summary>
    ''' Shared, so the flag and both version strings are held once per application and seen by every
    ''' request and session; ShowVersionNotification reads bNewVersionAvailable and sgServerVersion,
    ''' and nothing in this class assigns them.
    ''' </summary>
    Public Shared bNewVersionAvailable As Boolean
    Public Shared sgServerVersion As String
    Public Shared sgLocalVersion As String

    ''' <summary>
    ''' Sends any session with no "User_Name" entry back to default.aspx; Response.Redirect with one
    ''' argument ends the current response, so page code after the call does not run.
    ''' </summary>
    Public Sub checkSession(ByRef oSession As System.Web.SessionState.HttpSessionState, ByRef oResponse As System.Web.HttpResponse)

        If oSession("User_Name") Is Nothing Then

            oResponse.Redirect("default.aspx")

        Else
        End If


    End Sub
    ''' <summary>
    ''' Runs two checks against the license file under lic\ in the site root: first the license
    ''' itself, then the user. Each failure writes a banner through ShowRegNotification and returns
    ''' False, so True means both checks passed.
    ''' </summary>
    Public Function ValidateLicense(ByRef oServer As System.Web.HttpServerUtility, ByRef oResponse As System.Web.HttpResponse, _
                       ByVal sUser As String, ByRef oSession As System.Web.SessionState.HttpSessionState) As Boolean

        Dim LicCls As Object
        Dim frmLicense As CyvaNex.clsActivation
        Dim filename As String
        Dim errMsg As String


        frmLicense = New CyvaNex.clsActivation()
        filename = oServer.MapPath("lic\MDCLicense.lic")
        errMsg = ""

        ' The checker fills errMsg on failure, and that text starts the banner sentence;
        ' GetLPWebUrl supplies the URL argument and may make a web request on the session's first
        ' call.
        If frmLicense.CheckLicense(filename, "Merlin Data Compass", "D1001", "MDCbyRentafen", "OEM", GetLPWebUrl(oSession), errMsg) = False Then
            ShowRegNotification(oResponse, errMsg & " or click <a href='AppActivation.aspx'><B>here</B></a> to register. <a href='frmhelp.aspx#License'>Find more about Merlin Data Compass Licensing and registration</a>")
            Return False
        End If

        If sUser.IndexOf("\") > 0 Then
            sUser = sUser.Substring(sUser.IndexOf("\") + 1)
        End If


        ' An empty name is rejected before the user check is attempted, with a banner asking for
        ' integrated Windows security.
        If sUser = "" Then
            ShowRegNotification(oResponse, "Please configure Merlin DataCompass to use integrated windows security. <a href='frmhelp.aspx#Setting_required_NTFS_permissions'>Find more about Merlin Data Compass Licensing and registration</a>")
            Return False
        End If
        If frmLicense.ValidateUser(filename, "MDCbyRentafen", "D1001", sUser, errMsg) = False Then
            ShowRegNotification(oResponse, errMsg)
            Return False
        End If
        If errMsg <> "" Then
        End If

        Return True

    End Function

    ''' <summary>
    ''' Fetches a URL string once per session from a remote text file and caches it, trimmed, under
    ''' "LPWebURL"; an unset entry compares equal to "" in Visual Basic, so the first call fetches.
    ''' On any exception the cached value is returned as is, which is Nothing if no fetch has
    ''' succeeded yet.
    ''' </summary>
    Public Function GetLPWebUrl(ByRef oSession As System.Web.SessionState.HttpSessionState) As String
        Dim sURL As String
        Try
            If oSession("LPWebURL") = "" Then
                Dim request As System.Net.WebRequest

                request = System.Net.WebRequest.Create("http://www.vendor.example/DataCompass/LPWeb.txt")
                Dim response As System.Net.WebResponse = request.GetResponse()

                Dim sr As StreamReader = New StreamReader(response.GetResponseStream())

                sURL = sr.ReadToEnd

                oSession("LPWebURL") = sURL.Trim
            End If
            Return oSession("LPWebURL")
        Catch ex As Exception
            Return oSession("LPWebURL")
        End Try

    End Function
    Public Sub ShowVersionNotification(ByRef oResponse As System.Web.HttpResponse)

        ' The download file name drops the dots from the version, e.g. "2.1.0" gives "210" in the
        ' name.
        If bNewVersionAvailable Then
            oResponse.Write("<DIV class=TopDiv style='Z-INDEX:101;POSITION:absolute;width:100%;TOP:0px'><table width=100% cellspacing=0 cellpadding=0><Tr><TD valign=middle width=13px><img src='image/Info.gif' width=13 height=13 border=0></td><td class=TopDiv style='PADDING-LEFT:0px;'>&nbsp;Version (" & sgServerVersion & ") of Merlin Data Compass is now available. <a href=""http://www.vendor.example/DataCompass/MDC" & sgServerVersion.Replace(".", "") & ".exe"">Click here to download.</a></td></tr></table></DIV>")

        End If

    End Sub
    ''' <summary>
    ''' Writes an absolutely positioned banner at the top of the page; sText is inserted as raw
    ''' HTML, which is how callers embed links in the message.
    ''' </summary>
    Public Sub ShowRegNotification(ByRef oResponse As System.Web.HttpResponse, ByVal sText As String)

        oResponse.Write("<DIV class=TopDiv style='Z-INDEX:101;POSITION:absolute;width:100%;TOP:0px'><table width=100% cellspacing=0 cellpadding=0><Tr><TD valign=middle width=13px><img src='image/Info.gif' width=13 height=13 border=0></td><td class=TopDiv style='PADDING-LEFT:0px;'>&nbsp;" & sText & "</td></tr></table></DIV>")

    End Sub


End Class
