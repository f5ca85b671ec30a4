Imports System.Net
Imports System.Net.Sockets
Imports AxCEPLAN1Lib
Imports Brimeto.BELLENO.Windows

' MapView keeps its temp folder in the registry and demand files in the documents folder, so tests
' run one at a time.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

Module Host
    ' A MapView started as a host starts it, in a folder of its own: required files in dir\req, the
    ' temp folder dir\temp\fm, classes PT (point), S (string) and A (area), overlay 0 dir\site.JOB.
    Function StartView(ByRef sDir As String) As MapView
        sDir = Path.Combine(Path.GetTempPath(), "mapview-" & Guid.NewGuid.ToString("N"))
        Directory.CreateDirectory(sDir & "/req")
        Dim v As New MapView
        v.bellenoStartupOptions(MapView.enumSystemFolders.SETREQUIREDFILESFOLDER, sDir & "\req")
        v.bellenoStartupOptions(MapView.enumSystemFolders.SETTEMPFOLDER, sDir)
        v.bellenoSetFeatureClassType("PT", "P", 255, 3)
        v.bellenoSetFeatureClassType("S", "S", 65280, 0)
        v.bellenoSetFeatureClassType("A", "A", 16711680, 0)
        v.bellenoInit()
        v.bellenoSetOverlay(0, sDir & "\site.JOB", True, 0, 100000)
        Return v
    End Function

    ' What the map control holds for a point: asked of the control as MapView asks it.
    Function PointAttribute(ByVal v As MapView, ByVal iPtID As Integer, ByVal iAttrib As Integer) As String
        v.CEPlan1.jsCmd = "GetMapPointAdditional|0|" & iPtID & "|" & iAttrib & "|0"
        Return v.CEPlan1.jsCmd
    End Function

    Function Extents(ByVal v As MapView) As Double()
        Dim x1, y1, x2, y2 As Double
        v.bellenoGetMapExtents(x1, y1, x2, y2)
        Return {x1, y1, x2, y2}
    End Function

    Sub Click(ByVal v As MapView, ByVal iPtID As Integer, ByVal sCode As String, ByVal iOver As Integer)
        v.CEPlan1.RaiseOnMyClick2(v.CEPlan1, New _DCePlan1Events_MyClick2Event(iPtID, 1, 2, sCode, iOver))
    End Sub

    Function RedPixels(ByVal v As MapView) As Integer
        Using bmp As New Bitmap(v.CEPlan1.Width, v.CEPlan1.Height)
            v.CEPlan1.DrawToBitmap(bmp, New Rectangle(0, 0, bmp.Width, bmp.Height))
            Dim n As Integer = 0
            For x As Integer = 0 To bmp.Width - 1
                For y As Integer = 0 To bmp.Height - 1
                    If bmp.GetPixel(x, y).ToArgb = Color.Red.ToArgb Then n += 1
                Next
            Next
            Return n
        End Using
    End Function
End Module

' A web server on 127.0.0.1 that answers every request with one status and body, and keeps the
' request lines it was sent. As a proxy it takes the requests for the fixed hosts in the code.
Class WebServer
    Implements IDisposable
    Public ReadOnly Requests As New List(Of String)
    Private ReadOnly mListener As New TcpListener(IPAddress.Loopback, 0)
    Private ReadOnly mProxy As IWebProxy = WebRequest.DefaultWebProxy

    Sub New(ByVal sStatus As String, ByVal body() As Byte)
        mListener.Start()
        WebRequest.DefaultWebProxy = New WebProxy(Url)
        Dim t As New Threading.Thread(Sub() Serve(sStatus, body)) With {.IsBackground = True}
        t.Start()
    End Sub

    ReadOnly Property Url As String
        Get
            Return "http://127.0.0.1:" & CType(mListener.LocalEndpoint, IPEndPoint).Port & "/"
        End Get
    End Property

    Private Sub Serve(ByVal sStatus As String, ByVal body() As Byte)
        Try
            Do
                Using c As TcpClient = mListener.AcceptTcpClient(), s As NetworkStream = c.GetStream()
                    Dim r As New StreamReader(s)
                    Dim sLine As String = r.ReadLine()
                    SyncLock Requests
                        Requests.Add(sLine)
                    End SyncLock
                    Do While r.ReadLine() <> ""
                    Loop
                    Dim head() As Byte = Text.Encoding.ASCII.GetBytes("HTTP/1.0 " & sStatus & vbCrLf & "Content-Length: " & body.Length & vbCrLf & "Connection: close" & vbCrLf & vbCrLf)
                    s.Write(head, 0, head.Length)
                    s.Write(body, 0, body.Length)
                End Using
            Loop
        Catch
        End Try
    End Sub

    Sub Dispose() Implements IDisposable.Dispose
        WebRequest.DefaultWebProxy = mProxy
        mListener.Stop()
    End Sub
End Class
