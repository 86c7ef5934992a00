Imports Xunit

''' <summary>
''' Drives the activation page over HTTP. Without a session it redirects to Default.aspx. Once
''' Default.aspx has issued one, it shows the reinstall status without the code field. A posted
''' activation only brings back the refusal, and the status stays the same.
''' </summary>
Public Class LicenceTests
    <Fact>
    Public Sub ActivationPageShowsTheStatusOnlyWithASession()
        Dim web As New WebClient()
        web.GetPage("AppActivation.aspx")
        Assert.Equal(302, web.Status)
        Assert.EndsWith("Default.aspx", web.Location)

        web.GetPage("Default.aspx")
        web.GetPage("AppActivation.aspx")
        Assert.Equal(200, web.Status)
        Assert.Contains("Application licensing info not correct, please reinstall the application", web.Body)
        Assert.DoesNotContain("txtActivationCode", web.Body)
    End Sub

    <Fact>
    Public Sub ActivatingShowsTheServiceRefusalAndChangesNothing()
        Dim web As New WebClient()
        web.GetPage("Default.aspx")
        web.GetPage("AppActivation.aspx")
        ' The view state from the preceding GET is sent back, so the post is handled as a click of
        ' btnActivate on that page.
        web.PostForm("AppActivation.aspx", New Dictionary(Of String, String) From {
            {"__VIEWSTATE", web.InputValue("__VIEWSTATE")}, {"CustomerEmail", "buyer@example.com"},
            {"txtActivationCode", "ABCD-1234"}, {"btnActivate", "Activate"}})
        Assert.Contains("Invalid activation key and email combination", web.Body)

        web.GetPage("AppActivation.aspx")
        Assert.Contains("please reinstall the application", web.Body)
    End Sub
End Class
