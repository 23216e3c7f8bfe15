' Upgrades two Access data files, a design-document file and a standard file, to fixed target
' versions kept in field I000 of the row whose Key00 matches a key. Data_Update_B walks table S000
' of CTsys.mdb and, for each T154 row, works out the standard file path and key and hands them to
' Data_Update_B_Sub. Each *_Sub function opens the target in connection slot 2 with recordset slot
' 4 left on the key row. It refuses versions below a floor, calls a step helper that reads that
' same recordset, writes the new version back and closes both slots. When the helper asks for it,
' it then compacts the file through temp\temp.mdb. Connection slots 1 (CTsys.mdb), 2 (target), 3
' (CTV.mdb) and 4 (linked file) are shared globals, so these routines cannot be nested or
' interleaved without overwriting each other's slots.
Option Strict Off
Option Explicit On

Partial Module ModuB


#Region "設計書データベース"


    ''' <summary>
    ''' Brings design-document file A011 up to version 26 for the row with Key00 = Key: versions 23
    ''' to 25 are upgraded, below 23 is logged and refused, and 26 or more is left alone. An empty
    ''' A011 or a missing file returns without logging. M000 is set to -1 on each failure path,
    ''' while M001 and A012 only flow into AddLog.
    ''' </summary>
    Public Function Data_Update_A_Sub(ByVal frm As Object, ByVal A011 As String, ByVal A012 As String, ByVal Key As String, ByVal LINK As String, ByRef M000 As Integer, ByRef M001 As Integer) As Boolean

        Data_Update_A_Sub = False

        ' Target version written to I000 after a successful upgrade, and also the bound that
        ' decides whether an upgrade runs at all.
        Dim vbVersion As Integer = 26

        Dim strPath As String = ""

        ' Receives the compact request from Data_Update_A_Sub1: that parameter is a ByRef Integer,
        ' so with Option Strict Off the -1 it sets is copied back here converted to True.
        Dim blnOptimization As Boolean = False

        Try
            If 0 < Len(A011) Then

                If FileExist(A011) = False Then
                    Exit Function

                End If

                OleDbConnections(2) = OpenDatabase(2, 0, A011, False, False, ";PWD=<DATA_PASSWORD>;")

                Recordsets(4) = OpenRecordset(4, 2, "data", 0, Nothing, 0)

                ' Seek below matches on the Key00 index, so the index must be selected first.
                Recordset_Index(4, 0) = "Key00"

                '更新先
                Seek_Recordset(4, "=", Key, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)

                If Recordset_NoMatch(4, False) = False Then

                    ' Floor check: for example I000 = 22 is refused here, while 23 passes on to
                    ' the upgrade.
                    If Recordset_Field_Value(4, "I000", False) < 23 Then
                        'S03/03追加
                        AddLog(0, M000, M001, A011, A012, "更新=" + Recordset_Field_Value(4, "I000", False).ToString, 1, "ct設計書.mdb のバージョンが古いです。", "バージョンアップ出来ません。")
                        M000 = -1
                        ' Early exits through EXIT_SUB close the slots but skip the Nothing
                        ' assignments and the compaction further down.
                        Close_Recordset(4) : Close_Database(2)
                        GoTo EXIT_SUB
                    End If

                    ' Example: I000 = 24 runs the upgrade and ends at 26, while 26 skips
                    ' everything. The step helper reads I000 from Recordsets(4) itself, so the
                    ' record must still be positioned on the key row when it is called.
                    If Recordset_Field_Value(4, "I000", False) < vbVersion Then

                        ' Backup is chosen by the command line: exactly "U" backs up with mode 0,
                        ' and anything starting with "M" takes no backup here. Anything starting
                        ' with "K" uses mode 1, and any other value warns the user, backs up with
                        ' mode -1 and table name "data", then confirms.
                        If Command() = "U" Then
                            '条件指定でバックアップする
                            strPath = A011
                            Call Backup(frm, M000, M001, strPath, 0, "")

                        ElseIf Left(Command(), 1) = "M" Then
                            '1.メイン　2.準備をチェックの後されたバックアップ
                            '--------------------------------------------------

                        ElseIf Left(Command(), 1) = "K" Then
                            strPath = A011
                            Call Backup(frm, M000, M001, strPath, 1, "")

                        Else
                            'フル　ver.2日以前
                            Beep()
                            MessageBox.Show("設計書ﾃﾞｰﾀをﾊﾞｰｼﾞｮﾝｱｯﾌﾟする前にﾊﾞｯｸｱｯﾌﾟを必ずしてください。", "確認", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)

                            strPath = A011
                            Call Backup(frm, M000, M001, strPath, -1, "data")
                            '終了
                            Beep()
                            MessageBox.Show("設計書ﾃﾞｰﾀのﾊﾞｯｸｱｯﾌﾟが完了しました。", "確認", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
                        End If
                        '全体
                        If Data_Update_A_Sub1(frm, A011, A012, Key, LINK, M000, M001, blnOptimization) = False Then
                            AddLog(0, M000, M001, A011, A012, "", 1, "ct設計書.mdb をバージョンアップ出来ませんでした。", "")
                            M000 = -1
                            Close_Recordset(4) : Close_Database(2)
                            GoTo EXIT_SUB
                        Else

                            If blnOptimization = True Then
                                AddLog(0, M000, M001, A011, A012, "バージョン=" + CStr(vbVersion), 0, "ct設計書.mdb を更新しました。（最適化処理が必要）", "")
                            Else
                                AddLog(0, M000, M001, A011, A012, "バージョン=" + CStr(vbVersion), 0, "ct設計書.mdb を更新しました。", "")
                            End If

                            ' The new version is written only after the steps succeed, so a failed
                            ' run leaves I000 unchanged and the upgrade is tried again next time.
                            Edit_Recordset(4, 0, 0, "")

                            Recordset_Field_Value(4, "I000", False) = vbVersion

                            Update_Recordset(4, 0, 0, "")

                        End If

                    End If


                Else
                    AddLog(0, M000, M001, A011, A012, "", 1, "", Key & " がありません。")
                    M000 = -1
                End If

                ' Both slots are released before compaction, because CompactDatabase needs the
                ' file not held open by this connection.
                Close_Recordset(4)
                Recordsets(4) = Nothing
                Close_Database(2)
                OleDbConnections(2) = Nothing


                If blnOptimization = True Then
                    frm._Label_0.Text = "設計書 最適化中 " & vbCr & "しばらくお待ちください。"
                    frm._Label_0.Refresh()

                    ' The temp folder is created under Act_Path on demand and any leftover
                    ' temp.mdb is removed, since compacting cannot write over an existing
                    ' destination file.
                    If Dir$(Act_Path & "temp", vbDirectory) = "" Then
                        MkDir(Act_Path & "temp")
                    End If
                    If Len(Dir$(Act_Path & "temp\temp.mdb", vbNormal)) <> 0 Then
                        DeleteFile(Act_Path & "temp\temp.mdb")
                    End If

                    ' Lets the label change above repaint before the blocking compaction.
                    Application.DoEvents()

                    CompactDatabase(A011, Act_Path & "temp\temp.mdb", Nothing, Nothing, ";PWD=<DATA_PASSWORD>")
                    ' The original is replaced only when the compacted copy exists; otherwise A011
                    ' is left as it was.
                    If Len(Dir$(Act_Path & "temp\temp.mdb", vbNormal)) <> 0 Then
                        DeleteFile(A011)
                        Rename(Act_Path & "temp\temp.mdb", A011)
                    End If
                    AddLog(0, M000, M001, A011, A012, "", 0, "ct設計書.mdb  最適化をしました。", "")

                End If

            End If

        Catch ex As Exception
            Close_Recordset(4) : Close_Database(2)
            ' Any exception, including one during backup or compaction, ends with slots 4 and 2
            ' closed, the message logged and M000 = -1.
            AddLog(0, M000, M001, A011, A012, "", 1, "", Err.Description)
            M000 = -1
        End Try

EXIT_SUB:
        Exit Function
    End Function

    ''' <summary>
    ''' Scans every row of S000 in CTsys.mdb and updates the standard file for each row whose A000
    ''' is T154. blnHyo2 redirects each update to a sibling file whose name carries a trailing 2.
    ''' Errors are logged here but M000 is not set.
    ''' </summary>
    Public Sub Data_Update_B(ByVal frm As Object, ByRef M000 As Integer, ByRef M001 As Integer, Optional ByVal blnHyo2 As Boolean = False)
        Dim strGlobalDb As String = ""

        Dim stringKey As String = ""
        Dim stringA011 As String = ""
        Dim stringA000 As String = ""
        Dim stringA012 As String = ""
        Dim strLINK As String = ""
        Dim strFolder As String = ""
        Dim strFile As String = ""
        '-----------

        Try
            strGlobalDb = Act_Path & "CTsys.mdb"

            OleDbConnections(1) = OpenDatabase(1, 0, strGlobalDb, False, False, ";PWD=<SYS_PASSWORD>;")

            Recordsets(1) = OpenRecordset(1, 1, "S000", 0, Nothing, 0)

            Recordset_Index(1, 0) = "Key00"

            If MoveFirst_Recordset(1) = False Then
                ' LINK is taken from the first row's A011 only when strKub is empty; otherwise an
                ' empty LINK is passed on.
                If Len(strKub) = 0 Then
                    'フル
                    strLINK = SNull(1, "A011")
                End If
                Do Until Recordset_EOF(1)

                    stringA000 = Recordset_Field_Value(1, "A000", False)
                    If stringA000 = "T154" Then
                        ' With strKub = "datb" the file comes from strDat, the key from strKey
                        ' (falling back to 基本_標準 when strKey is empty), and A012 is the literal
                        ' T154. Otherwise the file and A012 come from the current row and the key
                        ' is fixed.
                        If strKub = "datb" Then
                            'データファイル名
                            stringA011 = strDat

                            If Len(strKey) <> 0 Then
                                stringKey = strKey
                            Else
                                stringKey = "基本_標準"
                            End If
                            stringA012 = stringA000
                        Else
                            stringA011 = SNull(1, "A011")
                            stringKey = "基本_標準"
                            stringA012 = SNull(1, "A012")
                        End If

                        If blnHyo2 Then
                            strFolder = stringA011
                            ' When the path helper returns 0, the file part is cut at its first
                            ' dot: for example a file part sample.mdb in folder D gives
                            ' D\sample2.mdb. A non-zero result clears the path, which makes the
                            ' sub-call return at once.
                            If FileSystemObject("Path", strFolder, strFile) = 0 Then
                                If InStr(1, strFile, ".") > 0 Then
                                    strFile = Left(strFile, InStr(1, strFile, ".") - 1)
                                End If
                                stringA011 = strFolder & "\" & strFile & "2.mdb"
                            Else
                                stringA011 = ""
                            End If

                        End If
                        Data_Update_B_Sub(frm, stringA011, stringA012, stringKey, strLINK, M000, M001)

                    End If

                    MoveNext_Recordset(1)

                Loop
            End If

            Close_Recordset(1)

            Recordsets(1) = Nothing

            Close_Database(1)
            OleDbConnections(1) = Nothing

        Catch ex As Exception
            Close_Recordset(1) : Close_Database(1)
            ' The exception message is logged with the current row's file and A012, and the loop
            ' stops at that row.
            AddLog(0, M000, M001, stringA011, stringA012, "", 1, "", ex.Message)
        End Try

    End Sub

#Region "標準データベース"

    ''' <summary>
    ''' Same flow as Data_Update_A_Sub for the standard file, with no backup step: versions 35 to 37
    ''' are raised to 38 and below 35 is refused. Returns True only when an upgrade was applied and
    ''' I000 rewritten.
    ''' </summary>
    Public Function Data_Update_B_Sub(ByVal frm As Object, ByVal A011 As String, ByVal A012 As String, ByVal Key As String, ByVal LINK As String, ByRef M000 As Integer, ByRef M001 As Integer) As Boolean

        Data_Update_B_Sub = False

        Dim vbVersion As Integer = 38

        ' Filled in by Data_Update_B_Sub1; -1 requests compaction once the file is closed.
        Dim intFlg As Integer = 0

        Try
            If 0 < Len(A011) Then

                If FileExist(A011) = False Then
                    Exit Function

                End If

                OleDbConnections(2) = OpenDatabase(2, 0, A011, False, False, ";PWD=<STANDARD_PASSWORD>;")

                Recordsets(4) = OpenRecordset(4, 2, "data", 0, Nothing, 0)

                Recordset_Index(4, 0) = "Key00"

                '更新先
                Seek_Recordset(4, "=", Key, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)

                If Recordset_NoMatch(4, False) = False Then

                    ' Example: I000 = 34 is refused; 35, 36 or 37 go through the step helper; 38
                    ' or more does nothing and returns False.
                    If Recordset_Field_Value(4, "I000", False) < 35 Then
                        'S03/03追加
                        AddLog(0, M000, M001, A011, A012, "更新=" + Recordset_Field_Value(4, "I000", False).ToString, 1, "ct標準.mdb のバージョンが古いです。", "バージョンアップ出来ません。")
                        M000 = -1
                        Close_Recordset(4) : Close_Database(2)
                        GoTo EXIT_SUB
                    End If

                    If Recordset_Field_Value(4, "I000", False) < vbVersion Then

                        If Data_Update_B_Sub1(frm, A011, A012, Key, LINK, M000, M001, intFlg) = False Then
                            AddLog(0, M000, M001, A011, A012, "", 1, "ct標準.mdb をバージョンアップ出来ませんでした。", "")
                            M000 = -1
                            Close_Recordset(4) : Close_Database(2)
                            GoTo EXIT_SUB
                        Else

                            AddLog(0, M000, M001, A011, A012, "バージョン=" + CStr(vbVersion), 0, "ct標準.mdb を更新しました。", "")

                            Edit_Recordset(4, 0, 0, "")

                            Recordset_Field_Value(4, "I000", False) = vbVersion

                            Update_Recordset(4, 0, 0, "")

                            Data_Update_B_Sub = True

                        End If

                    End If


                Else
                    AddLog(0, M000, M001, A011, A012, "", 1, "", Key & " がありません。")
                    M000 = -1
                End If

                ' Closes the target before compaction, which needs the file free.
                Close_Recordset(4)
                Recordsets(4) = Nothing
                Close_Database(2)
                OleDbConnections(2) = Nothing


                If intFlg = -1 Then
                    frm._Label_0.Text = "標準 最適化中 " & vbCr & "しばらくお待ちください。"
                    frm._Label_0.Refresh()

                    If Dir$(Act_Path & "temp", vbDirectory) = "" Then
                        MkDir(Act_Path & "temp")
                    End If
                    If Len(Dir$(Act_Path & "temp\temp.mdb", vbNormal)) <> 0 Then
                        DeleteFile(Act_Path & "temp\temp.mdb")
                    End If


                    Application.DoEvents()

                    ' Compacts into the temp copy, then swaps it in only if it was produced.
                    CompactDatabase(A011, Act_Path & "temp\temp.mdb", Nothing, Nothing, ";PWD=<STANDARD_PASSWORD>")
                    If Len(Dir$(Act_Path & "temp\temp.mdb", vbNormal)) <> 0 Then
                        DeleteFile(A011)
                        Rename(Act_Path & "temp\temp.mdb", A011)
                    End If
                    AddLog(0, M000, M001, A011, A012, "", 0, "ct標準.mdb  最適化をしました。", "")

                End If

            End If

        Catch ex As Exception
            Close_Recordset(4) : Close_Database(2)
            AddLog(0, M000, M001, A011, A012, "", 1, "", ex.Message)
            M000 = -1
        End Try

EXIT_SUB:
        Exit Function

    End Function

#End Region


    ''' <summary>
    ''' Applies the design-document steps in version order, each guarded by I000 read from
    ''' Recordsets(4), which the caller leaves on the key row and updates only afterwards. Returns
    ''' True when the steps finish, and sets intCompact to -1 when the version-24 step ran.
    ''' </summary>
    Public Function Data_Update_A_Sub1(ByVal frm As Object, ByVal A011 As String, ByVal A012 As String, _
   ByVal Key As String, ByVal LINK As String, ByRef M000 As Integer, ByRef M001 As Integer, ByRef intCompact As Integer) As Boolean

        Data_Update_A_Sub1 = False

        Dim strSysPath As String = ""

        Try

            ' Version-24 step: in table T041 of the target, drop field E010 if CTV.mdb's T041 also
            ' lists E010, then delete tables C041 and U041 from the linked file.
            If Recordset_Field_Value(4, "I000", False) < 24 Then

                frm._Label_1.Text = "設計書(T041) 更新中"
                frm._Label_1.Refresh()


                strSysPath = App_Path & "CTV.mdb"

                Check_ldb(strSysPath)
                OleDbConnections(3) = OpenDatabase(3, 0, strSysPath, False, False, ";PWD=<UPDATE_PASSWORD>;")

                ' CTV.mdb in slot 3 serves as the reference: only field names found in its T041
                ' are looked up in the target's T041.
                For Each t2TableDef In Database_TableDefs(2)
                    Select Case t2TableDef.TABLE_NAME
                        Case "T041"

                            'FieldsのE010(文字列（長いテキスト)を削除

                            For Each t3Fields As DAO.Field In DaoAccess.TableDefs_Fields(3, t2TableDef.TABLE_NAME)

                                Select Case t3Fields.Name

                                    Case "E010"  '>=23で追加

                                        For Each t2Fields As DAO.Field In DaoAccess.TableDefs_Fields(2, t2TableDef.TABLE_NAME)

                                            ' Matching by name means nothing is removed when the
                                            ' target's T041 has no E010.
                                            If t2Fields.Name = t3Fields.Name Then
                                                Delete_Fields(2, t2TableDef.TABLE_NAME, t2Fields.Name)
                                            End If

                                        Next

                                End Select

                            Next

                            'ﾘﾝｸされている過去テーブル「C041,U041」を削除

                            If Len(LINK) <> 0 Then
                                OleDbConnections(4) = OpenDatabase(4, 0, LINK, False, False, ";PWD=<LINK_PASSWORD>;")

                                ' Runs only when LINK names a file, and removes only the C041 and
                                ' U041 table definitions from it.
                                For Each objLinkTableDef In Database_TableDefs(4)
                                    If objLinkTableDef.TABLE_NAME = "C041" Or objLinkTableDef.TABLE_NAME = "U041" Then
                                        Delete_TableDef(4, objLinkTableDef.TABLE_NAME)
                                    End If
                                Next
                                Close_Database(4)
                                OleDbConnections(4) = Nothing
                            End If

                    End Select

                Next
                Close_Database(3)
                OleDbConnections(3) = Nothing
                ' Set whenever this step runs, even if no T041 table was found, because dropped
                ' fields leave space that only compaction reclaims.
                intCompact = -1

                AddLog(0, M000, M001, A011, A012, "更新=24", 0, "ct設計書.mdb を更新しました。", "")

            End If

            If Recordset_Field_Value(4, "I000", False) < 25 Then
                'V3 ct設計書　SFCkyokeiテーブル物理名(M043→Z043)
            End If

            If Recordset_Field_Value(4, "I000", False) < 26 Then
                'V3は、１行毎に、作成日時、編集日時、操作者の情報を設けました。
                'V3 ct設計書　　処理追跡の追加
            End If

            Data_Update_A_Sub1 = True

        Catch ex As Exception
            ' On failure slots 3 and 4 are closed, slot 2 and the recordset are left to the
            ' caller, and the result stays False.
            Close_Database(3) : Close_Database(4)
            AddLog(0, M000, M001, A011, A012, "", 1, "", ex.Message)
            M000 = -1
        End Try

    End Function


#End Region



End Module
