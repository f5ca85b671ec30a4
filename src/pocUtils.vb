' Shared helpers for a Windows Forms app that runs on both the desktop and Windows CE, covering
' screen shape, path splitting, file and folder wrappers, a KEY=VALUE settings file, comma-field
' parsing, date stamps, registry reads, sound and process launching. Most routines catch their own
' exceptions and report failure as False, an empty string, 0 or -1. A MsgBox appears only when
' gbQuiet is False or, in pbFileKill, when its own bQuiet flag is False. Several helpers are
' layered: SelectResources relies on isVGA, GetAppPath and CopyMultipleFiles. GetSetting and
' SetSetting share one file format that the config wrappers point at a fixed file in the Personal
' folder, and GetDeviceID combines ReadCompleteFile with GetDeviceName.
Option Explicit On

Imports System.IO

Module pocUtils

    ''' <summary>
    ''' Windows CE sound entry point in the device's core library, called from PlaySoundFile when
    ''' isPC reports the CE platform.
    ''' </summary>
    Private Declare Function WCE_PlaySound Lib "CoreDll.dll" Alias "PlaySound" (ByVal szSound As String, ByVal hMod As IntPtr, ByVal flags As Integer) As Integer
    ''' <summary>
    ''' Desktop ANSI variant of the same call, chosen by PlaySoundFile when isPC is True; both
    ''' receive the same flags value.
    ''' </summary>
    Private Declare Function W32_PlaySound Lib "winmm.dll" Alias "PlaySoundA" (ByVal lpszName As String, ByVal hModule As IntPtr, _
    ByVal iSuspend As Integer) As Integer

    ''' <summary>
    ''' Trace levels; TC turns a member into its name text, e.g. WARNING gives "WARNING".
    ''' </summary>
    Public Enum enumTrace
        DEBUGMSG
        PROGRESS
        WARNING
        ERRORMSG
    End Enum

    Public Const RADIAN As Double = 57.2957795130823

    'quiet mode for when running unattended over RAS etc.
    Public gbQuiet As Boolean = True

    ''' <summary>
    ''' True when either screen dimension is exactly 640 or 800 pixels, so a 480x640 portrait screen
    ''' and a 640x480 landscape screen both count; any other size, e.g. 240x320, falls through to
    ''' False.
    ''' </summary>
    Public Function isVGA() As Boolean
        If System.Windows.Forms.Screen.PrimaryScreen.Bounds.Width = 640 Then
            Return True
        End If
        If System.Windows.Forms.Screen.PrimaryScreen.Bounds.Height = 640 Then
            Return True
        End If
        If System.Windows.Forms.Screen.PrimaryScreen.Bounds.Width = 800 Then
            Return True
        End If
        If System.Windows.Forms.Screen.PrimaryScreen.Bounds.Height = 800 Then
            Return True
        End If
        Return False
    End Function

    ''' <summary>
    ''' Portrait means strictly taller than wide, so a square screen reports False.
    ''' </summary>
    Public Function isPortrait() As Boolean
        Dim r As Drawing.Rectangle = System.Windows.Forms.Screen.PrimaryScreen.Bounds
        If r.Height > System.Windows.Forms.Screen.PrimaryScreen.Bounds.Width Then
            Return True
        End If
        Return (False)
    End Function

    ''' <summary>
    ''' Busy-waits while pumping the message queue so the form keeps repainting and handling input.
    ''' Any value under 1 pumps once and returns at once. Otherwise the loop runs until DateDiff,
    ''' counted in whole seconds, reaches dSecs, so the wait is measured in whole seconds rather
    ''' than fractions.
    ''' </summary>
    Public Sub PauseForSecs(ByVal dSecs As Double)
        Dim t As Date
        If dSecs < 1 Then
            Application.DoEvents()
            Exit Sub
        End If
        t = Now
        Do
            Application.DoEvents()
        Loop While (DateDiff(DateInterval.Second, t, Now) < dSecs)
    End Sub

    ''' <summary>
    ''' Copies every file from Resources\VGA or Resources\QVGA, chosen by isVGA, up into Resources
    ''' itself and overwrites what is there, so code that loads from Resources gets the set for the
    ''' current screen size. The source folder must exist, because the GetFiles call in
    ''' CopyMultipleFiles sits outside its Try.
    ''' </summary>
    Public Sub SelectResources()
        Dim s As String
        s = "QVGA"
        If isVGA() = True Then
            s = "VGA"
        End If
        CopyMultipleFiles(GetAppPath() + "\Resources\" + s, "*.*", GetAppPath() + "\Resources")
    End Sub

    Public Function jfn(ByVal strFile As String) As String
        ' Filename WITHOUT path OR extension
        Dim N As Integer
        Dim e As Integer
        Dim Returnvalue As String
        N = InStrRev(strFile, "\")
        e = InStrRev(strFile, ".")
        ' A dot that belongs to a folder name lies before the last backslash, so it is ignored.
        ' For "C:\x.d\file", N=7 and e=5, so e becomes 12 and Mid(8,4) gives "file". For
        ' "C:\a\b.txt", N=5 and e=7, so Mid(6,1) gives "b".
        If e = 0 Or e < N Then e = strFile.Length + 1
        Returnvalue = Mid(strFile, N + 1, e - N - 1)
        Return (Returnvalue)
    End Function
    ''' <summary>
    ''' LastIndexOf gives -1 when there is no backslash, so Substring(0) returns the whole input,
    ''' e.g. "b.txt" stays "b.txt".
    ''' </summary>
    Public Function jfen(ByVal sFile As String) As String
        ' Filename WITHOUT path including extension
        Dim N As Integer
        Dim S As String
        N = sFile.LastIndexOf("\")
        S = sFile.Substring(N + 1)
        Return (S)
    End Function
    ''' <summary>
    ''' The result has no trailing backslash: "C:\a\b.txt" gives "C:\a", "C:\x" gives "C:", and a
    ''' name with no backslash gives "".
    ''' </summary>
    Public Function jdn(ByVal strFile As String) As String
        ' Directory name returns "C:\something"
        Dim N As Integer
        Dim Returnvalue As String = ""
        N = InStrRev(strFile, "\")
        If N > 0 Then
            Returnvalue = Mid(strFile, 1, N - 1)
        End If
        Return (Returnvalue)
    End Function
    ''' <summary>
    ''' InStrRev is 1-based, so using it as a 0-based Substring index starts just past the dot: for
    ''' "a.txt", e=2 and Substring(2) is "txt". A name with no dot gives "".
    ''' </summary>
    Public Function jext(ByVal strFile As String) As String
        ' Extension only, without the dot
        Dim e As Integer
        Dim Returnvalue As String = ""
        e = InStrRev(strFile, ".")
        If e > 0 Then
            Returnvalue = strFile.Substring(e)
        End If
        Return (Returnvalue)
    End Function
    ''' <summary>
    ''' Mid up to N keeps the dot, so "a.txt" with "csv" gives "a.csv". An empty strNewExt takes one
    ''' character fewer and drops the dot, giving "a". With no dot at all the result is "" rather
    ''' than the input, and mkunique relies on this by falling back to the whole name.
    ''' </summary>
    Public Function extChange(ByVal strFile As String, ByVal strNewExt As String) As String
        Dim N As Integer
        Dim Returnvalue As String = ""
        N = InStrRev(strFile, ".")
        If N > 0 Then
            If strNewExt <> "" Then
                Returnvalue = Mid(strFile, 1, N) + strNewExt
            Else
                Returnvalue = Mid(strFile, 1, N - 1)
            End If
        End If
        Return (Returnvalue)
    End Function
    ''' <summary>
    ''' Case-insensitive 1-based position of strFind, or 0 when it is not found.
    ''' </summary>
    Public Function PBinstr(ByVal str1 As String, ByVal strFind As String) As Integer
        Return InStr(UCase(str1), UCase(strFind))
    End Function
    ''' <summary>
    ''' Val reads the leading numeric characters and ignores the rest, e.g. "12.5kg" gives 12.5 and
    ''' "abc" gives 0. It always treats '.' as the decimal point, whatever the culture.
    ''' </summary>
    Public Function PBdbl(ByVal s As String) As Double
        Try
            PBdbl = Val(s)
        Catch ex As Exception
            PBdbl = 0
        End Try
    End Function
    ''' <summary>
    ''' N records the last step reached, so the message shows where it stopped; 1 means File.Delete
    ''' threw. A file that is already absent counts as success. A file still present after Delete
    ''' returns False without any message.
    ''' </summary>
    Public Function pbFileKill(ByVal sFile As String, Optional ByVal bQuiet As Boolean = False) As Boolean
        Dim N As Integer = 0
        Dim msg As String
        Try
            If File.Exists(sFile) = False Then
                Return (True)
            End If

            N = 1
            File.Delete(sFile)
            N = 2
            If File.Exists(sFile) = True Then
                Return (False)
            End If
            N = 3
            Return (True)
        Catch ex As Exception
            If bQuiet = False Then
                msg = "Unable to del:" + CStr(N) + Microsoft.VisualBasic.vbCrLf + sFile

                MsgBox(msg)
            End If
            Return (False)
        End Try
    End Function
    ''' <summary>
    ''' Deletes every match of sFilter quietly and carries on past individual failures. The result
    ''' is True when the folder exists and each delete succeeded, including when nothing matched.
    ''' GetFiles is not inside a Try, so an invalid pattern or an access error propagates to the
    ''' caller.
    ''' </summary>
    Public Function PBWildFilekill(ByVal sFolder As String, ByVal sFilter As String) As Boolean
        Dim di As DirectoryInfo
        Dim aryFi As FileInfo()


        Dim fi As FileInfo
        Dim bOK As Boolean = True
        If Directory.Exists(sFolder) = False Then
            Return (False)
        End If
        di = New DirectoryInfo(sFolder)
        aryFi = di.GetFiles(sFilter)
        For Each fi In aryFi
            If pbFileKill(fi.FullName, True) = False Then
                bOK = False
            End If
        Next fi

        Return (bOK)
    End Function

    ''' <summary>
    ''' Recursive delete of the folder and everything in it; any exception, including a folder that
    ''' does not exist, gives False.
    ''' </summary>
    Public Function pbKillFolder(ByVal strFolder As String) As Boolean
        Try
            Directory.Delete(strFolder, True)
        Catch ex As Exception
            Return (False)
        End Try
        Return (True)
    End Function


    ''' <summary>
    ''' CreateDirectory also builds any missing parent folders, so one call can create a whole path.
    ''' </summary>
    Public Function pbmkDir(ByVal sFolder As String) As Boolean
        If Directory.Exists(sFolder) = True Then
            Return (True)
        End If
        Try
            Directory.CreateDirectory(sFolder)
        Catch ex As Exception
            Return (False)
        End Try
        Return (True)
    End Function

    ''' <summary>
    ''' The -1 lets callers tell a missing file apart from an empty one, which reports 0.
    ''' </summary>
    Public Function pbfilelen(ByVal sFile As String) As Long
        If Not File.Exists(sFile) Then Return (-1)
        Dim fi As New FileInfo(sFile)
        Dim l As Long = fi.Length
        Return (l)
    End Function

    ''' <summary>
    ''' Overwrites by deleting first, because File.Move refuses to replace an existing target. N
    ''' tags the step reached for the message shown when gbQuiet is False. If the move fails after
    ''' the delete, the old target is already gone.
    ''' </summary>
    Public Function pbFileMove(ByVal sSource As String, ByVal sTarget As String) As String
        Dim msg As String
        Dim N As Integer = 0
        Try
            If File.Exists(sSource) = False Then
                Return (False)
            End If

            N = 1
            If File.Exists(sTarget) Then
                File.Delete(sTarget)
            End If
            N = 2
            If File.Exists(sTarget) Then
                Return (False) 'Something ugly went wrong!
            End If
            N = 3
            File.Move(sSource, sTarget)
            N = 4
        Catch ex As Exception
            If gbQuiet = False Then
                msg = "Unable to move:" + CStr(N) + vbCrLf + sSource + vbCrLf + sTarget
                MsgBox(msg)
            End If
            Return (False)
        End Try
        Return (True)
    End Function

    ''' <summary>
    ''' Same delete-then-act pattern as pbFileMove, using File.Copy without its overwrite flag,
    ''' which is why the target has to be gone first. Unlike pbFileKill, quietness comes from the
    ''' global gbQuiet and not from a parameter.
    ''' </summary>
    Public Function pbFileCopy(ByVal sSource As String, ByVal sTarget As String) As Boolean
        Dim msg As String
        Dim N As Integer = 0
        Try
            If File.Exists(sSource) = False Then
                Return (False)
            End If

            N = 1
            If File.Exists(sTarget) Then
                File.Delete(sTarget)
            End If
            N = 2
            If File.Exists(sTarget) Then
                Return (False) 'Something ugly went wrong!
            End If
            N = 3
            File.Copy(sSource, sTarget)
            N = 4
            Return (True)
        Catch ex As Exception
            If gbQuiet = False Then
                msg = "Unable to copy:" + CStr(N) + vbCrLf + sSource + vbCrLf + sTarget

                MsgBox(msg)
            End If
            Return (False)
        End Try
    End Function
    ''' <summary>
    ''' Always adds a number, even when strFile itself is free. For "C:\d\a.txt" the base is
    ''' "C:\d\a", and it tries "C:\d\a(1).txt", then "(2)" and so on, returning the first name that
    ''' does not exist. For a name with no dot, extChange returns "", so the base is the whole name
    ''' and the suffix is empty, giving "name(1)".
    ''' </summary>
    Public Function mkunique(ByVal strFile As String) As String
        Dim N As Integer = 1
        Dim strTest As String
        Dim strBase As String
        Dim strReturn As String = ""
        strBase = extChange(strFile, "")
        If strBase = "" Then strBase = strFile
        Do While True
            strTest = strBase + "(" + CStr(N) + ")" + strFile.Substring(strBase.Length)
            N += 1
            If File.Exists(strTest) = False Then
                strReturn = strTest
                Exit Do
            End If
        Loop
        Return (strReturn)
    End Function
    ''' <summary>
    ''' Maps 1 to 12 to a three-letter upper-case month; any other value gives "".
    ''' </summary>
    Private Function MonthName(ByVal iMon As Integer) As String
        Dim s As String = ""
        Select Case iMon
            Case 1
                s = "JAN"
            Case 2
                s = "FEB"
            Case 3
                s = "MAR"
            Case 4
                s = "APR"
            Case 5
                s = "MAY"
            Case 6
                s = "JUN"
            Case 7
                s = "JUL"
            Case 8
                s = "AUG"
            Case 9
                s = "SEP"
            Case 10
                s = "OCT"
            Case 11
                s = "NOV"
            Case 12
                s = "DEC"
        End Select
        Return (s)
    End Function

    ''' <summary>
    ''' Two-digit day plus month code, e.g. day 5 of month 3 gives "05MAR".
    ''' </summary>
    Public Function ShortDate() As String
        Return (Format(Now.Day, "00") + MonthName(Now.Month))
    End Function

    ''' <summary>
    ''' 24-hour clock with zero padding, e.g. 14 hours and 7 minutes gives "14:07".
    ''' </summary>
    Public Function StandardTime() As String
        Return (Format(Now.Hour, "00") + ":" + Format(Now.Minute, "00"))
    End Function

    ''' <summary>
    ''' Same as ShortDate with the four-digit year appended directly, with no separator.
    ''' </summary>
    Public Function ShortDateYear() As String
        Return (Format(Now.Day, "00") + MonthName(Now.Month) + CStr(Now.Year))
    End Function
    ''' <summary>
    ''' The mask holds iDPs zeros after the point, e.g. 2 gives "0.00", so 3.14159 becomes "3.14".
    ''' Format writes the current culture's decimal separator, so the Replace turns a comma-decimal
    ''' result back into a dot.
    ''' </summary>
    Public Function fn(ByVal d As Double, Optional ByVal iDPs As Integer = 3) As String
        Dim strMask As String = "0.000"
        Dim strReturn As String
        If iDPs <> 3 Then
            strMask = "0." + New String("0"c, iDPs)
        End If
        strReturn = Format(d, strMask)
        strReturn = strReturn.Replace(",", ".")
        Return (strReturn)
    End Function
    ''' <summary>
    ''' Rewrites the whole file on every call, storing one KEY=VALUE line per key with CRLF line
    ''' ends. The key is upper-cased before it is stored, and GetSetting upper-cases too, so lookups
    ''' ignore case. A missing file is treated as empty text and is then created. Only the first
    ''' line that starts with the key is replaced. Errors are swallowed, with a message only when
    ''' gbQuiet is False.
    ''' </summary>
    Public Sub SetSetting(ByVal strSetting As String, ByVal strSetTo As String, ByVal strSettingFile As String)
        Dim sr As StreamReader
        Dim sw As StreamWriter
        Dim strSettingText As String = ""
        Dim N As Integer
        Dim strNewText As String

        Try
            If File.Exists(strSettingFile) Then
                sr = New StreamReader(strSettingFile)
                strSettingText = sr.ReadToEnd
                sr.Close()
            End If
            strSetting = strSetting.ToUpper
            ' CRLF+KEY= on the text prefixed with CRLF finds the key at the start of a line only,
            ' and the match's index is the key's index in the text itself.
            N = (vbCrLf + strSettingText).IndexOf(vbCrLf + strSetting + "=")
            If N <> -1 Then
                'Found So decide what to do
                Dim M As Integer
                ' M is the CRLF that ends the key's line. Skipping two characters past it avoids
                ' doubling the line break, because the new line brings its own CRLF. Example: text
                ' "A=1\r\nB=2\r\n" with B set to 3 gives N=5 and M=8, so the result is "A=1\r\n" +
                ' "B=3\r\n" + "". If the key is on a last line with no CRLF, nothing follows, and
                ' the file gains a final CRLF.
                M = strSettingText.IndexOf(vbCrLf, N + 1)
                strNewText = strSettingText.Substring(0, N)
                strNewText = strNewText + strSetting + "=" + strSetTo + vbCrLf
                If M <> -1 Then
                    strNewText = strNewText + strSettingText.Substring(M + 2)
                End If
                'added newline here vv maybe it should be stripped and
                'we should leave the file as it is
            Else
                'Need to append to end
                If strSettingText.EndsWith(vbCrLf) = False Then
                    ' Makes the new key start on a fresh line. An empty or missing file therefore
                    ' becomes CRLF, then KEY=VALUE, then CRLF, with a blank first line.
                    strSettingText = strSettingText + vbCrLf
                End If
                strNewText = strSettingText + strSetting + "=" + strSetTo + vbCrLf
            End If
            sw = New StreamWriter(strSettingFile)
            sw.Write(strNewText)
            sw.Close()

        Catch ex As Exception
            If gbQuiet = False Then
                MsgBox("Err Writing Setting:" + Err.Description)
            End If
        End Try
    End Sub

    ''' <summary>
    ''' The text is prefixed with CRLF so a key on the first line is found like any other; adding 2
    ''' to N then points at the key itself, and the value starts after "KEY=". Example: file
    ''' "A=1\r\nB=2" with key "b" gives N=5, then 7, M=-1, and the value is Substring(9), which is
    ''' "2". The value is returned exactly as stored, with no trimming. A missing file, a missing
    ''' key or a read error all give "".
    ''' </summary>
    Public Function GetSetting(ByVal strSetting As String, ByVal strSettingFile As String, Optional ByRef ln As Integer = -1) As String
        Dim sr As StreamReader
        Dim strSettingText As String = ""
        Dim N As Integer

        Try
            If File.Exists(strSettingFile) = False Then
                Return ("")
            End If
            sr = New StreamReader(strSettingFile)
            strSettingText = vbCrLf + sr.ReadToEnd
            sr.Close()
            strSetting = strSetting.ToUpper
            N = strSettingText.IndexOf(vbCrLf + strSetting + "=")
            If N <> -1 Then
                'Found
                N = N + 2
                ' The search for the line end starts after the key, so the value runs up to the
                ' next CRLF, or to the end of the text on the last line.
                Dim M As Integer = strSettingText.IndexOf(vbCrLf, N + 1)
                If M > -1 Then
                    GetSetting = strSettingText.Substring(N + strSetting.Length + 1, M - N - (strSetting.Length + 1))
                Else
                    GetSetting = strSettingText.Substring(N + strSetting.Length + 1)
                End If
                If ln > -1 Then
                    ' It may trip you up, but it's one based, not zero based.
                    ln = GetCharCount(strSettingText.Substring(0, N), vbLf)
                End If

                Return (GetSetting)
            End If
        Catch ex As Exception
            If gbQuiet = False Then
                MsgBox("Err reading Setting:" + Err.Description)
            End If
        End Try
        Return ("")
    End Function
    ''' <summary>
    ''' Reads from a fixed file name in the user's Personal folder. If that folder cannot be
    ''' resolved, it returns "" without touching any file.
    ''' </summary>
    Public Function GetConfigSetting(ByVal sSetting As String) As String
        Dim strFile As String
        Dim strFolder As String
        strFolder = GetMyDocsFolder()
        If strFolder = "" Then Return ("")
        strFile = strFolder + "\iCaptureConfig.txt"
        Return (GetSetting(sSetting, strFile))

    End Function

    ''' <summary>
    ''' Writing counterpart of GetConfigSetting using the same file. It silently does nothing when
    ''' the Personal folder cannot be resolved.
    ''' </summary>
    Public Sub SetConfigSetting(ByVal sSetting As String, ByVal sValue As String)
        Dim strFile As String
        Dim strFolder As String

        strFolder = GetMyDocsFolder()
        If strFolder = "" Then Exit Sub
        strFile = strFolder + "\iCaptureConfig.txt"
        Call SetSetting(sSetting, sValue, strFile)
    End Sub

    ''' <summary>
    ''' Keeps every character outside ASCII '0' to '9', e.g. "a1b2" gives "ab"; other numeric
    ''' characters are kept.
    ''' </summary>
    Public Function RemoveDigits(ByVal str As String) As String
        Dim sDum As String
        Dim N, I As Integer
        N = Len(str)
        RemoveDigits = ""
        For I = 1 To N
            sDum = Mid(str, I, 1)
            If Asc(sDum) < 48 Or Asc(sDum) > 57 Then
                RemoveDigits = RemoveDigits + sDum
            End If
        Next

    End Function
    ''' <summary>
    ''' Fields are counted from 0, and iField is the number of delimiters to skip. For "a,b,c":
    ''' field 0 gives "a", field 1 finds commas at 2 and 4 and returns Mid(3,1) = "b", field 2 runs
    ''' to the end and gives "c", and field 3 gives "". The start offset ns+1 treats delim as one
    ''' character wide.
    ''' </summary>
    Public Function ef(ByVal iField As Integer, ByVal strline As String, Optional ByVal delim As String = ",") As String
        Dim fp As Long
        Dim ns, I As Integer
        ns = 0
        For I = 1 To iField
            ns = InStr(ns + 1, strline, delim)
            If ns = 0 Then
                Return ("")
            End If
        Next
        fp = InStr(ns + 1, strline, delim) ' find next delimiter
        If fp = 0 Then fp = Len(strline) + 1
        ef = Mid(strline, ns + 1, fp - ns - 1)
    End Function

    ''' <summary>
    ''' Numeric value of a comma field through Val, so a missing or non-numeric field gives 0.
    ''' </summary>
    Public Function nef(ByVal iField As Integer, ByVal strline As String) As Double
        Dim s As String
        Dim d As Double
        s = ef(iField, strline, ",")
        d = Val(s)
        Return (d)
    End Function

    ''' <summary>
    ''' Uses the same 0-based field numbering as ef. For "a,b,c", field 1 with "X" gives "a," + "X"
    ''' + ",c"; field 0 gives an empty prefix, so the first field is replaced. The last field has no
    ''' following delimiter, so nothing is appended. A field number past the end returns the input
    ''' unchanged.
    ''' </summary>
    Public Function ReplaceField(ByVal fieldnum As Integer, ByVal strWhole As String, ByVal strNew As String, Optional ByVal delim As String = ",") As String
        Dim wholestr As String
        Dim S As Integer
        Dim E As Integer
        Dim I As Integer
        Dim strret As String
        strret = strWhole
        wholestr = strWhole
        S = 0
        For I = 1 To fieldnum
            S = InStr(S + 1, wholestr, delim)
            If S = 0 Then Return (strret)
        Next
        E = InStr(S + 1, wholestr, delim)
        strret = Mid(wholestr, 1, S) + strNew
        If E <> 0 Then strret = strret + Mid(wholestr, E)
        ReplaceField = strret
        Exit Function
    End Function

    ''' <summary>
    ''' Works on commas only. Unlike ReplaceField, a field number past the end returns "" rather
    ''' than the input. With bAllowFieldLenChange False, the replacement is cut or space-padded to
    ''' the old field's length, so the line keeps its layout: old "abc" with "x" gives "x  ", and
    ''' with "wxyz" it gives "wxy".
    ''' </summary>
    Public Function ReplaceFieldex(ByVal fieldnum As Integer, ByVal wholestr As String, ByVal strReplacement As String, ByVal bAllowFieldLenChange As Boolean) As Object
        Dim S As Integer
        Dim E As Integer
        Dim I As Integer
        Dim m As String
        Dim ov As String
        ReplaceFieldex = ""

        m = strReplacement
        S = 0
        For I = 1 To fieldnum
            S = InStr(S + 1, wholestr, ",")
            If S = 0 Then
                Return (ReplaceFieldex)
            End If
        Next
        E = InStr(S + 1, wholestr, ",")
        If E = 0 Then
            E = Len(wholestr) + 1
        End If
        ov = Mid(wholestr, S + 1, (E - S - 1))

        If bAllowFieldLenChange = False Then
            If Len(ov) < Len(m) Then
                m = Mid(m, 1, Len(ov))
            End If
            If Len(ov) > Len(m) Then
                m = m + Space(Len(ov) - Len(m))
            End If
        End If
        ReplaceFieldex = Mid(wholestr, 1, S) + m + Mid(wholestr, E)
    End Function

    ''' <summary>
    ''' The name must come right after an '&amp;', so a parameter that directly follows '?' is not
    ''' matched. The name match ignores case, but the value keeps its original case and is not
    ''' URL-decoded. Example: "x?a=1&amp;B=2" with "b" finds "&amp;B=" at 5, starts at 8, finds no
    ''' further '&amp;', and returns "2".
    ''' </summary>
    Public Function GetURLparam(ByVal sURL As String, ByVal sParam As String) As String
        Dim x As Integer
        Dim e As Integer
        Dim s As String = ""
        sParam = "&" + sParam.ToUpper + "="
        x = sURL.ToUpper.IndexOf(sParam)
        If x <> -1 Then
            x += sParam.Length
            e = sURL.IndexOf("&", x)
            If e = -1 Then e = sURL.Length
            s = sURL.Substring(x, e - x)
        End If
        Return (s)
    End Function

    ''' <summary>
    ''' With a tag, returns the text between "{TAG:" and the next "}", matching the tag in any case,
    ''' e.g. "x{ID:42}y" with "id" gives "42". With an empty tag, it returns the text between the
    ''' last "}" before the last "{" and that "{", e.g. "{A:1}hello{B:2}" gives "hello". Any missing
    ''' brace gives "".
    ''' </summary>
    Public Function GetMessageTag(ByVal sLine As String, ByVal sTag As String) As String
        Dim N As Integer
        Dim M As Integer
        If sTag = "" Then
            M = sLine.LastIndexOf("{")
            If M = -1 Then Return ("")
            N = sLine.Substring(0, M).LastIndexOf("}")
            If N = -1 Then Return ("")
            N += 1
            Return (sLine.Substring(N, M - N))
        End If
        N = sLine.ToUpper.IndexOf("{" + sTag.ToUpper + ":")
        If N = -1 Then Return ("")
        N += sTag.Length + 2

        M = sLine.IndexOf("}", N)
        If M = -1 Then Return ("")
        Return (sLine.Substring(N, M - N))
    End Function

    ''' <summary>
    ''' Folder of the executing assembly's first module. Callers append "\Resources\..." to it, and
    ''' Path.GetDirectoryName returns a non-root folder without a trailing backslash.
    ''' </summary>
    Public Function GetAppPath() As String
        Dim s As String
        s = Path.GetDirectoryName(System.Reflection.Assembly.GetExecutingAssembly.GetModules()(0).FullyQualifiedName)
        s.Trim("\"c)
        Return (s)
    End Function

    ''' <summary>
    ''' Every platform other than Windows CE counts as a PC.
    ''' </summary>
    Public Function isPC() As Boolean
        Dim OS As System.OperatingSystem
        OS = System.Environment.OSVersion
        If OS.Platform = PlatformID.WinCE Then
            Return (False)
        End If
        Return (True)
    End Function

    ''' <summary>
    ''' Full path of the user's Personal folder. Any exception gives "", and the config wrappers
    ''' treat that as having no config file.
    ''' </summary>
    Public Function GetMyDocsFolder() As String
        Dim I As DirectoryInfo

        Try
            I = New DirectoryInfo(Environment.GetFolderPath(Environment.SpecialFolder.Personal))
            Return (I.FullName)
        Catch
            Return ("")
        End Try
    End Function

    ''' <summary>
    ''' Writes under a fixed subkey of HKEY_CURRENT_USER and creates the subkey when it is missing.
    ''' With bAllowOverwrite False, an existing value longer than two characters blocks the write
    ''' and returns False; a missing value has length 0 and is written. Every error path returns
    ''' False.
    ''' </summary>
    Public Function SetBELLENORegistry(ByVal sItem As String, ByVal sVal As String, _
    Optional ByVal bAllowOverwrite As Boolean = True) As Boolean
        Dim sDum As String
        Dim key As Microsoft.Win32.RegistryKey
        Try
            key = Microsoft.Win32.Registry.CurrentUser.OpenSubKey("Software\Brimeto\BELLENO", True)
            If key Is Nothing Then
                key = Microsoft.Win32.Registry.CurrentUser.CreateSubKey("Software\Brimeto\BELLENO")
            End If
            If bAllowOverwrite = False Then
                sDum = CStr(key.GetValue(sItem))
                If Len(sDum) > 2 Then
                    key.Close()
                    key = Nothing
                    Return (False)
                End If
            End If
            key.SetValue(sItem, sVal)
            key.Close()
            key = Nothing
            Return (True)
        Catch
            Return (False)
        End Try
    End Function

    ''' <summary>
    ''' A missing subkey, a missing value or any exception all give "".
    ''' </summary>
    Public Function GetBELLENORegistry(ByVal sItem As String) As String
        Dim key As Microsoft.Win32.RegistryKey
        Dim sDum As String
        Try
            key = Microsoft.Win32.Registry.CurrentUser.OpenSubKey("Software\Brimeto\BELLENO", True)
            If key Is Nothing Then
                Return ("")
            End If
            sDum = CStr(key.GetValue(sItem))
            key.Close()
            key = Nothing
            ' CStr of a missing value yields Nothing, so this turns it into "" for callers that
            ' compare against "".
            If sDum Is Nothing Then Return ("")
            Return (sDum)
        Catch
            Return ("")
        End Try
    End Function

    ''' <summary>
    ''' The default bCheckexists requires strEXE to be an existing file path; pass False to launch
    ''' something the system resolves by name. With bWait the call blocks until the process ends.
    ''' True only means the start, and any wait, raised no exception; the exit code is not read.
    ''' </summary>
    Public Function StartNewApp(ByVal strEXE As String, ByVal strArg As String, _
        Optional ByVal bCheckexists As Boolean = True, Optional ByVal bWait As Boolean = False) As Boolean
        Dim prs As System.Diagnostics.ProcessStartInfo
        Dim prss As System.Diagnostics.Process
        If (bCheckexists = True) Then
            If (System.IO.File.Exists(strEXE) = False) Then
                Return (False)
            End If
        End If

        prs = New System.Diagnostics.ProcessStartInfo
        prs.FileName = strEXE
        prs.Arguments = strArg
        Try

            prss = System.Diagnostics.Process.Start(prs)
            If (bWait) Then
                prss.WaitForExit()
            End If
        Catch
            If (Not gbQuiet) Then MsgBox("Error Starting App")
            Return (False)
        End Try

        'True = normal exit. USed to monitor if external app ran okay.
        Return (True)
    End Function


    ''' <summary>
    ''' Writes sLine followed by a newline. bAppend is forced off for a missing file, so the file is
    ''' created. A failure to open shows a message only when gbQuiet is False and then returns; a
    ''' failed write closes the writer silently.
    ''' </summary>
    Public Sub WriteSingleLineFile(ByVal sFile As String, ByVal sLine As String, Optional ByVal bAppend As Boolean = False)
        Dim sw As StreamWriter
        If (System.IO.File.Exists(sFile) = False) Then bAppend = False
        Try

            sw = New StreamWriter(sFile, bAppend)

        Catch
            If (Not gbQuiet) Then MsgBox("SingleLineWriteFileErr:" + sFile)
            Exit Sub
        End Try

        Try
            sw.WriteLine(sLine)
            sw.Close()
        Catch
            sw.Close()
        End Try

        sw = Nothing
    End Sub


    ''' <summary>
    ''' Returns the whole file as text decoded by StreamReader's default encoding detection. A
    ''' missing file, or an open failure, gives "". Errors while reading are not caught here.
    ''' </summary>
    Public Function ReadCompleteFile(ByVal sFile As String) As String

        Dim sText As String
        Dim sr As StreamReader

        If (System.IO.File.Exists(sFile) = False) Then Return ("")
        Try
            sr = New StreamReader(sFile)

        Catch
            If (Not gbQuiet) Then MsgBox("ReadCompleteFile:" + sFile)

            Return ("")
        End Try
        sText = sr.ReadToEnd

        sr.Close()


        sr = Nothing

        Return (sText)

    End Function

    ''' <summary>
    ''' Reads the reader's underlying stream directly, bypassing its text decoding, and builds a
    ''' string with one character per byte. Chr maps byte values above 127 through the system ANSI
    ''' code page. A missing or empty file gives "".
    ''' </summary>
    Public Function ReadCompleteBinaryFile(ByVal sFile As String) As String

        Dim sText As String = ""
        Dim I As Int32
        Dim Array() As Byte
        Dim sr As StreamReader
        If (System.IO.File.Exists(sFile) = False) Then Return ("")
        Try
            sr = New StreamReader(sFile)

        Catch
            If (Not gbQuiet) Then MsgBox("ReadCompleteFile:" + sFile)
            sText = ""
            Return (sText)
        End Try
        I = CInt(sr.BaseStream.Length)
        If I > 0 Then
            ReDim Array(I)
            sr.BaseStream.Read(Array, 0, I)
            For x As Int32 = 0 To I - 1
                sText &= Chr(Array(x))
            Next
        End If

        sr.Close()

        sr = Nothing

        Return (sText)

    End Function

    ''' <summary>
    ''' A name with no backslash is looked for in the app's Resources folder, e.g. "beep" becomes
    ''' the app folder plus "\Resources\beep.WAV". Exceptions from the native call are swallowed,
    ''' and its return value is ignored.
    ''' </summary>
    Public Sub PlaySoundFile(ByVal soundFile As String)
        If soundFile.IndexOf("\") < 0 Then
            soundFile = GetAppPath() + "\Resources\" + soundFile
        End If
        ' The dot test covers the whole path, so a dot anywhere in a folder name also stops .WAV
        ' from being added.
        If soundFile.IndexOf(".") < 0 Then
            soundFile = soundFile + ".WAV"
        End If
        Try
            If (isPC()) Then
                'SND_FILENAME
                Call W32_PlaySound(soundFile, IntPtr.Zero, &H20000)
            Else
                Call WCE_PlaySound(soundFile, IntPtr.Zero, &H20000)
            End If
        Catch

        End Try
    End Sub

    ''' <summary>
    ''' The slashes are joined as literals; inside a format string, "/" would become the culture's
    ''' date separator. This keeps the day/month/year form the same on every locale.
    ''' </summary>
    Public Function myEnglishDate(ByVal d As Date) As String
        Dim s As String
        s = d.ToString("dd") + "/" + d.ToString("MM") + "/" + d.ToString("yyyy")
        Return (s)
    End Function

    ''' <summary>
    ''' Same fixed day/month/year form followed by 24-hour HH:mm:ss, joined with literal separators
    ''' for the same reason.
    ''' </summary>
    Public Function myEnglishDateTime(ByVal d As Date) As String
        Dim s As String
        s = d.ToString("dd") + "/" + d.ToString("MM") + "/" + d.ToString("yyyy") + " " _
            + d.ToString("HH") + ":" + d.ToString("mm") + ":" + d.ToString("ss")
        Return (s)
    End Function

    ''' <summary>
    ''' Fourteen digits in year-to-second order, so the IDs sort by time as plain text.
    ''' </summary>
    Public Function myDateTimeID(ByVal d As Date) As String
        Dim s As String
        s = d.ToString("yyyy") + d.ToString("MM") + d.ToString("dd") _
            + d.ToString("HH") + d.ToString("mm") + d.ToString("ss")
        Return (s)
    End Function

    ''' <summary>
    ''' Ten digits with a two-digit year and minute resolution, so two calls in the same minute give
    ''' the same ID.
    ''' </summary>
    Public Function myShortDateTimeID(ByVal d As Date) As String
        Dim s As String
        s = d.ToString("yy") + d.ToString("MM") + d.ToString("dd") _
            + d.ToString("HH") + d.ToString("mm")
        Return (s)
    End Function

    ''' <summary>
    ''' Whole seconds since the Unix epoch as text, e.g. one day after it gives "86400". The
    ''' subtraction ignores DateTimeKind, so a local time gives seconds counted from the epoch in
    ''' local time.
    ''' </summary>
    Public Function mySecsSince1970(ByVal d As Date) As String
        Dim e As Date
        Dim s As String
        e = New Date(1970, 1, 1, 0, 0, 0, 0)
        s = (d - e).TotalSeconds.ToString("0")
        Return (s)
    End Function

    ''' <summary>
    ''' Errors also return 0, so a missing folder looks the same as a folder with no matches.
    ''' </summary>
    Public Function GetFileCount(ByVal strPath As String, ByVal sPattern As String) As Int32
        Try
            Return (Directory.GetFiles(strPath, sPattern).Length)
        Catch ex As Exception
            Return (0)
        End Try
    End Function
    ''' <summary>
    ''' Returns the full path of whatever GetFiles lists first, and that order is not guaranteed. No
    ''' match or any error gives "".
    ''' </summary>
    Public Function GetFirstMatchingFile(ByVal strPath As String, ByVal sPattern As String) As String
        Dim sreturn As String = ""
        Try
            Dim sary() As String
            sary = (Directory.GetFiles(strPath, sPattern))
            If (sary.Length > 0) Then sreturn = sary(0)
        Catch

        End Try

        Return (sreturn)
    End Function
    ''' <summary>
    ''' The search restarts one character after each hit, so matches can overlap, e.g. "aaa" with
    ''' "aa" counts 2. GetSetting uses this with vbLf to number lines.
    ''' </summary>
    Public Function GetCharCount(ByVal sStr As String, ByVal sChar As String) As Int32
        'Given the passed string, return the count of passed sChar occurences in the processed string
        Dim i As Int32 = sStr.IndexOf(sChar, 0)
        Dim x As Int32 = 0
        While (i > -1)
            x += 1
            i = sStr.IndexOf(sChar, i + 1)
        End While
        Return (x)
    End Function

    ''' <summary>
    ''' Straight-line distance between two points, e.g. (0,0) to (3,4) gives 5.
    ''' </summary>
    Public Function dist(ByVal x1 As Double, ByVal y1 As Double, ByVal x2 As Double, ByVal y2 As Double) As Double
        Dim dx As Double
        Dim dy As Double
        Dim d As Double
        dx = x1 - x2
        dy = y1 - y2
        d = Math.Sqrt(dx * dx + dy * dy)
        Return (d)
    End Function

    ''' <summary>
    ''' Opens the key read-only under HKEY_LOCAL_MACHINE or HKEY_CURRENT_USER. A missing key, a
    ''' missing value or any exception gives "". Non-string values come back through CStr, e.g. a
    ''' DWORD of 5 gives "5".
    ''' </summary>
    Public Function GetRegistry(ByVal bMachine As Boolean, ByVal sKey As String, ByVal sValue As String) As String
        Dim key As Microsoft.Win32.RegistryKey = Nothing
        Dim sDum As String = ""
        Try
            If (bMachine = True) Then
                key = Microsoft.Win32.Registry.LocalMachine.OpenSubKey(sKey, False)
            End If
            If (bMachine = False) Then
                key = Microsoft.Win32.Registry.CurrentUser.OpenSubKey(sKey, False)
            End If
            If (Not key Is Nothing) Then
                sDum = CStr(key.GetValue(sValue))
                If (sDum Is Nothing) Then sDum = ""
                key.Close()
                key = Nothing
            End If

        Catch
        End Try
        Return (sDum)
    End Function

    ''' <summary>
    ''' Tries four registry locations in order and keeps the first non-empty result. In the last
    ''' fallback, a description beginning with a particular prefix is replaced by the fixed model
    ''' string that GetDeviceID compares against.
    ''' </summary>
    Public Function GetDeviceName() As String
        Dim sName As String

        sName = GetRegistry(True, "Software\Microsoft\ActiveSync", "DeviceModel")
        If (sName = "") Then sName = GetRegistry(True, "Platform", "Model")
        If (sName = "") Then sName = GetRegistry(True, "Software\Microsoft\CHome\GeoExplorer6000", "Layout")
        If (sName = "") Then
            sName = GetRegistry(True, "Software\Microsoft\ActiveSync\OEM Links\geo-5t\", "description")
            If (sName.StartsWith("Geo 5T")) Then sName = "GeoExplorer5T"
        End If
        Return (sName)
    End Function

    ''' <summary>
    ''' Reads a file at the file-system root and keeps only its last iLen characters. iLen is 12 by
    ''' default and larger for particular model strings from GetDeviceName, matched either exactly
    ''' or by their leading text. Example: 40 characters of content with the default length keeps
    ''' the final 12. Shorter content is returned whole, and a missing file gives "".
    ''' </summary>
    Public Function GetDeviceID() As String
        Dim sDum As String
        Dim iLen As Int32
        Dim sModel As String
        sDum = ReadCompleteFile("\device.id")
        sModel = GetDeviceName()
        iLen = 12
        If (sModel = "CN3") Then iLen = 32
        If (sModel = "GeoExplorer6000") Then iLen = 28
        If (sModel.IndexOf("Juno 3") = 0) Then iLen = 32
        If (sModel.IndexOf("Juno 5") = 0) Then iLen = 54
        If (sModel = "GeoExplorer5T") Then iLen = 54
        If (sDum.Length > iLen) Then
            sDum = sDum.Substring(sDum.Length - iLen, iLen)
        End If
        Return (sDum)
    End Function

    ''' <summary>
    ''' Copies with overwrite on, naming each target with jfen. The Try wraps the whole loop, so the
    ''' first failure skips every remaining file.
    ''' </summary>
    Private Sub CopyMultipleFiles(ByVal sSource As String, ByVal sPattern As String, ByVal sTarget As String)
        Dim sAryFiles() As String
        Dim sFile As String
        sAryFiles = Directory.GetFiles(sSource, sPattern)
        Try

            For Each sFile In sAryFiles
                File.Copy(sFile, sTarget + "\" + jfen(sFile), True)
            Next
        Catch
            'this often fails with debugger attatched,but works otherwise
        End Try
    End Sub
    ''' <summary>
    ''' Replaces each listed character with "_", including the dot and the space, so "a b.txt"
    ''' becomes "a_b_txt". bChanged is True only when the result differs from the input.
    ''' </summary>
    Public Function ValidateFileNameChars(ByVal strFile As String, ByRef bChanged As Boolean) As String
        ' provided with a string, sanitise it so it can be used as a file name on as many file systems as possible
        Dim strNew As String = strFile
        bChanged = False
        strNew = strNew.Replace("\", "_")
        strNew = strNew.Replace("*", "_")
        strNew = strNew.Replace("?", "_")
        strNew = strNew.Replace(":", "_")
        strNew = strNew.Replace("/", "_")
        strNew = strNew.Replace(".", "_")
        strNew = strNew.Replace(" ", "_")
        If strNew <> strFile Then bChanged = True
        Return (strNew)
    End Function
    ''' <summary>
    ''' Looks at the start of the long date text. If the text has a comma and the part before it has
    ''' no space, such as a bare weekday, the part after the comma is used instead. The result is
    ''' False when the chosen part starts with a digit (day first) and True when it starts with
    ''' anything else, such as a month name.
    ''' </summary>
    Private Function isUSStyleDate() As Boolean
        Dim sDate As String
        Dim sPart As String
        sDate = Now.ToLongDateString
        sDate = sDate.Trim
        sPart = sDate
        If Not sDate.IndexOf(",") = -1 Then
            'Dealing with Sept 2007 "Monday, 5 November 2007"
            sPart = ef(0, sDate, ",")
            sPart = sPart.Trim
            'check for not numeric ie Monday, not 1
            If sPart.IndexOf(" ") = -1 Then
                'This is UK style so we really want part after the comma
                sPart = ef(1, sDate, ",")
                sPart = sPart.Trim
            End If
        End If
        If IsNumeric(sPart.Substring(0, 1)) Then
            Return (False)
        Else
            Return (True)
        End If

    End Function

    ''' <summary>
    ''' Convert.ToInt16 accepts only -32768 to 32767, so larger values, like non-numeric text, fall
    ''' into the Catch and give 0. The result is then widened to Integer.
    ''' </summary>
    Public Function PBint(ByVal sNum As String) As Integer
        Dim x As Integer
        Try
            x = Convert.ToInt16(sNum)
        Catch
            x = 0
        End Try
        Return (x)
    End Function
    ''' <summary>
    ''' Same pattern with the Int32 range, returned as Long.
    ''' </summary>
    Public Function PBlong(ByVal sNum As String) As Long
        Dim x As Long
        Try
            x = Convert.ToInt32(sNum)
        Catch
            x = 0
        End Try
        Return (x)
    End Function

    ''' <summary>
    ''' ReadLine returns Nothing at the end of the stream, which is the only way out of the loop;
    ''' each line read is discarded.
    ''' </summary>
    Private Sub FileReadEg(ByVal sFile As String)
        ' example of how to read a file
        Dim sr As StreamReader
        Dim sText As String
        sr = New StreamReader(sFile)
        Do
            sText = sr.ReadLine
            If (sText Is Nothing) Then
                Exit Do
            End If
        Loop
        sr.Close()
    End Sub

    ''' <summary>
    ''' The "g" format gives the member name, or the plain number for a value that is not a defined
    ''' member, e.g. a value of 9 gives "9".
    ''' </summary>
    Public Function TC(ByVal e As enumTrace) As String

        TC = System.Enum.Format(GetType(enumTrace), e, "g")

    End Function
    ''' <summary>
    ''' Passes strArg to the shell, so a document path opens in its associated program. No separate
    ''' arguments can be given. With the default existence check, only an existing file can be
    ''' launched.
    ''' </summary>
    Public Function StartNewAppByArgument(ByVal strArg As String, Optional ByVal bCheckexists As Boolean = True, Optional ByVal bWait As Boolean = False) As Boolean
        Dim prs As System.Diagnostics.ProcessStartInfo
        Dim prss As System.Diagnostics.Process

        If (bCheckexists = True) Then
            If (System.IO.File.Exists(strArg) = False) Then
                Return (False)
            End If
        End If


        prs = New System.Diagnostics.ProcessStartInfo(strArg)
        prs.UseShellExecute = True
        Try

            prss = System.Diagnostics.Process.Start(prs)
            If (bWait) Then
                prss.WaitForExit()
            End If
        Catch
            If (Not gbQuiet) Then MsgBox("Error Starting App")
            Return (False)
        End Try

        'True = normal exit. USed to monitor if external app ran okay.
        Return (True)
    End Function


End Module
