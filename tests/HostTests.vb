Imports Xunit

Public Class HostTests
    <Fact>
    Public Sub DefaultGivesASessionAndGoesToTheCubePage()
        Dim web As New WebClient()
        web.GetPage("Default.aspx")
        Assert.Equal(302, web.Status)
        Assert.EndsWith("frmOpenCube.aspx", web.Location)
        Assert.Contains("ASP.NET_SessionId", web.Headers("Set-Cookie"))
    End Sub
End Class
