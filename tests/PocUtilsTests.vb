Imports Brimeto.BELLENO.Windows

Public Class PocUtilsTests
    <Fact>
    Public Sub Ef_and_nef_number_fields_from_zero()
        ' ef takes a zero-based field index, so 0 gives "a" and 2 gives "c". An index past the
        ' last field, such as 3 of three, yields an empty string rather than an error. An optional
        ' last argument replaces the comma as separator.
        Assert.Equal("a", pocUtils.ef(0, "a,b,c"))
        Assert.Equal("c", pocUtils.ef(2, "a,b,c"))
        Assert.Equal("", pocUtils.ef(3, "a,b,c"))
        Assert.Equal("y", pocUtils.ef(1, "x]y]z", "]"))
        ' nef is expected to read 12.5 from "12.5m", ignoring the trailing letter. A field with no
        ' number ("abc") and a missing field (index 4 of two) both give 0.
        Assert.Equal(12.5, pocUtils.nef(1, "a,12.5m"))
        Assert.Equal(0.0, pocUtils.nef(1, "a,abc"))
        Assert.Equal(0.0, pocUtils.nef(4, "1,2"))
    End Sub

    <Fact>
    Public Sub ExtChange_replaces_or_drops_the_extension()
        ' extChange swaps the text after the dot, and an empty extension drops the dot as well. A
        ' path with no extension at all comes back as an empty string, not unchanged.
        Assert.Equal("C:\maps\x.shp", pocUtils.extChange("C:\maps\x.txt", "shp"))
        Assert.Equal("C:\maps\x", pocUtils.extChange("C:\maps\x.txt", ""))
        Assert.Equal("", pocUtils.extChange("C:\maps\x", "shp"))
    End Sub

    <Fact>
    Public Sub Jdn_and_jfn_split_at_the_last_backslash()
        ' jdn returns the folder without its trailing backslash, or an empty string when there is
        ' no backslash.
        Assert.Equal("C:\maps", pocUtils.jdn("C:\maps\site.txt"))
        Assert.Equal("", pocUtils.jdn("site.txt"))
        Assert.Equal("site", pocUtils.jfn("C:\maps\site.txt"))
        ' The dot in the folder "v1.2" is not taken as an extension, because the name is cut at
        ' the last backslash before any extension is dropped.
        Assert.Equal("site", pocUtils.jfn("C:\v1.2\site"))
    End Sub

    <Fact>
    Public Sub Settings_file_keys_are_upper_case_lines_replaced_in_place()
        ' GetTempFileName creates the file, so it is deleted to start from a missing settings
        ' file. GetSetting on a missing file returns an empty string.
        Dim sFile As String = Path.GetTempFileName()
        File.Delete(sFile)
        Assert.Equal("", pocUtils.GetSetting("A", sFile))
        pocUtils.SetSetting("a", "1", sFile)
        pocUtils.SetSetting("b", "22", sFile)
        pocUtils.SetSetting("c", "3", sFile)
        pocUtils.SetSetting("B", "4,5", sFile)
        ' Keys are stored upper-cased, and each new key is appended after a leading empty line.
        ' Writing "B" again replaces its line in place, keeping the order A, B, C.
        Assert.Equal(vbCrLf & "A=1" & vbCrLf & "B=4,5" & vbCrLf & "C=3" & vbCrLf, File.ReadAllText(sFile))
        Dim ln As Integer = 0
        Assert.Equal("4,5", pocUtils.GetSetting("b", sFile, ln))
        Assert.Equal(3, ln)
        Assert.Equal("", pocUtils.GetSetting("D", sFile))
        ' Writing XD before D checks that a lookup for D does not land on the XD line; each key
        ' keeps its own value.
        pocUtils.SetSetting("XD", "9", sFile)
        pocUtils.SetSetting("D", "6", sFile)
        Assert.Equal({"9", "6"}, {pocUtils.GetSetting("XD", sFile), pocUtils.GetSetting("D", sFile)})
        File.Delete(sFile)
    End Sub

    <Fact>
    Public Sub ReplaceFieldex_keeps_or_frees_the_field_width()
        ' With False the value is fitted to the old field's three characters: "X" is padded to "X
        ' " and "WXYZ" is cut to "WXY". True lets the field take the value's own length. A field
        ' index past the end gives an empty string.
        Assert.Equal("a,X  ,c", pocUtils.ReplaceFieldex(1, "a,abc,c", "X", False))
        Assert.Equal("a,WXY,c", pocUtils.ReplaceFieldex(1, "a,abc,c", "WXYZ", False))
        Assert.Equal("a,WXYZ,c", pocUtils.ReplaceFieldex(1, "a,abc,c", "WXYZ", True))
        Assert.Equal("", pocUtils.ReplaceFieldex(5, "a,abc,c", "X", True))
    End Sub

    <Fact>
    Public Sub PbFileMove_reports_a_move_that_throws()
        Dim sFile As String = Path.GetTempFileName()
        ' Moving into a folder that does not exist throws. pbFileMove is expected to return the
        ' text "False" instead, and the source file stays where it was.
        Assert.Equal("False", pocUtils.pbFileMove(sFile, sFile & "-missing/x.txt"))
        Assert.True(File.Exists(sFile))
        File.Delete(sFile)
    End Sub

    <Fact>
    Public Sub Mkunique_numbers_a_name_without_extension_in_its_folder()
        Dim sFile As String = Path.GetTempPath() & "map" & Guid.NewGuid.ToString("N")
        ' Numbering starts at "(1)" even when the plain name does not exist. For a name with an
        ' extension, the number goes before the extension.
        Assert.Equal(sFile & "(1)", pocUtils.mkunique(sFile))
        Assert.Equal("C:\maps\map(1).txt", pocUtils.mkunique("C:\maps\map.txt"))
    End Sub

    <Fact>
    Public Sub BELLENO_registry_value_is_written_once_when_overwrite_is_barred()
        ' Passing False lets the delete pass quietly when the key is absent, so the first write
        ' always creates the value.
        Microsoft.Win32.Registry.CurrentUser.DeleteSubKeyTree("Software\Brimeto\BELLENO", False)
        Assert.True(pocUtils.SetBELLENORegistry("TestItem", "abc", False))
        ' With overwrite barred, the second write returns False and the first value stays.
        Assert.False(pocUtils.SetBELLENORegistry("TestItem", "xyz", False))
        Assert.Equal("abc", pocUtils.GetBELLENORegistry("TestItem"))
        Microsoft.Win32.Registry.CurrentUser.DeleteSubKeyTree("Software\Brimeto\BELLENO", False)
    End Sub
End Class
