' The example host: a form with a MapView docked in it, started as a host starts it. A click on the
' map puts the clicked feature's id, code and coordinates in the title.
Imports Brimeto.BELLENO.Windows

Public Class ExampleForm
    Inherits Form
    ''' <summary>
    ''' Declared WithEvents so that Map_MapClickSet can take MapClickSet through its Handles clause.
    ''' </summary>
    Private WithEvents Map As New MapView With {.Dock = DockStyle.Fill}

    Public Sub New()
        Text = "MapView example"
        Size = New Size(640, 480)
        Controls.Add(Map)
        ' A fixed folder under the system temp path, used again on each run; CreateDirectory does
        ' nothing when the folder already exists.
        Dim sFolder As String = Path.Combine(Path.GetTempPath(), "mapview-example")
        Directory.CreateDirectory(sFolder & "/Required Files")
        ' The folders and the feature classes are set before bellenoInit, and overlay 0 after it,
        ' in the same order as the tests' StartView.
        Map.bellenoStartupOptions(MapView.enumSystemFolders.SETTEMPFOLDER, sFolder)
        Map.bellenoStartupOptions(MapView.enumSystemFolders.SETREQUIREDFILESFOLDER, sFolder & "\Required Files")
        Map.bellenoSetFeatureClassType("PT", "P", 255, 3)
        Map.bellenoSetFeatureClassType("S", "S", 65280, 0)
        Map.bellenoSetFeatureClassType("A", "A", 16711680, 0)
        Map.bellenoInit()
        Map.bellenoSetOverlay(0, sFolder & "\example.JOB", True, 0, 100000)

        ' bellenoAddMapPoint returns the point's id, and that id is what the annotation is
        ' attached to.
        Map.bellenoSetPointAnnotation(0, Map.bellenoAddMapPoint(0, 1, 100, 100, 0, "PT"), "Gate", False, 0)
        Map.bellenoSetPointAnnotation(0, Map.bellenoAddMapPoint(0, 2, 400, 120, 0, "PT"), "Pump", False, 0)
        Map.bellenoSetPointAnnotation(0, Map.bellenoAddMapPoint(0, 3, 250, 420, 0, "PT"), "Tree", False, 0)

        ' One new string number serves the whole line: each of its nodes is added with node id 0
        ' and that number.
        Dim iLinear As Integer = Map.bellenoGetNextLinearID(0)
        For Each pt As PointF In {New PointF(50, 300), New PointF(200, 250), New PointF(350, 320), New PointF(450, 280)}
            Map.bellenoAddMapLinearNode(0, 0, pt.X, pt.Y, 0, "S", iLinear)
        Next
        ' This is asked again after the line's nodes exist, so the area gets the next number.
        Dim iArea As Integer = Map.bellenoGetNextLinearID(0)
        For Each pt As PointF In {New PointF(150, 150), New PointF(300, 150), New PointF(300, 220), New PointF(150, 220)}
            Map.bellenoAddMapLinearNode(0, 0, pt.X, pt.Y, 0, "A", iArea)
        Next
        ' A string's code is its class followed by its number in brackets; closing A(n) joins its
        ' last node back to its first.
        Map.bellenoCloseFeature(0, "A(" & iArea & ")")

        Map.bellenoZoomToOverlay(0)
        Map.bellenoRedraw()
    End Sub

    Private Sub Map_MapClickSet(ByVal iPtId As Integer, ByVal X As Double, ByVal Y As Double, ByVal iOver As Integer, ByVal strCode As String, ByVal bIsMulti As Boolean, ByVal iLinearID As Integer) Handles Map.MapClickSet
        ' Shows the coordinates to one decimal.
        Text = "Feature " & iPtId & " " & strCode & " at " & X.ToString("0.0") & ", " & Y.ToString("0.0")
    End Sub

    Public Shared Sub Main()
        Application.Run(New ExampleForm)
    End Sub
End Class
