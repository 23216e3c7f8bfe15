''' <summary>The helpers the jobs rest on, through ModuB's own code.</summary>
Public Class HelperTests

    <Fact>
    Sub FileSystemObject_Path_splits_folder_and_name_and_FolderExists_gives_minus_one_or_zero()
        Dim dir As String = NewFolder()
        File.WriteAllText(dir & "a.mdb", "x")
        Dim file1 As String = dir & "a.mdb", name As String = ""
        ' The "Path" call returns 0 and, through its ByRef arguments, leaves the folder without
        ' its trailing separator in file1 and the bare name in name.
        Assert.Equal(0, FileSystemObject("Path", file1, name))
        Assert.Equal(dir.TrimEnd(Path.DirectorySeparatorChar), file1)
        Assert.Equal("a.mdb", name)
        ' The existence checks answer as VB booleans: -1 when the folder or file is present, 0
        ' when it is absent.
        Assert.Equal(-1, FileSystemObject("FolderExists", dir, ""))
        Assert.Equal(0, FileSystemObject("FolderExists", dir & "none", ""))
        Assert.Equal(-1, FileSystemObject("FileExists", dir & "a.mdb", ""))
    End Sub

    <Fact>
    Sub Make_Directory_creates_every_level_of_a_nested_path()
        Dim dir As String = NewFolder()
        Dim nested As String = dir & "b\c\d"
        ' The path is written with backslashes but checked with the platform separator, so
        ' Make_Directory must split on the backslash and create all three levels.
        Assert.Equal(0, Make_Directory(nested))
        Assert.True(Directory.Exists(Path.Combine(dir, "b", "c", "d")))
    End Sub

    <Fact>
    Sub Code_Key_names_the_kind_with_its_prefix_and_suffix()
        Assert.Equal("設計書", Code_Key("30"))
        Assert.Equal("書出_基礎単価_ﾕｰｻﾞｰ", Code_Key("0102"))
        Assert.Equal("書出_学習情報_標準", Code_Key("3301"))
        ' A kind with no name still gets its prefix and suffix, which leaves the doubled
        ' underscore.
        Assert.Equal("書出__標準", Code_Key("0501"))
    End Sub

    <Fact>
    Sub Lenstr_cuts_to_the_length_and_flags_the_cut()
        Dim erc As Integer = 0
        Assert.Equal("ABC", Lenstr("ABCDE", 3, erc, 0, ""))
        ' erc turns -1 only when the text was cut; a text already within the length comes back
        ' whole and leaves erc at 0.
        Assert.Equal(-1, erc)
        erc = 0
        Assert.Equal("AB", Lenstr("AB", 3, erc, 0, ""))
        Assert.Equal(0, erc)
    End Sub

    <Fact>
    Sub C000GetMem_and_C000PutMem_read_set_replace_and_remove_entries()
        Dim data As String = ""
        ' A key matches only as a whole, so "XB=3" does not answer for B, and the last entry needs
        ' no closing semicolon.
        C000GetMem("A=1;XB=3;B=2", "B", data)
        Assert.Equal("2", data)
        C000GetMem("A=1;B=2;", "C", data)
        Assert.Equal("", data)
        Dim memo As String = "A=1;B=2;"
        C000PutMem(memo, "B", "5")
        Assert.Equal("A=1;B=5;", memo)
        ' An empty value removes the entry, and a key not yet present is appended at the end.
        C000PutMem(memo, "B", "")
        Assert.Equal("A=1;", memo)
        C000PutMem(memo, "C", "7")
        Assert.Equal("A=1;C=7;", memo)
        C000PutMem(memo, "A", "")
        Assert.Equal("C=7;", memo)
    End Sub
End Class
