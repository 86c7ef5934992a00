Imports System.Net
Imports System.IO
Imports System.Text

''' <summary>
''' A browser of the running host (DC_URL): keeps its cookies (the ASP.NET session), follows no
''' redirect by itself, and gives back the status, the Location header and the body.
''' </summary>
Public Class WebClient
    Public Shared ReadOnly BaseUrl As String = If(Environment.GetEnvironmentVariable("DC_URL"), "http://127.0.0.1:8080/")
    Public Cookies As New CookieContainer()
    Public Status As Integer
    Public Location As String
    Public Body As String
    Public ContentType As String
    Public Headers As WebHeaderCollection

    Public Function GetPage(ByVal path As String) As String
        Return Send(CreateRequest(path, "GET"))
    End Function

    ''' <summary>Posts the fields url-encoded, as a browser's form does.</summary>
    Public Function PostForm(ByVal path As String, ByVal fields As IDictionary(Of String, String)) As String
        Dim req = CreateRequest(path, "POST")
        Dim data = String.Join("&", fields.Select(Function(f) Uri.EscapeDataString(f.Key) & "=" & Uri.EscapeDataString(If(f.Value, ""))))
        req.ContentType = "application/x-www-form-urlencoded"
        Dim bytes = Encoding.UTF8.GetBytes(data)
        Using s = req.GetRequestStream()
            s.Write(bytes, 0, bytes.Length)
        End Using
        Return Send(req)
    End Function

    ''' <summary>The value of a hidden or text input in the last page (e.g. __VIEWSTATE).</summary>
    Public Function InputValue(ByVal name As String) As String
        Dim m = RegularExpressions.Regex.Match(Body, "<input[^>]*name=""" & RegularExpressions.Regex.Escape(name) & """[^>]*>", RegularExpressions.RegexOptions.IgnoreCase)
        If Not m.Success Then Return Nothing
        Dim v = RegularExpressions.Regex.Match(m.Value, "value=""([^""]*)""")
        Return If(v.Success, WebUtility.HtmlDecode(v.Groups(1).Value), "")
    End Function

    Private Function CreateRequest(ByVal path As String, ByVal method As String) As HttpWebRequest
        Dim req = CType(WebRequest.Create(New Uri(New Uri(BaseUrl), path)), HttpWebRequest)
        req.Method = method
        req.CookieContainer = Cookies
        req.AllowAutoRedirect = False
        req.Timeout = 120000
        Return req
    End Function

    Private Function Send(ByVal req As HttpWebRequest) As String
        Dim resp As HttpWebResponse
        Try
            resp = CType(req.GetResponse(), HttpWebResponse)
        Catch ex As WebException When ex.Response IsNot Nothing
            resp = CType(ex.Response, HttpWebResponse)
        End Try
        Using resp
            Status = CInt(resp.StatusCode)
            Location = resp.Headers("Location")
            ContentType = resp.ContentType
            Headers = resp.Headers
            Using r As New StreamReader(resp.GetResponseStream())
                Body = r.ReadToEnd()
            End Using
        End Using
        Return Body
    End Function
End Class
