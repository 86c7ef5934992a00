Imports Xunit

' One host and one anonymous user for all: its preferences and the chart image are shared.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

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
