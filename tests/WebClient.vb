Imports System.Net
Imports System.IO
Imports System.Text

''' <summary>
''' A browser of the running host (DC_URL): keeps its cookies (the ASP.NET session), follows no
''' redirect by itself, and gives back the status, the Location header and the body.
''' </summary>
Public Class WebClient
    ''' <summary>
    ''' The base URL should end with "/", otherwise resolving a relative path replaces its last
    ''' segment instead of appending to it.
    ''' </summary>
    Public Shared ReadOnly BaseUrl As String = If(Environment.GetEnvironmentVariable("DC_URL"), "http://127.0.0.1:8080/")
    ''' <summary>
    ''' One container is used for every request, so the session cookie set by the host is sent back
    ''' each time.
    ''' </summary>
    Public Cookies As New CookieContainer()
    ''' <summary>
    ''' These fields are overwritten by every Send and describe only the last response.
    ''' </summary>
    Public Status As Integer
    Public Location As String
    Public Body As String
    Public Bytes As Byte()
    Public ContentType As String
    Public Headers As WebHeaderCollection

    Public Function GetPage(ByVal path As String) As String
        Return Send(CreateRequest(path, "GET"))
    End Function

    ''' <summary>Posts the fields url-encoded, as a browser's form does.</summary>
    Public Function PostForm(ByVal path As String, ByVal fields As IDictionary(Of String, String)) As String
        Dim req = CreateRequest(path, "POST")
        ' Names and values are URL-escaped and joined with &; a Nothing value is sent as an empty
        ' one.
        Dim data = String.Join("&", fields.Select(Function(f) Uri.EscapeDataString(f.Key) & "=" & Uri.EscapeDataString(If(f.Value, ""))))
        req.ContentType = "application/x-www-form-urlencoded"
        Dim bytes = Encoding.UTF8.GetBytes(data)
        Using s = req.GetRequestStream()
            s.Write(bytes, 0, bytes.Length)
        End Using
        Return Send(req)
    End Function

    ''' <summary>Posts the fields and one file as multipart/form-data, as a form with a file input does.</summary>
    Public Function PostFile(ByVal path As String, ByVal fields As IDictionary(Of String, String), ByVal fileField As String, ByVal fileName As String, ByVal content As Byte()) As String
        Dim req = CreateRequest(path, "POST")
        ' A random boundary keeps the separator from turning up in the fields or the file.
        Dim b = "----dc" & Guid.NewGuid().ToString("N")
        req.ContentType = "multipart/form-data; boundary=" & b
        Dim text As New StringBuilder()
        For Each f In fields
            ' Field values are written as they are, without escaping.
            text.Append("--" & b & vbCrLf & "Content-Disposition: form-data; name=""" & f.Key & """" & vbCrLf & vbCrLf & f.Value & vbCrLf)
        Next
        text.Append("--" & b & vbCrLf & "Content-Disposition: form-data; name=""" & fileField & """; filename=""" & fileName & """" & vbCrLf & "Content-Type: application/octet-stream" & vbCrLf & vbCrLf)
        ' The tail starts with CRLF so the file's bytes are closed off before the final boundary.
        Dim head = Encoding.UTF8.GetBytes(text.ToString()), tail = Encoding.UTF8.GetBytes(vbCrLf & "--" & b & "--" & vbCrLf)
        Using s = req.GetRequestStream()
            s.Write(head, 0, head.Length)
            s.Write(content, 0, content.Length)
            s.Write(tail, 0, tail.Length)
        End Using
        Return Send(req)
    End Function

    ''' <summary>Calls a page's Ajax method as its browser proxy does (page: e.g. "DataCompass.frmOpenCube,DataCompass")
    ''' and gives back the answer: "value", or "error" with "Message".</summary>
    Public Function Ajax(ByVal page As String, ByVal method As String, ByVal ParamArray args() As Object) As Dictionary(Of String, Object)
        ' MaxJsonLength is raised so that large answers can be deserialized.
        Dim json As New System.Web.Script.Serialization.JavaScriptSerializer() With {.MaxJsonLength = Integer.MaxValue}
        Dim req = CreateRequest("ajax/" & page & ".ashx", "POST")
        req.ContentType = "application/json; charset=utf-8"
        ' The request body is an object with the method name under "m" and the arguments array
        ' under "a".
        Dim data = Encoding.UTF8.GetBytes(json.Serialize(New Dictionary(Of String, Object) From {{"m", method}, {"a", args}}))
        Using s = req.GetRequestStream()
            s.Write(data, 0, data.Length)
        End Using
        Return json.Deserialize(Of Dictionary(Of String, Object))(Send(req))
    End Function

    ''' <summary>The value of a hidden or text input in the last page (e.g. __VIEWSTATE).</summary>
    Public Function InputValue(ByVal name As String) As String
        ' Finds the first input tag whose name attribute matches exactly, whatever the order of
        ' its other attributes.
        Dim m = RegularExpressions.Regex.Match(Body, "<input[^>]*name=""" & RegularExpressions.Regex.Escape(name) & """[^>]*>", RegularExpressions.RegexOptions.IgnoreCase)
        If Not m.Success Then Return Nothing
        Dim v = RegularExpressions.Regex.Match(m.Value, "value=""([^""]*)""")
        ' A missing input gives Nothing, and an input without a value gives "".
        Return If(v.Success, WebUtility.HtmlDecode(v.Groups(1).Value), "")
    End Function

    Private Function CreateRequest(ByVal path As String, ByVal method As String) As HttpWebRequest
        Dim req = CType(WebRequest.Create(New Uri(New Uri(BaseUrl), path)), HttpWebRequest)
        req.Method = method
        req.CookieContainer = Cookies
        ' Redirects are not followed, so callers can check the 302 status and its Location.
        req.AllowAutoRedirect = False
        ' Requests time out after 120 seconds.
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
            Using m As New MemoryStream()
                resp.GetResponseStream().CopyTo(m)
                Bytes = m.ToArray()
            End Using
            ' The body is always decoded as UTF-8, even for binary downloads; Bytes keeps the raw
            ' content for those.
            Body = Encoding.UTF8.GetString(Bytes)
        End Using
        Return Body
    End Function
End Class
