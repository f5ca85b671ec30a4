Imports Brimeto.BELLENO.Windows
Imports Microsoft.Win32

' The rules, branches and error paths that MapView's jobs rest on.
Public Class RuleTests
    <Fact>
    Public Sub Licence_key_it_does_not_know_leaves_the_control_unlicensed()
        ' Each run gets its own folder under the system temp path, so tests share no files.
        Dim sDir As String = Path.Combine(Path.GetTempPath(), "mapview-" & Guid.NewGuid.ToString("N"))
        Dim v As New MapView
        ' After init with this unrecognised key, Settings entries 28 and 19 and Settings2 entry 71
        ' are all expected to be absent.
        v.bellenoSetLicenceKey("0123456789abcdef")
        v.bellenoStartupOptions(MapView.enumSystemFolders.SETTEMPFOLDER, sDir)
        v.bellenoInit()
        Assert.False(v.CEPlan1.Settings.ContainsKey(28))
        Assert.False(v.CEPlan1.Settings.ContainsKey(19))
        Assert.False(v.CEPlan1.Settings2.ContainsKey(71))
    End Sub

    <Fact>
    Public Sub Init_without_a_registered_temp_path_registers_the_system_temp_path()
        ' With the stored key removed and TEMP unset, init is expected to store whatever
        ' Path.GetTempPath returns as the cpnpath value.
        Registry.CurrentUser.DeleteSubKeyTree("Software\pridevik\Office", False)
        Dim sTemp As String = Environment.GetEnvironmentVariable("TEMP")
        Environment.SetEnvironmentVariable("TEMP", Nothing)
        Try
            Dim v As New MapView
            v.bellenoInit()
            Assert.Equal(Path.GetTempPath(), Registry.CurrentUser.OpenSubKey("Software\pridevik\Office").GetValue("cpnpath"))
        Finally
            ' TEMP is restored in Finally so that other tests in the same process see it even when
            ' the assertion fails.
            Environment.SetEnvironmentVariable("TEMP", sTemp)
        End Try
    End Sub

    <Fact>
    Public Sub MapClick_multi_flag_follows_the_selection_and_linear_id_the_code()
        Dim sDir As String = Nothing
        Dim v As MapView = StartView(sDir)
        Dim got As String = ""
        ' The handler keeps only the multi-select flag and the linear id from the event.
        AddHandler v.MapClickSet, Sub(id, x, y, over, code, multi, lin) got = multi & " " & lin
        v.bellenoAddMapPoint(0, 1, 10, 10, 0, "PT")
        v.bellenoAddMapPoint(0, 2, 20, 20, 0, "PT")
        ' With two points multi-selected, the click reports multi as True, and the number inside
        ' "S(12)" becomes the linear id 12.
        v.bellenoSetMultiSelected(0, False, 2, {1, 2})
        Click(v, 5, "S(12)", 0)
        Assert.Equal("True 12", got)
        ' Selecting -1 clears the selection, so the next click reports False and takes 3 from
        ' "A(3)".
        v.bellenoSetSelected(0, False, -1)
        Click(v, 5, "A(3)", 0)
        Assert.Equal("False 3", got)
    End Sub

    <Fact>
    Public Sub MasterMap_click_reads_the_layer_fields_from_the_LAY_file()
        Dim sDir As String = Nothing
        Dim v As MapView = StartView(sDir)
        v.bellenoSetOverlay(1, sDir & "\mm.GRP", True, 0, 100000)
        ' The header line names the fields NAME and KIND after its first two entries, and each
        ' record is padded to 18 characters. The test expects "MM/1" to pick the second record
        ' (Water) and "MM/0" the first (Road). With a last value of 7 instead of 255, no attribute
        ' is returned.
        File.WriteAllText(sDir & "/mm.LAY", "***,20,NAME,KIND," & vbCrLf & "Road,Line,".PadRight(18) & vbCrLf & "Water,Area,".PadRight(18) & vbCrLf)
        Click(v, 0, "MM/1,0,0,255", 1)
        Assert.Equal("NAME:Water,KIND:Area", v.bellenoGetClickedBackgroundAttribute())
        Click(v, 0, "MM/0,0,0,255", 1)
        Assert.Equal("NAME:Road,KIND:Line", v.bellenoGetClickedBackgroundAttribute())
        Click(v, 0, "MM/1,0,0,7", 1)
        Assert.Equal("", v.bellenoGetClickedBackgroundAttribute())
    End Sub

    <Fact>
    Public Sub BackgroundSearch_looks_in_nested_gazetteers_and_fails_on_a_missing_name()
        Dim sDir As String = Nothing
        Dim v As MapView = StartView(sDir)
        ' Mono joins a folder's sub-folders to it with '/', so the overlay's folder is given with a
        ' trailing '\' for jfn to find each sub-folder's name.
        v.bellenoSetOverlay(1, sDir & "\\nest.GRP", False, 0, 100000)
        ' Each sub-folder holds a gazetteer named after it. "OAK RD" exists only in south, so
        ' finding it shows that the search descends into sub-folders.
        Directory.CreateDirectory(sDir & "/north")
        Directory.CreateDirectory(sDir & "/south")
        File.WriteAllText(sDir & "/north/north.GAZ", "ELM RD,100,100,100" & vbCrLf)
        File.WriteAllText(sDir & "/south/south.GAZ", "OAK RD,700,800,100" & vbCrLf)
        Assert.True(v.bellenoBkgndFind(1, "OAK RD", 0, 0))
        ' The found point 700,800 gives extents 500 either side of it: 200 to 1200 in x and 300 to
        ' 1300 in y.
        Assert.Equal({200.0, 300, 1200, 1300}, Extents(v))
        Assert.False(v.bellenoBkgndFind(1, "ASH RD"))
        ' The failed search leaves Settings2 entry 60 holding the last successful search, "1,OAK
        ' RD".
        Assert.Equal("1,OAK RD", v.CEPlan1.Settings2(60))
    End Sub

    <Fact>
    Public Sub BatchMode_errors_are_reported()
        Dim sDir As String = Nothing
        Dim v As MapView = StartView(sDir)
        ' Closing with no batch open fails with NoBatchOpen. Opening twice fails with BatchBusy.
        ' Closing a batch with no data fails with NoBatchData.
        Assert.False(v.bellenoSetBatchMode(False, 0))
        Assert.Equal("NoBatchOpen", v.bellenoGetLastError())
        Assert.True(v.bellenoSetBatchMode(True, 0))
        Assert.False(v.bellenoSetBatchMode(True, 0))
        Assert.Equal("BatchBusy", v.bellenoGetLastError())
        Assert.False(v.bellenoSetBatchMode(False, 0))
        Assert.Equal("NoBatchData", v.bellenoGetLastError())
        ' The writer is closed, so the batch is over: points go straight to the map and a new batch may start.
        v.bellenoAddMapPoint(0, 2, 2, 2, 0, "PT")
        Assert.Equal("PT", v.bellenoGetCodeFromNodeID(0, 2))
        Assert.True(v.bellenoSetBatchMode(True, 0))
    End Sub

    <Fact>
    Public Sub Sign_adds_the_url_safe_HMAC_SHA1_of_path_and_query()
        ' printf '/map?zoom=f&client=me' | openssl dgst -sha1 -mac HMAC -macopt hexkey:fbffbf736563 -binary | base64
        ' gives Nq2r3/sKeEKS0NdU8Z+HgSVKNsc=; the key fbffbf736563 is "-_-_c2Vj" in url-safe base64.
        Assert.Equal("http://tiles.test/map?zoom=f&client=me&signature=Nq2r3_sKeEKS0NdU8Z-HgSVKNsc=",
                     MapView.Sign("http://tiles.test/map?zoom=f&client=me", "-_-_c2Vj"))
    End Sub

    ' A MapView 400 by 200 with a DEMAND.GRP overlay and DemandConfig.txt asking the test's server.
    Private Sub WithDemandConfig(ByVal sStatus As String, ByVal body() As Byte, ByVal test As Action(Of MapView, String, WebServer))
        Dim sDir As String = Nothing
        Dim v As MapView = StartView(sDir)
        v.Size = New Size(400, 200)
        v.bellenoSetOverlay(1, sDir & "\DEMAND.GRP", False, 0, 100000)
        ' The config lives in the documents folder. It is deleted in Finally so that a failing
        ' test does not leave it behind for other tests.
        Dim sConfig As String = pocUtils.GetMyDocsFolder() & "\DemandConfig.txt"
        Using web As New WebServer(sStatus, body)
            ' The control fills {LX}, {LY}, {UX}, {UY} and {PIX} with the box corners and a pixel
            ' count.
            File.WriteAllText(sConfig, web.Url & "wms?bbox={LX},{LY},{UX},{UY}&px={PIX}")
            Try
                test(v, sDir, web)
            Finally
                File.Delete(sConfig)
            End Try
        End Using
    End Sub

    <Fact>
    Public Sub DemandConfig_request_fills_the_template_and_keeps_the_image_beside_DEMAND()
        Dim body() As Byte = {1, 2, 3, 4}
        WithDemandConfig("200 OK", body,
            Sub(v, sDir, web)
                v.bellenoRequestDemand()
                ' A fresh view asks for the box 250 to 750 on both axes with px 200. The trailing
                ' space ends the path in the request line.
                Assert.Contains("/wms?bbox=250.000,250.000,750.000,750.000&px=200 ", web.Requests.Single)
                Assert.Equal(body, File.ReadAllBytes(sDir & "/DEMAND.jpg"))
                ' DEMAND.SFC holds the centre 500,500 and the box width 750 − 250 = 500.
                Assert.Equal("500.000,500.000,500.000", File.ReadAllText(sDir & "/DEMAND.SFC").Trim)
                ' Only the very first demand moves the view to the image's scale.
                Dim first() As Double = Extents(v)
                ' After the first demand the view is expected to span 398/640 × 500 ≈ 311.09 map
                ' units, to two decimals.
                Assert.Equal(398 / 640 * 500, first(2) - first(0), 2)
                v.bellenoRequestDemand()
                Assert.Equal(first, Extents(v))
            End Sub)
    End Sub

    <Fact>
    Public Sub GPS_leaving_the_demand_extent_demands_the_area_ahead()
        WithDemandConfig("200 OK", {9},
            Sub(v, sDir, web)
                ' The stored demand centre is 500,500 with 100. A GPS fix at 549 makes no request,
                ' while 551 does. The new box is 551 ± 22.5 by 500 ± 22.5, and the SFC is
                ' rewritten with that centre and width 45.
                File.WriteAllText(sDir & "/DEMAND.SFC", "500,500,100")
                v.bellenoSetDemandSettings(10, 0, True)
                v.bellenoSetOverlayCount(2)
                v.bellenoSetGPS(549, 500)
                Assert.Empty(web.Requests)
                v.bellenoSetGPS(551, 500)
                Assert.Contains("/wms?bbox=528.500,477.500,573.500,522.500&px=200 ", web.Requests.Single)
                Assert.Equal("551.000,500.000,45.000", File.ReadAllText(sDir & "/DEMAND.SFC").Trim)
            End Sub)
    End Sub

    <Fact>
    Public Sub Demand_request_that_fails_leaves_no_image()
        WithDemandConfig("404 Not Found", {},
            Sub(v, sDir, web)
                ' An old image is planted so the test shows that a 404 deletes it, writes no SFC
                ' and shows "Request Failed".
                File.WriteAllText(sDir & "/DEMAND.jpg", "old")
                v.bellenoRequestDemand()
                Assert.Single(web.Requests)
                Assert.Equal("Request Failed", v.lblMsg.Text)
                Assert.False(File.Exists(sDir & "/DEMAND.jpg"))
                Assert.False(File.Exists(sDir & "/DEMAND.SFC"))
            End Sub)
    End Sub
End Class
