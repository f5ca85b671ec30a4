' Stand-in for the map ActiveX control's interop wrapper, AxCEPLAN1Lib.AxCePlan1: the map engine and
' renderer cannot be had here (no COM, no Windows). It draws no real map and reads none of the
' engine's own files; it keeps in memory what MapView tells it through jsCmd and answers MapView's
' reads from that. The Raise* methods play the engine's side for a host or a test.
Imports System.ComponentModel
Imports System.Globalization
Imports System.IO
Imports System.Text.RegularExpressions
Imports Microsoft.Win32

Public Class _DCePlan1Events_MyClick2Event
    Public lPtNum As Integer
    Public x As Double
    Public y As Double
    Public varCode As String
    Public lSnapOverlay As Integer
    Public Sub New(ByVal lPtNum As Integer, ByVal x As Double, ByVal y As Double, ByVal varCode As String, ByVal lSnapOverlay As Integer)
        Me.lPtNum = lPtNum
        Me.x = x
        Me.y = y
        Me.varCode = varCode
        Me.lSnapOverlay = lSnapOverlay
    End Sub
End Class
Public Delegate Sub _DCePlan1Events_MyClick2EventHandler(ByVal sender As Object, ByVal e As _DCePlan1Events_MyClick2Event)

Public Class _DCePlan1Events_ProgressEvent
    Public vMsg As String
    Public Sub New(ByVal vMsg As String)
        Me.vMsg = vMsg
    End Sub
End Class
Public Delegate Sub _DCePlan1Events_ProgressEventHandler(ByVal sender As Object, ByVal e As _DCePlan1Events_ProgressEvent)

''' <summary>
''' Derives from Control, where a generated ActiveX wrapper derives from AxHost, so no ActiveX
''' control is hosted here.
''' </summary>
Public Class AxCePlan1
    Inherits Control
    Implements ISupportInitialize

    Private Class Feature
        Public Id As Integer
        Public X, Y, Z As Double
        Public Code As String
        Public Style As Integer
    End Class
    Private Class Overlay
        Public Path As String = ""
        Public MinView As String = ""
        Public MaxView As String = ""
        Public Snap As Boolean
        Public Shown As Boolean = True
        Public Annotated As Boolean = True
        Public Features As New List(Of Feature)
        Public Texts As New Dictionary(Of Integer, String)
        Public Closed As New HashSet(Of String)
    End Class
    Private Class Selected
        Public Over As Integer
        Public Code As String
        Public Nodes As List(Of Feature)
    End Class

    ' A node of string n of class CODE has the code CODE(n).
    Private Shared ReadOnly StringCode As New Regex("^(.*)\((-?\d+)\)$")
    Private ReadOnly mSettings As New Dictionary(Of Integer, String)
    Private ReadOnly mSettings2 As New Dictionary(Of Integer, String)
    Private ReadOnly mOverlays As New List(Of Overlay)
    Private mOverlayCount As Integer
    Private mView() As Double = {0, 0, 1000, 1000}
    Private mPrevView() As Double = mView
    Private ReadOnly mSelection As New List(Of Selected)
    Private mNextSelection As Integer
    Private mAnswer As String = ""
    Private mGps() As Double
    Private ReadOnly mLines As New List(Of Double())
    Private mSnapOverlay As Integer = -1

    ''' <summary>
    ''' A plain property in this stub: setting it restores no saved control state, whereas AxHost's
    ''' OcxState does.
    ''' </summary>
    Public Property OcxState As AxHost.State
    Public Event MyClick2 As _DCePlan1Events_MyClick2EventHandler
    Public Event Progress As _DCePlan1Events_ProgressEventHandler
    Public Event RedrawComplete As EventHandler

    ''' <summary>Every SetMapSetting value by its number, as the engine was last told it.</summary>
    Public ReadOnly Property Settings As IReadOnlyDictionary(Of Integer, String)
        Get
            Return mSettings
        End Get
    End Property
    ''' <summary>Every SetMapSetting2 value by its number, as the engine was last told it.</summary>
    Public ReadOnly Property Settings2 As IReadOnlyDictionary(Of Integer, String)
        Get
            Return mSettings2
        End Get
    End Property

    ''' <summary>
    ''' BeginInit and EndInit do nothing here, whereas AxHost uses the pair to manage the hosted
    ''' control's initialization.
    ''' </summary>
    Public Sub BeginInit() Implements ISupportInitialize.BeginInit
    End Sub
    Public Sub EndInit() Implements ISupportInitialize.EndInit
    End Sub

    ''' <summary>Setting runs one command "Name|arg|arg…"; reading gives that command's answer.</summary>
    Public Property jsCmd As String
        Get
            Return mAnswer
        End Get
        Set(ByVal value As String)
            mAnswer = RunCommand(value.Split("|"c))
        End Set
    End Property

    Public Sub Redraw()
        mLines.Clear()
        Invalidate()
        RaiseOnRedrawComplete(Me, EventArgs.Empty)
    End Sub
    Public Sub ZoomIn()
        Zoom(0.5)
    End Sub
    Public Sub ZoomOut()
        Zoom(2)
    End Sub
    Public Function GetMapSettingLong(ByVal n As Integer) As Integer
        If n = 1 Then Return mOverlayCount
        Return 0
    End Function
    Public Sub dlgShowOvrManager()
        Dim frm As New Form With {.Text = "Overlays"}
        Dim lst As New ListBox With {.Dock = DockStyle.Fill}
        For i As Integer = 0 To mOverlayCount - 1
            lst.Items.Add(Layer(i).Path)
        Next
        frm.Controls.Add(lst)
        frm.Show()
    End Sub

    Public Sub RaiseOnMyClick2(ByVal sender As Object, ByVal e As _DCePlan1Events_MyClick2Event)
        mSnapOverlay = e.lSnapOverlay
        RaiseEvent MyClick2(sender, e)
    End Sub
    Public Sub RaiseOnProgress(ByVal sender As Object, ByVal e As _DCePlan1Events_ProgressEvent)
        RaiseEvent Progress(sender, e)
    End Sub
    Public Sub RaiseOnRedrawComplete(ByVal sender As Object, ByVal e As EventArgs)
        RaiseEvent RedrawComplete(sender, e)
    End Sub

    Private Function RunCommand(ByVal f() As String) As String
        Select Case f(0)
            Case "SetMapSetting", "SetMapSetting2"
                Dim n As Integer = ToInt(f(1))
                Dim i As Integer = If(f.Length > 3 AndAlso f(2) = "INT", 3, 2)
                Dim v As String = If(f.Length > i, f(i), "").Trim
                If f(0) = "SetMapSetting" Then
                    mSettings(n) = v
                    Return MapSetting(n, v, v.Split(","c))
                End If
                mSettings2(n) = v
                Return MapSetting2(n, v)
            Case "AddMapPoint"
                Return AddPoint(ToInt(f(1)), ToInt(f(2)), ToDbl(f(3)), ToDbl(f(4)), ToDbl(f(5)), f(6), ToInt(f(7))).ToString
            Case "RemovePointNum"
                Layer(ToInt(f(1))).Features.RemoveAll(Function(ft) ft.Id = ToInt(f(2)))
            Case "RemoveFeature"
                Layer(ToInt(f(1))).Features.RemoveAll(Function(ft) ft.Code = f(2))
            Case "CloseFeature"
                Layer(ToInt(f(1))).Closed.Add(f(2))
            Case "GetMapPointAdditional"
                Return PointAdditional(ToInt(f(1)), ToInt(f(2)), ToInt(f(3)), f(4))
            Case "GetExtendedFeatInfo"
                Return FeatInfo(ToInt(f(1)), f(2))
            Case "SetSelectedXYZ"
                If ToDbl(f(1)) = -999.999 AndAlso ToDbl(f(2)) = -999.999 Then
                    mSelection.Clear()
                    WriteMultiMark()
                End If
            Case "AddTextFunc3"
                Dim texts As Dictionary(Of Integer, String) = Layer(ToInt(f(1))).Texts
                Dim id As Integer = ToInt(f(f.Length - 1))
                Select Case ToInt(f(2))
                    Case 1, 8
                        If f(3) = "" Then texts.Remove(id) Else texts(id) = f(3)
                    Case 9
                        If texts.ContainsKey(id) Then Return texts(id)
                        Return "#NOTFOUND#"
                End Select
            Case "QuickImport"
                Dim o As Integer = FindOverlay(f(1))
                If o >= 0 AndAlso File.Exists(f(2)) Then
                    For Each sLine As String In File.ReadAllLines(f(2))
                        Dim p() As String = sLine.Split(","c)
                        If p.Length >= 5 Then AddPoint(o, ToInt(p(0)), ToDbl(p(1)), ToDbl(p(2)), ToDbl(p(3)), p(4), -1)
                    Next
                End If
            Case "ReApplyStyles"
                Dim o As Integer = FindOverlay(f(1))
                If o >= 0 Then
                    For Each ft As Feature In mOverlays(o).Features
                        ft.Style = StyleNumber(ft.Code)
                    Next
                End If
            Case "dLineEx"
                mLines.Add({ToDbl(f(1)), ToDbl(f(2)), ToDbl(f(3)), ToDbl(f(4))})
                Invalidate()
        End Select
        Return ""
    End Function

    Private Function MapSetting(ByVal n As Integer, ByVal v As String, ByVal p() As String) As String
        Select Case n
            Case 5
                Centre(ToDbl(p(0)), ToDbl(p(1)))
            Case 6
                Return Num((mView(0) + mView(2)) / 2) & "," & Num((mView(1) + mView(3)) / 2)
            Case 72
                If p(0) <> "*" Then Return Num(mView(0)) & "," & Num(mView(3)) & "," & Num(mView(2)) & "," & Num(mView(1))
                SetView({ToDbl(p(1)), ToDbl(p(2)), ToDbl(p(3)), ToDbl(p(4))})
            Case 20
                SetView(mPrevView)
            Case 15
                Dim nodes As List(Of Feature) = Layer(ToInt(v)).Features
                If nodes.Count > 0 Then
                    Dim e() As Double = Extents(nodes)
                    Dim d As Double = Math.Max(e(2) - e(0), e(3) - e(1)) * 1.1
                    If d = 0 Then d = mView(2) - mView(0)
                    SetView({(e(0) + e(2) - d) / 2, (e(1) + e(3) - d) / 2, (e(0) + e(2) + d) / 2, (e(1) + e(3) + d) / 2})
                End If
            Case 3
                mOverlayCount = ToInt(v)
            Case 2
                Dim k As Integer = ToInt(v) - 1000
                If k >= 0 AndAlso k < mOverlays.Count Then
                    mOverlays.RemoveAt(k)
                    If k < mOverlayCount Then mOverlayCount -= 1
                End If
            Case 12
                mGps = {ToDbl(p(0)), ToDbl(p(1))}
                If p(2) = "GPS" Then Centre(mGps(0), mGps(1))
                Invalidate()
            Case 48
                Return NextString(Layer(ToInt(v))).ToString
            Case 91
                Dim ov As Overlay = Layer(ToInt(p(1)))
                Dim nodes As List(Of Feature) = ov.Features.FindAll(Function(ft) ft.Code = p(0))
                If ov.Closed.Contains(p(0)) AndAlso nodes.Count > 0 Then nodes.Add(nodes(0))
                Directory.CreateDirectory(TempFolder())
                File.WriteAllLines(TempFolder() & "\string.dmp", nodes.Select(Function(ft) ft.Id & "," & Num(ft.X) & "," & Num(ft.Y) & "," & Num(ft.Z)))
            Case Is >= 1000
                Dim ov As Overlay = Layer(n - 1000)
                Select Case ToInt(v)
                    Case 1, 2
                        ov.Shown = (ToInt(v) = 1)
                    Case 8, 9
                        ov.Annotated = (ToInt(v) = 9)
                End Select
                Invalidate()
            Case Is >= 100
                Dim ov As Overlay = Layer(n - 100)
                ov.Path = p(0)
                ov.MinView = p(1)
                ov.MaxView = p(2)
                ov.Snap = (ToInt(p(3)) = 1)
        End Select
        Return ""
    End Function

    Private Function MapSetting2(ByVal n As Integer, ByVal v As String) As String
        Select Case n
            Case 52
                Dim k As Integer = ToInt(v)
                If k < 0 OrElse k >= mOverlayCount Then Return ""
                Dim ov As Overlay = Layer(k)
                Return ov.Path & "," & ov.MinView & "," & ov.MaxView & "," & If(Not ov.Shown, "-1", If(ov.Snap, "1", "0"))
            Case 55
                mNextSelection = ToInt(v)
            Case 56
                Dim e() As Double = Extents(mSelection.SelectMany(Function(s) s.Nodes).ToList)
                Return Num(e(0)) & "," & Num(e(1)) & "," & Num(e(2)) & "," & Num(e(3))
            Case 69
                If mSnapOverlay >= 0 AndAlso mSnapOverlay < mOverlays.Count Then Return mOverlays(mSnapOverlay).Path
        End Select
        Return ""
    End Function

    Private Function AddPoint(ByVal o As Integer, ByVal id As Integer, ByVal x As Double, ByVal y As Double, ByVal z As Double, ByVal code As String, ByVal style As Integer) As Integer
        Dim ov As Overlay = Layer(o)
        Dim answer As Integer = 0
        Dim m As Match = StringCode.Match(code)
        If m.Success AndAlso ToInt(m.Groups(2).Value) = 0 Then
            answer = NextString(ov)
            code = m.Groups(1).Value & "(" & answer & ")"
        End If
        Dim ft As Feature = ov.Features.Find(Function(f) id > 0 AndAlso f.Id = id)
        If ft Is Nothing Then
            ft = New Feature With {.Id = id}
            If id <= 0 Then ft.Id = ov.Features.Select(Function(f) f.Id).DefaultIfEmpty(0).Max + 1
            ov.Features.Add(ft)
        End If
        ft.X = x
        ft.Y = y
        ft.Z = z
        ft.Code = code
        ft.Style = style
        Invalidate()
        If answer = 0 Then answer = ft.Id
        Return answer
    End Function

    Private Function PointAdditional(ByVal o As Integer, ByVal id As Integer, ByVal attrib As Integer, ByVal value As String) As String
        Dim ft As Feature = Layer(o).Features.Find(Function(f) f.Id = id)
        If ft Is Nothing Then Return ""
        Select Case attrib
            Case -19
                Return ft.Style.ToString
            Case -20
                Return ft.Code
            Case -21, -23
                Return Num(ft.X) & "," & Num(ft.Y) & "," & Num(ft.Z)
            Case -24
                SelectFeature(o, ft.Code, New List(Of Feature) From {ft})
                Return Num(ft.X) & "," & Num(ft.Y)
            Case 22
                ft.Style = ToInt(value)
                Invalidate()
        End Select
        Return ""
    End Function

    ' k+over: k 0 and 1000 give "npts,length,area,x,y,z,CODE(n)", 2000 selects and gives the same,
    ' 3000 gives the extents, 4000 selects and gives the extents.
    Private Function FeatInfo(ByVal v As Integer, ByVal feat As String) As String
        Dim o As Integer = v Mod 1000
        Dim k As Integer = v - o
        Dim ov As Overlay = Layer(o)
        Dim key As String = feat
        If Not StringCode.IsMatch(key) Then
            Dim ft As Feature = ov.Features.Find(Function(f) f.Id.ToString = feat.Trim)
            If ft Is Nothing OrElse Not StringCode.IsMatch(ft.Code) Then Return ""
            key = ft.Code
        End If
        Dim nodes As List(Of Feature) = ov.Features.FindAll(Function(f) f.Code = key)
        If nodes.Count = 0 Then Return ""
        If k = 2000 OrElse k = 4000 Then SelectFeature(o, key, nodes)
        If k >= 3000 Then
            Dim e() As Double = Extents(nodes)
            Return Num(e(0)) & "," & Num(e(1)) & "," & Num(e(2)) & "," & Num(e(3))
        End If
        Dim closed As Boolean = ov.Closed.Contains(key)
        Dim len As Double = 0
        Dim area As Double = 0
        For i As Integer = 1 To If(closed, nodes.Count, nodes.Count - 1)
            Dim a As Feature = nodes(i - 1)
            Dim b As Feature = nodes(i Mod nodes.Count)
            len += Math.Sqrt((b.X - a.X) ^ 2 + (b.Y - a.Y) ^ 2)
            area += a.X * b.Y - b.X * a.Y
        Next
        If Not closed Then area = 0
        Return nodes.Count & "," & Num(len) & "," & Num(Math.Abs(area) / 2) & "," & Num(nodes(0).X) & "," & Num(nodes(0).Y) & "," & Num(nodes(0).Z) & "," & key
    End Function

    ' The next selection goes in at the index SetMapSetting2 55 gave; index 0 starts a new one.
    Private Sub SelectFeature(ByVal o As Integer, ByVal code As String, ByVal nodes As List(Of Feature))
        Dim s As New Selected With {.Over = o, .Code = code, .Nodes = nodes}
        If mNextSelection <= 0 Then mSelection.Clear()
        If mNextSelection > 0 AndAlso mNextSelection < mSelection.Count Then
            mSelection(mNextSelection) = s
        Else
            mSelection.Add(s)
        End If
        WriteMultiMark()
        Invalidate()
    End Sub

    ' mult.mrk lists a selection of more than one feature, a line "id:code]over" each.
    Private Sub WriteMultiMark()
        Dim sFile As String = TempFolder() & "\mult.mrk"
        If mSelection.Count > 1 Then
            Directory.CreateDirectory(TempFolder())
            File.WriteAllLines(sFile, mSelection.Select(Function(s) s.Nodes(0).Id & ":" & s.Code & "]" & s.Over))
        ElseIf File.Exists(sFile) Then
            File.Delete(sFile)
        End If
    End Sub

    ' The temp folder is SetMapSetting2 73's folder, else the registry's cpnpath, followed by \temp\fm.
    Private Function TempFolder() As String
        If mSettings2.ContainsKey(73) Then Return mSettings2(73) & "\temp\fm"
        Dim sPath As String = ""
        Dim rk As RegistryKey = Registry.CurrentUser.OpenSubKey("Software\pridevik\Office", False)
        If rk IsNot Nothing Then
            sPath = CStr(rk.GetValue("cpnpath", ""))
            rk.Close()
        End If
        Return sPath & "\temp\fm"
    End Function

    ' The 1-based line number of "CODE=" in the style file (SetMapSetting 14), -1 where it has none.
    Private Function StyleNumber(ByVal code As String) As Integer
        Dim ip As Integer = code.IndexOf("(")
        If ip > 0 Then code = code.Substring(0, ip)
        If Not mSettings.ContainsKey(14) OrElse Not File.Exists(mSettings(14)) Then Return -1
        Dim lines() As String = File.ReadAllLines(mSettings(14))
        For i As Integer = 0 To lines.Length - 1
            If lines(i).StartsWith(code.ToUpper & "=") Then Return i + 1
        Next
        Return -1
    End Function

    Private Function Layer(ByVal o As Integer) As Overlay
        While mOverlays.Count <= o
            mOverlays.Add(New Overlay)
        End While
        Return mOverlays(o)
    End Function

    ' The overlay whose path is the same but for its extension.
    Private Function FindOverlay(ByVal sPath As String) As Integer
        Return mOverlays.FindIndex(Function(ov) String.Equals(NoExt(ov.Path), NoExt(sPath), StringComparison.OrdinalIgnoreCase))
    End Function
    Private Shared Function NoExt(ByVal s As String) As String
        Dim ip As Integer = s.LastIndexOf("."c)
        If ip > 0 Then Return s.Substring(0, ip)
        Return s
    End Function

    Private Shared Function NextString(ByVal ov As Overlay) As Integer
        Return ov.Features.Select(Function(f) StringCode.Match(f.Code)).Where(Function(m) m.Success).Select(Function(m) ToInt(m.Groups(2).Value)).DefaultIfEmpty(0).Max + 1
    End Function

    Private Shared Function Extents(ByVal nodes As List(Of Feature)) As Double()
        If nodes.Count = 0 Then Return {0, 0, 0, 0}
        Return {nodes.Min(Function(f) f.X), nodes.Min(Function(f) f.Y), nodes.Max(Function(f) f.X), nodes.Max(Function(f) f.Y)}
    End Function

    Private Sub SetView(ByVal v() As Double)
        mPrevView = mView
        mView = v
        Invalidate()
    End Sub
    Private Sub Centre(ByVal x As Double, ByVal y As Double, Optional ByVal dFactor As Double = 1)
        Dim w As Double = (mView(2) - mView(0)) * dFactor
        Dim h As Double = (mView(3) - mView(1)) * dFactor
        SetView({x - w / 2, y - h / 2, x + w / 2, y + h / 2})
    End Sub
    Private Sub Zoom(ByVal dFactor As Double)
        Centre((mView(0) + mView(2)) / 2, (mView(1) + mView(3)) / 2, dFactor)
    End Sub

    Private Function ToScreen(ByVal x As Double, ByVal y As Double) As PointF
        Return New PointF(CSng((x - mView(0)) / (mView(2) - mView(0)) * Width), CSng((mView(3) - y) / (mView(3) - mView(1)) * Height))
    End Function

    ' A click raises MyClick2 for the nearest feature of a shown overlay within 5 pixels, else for none.
    Protected Overrides Sub OnMouseClick(ByVal e As MouseEventArgs)
        MyBase.OnMouseClick(e)
        Dim best As Feature = Nothing
        Dim bestOver As Integer = -1
        Dim bestDist As Double = 5
        For o As Integer = 0 To Math.Min(mOverlayCount, mOverlays.Count) - 1
            If mOverlays(o).Shown Then
                For Each ft As Feature In mOverlays(o).Features
                    Dim p As PointF = ToScreen(ft.X, ft.Y)
                    Dim d As Double = Math.Sqrt((p.X - e.X) ^ 2 + (p.Y - e.Y) ^ 2)
                    If d <= bestDist Then
                        best = ft
                        bestOver = o
                        bestDist = d
                    End If
                Next
            End If
        Next
        Dim x As Double = mView(0) + e.X / Width * (mView(2) - mView(0))
        Dim y As Double = mView(3) - e.Y / Height * (mView(3) - mView(1))
        If best Is Nothing Then
            RaiseOnMyClick2(Me, New _DCePlan1Events_MyClick2Event(0, x, y, "", -1))
        Else
            RaiseOnMyClick2(Me, New _DCePlan1Events_MyClick2Event(best.Id, x, y, best.Code, bestOver))
        End If
    End Sub

    ' Features as small squares, strings as lines through their nodes, the GPS mark as a cross and
    ' the dLineEx lines.
    Protected Overrides Sub OnPaint(ByVal e As PaintEventArgs)
        Dim g As Graphics = e.Graphics
        g.Clear(Color.White)
        For o As Integer = 0 To Math.Min(mOverlayCount, mOverlays.Count) - 1
            Dim ov As Overlay = mOverlays(o)
            If ov.Shown Then
                For Each grp As IGrouping(Of String, Feature) In ov.Features.Where(Function(f) StringCode.IsMatch(f.Code)).GroupBy(Function(f) f.Code)
                    Dim pts() As PointF = grp.Select(Function(f) ToScreen(f.X, f.Y)).ToArray
                    If pts.Length > 1 AndAlso ov.Closed.Contains(grp.Key) Then
                        g.DrawPolygon(Pens.Blue, pts)
                    ElseIf pts.Length > 1 Then
                        g.DrawLines(Pens.Blue, pts)
                    End If
                Next
                For Each ft As Feature In ov.Features
                    Dim p As PointF = ToScreen(ft.X, ft.Y)
                    g.FillRectangle(Brushes.Black, p.X - 2, p.Y - 2, 5, 5)
                Next
            End If
        Next
        If mGps IsNot Nothing Then
            Dim p As PointF = ToScreen(mGps(0), mGps(1))
            g.DrawLine(Pens.Green, p.X - 8, p.Y, p.X + 8, p.Y)
            g.DrawLine(Pens.Green, p.X, p.Y - 8, p.X, p.Y + 8)
        End If
        For Each l As Double() In mLines
            g.DrawLine(Pens.Red, ToScreen(l(0), l(1)), ToScreen(l(2), l(3)))
        Next
    End Sub

    Private Shared Function ToInt(ByVal s As String) As Integer
        Return CInt(Val(s))
    End Function
    Private Shared Function ToDbl(ByVal s As String) As Double
        Return Val(s)
    End Function
    Private Shared Function Num(ByVal d As Double) As String
        Return d.ToString(CultureInfo.InvariantCulture)
    End Function
End Class
