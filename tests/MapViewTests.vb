Imports AxCEPLAN1Lib
Imports Brimeto.BELLENO.Windows

' One test for each thing a host does with MapView, through its public calls as a host makes them.
Public Class MapViewTests
    ''' <summary>
    ''' Runs the startup calls in the order a host makes them, and checks each value Init sends to
    ''' the control through the stub's record of its settings.
    ''' </summary>
    <Fact>
    Public Sub StartUp_sets_the_folders_and_styles_and_redraws()
        Dim sDir As String = Path.Combine(Path.GetTempPath(), "mapview-" & Guid.NewGuid.ToString("N"))
        Directory.CreateDirectory(sDir & "/req")
        ' The style file's quoted FONTLIST line supplies the font list that is checked below as
        ' SetMapSetting2 11.
        File.WriteAllText(sDir & "/req/STYLE.txt", "PT=P,1,255,0" & vbCrLf & "'FONTLIST Arial,Courier" & vbCrLf)
        Dim v As New MapView
        Dim iRedraws As Integer = 0
        AddHandler v.RedrawComplete, Sub() iRedraws += 1
        v.mySetDebug(False)
        v.bellenoStartupOptions(MapView.enumSystemFolders.SETREQUIREDFILESFOLDER, sDir & "\req")
        v.bellenoStartupOptions(MapView.enumSystemFolders.SETTEMPFOLDER, sDir)
        ' Setting the temp folder has already created dir\temp\fm, so this write succeeds; the
        ' file must be gone once the folder is cleared.
        File.WriteAllText(sDir & "/temp/fm/old.tmp", "x")
        v.bellenoStartupOptions(MapView.enumSystemFolders.CLEARTEMPFOLDER, "")
        v.bellenoStartupOptions(MapView.enumSystemFolders.PREVENTOVERLAYLOAD, "")
        v.bellenoInit()
        Dim ax As AxCePlan1 = v.CEPlan1
        Assert.True(Directory.Exists(sDir & "/temp/fm"))
        Assert.False(File.Exists(sDir & "/temp/fm/old.tmp"))
        Assert.Equal("1", ax.Settings2(63))
        ' SetMapSetting 14 is also the file the stub reads, in StyleNumber, to give a point its
        ' style number.
        Assert.Equal(sDir & "\req\STYLE.txt", ax.Settings(14))
        Assert.Equal(sDir & "\req\SYMBOLS.WSF", ax.Settings(37))
        Assert.Equal("Arial,Courier", ax.Settings2(11))
        Assert.Equal("1", ax.Settings(25))
        Assert.Equal(1, iRedraws)

        ' As a web service, the temp folder goes to the control as SetMapSetting2 73, which the
        ' stub's TempFolder then uses in place of the registry path, and a redraw raises no
        ' RedrawComplete.
        v.bellenoConfigureAsWebService(True)
        v.bellenoStartupOptions(MapView.enumSystemFolders.SETTEMPFOLDER, sDir & "\web")
        Assert.Equal(sDir & "\web", ax.Settings2(73))
        Assert.True(Directory.Exists(sDir & "/web/temp/fm"))
        v.bellenoRedraw()
        Assert.Equal(1, iRedraws)
        v.bellenoConfigureAsWebService(False)
        Assert.Equal("99", ax.Settings(25))
    End Sub

    <Fact>
    Public Sub Overlays_are_set_listed_shown_and_removed()
        Dim sDir As String = Nothing
        Dim v As MapView = StartView(sDir)
        v.bellenoSetOverlay(1, sDir & "\base.GRP", False, 10, 5000)
        v.bellenoSetOverlay(2, sDir & "\extra.GRP", True, 0, 100)
        ' Overlays are listed in index order, with the paths exactly as they were given.
        Assert.Equal({sDir & "\site.JOB", sDir & "\base.GRP", sDir & "\extra.GRP"}, v.bellenoGetOverlayList())
        v.bellenoSetOverlayVisible(1, False)
        v.bellenoSetOverlayAnnotate(2, True)
        ' SetMapSetting 1000+k carries overlay k's display state: the stub reads 9 as annotation
        ' on, 8 as off, 1 as shown and 2 as hidden.
        Assert.Equal("9", v.CEPlan1.Settings(1002))
        v.bellenoSetFixedOverlays(1)
        Assert.Equal("1", v.CEPlan1.Settings(80))
        ' Each entry is the path, the flag given to SetOverlay as 1 or 0, the two view limits, and
        ' then 1 when shown; base.GRP was hidden above, so it ends in 0.
        Assert.Equal({sDir & "\site.JOB,1,0,100000,1", sDir & "\base.GRP,0,10,5000,0", sDir & "\extra.GRP,1,0,100,1"}, v.bellenoGetFullOverlayList())

        v.bellenoShowOverlayDef()
        ' The stub's overlay manager is a plain form titled Overlays, holding one ListBox of
        ' overlay paths up to the overlay count.
        Dim frm As Form = Application.OpenForms.Cast(Of Form).Last(Function(f) f.Text = "Overlays")
        Assert.Equal(v.bellenoGetOverlayList(), CType(frm.Controls(0), ListBox).Items.Cast(Of String))
        frm.Close()

        ' Removing an overlay shifts the later ones down in the stub, so extra.GRP moves to index
        ' 1.
        v.bellenoRemoveOverlay(1)
        Assert.Equal({sDir & "\site.JOB", sDir & "\extra.GRP"}, v.bellenoGetOverlayList())
        ' The list is bounded by the overlay count rather than by the overlays kept, so a count of
        ' 1 leaves only site.JOB.
        v.bellenoSetOverlayCount(1)
        Assert.Equal({sDir & "\site.JOB"}, v.bellenoGetOverlayList())

        ' Clearing overlay 0 deletes its files of every extension here, site.JOB included.
        For Each sExt As String In {"BXY", "BBK", "FET", "JOB"}
            File.WriteAllText(sDir & "/site." & sExt, "x")
        Next
        Assert.True(v.bellenoClearOverlay(0))
        Assert.Empty(Directory.GetFiles(sDir, "site.*"))
        ' Overlay 3 lies past the count of 1, so nothing is cleared and the call fails.
        Assert.False(v.bellenoClearOverlay(3))
    End Sub

    <Fact>
    Public Sub ProjectOverview_marks_each_unfinished_job()
        Dim sDir As String = Nothing
        Dim v As MapView = StartView(sDir)
        Directory.CreateDirectory(sDir & "/jobs")
        File.WriteAllText(sDir & "/jobs/a.JOB", " DB,1" & vbCrLf & "$GPS,0,1,JOBCARD,51.5,-0.25" & vbCrLf)
        File.WriteAllText(sDir & "/jobs/b~2.JOB", "$GPS,0,1,JOBCARD,52,-1" & vbCrLf)
        File.WriteAllText(sDir & "/jobs/c.JOB", "$GPS,0,1,JOBCARD,53,-2" & vbCrLf)
        File.WriteAllText(sDir & "/jobs/c.FIN", "")
        File.WriteAllText(sDir & "/jobs/NO JOB.BXY", "x")
        Dim asked As New List(Of String)
        ' Answers each REQLL2XY request, whose two numbers are the job's $GPS values, with a
        ' position: for a.JOB, 51.5 and -0.25 give 250,515.
        AddHandler v.MapProgress, Sub(sMsg)
                                      asked.Add(sMsg)
                                      v.belleno_strLatLng = (-1000 * pocUtils.nef(2, sMsg)) & "," & (10 * pocUtils.nef(1, sMsg))
                                  End Sub
        v.bellenoSetOverlay(0, sDir & "\jobs\NO JOB.GRP", False, 0, 100000)

        ' The answers are sorted because the order of a folder listing is not fixed; b~2.JOB is
        ' asked about just like a.JOB.
        Assert.Equal({"REQLL2XY,51.500000,-0.250000", "REQLL2XY,52.000000,-1.000000"}, asked.OrderBy(Function(s) s))
        Assert.False(File.Exists(sDir & "/jobs/NO JOB.BXY"))
        ' Mono lists the folder's files joined with '/', which jfn does not split, so the job's name
        ' keeps the folder's: "jobs/a".
        Dim marks As New List(Of String)
        ' Three points are read although only two jobs are marked; the missing point gives an
        ' empty code, position and annotation, which is the entry of two spaces.
        For iPt As Integer = 1 To 3
            marks.Add(v.bellenoGetCodeFromNodeID(0, iPt) & " " & PointAttribute(v, iPt, -21) & " " & v.bellenoGetPointAnnotation(0, iPt))
        Next
        ' The ~2 in b~2's name does not carry into its annotation.
        Assert.Equal({"  ", "JOBCARD 1000,520,0 jobs/b", "JOBCARD 250,515,0 jobs/a"}, marks.OrderBy(Function(s) s))
    End Sub

    <Fact>
    Public Sub Import_loads_a_csv_a_batch_and_reloads_a_job()
        Dim sDir As String = Nothing
        Dim v As MapView = StartView(sDir)
        ' Each line is id,x,y,z,code, the layout the stub's QuickImport reads.
        File.WriteAllText(sDir & "/pts.csv", "1,10,20,0,PT" & vbCrLf & "2,30,40,0,S(1)" & vbCrLf & "3,60,80,0,S(1)" & vbCrLf)
        File.WriteAllText(sDir & "/site.BXY", "x")
        ' site.GRP names overlay 0, whose path is site.JOB, because the stub compares overlay
        ' paths with their extensions removed.
        v.bellenoLoadCSV(sDir & "\site.GRP", sDir & "\pts.csv")
        Assert.False(File.Exists(sDir & "/site.BXY"))
        Assert.Equal("PT", v.bellenoGetCodeFromNodeID(0, 1))
        ' Style numbers are 1-based lines of the style file written by StartView's three classes:
        ' the first line is empty, so PT is 2, S is 3 and A is 4, and S(1) is looked up as S.
        Assert.Equal("2", PointAttribute(v, 1, -19))
        Assert.Equal("3", PointAttribute(v, 3, -19))
        Dim n As Integer, dLen, dArea, x, y, z As Double
        Assert.True(v.bellenoGetFeatureGeoInfo(0, "S(1)", n, dLen, dArea, x, y, z))
        Assert.Equal(2, n)
        ' The two nodes run from 30,40 to 60,80, a step of 30 by 40, so the length is 50.
        Assert.Equal(50.0, dLen, 6)

        ' In batch mode points are held back: AddMapPoint gives 0, and the control has no code for
        ' point 10 until the batch ends.
        Assert.True(v.bellenoSetBatchMode(True, 0))
        Assert.Equal(0, v.bellenoAddMapPoint(0, 10, 1, 2, 0, "PT"))
        Dim iLin As Integer = v.bellenoGetNextLinearID(0)
        Assert.Equal(1, iLin)
        v.bellenoAddMapLinearNode(0, 11, 0, 0, 0, "A", iLin)
        v.bellenoAddMapLinearNode(0, 12, 10, 0, 0, "A", iLin)
        Assert.Equal("", v.bellenoGetCodeFromNodeID(0, 10))
        Assert.True(v.bellenoSetBatchMode(False, 0))
        Assert.Equal("PT", v.bellenoGetCodeFromNodeID(0, 10))
        Assert.Equal("A(1)", v.bellenoGetCodeFromNodeID(0, 12))
        Assert.Equal("4", PointAttribute(v, 12, -19))
        ' Ending the batch leaves no BATCH file behind in the temp folder.
        Assert.Empty(Directory.GetFiles(sDir & "/temp/fm", "BATCH*"))

        ' The É checks that a reload keeps a non-ASCII code; the line for point 2 leaves it with
        ' the code it had from pts.csv.
        File.WriteAllText(sDir & "/site.JOB", "$GPS,0,1,CAFÉ,0,0" & vbCrLf & "$GPS,0,2,PLAIN,0,0" & vbCrLf)
        v.bellenoReloadfromJOB(sDir & "\site.JOB")
        Assert.Equal("CAFÉ", v.bellenoGetCodeFromNodeID(0, 1))
        Assert.Equal("S(1)", v.bellenoGetCodeFromNodeID(0, 2))
        ' In the stub, SetMapSetting 2 removes overlay k only for the value 1000+k, so -96 removes
        ' none.
        Assert.Equal("-96", v.CEPlan1.Settings(2))
    End Sub

    <Fact>
    Public Sub Points_are_added_moved_restyled_and_deleted()
        Dim sDir As String = Nothing
        Dim v As MapView = StartView(sDir)
        ' Id 0 takes one more than the highest id in the overlay, which is 1 in an empty overlay;
        ' a given id is kept as it is.
        Assert.Equal(1, v.bellenoAddMapPoint(0, 0, 100, 200, 0, "PT"))
        Assert.Equal(7, v.bellenoAddMapPoint(0, 7, 300, 400, 0, "PT"))
        Assert.Equal("2", PointAttribute(v, 7, -19))
        v.bellenoMovePoint(0, 7, 350, 450, 0)
        Assert.Equal("350,450,0", PointAttribute(v, 7, -21))
        Assert.Equal("PT", v.bellenoGetCodeFromNodeID(0, 7))

        Assert.True(v.bellenoReStylePoint(0, 1, "A", False))
        Assert.Equal("4", PointAttribute(v, 1, -19))
        Assert.Equal("PT", v.bellenoGetCodeFromNodeID(0, 1))
        ' There is no class NONE, so the call fails.
        Assert.False(v.bellenoReStylePoint(0, 1, "NONE", False))
        Assert.True(v.bellenoReStylePoint(0, 7, "S", True))
        Assert.Equal("S", v.bellenoGetCodeFromNodeID(0, 7))
        Assert.Equal("3", PointAttribute(v, 7, -19))

        v.bellenoSetPointAnnotation(0, 1, "Gate", False, 0)
        ' Deleting a point also drops its annotation, while point 7 is left untouched.
        v.bellenoDelPoint(0, 1)
        Assert.Equal("", v.bellenoGetCodeFromNodeID(0, 1))
        Assert.Equal("", v.bellenoGetPointAnnotation(0, 1))
        Assert.Equal("S", v.bellenoGetCodeFromNodeID(0, 7))
    End Sub

    <Fact>
    Public Sub LinearFeatures_measure_close_dump_and_remove()
        Dim sDir As String = Nothing
        Dim v As MapView = StartView(sDir)
        ' With no strings yet, the next linear id is 1.
        Dim iLin As Integer = v.bellenoGetNextLinearID(0)
        Assert.Equal(1, iLin)
        ' Each node added with id 0 gets the next free id, 1 to 3 for this string, and the call
        ' returns that id.
        Assert.Equal(1, v.bellenoAddMapLinearNode(0, 0, 0, 0, 0, "S", iLin))
        v.bellenoAddMapLinearNode(0, 0, 30, 0, 0, "S", iLin)
        Assert.Equal(3, v.bellenoAddMapLinearNode(0, 0, 30, 40, 0, "S", iLin))
        ' Linear id 0 starts a new string: the call returns its number, 2, one past S(1), and its
        ' four nodes take ids 4 to 7.
        Assert.Equal(2, v.bellenoAddMapLinearNode(0, 0, 100, 100, 5, "A", 0))
        v.bellenoAddMapLinearNode(0, 0, 110, 100, 0, "A", 2)
        v.bellenoAddMapLinearNode(0, 0, 110, 110, 0, "A", 2)
        v.bellenoAddMapLinearNode(0, 0, 100, 110, 0, "A", 2)
        ' The next linear id is one past strings 1 and 2.
        Assert.Equal(3, v.bellenoGetNextLinearID(0))
        v.bellenoCloseFeature(0, "A(2)")

        Dim n As Integer, dLen, dArea, x, y, z As Double
        ' A node id given in place of a code measures the string the node is on: node 2 lies on
        ' S(1), 0,0 to 30,0 to 30,40, which is 30 + 40 = 70 long, open so with no area, and starts
        ' at 0,0.
        Assert.True(v.bellenoGetFeatureGeoInfo(0, "2", n, dLen, dArea, x, y, z))
        Assert.Equal({3.0, 70, 0, 0, 0}, {n, dLen, dArea, x, y})
        ' Node 4 lies on the closed A(2), the 10 by 10 square from 100,100: its four sides total
        ' 40, and the stub's shoelace sum, taken around the closing edge too, gives 200, halved to
        ' an area of 100.
        Assert.True(v.bellenoGetFeatureGeoInfo(0, "4", n, dLen, dArea, x, y, z))
        Assert.Equal({4.0, 40, 100, 100, 100}, {n, dLen, dArea, x, y})

        Dim pts() As MapView.pt3d = Nothing
        Dim ids() As Integer = Nothing
        Dim bClosed As Boolean = False
        ' A closed feature is flagged, and its ids come back in the order the nodes were added.
        Assert.True(v.bellenoGetFeatureGeometry(0, "A(2)", n, pts, ids, bClosed))
        Assert.Equal(4, n)
        Assert.True(bClosed)
        Assert.Equal({4, 5, 6, 7}, ids.Take(n))
        Assert.Equal({100.0, 110, 110, 100}, pts.Take(n).Select(Function(p) p.x))
        ' bClosed is reset first so that the False checked below must come from the call.
        bClosed = False
        Assert.True(v.bellenoGetFeatureGeometry(0, "S(1)", n, pts, ids, bClosed))
        Assert.Equal({3, False}, {n, bClosed})
        Assert.Equal({0.0, 0, 40}, pts.Take(n).Select(Function(p) p.y))

        ' Removing by node id 2 takes away the whole of S(1), while A(2) remains.
        Assert.True(v.bellenoRemoveLinearFeature(0, "2"))
        Assert.False(v.bellenoGetFeatureGeoInfo(0, "S(1)", n, dLen, dArea, x, y, z))
        Assert.True(v.bellenoGetFeatureGeoInfo(0, "A(2)", n, dLen, dArea, x, y, z))
    End Sub

    <Fact>
    Public Sub FeatureClasses_are_kept_in_the_style_file()
        Dim sDir As String = Nothing
        Dim v As MapView = StartView(sDir)
        Dim iRedraws As Integer = 0
        AddHandler v.RedrawComplete, Sub() iRedraws += 1
        Assert.Equal("P", v.bellenoGetFeatureClassType("PT"))
        ' A string's code with its number, such as S(4), is looked up by its class, S.
        Assert.Equal("S", v.bellenoGetFeatureClassType("S(4)"))
        Assert.Equal("", v.bellenoGetFeatureClassType("NONE"))
        ' The class name is stored in upper case and its line is replaced in place, with 7 and 99
        ' going into the second and third fields.
        v.bellenoSetFeatureClassType("pt", "S", 99, 7)
        Assert.Equal("S", v.bellenoGetFeatureClassType("PT"))
        Assert.Equal({"", "PT=S,7,99,0,1,1,1,0,0,999,-1", "S=S,0,65280,0,3,1,1,0,1,999,-1", "A=A,0,16711680,0,3,1,1,0,1,999,-1"},
                     File.ReadAllLines(sDir & "/req/STYLE.txt"))
        ' Reloading sends the style file path again and redraws once.
        v.bellenoReloadStyles()
        Assert.Equal(sDir & "\req\STYLE.txt", v.CEPlan1.Settings(14))
        Assert.Equal(1, iRedraws)
        v.bellenoSetFontList("Arial,Verdana")
        Assert.Equal("Arial,Verdana", v.CEPlan1.Settings2(11))
    End Sub

    <Fact>
    Public Sub Annotation_is_set_read_and_cleared()
        Dim sDir As String = Nothing
        Dim v As MapView = StartView(sDir)
        v.bellenoAddMapPoint(0, 1, 10, 10, 0, "PT")
        v.bellenoAddMapPoint(0, 2, 20, 20, 0, "PT")
        ' The stub keeps one text per point id, set through AddTextFunc3 types 1 and 8 and removed
        ' by an empty text.
        v.bellenoSetPointAnnotation(0, 1, "North gate", False, 0)
        v.bellenoSetPointAnnotation(0, 2, "Pump", False, 3, 12)
        v.bellenoSetPointAnnotation(0, 0, "Nowhere", False, 0)
        Assert.Equal("North gate", v.bellenoGetPointAnnotation(0, 1))
        Assert.Equal("Pump", v.bellenoGetPointAnnotation(0, 2))
        ' The stub answers #NOTFOUND# for a point with no text, and the host receives it as an
        ' empty string.
        Assert.Equal("", v.bellenoGetPointAnnotation(0, 3))
        Assert.Equal("", v.bellenoGetPointAnnotation(0, 0))
        ' The call with True still replaces the text.
        v.bellenoSetPointAnnotation(0, 1, "Gate", True, 0)
        Assert.Equal("Gate", v.bellenoGetPointAnnotation(0, 1))
        v.bellenoSetAnnotationOn(True)
        Assert.Equal("1", v.CEPlan1.Settings2(57))
        File.WriteAllText(sDir & "/site.BTB", "x")
        ' Clearing overlay 0's annotation deletes site.BTB; overlay 4 lies past the count, so that
        ' call fails.
        Assert.True(v.bellenoClearAnnotation(0))
        Assert.False(File.Exists(sDir & "/site.BTB"))
        Assert.False(v.bellenoClearAnnotation(4))
    End Sub

    <Fact>
    Public Sub View_zooms_centres_and_goes_back()
        Dim sDir As String = Nothing
        Dim v As MapView = StartView(sDir)
        Dim iRedraws As Integer = 0
        AddHandler v.RedrawComplete, Sub() iRedraws += 1
        ' A view 200 wide centred on 500,500 spans 400,400 to 600,600.
        v.bellenoZoomToXY(500, 500, 200)
        Assert.Equal({400.0, 400, 600, 600}, Extents(v))
        ' The stub's ZoomIn halves the width about the centre, so 100 wide gives 450 to 550.
        v.bellenoZoomIn()
        Assert.Equal({450.0, 450, 550, 550}, Extents(v))
        ' ZoomOut doubles back to 400 to 600; centring then keeps the width of 200, giving 900 to
        ' 1100 by 1900 to 2100.
        v.bellenoZoomOut()
        v.bellenoSetMapCentre(1000, 2000)
        Dim x, y As Double
        v.bellenoGetMapCentre(x, y)
        Assert.Equal({1000.0, 2000}, {x, y})
        Assert.Equal({900.0, 1900, 1100, 2100}, Extents(v))
        ' The stub keeps only the view before the last change, so ZoomLast undoes the centring and
        ' returns to 400 to 600.
        v.bellenoZoomLast()
        Assert.Equal({400.0, 400, 600, 600}, Extents(v))

        v.bellenoAddMapPoint(0, 1, 100, 100, 0, "PT")
        v.bellenoAddMapPoint(0, 2, 300, 500, 0, "PT")
        ' The points span x 100 to 300 and y 100 to 500; the stub takes the larger span, 400,
        ' times 1.1, which is 440, as a square about 200,300: -20 to 420 by 80 to 520. The values
        ' are rounded because 1.1 is not exact.
        v.bellenoZoomToOverlay(0)
        Assert.Equal({-20.0, 80, 420, 520}, Extents(v).Select(Function(d) Math.Round(d, 6)))
        ' Point 2, at 300,500, is shown in a square 50 wide.
        Assert.True(v.bellenoZoomToID(0, False, 2, 50))
        Assert.Equal({275.0, 475, 325, 525}, Extents(v))
        v.bellenoAddMapLinearNode(0, 3, 0, 0, 0, "S", 1)
        v.bellenoAddMapLinearNode(0, 4, 100, 0, 0, "S", 1)
        ' With True the view takes in the whole string node 4 is on: 0,0 to 100,0 becomes a square
        ' 110 wide about 50,0.
        Assert.True(v.bellenoZoomToID(0, True, 4, 10))
        Assert.Equal({-5.0, -55, 105, 55}, Extents(v).Select(Function(d) Math.Round(d, 6)))
        Assert.False(v.bellenoZoomToID(0, False, 99))

        v.bellenoRedraw()
        Assert.Equal(1, iRedraws)
        ' With redraw off, SetMapSetting 25 is 0 and bellenoRedraw raises no RedrawComplete.
        v.bellenoSetRedraw(False)
        Assert.Equal("0", v.CEPlan1.Settings(25))
        v.bellenoRedraw()
        Assert.Equal(1, iRedraws)
    End Sub

    <Fact>
    Public Sub Selection_of_one_and_many_features()
        Dim sDir As String = Nothing
        Dim v As MapView = StartView(sDir)
        v.bellenoAddMapPoint(0, 1, 10, 10, 0, "PT")
        v.bellenoAddMapPoint(0, 2, 50, 90, 0, "PT")
        v.bellenoAddMapLinearNode(0, 3, 0, 0, 0, "S", 1)
        v.bellenoAddMapLinearNode(0, 4, 100, 0, 0, "S", 1)
        Dim sel() As MapView.ptID = Nothing
        ' A single selected feature lists as 0; the stub writes mult.mrk only for a selection of
        ' more than one.
        Assert.True(v.bellenoSetSelected(0, False, 1))
        Assert.Equal(0, v.bellenoGetSelectedList(sel))

        ' Point 99 does not exist, so two of the three are selected; their extents are 10,10 to
        ' 50,90, and the view is a square 100 wide about their centre, 30,50.
        Assert.Equal(2, v.bellenoSetMultiSelected(0, False, 3, {1, 2, 99}, 100))
        Assert.Equal(2, v.bellenoGetSelectedList(sel))
        Assert.Equal({1, 2}, sel.Take(2).Select(Function(p) p.iPtID))
        Assert.Equal({-20.0, 0, 80, 100}, Extents(v))

        ' True selects the whole string node 3 is on and zooms to it, just as ZoomToID does.
        Assert.True(v.bellenoSetSelected(0, True, 3, 20))
        Assert.Equal({-5.0, -55, 105, 55}, Extents(v).Select(Function(d) Math.Round(d, 6)))
        Assert.Equal(0, v.bellenoGetSelectedList(sel))
        Assert.Equal(1, v.bellenoSetMultiSelected(0, True, 2, {4, 1}))
        Assert.Equal(0, v.bellenoGetSelectedList(sel))
        Assert.True(v.bellenoSetSelected(0, False, -1))
        Assert.False(v.bellenoSetSelected(0, False, 99))

        ' RGB(255,0,0) is 255 and goes as SetMapSetting2 59, with the True flag as 58.
        v.bellenoSetSelectStyling(RGB(255, 0, 0), True)
        Assert.Equal({"255", "1"}, {v.CEPlan1.Settings2(59), v.CEPlan1.Settings2(58)})
        v.bellenoSetWindowingMode(1)
        v.bellenoSetAutoHighlight(True)
        v.bellenoSetSelectedBkgndWidth(4)
        Assert.Equal({"1", "1", "4"}, {v.CEPlan1.Settings2(27), v.CEPlan1.Settings2(64), v.CEPlan1.Settings2(74)})
    End Sub

    <Fact>
    Public Sub BackgroundSearch_finds_a_name_in_the_overlay_gazetteer()
        Dim sDir As String = Nothing
        Dim v As MapView = StartView(sDir)
        ' The gazetteer is the overlay's path with the extension GAZ, one line per name followed
        ' by an x, a y and a third number.
        v.bellenoSetOverlay(1, sDir & "\bk.GRP", False, 0, 100000)
        File.WriteAllText(sDir & "/bk.GAZ", "MAIN ST,500,600,80" & vbCrLf & "HIGH ST,100,200,30" & vbCrLf)
        ' HIGH ST is centred on 100,200 in a view 50 wide, and its overlay and name are set as the
        ' highlight.
        Assert.True(v.bellenoBkgndFind(1, "HIGH ST", 50, 1000))
        Assert.Equal({75.0, 175, 125, 225}, Extents(v))
        Assert.Equal("1,HIGH ST", v.CEPlan1.Settings2(60))
        ' MAIN ST is centred on 500,600 in a view 60 wide.
        Assert.True(v.bellenoBkgndFind(1, "MAIN ST", 10, 60))
        Assert.Equal({470.0, 570, 530, 630}, Extents(v))
        ' An empty name leaves only the overlay number in the highlight setting.
        v.bellenoSetBkgndHighlight(1, "")
        Assert.Equal("1,", v.CEPlan1.Settings2(60))
    End Sub

    <Fact>
    Public Sub MapClick_reports_the_feature()
        Dim sDir As String = Nothing
        Dim v As MapView = StartView(sDir)
        Dim got As String = ""
        AddHandler v.MapClickSet, Sub(id, x, y, over, code, multi, lin) got = String.Join(" ", id, x, y, over, code, multi, lin)
        ' Host's Click raises MyClick2 at 1,2; the host sees the id, x, y, overlay and code, then
        ' False and -1.
        Click(v, 7, "PT", 0)
        Assert.Equal("7 1 2 0 PT False -1", got)
        ' A click on overlay 0 gives no background attribute.
        Assert.Equal("", v.bellenoGetClickedBackgroundAttribute())
        ' A click on no feature arrives with id 0, overlay -1 and an empty code.
        Click(v, 0, "", -1)
        Assert.Equal("0 1 2 -1  False -1", got)
    End Sub

    <Fact>
    Public Sub ControlMessages_are_handled_or_passed_on()
        Dim sDir As String = Nothing
        Dim v As MapView = StartView(sDir)
        Dim ax As AxCePlan1 = v.CEPlan1
        Dim msgs As New List(Of String)
        Dim iRedraws As Integer = 0
        AddHandler v.MapProgress, Sub(m) msgs.Add(m)
        AddHandler v.RedrawComplete, Sub() iRedraws += 1
        ' HELLO is passed on to MapProgress, but REFRESHGM is not.
        ax.RaiseOnProgress(ax, New _DCePlan1Events_ProgressEvent("HELLO"))
        ax.RaiseOnProgress(ax, New _DCePlan1Events_ProgressEvent("REFRESHGM"))
        ' With the internal system menu off, SYSMENU and GPSMENU are passed on to the host.
        v.belleno_bInternalSystemMenu = False
        ax.RaiseOnProgress(ax, New _DCePlan1Events_ProgressEvent("SYSMENU"))
        ax.RaiseOnProgress(ax, New _DCePlan1Events_ProgressEvent("GPSMENU"))
        Assert.Equal({"HELLO", "SYSMENU", "GPSMENU"}, msgs)
        ' After GPSMENU, centring on the GPS is off and SetMapSetting 12 ends in a lower-case gps;
        ' the stub centres only for GPS in upper case.
        Assert.False(v.belleno_bCentreOnGPS)
        Assert.Equal("0.000,0.000,gps", ax.Settings(12))

        Directory.CreateDirectory(sDir & "/other")
        ' TEMPDIR moves the temp folder, so the batch file then goes to the other folder, and the
        ' message itself never reaches MapProgress.
        ax.RaiseOnProgress(ax, New _DCePlan1Events_ProgressEvent("TEMPDIR " & sDir & "\other\"))
        Assert.True(v.bellenoSetBatchMode(True, 0))
        Assert.Single(Directory.GetFiles(sDir & "/other", "BATCH*.CSV"))
        Assert.Equal(3, msgs.Count)
        ' A RedrawComplete raised by the control reaches the host once.
        ax.RaiseOnRedrawComplete(ax, EventArgs.Empty)
        Assert.Equal(1, iRedraws)
    End Sub

    <Fact>
    Public Sub GPS_marks_and_follows_the_position()
        Dim sDir As String = Nothing
        Dim v As MapView = StartView(sDir)
        v.bellenoGPSIcon(2)
        Assert.Equal("2", v.CEPlan1.Settings2(32))
        ' Positions are sent with three decimals, and GPS in upper case makes the stub centre the
        ' view on them.
        v.bellenoSetGPS(500, 600)
        Assert.Equal("500.000,600.000,GPS", v.CEPlan1.Settings(12))
        Dim x, y As Double
        v.bellenoGetMapCentre(x, y)
        Assert.Equal({500.0, 600}, {x, y})
        ' With centring off, the tag is gps and the centre stays at 500,600.
        v.belleno_bCentreOnGPS = False
        v.bellenoSetGPS(10, 20)
        Assert.Equal("10.000,20.000,gps", v.CEPlan1.Settings(12))
        v.bellenoGetMapCentre(x, y)
        Assert.Equal({500.0, 600}, {x, y})
    End Sub

    <Fact>
    Public Sub DemandMapping_asks_the_chosen_source()
        Dim sDir As String = Nothing
        Dim v As MapView = StartView(sDir)
        ' The image is fetched for the overlay DEMAND.GRP and saved beside it as DEMAND.jpg
        ' together with DEMAND.SFC.
        v.bellenoSetOverlay(1, sDir & "\DEMAND.GRP", False, 0, 100000)
        ' Answers every MapProgress with a latitude and longitude, which the Google requests use
        ' as their centre.
        AddHandler v.MapProgress, Sub(m) v.belleno_strLatLng = "51.5,-0.12"
        v.bellenoSetDemandSettings(1, 100000, False)
        v.Size = New Size(642, 240)
        Dim body() As Byte = {255, 216, 1, 2, 3}
        ' WebServer acts as the proxy for every web request, answers each with body, and keeps the
        ' request lines.
        Using web As New WebServer("200 OK", body)
            v.mnuWMS_GetMapMasterMap.PerformClick()
            ' The starting view, 0 to 1000, centred on 500,500, is requested 1600 wide, 500 ± 800,
            ' and the SFC holds centre x, centre y and that width.
            Assert.Contains("LAYERS=osmastermaptoponew&BBOX=-300,-300,1300,1300&WIDTH=800", web.Requests.Last)
            Assert.Equal(body, File.ReadAllBytes(sDir & "/DEMAND.jpg"))
            Assert.Equal("500.000,500.000,1600.000" & Environment.NewLine, File.ReadAllText(sDir & "/DEMAND.SFC"))
            ' The view then becomes the fetched image's extents.
            Assert.Equal({-300.0, -300, 1300, 1300}, Extents(v))
            Assert.Equal("0", v.CEPlan1.Settings(2))

            v.mnuWMS_GetMapAerial.PerformClick()
            Assert.Contains("/centredimage.asp?", web.Requests.Last)
            v.mnuWMS_GoogleHybrid.PerformClick()
            Assert.Contains("maptype=hybrid", web.Requests.Last)
            v.mnuWMS_GoogleStreetMap.PerformClick()
            Assert.Contains("maptype=roadmap", web.Requests.Last)
            Assert.Contains("center=51.500000,-0.120000", web.Requests.Last)

            ' With source 2, RequestDemand asks for the view's centre, which is 500,500 after
            ' ZoomToXY.
            v.bellenoSetDemandSettings(2, 300, False)
            v.bellenoZoomToXY(500, 500, 200)
            v.bellenoRequestDemand()
            Assert.Contains("CentreX=500&CentreY=500", web.Requests.Last)
            ' There are five requests: one for each menu item clicked and one for RequestDemand.
            Assert.Equal(5, web.Requests.Count)
        End Using
    End Sub

    <Fact>
    Public Sub TracePolygon_is_drawn_over_the_map_until_cleared()
        Dim sDir As String = Nothing
        Dim v As MapView = StartView(sDir)
        Dim pts() As MapView.pt3d = {New MapView.pt3d With {.x = 100, .y = 100}, New MapView.pt3d With {.x = 900, .y = 100}, New MapView.pt3d With {.x = 900, .y = 900}}
        ' The stub draws only its dLineEx lines in red, so counting red pixels measures the trace.
        Assert.Equal(0, RedPixels(v))
        v.bellenoSetTracePoly(3, pts, True, "A")
        Dim iTrace As Integer = RedPixels(v)
        Assert.True(iTrace > 400)
        ' The stub's Redraw clears its lines before raising RedrawComplete, so an unchanged count
        ' means the trace is drawn again after each redraw.
        v.bellenoRedraw()
        Assert.Equal(iTrace, RedPixels(v))
        ' A count of 0 removes the trace, and after a redraw no red remains.
        v.bellenoSetTracePoly(0, pts, False)
        v.bellenoRedraw()
        Assert.Equal(0, RedPixels(v))
    End Sub

    <Fact>
    Public Sub DisplaySettings_reach_the_control()
        Dim sDir As String = Nothing
        Dim v As MapView = StartView(sDir)
        Dim ax As AxCePlan1 = v.CEPlan1
        v.bellenoSetActiveEdges(True)
        Assert.Equal({"1", "1"}, {ax.Settings(19), ax.Settings(13)})
        v.bellenoSetRedrawOptions(MapView.enumRedrawOptions.FULLMOBILEREDRAW, True)
        v.bellenoSetRedrawOptions(MapView.enumRedrawOptions.ROADSIDEVIEW, False)
        Assert.Equal({"1", "0"}, {ax.Settings2(51), ax.Settings2(26)})
        ' Whole-number settings are rounded, 25.4 to 25 and 300.6 to 301, and the factor 1.25 is
        ' sent as 125.
        v.bellenoSetZoominLimit(25.4)
        v.bellenoSetQuickDrawDist(300.6)
        v.bellenoSetSnapTol(8)
        Assert.Equal({"25", "301", "8"}, {ax.Settings2(72), ax.Settings(27), ax.Settings2(49)})
        v.bellenoSetHIRESmargins(True)
        v.bellenoSetFontSymFactor(1.25)
        v.bellenoSetFillCoast(True)
        v.bellenoSetPenModeIcon(3)
        ' Soft button 2 with value 5 is sent as 2,5.
        v.bellenoSetSoftButton(2, 5)
        Assert.Equal({"1", "125", "1", "3", "2,5"}, {ax.Settings2(76), ax.Settings2(75), ax.Settings2(77), ax.Settings2(61), ax.Settings2(62)})
    End Sub

    <Fact>
    Public Sub LastError_tells_why_a_batch_failed()
        Dim sDir As String = Nothing
        Dim v As MapView = StartView(sDir)
        Assert.Equal("", v.bellenoGetLastError())
        ' Batch mode starts for overlay 5, which was never set; the points fail only when the
        ' batch ends, leaving NoOverlay as the error.
        Assert.True(v.bellenoSetBatchMode(True, 5))
        v.bellenoAddMapPoint(5, 1, 10, 10, 0, "PT")
        Assert.False(v.bellenoSetBatchMode(False, 5))
        Assert.Equal("NoOverlay", v.bellenoGetLastError())
    End Sub
End Class
