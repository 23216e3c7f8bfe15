' Upgrades a password-protected user database file, in stages, to the version held in I000 (37).
' The running version is stored in the I000 field of a keyed row in table "data".
' Data_Update_C_Sub opens the file in connection slot 2 and keeps the version row in recordset
' slot 4. It rejects files below version 26, backs the file up according to the command line, and
' runs Data_Update_C_Sub1 and then Data_Update_C_Sub2. Only after both succeed does it write the
' new version, and it compacts the file if a step asks for that. The numbered slots in
' OleDbConnections and Recordsets are state shared by every method here: slot 2 is the user file,
' slot 3 the CTV.mdb template and slot 4 the LINK database.
Option Strict Off
Option Explicit On

Partial Module ModuB

    ''' <summary>
    ''' Returns True only when the stored version was below the target and both steps succeeded. An
    ''' empty A011 path, a missing file or an already current file returns False with M000
    ''' untouched. Every failure logs and sets M000 to -1.
    ''' </summary>
    Public Function Data_Update_C_Sub(frm As Object, A011 As String, A012 As String, Key As String, LINK As String, ByRef M000 As Integer, ByRef M001 As Integer, A11W As String) As Boolean
        Dim I000 As Integer
        Dim intCompact As Integer
        Data_Update_C_Sub = False

        ' This is the target version, written back to the I000 field after the steps. For example,
        ' a stored 28 is upgraded and becomes 37, while a stored 37 skips every step.
        I000 = 37
        Dim strDBN As String = ""
        ' Stays 0 unless a called step sets it to -1 through its ByRef parameter, which triggers
        ' compaction after the file is closed.
        intCompact = 0

        Try

            If Len(A011) > 0 Then
                If FileExist(A011) Then
                    ' Connection 2 and recordset 4 must stay open while the sub-steps run.
                    ' Data_Update_C_Sub1 reads the version from recordset 4 and opens user tables
                    ' on connection 2.
                    OleDbConnections(2) = OpenDatabase(2, 0, A011, False, False, ";PWD=<DATA_C_PASSWORD>;")
                    Recordsets(4) = OpenRecordset(4, 2, "data", 0, Nothing, 0)
                    Recordset_Index(4, 0) = "Key00"
                    ' Looks up the version row whose Key00 index equals Key. If there is no match,
                    ' the missing key is logged and M000 becomes -1.
                    Seek_Recordset(4, "=", Key, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
                    If Recordset_NoMatch(4, False) = False Then
                        ' Files older than 26 are refused. For example, a stored 25 is logged as
                        ' too old, the slots are closed and M000 becomes -1.
                        If Recordset_Field_Value(4, "I000", False) < 26 Then
                            AddLog(0, M000, M001, A011, A012, "更新=" & Recordset_Field_Value(4, "I000", False).ToString, 1, "ctﾕｰｻﾞｰ.mdb のバージョンが古いです。", "バージョンアップ出来ません。")
                            M000 = -1
                            Call Close_Recordset(4) : Call Close_Database(2)
                            Exit Function
                        End If
                        ' A stored version equal to or above 37 skips the upgrade. Only the
                        ' closing and optional compaction still run, and the function returns
                        ' False.
                        If Recordset_Field_Value(4, "I000", False) < I000 Then
                            ' Command() is the process command line. "U" backs up silently with
                            ' mode 0. Anything not starting with "M" shows a warning, backs up
                            ' with mode -1 and then confirms. Other values starting with "M" skip
                            ' the backup.
                            If Command() = "U" Then
                                strDBN = A011
                                Backup(frm, M000, M001, strDBN, 0, "")
                            ElseIf Left$(Command(), 1) <> "M" Then
                                Beep()
                                MessageBox.Show("ﾕｰｻﾞｰﾃﾞｰﾀをﾊﾞｰｼﾞｮﾝｱｯﾌﾟする前にﾊﾞｯｸｱｯﾌﾟを必ずしてください。", "確認", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
                                strDBN = A011
                                Backup(frm, M000, M001, strDBN, -1, "")
                                Beep()
                                MessageBox.Show("ﾕｰｻﾞｰﾃﾞｰﾀのﾊﾞｯｸｱｯﾌﾟが完了しました。", "確認", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
                            End If

                            ' Sub1 must run before Sub2. On failure, the version field is left
                            ' unchanged, so the stages run again next time.
                            If Data_Update_C_Sub1(frm, A011, A012, Key, LINK, M000, M001, A11W, intCompact) = False Then
                                AddLog(0, M000, M001, A011, A012, "", 1, "ctﾕｰｻﾞｰ.mdb をバージョンアップ出来ませんでした。", "")
                                M000 = -1
                                Call Close_Recordset(4) : Call Close_Database(2)
                                Exit Function
                            End If
                            If Data_Update_C_Sub2(frm, A011, A012, Key, LINK, M000, M001, A11W, intCompact) = False Then
                                AddLog(0, M000, M001, A011, A012, "", 1, "ctﾕｰｻﾞｰ.mdb をバージョンアップ出来ませんでした。", "")
                                M000 = -1
                                Call Close_Recordset(4) : Call Close_Database(2)
                                Exit Function
                            End If
                            AddLog(0, M000, M001, A011, A012, "バージョン=" & CStr(I000), 0, "ctﾕｰｻﾞｰ.mdb を更新しました。", "")
                            ' The new version is written only after both steps return True, so a
                            ' failed run never marks the file as current.
                            Call Edit_Recordset(4, 0, 0, "")
                            Recordset_Field_Value(4, "I000", False) = I000
                            Update_Recordset(4, 0, 0, "")
                            Data_Update_C_Sub = True
                        End If
                    Else
                        AddLog(0, M000, M001, A011, A012, "", 1, "", Key & " がありません。")
                        M000 = -1
                    End If
                    ' The file is closed before compaction, because DAO CompactDatabase needs the
                    ' source database closed.
                    Call Close_Recordset(4)
                    Recordsets(4) = Nothing
                    Call Close_Database(2)
                    OleDbConnections(2) = Nothing
                    If intCompact = -1 Then
                        frm._Label_0.Text = "ユーザー 最適化中 " & vbCr & "しばらくお待ちください。"
                        frm._Label_0.Refresh()
                        ' Dir$ returns an empty string when the temp folder is absent, so it is
                        ' created first.
                        If Dir$(Act_Path & "temp", FileAttribute.Directory) = "" Then
                            MkDir(Act_Path & "temp")
                        End If
                        ' A leftover temp.mdb is deleted, because the compaction target must not
                        ' already exist.
                        If Len(Dir$(Act_Path & "temp\temp.mdb", FileAttribute.Normal)) <> 0 Then
                            Call DeleteFile(Act_Path & "temp\temp.mdb")
                        End If
                        Application.DoEvents()
                        CompactDatabase(A011, Act_Path & "temp\temp.mdb", Nothing, Nothing, ";PWD=<DATA_PASSWORD>")
                        ' A011 is replaced only if compaction produced the output file. Otherwise
                        ' the uncompacted original stays in place.
                        If Len(Dir$(Act_Path & "temp\temp.mdb", FileAttribute.Normal)) <> 0 Then
                            Call DeleteFile(A011)
                            Rename(Act_Path & "temp\temp.mdb", A011)
                        End If
                        AddLog(0, M000, M001, A011, A012, "", 0, "ctﾕｰｻﾞｰ.mdb  最適化をしました。", "")
                    End If
                End If
            End If

        Catch ex As Exception
            ' Errors from any point, including compaction, land here. Slots 4 and 2 are closed,
            ' the function returns False and M000 becomes -1.
            Call Close_Recordset(4) : Call Close_Database(2)
            AddLog(0, M000, M001, A011, A012, "", 1, "", ex.Message & ex.StackTrace)
            M000 = -1
        End Try
    End Function

    ''' <summary>
    ''' Applies the stages for 27, 28 and 29 in ascending order. Each stage is guarded by the
    ''' version still stored in recordset 4, which is not rewritten here. So a file at 26 goes
    ''' through all three stages, and a file at 28 only through the stage for 29. The stages are not
    ''' transactional: if a later stage throws, changes made by earlier stages remain.
    ''' </summary>
    Public Function Data_Update_C_Sub1(frm As Object, A011 As String, A012 As String, Key As String, LINK As String, ByRef M000 As Integer, ByRef M001 As Integer, A11W As String, ByRef intCompact As Integer) As Boolean

        Data_Update_C_Sub1 = False
        Dim tmp As String = ""
        Dim strField As String = ""
        Dim intPage As Integer = 0

        Try
            If Recordset_Field_Value(4, "I000", False) < 27 Then
                frm._Label_1.Text = "ﾕｰｻﾞｰ(T276) 更新中"
                frm._Label_1.Refresh()

                ' The template CTV.mdb under App_Path is opened in slot 3. It is the source for
                ' the rows copied into T276.
                tmp = App_Path & "CTV.mdb"

                OleDbConnections(3) = OpenDatabase(3, 0, tmp, False, False, ";PWD=<UPDATE_PASSWORD>;")

                ' Walks the user file's table definitions and acts only on T276 and T281; all
                ' other tables are skipped.
                For Each td As Models.dbTableDef In Database_TableDefs(2)
                    Select Case td.TABLE_NAME
                        Case "T276"
                            Recordsets(2) = OpenRecordset(2, 2, td.TABLE_NAME, DAO.RecordsetTypeEnum.dbOpenTable, Nothing, 0)
                            Recordset_Index(2, 0) = "Key00"
                            intPage = 0
                            ' For pages 0 and 1, seeks past the page value and deletes consecutive
                            ' rows while L000 equals the page and L001 is under 10000. For
                            ' example, on page 0 the rows (0,5) and (0,20) are deleted, and
                            ' (0,10000) stops the scan.
                            Do
                                'Recordset Seek
                                Seek_Recordset(2, ">", intPage, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
                                If Recordset_NoMatch(2, False) = False Then
                                    Do Until Recordset_EOF(2)
                                        If Recordset_Field_Value(2, "L000", False) = intPage And Recordset_Field_Value(2, "L001", False) < 10000 Then
                                            Delete_Recordset(2, 0, 0, "")
                                            MoveNext_Recordset(2)
                                        Else
                                            Exit Do
                                        End If
                                    Loop
                                End If

                                intPage = intPage + 1
                            Loop Until intPage > 1

                            ' After the deletions, every row of the template's T276 is appended to
                            ' the user's T276.
                            Recordsets(3) = OpenRecordset(3, 3, td.TABLE_NAME, DAO.RecordsetTypeEnum.dbOpenTable, Nothing, 0)
                            Recordset_Index(3, 0) = "Key00"

                            ' The copy loop runs only when MoveFirst_Recordset returns False.
                            If MoveFirst_Recordset(3) = False Then
                                Do Until Recordset_EOF(3)
                                    Call AddNew_Recordset(2, 0, 0, "")
                                    ' Values are copied by field name, so the user T276 must have
                                    ' every column the template T276 has.
                                    For Each fld As DAO.Field In DaoAccess.Recordset_Fields2(3)
                                        Recordset_Field_Value(2, fld.Name, False) = Recordset_Field_Value(3, fld.Name, False)
                                    Next
                                    Call Update_Recordset(2, 0, 0, "")

                                    MoveNext_Recordset(3)
                                Loop
                            End If

                            Call Close_Recordset(2)
                            Recordsets(2) = Nothing
                            Call Close_Recordset(3)
                            Recordsets(3) = Nothing
                            Exit Select
                        ' For each user T281 row, Data_Update_Cal is called for fields M020 and
                        ' M021 with the template in slot 3 and the user table in slot 2.
                        Case "T281"
                            Recordsets(2) = OpenRecordset(2, 2, td.TABLE_NAME, DAO.RecordsetTypeEnum.dbOpenTable, Nothing, 0)
                            Recordset_Index(2, 0) = "Key00"

                            If MoveFirst_Recordset(2) = False Then
                                Do Until Recordset_EOF(2)
                                    strField = "M020"
                                    Call Data_Update_Cal(3, 2, strField, "階層形式表示ﾚﾍﾞﾙ", "階層形式印刷ﾚﾍﾞﾙ")
                                    strField = "M021"
                                    Call Data_Update_Cal(3, 2, strField, "階層形式表示ﾚﾍﾞﾙ", "階層形式印刷ﾚﾍﾞﾙ")

                                    MoveNext_Recordset(2)
                                Loop
                            End If
                            Call Close_Recordset(2)
                            Recordsets(2) = Nothing

                            'リンクテーブルからT281を削除
                            If Len(LINK) Then
                                ' A non-empty LINK path is opened in slot 4. Table definitions
                                ' named C281 or U281 are deleted there, and the slot is then
                                ' closed.
                                OleDbConnections(4) = OpenDatabase(4, 0, LINK, False, False, ";PWD=<LINK_PASSWORD>;")
                                For Each objLinkTableDef As Models.dbTableDef In Database_TableDefs(4)
                                    If objLinkTableDef.TABLE_NAME = "C281" Or objLinkTableDef.TABLE_NAME = "U281" Then
                                        Delete_TableDef(4, objLinkTableDef.TABLE_NAME)

                                    End If
                                Next objLinkTableDef
                                Call Close_Database(4)
                                OleDbConnections(4) = Nothing
                            End If
                    End Select

                Next td
                Call Close_Database(3)
                OleDbConnections(3) = Nothing

                AddLog(0, M000, M001, A011, A012, "更新=27", 0, "ctﾕｰｻﾞｰ.mdb を更新しました。", "")
            End If

            ' For version 28, T214 and T224 rows whose A006 is "D" or "H" get a single space in
            ' A008. A null A008 or any other value is overwritten, and an A008 that is already a
            ' space is left alone.
            If Recordset_Field_Value(4, "I000", False) < 28 Then
                frm._Label_1.Text = "ﾕｰｻﾞｰ(T214,T224,T254) 更新中"
                frm._Label_1.Refresh()

                tmp = App_Path & "CTV.mdb"

                OleDbConnections(3) = OpenDatabase(3, 0, tmp, False, False, ";PWD=<UPDATE_PASSWORD>;")

                For Each td As Models.dbTableDef In Database_TableDefs(2)
                    If td.TABLE_NAME = "T214" OrElse td.TABLE_NAME = "T224" Then
                        Recordsets(2) = OpenRecordset(2, 2, td.TABLE_NAME, DAO.RecordsetTypeEnum.dbOpenTable, Nothing, 0)
                        Recordset_Index(2, 0) = "Key00"

                        If MoveFirst_Recordset(2) = False Then
                            Do Until Recordset_EOF(2)
                                ' Rows whose A006 is null are skipped before the string
                                ' comparison.
                                If IsDBNull(Recordset_Field_Value(2, "A006", False)) = False Then
                                    Select Case SNull(2, "A006")
                                        Case "D", "H"
                                            If IsDBNull(Recordset_Field_Value(2, "A008", False)) = True Then
                                                Call Edit_Recordset(2, 0, 0, "")
                                                Recordset_Field_Value(2, "A008", False) = " "
                                                Call Update_Recordset(2, 0, 0, "")
                                            Else
                                                If SNull(2, "A008") <> " " Then
                                                    Call Edit_Recordset(2, 0, 0, "")
                                                    Recordset_Field_Value(2, "A008", False) = " "
                                                    Call Update_Recordset(2, 0, 0, "")
                                                End If
                                            End If
                                    End Select
                                End If
                                MoveNext_Recordset(2)
                            Loop
                        End If
                        Call Close_Recordset(2)
                        Recordsets(2) = Nothing
                    End If
                Next td
                Call Close_Database(3)
                OleDbConnections(3) = Nothing

                AddLog(0, M000, M001, A011, A012, "更新=28", 0, "ctﾕｰｻﾞｰ.mdb を更新しました。", "")
            End If

            ' For version 29, T231 rows in Key00 order get the new M014 value until a row with
            ' L000 = 100000 is reached. For example, with rows at L000 1, 2 and 100000, only the
            ' first two change.
            If Recordset_Field_Value(4, "I000", False) < 29 Then
                frm._Label_1.Text = "ﾕｰｻﾞｰ(T231) 更新中"
                frm._Label_1.Refresh()

                For Each td As Models.dbTableDef In Database_TableDefs(2)
                    If td.TABLE_NAME = "T231" Then
                        Recordsets(2) = OpenRecordset(2, 2, td.TABLE_NAME, DAO.RecordsetTypeEnum.dbOpenTable, Nothing, 0)
                        Recordset_Index(2, 0) = "Key00"
                        If MoveFirst_Recordset(2) = False Then
                            Do Until Recordset_EOF(2)
                                If Recordset_Field_Value(2, "L000", False) = 100000 Then
                                    Exit Do
                                End If
                                Call Edit_Recordset(2, 0, 0, "")
                                Recordset_Field_Value(2, "M014", False) = "あり_1ヶ月以上"
                                Call Update_Recordset(2, 0, 0, "")
                                MoveNext_Recordset(2)
                            Loop
                        End If
                        Call Close_Recordset(2)
                        Recordsets(2) = Nothing
                    End If
                Next td
                AddLog(0, M000, M001, A011, A012, "更新=29", 0, "ctﾕｰｻﾞｰ.mdb を更新しました。", "")
            End If


            ' Reached only when no stage threw an exception. The caller, not this method, records
            ' the final version.
            Data_Update_C_Sub1 = True

        Catch ex As Exception
            ' Closes every slot this method may have opened. Slots 4 and 2 (connection 2 and
            ' recordset 4) stay open for the caller to close.
            Call Close_Recordset(2) : Call Close_Recordset(3) : Call Close_Database(3) : Call Close_Database(4)
            AddLog(0, M000, M001, A011, A012, "", 1, "", ex.Message & ex.StackTrace)
            M000 = -1
        End Try
    End Function

End Module
