' Stand-in for Anthem.NET (Anthem.dll), which can't be had here. Manager.Register(page) puts on the
' page the browser function Anthem_InvokePageMethod(name, args, callback), which posts the call back
' to the same page URL (form fields Anthem_PageMethod, Anthem_Arg0..n). On that post the page runs as
' usual up to Load; then the <Anthem.Method> of the page runs, and the answer is JSON
' {value, error, controls: {clientId: html}}, holding the new HTML of every Anthem.Panel marked
' UpdateAfterCallBack. The browser replaces those panels and hands the object to the callback.
Imports System.Web
Imports System.Web.UI
Imports System.Web.Script.Serialization

Namespace Anthem

    <AttributeUsage(AttributeTargets.Method)>
    Public Class MethodAttribute
        Inherits Attribute
    End Class

    Public Class Panel
        Inherits System.Web.UI.WebControls.Panel
        Public Property UpdateAfterCallBack As Boolean
    End Class

    Public Class Manager
        Private Const Script As String =
            "function Anthem_InvokePageMethod(name, args, cb) {" &
            " var b = 'Anthem_PageMethod=' + encodeURIComponent(name);" &
            " for (var i = 0; i < args.length; i++) b += '&Anthem_Arg' + i + '=' + encodeURIComponent(args[i] == null ? '' : args[i]);" &
            " var x = new XMLHttpRequest(); x.open('POST', location.href, true);" &
            " x.setRequestHeader('Content-Type', 'application/x-www-form-urlencoded');" &
            " x.onreadystatechange = function () { if (x.readyState != 4) return; var r;" &
            "  try { r = JSON.parse(x.responseText); } catch (e) { r = { error: x.status + ' ' + x.statusText }; }" &
            "  for (var id in (r.controls || {})) { var el = document.getElementById(id); if (el) el.outerHTML = r.controls[id]; }" &
            "  if (cb) cb(r); };" &
            " x.send(b); }"

        Public Shared Sub Register(ByVal page As Page)
            If page.Request.Form("Anthem_PageMethod") Is Nothing Then
                page.ClientScript.RegisterClientScriptBlock(GetType(Manager), "anthem", Script, True)
            Else
                AddHandler page.LoadComplete, Sub() CallBack(page)
            End If
        End Sub

        Private Shared Sub CallBack(ByVal page As Page)
            Dim answer As New Dictionary(Of String, Object)
            Dim name = page.Request.Form("Anthem_PageMethod")
            Try
                Dim m = page.GetType().GetMethod(name)
                If m Is Nothing OrElse Not m.IsDefined(GetType(MethodAttribute), True) Then Throw New MissingMethodException(page.GetType().Name, name)
                Dim ps = m.GetParameters()
                Dim args(ps.Length - 1) As Object
                For i = 0 To ps.Length - 1
                    args(i) = Microsoft.VisualBasic.CompilerServices.Conversions.ChangeType(If(page.Request.Form("Anthem_Arg" & i), ""), ps(i).ParameterType)
                Next
                Try
                    answer("value") = m.Invoke(page, args)
                Catch ex As Reflection.TargetInvocationException
                    Throw ex.InnerException
                End Try
                Dim controls As New Dictionary(Of String, Object)
                FindUpdated(page, controls)
                answer("controls") = controls
            Catch ex As Exception
                answer("error") = ex.Message
            End Try
            page.Response.Clear()
            page.Response.ContentType = "application/json"
            page.Response.Write(New JavaScriptSerializer() With {.MaxJsonLength = Integer.MaxValue}.Serialize(answer))
            page.Response.End()
        End Sub

        Private Shared Sub FindUpdated(ByVal c As Control, ByVal found As Dictionary(Of String, Object))
            Dim p = TryCast(c, Panel)
            If p IsNot Nothing AndAlso p.UpdateAfterCallBack Then
                Using sw As New IO.StringWriter(), w As New HtmlTextWriter(sw)
                    p.RenderControl(w)
                    found(p.ClientID) = sw.ToString()
                End Using
            End If
            For Each child As Control In c.Controls
                FindUpdated(child, found)
            Next
        End Sub
    End Class

End Namespace
