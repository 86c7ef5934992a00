' Stand-in for Ajax.NET (Ajax.dll), which can't be had here. RegisterTypeForAjax puts on the page a
' browser proxy Class.Method(args..., callback[, context]) for each <AjaxMethod> of the class; the call
' posts {m, a} as JSON to ajax/<Namespace.Class>,<Assembly>.ashx, where AjaxHandler (web.config
' httpHandlers) runs the method on a new instance of the class, with the session, and answers JSON
' {value} (String, String(), Boolean, DataTable as {Columns, Rows: [{column: value}]}, or null) or,
' when the method throws, status 500 with {error: {Message, Type}}. The callback gets that object;
' with no callback the call is synchronous and returns it.
Imports System.Web
Imports System.Web.UI
Imports System.Web.SessionState
Imports System.Web.Script.Serialization
Imports System.Reflection
Imports System.Data

Namespace Ajax

    Public Enum HttpSessionStateRequirement
        None
        Read
        ReadWrite
    End Enum

    <AttributeUsage(AttributeTargets.Method)>
    Public Class AjaxMethodAttribute
        Inherits Attribute
        ''' <summary>
        ''' SessionState is stored but never read. AjaxHandler always implements
        ''' IRequiresSessionState, so every call runs with read-write session state, whatever
        ''' requirement the attribute names. Ajax.NET gives the session only to methods whose
        ''' attribute asks for Read or ReadWrite. A method that relies on the session while using
        ''' the plain attribute works here but finds no session there.
        ''' </summary>
        Public ReadOnly SessionState As HttpSessionStateRequirement
        Public Sub New()
            Me.New(HttpSessionStateRequirement.None)
        End Sub
        Public Sub New(ByVal requirement As HttpSessionStateRequirement)
            SessionState = requirement
        End Sub
    End Class

    Public Class Utility
        Private Const CommonScript As String =
            "function AjaxCall(url, m, args) {" &
            " var a = Array.prototype.slice.call(args), cb = null, ctx = null;" &
            " for (var i = 0; i < a.length; i++) if (typeof a[i] == 'function') { cb = a[i]; ctx = a[i + 1]; a = a.slice(0, i); break; }" &
            " var x = new XMLHttpRequest();" &
            " x.open('POST', url, cb != null);" &
            " x.setRequestHeader('Content-Type', 'application/json; charset=utf-8');" &
            " function done() { var r; try { r = JSON.parse(x.responseText); } catch (e) { r = { error: { Message: x.status + ' ' + x.statusText, Type: 'HTTP' } }; }" &
            "  if (r.error) r.error.toString = function () { return this.Message; };" &
            "  r.request = x; r.context = ctx; return r; }" &
            " if (cb) x.onreadystatechange = function () { if (x.readyState == 4) cb(done()); };" &
            " x.send(JSON.stringify({ m: m, a: a }));" &
            " return cb ? x : done();" &
            "}"

        Public Shared Sub RegisterTypeForAjax(ByVal t As Type)
            Dim page = CType(HttpContext.Current.Handler, Page)
            Dim url = VirtualPathUtility.ToAbsolute("~/ajax/" & t.FullName & "," & t.Assembly.GetName().Name & ".ashx")
            Dim js As New Text.StringBuilder("<script type='text/javascript'>" & CommonScript & vbCrLf & "var " & t.Name & " = { url: '" & url & "' };" & vbCrLf)
            For Each m In t.GetMethods()
                If m.IsDefined(GetType(AjaxMethodAttribute), True) Then
                    js.Append(t.Name & "." & m.Name & " = function () { return AjaxCall(this.url, '" & m.Name & "', arguments); };" & vbCrLf)
                End If
            Next
            js.Append("</script>")
            If page.Form Is Nothing Then
                page.Response.Write(js.ToString())
            Else
                page.ClientScript.RegisterClientScriptBlock(GetType(Utility), t.FullName, js.ToString(), False)
            End If
        End Sub
    End Class

    Public Class AjaxHandler
        Implements IHttpHandler, IRequiresSessionState

        Public ReadOnly Property IsReusable As Boolean Implements IHttpHandler.IsReusable
            Get
                Return False
            End Get
        End Property

        Public Sub ProcessRequest(ByVal context As HttpContext) Implements IHttpHandler.ProcessRequest
            Dim json As New JavaScriptSerializer() With {.MaxJsonLength = Integer.MaxValue}
            Dim answer As New Dictionary(Of String, Object)
            Try
                Dim t = Type.GetType(IO.Path.GetFileNameWithoutExtension(context.Request.FilePath), True, True)
                Dim body As String
                Using r As New IO.StreamReader(context.Request.InputStream, Text.Encoding.UTF8)
                    body = r.ReadToEnd()
                End Using
                Dim call_ = CType(json.DeserializeObject(body), IDictionary(Of String, Object))
                Dim m = t.GetMethod(CStr(call_("m")))
                If m Is Nothing OrElse Not m.IsDefined(GetType(AjaxMethodAttribute), True) Then Throw New MissingMethodException(t.Name, CStr(call_("m")))
                Dim given = CType(call_("a"), IList)
                Dim ps = m.GetParameters()
                Dim args(ps.Length - 1) As Object
                For i = 0 To ps.Length - 1
                    args(i) = ToParameter(If(i < given.Count, given(i), Nothing), ps(i).ParameterType)
                Next
                Try
                    answer("value") = ToJson(m.Invoke(Activator.CreateInstance(t), args))
                Catch ex As TargetInvocationException
                    Throw ex.InnerException
                End Try
            Catch ex As Exception
                context.Response.StatusCode = 500
                context.Response.TrySkipIisCustomErrors = True
                answer("error") = New Dictionary(Of String, Object) From {{"Message", ex.Message}, {"Type", ex.GetType().FullName}}
            End Try
            context.Response.ContentType = "application/json"
            context.Response.ContentEncoding = Text.Encoding.UTF8
            context.Response.Write(json.Serialize(answer))
        End Sub

        Private Shared Function ToParameter(ByVal v As Object, ByVal t As Type) As Object
            If t.IsArray AndAlso TypeOf v Is IList Then
                Dim list = CType(v, IList)
                Dim arr = Array.CreateInstance(t.GetElementType(), list.Count)
                For i = 0 To list.Count - 1
                    arr.SetValue(ToParameter(list(i), t.GetElementType()), i)
                Next
                Return arr
            End If
            If v Is Nothing Then Return If(t.IsValueType, Activator.CreateInstance(t), Nothing)
            Return Microsoft.VisualBasic.CompilerServices.Conversions.ChangeType(v, t)
        End Function

        Private Shared Function ToJson(ByVal v As Object) As Object
            If Not TypeOf v Is DataTable Then Return v
            Dim dt = CType(v, DataTable)
            Dim rows As New List(Of Object)
            For Each row As DataRow In dt.Rows
                Dim o As New Dictionary(Of String, Object)
                For Each c As DataColumn In dt.Columns
                    o(c.ColumnName) = If(row.IsNull(c), Nothing, row(c))
                Next
                rows.Add(o)
            Next
            Return New Dictionary(Of String, Object) From {{"Columns", dt.Columns.Cast(Of DataColumn).Select(Function(c) c.ColumnName).ToArray()}, {"Rows", rows}}
        End Function
    End Class

End Namespace
