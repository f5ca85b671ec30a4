Imports Brimeto.BELLENO.Windows
Public Class SmokeTests
    <Fact>
    Public Sub Smoke()
        Dim v As New MapView
        v.bellenoStartupOptions(MapView.enumSystemFolders.SETTEMPFOLDER, "/tmp/smk")
        v.bellenoInit()
        v.bellenoSetOverlay(0, "/tmp/smk\a.JOB", True, 0, 1000)
        Dim id = v.bellenoAddMapPoint(0, 0, 5, 6, 0, "PT")
        Assert.Equal(1, id)
        Assert.Equal("PT", v.bellenoGetCodeFromNodeID(0, 1))
        Assert.Equal("c", pocUtils.jfn("a\c.txt"))
    End Sub
End Class
