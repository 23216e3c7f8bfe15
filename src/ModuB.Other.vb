' Upgrades data files listed in the system database's S000 table to a fixed version number kept in
' each file's data table. Data_Update_E opens CTsys.mdb in connection slot 1, walks S000 in Key00
' order and, for every row whose A000 is "T400", passes a path, a label and a lookup key to
' Data_Update_E_Sub. Data_Update_E_Sub opens that file in connection slot 2 and finds the key's
' record. It backs the file up according to the command line, runs Data_Update_E_Sub1 and then
' Data_Update_E_Sub2, and only after both succeed writes the new version into I000. Failures in
' the per-file step are logged through AddLog and also flagged by setting the ByRef M000 to -1.
Option Strict Off
Option Explicit On

Partial Public Module ModuB
    
	
	'----------------------------------------------------------
	' バージョンアップ（その他データ ctT)
	'----------------------------------------------------------
	''' <summary>
	''' Walks every S000 row and upgrades the file of each row whose A000 is "T400". When strKub is
	''' "date", the path comes from strDat and the key from strKey (default "その他") instead of the
	''' row's A011.
	''' </summary>
	Public Sub Data_Update_E(ByVal frm As Object, ByRef M000 As Integer, ByRef M001 As Integer)
		Dim A000, A011, A012, keys, dbPath As String
		'----------------------------------------------------------
		' DBオープン
		'----------------------------------------------------------
		keys = ""
		dbPath = ""
		A000 = ""
		A011 = ""
		A012 = ""
		Try
			dbPath = Act_Path & "CTsys.mdb"
			' Slot 1 stays open for the whole loop, while the per-file step uses connection slot 2
			' and recordset 4, so both databases are open at once without sharing handles.
			OleDbConnections(1) = OpenDatabase(1, 0, dbPath, False, False, ";PWD=<SYS_DB_PASSWORD>;")

			Recordsets(1) = OpenRecordset(1, 1, "S000", 0, Nothing, 0)   '---抽出
            Recordset_Index(1, 0) = "Key00"
			' The loop body is entered only when MoveFirst_Recordset returns False; any other
			' result closes the table straight away with no rows processed.
			If MoveFirst_Recordset(1) = False Then

				Do Until Recordset_EOF(1) = True

					A000 = CType(Recordset_Field_Value(1, "A000", False), String)
					Select Case A000

						Case "T400" 'その他ﾃﾞｰﾀ
							' In single-file mode the path and key come from strDat and strKey
							' rather than from the row, and A012 becomes "T400" itself; the call
							' is still made once for each matching row.
							If strKub = "date" Then '単一ファイル指定の場合
								A011 = strDat
								If Len(strKey) <> 0 Then
                                    keys = strKey
                                Else
                                    keys = "その他"
								End If
								A012 = A000
							Else
								A011 = CStr(SNull(1, "A011"))
                                keys = "その他"
								A012 = CStr(SNull(1, "A012"))
							End If

                            ' The Boolean result is not checked here, so a failed upgrade shows up
                            ' only in the log and in M000.
                            Call Data_Update_E_Sub(frm, A011, A012, keys, M000, M001)
					End Select

					Call MoveNext_Recordset(1)
				Loop


			End If

			'----------------------------------------------------------
			' DBクローズ
			'----------------------------------------------------------
			Call Close_Recordset(1)
			Recordsets(1) = Nothing
			Call Close_Database(1)
			OleDbConnections(1) = Nothing

		Catch ex As Exception
			' A011 and A012 are declared before Try, so this logs those of the last T400 row
			' reached, or empty strings if the failure came before any.
			Call Close_Recordset(1) : Call Close_Database(1)
			AddLog(0, M000, M001, A011, A012, "", 1, "", ex.Message & ex.StackTrace)

		End Try
	End Sub

    Public Function Data_Update_E_Sub(ByVal frm As Object, ByVal A011 As String, ByVal A012 As String, ByVal Key As String, ByRef M000 As Integer, ByRef M001 As Integer) As Boolean

        Dim result As Boolean = False
        ' This value is written to I000 on success, and a file whose I000 is already at or above
        ' it is left untouched.
        Dim now_v As Integer = 291 'その他DB(73

        Dim backup_filename As String

        backup_filename = ""

        Try
            ' An empty path or a missing file falls through with no log, M000 unchanged and a
            ' False result.
            If Len(A011) > 0 Then
                If FileExist(A011) Then

                    OleDbConnections(2) = OpenDatabase(2, 0, A011, False, False, ";PWD=<DATA_DB_PASSWORD>;")
                    Recordsets(4) = OpenRecordset(4, 2, "data", 0, Nothing, 0) 'data

                    Recordset_Index(4, 0) = "Key00"
                    ' Seeks the data table on index Key00 for the exact key; the version lives in
                    ' field I000 of that one record.
                    Seek_Recordset(4, "=", Key, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
                    '-------------------------------------------------------------------------
                    ' 一致するデータでないならば抜ける
                    '-------------------------------------------------------------------------
                    If Recordset_NoMatch(4, False) = False Then
                        ' Files below 179 are refused outright with no backup. For example, I000 =
                        ' 200 passes this check and is below 291, so it is backed up, upgraded and
                        ' set to 291. I000 = 291 skips everything and returns False without
                        ' logging.
                        If Recordset_Field_Value(4, "I000", False) < 179 Then
                            Call AddLog(0, M000, M001, A011, A012, "更新=" & Recordset_Field_Value(4, "I000", False).ToString, 1, "ctその他.mdb のバージョンが古いです。", "バージョンアップ出来ません。")
                            M000 = -1
                            Call Close_Recordset(4) : Call Close_Database(2)
                            Exit Function
                        End If

                        '-------------------------------------------------------------------------
                        ' 現在の更新バージョンのほうが高いならば更新しない
                        '-------------------------------------------------------------------------
                        If Recordset_Field_Value(4, "I000", False) < now_v Then

                            ' Command() is the process command line: "U" backs up without prompts,
                            ' anything starting with "M" skips the backup, and every other value
                            ' wraps an interactive backup in two message boxes.
                            If Command() = "U" Then
                                backup_filename = A011
                                Backup(frm, M000, M001, backup_filename, 0, "")
                            ElseIf Left(Command(), 1) <> "M" Then
                                ' バージョンアップする場合のバックアップ処理
                                Beep()
                                MessageBox.Show("その他ﾃﾞｰﾀをﾊﾞｰｼﾞｮﾝｱｯﾌﾟする前にﾊﾞｯｸｱｯﾌﾟを必ずしてください。", "確認", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)

                                backup_filename = A011
                                Backup(frm, M000, M001, backup_filename, True, "")

                                Beep()
                                MessageBox.Show("その他ﾃﾞｰﾀのﾊﾞｯｸｱｯﾌﾟが完了しました。", "確認", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
                            End If

                            ' Sub2 runs only after Sub1 succeeds, and on either failure I000 is
                            ' not rewritten, so it stays below now_v.
                            If Data_Update_E_Sub1(frm, A011, A012, Key, M000, M001) = False Then
                                Call AddLog(0, M000, M001, A011, A012, "", 1, "ctその他.mdb をバージョンアップ出来ませんでした。", "")
                                M000 = -1
                                Call Close_Recordset(4) : Call Close_Database(2)
                                Exit Function
                            End If

                            If Data_Update_E_Sub2(frm, A011, A012, Key, M000, M001) = False Then
                                Call AddLog(0, M000, M001, A011, A012, "", 1, "ctその他.mdb をバージョンアップ出来ませんでした。", "")
                                M000 = -1
                                Call Close_Recordset(4) : Call Close_Database(2)
                                Exit Function
                            End If

                            'バージョンをセット
                            Call AddLog(0, M000, M001, A011, A012, "バージョン=" & now_v, 0, "ctその他.mdb を更新しました。", "")

                            ' Edits the record located by the Seek above and writes now_v into its
                            ' I000 field.
                            Call Edit_Recordset(4, 0, 0, "")
                            Recordset_Field_Value(4, "I000", False) = now_v
                            Call Update_Recordset(4, 0, 0, "")

                            result = True
                        End If

                    Else
                        Call AddLog(0, M000, M001, A011, A012, "", 1, "", Key & " がありません。")
                        M000 = -1
                    End If

                    '----------------------------------------------------------
                    ' DBクローズ
                    '----------------------------------------------------------
                    Call Close_Recordset(4)
                    Recordsets(4) = Nothing
                    Call Close_Database(2)
                    OleDbConnections(2) = Nothing

                End If
            End If

        Catch ex As Exception
            ' The Exit Function paths above close recordset 4 and connection 2 themselves, because
            ' they bypass the close block below.
            Call Close_Recordset(4) : Call Close_Database(2)
            Call AddLog(0, M000, M001, A011, A012, "", 1, "", ex.Message & ex.StackTrace)
            M000 = -1
        End Try

        Return result
    End Function



End Module
