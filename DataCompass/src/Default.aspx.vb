' Records the signed-in user in session and sends the browser to the cube page. Before that, it
' compares the running assembly's version with a version string fetched over HTTP. Both versions
' and a new-version flag go into shared fields on clsCommonLib, which other pages read when they
' render. A failed fetch or unparsable text leaves the flag false. GetFileContents reads a whole
' text file and reports failure through its ByRef argument.
Imports Anthem
Imports System.IO
Imports System.Net
Imports Anthem.Utility
Imports System.Web
Imports Microsoft.AnalysisServices.AdomdClient

Partial Public Class _Default
    Inherits System.Web.UI.Page

    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        'Put user code to initialize the page here
        CheckPatchFromServer()
        If User.Identity.Name.IndexOf("\") > 0 Then
            Session("User_Name") = User.Identity.Name.Substring(User.Identity.Name.IndexOf("\") + 1)
        Else
            Session("User_Name") = User.Identity.Name
        End If

        Response.Redirect("frmOpenCube.aspx")

    End Sub


    Private Sub CheckPatchFromServer()
        'Get latest version information from server
        Dim sCurrentVersion As String
        Dim strServerVersion As String
        Dim ServerFileReader As StreamReader
        Try
            Dim myWebRequest As WebRequest = _
            System.Net.WebRequest.Create("http://www.vendor.example/DataCompass/DCVersion.txt")
            Dim myWebResponse As WebResponse = _
               myWebRequest.GetResponse()
            ServerFileReader = New StreamReader( _
              myWebResponse.GetResponseStream())

            strServerVersion = ServerFileReader.ReadToEnd()
            strServerVersion = strServerVersion.Trim()

        Catch ex As Exception
            ' Assigning 0 stores the string "0". Version.TryParse rejects it because it has no
            ' minor part, so a failed fetch never reports an update.
            strServerVersion = 0
        End Try

        'Get assembly version information from application
        Try
            Dim asm As System.Reflection.Assembly
            Dim asmName As System.Reflection.AssemblyName
            Dim asmVersion As System.Version
            asm = System.Reflection.Assembly.GetExecutingAssembly()
            asmName = asm.GetName()
            asmVersion = asmName.Version
            sCurrentVersion = asmVersion.ToString
            If sCurrentVersion Is Nothing Then
                sCurrentVersion = "1.0.0.0"
            End If
        Catch ex As Exception
            sCurrentVersion = "1.0.0.0"


        End Try

        clsCommonLib.sgLocalVersion = sCurrentVersion
        clsCommonLib.sgServerVersion = strServerVersion



        Dim vServer As System.Version = Nothing
        If System.Version.TryParse(strServerVersion, vServer) AndAlso vServer > New System.Version(sCurrentVersion) Then
            clsCommonLib.bNewVersionAvailable = True
        Else
            clsCommonLib.bNewVersionAvailable = False
        End If

    End Sub


    Public Function GetFileContents(ByVal FullPath As String, Optional ByRef ErrInfo As String = "") As String

        Dim strContents As String
        Dim objReader As StreamReader
        Try
            objReader = New StreamReader(FullPath)
            strContents = objReader.ReadToEnd()
            objReader.Close()
            Return strContents
        Catch Ex As Exception
            ' On error, the caller gets an empty string, with the exception message in ErrInfo to
            ' tell it apart from an empty file.
            ErrInfo = Ex.Message

        End Try
        Return ""
    End Function

End Class
