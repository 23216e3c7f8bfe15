''' <summary>The database layer, through GlobB's wrappers as the update code calls them.</summary>
Public Class DatabaseLayerTests

    ''' <summary>
    ''' Builds a fresh database from the SQL and opens it, with a table-type recordset on the table,
    ''' in slot 2; it then selects Key00 so that Seek and index-order moves work. The returned path
    ''' lets a test check the file with Rows after closing.
    ''' </summary>
    Private Shared Function OpenTable(ByVal sql As String, ByVal table As String) As String
        Dim file As String = NewFolder() & "t.mdb"
        MakeDb(file, sql)
        OpenDatabase(2, 0, file, False, False, "")
        OpenRecordset(2, 2, table, DAO.RecordsetTypeEnum.dbOpenTable, Nothing, 0)
        Recordset_Index(2, 0) = "Key00"
        Return file
    End Function

    Private Shared Sub CloseTable()
        Close_Recordset(2)
        Close_Database(2)
    End Sub

    <Fact>
    Sub MoveFirst_and_MoveLast_report_True_on_an_empty_table()
        OpenTable(DataTable, "DATA")
        ' Both moves return True on a table with no rows, while the next test gets False on a
        ' one-row table, so True marks that there was no row to reach.
        Assert.True(MoveFirst_Recordset(2))
        Assert.True(MoveLast_Recordset(2))
        Assert.True(Recordset_EOF(2))
        CloseTable()
    End Sub

    <Fact>
    Sub Null_fields_read_by_their_prefix()
        ' Only L000 is given a value, so every other field of the one row is Null.
        OpenTable("CREATE TABLE T (A000 TEXT(10), E000 TEXT(10), I000 LONG, D000 DATETIME, L000 LONG); CREATE UNIQUE INDEX ""T.Key00"" ON T (L000); INSERT INTO T (L000) VALUES (1)", "T")
        Assert.True(MoveFirst_Recordset(2) = False)
        Assert.Equal("", Recordset_Field_Value(2, "A000"))
        Assert.Equal("", Recordset_Field_Value(2, "E000"))
        Assert.True(IsDBNull(Recordset_Field_Value(2, "I000")))
        Assert.Equal(0, SNull(2, "I000"))
        Assert.Equal(Today.ToString("yyyy/MM/dd"), SNull(2, "D000"))
        Assert.Equal(1, SNull(2, "L000"))
        ' Writing a non-numeric text to a B field stores Null; writes need Edit first.
        Edit_Recordset(2)
        Recordset_Field_Value(2, "I000") = "12"
        Recordset_Field_Value(2, "A000") = Nothing
        ' A number written to a D field is a date serial number.
        Recordset_Field_Value(2, "D000") = 45000
        ' A value the field cannot take reaches the caller.
        Assert.ThrowsAny(Of Exception)(Sub() Recordset_Field_Value(2, "I000") = "abc")
        ' The rejected "abc" left I000 holding the 12 written before it, so Update saves 12.
        Update_Recordset(2)
        Assert.Equal(12, Recordset_Field_Value(2, "I000"))
        Assert.Equal("", Recordset_Field_Value(2, "A000"))
        Assert.Equal(New Date(2023, 3, 15), Recordset_Field_Value(2, "D000"))
        CloseTable()
    End Sub

    <Fact>
    Sub Seek_finds_an_equal_key_and_a_partial_key_after_greater_than()
        ' The table is created as T and opened as t. Its rows go in out of key order, so each
        ' result below comes from the (A000, L000) index and not from insertion order.
        OpenTable("CREATE TABLE T (A000 TEXT(20), L000 LONG, M010 LONGTEXT); CREATE UNIQUE INDEX ""T.Key00"" ON T (A000, L000);" &
                  "INSERT INTO T VALUES ('b', 2, 'b2'); INSERT INTO T VALUES ('a', 9, 'a9'); INSERT INTO T VALUES ('b', 1, 'b1'); INSERT INTO T VALUES ('c', 0, 'c0')", "t")
        ' "B" finds the row stored as b, so key text is matched without regard to case.
        Seek_Recordset(2, "=", "B", 2)
        Assert.False(Recordset_NoMatch(2))
        Assert.Equal("b2", Recordset_Field_Value(2, "M010"))
        ' With only A000 given, > lands on the lowest b row in index order, b1, not on the c row;
        ' MoveNext then follows the index to b2.
        Seek_Recordset(2, ">", "b")
        Assert.False(Recordset_NoMatch(2))
        Assert.Equal("b1", Recordset_Field_Value(2, "M010"))
        MoveNext_Recordset(2)
        Assert.Equal("b2", Recordset_Field_Value(2, "M010"))
        Seek_Recordset(2, "<=", "b", 1)
        Assert.Equal("b1", Recordset_Field_Value(2, "M010"))
        Seek_Recordset(2, "=", "z")
        Assert.True(Recordset_NoMatch(2))
        CloseTable()
    End Sub

    <Fact>
    Sub Delete_then_MoveNext_goes_to_the_following_row_or_to_EOF()
        Dim file As String = OpenTable("CREATE TABLE T (L000 LONG); CREATE UNIQUE INDEX ""T.Key00"" ON T (L000); INSERT INTO T VALUES (3); INSERT INTO T VALUES (1); INSERT INTO T VALUES (2)", "T")
        Seek_Recordset(2, "=", 1)
        Delete_Recordset(2)
        ' After 1 is deleted, MoveNext goes to 2, the row that followed it in index order, not one
        ' further.
        MoveNext_Recordset(2)
        Assert.Equal(2, Recordset_Field_Value(2, "L000"))
        MoveLast_Recordset(2)
        ' MoveLast reaches 3, and once that last row is deleted MoveNext can only end at EOF.
        Delete_Recordset(2)
        MoveNext_Recordset(2)
        Assert.True(Recordset_EOF(2))
        CloseTable()
        ' Of rows 3, 1 and 2, only 2 remains; COUNT comes back as a Long, hence 1L.
        Assert.Equal(1L, Rows(file, "SELECT COUNT(*) FROM T")(0)(0))
    End Sub

    <Fact>
    Sub A_duplicate_log_key_is_retried_under_the_next_number()
        StartLog()
        Dim n As Integer = 0
        AddLog(0, 5, n, "", "", "", 0, "first", "")
        n = 0
        ' n is reset to 0 so the second entry asks for the key the first one took. AddLog retries
        ' under the next number and hands 2 back through n.
        AddLog(0, 5, n, "", "", "", 0, "second", "")
        Assert.Equal(2, n)
        ' One line per AddLog call, in order, so the retry added no extra line.
        Assert.Equal({"|0|first|", "|0|second|"}, StopLog())
        Assert.Equal(2L, Rows(Act_Path & "CTS.MDB", "SELECT L001 FROM T000 WHERE M010 = 'second'")(0)(0))
    End Sub

    <Fact>
    Sub Update_Recordset_keeps_the_first_error_and_appends_messages()
        ' The new row below repeats x in A000, so its Update fails on the duplicate.
        OpenTable(DataTable & "; INSERT INTO data VALUES ('x', 1)", "data")
        Dim erc As Integer = 0, msg As String = ""
        AddNew_Recordset(2)
        Recordset_Field_Value(2, "A000") = "x"
        ' 3022 is the Jet error for a duplicate value in a unique index or key, and msg gets its
        ' text appended. Calling again with erc already set leaves it at 3022, so the first error
        ' is the one kept.
        Update_Recordset(2, erc, 0, msg)
        Assert.Equal(3022, erc)
        Assert.NotEqual("", msg)
        Update_Recordset(2, erc, 0, msg)
        Assert.Equal(3022, erc)
        CloseTable()
        Dim file As String = NewFolder() & "r.mdb"
        MakeDb(file, DataTable & "; INSERT INTO data VALUES ('x', 1)")
        OpenDatabase(2, 0, file, False, True, "")
        OpenRecordset(2, 2, "data", DAO.RecordsetTypeEnum.dbOpenTable, Nothing, 0)
        ' erc is reset so the -1 comes from this Update alone. It runs on a file opened with the
        ' fifth argument True and with no AddNew or Edit before it.
        erc = 0
        Update_Recordset(2, erc, 0, msg)
        Assert.Equal(-1, erc)
        CloseTable()
    End Sub

    <Fact>
    Sub A_field_rebuilt_with_CreateField_keeps_its_definition_and_a_rename_keeps_the_data()
        Dim file As String = OpenTable("CREATE TABLE T (L000 LONG, A010 TEXT(30)); CREATE UNIQUE INDEX ""T.Key00"" ON T (L000); INSERT INTO T VALUES (1, 'abc')", "T")
        Close_Recordset(2)
        Dim src As DAO.Field = DaoAccess.TableDefs_Fields(2, "T")("A010")
        src.Required = True
        Dim fld As DAO.Field = CreateField("A010W", src.Type, src.Size)
        fld.AllowZeroLength = True
        fld.Required = src.Required
        fld.DefaultValue = """x"""
        ' SetTableDef picks the table that SetField and Append_Fields then act on, so it comes
        ' first.
        SetTableDef(2, "T")
        DaoAccess.SetField(fld)
        DaoAccess.Append_Fields()
        Dim made As DAO.Field = DaoAccess.TableDefs_Fields(2, "T")("A010W")
        ' 10 is DAO's dbText, and 30 is the TEXT(30) size copied from A010 through src.
        Assert.Equal({10, 30}, {made.Type, made.Size})
        Assert.True(made.AllowZeroLength)
        Assert.Equal("""x""", made.DefaultValue)
        OpenRecordset(2, 2, "T", DAO.RecordsetTypeEnum.dbOpenTable)
        MoveFirst_Recordset(2)
        Edit_Recordset(2)
        ' The value is copied across before A010 is dropped, and the rename then gives A010W the
        ' old name, so the data survives both.
        Recordset_Field_Value(2, "A010W") = Recordset_Field_Value(2, "A010")
        Update_Recordset(2)
        Close_Recordset(2)
        Delete_Fields(2, "T", "A010")
        DaoAccess.TableDefs(2)(0).Fields("A010W").Name = "A010"
        CloseTable()
        Assert.Equal("abc", Rows(file, "SELECT A010 FROM T")(0)(0))
    End Sub

    <Fact>
    Sub An_index_blocks_dropping_its_field_until_it_is_dropped_and_is_rebuilt_from_another()
        Dim file As String = OpenTable("CREATE TABLE T (L000 LONG, A003 TEXT(10)); CREATE UNIQUE INDEX ""T.Key00"" ON T (L000); CREATE INDEX ""T.Key03"" ON T (A003)", "T")
        Close_Recordset(2)
        Dim model As String = NewFolder() & "m.mdb"
        MakeDb(model, "CREATE TABLE T (L000 LONG, A003 TEXT(10)); CREATE UNIQUE INDEX ""T.Key03"" ON T (L000, A003)")
        OpenDatabase(3, 0, model, False, False, "")
        ' Key03 still uses A003, so this delete returns without raising yet leaves the field in
        ' place.
        Delete_Fields(2, "T", "A003")
        Assert.Equal(2, DaoAccess.TableDefs_Fields(2, "T").Count)
        Delete_Indexes(2, "T", "Key03")
        SetTableDef(2, "T")
        Dim idx As DAO.Index = DaoAccess.TableDefs_Indexes(3, "T")(0)
        Dim newIndex As DAO.Index = CreateIndex(idx.Name)
        newIndex.Unique = idx.Unique
        DaoAccess.SetIndex(newIndex)
        For Each f As DAO.Field In idx.Fields
            ' Each index field is made from its name alone, with no type or size. It is appended
            ' to the new index before the index itself is appended to T, and it takes the model's
            ' field order, L000 then A003.
            DaoAccess.SetIndexfield(CreateField(f.Name, Nothing, Nothing))
            DaoAccess.Append_IndexFields()
        Next
        DaoAccess.Append_Indexes()
        Dim rebuilt As DAO.Index = DaoAccess.TableDefs_Indexes(2, "T").Find(Function(x) x.Name = "Key03")
        Assert.True(rebuilt.Unique)
        Assert.Equal({"L000", "A003"}, rebuilt.Fields.Select(Function(f) f.Name).ToArray())
        Close_Database(3)
        CloseTable()
    End Sub

    <Fact>
    Sub A_password_protected_file_opens_only_with_its_password()
        Dim file As String = NewFolder() & "p.mdb"
        Dim other As String = NewFolder() & "o.mdb"
        ' MakeDb takes more than one script; the MSysDao row with Prop PWD gives this file the
        ' password that the opens below test.
        MakeDb(file, DataTable, "CREATE TABLE MSysDao (Tbl TEXT, Obj TEXT, Prop TEXT, Val TEXT); INSERT INTO MSysDao VALUES ('', '', 'PWD', 'secret')")
        MakeDb(other, DataTable)
        Assert.ThrowsAny(Of Exception)(Sub() OpenDatabase(2, 0, file, False, False, ";PWD=wrong;"))
        OpenDatabase(2, 0, file, False, False, ";PWD=secret;")
        ' A file without a password opens whatever password is given.
        OpenDatabase(3, 0, other, False, False, ";PWD=anything;")
        Assert.ThrowsAny(Of Exception)(Sub() OpenDatabase(4, 0, other & ".none", False, False, ""))
        ' Only the user table data is listed, not MSysDao.
        Assert.Equal({"data"}, Database_TableDefs(2).Select(Function(t) t.TABLE_NAME).ToArray())
        Close_Database(2)
        Close_Database(3)
    End Sub

    <Fact>
    Sub Process_Lock_takes_a_free_lock_and_Process_UnLock_frees_it()
        Dim file As String = NewFolder() & "CTsys.mdb"
        MakeDb(file, LockTable)
        ' The lock calls take no database argument; they act on this file, opened in slot 1.
        OpenDatabase(1, 0, file, False, False, "")
        Assert.True(Process_Lock("Protectfile"))
        Assert.False(IsDBNull(Rows(file, "SELECT M010 FROM Lock")(0)(0)))
        ' An UnLock that also names Download does not free the lock: it returns False, and the
        ' plain UnLock after it still succeeds.
        Assert.False(Process_UnLock("Protectfile", "Download"))
        Assert.True(Process_UnLock("Protectfile"))
        Assert.True(IsDBNull(Rows(file, "SELECT M010 FROM Lock")(0)(0)))
        Assert.False(Process_Lock("Other"))
        ' Another instance holds the lock under the same name: it is not taken, nor freed.
        MakeDb(file, "UPDATE Lock SET M010 = 'Protectfile'")
        Assert.False(Process_Lock("Protectfile"))
        Assert.False(Process_UnLock("Protectfile"))
        Close_Database(1)
    End Sub

    <Fact>
    Sub CompactDatabase_writes_a_new_file_that_keeps_data_and_password_through_backslash_paths()
        Dim dir As String = NewFolder()
        MakeDb(dir & "s.mdb", DataTable, "INSERT INTO data VALUES ('設計書', 26)", "CREATE TABLE MSysDao (Tbl TEXT, Obj TEXT, Prop TEXT, Val TEXT); INSERT INTO MSysDao VALUES ('', '', 'PWD', 'pw')")
        Directory.CreateDirectory(dir & "temp")
        ' The code names its files with backslashes, as in Act_Path & "temp\temp.mdb".
        CompactDatabase(dir & "s.mdb", dir & "temp\d.mdb", Nothing, Nothing, ";PWD=pw")
        Assert.Equal(26L, Rows(Path.Combine(dir, "temp", "d.mdb"), "SELECT I000 FROM data")(0)(0))
        ' The compacted copy keeps the password: opening it without one throws.
        Assert.ThrowsAny(Of Exception)(Sub() OpenDatabase(2, 0, dir & "temp\d.mdb", False, False, ""))
        OpenDatabase(2, 0, dir & "temp\d.mdb", False, False, ";PWD=pw")
        Assert.Equal({"data"}, Database_TableDefs(2).Select(Function(t) t.TABLE_NAME).ToArray())
        Close_Database(2)
        ' Compacting onto a file that already exists leaves it as it was. The empty e.mdb stays at
        ' zero bytes, and the call returns without raising.
        File.WriteAllText(dir & "e.mdb", "")
        CompactDatabase(dir & "s.mdb", dir & "e.mdb", Nothing, Nothing, ";PWD=pw")
        Assert.Equal(0L, New FileInfo(dir & "e.mdb").Length)
    End Sub
End Class
