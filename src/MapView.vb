Option Strict Off
Option Explicit On
Imports AxCEPLAN1Lib
Imports System.IO
Imports System.Text
Imports Microsoft.Win32
Imports System.Security.Cryptography

Partial Public Class MapView
    Inherits System.Windows.Forms.UserControl

    ''' <summary>
    ''' Dividing a value in degrees by RADIAN gives radians. GetGoogleLevelExtent uses it to turn a
    ''' latitude into the argument for Math.Cos.
    ''' </summary>
    Const RADIAN As Double = 180.0 / Math.PI
    ''' <summary>
    ''' Each constant is a command number for the map control. The same number can name two settings
    ''' because SetMapSetting and SetMapSetting2 form separate command families. 27 is
    ''' SETQUICKDRAWDIST through SetMapSettingINT and SWITCHMOUSEFLAG through SetMapSetting2INT. 59
    ''' and 72 are split between the two families in the same way.
    ''' </summary>
    Const SETREDRAW As Integer = 25
    Const DRAWHILITEMARK As Integer = 12
    Const REDEFOVERLAYS As Integer = 2
    Const SETMAPCENTRE As Integer = 5
    Const GETMAPCENTRE As Integer = 6
    Const ZOOMLASTVIEW As Integer = 20
    Const SETACTIVEEDGES As Integer = 13
    Const SCALEDISPLAYMODE As Integer = 19
    Const SETQUICKDRAWDIST As Integer = 27
    Const NEXTSTRINGNUMBER As Integer = 48
    Const SETTEXTINSERTMARK As Integer = 59
    Const GETEXTENTS As Integer = 72
    Const FIXEDOVERLAYCOUNT As Integer = 80
    Const DUMPSTRING As Integer = 91
    Const CELOADFONTS As Integer = 11
    Const SETGPSXHAIR As Integer = 32
    Const SWITCHMOUSEFLAG As Integer = 27
    Const SETCOPYMSG As Integer = 28
    Const SETSATS As Integer = 36
    Const SETDEFSIZE As Integer = 40
    Const SETSNAPTOL As Integer = 49
    Const SETSELECTSHOWNODES As Integer = 58
    Const REDEFSTYLES As Integer = 14
    Const CACHESTATUS As Integer = 90
    ''' <summary>
    ''' SETOVERLAY and SETOVERLAYSTATUS are bases, not complete commands. bellenoSetOverlay sends
    ''' SETOVERLAY + overlay index, and the visibility and annotation setters send SETOVERLAYSTATUS
    ''' + overlay index. So overlay 2's definition goes out as command 102 and its status as command
    ''' 1002.
    ''' </summary>
    Const SETOVERLAY As Integer = 100
    Const SETOVERLAYSTATUS As Integer = 1000
    Const SETOVERLAYCNT As Integer = 3
    Const LOADVECTORLIB As Integer = 37
    Const SETANNOCOLOR As Integer = 60
    Const GRAYBKGND As Integer = 38
    Const ZOOMOVER As Integer = 15
    Const SETMAPSCALE As Integer = 17
    Const SETROADSIDEREDRAW As Integer = 26
    Const SETFULLMOBILEREDRAW As Integer = 51
    Const GETOVERLAYINFO As Integer = 52
    Const SETNEXTSELECTIONINDEX As Integer = 55
    Const GETSELECTIONEXTENTS As Integer = 56
    Const SETJOBANNOON As Integer = 57
    Const SETSELECTCOLOR As Integer = 59
    Const SETBKGNDHIGHLIGHTENT As Integer = 60
    Const SETPENMODEICON As Integer = 61
    Const SETSOFTBUTTONFUNCTION As Integer = 62
    Const PREVENTOVERLAYRELOAD As Integer = 63
    Const SETAUTOHILIGHT As Integer = 64
    Const GETSNAPGRP As Integer = 69
    Const DRAWPENINRED As Integer = 71
    Const SETZOOMINLIMIT As Integer = 72
    Const SETCEPLANTEMPFOLDER As Integer = 73
    Const SETBKGNDSELECTEDWIDTH As Integer = 74
    Const SETSYMFONTFACTOR As Integer = 75
    Const SETHIRESMARGINS As Integer = 76
    Const SETFILLCOAST As Integer = 77
    ''' <summary>
    ''' GETOVERCOUNT is never sent as a command. It is read through GetMapSettingLong to get the
    ''' number of overlays currently defined, which bellenoSetOverlay and the overlay list functions
    ''' loop over.
    ''' </summary>
    Const GETOVERCOUNT As Integer = 1
    ''' <summary>
    ''' Picks which SetMapSetting2 flag bellenoSetRedrawOptions switches: SETROADSIDEREDRAW or
    ''' SETFULLMOBILEREDRAW.
    ''' </summary>
    Public Enum enumRedrawOptions
        ROADSIDEVIEW = 0
        FULLMOBILEREDRAW
    End Enum
    ''' <summary>
    ''' Used for GPS history, ghost polygon nodes and the node arrays returned by
    ''' bellenoGetFeatureGeometry. z is filled only where the control reports a third value.
    ''' </summary>
    Public Structure pt3d
        Dim x As Double
        Dim y As Double
        Dim z As Double
    End Structure
    ''' <summary>
    ''' LoadDemandExtent fills ll with the smaller coordinates and ur with the larger ones. A
    ''' rectangle whose ll is all zero is treated as "no demand image yet" by
    ''' CheckSpecificRefreshNeeded.
    ''' </summary>
    Public Structure rect3d
        Dim ll As pt3d
        Dim ur As pt3d
    End Structure
    ''' <summary>
    ''' One entry of a multi-selection as read from mult.mrk by bellenoGetSelectedList: the overlay
    ''' index and the feature ID within it.
    ''' </summary>
    Public Structure ptID
        Dim iOver As Integer
        Dim iPtID As Integer
    End Structure


    ''' <summary>
    ''' gstrReqPath is the folder holding STYLE.txt and SYMBOLS.WSF. New sets it to the application
    ''' folder plus "\Required Files", and bellenoStartupOptions can replace it, which must happen
    ''' before bellenoInit reads the style file.
    ''' </summary>
    Dim gstrAppPath As String
    Dim gstrReqPath As String
    Dim gClickMode As Integer = 0
    Dim gbDebug As Boolean = False
    ' WMS variables
    Dim giWMSmode As Integer = 0
    ''' <summary>
    ''' gdWMSIdealDist is only shown and edited through the demand menu and prompt. The requested
    ''' extent itself comes from the screen width in GoGetWMSmapping.
    ''' </summary>
    Dim gdWMSIdealDist As Double = 100
    ''' <summary>
    ''' When an unforced demand finds the screen wider than gdAerialSwitch, GoGetWMSmapping switches
    ''' to the Google street map placed in the DEMAND2 overlay. bellenoSetDemandSettings sets this
    ''' to the same value as gdWMSIdealDist.
    ''' </summary>
    Dim gdAerialSwitch As Double = 1000
    Dim gbIntrinsicDemandMenu As Boolean = False
    ''' <summary>
    ''' The host fills this field from its MapProgress handler in reply to REQXY2LL or REQLL2XY
    ''' requests. doXYtoLL and doLLtoXY clear it first and read it straight after raising the event.
    ''' </summary>
    Public belleno_strLatLng As String
    Private gstrLastStyleAdded As String
    Private giLastStyleAdded As Integer
    ''' <summary>
    ''' Ghost polygon state set by bellenoSetTracePoly. While giGhostNodeCnt is above zero the
    ''' polygon is redrawn after every redraw, click and point addition, because it is drawn
    ''' directly on the map and not stored in any overlay.
    ''' </summary>
    Private giGhostNodeCnt As Integer = 0
    Private gbGhostClose As Boolean
    Private giGhostNodes() As pt3d
    ''' <summary>
    ''' Scratch folder shared with the map control: mult.mrk, string.dmp, gReq.txt and the batch CSV
    ''' files live here. TEMPDIR progress messages and bellenoStartupOptions replace it.
    ''' </summary>
    Private gstrTemp As String = "C:\temp\fm"
    Private gstrLastBackgroundData As String
    Private gbZoomOnNextGPS As Boolean = False
    ''' <summary>
    ''' Batch state. gBatchWriter is open and giBatchOverlay holds an overlay index only between
    ''' bellenoSetBatchMode(True) and bellenoSetBatchMode(False). While it is open, points for that
    ''' overlay go into the CSV instead of to the control.
    ''' </summary>
    Private gBatchWriter As StreamWriter
    Private giBatchOverlay As Integer = -1
    Private giNextBatchLinearID As Integer
    ''' <summary>
    ''' Set by bellenoSetLicenceKey. Any nonzero owner sends SETCOPYMSG during setup, and owner 1
    ''' also gets selection styling, a red pen and a kilometre scale.
    ''' </summary>
    Private giOwner As Integer = 0
    Private gbWebServer As Boolean = False
    ''' <summary>
    ''' Number of GPS fixes left before the current message panel is cleared. ShowMessage sets it to
    ''' 3, and bellenoSetGPS counts it down.
    ''' </summary>
    Private giMessageOn As Integer = 0
    ''' <summary>
    ''' While gbGPSoff is set, bellenoSetGPS ignores fixes until gdtTurnGPSOn has passed.
    ''' GoGetWMSmapping uses this to stop GPS updates from moving the view while a map image is
    ''' being fetched.
    ''' </summary>
    Private gbGPSoff As Boolean = False
    Private gdtTurnGPSOn As Date
    ''' <summary>
    ''' Blocks the automatic demand check until gdtTurnAutoDemandOn, so one GPS-triggered request is
    ''' not followed at once by another.
    ''' </summary>
    Private gbSuspendAutoDemand As Boolean = False
    Private gdtTurnAutoDemandOn As Date
    ''' <summary>
    ''' -1 means RedrawGhostPoly uses its built-in line styles. Otherwise it holds the style index
    ''' found for the name passed to bellenoSetTracePoly.
    ''' </summary>
    Private giTraceStyle As Integer = -1
    ''' <summary>
    ''' Pixel size of a demanded square image. It also converts between screen width and ground
    ''' distance in GoGetWMSmapping and ReZoomToOptimumScale. The DEMANDPIXS config setting
    ''' overrides it.
    ''' </summary>
    Private GPIXS As Integer = 640
    Private gstrLastErr As String = ""
    Public belleno_bInternalSystemMenu As Boolean = True 'Legacy
    Private gbAutoDemand As Boolean = False
    Private gbVeryFirstDemand As Boolean = True
    Public belleno_bCentreOnGPS As Boolean = True
    ''' <summary>
    ''' Position of the previous GPS fix, used by QuickSpeedEst to estimate movement between fixes.
    ''' </summary>
    Dim gptPrevGPS As pt3d
    Private gstrTempBatchFile As String = ""
    Private gbRedrawON As Boolean = True
    ''' <summary>
    ''' Ground extents of the DEMAND and DEMAND2 images, reloaded by ExamineDemandOverlays. An
    ''' all-zero rectangle means that overlay is missing, hidden or has no .SFC file yet.
    ''' </summary>
    Private _grectDemand As rect3d
    Private _grectDemand2 As rect3d

    ''' <summary>
    ''' Every command to the control is a pipe-delimited string assigned to CEPlan1.jsCmd. Any reply
    ''' is read back from the same property by jsCmd(), so a reply must be read before the next
    ''' command is sent. The INT variants insert an "INT" field before the value.
    ''' </summary>
    Private Sub SetMapSetting(ByVal iSetWhat As Integer, ByVal vSetTo As Object)   'sends a parameter to the map control
        CEPlan1.jsCmd = "SetMapSetting|" & iSetWhat & "|" & vSetTo
    End Sub
    Private Sub SetMapSettingINT(ByVal iSetWhat As Integer, ByVal vSetTo As Object)   'sends a parameter to the map control
        CEPlan1.jsCmd = "SetMapSetting|" & iSetWhat & "|INT|" & vSetTo
    End Sub
    Private Sub SetMapSetting2(ByVal iSetWhat As Integer, ByVal vSetTo As Object)   'sends a parameter to the map control
        CEPlan1.jsCmd = "SetMapSetting2|" & iSetWhat & "|" & vSetTo
    End Sub
    Private Sub SetMapSetting2INT(ByVal iSetWhat As Integer, ByVal vSetTo As Object)   'sends a parameter to the map control
        CEPlan1.jsCmd = "SetMapSetting2|" & iSetWhat & "|INT|" & vSetTo
    End Sub
    Private Sub dLineEx(ByVal x1 As Object, ByVal y1 As Object, ByVal x2 As Object, ByVal y2 As Object, ByVal vStyle As Object)
        CEPlan1.jsCmd = "dLineEx|" & x1 & "|" & y1 & "|" & x2 & "|" & y2 & "|" & vStyle
    End Sub
    ''' <summary>
    ''' Returns the control's reply to the most recent command. Callers always send the command
    ''' first, then call this.
    ''' </summary>
    Private Function jsCmd() As String  ' get a return value
        Return CEPlan1.jsCmd
    End Function
    Private Sub SetjsCmd(ByVal s As String)
        CEPlan1.jsCmd = s
    End Sub
    ''' <summary>
    ''' Returns an empty string in every case, so each "If jsErr() &lt;&gt; """ test in the callers
    ''' falls through to reading the reply.
    ''' </summary>
    Private Function jsErr() As String    ' check if return from jsmethod was an error
        Dim s As String = ""
        Return s
    End Function
    ''' <summary>
    ''' The level field is always sent as 0 and the size as 0.0, so the vlevel and vSize arguments
    ''' have no effect on the command.
    ''' </summary>
    Private Sub AddMapPoint(ByVal Vover As Object, ByVal vPtNum As Object, ByVal vEast As Object, ByVal vNorth As Object, ByVal vlevel As Object, ByVal vCode As Object, ByVal vStyle As Object, ByVal vSize As Object)
        CEPlan1.jsCmd = "AddMapPoint|" & Vover & "|" & vPtNum & "|" & vEast & "|" & vNorth & "|" & "0" & "|" & vCode & "|" & vStyle & "|0.0|"
    End Sub
    Private Sub Redraw()
        CEPlan1.Redraw()
    End Sub
    Private Sub ZoomIn()
        CEPlan1.ZoomIn()
    End Sub
    Private Sub ZoomOut()
        CEPlan1.ZoomOut()
    End Sub
    Private Sub QuickImport(ByVal vStrOver As Object, ByVal vStrCSV As Object)
        CEPlan1.jsCmd = "QuickImport|" & vStrOver & "|" & vStrCSV
    End Sub
    Private Sub ReApplyStyles(ByVal vStrOver As Object)
        CEPlan1.jsCmd = "ReApplyStyles|" & vStrOver
    End Sub
    Private Sub GetMapPointAdditional(ByVal Vover As Object, ByVal vPtNum As Object, ByVal vAttrib As Object, ByVal vValue As Object)
        ' Example: GetMapPointAdditional|<CEPLAN override number (zero for map feature pts)>|<feature ID number (ptID>|<attribute code>|<value>
        ' Example: GetMapPointAdditional|0|175275|-3|TDXXX,0,2.550930E+005,5.392132E+007,0.000000E+000|0
        CEPlan1.jsCmd = "GetMapPointAdditional|" & Vover & "|" & vPtNum & "|" & vAttrib & "|" & vValue
    End Sub
    Private Sub RemovePointNum(ByVal Vover As Object, ByVal vPtNum As Object)
        CEPlan1.jsCmd = "RemovePointNum|" & Vover & "|" & vPtNum
    End Sub
    Private Sub RemoveFeature(ByVal Vover As Object, ByVal vFeat As Object)
        CEPlan1.jsCmd = "RemoveFeature|" & Vover & "|" & vFeat
    End Sub
    Private Sub Refresh()
        CEPlan1.Refresh()
    End Sub
    Private Function GetMapSettingLong(ByVal iGet As Integer) As Integer
        Return CEPlan1.GetMapSettingLong(iGet)
    End Function
    Private Sub dlgShowOvrManager()
        CEPlan1.dlgShowOvrManager()
    End Sub
    Private Sub GetExtendedFeatInfo(ByVal Vover As Object, ByVal vFeatID As Object)
        CEPlan1.jsCmd = "GetExtendedFeatInfo|" & Vover & "|" & vFeatID & "|"
    End Sub
    Private Sub CloseFeature(ByVal vOver As Object, ByVal vFeaturename As Object)
        CEPlan1.jsCmd = "CloseFeature|" & vOver & "|" & vFeaturename
    End Sub
    Private Sub SetSelectedXY(ByVal x As Object, ByVal y As Object)
        CEPlan1.jsCmd = "SetSelectedXYZ|" & x & "|" & y
    End Sub
    ''' <summary>
    ''' Function code 1 adds an annotation and 8 updates an existing one. The pixel height is sent
    ''' negated, so the default 16 goes out as -16. ReadMapText uses code 9 with empty text and
    ''' reads the annotation back through jsCmd.
    ''' </summary>
    Private Sub AddMapText(ByVal iOver As Integer, ByVal iPtNum As Integer, ByVal strText As String, ByVal bUpdate As Boolean, ByVal iColor As Integer, ByVal iPixHgt As Integer)
        Dim iFunc As Integer = 1
        If bUpdate Then iFunc = 8
        CEPlan1.jsCmd = "AddTextFunc3|" & iOver & "|" & iFunc & "|" & strText & "|0|0|0|" & -iPixHgt & "|0|-3|" & iColor & "|0|" & iPtNum

    End Sub
    Private Function ReadMapText(ByVal iOver As Integer, ByVal iPtNum As Integer) As String
        Dim iFunc As Integer = 9
        CEPlan1.jsCmd = "AddTextFunc3|" & iOver & "|" & iFunc & "||0|0|0|-16|0|-3|1|0|" & iPtNum
        ReadMapText = jsCmd()
    End Function
    ''' <summary>
    ''' Sends GETSNAPGRP and returns the reply. handleMyClick2Event treats the reply as the path of
    ''' the background overlay that was snapped to and passes it to GetMasterMapLayerName.
    ''' </summary>
    Private Function GetSnappedToGRP() As String
        SetMapSetting2INT(GETSNAPGRP, 0) 'Get the pad JSON
        GetSnappedToGRP = CEPlan1.jsCmd()
    End Function
    ''' <summary>
    ''' Each demand menu item fixes giWMSmode before requesting: 1 MasterMap WMS, 2 aerial, 3 Google
    ''' hybrid, 4 Google streets. GoGetWMSmapping can still override the mode when DemandConfig.txt
    ''' exists or the screen is wider than gdAerialSwitch.
    ''' </summary>
    Private Sub mnuWMS_GetMapMasterMap_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuWMS_GetMapMasterMap.Click
        giWMSmode = 1
        GoGetWMSmapping()
    End Sub
    Private Sub mnuWMS_GetMapAerial_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuWMS_GetMapAerial.Click
        giWMSmode = 2
        GoGetWMSmapping()
    End Sub
    Private Sub mnuWMS_GoogleHybrid_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuWMS_GoogleHybrid.Click
        giWMSmode = 3
        GoGetWMSmapping()
    End Sub
    Private Sub mnuWMS_GoogleStreetMap_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuWMS_GoogleStreetMap.Click
        giWMSmode = 4
        GoGetWMSmapping()
    End Sub
    Private Sub mnuWMSExtents_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuWMSExtents.Click
        ' An empty reply, including Cancel, leaves the distance unchanged. Text that Val cannot
        ' parse sets it to 0.
        Dim stmp As String = InputBox("Distance:", "Set Optimum Demand Extents", gdWMSIdealDist.ToString("0"))
        If stmp = "" Then Exit Sub
        gdWMSIdealDist = Val(stmp)
    End Sub
    Private Sub PictureBox1_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)

    End Sub
    Private Function getStyleFile() As String
        getStyleFile = gstrReqPath & "\STYLE.txt"

    End Function
    ''' <summary>
    ''' Looks for a "'STYLE=" line in the file and returns the rest of that line with fixed trailing
    ''' fields appended. For example, "'STYLE=P,16,255" gives "P,16,255,0,1,1,1,0,0,999,-1". The
    ''' test is ip &gt; 0, so a marker at the very first character of the file is not matched. A
    ''' missing file or any read error returns "".
    ''' </summary>
    Private Function GetATPembeddedStyle(ByVal sATP As String) As String
        Dim sATPFeed As String = ""
        If Not (File.Exists(sATP)) Then Return ""
        Try
            Dim sr As New StreamReader(sATP)
            sATPFeed = sr.ReadToEnd
            sr.Close()
            Dim ip As Integer

            ip = sATPFeed.IndexOf("'STYLE=")

            If (ip > 0) Then
                ip += 7
                Dim ipe As Integer = sATPFeed.IndexOf(vbCrLf, ip)
                ' Without a CRLF after the marker, the style runs to the end of the file.
                If (ipe <= 0) Then ipe = sATPFeed.Length
                Dim sSty As String
                sSty = sATPFeed.Substring(ip, ipe - ip)

                sSty = sSty & ",0,1,1,1,0,0,999,-1"
                GetATPembeddedStyle = sSty
            Else
                GetATPembeddedStyle = ""
            End If

        Catch
            GetATPembeddedStyle = ""
        End Try


    End Function
    ''' <summary>
    ''' Reads the font list from the "'FONTLIST" line of the style file and passes it to the
    ''' control. The 10 characters skipped are the 9-character marker plus one separator, so
    ''' "'FONTLIST=Arial,Tahoma" yields "Arial,Tahoma". The line must end with CRLF and must not
    ''' start at offset 0, or nothing is sent.
    ''' </summary>
    Private Sub SetFontFromStyleFile(ByVal sStyleFile As String)
        Dim sSty As String
        Dim ip, ipe As Integer

        sSty = pocUtils.ReadCompleteFile(sStyleFile)

        If sSty = "" Then Exit Sub
        ip = sSty.IndexOf("'FONTLIST")

        If (ip <= 0) Then Exit Sub
        ipe = sSty.IndexOf(vbCrLf, ip)
        If (ipe <= 0) Then Exit Sub
        Dim sFontStr As String = sSty.Substring(ip + 10, ipe - ip - 10)
        bellenoSetFontList(sFontStr)

    End Sub
    Private Sub ValidateStyleFile(ByVal sStyleFile As String)

    End Sub
    ''' <summary>
    ''' Full one-time setup of the control, called from bellenoInit. Fonts are loaded before
    ''' REDEFSTYLES, styles before the vector symbol library, and overlays are redefined before the
    ''' redraw mode is set. The demand rectangles are read last, once overlays exist. Any exception
    ''' is swallowed, showing a message only in debug mode, so a failure part way through leaves the
    ''' later settings unsent.
    ''' </summary>
    Private Sub setRedrawCeplan()
        Try
            Dim vTmp As Object
            If giOwner <> 0 Then
                SetMapSetting(SETCOPYMSG, "")
            End If
            Dim vStyleFile As Object = getStyleFile()
            SetFontFromStyleFile(vStyleFile)
            If giOwner = 1 Then
                ValidateStyleFile(vStyleFile)
                bellenoSetSelectStyling(RGB(0, 255, 255), True)
                SetMapSetting2INT(DRAWPENINRED, 1)

            End If

            SetMapSettingINT(CACHESTATUS, 0)

            SetMapSetting(REDEFSTYLES, vStyleFile)

            vStyleFile = gstrReqPath & "\SYMBOLS.WSF"

            SetMapSetting(LOADVECTORLIB, vStyleFile) 'iVal <vector lib file>
            vTmp = 0
            SetMapSettingINT(REDEFOVERLAYS, vTmp)


            ' In web-server mode redraw is set to -2, and to 1 otherwise.
            ' bellenoConfigureAsWebService sends 99 when leaving web-server mode.
            If gbWebServer Then
                vTmp = -2
            Else
                vTmp = 1
            End If
            SetMapSettingINT(SETREDRAW, vTmp)


            vTmp = 0
            SetMapSettingINT(SETTEXTINSERTMARK, vTmp)  ' text inserting mark

            ' DEMANDPIXS changes the image size for every later demand and the screen-to-ground
            ' conversion used by GoGetWMSmapping and ReZoomToOptimumScale.
            If pocUtils.GetConfigSetting("DEMANDPIXS") <> "" Then
                GPIXS = pocUtils.PBint(pocUtils.GetConfigSetting("DEMANDPIXS"))
            End If

            ExamineDemandOverlays()
            If (giOwner = 1) Then
                vTmp = 3 'Show in KM
                SetMapSettingINT(SCALEDISPLAYMODE, vTmp)
            End If

        Catch
            If gbDebug Then MsgBox("Redraw err")

        End Try
    End Sub
    ''' <summary>
    ''' Keeps the control 2 pixels smaller than the user control in each direction. GoGetWMSmapping
    ''' and ReZoomToOptimumScale use Me.Width - 2 as the map's pixel width to match.
    ''' </summary>
    Private Sub ucMapView_Resize(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Resize
        CEPlan1.Width = Me.Width - 2
        CEPlan1.Height = Me.Height - 2
    End Sub
    ''' <summary>
    ''' The conversion is delegated to the host. RaiseEvent runs the MapProgress handlers
    ''' synchronously, so the handler must set belleno_strLatLng to "lat,lng" before returning. It
    ''' is cleared beforehand so an earlier answer cannot be reused. When no answer arrives a
    ''' message box is shown and False is returned.
    ''' </summary>
    Private Function doXYtoLL(ByVal x As Double, ByVal y As Double, ByRef dlat As Double, ByRef dlng As Double) As Boolean
        doXYtoLL = False

        ' Coordinates are sent with three decimals as "REQXY2LL,x,y", for example
        ' "REQXY2LL,1000.000,2000.000".
        Dim sReq As String = "REQXY2LL," & pocUtils.fn(x, 3) & "," & pocUtils.fn(y, 3)
        belleno_strLatLng = ""
        RaiseEvent MapProgress(sReq)


        If belleno_strLatLng <> "" Then
            dlat = pocUtils.nef(0, belleno_strLatLng)
            dlng = pocUtils.nef(1, belleno_strLatLng)
            doXYtoLL = True
        Else
            MsgBox("No LatLng")
            doXYtoLL = False
        End If

    End Function
    ''' <summary>
    ''' Inverse of doXYtoLL through the same host round trip. It sends "REQLL2XY,lat,lng" with six
    ''' decimals and expects "x,y" back in belleno_strLatLng.
    ''' </summary>
    Private Function doLLtoXY(ByVal dLat As Double, ByVal dLng As Double, ByRef x As Double, ByRef y As Double) As Boolean
        doLLtoXY = False
        Dim sReq As String = "REQLL2XY," & dLat.ToString("0.000000") & "," & dLng.ToString("0.000000")
        belleno_strLatLng = ""
        RaiseEvent MapProgress(sReq)

        If belleno_strLatLng <> "" Then
            x = pocUtils.nef(0, belleno_strLatLng)
            y = pocUtils.nef(1, belleno_strLatLng)
            doLLtoXY = True
        Else
            MsgBox("No XY from LatLng")
            doLLtoXY = False
        End If

    End Function
    ''' <summary>
    ''' Ground width of a GPIXS-pixel Google image at zoom level iLev. The base width is
    ''' cos(latitude) * 0.29858 * GPIXS, doubled once for each level from iLev up to 18. For level
    ''' 19 the loop does not run. At latitude 0 with GPIXS 640 the base is 191.09, and level 17
    ''' doubles it twice to 764.4.
    ''' </summary>
    Private Function GetGoogleLevelExtent(ByVal dlat As Double, ByVal iLev As Integer) As Double
        Dim dpix As Double
        dpix = Math.Cos(dlat / RADIAN) * 0.29858 * GPIXS
        Dim dRet As Double = dpix
        For i As Integer = iLev To 18
            dRet *= 2
        Next
        GetGoogleLevelExtent = dRet

    End Function
    ''' <summary>
    ''' An empty message hides the panel. The short pause lets the label paint before long work such
    ''' as a download continues on the same thread. Setting giMessageOn to 3 clears the message on
    ''' the third following GPS fix.
    ''' </summary>
    Private Sub ShowMessage(ByVal strMsg As String)
        lblMsg.Text = strMsg
        If strMsg <> "" Then
            panelMsg.Visible = True
        Else
            panelMsg.Visible = False
        End If
        pocUtils.PauseForSecs(0.1)
        giMessageOn = 3

    End Sub
    ''' <summary>
    ''' Ground width of the current view, from the left and right extents reported by the control.
    ''' </summary>
    Private Function GetMapDistAcrossScreen() As Double
        Dim x1, x2, y1, y2 As Double
        bellenoGetMapExtents(x1, y1, x2, y2)
        GetMapDistAcrossScreen = x2 - x1
    End Function
    ''' <summary>
    ''' Scans the entries "path,visible,min,max,snap" from bellenoGetFullOverlayList and returns the
    ''' path of the first overlay whose upper-cased path contains sOverName + ".GRP". Only the path
    ''' is upper-cased, so sOverName must already be upper case. "DEMAND" matches
    ''' "C:\MAPS\DEMAND.GRP" but not "C:\MAPS\DEMAND2.GRP". bVis is True only when the visibility
    ''' field is "1".
    ''' </summary>
    Private Function FindDemandOverlay(ByVal sOverName As String, ByRef bVis As Boolean) As String
        FindDemandOverlay = ""
        bVis = False

        ' Finds a Named demand overlay
        Dim sFullList As List(Of String) = bellenoGetFullOverlayList()
        Dim sOver As String
        For Each str As String In sFullList
            sOver = pocUtils.ef(0, str, ",")
            If (sOver.ToUpper.IndexOf(sOverName & ".GRP") > 0) Then
                FindDemandOverlay = sOver
                If pocUtils.ef(1, str, ",") = "1" Then bVis = True
                Exit For
            End If
        Next
    End Function
    ''' <summary>
    ''' The .SFC file beside the overlay holds the image centre x, centre y and side length, as
    ''' written by GoGetWMSmapping. For "1000,2000,400" the rectangle is (800,1800) to (1200,2200).
    ''' A hidden overlay or a missing .SFC leaves the rectangle all zero.
    ''' </summary>
    Private Sub LoadDemandExtent(ByVal sOvername As String, ByRef rectCurrentRect As rect3d)
        ' Loads the demand extent of the SPECIFIED overlay not necessariiy visible
        Dim bVis As Boolean = False
        rectCurrentRect.ll.x = 0
        rectCurrentRect.ll.y = 0
        rectCurrentRect.ur.x = 0
        rectCurrentRect.ur.y = 0
        Dim sDemandOver As String = FindDemandOverlay(sOvername, bVis)
        If sDemandOver = "" Or bVis = False Then Exit Sub ' Its not visible
        Dim sDemandSFC As String = pocUtils.ReadCompleteFile(pocUtils.extChange(sDemandOver, "SFC"))
        If sDemandSFC = "" Then Exit Sub ' Its not ready
        Dim dHalfSide As Double
        dHalfSide = pocUtils.nef(2, sDemandSFC) / 2
        rectCurrentRect.ll.x = pocUtils.nef(0, sDemandSFC) - dHalfSide
        rectCurrentRect.ll.y = pocUtils.nef(1, sDemandSFC) - dHalfSide
        rectCurrentRect.ur.x = pocUtils.nef(0, sDemandSFC) + dHalfSide
        rectCurrentRect.ur.y = pocUtils.nef(1, sDemandSFC) + dHalfSide

    End Sub
    ''' <summary>
    ''' Downloads sUrl into gstrTemp\temp.tmp, then moves it to strTarget. The URL is first written
    ''' to gReq.txt. Any stale temp file and the target are deleted before the request, so a failed
    ''' download never leaves an old image at strTarget. Any exception during the request or write
    ''' returns False.
    ''' </summary>
    Public Function getWebFile(ByVal sUrl As String, ByVal strTarget As String) As Boolean
        getWebFile = False
        pocUtils.WriteSingleLineFile(gstrTemp & "\gReq.txt", sUrl, False)

        Dim request As System.Net.WebRequest = System.Net.WebRequest.Create(sUrl)
        Dim response As System.Net.WebResponse
        Dim dataSR As Stream
        Dim sFile As String


        sFile = gstrTemp & "\temp.tmp"
        pocUtils.pbFileKill(sFile, False)

        pocUtils.pbFileKill(strTarget, False)
        Try
            response = request.GetResponse()
            dataSR = response.GetResponseStream()
            Dim memS As MemoryStream = New MemoryStream()
            Dim by(1024) As Byte
            Dim osize As Integer = 0

            ' Reads until Read returns 0, which marks the end of the response stream. Each chunk
            ' is appended to the memory stream.
            Do
                osize = dataSR.Read(by, 0, by.Length)
                memS.Write(by, 0, osize)
            Loop While (osize > 0)


            dataSR.Close()
            response.Close()
            memS.Position = 0
            ' The buffer is sized to the full response, so the whole image is written to disk in
            ' one call.
            Dim result(memS.Length - 1) As Byte
            memS.Read(result, 0, memS.Length)
            Dim f As New FileStream(sFile, FileMode.Create, FileAccess.Write)
            f.Write(result, 0, result.Length)
            f.Close()
            memS.Close()
        Catch
            Exit Function
        End Try



        If File.Exists(sFile) Then
            File.Move(sFile, strTarget)
            getWebFile = True
        End If
    End Function
    ''' <summary>
    ''' Sets the view width so a dExt-wide image fills the map at one image pixel per screen pixel.
    ''' With dExt 400, Me.Width 802 and GPIXS 640, the new view is 400 * 800 / 640 = 500 units wide
    ''' around the current centre. The return value is always True.
    ''' </summary>
    Public Function ReZoomToOptimumScale(ByVal dExt As Double) As Boolean
        ' pops the display into an optimum scale
        Dim x, y As Double
        bellenoGetMapCentre(x, y)
        bellenoSetMapCentre(x, y, dExt * (Me.Width - 2) / GPIXS)
        Return True
    End Function
    ''' <summary>
    ''' Signs a URL in the Google Maps URL-signing scheme. The URL-safe base64 key has "-" and "_"
    ''' turned back into "+" and "/" and is decoded. The ASCII path and query are hashed with
    ''' HMAC-SHA1, and the hash is base64-encoded with the same URL-safe swap and appended as
    ''' "signature". The rebuilt URL keeps only scheme, host, path and query, so a port in the input
    ''' is dropped.
    ''' </summary>
    Public Shared Function Sign(ByVal url As String, ByVal keyString As String) As String

        Dim encoding As New ASCIIEncoding()
        Dim base64Key As String = keyString.Replace("-", "+").Replace("_", "/")
        Dim keyBytes As Byte() = Convert.FromBase64String(base64Key)
        Dim uri As New Uri(url)

        Dim encodedPathAndQueryAsByte As Byte() = encoding.GetBytes(uri.LocalPath + uri.Query)
        Dim algorithm As New HMACSHA1(keyBytes)
        Dim hashOfURL As Byte() = algorithm.ComputeHash(encodedPathAndQueryAsByte)


        Dim signature As String = Convert.ToBase64String(hashOfURL).Replace("+", "-").Replace("/", "_")

        Dim result As String = uri.Scheme + "://" + uri.Host + uri.LocalPath + uri.Query + "&signature=" + signature

        Return result

    End Function
    ''' <summary>
    ''' Builds a signed Google Static Maps request for an iPix by iPix baseline JPEG centred on the
    ''' given latitude and longitude. The second assignment to sOpts replaces the first, so
    ''' "mobile=false&amp;sensor=false" is what is sent.
    ''' </summary>
    Private Function mkGoogleUrl(ByVal dLat As Double, ByVal dLng As Double, ByVal iZoom As Integer, ByVal sMapStyle As String, ByVal iPix As Integer) As String
        Dim sClientID As String = "gme-your-client-id"
        Dim sSigningKey As String = "REPLACE_WITH_SIGNING_KEY"
        Dim sOpts As String
        sOpts = "&mobile=true&sensor=true"
        sOpts = "&mobile=false&sensor=false"
        Dim sUrl As String = ""

        sUrl = "http://maps.googleapis.com/maps/api/staticmap?size=" & iPix & "x" & iPix & "&center=" & _
                                    dLat.ToString("0.000000") & "," & dLng.ToString("0.000000") & _
                                    "&maptype=" & sMapStyle & "&zoom=" & iZoom & "&format=jpg-baseline" & sOpts & _
                                    "&client=" & sClientID

        sUrl = Sign(sUrl, sSigningKey)
        Return sUrl

    End Function

    ''' <summary>
    ''' Fetches a background image around x,y and installs it as the DEMAND or DEMAND2 overlay
    ''' image. A request mode is chosen and the image is downloaded next to the overlay. The .SFC
    ''' extent file is then written, the view is optionally re-zoomed, overlays are reloaded and the
    ''' demand rectangles are refreshed. iForceRequestOver values 1 and 2 come from
    ''' isAutoRefreshNeeded through bellenoSetGPS.
    ''' </summary>
    Private Sub GoGetWMSmapping(Optional ByVal x As Double = -1, Optional ByVal y As Double = -1, Optional ByVal dDistToRequest As Double = -1, Optional ByVal iForceRequestOver As Integer = -1)
        'X, Y and dDistToRequesst need to refer to the area being requested... 
        ' on entry dDistToRequest is the KM's to be shown by the screen...

        Dim bSuccess As Boolean = False
        Dim dLat, dLng As Double
        Dim iGoogleLevel As Integer
        Dim dWMSext As Double = 0
        Dim iRequestMode As Integer = giWMSmode
        Dim sWMS As String

        Dim sLogin As String = "your-login"
        Dim sPassword As String = "your-password"

        ' The presence of DemandConfig.txt in My Documents forces mode 5, the configurable WMS
        ' server, whatever the caller or menu asked for.
        Dim sDemandConfig As String = pocUtils.GetMyDocsFolder & "\DemandConfig.txt"
        If File.Exists(sDemandConfig) Then
            iForceRequestOver = 3
        End If

        ' With no coordinates given, the request is centred on the current view.
        If x = -1 Then bellenoGetMapCentre(x, y)
        Dim dExt As Double
        Dim bExtendForATP As Boolean = False
        ' Without a caller distance, the request covers the part of the screen one image would
        ' fill. A 500-wide view on an 802-wide control with GPIXS 640 gives 500 / 800 * 640 = 400,
        ' reduced by 0.9 to 360.
        If dDistToRequest < 0 Then
            dExt = GetMapDistAcrossScreen()
            dDistToRequest = dExt / (Me.Width - 2) * GPIXS ' MUST tarrget the center of the screen*
            dDistToRequest *= 0.9 'Reduce this to try neutralise the refresh search effect which swiches at 20% of extents passed
            bExtendForATP = True

            ' A configured WMS request covers the whole screen width, and the view is not
            ' re-zoomed afterwards.
            If iForceRequestOver = 3 Then
                ' Want to request a site level screen shot
                bExtendForATP = False
                dDistToRequest = dExt
            End If
        Else
            dExt = dDistToRequest
        End If

        ' check if the DEMAND demand overlay is being used.

        Dim bGotDem1 As Boolean = False
        Dim bGotDem2 As Boolean = False
        Dim sDemand1 As String = FindDemandOverlay("DEMAND", bGotDem1)

        ' Without a DEMAND overlay there is nowhere to put the image, so nothing is requested.
        If sDemand1 = "" Then Exit Sub ' Can'tdemand demand if not got it

        Dim sDemand2 As String = FindDemandOverlay("DEMAND2", bGotDem2)
        ' When there is no DEMAND2 overlay, images meant for it go into DEMAND.
        If sDemand2 = "" Then sDemand2 = sDemand1


        ' -1, an unforced request, uses giWMSmode unless the view is wider than gdAerialSwitch, in
        ' which case it uses street maps in DEMAND2. 1 forces Google hybrid in DEMAND. 2 forces
        ' Google streets in DEMAND2. 3 forces the configured WMS. These match the overlay numbers
        ' isAutoRefreshNeeded returns.
        If iForceRequestOver = -1 Then
            If dExt > gdAerialSwitch Then
                iRequestMode = 4 ' force a MasterMap Request
                sDemand1 = sDemand2 ' put it over the MasterMap
            End If
        ElseIf iForceRequestOver = 1 Then
            iRequestMode = 3
        ElseIf iForceRequestOver = 2 Then
            iRequestMode = 4
            sDemand1 = sDemand2 ' put it over the MasterMap

        ElseIf iForceRequestOver = 3 Then
            iRequestMode = 5
        End If


        ' The image is saved beside the chosen demand overlay, using that overlay's base name with
        ' a .jpg extension. The old image is deleted before downloading.
        Dim sTempFile As String = pocUtils.jdn(sDemand1) & "\" & pocUtils.jfn(sDemand1) & ".jpg"

        ShowMessage(GT("Requesting Map.."))
        ' Work out the distance the next request must cover in KM's
        gdtTurnGPSOn = Now.AddSeconds(60)
        gbGPSoff = True
        pocUtils.pbFileKill(sTempFile, False)
        Select Case iRequestMode

            Case 1
                ' Get poc
                dWMSext = 100
                ' Starts at 100 and doubles until the request is covered, so 360 gives 100, 200,
                ' 400.
                Do While dWMSext < dDistToRequest
                    dWMSext *= 2
                Loop
                ' The bounding box is a dWMSext-sided square around the truncated centre,
                ' requested as an 800 by 800 image.
                bSuccess = getWebFile("http://getmapping.com//IeDirectImage/getmappingwms.aspx?login=" & sLogin & "&password=" & sPassword & "&country=os" _
                    & "&VERSION=1.1.1&SERVICE=WMS&REQUEST=GetMap&STYLES=" _
                    & "&FORMAT=image/jpg&SRS=EPSG:27700" _
                    & "&LAYERS=osmastermaptoponew" _
                    & "&BBOX=" & Int(x) - (dWMSext / 2) & "," & Int(y) - (dWMSext / 2) _
                    & "," & Int(x) + (dWMSext / 2) & "," & Int(y) + (dWMSext / 2) & "&WIDTH=800&HEIGHT=800", sTempFile)   ' returns in KM
            Case 2
                ' get WMS
                bSuccess = getWebFile("http://getmapping.com//centredimage.asp?login=" & sLogin & "&password=" & sPassword _
                    & "&dataset=MillenniumMap&CentreX=" & Int(x) & "&CentreY=" & Int(y) _
                        & "&Width=800&Height=800&Level=0", sTempFile)   ' returns in KM
                ' This service is asked for a centred image at level 0, and its ground width is
                ' taken as a fixed 200.
                dWMSext = 200 ' Approx

            Case 3
                ' Google Hybrid
                If Not doXYtoLL(x, y, dLat, dLng) Then
                    ShowMessage("XY2LL Failed")
                    Exit Sub
                End If
                ' Each step down from level 19 doubles the image's ground width, so the loop stops
                ' at the deepest level whose image covers dDistToRequest.
                iGoogleLevel = 19
                dWMSext = GetGoogleLevelExtent(dLat, iGoogleLevel)
                Do While dWMSext < dDistToRequest
                    dWMSext *= 2
                    iGoogleLevel -= 1
                Loop

                bSuccess = getWebFile(mkGoogleUrl(dLat, dLng, iGoogleLevel, "hybrid", GPIXS), sTempFile)

            Case 4
                ' Google Streets
                If Not doXYtoLL(x, y, dLat, dLng) Then
                    ShowMessage("XY2LL Failed")
                    Exit Sub
                End If
                ' Street maps start the same search from level 17 instead of 19.
                iGoogleLevel = 17
                dWMSext = GetGoogleLevelExtent(dLat, iGoogleLevel)
                Do While dWMSext < dDistToRequest
                    dWMSext *= 2
                    iGoogleLevel -= 1
                Loop
                bSuccess = getWebFile(mkGoogleUrl(dLat, dLng, iGoogleLevel, "roadmap", GPIXS), sTempFile)
            ' The template from DemandConfig.txt has {LX}, {LY}, {UX}, {UY} and {PIX} replaced.
            ' The square's side is the distance scaled by height over width: 500 on an 800 by 600
            ' control gives 375, so the box runs 187.5 each way from the centre, and {PIX} becomes
            ' 600.
            Case 5 ' Get the DEMAND WMS server

                Dim iW, iH As Integer
                iW = Me.Width
                iH = Me.Height

                Dim dXRange As Double
                dXRange = dDistToRequest * iH / iW

                Dim x1, x2, y1, y2 As Double

                x1 = x - dXRange / 2
                y1 = y - dXRange / 2
                x2 = x + dXRange / 2
                y2 = y + dXRange / 2
                sWMS = pocUtils.ReadCompleteFile(sDemandConfig)

                sWMS = sWMS.Replace("{LX}", pocUtils.fn(x1, 3))
                sWMS = sWMS.Replace("{LY}", pocUtils.fn(y1, 3))
                sWMS = sWMS.Replace("{UX}", pocUtils.fn(x2, 3))
                sWMS = sWMS.Replace("{UY}", pocUtils.fn(y2, 3))
                sWMS = sWMS.Replace("{PIX}", iH.ToString)

                bSuccess = getWebFile(sWMS, sTempFile)
                dWMSext = dXRange


        End Select

        pocUtils.PauseForSecs(1)

        'enable GPS after the redraw
        gdtTurnGPSOn = Now.AddSeconds(3)


        ' A failed request only shows a message. The check below then stops processing because the
        ' file is missing or empty.
        If Not bSuccess Then
            ShowMessage(GT("Request Failed"))
        End If

        ' Without an image the .SFC file is not rewritten, so the previous demand extent stays in
        ' effect.
        If pocUtils.pbfilelen(sTempFile) <= 0 Then
            pocUtils.pbFileKill(sTempFile, False)
            Exit Sub
        End If

        ShowMessage("")
        ' Do housekeeping stuff
        Dim sSFCfile As String = pocUtils.extChange(sDemand1, "SFC")
        ' The .SFC line "x,y,side" is what LoadDemandExtent reads back to build the demand
        ' rectangle and what CheckSpecificRefreshNeeded compares GPS fixes against.
        pocUtils.WriteSingleLineFile(sSFCfile, pocUtils.fn(x, 3) & "," & pocUtils.fn(y, 3) & "," & pocUtils.fn(dWMSext, 3), False)

        pocUtils.pbFileKill(pocUtils.jdn(sTempFile) & "\single-0.jpg", False)


        ' have the correct image now re-set gbestextents:


        If bExtendForATP Or gbVeryFirstDemand Then
            ReZoomToOptimumScale(dWMSext)
        End If
        gbVeryFirstDemand = False
        ' The overlays are redefined with -96 and then 0 after the new image and .SFC exist.
        ' ExamineDemandOverlays runs afterwards so the rectangles come from the new .SFC.
        SetMapSettingINT(REDEFOVERLAYS, -96)
        SetMapSettingINT(REDEFOVERLAYS, 0)

        ExamineDemandOverlays()

    End Sub
    ''' <summary>
    ''' Reloads both demand rectangles from their .SFC files. Hidden or missing overlays leave an
    ''' all-zero rectangle.
    ''' </summary>
    Private Sub ExamineDemandOverlays()
        LoadDemandExtent("DEMAND", _grectDemand)
        LoadDemandExtent("DEMAND2", _grectDemand2)
    End Sub
    ''' <summary>
    ''' Text used in the RefreshDemandMapping prompt. Mode 5 and any other unlisted mode give "".
    ''' </summary>
    Private Function DemandSourceDesc(ByVal iWMSmode As Integer) As String
        Select Case iWMSmode
            Case 0
                DemandSourceDesc = "No Source"
            Case 1
                DemandSourceDesc = "GetMapping MasterMap"
            Case 2
                DemandSourceDesc = "GetMapping Aerial"
            Case 3
                DemandSourceDesc = "Google Hybrid"
            Case 4
                DemandSourceDesc = "Google StreepMap"
            Case Else
                DemandSourceDesc = ""
        End Select

    End Function
    ''' <summary>
    ''' With the built-in demand menu enabled, the user is asked first. Yes requests at once, No
    ''' opens the demand menu with the current extent in its label, and Cancel does nothing.
    ''' Otherwise the request is made straight away.
    ''' </summary>
    Private Sub RefreshDemandMapping()
        If gbIntrinsicDemandMenu Then
            Dim iRet As MsgBoxResult
            iRet = MsgBox("Demand '" & DemandSourceDesc(giWMSmode) & "' at " & gdWMSIdealDist.ToString("0") & "m  Now?", MsgBoxStyle.YesNoCancel)
            If iRet = MsgBoxResult.Cancel Then Exit Sub
            If iRet = MsgBoxResult.Yes Then
                GoGetWMSmapping()
            ElseIf iRet = MsgBoxResult.No Then
                mnuWMSExtents.Text = "Demand Extents:" & gdWMSIdealDist.ToString("0") & "m"
                menuDemand.Show(Me, New Point(10, 10))
            End If
        Else
            GoGetWMSmapping()
        End If
    End Sub
    ''' <summary>
    ''' Draws the ghost polygon as temporary lines over the map, one segment per consecutive node
    ''' pair. When it is closed and has more than two nodes, a closing segment runs from the last
    ''' node back to the first. Styles 231 and 211 apply when no trace style was set. Otherwise the
    ''' open segments use the negated trace style and the closing segment uses 711.
    ''' </summary>
    Private Sub RedrawGhostPoly()
        Dim i As Integer
        Dim vStyle As Object
        Dim vx1, vy1, vx2, vy2 As Object


        For i = 1 To giGhostNodeCnt - 1
            vx1 = giGhostNodes(i - 1).x
            vy1 = giGhostNodes(i - 1).y
            vx2 = giGhostNodes(i).x
            vy2 = giGhostNodes(i).y
            If giTraceStyle = -1 Then
                vStyle = 231
            Else
                vStyle = -giTraceStyle
            End If
            dLineEx(vx1, vy1, vx2, vy2, vStyle)
        Next

        If gbGhostClose And giGhostNodeCnt > 2 Then


            vx1 = giGhostNodes(giGhostNodeCnt - 1).x
            vy1 = giGhostNodes(giGhostNodeCnt - 1).y
            vx2 = giGhostNodes(0).x
            vy2 = giGhostNodes(0).y

            If giTraceStyle = -1 Then
                vStyle = 211
            Else
                vStyle = 711
            End If

            dLineEx(vx1, vy1, vx2, vy2, vStyle)
        End If
    End Sub
    ''' <summary>
    ''' Reads the attribute record of one layer from the .LAY file beside a background .GRP. The
    ''' first line starts with "***", holds the record length in field 1 and field names from field
    ''' 2 onward. The result joins "fieldname:value" pairs with commas, dropping the trailing comma.
    ''' A missing .LAY file or a header without "***" gives "".
    ''' </summary>
    Private Function GetMasterMapLayerName(ByVal sGRP As String, ByVal iLayNum As Long) As String

        GetMasterMapLayerName = ""
        ' Get the LAY file
        sGRP = pocUtils.extChange(sGRP, "LAY")
        If Not File.Exists(sGRP) Then Return ""
        Dim sr As New StreamReader(sGRP)

        Dim rec As String
        rec = sr.ReadLine
        If rec.StartsWith("***") Then
            Dim i As Integer
            Dim iLen As Long = pocUtils.nef(1, rec)
            Dim lHeaderLen As Long = rec.Length

            ' Records follow the header line and its 2-byte CRLF. With record length 40, header
            ' length 30 and layer 3, reading starts at byte 40 * 3 + 30 + 2 = 152.
            Dim lStartPos As Long = iLen * iLayNum + lHeaderLen + 2

            sr.BaseStream.Seek(lStartPos, SeekOrigin.Begin)
            Dim by(lHeaderLen) As Byte
            sr.BaseStream.Read(by, 0, lHeaderLen)
            Dim sDat As String = ""

            For i = 0 To lHeaderLen - 1
                sDat &= Chr(by(i))
            Next
            GetMasterMapLayerName = ""
            For i = 0 To pocUtils.GetCharCount(rec, ",") - 3
                GetMasterMapLayerName &= pocUtils.ef(2 + i, rec, ",") & ":" & Trim(pocUtils.ef(i, sDat, ",")) & ","
            Next
            If GetMasterMapLayerName.Length > 0 Then GetMasterMapLayerName = GetMasterMapLayerName.Remove(GetMasterMapLayerName.Length - 1, 1)
        End If
        sr.Close()
        sr = Nothing
    End Function
    ''' <summary>
    ''' Handles a map tap before passing it on as MapClickSet. A non-empty mult.mrk marks a
    ''' multi-selection. A "MM/" code whose field 3 is "255" gets its layer attributes looked up for
    ''' bellenoGetClickedBackgroundAttribute. A code such as "KERB(12)" becomes "KERB,12," so the
    ''' linear ID 12 is read from field 1. The ghost polygon is redrawn because the tap repaints the
    ''' map.
    ''' </summary>
    Private Sub handleMyClick2Event(ByVal iPtID As Integer, ByVal x As Double, ByVal y As Double, ByVal strCode As String, ByVal iOver As Integer)
        Dim bIsMulti As Boolean = False
        Dim iLinID As Integer = -1
        gstrLastBackgroundData = ""
        If (pocUtils.pbfilelen(gstrTemp & "\mult.mrk") > 0) Then bIsMulti = True

        If strCode.StartsWith("MM/") And pocUtils.ef(3, strCode, ",") = "255" Then
            Dim lLayNum As Long
            lLayNum = pocUtils.nef(0, strCode.Substring(3))
            gstrLastBackgroundData = GetMasterMapLayerName(GetSnappedToGRP(), lLayNum)
        End If
        If strCode.IndexOf("(") > -1 Then
            iLinID = pocUtils.nef(1, strCode.Replace("(", ",").Replace(")", ","))
        End If
        If giGhostNodeCnt > 0 Then RedrawGhostPoly()
        RaiseEvent MapClickSet(iPtID, x, y, iOver, strCode, bIsMulti, iLinID)

    End Sub
    ''' <summary>
    ''' Routes the control's progress messages. REFRESHGM starts a demand, SYSMENU and GPSMENU are
    ''' handled partly here, TEMPDIR moves the scratch folder, and MAPMENU and GESTURE1 are
    ''' consumed. Every other message is forwarded unchanged as MapProgress.
    ''' </summary>
    Private Sub handleMyProgress(ByVal strMsg As String)
        If strMsg = "REFRESHGM" Then
            RefreshDemandMapping()
        ElseIf strMsg = "SYSMENU" Then
            If belleno_bInternalSystemMenu Then
                ' Old way
                bellenoShowOverlayDef()
            Else
                RaiseEvent MapProgress(strMsg)
            End If
        ElseIf strMsg = "GPSMENU" Then
            ' Toggling GPS centring on makes the next valid fix re-centre the view. The call at
            ' 0,0 skips both the auto-demand check and the zoom-on-next step in bellenoSetGPS and
            ' only re-sends the marker.
            belleno_bCentreOnGPS = Not (belleno_bCentreOnGPS)
            If belleno_bCentreOnGPS Then gbZoomOnNextGPS = True
            bellenoSetGPS(0, 0) ' Just a hack to get any annos etched on the map to updste
            RaiseEvent MapProgress(strMsg)

        ElseIf strMsg = "MAPMENU" Then
            If giOwner = 1 Then
            End If
        ElseIf strMsg.StartsWith("TEMPDIR") Then
            ' Eight characters are skipped, which is "TEMPDIR" plus one separator. Backslashes are
            ' trimmed from both ends, so "TEMPDIR=C:\X\" sets gstrTemp to "C:\X".
            gstrTemp = strMsg.Substring(8)
            gstrTemp = gstrTemp.Trim("\"c)
        ElseIf strMsg.StartsWith("GESTURE1") Then

        Else
            RaiseEvent MapProgress(strMsg)
        End If
    End Sub
    ''' <summary>
    ''' The ghost polygon is not part of any overlay, so it is drawn again after every completed
    ''' redraw, before the host is told.
    ''' </summary>
    Private Sub handleMyRedrawComplete()
        If giGhostNodeCnt > 0 Then RedrawGhostPoly()
        RaiseEvent RedrawComplete()

    End Sub
    ''' <summary>
    ''' Strips any "(n)" linear suffix, then looks the code up in STYLE.txt. The result is -1 when
    ''' the style file has no entry, otherwise the index pocUtils.GetSetting leaves in istyle.
    ''' </summary>
    Private Function FindStyleNumber(ByVal strCode As String) As Integer
        Dim sStyleFile As String = getStyleFile()
        Dim istyle As Integer = 0
        Dim ip As Integer = strCode.IndexOf("(")
        If ip > 0 Then strCode = strCode.Substring(0, ip)
        Dim sSet As String = pocUtils.GetSetting(strCode, sStyleFile, istyle)
        If sSet = "" Then Return -1
        FindStyleNumber = istyle


    End Function
    ''' <summary>
    ''' Passing -1 as the style triggers a style file lookup for the code. The return value is the
    ''' ID that was passed in, so callers that pass 0 or less read the control-assigned ID from
    ''' jsCmd instead.
    ''' </summary>
    Private Function AddNewPoint(ByVal iOver As Integer, ByVal iPtnum As Integer, ByVal x As Double, ByVal y As Double, ByVal z As Double, ByVal strCode As String, ByVal iStyle As Integer) As Long
        If iStyle = -1 Then iStyle = FindStyleNumber(strCode)

        AddMapPoint(iOver, iPtnum, x, y, z, strCode, iStyle, 0.0)
        AddNewPoint = iPtnum
    End Function
    ''' <summary>
    ''' Makes sure the cpnpath registry value exists. When it is empty it is set to the system temp
    ''' path, then the TEMP environment variable, and finally C:\TEMP.
    ''' </summary>
    Private Sub ValidateOfficeRegistry()
        Dim sRegValue As Object
        sRegValue = GetOfficeRegistry("cpnpath")

        If sRegValue <> "" Then Exit Sub ' This reg val should be NEVER emply for the TOW sln to work

        Dim spt As String = ""
        Try
            spt = System.IO.Path.GetTempPath()
        Catch
            spt = ""
        End Try

        If spt = "" Then
            Try
                spt = Environment.GetEnvironmentVariable("TEMP")
            Catch
                spt = ""
            End Try
        End If


        If spt = "" Then spt = "C:\TEMP"
        SetOfficeRegistry("cpnpath", spt)

    End Sub
    ''' <summary>
    ''' Startup order for hosts: the registry check, full control setup, then a first redraw. Folder
    ''' options from bellenoStartupOptions must be set before this call.
    ''' </summary>
    Public Sub bellenoInit()
        ValidateOfficeRegistry()
        setRedrawCeplan()
        bellenoRedraw()

    End Sub
    ''' <summary>
    ''' Compares the key with a fixed set of keys and sets giOwner to 1 through 4. One key only
    ''' counts during a single fixed calendar year. An unmatched key leaves giOwner unchanged.
    ''' </summary>
    Public Sub bellenoSetLicenceKey(ByVal sKey As String)
        Dim dt1 As Date = Now
        If sKey = "fjuienjq934fry38" Then
            giOwner = 1
        ElseIf sKey = "vhfdsai4389hjd38" Then
            giOwner = 2
        ElseIf sKey = "ghjdn9i36ehfejw8" Then
            If (dt1.Year = 2010) Then giOwner = 3
        ElseIf sKey = "gfsdj657fjsjsk25" Then
            giOwner = 4

        End If
    End Sub
    ''' <summary>
    ''' Leaving web-server mode sends redraw value 99 to the control. Entering it sends nothing
    ''' here. In that mode bellenoRedraw and bellenoSetRedraw do nothing.
    ''' </summary>
    Public Sub bellenoConfigureAsWebService(ByVal bWebService As Boolean)
        If gbWebServer And Not bWebService Then
            Dim vTmp As Object = 99
            SetMapSettingINT(SETREDRAW, vTmp)
        End If
        gbWebServer = bWebService
    End Sub
    ''' <summary>
    ''' Skipped in web-server mode and while the host has turned redraw off through
    ''' bellenoSetRedraw.
    ''' </summary>
    Public Sub bellenoRedraw() 'iOver is overlay
        If gbWebServer Then Exit Sub
        If gbRedrawON = False Then Exit Sub
        Redraw()
    End Sub
    Public Sub bellenoZoomIn()
        ZoomIn()
    End Sub
    Public Sub bellenoZoomOut()
        ZoomOut()
    End Sub

    ''' <summary>
    ''' The flag is kept locally as well, so bellenoRedraw can skip redraws while screen updates are
    ''' off.
    ''' </summary>
    Public Sub bellenoSetRedraw(ByVal bOn As Boolean)
        If gbWebServer Then Exit Sub
        gbRedrawON = bOn

        Dim vScreen As Object
        If bOn Then
            vScreen = 1
        Else
            vScreen = 0
        End If
        SetMapSettingINT(SETREDRAW, vScreen)

    End Sub
    Public Sub bellenoZoomToOverlay(ByVal iOver As Integer)
        Dim vOver As Object

        vOver = iOver
        SetMapSettingINT(ZOOMOVER, vOver)  ' show all layers
    End Sub
    Public Sub bellenoZoomToXY(ByVal x As Double, ByVal y As Double, Optional ByVal dScale As Double = -1)
        bellenoSetMapCentre(x, y, dScale)
    End Sub
    ''' <summary>
    ''' Adding 3000 to the overlay number asks GetExtendedFeatInfo for a linear feature's bounding
    ''' box "x1,y1,x2,y2". ZoomOverXYXY consumes that format.
    ''' </summary>
    Private Function GetLINEARExtents(ByVal iOver As Integer, ByVal iFeatureID As Integer) As String
        GetExtendedFeatInfo(iOver + 3000, iFeatureID)
        GetLINEARExtents = jsCmd()
    End Function
    ''' <summary>
    ''' Adding 1000 to the overlay number asks for the feature's information record. Field 6 of it
    ''' is taken as the full feature ID.
    ''' </summary>
    Private Function GetFullFeatureID(ByVal iOver As Integer, ByVal iFeatureID As Integer) As String
        GetExtendedFeatInfo(iOver + 1000, iFeatureID)
        Dim sFeatInfo As String = jsCmd()
        If sFeatInfo = "" Then Return ""
        GetFullFeatureID = pocUtils.ef(6, sFeatInfo, ",")
    End Function

    ''' <summary>
    ''' An ID already containing "(" after its first character, such as "KERB(5)", is returned
    ''' unchanged. A bare number is looked up, and if the lookup gives nothing the original text is
    ''' returned.
    ''' </summary>
    Private Function EnsureGotFullFeatureID(ByVal iOver As Integer, ByVal sID As String) As String
        If sID.IndexOf("(") > 0 Then Return sID
        EnsureGotFullFeatureID = GetFullFeatureID(iOver, Val(sID))
        If Trim(EnsureGotFullFeatureID) = "" Then EnsureGotFullFeatureID = sID

    End Function
    ''' <summary>
    ''' Adding 4000 to the overlay number selects the feature and returns its extents for zooming.
    ''' Adding 2000 selects it without zooming, after which the map is only refreshed. An empty
    ''' reply means the feature was not found, and False is returned.
    ''' </summary>
    Private Function SetSelectedLINEAR(ByVal iOver As String, ByVal iFeatureID As Integer, ByVal dMinZoom As Double) As Boolean
        SetSelectedLINEAR = False

        If dMinZoom > 0 Then
            GetExtendedFeatInfo(iOver + 4000, iFeatureID)
        Else
            GetExtendedFeatInfo(iOver + 2000, iFeatureID)

        End If

        If (jsErr() <> "") Then
            Exit Function
        End If

        Dim s As String = jsCmd()

        If (s = vbNullString) Then

            Exit Function
        End If

        If dMinZoom > 0 Then
            ZoomOverXYXY(s, dMinZoom)
        Else
            Refresh()
        End If

        SetSelectedLINEAR = True
    End Function
    ''' <summary>
    ''' Attribute -24 selects the point and returns its "x,y". With a positive minimum zoom the view
    ''' is centred there at that width, otherwise the map is refreshed.
    ''' </summary>
    Private Function SetSelectedPOINT(ByVal iOver As String, ByVal iPtID As Integer, ByVal dMinZoom As Double) As Boolean
        Dim s As String

        SetSelectedPOINT = False

        GetMapAttribute(iOver, iPtID, -24)

        If (jsErr() <> "") Then
            Exit Function
        End If

        s = jsCmd()

        If (s = vbNullString) Then
            Exit Function
        End If

        If dMinZoom > 0 Then
            bellenoSetMapCentre(pocUtils.nef(0, s), pocUtils.nef(1, s), dMinZoom)
        Else
            Refresh()
        End If

        SetSelectedPOINT = True
    End Function
    ''' <summary>
    ''' Centres on the middle of the box "x1,y1,x2,y2" and shows the larger side plus 10%, but never
    ''' less than dScale. A 200 by 100 box gives 220, and with dScale 500 the width becomes 500.
    ''' </summary>
    Private Sub ZoomOverXYXY(ByVal strXYXY As String, ByVal dScale As Double)
        Dim dWid As Double = pocUtils.nef(2, strXYXY) - pocUtils.nef(0, strXYXY)
        Dim dHig As Double = pocUtils.nef(3, strXYXY) - pocUtils.nef(1, strXYXY)
        Dim ptx As New pt3d
        ptx.x = (pocUtils.nef(2, strXYXY) + pocUtils.nef(0, strXYXY)) / 2
        ptx.y = (pocUtils.nef(3, strXYXY) + pocUtils.nef(1, strXYXY)) / 2
        If dHig > dWid Then dWid = dHig
        dWid *= 1.1
        If dWid < dScale Then dWid = dScale
        bellenoSetMapCentre(ptx.x, ptx.y, dWid)

    End Sub
    ''' <summary>
    ''' Points are centred using their attribute -21 coordinates, and linear features are fitted to
    ''' their bounding box. A negative dMinScale only re-centres a point without changing the scale.
    ''' False means no coordinates were found.
    ''' </summary>
    Public Function bellenoZoomToID(ByVal iOver As Integer, ByVal bIsLinear As Boolean, ByVal iPtID As Integer, Optional ByVal dMinScale As Double = -1) As Boolean
        Dim sPtExts As String
        Dim sLinExts As String

        bellenoZoomToID = False

        If Not bIsLinear Then
            sPtExts = GetMapAttribute(iOver, iPtID, -21)
            If sPtExts = "" Then Exit Function
            bellenoSetMapCentre(pocUtils.nef(0, sPtExts), pocUtils.nef(1, sPtExts), dMinScale)
        Else
            sLinExts = GetLINEARExtents(iOver, iPtID)
            If (sLinExts) = "" Then Exit Function
            ZoomOverXYXY(sLinExts, dMinScale)
        End If
        bellenoZoomToID = True
    End Function
    ''' <summary>
    ''' A negative d only moves the centre. Otherwise a d-sided square is sent through GETEXTENTS
    ''' with a "*" prefix: centre (1000,2000) and d 100 give "*,950.000,1950.000,1050.000,2050.000".
    ''' </summary>
    Public Sub bellenoSetMapCentre(ByVal x As Double, ByVal y As Double, Optional ByVal d As Double = -1)      ' zooms to a central coordinate
        Dim vSetTo As Object
        If d < 0 Then
            vSetTo = x.ToString("0.000") & "," & y.ToString("0.000")
            SetMapSetting(SETMAPCENTRE, vSetTo)
        Else
            Dim x1, x2, y1, y2 As Double
            x1 = x - (d / 2)
            x2 = x + (d / 2)
            y1 = y - (d / 2)
            y2 = y + (d / 2)
            vSetTo = "*," & x1.ToString("0.000") & "," & y1.ToString("0.000") & "," & x2.ToString("0.000") & "," & y2.ToString("0.000")
            SetMapSetting(GETEXTENTS, vSetTo)

        End If

    End Sub
    ''' <summary>
    ''' Rough movement since the previous fix: the mean of the absolute x and y changes. Moving 30
    ''' east and 10 north gives 20.
    ''' </summary>
    Private Function QuickSpeedEst(ByVal x As Double, ByVal y As Double) As Double
        Dim dx As Double = (Math.Abs(x - gptPrevGPS.x) + Math.Abs(y - gptPrevGPS.y)) / 2
        QuickSpeedEst = dx
    End Function
    ''' <summary>
    ''' Returns the width of the demand image when the fix has left its rectangle, otherwise 0. Both
    ''' branches take the x width, which equals the height because LoadDemandExtent builds squares.
    ''' A fast-moving fix suppresses the request: a speed estimate of 20 gives 1600, which exceeds a
    ''' 1000-wide image, so 0 is returned and "Too Fast" is shown.
    ''' </summary>
    Private Function CheckSpecificRefreshNeeded(ByVal x As Double, ByVal y As Double, ByVal myRect As rect3d, ByVal iDemandOverNum As Integer) As Double
        ' This is used for the automated GPS -> Demand checking process

        If (myRect.ll.x = 0 And myRect.ll.y = 0) Then Return 0 ' Demand overlay not there yet

        Dim dExt As Double

        If (x < myRect.ll.x Or x > myRect.ur.x) Then
            dExt = myRect.ur.x - myRect.ll.x
        End If
        If (y < myRect.ll.y Or y > myRect.ur.y) Then
            dExt = myRect.ur.x - myRect.ll.x
        End If
        If dExt > 0 Then
            ' Check the speed its travelling at, and don't demand if it looks like almost crossing the demand too soon

            If QuickSpeedEst(x, y) * 80 > dExt Then
                dExt = 0
                ShowMessage("Too Fast")
            End If
        End If

        CheckSpecificRefreshNeeded = dExt


    End Function
    ''' <summary>
    ''' Returns the distance to request and sets iWhichDemandOver, or returns 0. DEMAND2 is checked
    ''' before DEMAND, so leaving both rectangles requests DEMAND2 only. Requests stay blocked while
    ''' the suspension time has not passed, and the suspension is cleared once it has.
    ''' </summary>
    Private Function isAutoRefreshNeeded(ByVal x As Double, ByVal y As Double, ByRef iWhichDemandOver As Integer) As Double
        Dim dExt As Double = 0
        isAutoRefreshNeeded = 0
        ' returns a float which is the estimated KM to be requested at possiblt iParam
        ' 0 means no refresh is needed
        If (x = 0) Or (y = 0) Then Return 0 ' Don't test if very first point is not available

        If gbSuspendAutoDemand Then
            If gdtTurnAutoDemandOn.Subtract(Now).TotalSeconds > 0 Then
                ' don't demand just yet
                Return 0

            End If
            gbSuspendAutoDemand = False
        End If

        dExt = CheckSpecificRefreshNeeded(x, y, _grectDemand2, 2)
        If dExt > 0 Then
            iWhichDemandOver = 2
            isAutoRefreshNeeded = dExt
            Exit Function
        End If
        dExt = CheckSpecificRefreshNeeded(x, y, _grectDemand, 1)
        If dExt > 0 Then
            iWhichDemandOver = 1
            isAutoRefreshNeeded = dExt
            Exit Function
        End If

        isAutoRefreshNeeded = 0

    End Function
    ''' <summary>
    ''' Each fix counts the message timer down, then is ignored while GPS is paused for a download.
    ''' Otherwise it redraws the GPS marker, with upper-case "GPS" when the view follows it and
    ''' "gps" when not. An auto demand, if due, runs after the marker is drawn and blocks further
    ''' auto demands for 20 seconds. The fix is then stored for the next speed estimate.
    ''' </summary>
    Public Sub bellenoSetGPS(ByVal x As Double, ByVal y As Double)              ' set gps position
        Dim vTmp As Object
        Dim dDemandExt As Double = -1
        Dim iOver As Integer = -1
        If giMessageOn > 0 Then
            giMessageOn -= 1
            If (giMessageOn = 0) Then ShowMessage("")

        End If

        If gbGPSoff Then
            If gdtTurnGPSOn.Subtract(Now).TotalSeconds < 0 Then
                gbGPSoff = False
            Else
                Exit Sub
            End If
        End If

        vTmp = x.ToString("0.000") & "," & y.ToString("0.000")
        ' Auto demand needs the feature enabled, GPS centring on and strictly positive
        ' coordinates.
        If gbAutoDemand And belleno_bCentreOnGPS And x > 0 And y > 0 Then dDemandExt = isAutoRefreshNeeded(x, y, iOver)


        ' After GPS centring is switched on, the first fix with a coordinate above 1 re-centres
        ' the view, keeping the current scale.
        If gbZoomOnNextGPS AndAlso (x > 1 Or y > 1) Then
            gbZoomOnNextGPS = False
            bellenoZoomToXY(x, y) '- very first one .. centre and zoon in
        End If


        If (belleno_bCentreOnGPS) Then
            vTmp = vTmp & ",GPS"
        Else
            vTmp = vTmp & ",gps"
        End If


        SetMapSetting(DRAWHILITEMARK, vTmp)
        If (dDemandExt > 0) Then
            gbSuspendAutoDemand = True
            gdtTurnAutoDemandOn = Now.AddSeconds(20)
            ' The distance requested is 90% of the old image width, and iOver picks the request
            ' mode in GoGetWMSmapping: 1 hybrid, 2 streets.
            GoGetWMSmapping(x, y, dDemandExt * 0.9, iOver)
        End If

        gptPrevGPS.x = x
        gptPrevGPS.y = y


    End Sub
    ''' <summary>
    ''' The value sent with GETMAPCENTRE is a fixed 32-character string. The reply "x,y" is read
    ''' back through jsCmd.
    ''' </summary>
    Public Sub bellenoGetMapCentre(ByRef x As Double, ByRef y As Double)      ' gets the central coordinate
        Dim vSetTo As Object
        Dim s As String

        vSetTo = "XXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXX"
        SetMapSetting(GETMAPCENTRE, vSetTo)
        s = jsCmd()
        x = pocUtils.ef(0, s, ",")
        y = pocUtils.ef(1, s, ",")

    End Sub
    ''' <summary>
    ''' The reply's field order differs from the output order. x1 comes from field 0, x2 from field
    ''' 2, y1 from field 3 and y2 from field 1.
    ''' </summary>
    Public Sub bellenoGetMapExtents(ByRef x1 As Double, ByRef y1 As Double, ByRef x2 As Double, ByRef y2 As Double)      ' gets extents in a map
        Dim vSetTo As Object
        Dim s As String

        vSetTo = "XXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXX"
        SetMapSetting(GETEXTENTS, vSetTo)
        s = jsCmd()
        x1 = pocUtils.ef(0, s, ",")
        y1 = pocUtils.ef(3, s, ",")
        x2 = pocUtils.ef(2, s, ",")
        y2 = pocUtils.ef(1, s, ",")

    End Sub
    ''' <summary>
    ''' Only the first "$GPS" line of the job file is examined. It is used only when pocUtils.ef(3,
    ''' ...) gives "JOBCARD". Its fields 4 and 5 are converted through doLLtoXY. Any other first
    ''' $GPS line, or none at all, returns False.
    ''' </summary>
    Private Function GetJobXY(ByVal sJOB As String, ByRef X As Double, ByRef Y As Double) As Boolean
        Dim sRec As String
        Dim sLL As String = ""
        Dim dLat, dLng As Double
        Dim sr As New StreamReader(sJOB)
        Do
            sRec = sr.ReadLine
            If sRec Is Nothing Then Exit Do
            If sRec.StartsWith("$GPS") Then
                'Example: $GPS,JOBCARD,RAW GPS,1262283138,2010,1,1,0,2,36,2.390821277322E+001,50.000,-7.000,0.000
                'Get the raw latitude and longitude in TGL 83 Datum
                If pocUtils.ef(3, sRec, ",") = "JOBCARD" Then
                    sLL = sRec
                End If
                Exit Do

            End If
        Loop Until sRec Is Nothing

        sr.Close()
        If sLL = "" Then Return False


        dLat = pocUtils.nef(4, sLL)
        dLng = pocUtils.nef(5, sLL)

        If Not (doLLtoXY(dLat, dLng, X, Y)) Then
            Return False
        End If

        Return True
    End Function
    ''' <summary>
    ''' Rebuilds an overview overlay from every unfinished job in the overlay's folder. The
    ''' overlay's BXY, BBK and BTB files are deleted first. Each .JOB file without a matching .FIN
    ''' file that yields a position adds a numbered "JOBCARD" point to overlay 0, labelled with the
    ''' job name up to any "~".
    ''' </summary>
    Private Sub BuildProjectOverview(ByVal sOverlay As String)
        ' go thru all the jobs in the folder and put all the GPS positions in an overly

        Dim iPtNum As Integer

        iPtNum = 1
        pocUtils.pbFileKill(pocUtils.extChange(sOverlay, "BXY"), False)
        pocUtils.pbFileKill(pocUtils.extChange(sOverlay, "BBK"), False)
        pocUtils.pbFileKill(pocUtils.extChange(sOverlay, "BTB"), False)
        Dim sFiles As String() = Directory.GetFiles(pocUtils.jdn(sOverlay), "*.JOB")
        Dim X, Y As Double
        Dim sMainJob As String
        For Each sJOB As String In sFiles
            If Not (File.Exists(pocUtils.extChange(sJOB, "FIN"))) Then ' only do non finished jobs
                If GetJobXY(sJOB, X, Y) Then
                    bellenoAddMapPoint(0, iPtNum, X, Y, 0, "JOBCARD")
                    sMainJob = pocUtils.jfn(sJOB)
                    If sMainJob.IndexOf("~") > 0 Then sMainJob = pocUtils.ef(0, sMainJob, "~")
                    bellenoSetPointAnnotation(0, iPtNum, sMainJob, False, 0)
                    iPtNum += 1
                End If
            End If
        Next

    End Sub
    ''' <summary>
    ''' Sends "path,minview,maxview,snap" as command SETOVERLAY + iOverNum. The overlay count grows
    ''' to cover the index, so setting index 4 when 2 exist makes the count 5. Both SETOVERLAYCNT
    ''' and REDEFOVERLAYS receive the new count. A ".JOB" overlay gets its folder created first. An
    ''' overlay named "NO JOB" is filled with the project overview.
    ''' </summary>
    Public Sub bellenoSetOverlay(ByVal iOverNum As Integer, ByVal strOverlay As String, ByVal bSnap As Boolean, ByVal dMinView As Double, ByVal dMaxView As Double)        ' adds an overlay to the plotting
        Dim iCount As Integer = GetMapSettingLong(GETOVERCOUNT)
        Dim vTmp As Object

        If gbDebug Then
            MsgBox("Overlay Count Currently " & iCount)
        End If

        If strOverlay.ToUpper.IndexOf(".JOB") > 0 Then pocUtils.pbmkDir(pocUtils.jdn(strOverlay))


        Dim iSnap As Integer
        Dim vSetTo As Object

        If bSnap Then iSnap = 1 Else iSnap = 0

        vSetTo = strOverlay & "," & dMinView.ToString("0") & "," & dMaxView.ToString("0") & "," & iSnap
        SetMapSetting(SETOVERLAY + iOverNum, vSetTo)

        If iOverNum + 1 > iCount Then iCount = iOverNum + 1

        vTmp = iCount
        SetMapSettingINT(SETOVERLAYCNT, vTmp)         'iVal number of overlays to load, starting at 0
        vTmp = iCount
        SetMapSettingINT(REDEFOVERLAYS, vTmp)  ' iVal number of overlays to load, starting at 0
        If (pocUtils.jfn(strOverlay).ToUpper = "NO JOB") Then BuildProjectOverview(strOverlay)

        If gbDebug Then MsgBox("Overlay Count Set To" & iCount)
    End Sub
    ''' <summary>
    ''' Imports a CSV into the overlay's .JOB file, creating its folder first. The BXY and BBK files
    ''' are deleted beforehand, ignoring errors. Styles are reapplied after the import.
    ''' </summary>
    Public Sub bellenoLoadCSV(ByVal strOver As String, ByVal strCSV As String)
        System.IO.Directory.CreateDirectory(pocUtils.jdn(strOver))

        Try
            If gbDebug Then MsgBox("Del BINS " & strOver)
            File.Delete(pocUtils.extChange(strOver, "BXY"))
            File.Delete(pocUtils.extChange(strOver, "BBK"))
        Catch
        End Try

        Dim oOver As Object
        Dim oCSV As Object
        oOver = pocUtils.extChange(strOver, "JOB")
        oCSV = strCSV
        If gbDebug Then MsgBox("Load " & oCSV & " into " & oOver)

        QuickImport(oOver, oCSV)

        If gbDebug Then MsgBox("Style " & oOver)
        ReApplyStyles(oOver)
        If (gbDebug) Then MsgBox("Load Done")

    End Sub

    ''' <summary>
    ''' Writes one attribute of a feature through GetMapPointAdditional. The result is True unless
    ''' jsErr reports an error.
    ''' </summary>
    Private Function SetMapAttribute(ByVal iOver As Integer, ByVal iPtID As Integer, ByVal iAttrib As Integer, ByVal vValue As Object) As Boolean
        SetMapAttribute = False

        Dim vOver As Object
        Dim vFeature As Object
        Dim vAttrib As Object

        vOver = iOver
        vFeature = iPtID
        vAttrib = iAttrib

        GetMapPointAdditional(vOver, vFeature, vAttrib, vValue)

        If (jsErr() <> "") Then
            Exit Function
        End If

        SetMapAttribute = True

    End Function
    ''' <summary>
    ''' Reads one attribute of a feature. The codes used across this control are: -19 style number,
    ''' -20 feature code, -21 and -23 "x,y,z", and -24 selects the point and returns "x,y".
    ''' </summary>
    Private Function GetMapAttribute(ByVal iOver As Integer, ByVal iPtID As Integer, ByVal iAttrib As Integer) As String
        GetMapAttribute = ""

        Dim vOver As Object
        Dim vFeature As Object
        Dim vAttrib As Object

        vOver = iOver
        vFeature = iPtID
        vAttrib = iAttrib
        Dim vValue As Object = 0
        GetMapPointAdditional(vOver, vFeature, vAttrib, vValue)

        If (jsErr() <> "") Then
            Exit Function
        End If

        GetMapAttribute = jsCmd()
    End Function
    Private Sub RemoveOldPoint(ByVal iOver As Integer, ByVal iPtID As Integer)
        Dim vOver As Object
        Dim vFeature As Object

        vOver = iOver
        vFeature = iPtID

        RemovePointNum(vOver, vFeature)

    End Sub
    ''' <summary>
    ''' Reads the style and the code first, and exits before removing anything when either is
    ''' missing, so a point is never deleted without being re-added. The point is re-added with the
    ''' same ID.
    ''' </summary>
    Public Sub bellenoMovePoint(ByVal iOver As Integer, ByVal iPtID As Integer, ByVal x As Double, ByVal y As Double, ByVal z As Double) ' Moves a point
        'Currently we cannot relocate a point !! so we remove then re-add it...
        Dim iStyle As Integer
        Dim sStyle As String
        Dim strCode As String
        strCode = ""

        sStyle = GetMapAttribute(iOver, iPtID, -19)
        If sStyle = "" Then Exit Sub
        iStyle = Val(sStyle)
        strCode = GetMapAttribute(iOver, iPtID, -20)
        If strCode = "" Then Exit Sub
        RemoveOldPoint(iOver, iPtID)
        AddNewPoint(iOver, iPtID, x, y, z, strCode, iStyle)

    End Sub
    ''' <summary>
    ''' A full restyle removes the point and re-adds it at its attribute -21 coordinates with the
    ''' new code, which looks up the new style. Otherwise only attribute 22 is set to the style
    ''' index found in STYLE.txt, and an unknown style returns False. A point with no coordinates
    ''' exits with the default False.
    ''' </summary>
    Public Function bellenoReStylePoint(ByVal iOver As Integer, ByVal iPtID As Integer, ByVal strNewStyle As String, ByVal bFullRestyle As Boolean) As Boolean
        If bFullRestyle Then
            Dim sCurExistingPoints As String = GetMapAttribute(iOver, iPtID, -21)
            If sCurExistingPoints = "" Then Exit Function
            RemoveOldPoint(iOver, iPtID)
            AddNewPoint(iOver, iPtID, pocUtils.nef(0, sCurExistingPoints), pocUtils.nef(1, sCurExistingPoints), pocUtils.nef(2, sCurExistingPoints), strNewStyle, -1)
        Else
            Dim iSty As Integer
            Dim sSty As String
            Dim sStyleFile As String = getStyleFile()
            iSty = 0
            sSty = pocUtils.GetSetting(strNewStyle, sStyleFile, iSty)
            If sSty = "" Then Return False


            SetMapAttribute(iOver, iPtID, 22, iSty)

        End If

        Return True

    End Function
    Public Sub bellenoShowOverlayDef()
        dlgShowOvrManager()
    End Sub
    ''' <summary>
    ''' In batch mode for this overlay, only a CSV line "id,x,y,z,code" is written, and the return
    ''' value stays 0. Otherwise the style index of the last code added is cached so repeated codes
    ''' skip the style file lookup. An ID of 0 or less lets the control assign one, which is read
    ''' from jsCmd.
    ''' </summary>
    Public Function bellenoAddMapPoint(ByVal iOver As Integer, ByVal iPtID As Integer, ByVal x As Double, ByVal y As Double, ByVal z As Double, ByVal strCode As String) As Integer

        If giBatchOverlay = iOver Then
            gBatchWriter.WriteLine(iPtID & "," & x.ToString("0.000") & "," & y.ToString("0.000") & "," & z.ToString("0.000") & "," & strCode)

        Else
            If gstrLastStyleAdded = strCode Then
                AddNewPoint(iOver, iPtID, x, y, z, strCode, giLastStyleAdded)
                If iPtID <= 0 Then
                    bellenoAddMapPoint = Val(jsCmd())
                Else
                    bellenoAddMapPoint = iPtID
                End If
            Else
                AddNewPoint(iOver, iPtID, x, y, z, strCode, -1)
                If iPtID <= 0 Then
                    bellenoAddMapPoint = Val(jsCmd())
                Else
                    bellenoAddMapPoint = iPtID
                End If
                ' The cached style is read back from the added point's attribute -19, so it is the
                ' style the control actually applied.
                giLastStyleAdded = CInt(Val(GetMapAttribute(iOver, bellenoAddMapPoint, -19)))
                gstrLastStyleAdded = strCode
            End If
            ' A resulting ID below 3 clears the cache, so the next point does a fresh lookup.
            If bellenoAddMapPoint < 3 Then gstrLastStyleAdded = "" ' for a code that cannot apply a style by laser name

            If gbDebug Then MsgBox("Pt " & bellenoAddMapPoint & " added")

            If giGhostNodeCnt > 0 Then RedrawGhostPoly() ' JUST DRAW IT WHEN IT IS NEEDED !!


        End If
    End Function
    ''' <summary>
    ''' Batch mode writes the node with its "(linearID)" suffix to the CSV and returns 0. Otherwise
    ''' the node is added with a style lookup on the suffixed code, and the control's reply becomes
    ''' the return value.
    ''' </summary>
    Public Function bellenoAddMapLinearNode(ByVal iOver As Integer, ByVal iNodeID As Integer, ByVal x As Double, ByVal y As Double, ByVal z As Double, ByVal strCode As String, ByVal iLinearID As Integer) As Integer
        ' On entry, iLinearID will be valid, or 0 (meaning new). If new string, then returned Node ID is the ID of the string
        ' if iNodeID is zero it needs to be added. If not zero, then it has to replace an existing node

        strCode = strCode & "(" & iLinearID & ")"

        If giBatchOverlay = iOver Then
            gBatchWriter.WriteLine(iNodeID & "," & x.ToString("0.000") & "," & y.ToString("0.000") & "," & z.ToString("0.000") & "," & strCode)

        Else

            AddNewPoint(iOver, iNodeID, x, y, z, strCode, -1)
            bellenoAddMapLinearNode = Val(jsCmd())


            If gbDebug Then MsgBox("Pt " & bellenoAddMapLinearNode & " added")

            If giGhostNodeCnt > 0 Then RedrawGhostPoly() ' JUST DRAW IT WHEN IT IS NEEDED !!

        End If

    End Function
    ''' <summary>
    ''' In batch mode linear IDs are counted locally from 1, since the control never sees the batch
    ''' before import. Otherwise the control is asked for the next string number, and any reply
    ''' below 1 is raised to 1.
    ''' </summary>
    Public Function bellenoGetNextLinearID(ByVal iOver As Integer) As Integer
        If giBatchOverlay = iOver Then
            giNextBatchLinearID += 1
            bellenoGetNextLinearID = giNextBatchLinearID
        Else
            Dim vOver As Object = iOver
            SetMapSettingINT(NEXTSTRINGNUMBER, vOver)
            bellenoGetNextLinearID = Val(jsCmd())
            If bellenoGetNextLinearID < 1 Then bellenoGetNextLinearID = 1

        End If
    End Function
    ''' <summary>
    ''' An annotation on the deleted point is cleared as well, using update mode with empty text.
    ''' </summary>
    Public Sub bellenoDelPoint(ByVal iOver As Integer, ByVal iPtID As Integer)
        RemoveOldPoint(iOver, iPtID)
        If bellenoGetPointAnnotation(iOver, iPtID) <> "" Then
            bellenoSetPointAnnotation(iOver, iPtID, "", True, 0)

        End If
    End Sub
    ''' <summary>
    ''' Sets the scale display mode and active edges to the same value, 1 or 0. This replaces the
    ''' kilometre scale mode 3 that setRedrawCeplan sets for owner 1.
    ''' </summary>
    Public Sub bellenoSetActiveEdges(ByVal bOn As Boolean)
        Dim vOn As Object

        If bOn Then
            vOn = 1
            SetMapSettingINT(SCALEDISPLAYMODE, vOn)
            vOn = 1
            SetMapSettingINT(SETACTIVEEDGES, vOn)

        Else
            vOn = 0
            SetMapSettingINT(SCALEDISPLAYMODE, vOn)
            vOn = 0
            SetMapSettingINT(SETACTIVEEDGES, vOn)

        End If
    End Sub
    ''' <summary>
    ''' Copies the first iNodeCnt points as the ghost polygon. The array gets one spare slot. The
    ''' trace style changes only when sStyle names a known style, otherwise the previous one stays.
    ''' An iNodeCnt of 0 clears the polygon, since nothing more is drawn after the refresh.
    ''' </summary>
    Public Sub bellenoSetTracePoly(ByVal iNodeCnt As Integer, ByRef ptArray() As pt3d, ByVal bClose As Boolean, Optional ByVal sStyle As String = "")
        Dim i As Integer

        giGhostNodeCnt = iNodeCnt
        gbGhostClose = bClose
        ReDim giGhostNodes(giGhostNodeCnt)


        For i = 0 To giGhostNodeCnt - 1
            giGhostNodes(i) = ptArray(i)
        Next
        If sStyle <> "" Then

            Dim iStyle As Integer = 0
            Dim sStyleFile As String = getStyleFile()

            Dim sSty As String = pocUtils.GetSetting(sStyle, sStyleFile, iStyle)
            If sSty <> "" Then giTraceStyle = iStyle
        End If
        Refresh()

        If giGhostNodeCnt > 0 Then RedrawGhostPoly() ' JUST DRAW IT WHEN IT IS NEEDED !!

    End Sub
    Public Sub mySetDebug(ByVal bDebug As Boolean)
        gbDebug = bDebug

    End Sub
    ''' <summary>
    ''' Deletes the overlay's BXY, BBK, JOB, FET, RPT and BTB files. The control is not told to
    ''' reload. An unknown index returns the default False.
    ''' </summary>
    Public Function bellenoClearOverlay(ByVal iOver As Integer) As Boolean
        Dim strOverlay As String = ""
        strOverlay = GetOverlayAtIndex(iOver)
        If strOverlay = "" Then Exit Function
        If File.Exists(pocUtils.extChange(strOverlay, "BXY")) Then File.Delete(pocUtils.extChange(strOverlay, "BXY"))
        If File.Exists(pocUtils.extChange(strOverlay, "BBK")) Then File.Delete(pocUtils.extChange(strOverlay, "BBK"))
        If File.Exists(pocUtils.extChange(strOverlay, "JOB")) Then File.Delete(pocUtils.extChange(strOverlay, "JOB"))
        If File.Exists(pocUtils.extChange(strOverlay, "FET")) Then File.Delete(pocUtils.extChange(strOverlay, "FET"))
        If File.Exists(pocUtils.extChange(strOverlay, "RPT")) Then File.Delete(pocUtils.extChange(strOverlay, "RPT"))
        If File.Exists(pocUtils.extChange(strOverlay, "BTB")) Then File.Delete(pocUtils.extChange(strOverlay, "BTB"))

        Return True

    End Function
    ''' <summary>
    ''' True when any character code is above 127, which ValidateFeatureNames uses to pick out codes
    ''' needing a restyle.
    ''' </summary>
    Private Function containsUTF8(ByVal s As String) As Boolean
        Dim ipt As Integer
        Dim len As Integer = s.Length
        Dim i As Integer
        For ipt = 0 To len - 1
            i = Asc(s(ipt))
            If i > 127 Then Return True
        Next
        Return False
    End Function
    ''' <summary>
    ''' For each "$GPS" record whose code field holds non-ASCII characters, the point named by field
    ''' 2 is fully restyled in overlay 0. The returned count stays 0.
    ''' </summary>
    Private Function ValidateFeatureNames(ByVal sJob As String) As Integer
        Dim iRecCount As Integer
        Dim iOver As Integer = 0 ' always assume main overlay for now
        ValidateFeatureNames = 0
        If Not (File.Exists(sJob)) Then Return 0
        Dim sr As New StreamReader(sJob)

        Dim sGPS, sRec As String
        Do
            sRec = sr.ReadLine
            If sRec Is Nothing Then Exit Do
            If sRec.StartsWith("$GPS") Then
                sGPS = pocUtils.ef(3, sRec, ",")
                If containsUTF8(sGPS) Then
                    Dim j As Integer = pocUtils.PBint(pocUtils.ef(2, sRec, ","))
                    bellenoReStylePoint(iOver, j, sGPS, True)
                End If
            End If

        Loop Until sRec Is Nothing
        sr.Close()

        Return iRecCount

    End Function
    ''' <summary>
    ''' Deletes the binary files, has the control redefine its overlays with -96, then restyles the
    ''' points whose codes contain non-ASCII characters.
    ''' </summary>
    Public Sub bellenoReloadfromJOB(ByVal strJOB As String)
        File.Delete(pocUtils.extChange(strJOB, "BXY"))
        File.Delete(pocUtils.extChange(strJOB, "BBK"))

        SetMapSettingINT(REDEFOVERLAYS, -96)
        ValidateFeatureNames(strJOB)

    End Sub
    ''' <summary>
    ''' Each line of mult.mrk gives the feature ID before the first ":" and the overlay after "]".
    ''' The array keeps one spare slot beyond the returned count. With no file, 0 is returned and
    ''' the array is untouched.
    ''' </summary>
    Public Function bellenoGetSelectedList(ByRef ptidList() As ptID) As Integer
        bellenoGetSelectedList = 0

        If Not (File.Exists(gstrTemp & "\mult.mrk")) Then Exit Function
        Dim sr As StreamReader = New StreamReader(gstrTemp & "\mult.mrk")
        Dim sLine, sID As String
        Dim iList As Integer = 0
        Do
            sLine = sr.ReadLine
            If sLine Is Nothing Then Exit Do
            sID = pocUtils.ef(0, sLine, ":")
            Dim sOver As String = pocUtils.ef(1, sLine, "]")
            ReDim Preserve ptidList(iList + 1)
            ptidList(iList).iPtID = Val(sID)
            ptidList(iList).iOver = Val(sOver)
            iList += 1


        Loop Until sLine Is Nothing
        sr.Close()

        Return iList
    End Function
    Public Sub bellenoSetWindowingMode(ByVal iMode As Integer)
        Dim vMode As Object
        vMode = iMode                           ' mode 0 include, mode 1 exclude, flag, 0=interior, -1=point inside, 1=overlap, 2=smartclip
        SetMapSetting2INT(SWITCHMOUSEFLAG, vMode)
        Refresh()
    End Sub
    ''' <summary>
    ''' Returns field 0 of the style entry, which is the type letter such as "P", "S" or "A", for
    ''' the class with any "(n)" suffix removed. Unknown classes give "". GeoInfo, Geometry, Close
    ''' and Remove all branch on this letter.
    ''' </summary>
    Public Function bellenoGetFeatureClassType(ByVal strFeatureClass As String) As String
        Dim str As String
        Dim sStyleFile As String = getStyleFile()
        bellenoGetFeatureClassType = ""

        strFeatureClass = GetFeatureClass(strFeatureClass)
        str = pocUtils.GetSetting(strFeatureClass, sStyleFile, -1)

        If str <> "" Then
            bellenoGetFeatureClassType = pocUtils.ef(0, str, ",")
        End If
    End Function
    ''' <summary>
    ''' Starts from the existing style entry, or a default point or string entry when there is none.
    ''' Fields 0, 1 and 2 are replaced with the type, style and colour. A new point class "TREE"
    ''' with style 5 and colour 255 is stored as "P,5,255,0,1,1,1,0,0,999,-1".
    ''' </summary>
    Public Sub bellenoSetFeatureClassType(ByVal strFeatureClass As String, ByVal sType As String, ByVal iCol As Integer, ByVal iStyle As Integer)
        Dim sStyleFile As String = getStyleFile()
        Dim sSet As String
        strFeatureClass = GetFeatureClass(strFeatureClass)
        sSet = pocUtils.GetSetting(strFeatureClass, sStyleFile, -1)
        If sType = "P" Then
            If sSet = "" Then sSet = "P,16,16711680,0,1,1,1,0,0,999,-1"

        Else
            If sSet = "" Then sSet = "S,0,65280,0,3,1,1,0,1,999,-1"
        End If

        sSet = pocUtils.ReplaceFieldex(0, sSet, sType, True)
        sSet = pocUtils.ReplaceFieldex(1, sSet, iStyle.ToString(), True)
        sSet = pocUtils.ReplaceFieldex(2, sSet, iCol.ToString(), True)

        pocUtils.SetSetting(strFeatureClass, sSet, sStyleFile)

    End Sub
    ''' <summary>
    ''' "KERB(12)" gives "KERB". A "(" at position 0 is kept.
    ''' </summary>
    Private Function GetFeatureClass(ByVal strFeatureID As String) As String
        GetFeatureClass = strFeatureID
        Dim ip As Integer = GetFeatureClass.IndexOf("(")
        If ip > 0 Then GetFeatureClass = GetFeatureClass.Substring(0, ip)

    End Function
    ''' <summary>
    ''' String and area features use the extended information reply "count,length,area,x,y,z", with
    ''' area kept only for type "A". Any other type is treated as a single point read through
    ''' attribute -23, with length and area 0. An empty reply returns False.
    ''' </summary>
    Public Function bellenoGetFeatureGeoInfo(ByVal iOver As Integer, ByVal strFeatureID As String, ByRef iNumPts As Integer, ByRef dLen As Double, ByRef dArea As Double, ByRef dX As Double, ByRef dY As Double, ByRef dZ As Double) As Boolean
        Dim sRec As String
        Dim sType As String

        strFeatureID = EnsureGotFullFeatureID(iOver, strFeatureID)

        sType = Me.bellenoGetFeatureClassType(GetFeatureClass(strFeatureID))

        If sType = "S" Or sType = "A" Then

            GetExtendedFeatInfo(iOver, strFeatureID)

            sRec = jsCmd()

            If sRec = "" Then Return False
            iNumPts = pocUtils.nef(0, sRec)
            dLen = pocUtils.nef(1, sRec)
            If sType = "A" Then
                dArea = pocUtils.nef(2, sRec)
            Else
                dArea = 0
            End If
            dX = pocUtils.nef(3, sRec)
            dY = pocUtils.nef(4, sRec)
            dZ = pocUtils.nef(5, sRec)

        Else
            iNumPts = 1
            dLen = 0
            dArea = 0
            sRec = GetMapAttribute(iOver, Val(strFeatureID), -23)
            If sRec = "" Then Return False
            dX = pocUtils.nef(0, sRec)
            dY = pocUtils.nef(1, sRec)
            dZ = pocUtils.nef(2, sRec)

        End If
        Return True
    End Function
    ''' <summary>
    ''' Reads "id,x,y,z" lines from string.dmp in the scratch folder. When a string of more than two
    ''' nodes ends on the ID it started with, the repeated last node is dropped and the string is
    ''' reported as closed. Five lines ending on the first ID give 4 nodes and closed.
    ''' </summary>
    Private Function LoadDumpedStringintoArray(ByRef ptNodeArray() As pt3d, ByRef ptNodeIDArray() As Integer, ByRef bIsClosed As Boolean) As Integer
        LoadDumpedStringintoArray = 0

        If Not (File.Exists(gstrTemp & "\string.dmp")) Then Exit Function
        Dim sr As StreamReader = New StreamReader(gstrTemp & "\string.dmp")
        Dim sLine As String
        Dim iNodes As Integer = 0
        Do
            sLine = sr.ReadLine
            If sLine Is Nothing Then Exit Do
            iNodes += 1
            ReDim Preserve ptNodeArray(iNodes)
            ReDim Preserve ptNodeIDArray(iNodes)
            ptNodeIDArray(iNodes - 1) = pocUtils.nef(0, sLine)
            ptNodeArray(iNodes - 1).x = pocUtils.nef(1, sLine)
            ptNodeArray(iNodes - 1).y = pocUtils.nef(2, sLine)
            ptNodeArray(iNodes - 1).z = pocUtils.nef(3, sLine)

        Loop Until sLine Is Nothing
        sr.Close()
        If iNodes > 2 Then
            If ptNodeIDArray(iNodes - 1) = ptNodeIDArray(0) Then
                iNodes -= 1
                bIsClosed = True

            End If
        End If

        Return iNodes
    End Function
    ''' <summary>
    ''' Strings and areas are dumped by the control to string.dmp and read back. Anything else gives
    ''' one node from attribute -23, carrying the numeric feature ID. bIsClosed is left unchanged
    ''' when a dumped string is open.
    ''' </summary>
    Public Function bellenoGetFeatureGeometry(ByVal iOver As Integer, ByVal strFeatureID As String, ByRef iNumPts As Integer, ByRef ptNodeArray() As pt3d, ByRef ptNodeIDArray() As Integer, ByRef bIsClosed As Boolean) As Boolean ' dumps a feature string to .temp\string.wsf

        strFeatureID = EnsureGotFullFeatureID(iOver, strFeatureID)

        Dim sType As String

        sType = Me.bellenoGetFeatureClassType(GetFeatureClass(strFeatureID))

        If sType = "S" Or sType = "A" Then
            Dim vSetTo As Object = strFeatureID & "," & iOver.ToString
            SetMapSetting(DUMPSTRING, vSetTo)
            iNumPts = LoadDumpedStringintoArray(ptNodeArray, ptNodeIDArray, bIsClosed)
            If iNumPts <= 0 Then Return False

        Else
            iNumPts = 1
            Dim sPt As String
            sPt = GetMapAttribute(iOver, Val(strFeatureID), -23)
            If sPt = "" Then Return False
            ReDim ptNodeArray(iNumPts)
            ReDim ptNodeIDArray(iNumPts)

            ptNodeArray(0).x = pocUtils.nef(0, sPt)
            ptNodeArray(0).y = pocUtils.nef(1, sPt)
            ptNodeArray(0).z = pocUtils.nef(2, sPt)
            ptNodeIDArray(0) = Val(strFeatureID)
            bIsClosed = False
        End If

        Return True
    End Function
    ''' <summary>
    ''' Only area features, type "A", are closed, and only they return True. The redraw is skipped
    ''' while the overlay is being batch loaded.
    ''' </summary>
    Public Function bellenoCloseFeature(ByVal iOver As Integer, ByVal strFeatureID As String) As Boolean
        Dim sType As String

        strFeatureID = EnsureGotFullFeatureID(iOver, strFeatureID)
        sType = Me.bellenoGetFeatureClassType(strFeatureID)

        If sType = "A" Then


            CloseFeature(iOver, strFeatureID)
            If giBatchOverlay <> iOver Then bellenoRedraw()
            bellenoCloseFeature = True


        End If

    End Function
    ''' <summary>
    ''' gstrLastErr is only assigned by bellenoSetBatchMode and is never reset, so the most recent
    ''' batch error keeps being returned.
    ''' </summary>
    Public Function bellenoGetLastError() As String
        If gstrLastErr <> "" Then Return gstrLastErr
        bellenoGetLastError = jsErr()
    End Function
    ''' <summary>
    ''' A feature ID of -1 clears the selection by selecting the point -999.999, -999.999 and
    ''' returns True. Otherwise the point or linear selection helper decides the result.
    ''' </summary>
    Public Function bellenoSetSelected(ByVal iOver As Integer, ByVal bIsLinear As Boolean, ByVal iFeatureID As Integer, Optional ByVal dMinZoom As Double = -1) As Boolean

        bellenoSetSelected = False

        If iFeatureID = -1 Then
            SetSelectedXY(-999.999, -999.999)
            Return True
        End If

        If Not bIsLinear Then
            If Not SetSelectedPOINT(iOver, iFeatureID, dMinZoom) Then
                Exit Function
            End If
        Else
            If Not SetSelectedLINEAR(iOver, iFeatureID, dMinZoom) Then
                Exit Function
            End If
        End If

        bellenoSetSelected = True
    End Function
    Public Function bellenoRemoveLinearFeature(ByVal iOver As Integer, ByVal strFeatureID As String) As Boolean
        strFeatureID = EnsureGotFullFeatureID(iOver, strFeatureID)

        Dim sType As String = bellenoGetFeatureClassType(strFeatureID)
        If sType = "S" Or sType = "A" Then
            RemoveFeature(iOver, strFeatureID)
        End If
        Return True


    End Function
    Private Sub SetIndexForNextSelection(ByVal iInx As Integer)
        SetMapSetting2INT(SETNEXTSELECTIONINDEX, iInx)
    End Sub
    Private Sub ZoomOverMultiSelection(ByVal dMinZoom As Double)
        Dim vSetTo As Object = ""
        Dim s As String
        SetMapSetting2(GETSELECTIONEXTENTS, vSetTo)
        s = jsCmd()
        ZoomOverXYXY(s, dMinZoom)


    End Sub
    ''' <summary>
    ''' Each feature is stored at the next selection index, so successful selections accumulate. The
    ''' index is reset to 0 afterwards so a later tap starts a new selection. With a positive
    ''' minimum zoom and at least one hit, the view fits the combined extents, otherwise the map is
    ''' redrawn. The return value is the number actually selected.
    ''' </summary>
    Public Function bellenoSetMultiSelected(ByVal iOver As Integer, ByVal bIsLinear As Boolean, ByVal iCount As Integer, ByVal iFeatureID() As Integer, Optional ByVal dMinZoom As Double = -1) As Integer
        Dim i As Integer
        Dim iSetCount As Integer = 0
        Dim iOverInx As Integer = 0
        For i = 0 To iCount - 1
            SetIndexForNextSelection(iSetCount)
            If Not bIsLinear Then
                If SetSelectedPOINT(iOver, iFeatureID(i), -1) Then iSetCount += 1
            Else
                If SetSelectedLINEAR(iOver, iFeatureID(i), -1) Then iSetCount += 1
            End If
        Next
        SetIndexForNextSelection(0) ' So next tap doesi't start causing extents to begin adding to this lot !!

        If dMinZoom > 0 And iSetCount > 0 Then
            ZoomOverMultiSelection(dMinZoom)
        Else
            bellenoRedraw()
        End If

        Return iSetCount

    End Function
    Public Sub bellenoSetFixedOverlays(ByVal iCount As Integer)

        Dim vSetTo As Object
        vSetTo = iCount
        SetMapSettingINT(FIXEDOVERLAYCOUNT, vSetTo)

    End Sub
    ''' <summary>
    ''' Visibility and annotation share the per-overlay status command: 1 shows and 2 hides, 9
    ''' annotates and 8 does not.
    ''' </summary>
    Public Sub bellenoSetOverlayVisible(ByVal iOver As Integer, ByVal bVis As Boolean)
        Dim vTmp As Object
        If bVis Then vTmp = 1 Else vTmp = 2
        SetMapSettingINT(SETOVERLAYSTATUS + iOver, vTmp)
    End Sub
    Public Sub bellenoSetOverlayAnnotate(ByVal iOver As Integer, ByVal bAnno As Boolean)
        Dim vTmp As Object
        If bAnno Then vTmp = 9 Else vTmp = 8
        SetMapSettingINT(SETOVERLAYSTATUS + iOver, vTmp)
    End Sub
    ''' <summary>
    ''' IDs of 0 or less are ignored, since annotations attach to an existing point.
    ''' </summary>
    Public Sub bellenoSetPointAnnotation(ByVal iOver As Integer, ByVal iPtID As Integer, ByVal strText As String, ByVal bUpdate As Boolean, ByVal iColorInx As Integer, Optional ByVal iPixHgt As Integer = 16)
        If iPtID <= 0 Then Exit Sub
        AddMapText(iOver, iPtID, strText, bUpdate, iColorInx, iPixHgt)

    End Sub
    ''' <summary>
    ''' The control's "#NOTFOUND#" reply becomes "", which is what bellenoDelPoint tests for.
    ''' </summary>
    Public Function bellenoGetPointAnnotation(ByVal iOver As Integer, ByVal iPtID As Integer) As String
        bellenoGetPointAnnotation = ReadMapText(iOver, iPtID)
        If bellenoGetPointAnnotation = "#NOTFOUND#" Then bellenoGetPointAnnotation = ""
    End Function
    Public Sub bellenoSetAnnotationOn(ByVal bOn As Boolean)
        Dim vTmp As Object
        If bOn Then
            vTmp = 1
        Else
            vTmp = 0
        End If
        SetMapSetting2INT(SETJOBANNOON, vTmp)
    End Sub
    ''' <summary>
    ''' The index is followed by 128 spaces in the value sent. The reply's first comma-separated
    ''' field is the overlay path, and an empty reply means no overlay at that index.
    ''' </summary>
    Private Function GetOverlayAtIndex(ByVal iOver As Integer) As String
        Dim s As String
        Dim vTmp As Object

        vTmp = iOver.ToString & Space(128)
        SetMapSetting2(GETOVERLAYINFO, vTmp)
        s = jsCmd()
        If s = "" Then Return ""
        GetOverlayAtIndex = pocUtils.ef(0, s, ",")
    End Function
    ''' <summary>
    ''' The state field "-1" means hidden and not snappable, and "0" means visible without snapping.
    ''' Any other state is visible and snappable.
    ''' </summary>
    Private Function GetFullOverlayInfoAtIndex(ByVal iOver As Integer, ByRef sOver As String, ByRef bVis As Boolean, ByRef dMin As Double, ByRef dMax As Double, ByRef bSnap As Boolean) As Boolean
        Dim s As String
        Dim vTmp As Object
        Dim sState As String
        vTmp = iOver.ToString & Space(128)
        SetMapSetting2(GETOVERLAYINFO, vTmp)
        s = jsCmd()
        If s = "" Then Return False

        sOver = pocUtils.ef(0, s, ",")
        dMin = pocUtils.nef(1, s)
        dMax = pocUtils.nef(2, s)
        sState = pocUtils.ef(3, s, ",")

        bVis = True
        bSnap = True

        If (sState = "-1") Then
            bVis = False
            bSnap = False
        End If
        If (sState = "0") Then
            bSnap = False
        End If

        Return True
    End Function
    ''' <summary>
    ''' Deletes only the overlay's .BTB file. An unknown index returns the default False.
    ''' </summary>
    Public Function bellenoClearAnnotation(ByVal iOver As Integer) As Boolean
        Dim strOverlay As String = ""
        strOverlay = GetOverlayAtIndex(iOver)
        If strOverlay = "" Then Exit Function
        If File.Exists(pocUtils.extChange(strOverlay, "BTB")) Then File.Delete(pocUtils.extChange(strOverlay, "BTB"))

        Return True

    End Function
    ''' <summary>
    ''' A negative colour leaves the selection colour unchanged. The show-all-nodes flag is always
    ''' sent.
    ''' </summary>
    Public Sub bellenoSetSelectStyling(ByVal iCol As Integer, ByVal bHighlightAllNodes As Boolean)
        Dim vTmp As Object
        If iCol >= 0 Then
            vTmp = iCol
            SetMapSetting2INT(SETSELECTCOLOR, vTmp)
        End If

        If bHighlightAllNodes Then
            vTmp = 1
        Else
            vTmp = 0
        End If
        SetMapSetting2INT(SETSELECTSHOWNODES, vTmp)

    End Sub
    ''' <summary>
    ''' Loads the whole gazetteer and finds the first line that begins with the search text followed
    ''' by a comma. Matches inside a line are skipped by checking for position 0 or a preceding line
    ''' feed. The record runs up to the next CR, so a matching last line without a line ending
    ''' returns "".
    ''' </summary>
    Private Function QuickGazFind(ByVal strGaz As String, ByVal sSearchString As String) As String
        If Not (File.Exists(strGaz)) Then Return ""
        Dim sr As StreamReader = New StreamReader(strGaz)
        Dim s As String = sr.ReadToEnd()

        sr.Close()
        sr = Nothing

        sSearchString &= ","
        Dim ip As Integer = -1
        Dim iLast As Integer
        Dim bAccept As Boolean = False

        Do
            ip = s.IndexOf(sSearchString, ip + 1)
            If ip < 0 Then Return ""
            If ip = 0 Then
                bAccept = True
            ElseIf s.Substring(ip - 1, 1) = vbLf Then
                bAccept = True
            End If
        Loop Until bAccept

        iLast = s.IndexOf(vbCr, ip + 1)
        If iLast < 0 Then Return ""

        Dim sFeat As String
        sFeat = s.Substring(ip, iLast - ip)

        Return sFeat

    End Function
    ''' <summary>
    ''' Used when the overlay has no gazetteer of its own. Each subfolder of the overlay's folder
    ''' may hold one named after itself, "&lt;folder&gt;\&lt;name&gt;.GAZ". The first one with a
    ''' match wins.
    ''' </summary>
    Private Function NestedGazFind(ByVal strGaz As String, ByVal sSearchString As String) As String

        Dim sGazzes As String()
        sGazzes = System.IO.Directory.GetDirectories(pocUtils.jdn(strGaz))
        Dim sg2 As String = ""
        Dim sgPath As Object
        For Each sg As String In sGazzes
            sgPath = sg & "\" & pocUtils.jfn(sg) & ".GAZ"
            sg2 = QuickGazFind(sgPath, sSearchString)
            If sg2 <> "" Then Exit For
        Next

        If sg2 = "" Then Return ""
        NestedGazFind = sg2

    End Function
    ''' <summary>
    ''' An empty search text also redraws, so an earlier highlight disappears at once.
    ''' </summary>
    Public Sub bellenoSetBkgndHighlight(ByVal iOver As Integer, ByVal sSearchString As String)
        Dim sSetTo As String = iOver.ToString & "," & sSearchString
        SetMapSetting2(SETBKGNDHIGHLIGHTENT, sSetTo)

        If sSearchString = "" Then bellenoRedraw() ' clear past highlight
    End Sub
    ''' <summary>
    ''' Finds a gazetteer record "key,x,y,range", highlights it and moves the view. A min and max
    ''' zoom of both 0 re-centres at the current scale. Both negative only redraws. Otherwise the
    ''' record's range is clamped, so range 50 with min 200 gives 200. An empty search clears the
    ''' highlight first.
    ''' </summary>
    Public Function bellenoBkgndFind(ByVal iOver As Integer, ByVal sSearchString As String, Optional ByVal dMinZoom As Double = -1, Optional ByVal dMaxZoom As Double = -1) As Boolean
        Dim sOverName As String = ""
        Dim bLeaveAlone As Boolean = False
        bellenoBkgndFind = False
        If (sSearchString = "") Then
            bellenoSetBkgndHighlight(-1, "")
        End If

        sOverName = GetOverlayAtIndex(iOver)
        If gbDebug Then MsgBox(sOverName)
        If sOverName = "" Then Exit Function
        Dim strGaz As Object = pocUtils.extChange(sOverName, "GAZ")
        Dim sFeat As String
        If File.Exists(strGaz) Then
            sFeat = QuickGazFind(strGaz, sSearchString)
        Else
            sFeat = NestedGazFind(strGaz, sSearchString)
        End If

        If sFeat = "" Then Exit Function
        If gbDebug Then MsgBox(sFeat)

        Dim dFeatRange As Double
        dFeatRange = pocUtils.nef(3, sFeat)

        If dMinZoom = 0 And dMaxZoom = 0 Then
            bLeaveAlone = True
            dFeatRange = -1
        ElseIf dMinZoom < 0 And dMaxZoom < 0 Then
            dFeatRange = -1
        Else
            If dMinZoom > 0 AndAlso dFeatRange < dMinZoom Then dFeatRange = dMinZoom
            If dMaxZoom > 0 AndAlso dFeatRange > dMaxZoom Then dFeatRange = dMaxZoom
        End If

        bellenoSetBkgndHighlight(iOver, sSearchString)

        If (gbDebug) Then MsgBox("Now Zoom? Maintain:" & bLeaveAlone & "new ex:" & dFeatRange)
        If dFeatRange > 0 Or bLeaveAlone Then
            bellenoZoomToXY(pocUtils.nef(1, sFeat), pocUtils.nef(2, sFeat), dFeatRange)
        Else
            bellenoRedraw()
        End If

        Return True

    End Function
    ''' <summary>
    ''' Source 10 is not a map source: it only turns automatic GPS demand on or off using the third
    ''' argument. Any other value sets the source, and both the ideal distance and the aerial switch
    ''' width are set to dDist.
    ''' </summary>
    Public Sub bellenoSetDemandSettings(ByVal iSource As Integer, ByVal dDist As Double, ByVal bUseMapViewMenu As Boolean)
        If (iSource = 10) Then
            gbAutoDemand = bUseMapViewMenu
            Exit Sub
        End If
        giWMSmode = iSource
        gdWMSIdealDist = dDist
        gdAerialSwitch = dDist
        gbIntrinsicDemandMenu = bUseMapViewMenu

    End Sub
    Public Sub bellenoSetPenModeIcon(ByVal iMode As Integer)
        SetMapSetting2INT(SETPENMODEICON, iMode)
    End Sub
    Public Sub bellenoSetSoftButton(ByVal iBtn As Integer, ByVal iFunction As Integer)
        Dim vTmp As String
        vTmp = iBtn.ToString & "," & iFunction.ToString
        SetMapSetting2(SETSOFTBUTTONFUNCTION, vTmp)
    End Sub
    Public Sub bellenoGPSIcon(ByVal iIcon As Integer)
        SetMapSetting2INT(SETGPSXHAIR, iIcon)  ' 0 = standard gps icon as per jobs
    End Sub
    Public Sub bellenoRemoveOverlay(ByVal iOverlay As Integer)
        SetMapSettingINT(REDEFOVERLAYS, SETOVERLAYSTATUS + iOverlay)
    End Sub
    Public Sub bellenoSetOverlayCount(ByVal iCount As Integer)
        Dim vTmp As Object
        vTmp = iCount
        SetMapSettingINT(SETOVERLAYCNT, vTmp)         'iVal number of overlays to load, starting at 0
        vTmp = iCount
        SetMapSettingINT(REDEFOVERLAYS, vTmp)  ' iVal number of overlays to load, starting at 0
        ExamineDemandOverlays()

    End Sub
    ''' <summary>
    ''' Starting a batch opens a fresh CSV in the scratch folder, unless a batch is already open.
    ''' Ending it closes the file, then imports it into the overlay's .JOB file, reapplies styles
    ''' and deletes the CSV. Failures set gstrLastErr and return False, and once the writer is
    ''' closed the batch state is cleared even when the import cannot run.
    ''' </summary>
    Public Function bellenoSetBatchMode(ByVal bBatchModeOn As Boolean, ByVal iOver As Integer) As Boolean
        Dim sJOB As String
        If bBatchModeOn Then
            If giBatchOverlay <> -1 Then
                gstrLastErr = "BatchBusy"
                Return False
            Else
                ' Environment.TickCount makes each batch file name distinct between runs.
                gstrTempBatchFile = gstrTemp & "\BATCH" & Environment.TickCount.ToString & ".CSV"
                If Not (pocUtils.pbFileKill(gstrTempBatchFile, True)) Then
                    gstrLastErr = "Unable to del"
                    Return False
                End If

                gBatchWriter = New StreamWriter(gstrTempBatchFile)

                giBatchOverlay = iOver
                giNextBatchLinearID = 0

            End If
        Else
            If gBatchWriter Is Nothing Then
                gstrLastErr = "NoBatchOpen"
                Return False
            End If
            gBatchWriter.Close()

            gBatchWriter = Nothing
            giBatchOverlay = -1
            If (pocUtils.pbfilelen(gstrTempBatchFile) <= 0) Then
                gstrLastErr = "NoBatchData"
                Return False
            End If
            sJOB = GetOverlayAtIndex(iOver)
            If sJOB = "" Then
                gstrLastErr = "NoOverlay"
                Return False
            End If
            If gbDebug Then MsgBox("JOB:" & sJOB & "=" & sJOB.Length)
            If gbDebug Then MsgBox("XYZ:" & gstrTempBatchFile)
            QuickImport(sJOB, gstrTempBatchFile)
            ReApplyStyles(sJOB)
            pocUtils.pbFileKill(gstrTempBatchFile, True)
            gstrTempBatchFile = ""
        End If
        Return True
    End Function

    ''' <summary>
    ''' Reloads STYLE.txt into the control and redraws, for use after bellenoSetFeatureClassType has
    ''' changed the file.
    ''' </summary>
    Public Sub bellenoReloadStyles()
        Dim vTmp As Object = getStyleFile()
        SetMapSetting(REDEFSTYLES, vTmp)
        bellenoRedraw()

    End Sub
    ''' <summary>
    ''' Returns the layer attributes found by the most recent tap on a MasterMap feature, or "" when
    ''' that tap was on anything else.
    ''' </summary>
    Public Function bellenoGetClickedBackgroundAttribute() As String
        Return gstrLastBackgroundData
    End Function
    Public Sub bellenoSetFontList(ByVal strFonts As String)
        SetMapSetting2(CELOADFONTS, strFonts)
    End Sub
    ''' <summary>
    ''' Opens the settings key for writing, creating it under HKEY_CURRENT_USER when missing. Any
    ''' registry error returns False.
    ''' </summary>
    Private Function SetOfficeRegistry(ByVal sItem As String, ByVal sVal As String) As Boolean
        Try
            Dim rk As RegistryKey = Registry.CurrentUser.OpenSubKey("Software\pridevik\Office", True)
            If rk Is Nothing Then rk = Registry.CurrentUser.CreateSubKey("Software\pridevik\Office")
            rk.SetValue(sItem, sVal)
            rk.Close()
            rk = Nothing
            Return True
        Catch
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Returns "" when the key or value is missing, or when any registry error occurs.
    ''' </summary>
    Private Function GetOfficeRegistry(ByVal sItem As String) As String
        GetOfficeRegistry = ""
        Try
            Dim rk As RegistryKey = Registry.CurrentUser.OpenSubKey("Software\pridevik\Office", False)
            If rk Is Nothing Then Exit Function
            GetOfficeRegistry = rk.GetValue(sItem)
            rk.Close()
            rk = Nothing

        Catch
        End Try
    End Function
    Public Enum enumSystemFolders
        SETREQUIREDFILESFOLDER = 0
        SETTEMPFOLDER = 1
        CLEARTEMPFOLDER = 2
        PREVENTOVERLAYLOAD = 3
    End Enum
    ''' <summary>
    ''' The temp folder goes to the control directly in web-server mode, otherwise through the
    ''' cpnpath registry value. gstrTemp becomes that folder plus "\temp\fm". Clearing deletes and
    ''' recreates the folder named by the registry when set, falling back to gstrTemp.
    ''' </summary>
    Public Sub bellenoStartupOptions(ByVal eSystemFolder As enumSystemFolders, ByVal sNewFolder As String)
        If eSystemFolder = enumSystemFolders.SETREQUIREDFILESFOLDER Then
            gstrReqPath = sNewFolder
        ElseIf eSystemFolder = enumSystemFolders.SETTEMPFOLDER Then
            If gbWebServer Then
                Dim vTmp As Object
                vTmp = sNewFolder
                SetMapSetting2(SETCEPLANTEMPFOLDER, vTmp)
            Else
                SetOfficeRegistry("cpnpath", sNewFolder)
            End If
            gstrTemp = sNewFolder & "\temp\fm" ' This matches what ceplan uses
            pocUtils.pbmkDir(gstrTemp)
        ElseIf eSystemFolder = enumSystemFolders.CLEARTEMPFOLDER Then
            Dim sTemp As String = gstrTemp
            Dim sPath As String
            sPath = GetOfficeRegistry("cpnpath")
            If sPath <> "" Then sTemp = sPath & "\temp\fm"
            pocUtils.pbKillFolder(sTemp)
            pocUtils.pbmkDir(sTemp)
        ElseIf eSystemFolder = enumSystemFolders.PREVENTOVERLAYLOAD Then
            Dim vTmp As Object
            vTmp = 1
            SetMapSetting2INT(PREVENTOVERLAYRELOAD, vTmp)
        End If
    End Sub
    Public Sub bellenoSetRedrawOptions(ByVal e As enumRedrawOptions, ByVal bON As Boolean)
        If e = enumRedrawOptions.FULLMOBILEREDRAW Then
            Dim vTmp As Object
            If bON Then vTmp = 1 Else vTmp = 0
            SetMapSetting2INT(SETFULLMOBILEREDRAW, vTmp)
        ElseIf (e = enumRedrawOptions.ROADSIDEVIEW) Then
            Dim vTmp As Object
            If bON Then vTmp = 1 Else vTmp = 0
            SetMapSetting2INT(SETROADSIDEREDRAW, vTmp)
        End If
    End Sub
    ''' <summary>
    ''' CInt rounds to the nearest whole number, with halves going to the even one, so 2.5 becomes
    ''' 2.
    ''' </summary>
    Public Sub bellenoSetZoominLimit(ByVal dLimitDist As Double)
        Dim vTmp As Object = CInt(dLimitDist)
        SetMapSetting2INT(SETZOOMINLIMIT, vTmp)

    End Sub
    Public Sub bellenoSetQuickDrawDist(ByVal dQuickDrawDist As Double)
        Dim vTmp As Object = CInt(dQuickDrawDist)
        SetMapSettingINT(SETQUICKDRAWDIST, vTmp)

    End Sub
    Public Sub bellenoSetSnapTol(ByVal iSnapTol As Integer)
        Dim vTmp As Object = iSnapTol
        SetMapSetting2INT(SETSNAPTOL, vTmp)
    End Sub
    Public Sub bellenoSetAutoHighlight(ByVal bOn As Boolean)
        Dim vTmp As Object
        If bOn Then vTmp = 1 Else vTmp = 0
        SetMapSetting2INT(SETAUTOHILIGHT, vTmp)
    End Sub
    ''' <summary>
    ''' One path per overlay index, including "" for an index the control does not describe, so list
    ''' positions match overlay numbers.
    ''' </summary>
    Public Function bellenoGetOverlayList() As List(Of String)
        Dim i As Integer
        Dim s As String
        bellenoGetOverlayList = New List(Of String)
        bellenoGetOverlayList.Clear()
        Dim iCnt As Integer = GetMapSettingLong(GETOVERCOUNT)
        For i = 0 To iCnt - 1
            s = GetOverlayAtIndex(i)
            bellenoGetOverlayList.Add(s)
        Next
    End Function
    Public Sub bellenoSetSelectedBkgndWidth(ByVal ipixWid As Integer)
        Dim vTmp As Object = ipixWid
        SetMapSetting2INT(SETBKGNDSELECTEDWIDTH, vTmp)

    End Sub
    ''' <summary>
    ''' Returns the feature code stored with the point through attribute -20, or "" when the point
    ''' is not found.
    ''' </summary>
    Public Function bellenoGetCodeFromNodeID(ByVal iOver As Integer, ByVal iPtID As Integer) As String
        bellenoGetCodeFromNodeID = GetMapAttribute(iOver, iPtID, -20)
        If (bellenoGetCodeFromNodeID = "") Then Return ""

    End Function
    ''' <summary>
    ''' Produces the "path,visible,min,max,snap" entries parsed by FindDemandOverlay, with the flags
    ''' written as "1" or "0". Indexes the control does not describe are left out.
    ''' </summary>
    Public Function bellenoGetFullOverlayList() As List(Of String)
        Dim bVis As Boolean = False
        Dim dMaxView As Double = 0
        Dim dMinView As Double = 0
        Dim bSnap As Boolean = False
        bellenoGetFullOverlayList = New List(Of String)
        Dim strOver As String = ""
        bellenoGetFullOverlayList.Clear()

        Dim iCnt As Integer = GetMapSettingLong(GETOVERCOUNT)

        For i As Integer = 0 To iCnt - 1
            If GetFullOverlayInfoAtIndex(i, strOver, bVis, dMinView, dMaxView, bSnap) Then
                bellenoGetFullOverlayList.Add(strOver & "," & IIf(bVis, "1", "0") & "," & dMinView & "," & dMaxView & "," & IIf(bSnap, "1", "0"))
            End If

        Next
    End Function
    Public Sub bellenoRequestDemand()
        RefreshDemandMapping()
    End Sub
    Public Sub bellenoZoomLast()
        SetMapSettingINT(ZOOMLASTVIEW, 1)
    End Sub

    Public Sub bellenoSetHIRESmargins(ByVal bON As Boolean)
        Dim vTmp As Object
        If bON Then vTmp = 1 Else vTmp = 0
        SetMapSetting2INT(SETHIRESMARGINS, vTmp)
    End Sub
    ''' <summary>
    ''' The factor is sent in hundredths, so 1.25 becomes 125.
    ''' </summary>
    Public Sub bellenoSetFontSymFactor(ByVal dFactor As Double)
        Dim vTmp As Object
        vTmp = CInt(dFactor * 100)
        SetMapSetting2INT(SETSYMFONTFACTOR, vTmp)
    End Sub
    Public Sub bellenoSetFillCoast(ByVal bON As Boolean)
        Dim vTmp As Object
        If bON Then vTmp = 1 Else vTmp = 0
        SetMapSetting2INT(SETFILLCOAST, vTmp)

    End Sub
    ''' <summary>
    ''' The application folder without its trailing backslash, so paths can be built by adding
    ''' "\name".
    ''' </summary>
    Private Function GetAppPath() As String
        GetAppPath = System.AppDomain.CurrentDomain.BaseDirectory
        GetAppPath = GetAppPath.TrimEnd("\"c)
    End Function

    ''' <summary>
    ''' The control's events are forwarded to the handlers above, which add ghost polygon redraws
    ''' and demand and menu handling before raising this control's own events.
    ''' </summary>
    Private Sub CEPlan1_MyClick2(ByVal sender As Object, ByVal e As AxCEPLAN1Lib._DCePlan1Events_MyClick2Event) Handles CEPlan1.MyClick2
        handleMyClick2Event(e.lPtNum, e.x, e.y, e.varCode, e.lSnapOverlay)
    End Sub
    Private Sub CEPlan1_Progress(ByVal sender As Object, ByVal e As AxCEPLAN1Lib._DCePlan1Events_ProgressEvent) Handles CEPlan1.Progress
        handleMyProgress(e.vMsg)
    End Sub
    Private Sub CEPlan1_RedrawComplete(ByVal sender As Object, ByVal e As System.EventArgs) Handles CEPlan1.RedrawComplete
        handleMyRedrawComplete()
    End Sub
    ''' <summary>
    ''' The required files folder gets its default before the designer creates the map control.
    ''' Hosts can still replace it through bellenoStartupOptions before bellenoInit.
    ''' </summary>
    Public Sub New()

        gstrAppPath = GetAppPath()

        gstrReqPath = gstrAppPath & "\Required Files"

        ' This call is required by the Windows Form Designer.
        InitializeComponent()

    End Sub

    ''' <summary>
    ''' Returns the text unchanged, so every message appears as written.
    ''' </summary>
    Private Function GT(ByVal str As String) As String  'A gettext() type function for *.net
        Return str
    End Function

    Private Sub MapView_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load


    End Sub
    Private Sub Button1_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)
        MsgBox("Latest ver")
    End Sub


    ''' <summary>
    ''' MapClickSet carries the tapped feature, its overlay, whether a multi-selection file existed,
    ''' and the linear ID, which is -1 when the code has no "(n)" suffix. MapProgress also carries
    ''' REQXY2LL and REQLL2XY requests, which the host must answer by setting belleno_strLatLng
    ''' before returning.
    ''' </summary>
    Public Event MapClickSet(ByVal iPtId As Integer, ByVal X As Double, ByVal Y As Double, ByVal iOver As Integer, ByVal strCode As String, ByVal bIsMulti As Boolean, ByVal iLinearID As Integer)
    Public Event MapProgress(ByVal strMessage As String)
    Public Event RedrawComplete()
End Class
