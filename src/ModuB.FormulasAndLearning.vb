Option Strict Off
Option Explicit On

Partial Public Module ModuB

#Region "更新処理"
    '2002.08.31　追加
    Public Sub Data_Update_Cal(ByVal Mode As Integer, ByVal In0 As Integer, ByVal strFie As String, ByVal strBWord As String, ByVal strAWord As String)
        ' Each mode rewrites the text of field strFie in the current row of recordset In0, and
        ' writes it back only when its pattern was found. Mode 0 renames the 明細備考1–4 extraction
        ' calls to 明細予備情報1–4, mode 1 adds the 'ｺｰﾄﾞ_編集' argument to those calls, mode 2 puts 経費
        ' before 明細ﾕｰｻﾞｰ集計(, and mode 3 replaces every strBWord with strAWord. Only mode 3 reads
        ' strBWord and strAWord. A DBNull field is never read or written, and the caller must have
        ' In0 positioned on the row.
        Dim strFieValue As String = ""      'フィールドの値
        Dim strBfr As String = ""           '変換前文字列
        ' strAft collects the finished part of the text in modes 2 and 3. In those modes the
        ' consumed input is cut off the front rather than searched again.
        Dim strAft As String = ""           '変換後文字列
        ' strExt holds the text that follows the current match in modes 0 and 1.
        Dim strExt As String = ""           '残り文字列
        ' FlgChg is set only when some pattern was found. It alone decides whether modes 0, 1 and
        ' 3 open the row for editing.
        Dim FlgChg As Boolean = False
        '----------<処理選択>----------
        Select Case Mode
            ' The four blocks below run one after another on the same strFieValue. A field that
            ' mentions several of 明細備考1 to 4 therefore has all of them renamed and is written
            ' once.
            Case 0
                '------------------------------------------------------------------
                '計算式の編集
                '------------------------------------------------------------------
                'ﾌｨｰﾙﾄﾞの値の取得
                If Not IsDBNull(Recordset_Field_Value(In0, strFie, False)) Then
                    strFieValue = SNull(In0, strFie)
                    FlgChg = False
                    ' The match is an exact character comparison. Full-width and half-width
                    ' katakana forms of the same word do not match.
                    If InStr(1, strFieValue, "取り出し(明細備考1, 'ｺｰﾄﾞ')") > 0 Then
                        '一つのフィールドが複数回処理の場合があります。
                        Do Until InStr(1, strFieValue, "取り出し(明細備考1, 'ｺｰﾄﾞ')") = 0
                            ' Each pass splits the value around the first match and joins it again
                            ' with the new name. Example: "A取り出し(明細備考1, 'ｺｰﾄﾞ')B" gives strBfr "A"
                            ' and strExt "B", so the value becomes "A取り出し(明細予備情報1, 'ｺｰﾄﾞ')B". The
                            ' loop ends because the new text does not contain the searched text.
                            strBfr = Left(strFieValue, InStr(1, strFieValue, "取り出し(明細備考1, 'ｺｰﾄﾞ')") - 1)
                            ' The 19 is the length of the search text "取り出し(明細備考1, 'ｺｰﾄﾞ')", so
                            ' strExt starts just after the match. The same 19 fits all four 明細備考N
                            ' patterns. If a pattern is changed, this offset must be changed with
                            ' it.
                            strExt = Mid(strFieValue, InStr(1, strFieValue, "取り出し(明細備考1, 'ｺｰﾄﾞ')") + 19)
                            strFieValue = strBfr & "取り出し(明細予備情報1, 'ｺｰﾄﾞ')" & strExt
                        Loop
                        ' FlgChg is not cleared again within a mode, so a match in any one of the
                        ' four blocks is enough to cause the write.
                        FlgChg = True
                    End If
                    If InStr(1, strFieValue, "取り出し(明細備考2, 'ｺｰﾄﾞ')") > 0 Then
                        '一つのフィールドが複数回処理の場合があります。
                        Do Until InStr(1, strFieValue, "取り出し(明細備考2, 'ｺｰﾄﾞ')") = 0
                            strBfr = Left(strFieValue, InStr(1, strFieValue, "取り出し(明細備考2, 'ｺｰﾄﾞ')") - 1)
                            strExt = Mid(strFieValue, InStr(1, strFieValue, "取り出し(明細備考2, 'ｺｰﾄﾞ')") + 19)
                            strFieValue = strBfr & "取り出し(明細予備情報2, 'ｺｰﾄﾞ')" & strExt
                        Loop
                        FlgChg = True
                    End If
                    If InStr(1, strFieValue, "取り出し(明細備考3, 'ｺｰﾄﾞ')") > 0 Then
                        '一つのフィールドが複数回処理の場合があります。
                        Do Until InStr(1, strFieValue, "取り出し(明細備考3, 'ｺｰﾄﾞ')") = 0
                            strBfr = Left(strFieValue, InStr(1, strFieValue, "取り出し(明細備考3, 'ｺｰﾄﾞ')") - 1)
                            strExt = Mid(strFieValue, InStr(1, strFieValue, "取り出し(明細備考3, 'ｺｰﾄﾞ')") + 19)
                            strFieValue = strBfr & "取り出し(明細予備情報3, 'ｺｰﾄﾞ')" & strExt
                        Loop
                        FlgChg = True
                    End If
                    If InStr(1, strFieValue, "取り出し(明細備考4, 'ｺｰﾄﾞ')") > 0 Then
                        '一つのフィールドが複数回処理の場合があります。
                        Do Until InStr(1, strFieValue, "取り出し(明細備考4, 'ｺｰﾄﾞ')") = 0
                            strBfr = Left(strFieValue, InStr(1, strFieValue, "取り出し(明細備考4, 'ｺｰﾄﾞ')") - 1)
                            strExt = Mid(strFieValue, InStr(1, strFieValue, "取り出し(明細備考4, 'ｺｰﾄﾞ')") + 19)
                            strFieValue = strBfr & "取り出し(明細予備情報4, 'ｺｰﾄﾞ')" & strExt
                        Loop
                        FlgChg = True
                    End If
                    'データの更新
                    If FlgChg Then
                        ' Every mode that writes uses the same order: Edit_Recordset, then the
                        ' assignment, then Update_Recordset. Only the one field strFie is
                        ' assigned.
                        Edit_Recordset(In0, 0, 0, "")
                        'フィールドの書き込み
                        Recordset_Field_Value(In0, strFie, False) = strFieValue
                        Update_Recordset(In0, 0, 0, "")
                    End If
                End If
            ' Mode 1 matches the text that mode 0 produces. Example chain: "取り出し(明細備考2, 'ｺｰﾄﾞ')"
            ' becomes "取り出し(明細予備情報2, 'ｺｰﾄﾞ')" in mode 0, then "取り出し(明細予備情報2, 'ｺｰﾄﾞ_編集', 'ｺｰﾄﾞ')"
            ' in mode 1.
            Case 1
                '------------------------------------------------------------------
                '計算式の編集
                '------------------------------------------------------------------
                'ﾌｨｰﾙﾄﾞの値の取得
                If Not IsDBNull(Recordset_Field_Value(In0, strFie, False)) Then
                    strFieValue = SNull(In0, strFie)
                    FlgChg = False
                    If InStr(1, strFieValue, "取り出し(明細予備情報1, 'ｺｰﾄﾞ')") > 0 Then
                        '一つのフィールドが複数回処理の場合があります。
                        Do Until InStr(1, strFieValue, "取り出し(明細予備情報1, 'ｺｰﾄﾞ')") = 0
                            strBfr = Left(strFieValue, InStr(1, strFieValue, "取り出し(明細予備情報1, 'ｺｰﾄﾞ')") - 1)
                            ' The 21 is the length of "取り出し(明細予備情報1, 'ｺｰﾄﾞ')": the 7 characters of
                            ' 明細予備情報1 plus the 14 characters of the surrounding text. These
                            ' patterns match exactly the text that mode 0 writes.
                            strExt = Mid(strFieValue, InStr(1, strFieValue, "取り出し(明細予備情報1, 'ｺｰﾄﾞ')") + 21)
                            ' The replacement cannot match again, because in it 'ｺｰﾄﾞ is followed
                            ' by _編集 rather than by ')'. The loop ends once every occurrence has
                            ' been rewritten, and a second run of mode 1 finds nothing to change.
                            strFieValue = strBfr & "取り出し(明細予備情報1, 'ｺｰﾄﾞ_編集', 'ｺｰﾄﾞ')" & strExt
                        Loop
                        FlgChg = True
                    End If
                    If InStr(1, strFieValue, "取り出し(明細予備情報2, 'ｺｰﾄﾞ')") > 0 Then
                        '一つのフィールドが複数回処理の場合があります。
                        Do Until InStr(1, strFieValue, "取り出し(明細予備情報2, 'ｺｰﾄﾞ')") = 0
                            strBfr = Left(strFieValue, InStr(1, strFieValue, "取り出し(明細予備情報2, 'ｺｰﾄﾞ')") - 1)
                            strExt = Mid(strFieValue, InStr(1, strFieValue, "取り出し(明細予備情報2, 'ｺｰﾄﾞ')") + 21)
                            strFieValue = strBfr & "取り出し(明細予備情報2, 'ｺｰﾄﾞ_編集', 'ｺｰﾄﾞ')" & strExt
                        Loop
                        FlgChg = True
                    End If
                    If InStr(1, strFieValue, "取り出し(明細予備情報3, 'ｺｰﾄﾞ')") > 0 Then
                        '一つのフィールドが複数回処理の場合があります。
                        Do Until InStr(1, strFieValue, "取り出し(明細予備情報3, 'ｺｰﾄﾞ')") = 0
                            strBfr = Left(strFieValue, InStr(1, strFieValue, "取り出し(明細予備情報3, 'ｺｰﾄﾞ')") - 1)
                            strExt = Mid(strFieValue, InStr(1, strFieValue, "取り出し(明細予備情報3, 'ｺｰﾄﾞ')") + 21)
                            strFieValue = strBfr & "取り出し(明細予備情報3, 'ｺｰﾄﾞ_編集', 'ｺｰﾄﾞ')" & strExt
                        Loop
                        FlgChg = True
                    End If
                    If InStr(1, strFieValue, "取り出し(明細予備情報4, 'ｺｰﾄﾞ')") > 0 Then
                        '一つのフィールドが複数回処理の場合があります。
                        Do Until InStr(1, strFieValue, "取り出し(明細予備情報4, 'ｺｰﾄﾞ')") = 0
                            strBfr = Left(strFieValue, InStr(1, strFieValue, "取り出し(明細予備情報4, 'ｺｰﾄﾞ')") - 1)
                            strExt = Mid(strFieValue, InStr(1, strFieValue, "取り出し(明細予備情報4, 'ｺｰﾄﾞ')") + 21)
                            strFieValue = strBfr & "取り出し(明細予備情報4, 'ｺｰﾄﾞ_編集', 'ｺｰﾄﾞ')" & strExt
                        Loop
                        FlgChg = True
                    End If
                    'データの更新
                    If FlgChg Then
                        Edit_Recordset(In0, 0, 0, "")
                        'フィールドの書き込み
                        Recordset_Field_Value(In0, strFie, False) = strFieValue
                        Update_Recordset(In0, 0, 0, "")
                    End If
                End If
            ' Mode 2 has no FlgChg. The write sits inside the match test, so a field without the
            ' text is left as it is.
            Case 2
                '------------------------------------------------------------------
                '計算式の編集　明細ﾕｰｻﾞｰ集計は廃止
                '------------------------------------------------------------------
                If Not IsDBNull(Recordset_Field_Value(In0, strFie, False)) Then
                    strFieValue = SNull(In0, strFie)
                    ' Text that already reads 経費明細ﾕｰｻﾞｰ集計( still contains the searched text, so
                    ' each run of mode 2 puts one more 経費 in front of it.
                    If InStr(1, strFieValue, "明細ﾕｰｻﾞｰ集計(") > 0 Then
                        strAft = ""
                        ' The replacement "経費明細ﾕｰｻﾞｰ集計(" still contains the search text. So the
                        ' result is built up in strAft and the consumed input is cut off the
                        ' front. Replacing in place and searching again from position 1 would
                        ' never end.
                        Do Until InStr(1, strFieValue, "明細ﾕｰｻﾞｰ集計(") = 0
                            ' Example: "A明細ﾕｰｻﾞｰ集計(x)" gives strAft "A経費明細ﾕｰｻﾞｰ集計(" and leaves
                            ' "x)" to search. The field becomes "A経費明細ﾕｰｻﾞｰ集計(x)".
                            strAft = strAft & Left(strFieValue, InStr(1, strFieValue, "明細ﾕｰｻﾞｰ集計(") - 1)
                            strAft = strAft & "経費明細ﾕｰｻﾞｰ集計("
                            ' The 10 is the length of "明細ﾕｰｻﾞｰ集計(" in half-width katakana,
                            ' counting the voiced mark as its own character.
                            strFieValue = Mid(strFieValue, InStr(1, strFieValue, "明細ﾕｰｻﾞｰ集計(") + 10)
                        Loop
                        'データの更新
                        Edit_Recordset(In0, 0, 0, "")
                        'フィールドの書き込み
                        Recordset_Field_Value(In0, strFie, False) = strAft & strFieValue
                        ' The value assigned just above is strAft followed by the unmatched tail
                        ' still in strFieValue. This keeps the text after the last match.
                        Update_Recordset(In0, 0, 0, "")
                    End If
                End If
            Case 3
                '------------------------------------------------------------------
                '計算式の編集
                '------------------------------------------------------------------
                'ﾌｨｰﾙﾄﾞの値の取得
                If Not IsDBNull(Recordset_Field_Value(In0, strFie, False)) Then
                    strFieValue = SNull(In0, strFie)
                    FlgChg = False
                    ' The Len test is required. InStr returns the start position, 1, for an empty
                    ' search word, so with an empty strBWord the loop below would never see zero
                    ' and would not end.
                    If Len(strBWord) > 0 AndAlso InStr(1, strFieValue, strBWord) > 0 Then
                        '一つのフィールドが複数回処理の場合があります。
                        ' As in mode 2, the replaced text is built up in strAft and the consumed
                        ' input is cut off the front, so a replacement that contains the search word
                        ' is not searched again.
                        strAft = ""
                        Do Until InStr(1, strFieValue, strBWord) = 0
                            ' Example: strBWord "ab", strAWord "X" and the value "1ab2ab3". Pass
                            ' one gives strAft "1X" and leaves "2ab3". Pass two gives "1X2X" and
                            ' leaves "3". The result is "1X2X3".
                            strBfr = Left(strFieValue, InStr(1, strFieValue, strBWord) - 1)
                            strFieValue = Mid(strFieValue, InStr(1, strFieValue, strBWord) + Len(strBWord))
                            strAft = strAft & strBfr & strAWord
                        Loop
                        ' The tail after the last match is joined on here. Without it, the text
                        ' after the last strBWord would be lost.
                        strFieValue = strAft & strFieValue
                        FlgChg = True
                    End If
                    'データの更新
                    If FlgChg Then
                        Edit_Recordset(In0, 0, 0, "")
                        'フィールドの書き込み
                        Recordset_Field_Value(In0, strFie, False) = strFieValue
                        Update_Recordset(In0, 0, 0, "")
                    End If
                End If

            Case Else
                ' An unknown mode writes nothing. It only reports the Mode value through
                ' Program_Check.
                Program_Check("予期しない select 文です。[ctvmodu.bas] 35 (data_update_cal) mode = " & CStr(Mode))
        End Select
    End Sub
    '------------------------------------------------------------------
    'データファイルの更新
    '------------------------------------------------------------------
    Public Sub Data_Update_D(ByVal frm As Object, ByRef M000 As Integer, ByRef M001 As Integer)
        ' Data_Update_D walks table S000 of CTsys.mdb in Key00 order and calls Data_Update_D_Sub
        ' for each T330 row it meets, so several T330 rows mean several files or keys are handled
        ' in one pass. M000 and M001 are passed through ByRef to Data_Update_D_Sub and AddLog.
        ' Once a call sets M000 to -1, nothing here sets it back. strSeekKey is the key that is
        ' sought in the learning file's data table.
        Dim strSeekKey As String = ""       'シーク
        Dim strPath As String = ""          'オープンするパスとﾌｧｲﾙ名
        Dim strA000 As String = ""          '集計'計上
        ' strA011 is the learning file path and strA012 the value logged with it. Both also go
        ' into the log if an exception ends the scan.
        Dim strA011 As String = ""          'ﾌｧｲﾙ名
        Dim strA012 As String = ""          '切取元収録期間
        ' strA11B and strA11C keep the A011 values of the T154 and T254 rows. A T330 row's call
        ' sees them only if those rows came earlier in Key00 order; otherwise empty strings are
        ' passed.
        Dim strA11B As String = ""          'ﾓﾆﾀｰF
        Dim strA11C As String = ""          'ﾁｪｯｸF
        Try
            '------------------------------------------------------------------
            '   オープンパスとファイル名の設定
            '------------------------------------------------------------------
            strPath = Act_Path & "CTsys.mdb"
            '------------------------------------------------------------------
            '   システムファイルをオープン
            '------------------------------------------------------------------
            OleDbConnections(1) = OpenDatabase(1, 0, strPath, False, False, ";PWD=<system-db-password>;")
            ' The system file uses connection slot 1 and recordset slot 1. Data_Update_D_Sub uses
            ' connection 2 and recordset 4, and Data_Update_D_Sub1 uses recordsets 2 and 3 and
            ' connection 3. The calls made inside the scan therefore leave its cursor alone.
            Recordsets(1) = OpenRecordset(1, 1, "S000", 0, Nothing, 0)
            ' Key00 is set before MoveFirst so that the scan follows that index's order. That
            ' order decides which T154 and T254 values are already known at each T330 row.
            Recordset_Index(1, 0) = "Key00"
            ' The rows are scanned only when MoveFirst_Recordset returns False. Otherwise the file
            ' is closed without any call.
            If Not MoveFirst_Recordset(1) Then
                Do Until Recordset_EOF(1)
                    '集計'計上
                    strA000 = Recordset_Field_Value(1, "A000", False)
                    ' A000 decides what a row is used for. Rows with any other A000 are passed
                    ' over.
                    If strA000 = "T154" Then
                        '仮払'計上
                        strA11B = SNull(1, "A011")
                    ElseIf strA000 = "T254" Then
                        '仮払'計上
                        strA11C = SNull(1, "A011")
                    ElseIf strA000 = "T330" Then
                        '学習の更新
                        If strKub = "datd" Then
                            'ファイル名指定あり
                            strA011 = strDat
                            ' With strKub "datd" the file comes from strDat and not from the row,
                            ' so every T330 row processes that same file.
                            If Len(strKey) <> 0 Then
                                strSeekKey = strKey
                            Else
                                ' An empty strKey falls back to the key "学習". This is also the key
                                ' used when strKub is not "datd".
                                strSeekKey = "学習"
                            End If
                            'ｶﾚﾝﾄのF16にはT330の計上とする
                            strA012 = strA000
                            Data_Update_D_Sub(frm, strA011, strA012, strSeekKey, M000, M001, strA11B, strA11C)
                        Else
                            '全て
                            strA011 = SNull(1, "A011")
                            strSeekKey = "学習"
                            ' On this path strA012 is the row's own A012 field. The strKub "datd"
                            ' path sets it to the text "T330" instead.
                            strA012 = SNull(1, "A012")
                            Data_Update_D_Sub(frm, strA011, strA012, strSeekKey, M000, M001, strA11B, strA11C)
                        End If
                    End If
                    ' Data_Update_D_Sub catches its own exceptions and returns, and its result is
                    ' not checked here. A file that fails therefore does not stop the scan.
                    MoveNext_Recordset(1)
                Loop
            End If
            '------------------------------------------------------------------
            '   システムファイルをｸﾛｰｽﾞ
            '------------------------------------------------------------------
            Close_Recordset(1)
            ' The recordset is closed before its connection, and each slot is set to Nothing once
            ' closed.
            Recordsets(1) = Nothing
            Close_Database(1)
            OleDbConnections(1) = Nothing
        Catch ex As Exception
            ' On an exception both slot-1 objects are closed. The message and stack trace are
            ' logged under the file and value of the row being processed.
            Close_Recordset(1) : Close_Database(1)
            AddLog(0, M000, M001, strA011, strA012, "", 1, "", ex.Message & ex.StackTrace)
        End Try
    End Sub

    '------------------------------------------------------------------
    'データファイルの更新（実処理）
    '------------------------------------------------------------------
    Public Function Data_Update_D_Sub(ByVal frm As Object, ByVal A011 As String, ByVal A012 As String, ByVal Key As String,
                                      ByRef M000 As Integer, ByRef M001 As Integer, ByVal A11B As String, ByVal A11C As String) As Boolean
        ' Data_Update_D_Sub opens learning file A011 on connection 2, seeks Key in its data table
        ' and upgrades the file when the stored I000 is below targetV. Rtn becomes True only when
        ' Data_Update_D_Sub1 succeeded and the new version was written. An up-to-date file, a
        ' refused or failed upgrade, a missing key and an exception all return False. All of these
        ' except the up-to-date case also set M000 to -1.
        Dim Rtn As Boolean = False
        ' The stored version I000 is compared with this. Versions 62 to 68 are upgraded, below 62
        ' is refused, and 69 or more is left alone.
        Dim targetV As Integer = 69
        Dim backup_filename As String = ""
        Try
            ' OrElse keeps FileExist from being called with an empty path. This early exit writes
            ' no log and leaves M000 unchanged.
            If Len(A011) <= 0 OrElse FileExist(A011) = False Then
                Return Rtn
            End If
            '------------------------------------------------------------------
            '   データベースをオープン
            '------------------------------------------------------------------
            OleDbConnections(2) = OpenDatabase(2, 0, A011, False, False, ";PWD=<learning-db-password>;")
            ' The data table is opened in recordset slot 4 with index Key00. An "=" seek on Key
            ' then puts it on the row whose I000 holds the stored version.
            Recordsets(4) = OpenRecordset(4, 2, "data", 0, Nothing, 0)
            Recordset_Index(4, 0) = "Key00"
            Seek_Recordset(4, "=", Key, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
            '------------------------------------------------------------------
            '   対象ファイルの存在チェック
            '------------------------------------------------------------------
            If Recordset_NoMatch(4, False) = False Then
                ' Files older than 62 cannot be upgraded by this path. They are logged and closed
                ' without changes.
                If Recordset_Field_Value(4, "I000", False) < 62 Then
                    ' The log shows the version found, for example "更新=55".
                    Call AddLog(0, M000, M001, A011, A012, "更新=" & Recordset_Field_Value(4, "I000", False).ToString(), 1, "ct学習.mdb のバージョンが古いです。", "バージョンアップ出来ません。")
                    M000 = -1
                    GoTo Exit001
                End If
                ' Only versions 62 to 68 get here. Command() returns the program's command-line
                ' arguments. Exactly "U" backs up with no dialog. Text starting with "M" skips the
                ' backup entirely. Anything else, including no arguments at all, shows the
                ' reminder, backs up and then confirms.
                If Recordset_Field_Value(4, "I000", False) < targetV Then
                    'バックアップの取得
                    If Command() = "U" Then
                        'コマンドラインに /U ※普通はない。
                        backup_filename = A011
                        ' Backup is called with 0 on this path and with -1 on the dialog path
                        ' below. Both paths pass the file path A011.
                        Backup(frm, M000, M001, backup_filename, 0, String.Empty)
                    ElseIf Left(Command(), 1) <> "M" Then
                        Beep()
                        MessageBox.Show("学習ﾃﾞｰﾀをﾊﾞｰｼﾞｮﾝｱｯﾌﾟする前にﾊﾞｯｸｱｯﾌﾟを必ずしてください。", "確認", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
                        '更新処理
                        backup_filename = A011
                        Backup(frm, M000, M001, backup_filename, -1, String.Empty)
                        Beep()
                        MessageBox.Show("学習ﾃﾞｰﾀのﾊﾞｯｸｱｯﾌﾟが完了しました。", "確認", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
                    End If
                    'データベースの内容を更新
                    If Data_Update_D_Sub1(frm, A011, A012, Key, M000, M001, A11B, A11C) = False Then
                        ' Data_Update_D_Sub1 reads I000 from recordset 4 throughout its work.
                        ' Recordset 4 must therefore stay on the Key row until that call returns,
                        ' and I000 is written only afterwards.
                        Call AddLog(0, M000, M001, A011, A012, "", 1, "ct学習.mdb をバージョンアップ出来ませんでした。", "")
                        M000 = -1
                        GoTo Exit001
                    Else
                        ' The success log records targetV, 69, as the new version.
                        Call AddLog(0, M000, M001, A011, A012, "バージョン=" & CStr(targetV), 0, "ct学習.mdb を更新しました。", "")
                    End If
                    ' The version is raised only after Data_Update_D_Sub1 succeeds. A failed
                    ' upgrade keeps the old I000, so the next run tries again.
                    Edit_Recordset(4, 0, 0, "")
                    Recordset_Field_Value(4, "I000", False) = targetV
                    Update_Recordset(4, 0, 0, "")
                    '
                    Rtn = True
                End If
            Else
                '計上がない
                Call AddLog(0, M000, M001, A011, A012, "", 1, "", Key & " がありません。")
                ' A missing key is logged with the key text and is reported as a failure through
                ' M000.
                M000 = -1
            End If
' Both the early exits and the normal path come here, so recordset 4 and database 2 are closed
' before returning.
Exit001:
            Close_Recordset(4)
            Recordsets(4) = Nothing
            Close_Database(2)
            OleDbConnections(2) = Nothing
        Catch ex As Exception
            ' The Catch closes the same two objects as Exit001 and marks the failure in M000.
            Close_Recordset(4) : Close_Database(2)
            AddLog(0, M000, M001, A011, A012, "", 1, "", ex.Message & ex.StackTrace)
            M000 = -1
        End Try
        ' Rtn is still False on every path except a completed upgrade.
        Return Rtn
    End Function
#End Region
End Module
