' Sends a file to the browser, chosen by the hdnFlag form field. Flag 1 saves posted markup as a
' timestamped spreadsheet or presentation file and returns it. Flag 2 returns a saved chart image,
' and flags 3 and 4 return a cube or PDF file named in hdnPath. Branches 3 and 4 go through
' GetApplicationFilePath, which resolves the path and refuses anything outside the application
' folder. Each branch ends the response itself, and an unknown flag writes nothing here.
Imports Anthem
Imports System.IO

Public Class FileDownload
    Inherits System.Web.UI.Page

    Protected Sub form1_Load(ByVal sender As Object, ByVal e As EventArgs) Handles Me.Load
        Dim sPath As String = Request.Form.Item("hdnPath")
        Dim sHTML As String = Request.Form.Item("hdnHTML")
        Dim strFirstHalfFileName As String = ""
        Dim Flag As String = Request.Form.Item("hdnFlag")
        Dim sFullPath As String = ""

        If Flag = "1" Then 'Go to XLS export file

            sHTML = Request.Form.Item("hdnHTML")
            Dim checkprint As String = Request.Form.Item("hdnCheck")
            sPath = Server.MapPath("users\xls")
            If Not Directory.Exists(sPath) Then
                Directory.CreateDirectory(sPath)
            End If

            ' The file name comes from the current time, with slashes turned to dashes, colons
            ' dropped and spaces turned to underscores. For example, a time part of 10:15:30 AM
            ' becomes 101530_AM.
            strFirstHalfFileName = Replace(Replace(System.DateTime.Now.ToString(), "/", "-"), ":", "")
            strFirstHalfFileName = strFirstHalfFileName.Replace(" ", "_")
            ' hdnCheck set to true, in any case, picks .xls; any other value picks .ppt.
            If (checkprint.ToLower() = "true") Then
                strFirstHalfFileName = strFirstHalfFileName & ".xls"
            Else
                strFirstHalfFileName = strFirstHalfFileName & ".ppt"
            End If

            Dim objWrite As New StreamWriter(sPath & "\" & strFirstHalfFileName)
            objWrite.WriteLine(sHTML)
            objWrite.Close()

            Response.ContentType = "application/zip"
            Response.AddHeader("content-disposition", "attachment; filename=" & strFirstHalfFileName)
            Response.WriteFile("users\xls\" & strFirstHalfFileName)
            Response.Flush()
            Response.End()

        ElseIf Flag = "2" Then  'Got to JPEG export
            If Not Directory.Exists(Server.MapPath("users\Shared\ChartPreviewExport")) Then
                Directory.CreateDirectory(Server.MapPath("users\Shared\ChartPreviewExport"))
            End If

            Dim ifile As New FileStream(Server.MapPath("users\Shared\ChartPreviewExport") & "\chart0.jpg", FileMode.Open)
            ' The array is sized to the whole file, so a single Read call fills it.
            Dim ibyteFile(CInt(ifile.Length) - 1) As Byte
            ifile.Read(ibyteFile, 0, Convert.ToInt32(ifile.Length))
            ifile.Close()

            'Set Header
            Response.AddHeader("Content-Type", "application/zip")
            Response.AddHeader("Content-Disposition", "attachment;filename=" & (Replace(Replace(System.DateTime.Now.ToString(), "/", "_"), ":", "")).Replace(" ", "_") & ".jpg;")
            Response.BinaryWrite(ibyteFile)

            Response.Flush()
            Response.End()

        ElseIf Flag = "3" Then  'Download Cubes
            ' Only .cub names pass here, and the same kind of check on .pdf guards the manual
            ' branch below.
            If Not sPath.ToLower().EndsWith(".cub") Then Exit Sub
            sFullPath = GetApplicationFilePath(sPath)
            If sFullPath Is Nothing Then Exit Sub
            ' The download name is the text after the last backslash. With no backslash,
            ' LastIndexOf returns -1 and the whole value is used.
            strFirstHalfFileName = sPath.Substring(sPath.LastIndexOf("\") + 1)

            Response.ContentType = "application/cub"
            Response.AddHeader("content-disposition", "attachment; filename=" & strFirstHalfFileName)
            Response.WriteFile(sFullPath)
            Response.Flush()
            Response.End()
        ElseIf Flag = "4" Then  'Download User Manual
            If Not sPath.ToLower().EndsWith(".pdf") Then Exit Sub
            sFullPath = GetApplicationFilePath(sPath)
            If sFullPath Is Nothing Then Exit Sub
            strFirstHalfFileName = sPath.Substring(sPath.LastIndexOf("\") + 1)

            Response.ContentType = "application/pdf"
            Response.AddHeader("content-disposition", "attachment; filename=" & strFirstHalfFileName)
            Response.WriteFile(sFullPath)
            Response.Flush()
            Response.End()

        End If
    End Sub

    ''' <summary>
    ''' Returns the full path of sFile only when it lies inside the application's physical folder,
    ''' and Nothing otherwise. Rooted paths are taken as given, and relative ones are mapped from
    ''' the current request.
    ''' </summary>
    Private Function GetApplicationFilePath(ByVal sFile As String) As String
        Try
            Dim sRoot As String = Path.GetFullPath(Request.PhysicalApplicationPath)
            ' The trailing separator keeps a sibling such as C:\appX from matching a root of
            ' C:\app in the prefix test.
            If Not sRoot.EndsWith(Path.DirectorySeparatorChar.ToString()) Then
                sRoot = sRoot & Path.DirectorySeparatorChar
            End If
            Dim sFull As String
            If Path.IsPathRooted(sFile) Then
                sFull = Path.GetFullPath(sFile)
            Else
                sFull = Path.GetFullPath(Server.MapPath(sFile))
            End If
            If sFull.StartsWith(sRoot, StringComparison.OrdinalIgnoreCase) Then
                Return sFull
            End If
        Catch ex As Exception
        End Try
        ' Any exception from mapping or normalising, such as an invalid path, also ends here.
        Return Nothing
    End Function

End Class
