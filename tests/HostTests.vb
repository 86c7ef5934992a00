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

    <Fact>
    Public Sub FolderWithoutDefaultPageIsNotFound()
        ' Served by a handler without session state.
        Dim web As New WebClient()
        web.GetPage("image/")
        Assert.Equal(404, web.Status)
    End Sub
End Class
