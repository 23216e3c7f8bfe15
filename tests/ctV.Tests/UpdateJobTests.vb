''' <summary>
''' Each job through its public entry, as Main calls it behind the protection check: CTsys.mdb's
''' S000 rows point at files the test made, and CTV.mdb is the shipped template with the test's
''' rows. The process runs under the command line M, so the jobs make no interactive backup.
''' </summary>
Public Class UpdateJobTests

    ''' <summary>
    ''' Indexing (0)(0) throws when no data row has the key, so a missing version fails the test
    ''' instead of reading as zero.
    ''' </summary>
    Private Shared Function Version(ByVal file As String, ByVal key As String) As Long
        Return CLng(Rows(file, "SELECT I000 FROM data WHERE A000 = '" & key & "'")(0)(0))
    End Function

    <Fact>
    Sub Data_Update_S_refuses_and_logs_an_outdated_system_database()
        ' StartLog opens the log in slot 0, and each job writes its rows there; StopLog returns
        ' them as A012|I001|M010|M011.
        StartLog()
        MakeDb(Act_Path & "CTsys.mdb", DataTable, "INSERT INTO data VALUES ('ｼｽﾃﾑ', 8)")
        Data_Update_S(UpgradeForm.DefInstance, 1, 0)
        ' The refusal row carries 1 in I001, while the successful steps in the other tests carry
        ' 0.
        Assert.Equal({"更新=8|1|ctsys.mdb のバージョンが古いです。|バージョンアップ出来ません。"}, StopLog())
        ' The version stays at 8, so the refused job wrote nothing to the system database.
        Assert.Equal(8, Version(Act_Path & "CTsys.mdb", "ｼｽﾃﾑ"))
    End Sub

    <Fact>
    Sub Data_Update_L_checks_every_link_database_and_logs_a_missing_data_key()
        Dim root As String = StartLog()
        MakeDb(root & "current.mdb", DataTable, "INSERT INTO data VALUES ('作業', 7)")
        MakeDb(root & "nokey.mdb", DataTable, "INSERT INTO data VALUES ('学習', 7)")
        ' The S000 triples are kind, file and tag: two \LINK rows and a T154 row pointing at a
        ' file that does not exist, which adds nothing to the log.
        MakeSys("\LINK", root & "current.mdb", "L1", "\LINK", root & "nokey.mdb", "L2", "T154", root & "none.mdb", "T154")
        Data_Update_L(UpgradeForm.DefInstance, 1, 0)
        ' Only nokey.mdb is reported, because it holds a 学習 row but no 作業 row; current.mdb at 7
        ' passes without a log row.
        Assert.Equal({"|1||作業 がありません。"}, StopLog())
    End Sub

    <Fact>
    Sub Data_Update_A_upgrades_a_design_document_to_26_and_compacts_it()
        Dim root As String = StartLog()
        ' Without CTsys.mdb the job fails, and the caller learns it through the log number.
        Dim logNo As Integer = 1
        ' No CTsys.mdb has been made yet, so this first call fails and sets logNo to -1 through
        ' the ByRef argument.
        Data_Update_A(UpgradeForm.DefInstance, logNo, 0)
        Assert.Equal(-1, logNo)
        Dim doc As String = root & "設計書.mdb"
        ' The document starts at 23, and T041 carries an E010 column that the upgrade removes.
        MakeDb(doc, DataTable, "INSERT INTO data VALUES ('設計書', 23)", "CREATE TABLE T041 (L000 LONG, E010 LONGTEXT); INSERT INTO T041 VALUES (1, 'x')")
        MakeSys("T000", doc, "T000")
        ' The job also reads the template CTV.mdb, so the template must exist before the second
        ' call.
        MakeTemplate()
        Data_Update_A(UpgradeForm.DefInstance, 1, 0)
        ' The first row comes from the failed call above. Then only steps 24 and 26 are logged,
        ' the version row asks for compaction, and the last row reports that compaction was done.
        Assert.Equal({"|1||" & Act_Path & "CTsys.mdb OpenDatabase できません。", "更新=24|0|ct設計書.mdb を更新しました。|", "バージョン=26|0|ct設計書.mdb を更新しました。（最適化処理が必要）|", "|0|ct設計書.mdb  最適化をしました。|"}, StopLog())
        Assert.Equal(26, Version(doc, "設計書"))
        Assert.Equal({"L000"}, Rows(doc, "PRAGMA table_info(T041)").Select(Function(r) CStr(r(1))).ToArray())
        ' No temp.mdb is left in Act_Path's temp folder after compaction.
        Assert.False(File.Exists(Act_Path & "temp" & Path.DirectorySeparatorChar & "temp.mdb"))
    End Sub

    <Fact>
    Sub Data_Update_B_reloads_T176_T146_rebuilds_T182_and_drops_the_link_tables()
        Dim root As String = StartLog()
        Dim std As String = root & "標準.mdb", link As String = root & "作業.mdb"
        ' The standard database starts at 35. Its T176 holds two level-0 rows and one level-1 row,
        ' and its T146 holds levels 2 and 3.
        MakeDb(std, DataTable, "INSERT INTO data VALUES ('基本_標準', 35)",
               "CREATE TABLE T176 (L000 LONG, L001 LONG); CREATE UNIQUE INDEX ""T176.Key00"" ON T176 (L000, L001); INSERT INTO T176 VALUES (0, 2); INSERT INTO T176 VALUES (0, 10000); INSERT INTO T176 VALUES (1, 5)",
               "CREATE TABLE T146 (L000 LONG, L001 LONG); CREATE UNIQUE INDEX ""T146.Key00"" ON T146 (L000, L001); INSERT INTO T146 VALUES (2, 1); INSERT INTO T146 VALUES (3, 1)",
               "CREATE TABLE T182 (L000 LONG, E010 TEXT(10)); INSERT INTO T182 VALUES (1, 'old')")
        ' The link file holds C182, U182 and C176, and only C176 is expected to remain afterwards.
        MakeDb(link, "CREATE TABLE C182 (L000 LONG); CREATE TABLE U182 (L000 LONG); CREATE TABLE C176 (L000 LONG)")
        ' The \LINK row names the link file and the T154 row names the standard database.
        MakeSys("\LINK", link, "L1", "T154", std, "T154")
        MakeTemplate("INSERT INTO T176_0 VALUES (0, 1); INSERT INTO T176_0 VALUES (0, 3); INSERT INTO T176_1 VALUES (0, 9)", "INSERT INTO T146 VALUES (2, 7)")
        Data_Update_B(UpgradeForm.DefInstance, 1, 0, False)
        ' Steps 36, 37 and 38 each log the table they touched, in this order, before the version
        ' row for 38.
        Assert.Equal({"更新=36|0|ct標準.mdb T176 を更新しました。|", "更新=36|0|ct標準.mdb T182 を更新しました。|", "更新=37|0|ct標準.mdb T176 を更新しました。|", "更新=38|0|ct標準.mdb T146 を更新しました。|", "バージョン=38|0|ct標準.mdb を更新しました。|"}, StopLog())
        Assert.Equal(38, Version(std, "基本_標準"))
        ' Of the old T176 rows only (0, 10000) remains, and the rest come from the template's
        ' T176_0. The template's T176_1 row (0, 9) and the old level-1 row are both absent.
        Assert.Equal({"0-1", "0-3", "0-10000"}, Rows(std, "SELECT L000 || '-' || L001 FROM T176 ORDER BY L000, L001").Select(Function(r) CStr(r(0))).ToArray())
        ' The level-2 row is replaced by the template's (2, 7), while the level-3 row, which the
        ' template lacks, is kept.
        Assert.Equal({"2-7", "3-1"}, Rows(std, "SELECT L000 || '-' || L001 FROM T146 ORDER BY L000, L001").Select(Function(r) CStr(r(0))).ToArray())
        ' T182 is rebuilt with E010 as LONGTEXT and three more LONGTEXT columns, E011 to E013.
        Assert.Equal({"L000 LONG", "E010 LONGTEXT", "E011 LONGTEXT", "E012 LONGTEXT", "E013 LONGTEXT"}, Rows(std, "PRAGMA table_info(T182)").Select(Function(r) r(1) & " " & r(2)).ToArray())
        Assert.Equal({"C176"}, Rows(link, "SELECT name FROM sqlite_master WHERE type = 'table'").Select(Function(r) CStr(r(0))).ToArray())
    End Sub

    <Fact>
    Sub Data_Update_C_upgrades_a_user_database_from_26_to_37_with_its_formula_rewrites()
        Dim root As String = StartLog()
        Dim user As String = root & "ﾕｰｻﾞｰ.mdb"
        ' A form key: a three-character prefix, a 20-digit counter and "0000".
        Dim formKey = Function(prefix As String, n As Integer) prefix & n.ToString(StrDup(20, "0")) & "0000"
        ' The user database starts at 26, and its T281 formula contains 階層形式表示ﾚﾍﾞﾙ twice, which
        ' the upgrade must rewrite.
        MakeDb(user, DataTable, "INSERT INTO data VALUES ('基本_ﾕｰｻﾞｰ', 26)",
               "CREATE TABLE T284 (L000 LONG, A000 TEXT(255), A004 TEXT(255)); CREATE UNIQUE INDEX ""T284.Key00"" ON T284 (L000, A000); CREATE INDEX ""T284.Key01"" ON T284 (L000, A004, A000); INSERT INTO T284 VALUES (0, '" & formKey("USR", 1) & "', '帳票A')",
               "CREATE TABLE T282 (L000 LONG, A000 TEXT(255), L001 LONG, E010 LONGTEXT, E011 LONGTEXT, E012 LONGTEXT, E013 LONGTEXT); CREATE INDEX ""T282.Key00"" ON T282 (L000, A000, L001); INSERT INTO T282 (L000, A000) VALUES (0, '" & formKey("USR", 1) & "')",
               "CREATE TABLE T281 (L000 LONG, M020 LONGTEXT, M021 LONGTEXT); CREATE UNIQUE INDEX ""T281.Key00"" ON T281 (L000); INSERT INTO T281 VALUES (1, 'a+階層形式表示ﾚﾍﾞﾙ+階層形式表示ﾚﾍﾞﾙ', NULL)",
               "CREATE TABLE T216 (L000 LONG, L001 LONG, D000 DATETIME, D001 DATETIME, A010 TEXT(20)); CREATE UNIQUE INDEX ""T216.Key00"" ON T216 (L000, L001, D000, D001)")
        MakeSys("T254", user, "T254")
        ' The template's T216 gets an A010 column and two rows, and the user's T216 is expected to
        ' end up holding only the row marked "new".
        MakeTemplate("ALTER TABLE T216 ADD COLUMN A010 TEXT(20); INSERT INTO T216 VALUES (0, 9, '1997-01-01 00:00:00', '2099-12-31 00:00:00', 'new'); INSERT INTO T216 VALUES (0, 8, '1997-01-01 00:00:00', '2099-12-31 00:00:00', 'other')",
                     "INSERT INTO T284 VALUES (0, '" & formKey("SYS", 7) & "', '帳票A'); INSERT INTO T282 (L000, A000) VALUES (0, '" & formKey("SYS", 7) & "')")
        Data_Update_C(UpgradeForm.DefInstance, 1, 0)
        Dim log As List(Of String) = StopLog()
        ' Only the step field of each row is compared: steps 32 and 33 log nothing, 35 logs twice,
        ' and the last row has an empty step field.
        Assert.Equal({"更新=27", "更新=28", "更新=29", "更新=30", "更新=31", "更新=34", "更新=35", "更新=35", "更新=36", "更新=37", "バージョン=37", ""}, log.Select(Function(l) l.Split("|"c)(0)).ToArray())
        Assert.Equal("|0|ctﾕｰｻﾞｰ.mdb  最適化をしました。|", log.Last())
        Assert.Equal(37, Version(user, "基本_ﾕｰｻﾞｰ"))
        ' Both occurrences of 表示 in the formula have become 印刷.
        Assert.Equal("a+階層形式印刷ﾚﾍﾞﾙ+階層形式印刷ﾚﾍﾞﾙ", Rows(user, "SELECT M020 FROM T281")(0)(0))
        Assert.Equal({"new"}, Rows(user, "SELECT A010 FROM T216").Select(Function(r) CStr(r(0))).ToArray())
        ' Step 34: the template's form replaces the user's under a new key, and its T282 row follows it.
        Assert.Equal({formKey("SYS", 1) & " 帳票A"}, Rows(user, "SELECT A000 || ' ' || A004 FROM T284").Select(Function(r) CStr(r(0))).ToArray())
        Assert.Equal({formKey("SYS", 1)}, Rows(user, "SELECT A000 FROM T282").Select(Function(r) CStr(r(0))).ToArray())
        ' A formula rewrite whose new word holds the old one replaces each occurrence once; an empty
        ' old word changes nothing.
        OpenDatabase(2, 0, user, False, False, "")
        ' The recordset is opened on T281 and moved to its first row before the formula rewrite
        ' runs against it.
        OpenRecordset(2, 2, "T281", DAO.RecordsetTypeEnum.dbOpenTable)
        MoveFirst_Recordset(2)
        ' The rewrite runs on another thread with a ten-second wait, so a rewrite that never ends
        ' fails the test instead of hanging the run.
        Dim rewrite As Task = Task.Run(Sub()
                                           Data_Update_Cal(3, 2, "M020", "ﾚﾍﾞﾙ", "ﾚﾍﾞﾙ1")
                                           Data_Update_Cal(3, 2, "M020", "", "x")
                                       End Sub)
        Assert.True(rewrite.Wait(10000))
        ' The recordset and database are closed before the row is read back through a separate
        ' connection.
        Close_Recordset(2)
        Close_Database(2)
        ' Each ﾚﾍﾞﾙ became ﾚﾍﾞﾙ1 exactly once, and the call with an empty old word left the text
        ' unchanged.
        Assert.Equal("a+階層形式印刷ﾚﾍﾞﾙ1+階層形式印刷ﾚﾍﾞﾙ1", Rows(user, "SELECT M020 FROM T281")(0)(0))
    End Sub

    <Fact>
    Sub Data_Update_D_upgrades_a_learning_database_to_69()
        Dim root As String = StartLog()
        Dim learn As String = root & "学習.mdb"
        ' The learning database starts at 68, so only step 69 is left to run, and it rewrites
        ' T330.
        MakeDb(learn, DataTable, "INSERT INTO data VALUES ('学習', 68)",
               "CREATE TABLE T330 (L000 LONG, A000 TEXT(50), I000 LONG, A001 TEXT(50), M010 LONGTEXT); CREATE UNIQUE INDEX ""T330.Key00"" ON T330 (L000, A000, I000, A001)",
               "INSERT INTO T330 VALUES (0, 'INI', -1, '体系Format', 'x'); INSERT INTO T330 VALUES (2, 'INI', -1, '標基Format', 'y'); INSERT INTO T330 VALUES (2, 'INI', -1, 'パラメータセンタ設定', NULL)")
        MakeSys("T330", learn, "T330")
        ' StartLog resets ProcessDivision to 0, so the value the job runs under is set after it.
        ProcessDivision = 10
        Data_Update_D(UpgradeForm.DefInstance, 1, 0)
        Assert.Equal({"更新=69|0|ct学習.mdb T330 を更新しました。|", "バージョン=69|0|ct学習.mdb を更新しました。|"}, StopLog())
        Assert.Equal(69, Version(learn, "学習"))
        ' Ordered by level, the level-0 体系Format text becomes 0#号明細書 and the level-2 標基Format text
        ' becomes empty.
        Assert.Equal({"0#号明細書", ""}, Rows(learn, "SELECT M010 FROM T330 WHERE A001 LIKE '%Format' ORDER BY L000").Select(Function(r) CStr(r(0))).ToArray())
    End Sub

    <Fact>
    Sub Data_Update_D_from_62_moves_slots_20_to_22_up_by_two_and_fills_slots_44_to_46_from_each_level()
        Dim root As String = StartLog()
        Dim learn As String = root & "学習.mdb"
        ' This database starts at 62, so steps 63 to 69 all run, and both steps checked below need
        ' the rows made here.
        MakeDb(learn, DataTable, "INSERT INTO data VALUES ('学習', 62)",
               "CREATE TABLE T330 (B000 LONG, L000 LONG, A000 TEXT(50), I000 LONG, A001 TEXT(50), M010 LONGTEXT, M900 LONGTEXT); CREATE UNIQUE INDEX ""T330.Key00"" ON T330 (L000, A000, I000, A001)",
               "INSERT INTO T330 (L000, A000, I000, A001, M010) VALUES (1, 'T000_ss', 30, '0000000020', 'a20'), (1, 'T000_ss', 30, '0000000021', 'a21'), (1, 'T000_ss', 30, '0000000022', 'a22')",
               "INSERT INTO T330 (L000, A000, I000, A001, M010) VALUES (0, 'E200_ss', 21, '0000000043', 'y0'), (1, 'E200_ss', 21, '0000000043', 'y1')")
        MakeSys("T330", learn, "T330")
        MakeTemplate()
        Data_Update_D(UpgradeForm.DefInstance, 1, 0)
        ' Only the final version row is checked, because the steps in between log many rows.
        Assert.Equal("バージョン=69|0|ct学習.mdb を更新しました。|", StopLog().Last())
        ' Step 63: 22 → 24, 21 → 23, 20 → 22.
        Assert.Equal({"22 a20", "23 a21", "24 a22"}, Rows(learn, "SELECT CAST(A001 AS INTEGER) || ' ' || M010 FROM T330 WHERE L000 = 1 AND A000 = 'T000_ss' AND A001 BETWEEN '0000000022' AND '0000000024' ORDER BY A001").Select(Function(r) CStr(r(0))).ToArray())
        ' Step 67: each level's new slots 44–46 take that level's slot 43.
        Assert.Equal({"0 y0 y0 y0", "1 y1 y1 y1"}, Rows(learn, "SELECT L000 || ' ' || group_concat(M010, ' ') FROM T330 WHERE A000 = 'E200_ss' AND I000 = 21 AND A001 BETWEEN '0000000044' AND '0000000046' GROUP BY L000 ORDER BY L000").Select(Function(r) CStr(r(0))).ToArray())
    End Sub

    <Fact>
    Sub Data_Update_E_refreshes_the_T400_category_and_copies_T430_T436_with_their_description()
        Dim root As String = StartLog()
        Dim other As String = root & "その他.mdb"
        ' The T400 rows hold two 工種 entries to be replaced and one 単位 entry that must survive;
        ' T430 holds an old row at level 5.
        MakeDb(other, DataTable, "INSERT INTO data VALUES ('その他', 290)",
               "CREATE TABLE T400 (A000 TEXT(50), L000 LONG, A010 TEXT(50), M900 LONGTEXT); CREATE UNIQUE INDEX ""T400.Key00"" ON T400 (A000, L000)",
               "INSERT INTO T400 VALUES ('工種', 1, 'old', NULL); INSERT INTO T400 VALUES ('工種', 2, 'old', NULL); INSERT INTO T400 VALUES ('単位', 1, 'keep', NULL)",
               "CREATE TABLE T430 (L000 LONG, I000 LONG, A000 TEXT(50), L001 LONG, A010 TEXT(50), A011 TEXT(50), M010 LONGTEXT); CREATE UNIQUE INDEX ""T430.Key00"" ON T430 (L000, I000, A000, L001); INSERT INTO T430 (L000, I000, A000, L001) VALUES (5, 0, 'old', 1)",
               "CREATE TABLE T436 (L000 LONG); CREATE UNIQUE INDEX ""T436.Key00"" ON T436 (L000)")
        ' A second file whose T400 lacks the template's M900: its refresh fails and is not stamped.
        Dim lacking As String = root & "その他2.mdb"
        MakeDb(lacking, DataTable, "INSERT INTO data VALUES ('その他', 290)",
               "CREATE TABLE T400 (A000 TEXT(50), L000 LONG, A010 TEXT(50)); CREATE UNIQUE INDEX ""T400.Key00"" ON T400 (A000, L000)")
        ' Both files are listed as T400 kinds, so the job refreshes both of them in the same run.
        MakeSys("T400", other, "T400", "T400", lacking, "T400")
        ' The template supplies a new 工種 row, a T430 row whose M010 is 文字, a T436 row and a
        ' description for T430 in MSysDao.
        MakeTemplate("INSERT INTO T400_0 VALUES ('工種', 5, 'new', NULL)",
                     "INSERT INTO T430 (L000, I000, A000, L001, M010) VALUES (0, -1, 'ｴｲﾘｱｽ関数', 101, '文字'); INSERT INTO T436 VALUES (3)",
                     "UPDATE MSysDao SET Val = 'T430 説明' WHERE Tbl = 'T430'")
        ProcessDivision = 1
        Dim logNo As Integer = 1
        ' The failure on the second file sets logNo to -1, even though the first file upgraded.
        Data_Update_E(UpgradeForm.DefInstance, logNo, 0)
        Dim log As List(Of String) = StopLog()
        Assert.Equal({"更新=291|0|ctその他.mdb T400 [工種]を更新しました。|", "更新=291|0|ctその他.mdb T430 T436 を更新しました。|", "バージョン=291|0|ctその他.mdb を更新しました。|"}, log.Take(3))
        ' Only the text up to the last "|" is compared, so the contents of M011 in the failure
        ' rows are not checked.
        Assert.Equal({"|1||", "|1|ctその他.mdb をバージョンアップ出来ませんでした。|"}, log.Skip(3).Select(Function(l) Left(l, InStrRev(l, "|"))))
        Assert.Equal(-1, logNo)
        Assert.Equal(290, Version(lacking, "その他"))
        Assert.Equal(291, Version(other, "その他"))
        ' The 工種 category is replaced wholesale by the template's row, while the 単位 row stays as
        ' it was.
        Assert.Equal({"単位-1-keep", "工種-5-new"}, Rows(other, "SELECT A000 || '-' || L000 || '-' || A010 FROM T400 ORDER BY A000").Select(Function(r) CStr(r(0))).ToArray())
        ' The old level-5 row is gone, and the copied row's M010 arrives as 数値 rather than the
        ' template's 文字.
        Assert.Equal({"ｴｲﾘｱｽ関数-数値"}, Rows(other, "SELECT A000 || '-' || M010 FROM T430").Select(Function(r) CStr(r(0))).ToArray())
        Assert.Equal({3L}, Rows(other, "SELECT L000 FROM T436").Select(Function(r) CLng(r(0))).ToArray())
        ' The table description travels with the copy as the DESCRIPTION entry in MSysDao.
        Assert.Equal("T430 説明", Rows(other, "SELECT Val FROM MSysDao WHERE Tbl = 'T430' AND Prop = 'DESCRIPTION'")(0)(0))
    End Sub

    <Fact>
    Sub Backup_copies_to_the_install_backup_folder_and_into_a_dated_folder()
        Dim root As String = StartLog()
        File.WriteAllText(root & "a.mdb", "data")
        ' Mode 0 copies the file straight into the backup folder under the install root.
        Backup(UpgradeForm.DefInstance, 1, 0, root & "a.mdb", 0, "")
        Assert.Equal("data", File.ReadAllText(Path.Combine(root, "backup", "a.mdb")))
        Backup(UpgradeForm.DefInstance, 1, 0, root & "a.mdb", 1, "")
        ' The call with mode 1 adds the only subfolder, named by fourteen digits, and puts its
        ' copy there.
        Dim dated As String = Directory.GetDirectories(Path.Combine(root, "backup")).Single()
        Assert.Matches("^\d{14}$", Path.GetFileName(dated))
        Assert.Equal("data", File.ReadAllText(Path.Combine(dated, "a.mdb")))
        ' Each backup call logs exactly one success row.
        Assert.Equal(2, StopLog().Where(Function(l) l.EndsWith("|0|バージョンアップのためファイルをバックアップしました。|")).Count())
    End Sub

    <Fact>
    Sub MainPro_takes_and_releases_the_lock_around_the_protection_check()
        Dim file As String = NewFolder() & "CTsys.mdb"
        ' The Lock table holds a single Protectfile row, whose M010 starts empty.
        MakeDb(file, LockTable)
        OpenDatabase(1, 0, file, False, False, "")
        ' MainPro runs the protection check against the database open in slot 1 and returns 0.
        Assert.Equal(0, MainPro(SkProtection.SkProtection_GI.Instance))
        Close_Database(1)
        ' M010 is null again afterwards, so whatever MainPro wrote there while holding the lock
        ' was cleared.
        Assert.True(IsDBNull(Rows(file, "SELECT M010 FROM Lock")(0)(0)))
    End Sub
End Class
