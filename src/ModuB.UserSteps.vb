' Upgrades the database open in slot 2 in numbered steps, using CTV.mdb under App_Path as the
' template, which each step opens in slot 3. Before every step the code reads the version field
' I000 of the current record in recordset slot 4. Nothing here writes I000, so one call runs every
' step whose threshold is above it, in order. For example, I000 = 33 runs the 34 step, both 35
' steps, the 36 step and the 37 step. Each step either rebuilds field and index definitions from
' the template or replaces selected rows with template rows, and some steps also delete linked
' tables in the database at LINK. Each step closes its recordsets and connections before the next
' step reuses the same slots, and each step ends with an AddLog entry.
Partial Public Module ModuB
    ''' <summary>
    ''' Returns True only when every due step finishes without an exception. On an exception the
    ''' Catch block logs the message, sets M000 to -1 and returns False. Recordset slot 4 and the
    ''' database in slot 2 must already be open on entry. frm is typed Object, so its _Label_1 is
    ''' late bound and must exist at run time. intCompact is set only by the 30 and 31 steps.
    ''' </summary>
    Function Data_Update_C_Sub2(ByVal frm As Object, ByVal A011 As String, ByVal A012 As String, ByVal Key As String, ByVal LINK As String, ByRef M000 As Integer, ByRef M001 As Integer, ByVal A11W As String, ByRef intCompact As Integer) As Boolean

        ' Stays False unless control reaches the end of the Try block, so any failing step makes
        ' the function return False.
        Dim Wrt_Flg As Boolean = False

        Dim mdlname As String = ""
        Dim str3 As String = ""
        Dim strEntry As String = ""
        ' L000 is the leading key value in most seeks. No step before the 34 step assigns it, so
        ' the first seek in that step uses 0.
        Dim L000 As Integer = 0
        Dim i3 As Integer = 0
        Dim strIdxTBLName As String = ""
        Dim strTBLName As String = ""
        Dim str1 As String = ""
        ' strDeletedKeys, strKeyMap and strA004List are vbCr-terminated lists. The 34 step builds
        ' them in its T284 pass and reads them in its T282 pass.
        Dim strDeletedKeys As String = ""
        Dim strNewKey As String = ""
        Dim strKeyMap As String = ""
        Dim strA004List As String = ""
        ' strKeyPrefix is set only inside the T284 pass. The T282 pass that follows seeks and
        ' filters on it.
        Dim strKeyPrefix As String = ""
        Dim intMapPos As Integer = 0

        Try

            ' The 30 step handles six tables. It gives their A003, A010, A011, A012 and A015
            ' fields the template's definitions while keeping the data. It creates a W copy of
            ' each field, copies the values into it, drops the original and renames the copy back.
            ' The order matters: the values must be in the W columns before the originals are
            ' deleted.
            If Recordset_Field_Value(4, "I000", False) < 30 Then
                mdlname = App_Path + "CTV.mdb"

                OleDbConnections(3) = OpenDatabase(3, 0, mdlname, False, False, ";PWD=" & "<UPDATE_DB_PASSWORD>" & ";")

                ' Only the listed table names in the slot 2 database are touched. Every other
                ' table falls through the Select untouched.
                For Each tdf As DAO.TableDef In DaoAccess.TableDefs(2)
                    Select Case tdf.Name
                        Case "T214", "T224", "T244", "T254", "T264", "T274"
                            strTBLName = tdf.Name

                            Call SetTableDef(2, strTBLName)

                            ' The template's same-named table supplies the field list. A listed
                            ' field that the template lacks gets no W copy, and a field the
                            ' template has takes the template's type and size.
                            For Each fld As DAO.Field In DaoAccess.TableDefs_Fields(3, tdf.Name)
                                Select Case fld.Name
                                    Case "A003", "A010", "A011", "A012", "A015"

                                        ' An existing field with the W name is dropped first, so
                                        ' the field appended below never collides with a name
                                        ' already in the table.
                                        For Each fld2 As DAO.Field In DaoAccess.TableDefs_Fields(2, tdf.Name)
                                            If fld2.Name = fld.Name + "W" Then
                                                ' Exit For stops enumerating the field collection
                                                ' right after it has been changed by the delete.
                                                Call Delete_Fields(2, tdf.Name, fld2.Name)
                                                Exit For
                                            End If
                                        Next

                                        ' The template definition is copied exactly. For example,
                                        ' a template A010 that is text of size 50 yields an A010W
                                        ' that is text of size 50 in the slot 2 table.
                                        Dim newField As DAO.Field = CreateField(fld.Name + "W", fld.Type, fld.Size)

                                        ' Only dbText and dbMemo fields have an AllowZeroLength
                                        ' setting.
                                        Select Case fld.Type
                                            Case DAO.DataTypeEnum.dbText, DAO.DataTypeEnum.dbMemo
                                                newField.AllowZeroLength = fld.AllowZeroLength
                                        End Select

                                        ' Required and DefaultValue are carried over as well, so
                                        ' the renamed field ends up matching the template on these
                                        ' settings too.
                                        newField.Required = fld.Required
                                        newField.DefaultValue = fld.DefaultValue
                                        DaoAccess.SetField(newField)
                                        DaoAccess.Append_Fields()
                                End Select
                            Next

                            ' 使用キーセット
                            Recordsets(2) = OpenRecordset(2, 2, tdf.Name, DAO.RecordsetTypeEnum.dbOpenTable, Nothing, 0)
                            ' Rows are visited in Key00 order. Every row is edited, so the order
                            ' does not change the result.
                            Recordset_Index(2, 0) = "Key00"

                            ' T2XX
                            If MoveFirst_Recordset(2) = False Then

                                Do Until Recordset_EOF(2)

                                    ' Each row is edited and updated in place, so that every
                                    ' original value lands in its W column before the originals
                                    ' are dropped.
                                    Call Edit_Recordset(2, 0, 0, "")

                                    ' T274 skips A003. An A003W created for it above is left
                                    ' unfilled, and the later steps for this table never rename
                                    ' it; the 31 step drops it.
                                    Select Case strTBLName
                                        Case "T214", "T224", "T244", "T254", "T264"
                                            Recordset_Field_Value(2, "A003W", False) = Recordset_Field_Value(2, "A003", False)
                                        Case "T274"
                                        Case Else
                                            ' Program_Check reports a table name outside the Case
                                            ' list. The outer Select admits only the six names, so
                                            ' this branch acts only as a guard.
                                            Call Program_Check("予期しない select 文です。[ctvmodu.bas] 36 (data_update_c_sub02)" & " strtblname = " & strTBLName)
                                    End Select

                                    Recordset_Field_Value(2, "A010W", False) = Recordset_Field_Value(2, "A010", False)
                                    Recordset_Field_Value(2, "A011W", False) = Recordset_Field_Value(2, "A011", False)
                                    Recordset_Field_Value(2, "A012W", False) = Recordset_Field_Value(2, "A012", False)
                                    Recordset_Field_Value(2, "A015W", False) = Recordset_Field_Value(2, "A015", False)

                                    Call Update_Recordset(2, 0, 0, "")
                                    MoveNext_Recordset(2)
                                Loop
                            End If
                            ' The recordset is closed and cleared before any fields or indexes are
                            ' deleted, so it does not stay open on the table while its definition
                            ' changes.
                            Close_Recordset(2)
                            Recordsets(2) = Nothing

                            ' Index 削除
                            Select Case strTBLName
                                ' Key03 and Key04 are dropped in these four tables before the
                                ' field deletions. They are rebuilt from the template after the
                                ' renames. The indexes of T264 and T274 are left as they are.
                                Case "T214", "T224", "T244", "T254"
                                    strIdxTBLName = tdf.Name
                                    For i3 = 1 To 2
                                        ' Choose returns "Key03" for i3 = 1 and "Key04" for i3 =
                                        ' 2.
                                        str3 = Convert.ToString(Choose(i3, "Key03", "Key04"))
                                        For Each idx As DAO.Index In DaoAccess.TableDefs_Indexes(2, strIdxTBLName)
                                            If idx.Name = str3 Then
                                                Call Delete_Indexes(2, strIdxTBLName, str3)
                                                ' Exit For leaves the index enumeration as soon as
                                                ' the collection has been changed.
                                                Exit For
                                            End If
                                        Next
                                    Next i3
                                Case "T264", "T274"
                                Case Else
                                    Call Program_Check("予期しない select 文です。[ctvmodu.bas] 37 (data_update_c_sub02)" & " strtblname = " & strTBLName)
                            End Select

                            Select Case strTBLName
                                Case "T214", "T224", "T244", "T254", "T264"
                                    ' The originals are dropped only now, after the copy loop
                                    ' above has saved their values in the W columns.
                                    Call Delete_Fields(2, strTBLName, "A003")
                                Case "T274"
                                Case Else
                                    Call Program_Check("予期しない select 文です。[ctvmodu.bas] 38 (data_update_c_sub02)" & " strtblname = " & strTBLName)
                            End Select

                            ' A010, A011, A012 and A015 are dropped in all six tables. A003 is
                            ' dropped in every table except T274.
                            Call Delete_Fields(2, strTBLName, "A010")

                            Call Delete_Fields(2, strTBLName, "A011")

                            Call Delete_Fields(2, strTBLName, "A012")

                            Call Delete_Fields(2, strTBLName, "A015")

                            Select Case strTBLName
                                Case "T214", "T224", "T244", "T254", "T264"
                                    ' Renaming each W field back gives the table the old names
                                    ' with the template's definitions and the copied data.
                                    tdf.Fields("A003W").Name = "A003"
                                Case "T274"
                                Case Else
                                    Call Program_Check("予期しない select 文です。[ctvmodu.bas] 39 (data_update_c_sub02)" & " strtblname = " & strTBLName)
                            End Select

                            ' These four renames run for all six tables, so every table must have
                            ' received the W fields above.
                            tdf.Fields("A010W").Name = "A010"
                            tdf.Fields("A011W").Name = "A011"
                            tdf.Fields("A012W").Name = "A012"
                            tdf.Fields("A015W").Name = "A015"

                            ' インデックスの設定
                            Select Case strTBLName
                                Case "T214", "T224", "T244", "T254"
                                    For i3 = 1 To 2
                                        str3 = Convert.ToString(Choose(i3, "Key03", "Key04"))
                                        ' The definitions come from the template (slot 3).
                                        ' Primary, Required, Unique and IgnoreNulls are copied,
                                        ' together with the names of the index's fields in their
                                        ' template order. strIdxTBLName was set in the drop block
                                        ' for these same four tables.
                                        For Each idx As DAO.Index In DaoAccess.TableDefs_Indexes(3, strIdxTBLName)

                                            If idx.Name = str3 Then
                                                Dim newIndex As DAO.Index = CreateIndex(str3)
                                                newIndex.Primary = idx.Primary
                                                newIndex.Required = idx.Required
                                                newIndex.Unique = idx.Unique
                                                newIndex.IgnoreNulls = idx.IgnoreNulls
                                                DaoAccess.SetIndex(newIndex)
                                                For Each idxField As DAO.Field In idx.Fields
                                                    Dim newIndexField As DAO.Field = CreateField(idxField.Name, Nothing, Nothing)
                                                    DaoAccess.SetIndexfield(newIndexField)
                                                    DaoAccess.Append_IndexFields()
                                                Next
                                                ' The new index is appended only after all of its
                                                ' fields have been added.
                                                DaoAccess.Append_Indexes()
                                                Exit For
                                            End If
                                        Next
                                    Next i3
                                Case "T264", "T274"

                                Case Else
                                    Call Program_Check("予期しない select 文です。[ctvmodu.bas] 40 (data_update_c_sub02)" & " strtblname = " & strTBLName)
                            End Select

                            ' An empty LINK skips the linked-table cleanup. Otherwise the database
                            ' at LINK is opened in slot 4 once for each processed table and closed
                            ' again.
                            If Len(LINK) <> 0 Then

                                OleDbConnections(4) = OpenDatabase(4, 0, LINK, False, False, ";PWD=" & "<LINK_DB_PASSWORD>" & ";")

                                ' リンクテーブルの削除
                                For Each Database_TableDef As Models.dbTableDef In Database_TableDefs(4)

                                    With Database_TableDef
                                        ' The name is the table name with its first letter
                                        ' replaced by C or U. For example, T214 gives Mid = "214",
                                        ' so C214 and U214 are deleted.
                                        If .TABLE_NAME = "C" & Mid(strTBLName, 2) Or .TABLE_NAME = "U" & Mid(strTBLName, 2) Then
                                            Call Delete_TableDef(4, .TABLE_NAME)
                                        End If
                                    End With
                                Next

                                Call Close_Database(4)
                                OleDbConnections(4) = Nothing

                            End If
                    End Select
                Next

                ' The template connection opened for this step is closed here. The next step opens
                ' it again.
                Close_Database(3)
                OleDbConnections(3) = Nothing

                ' True stored into an Integer becomes -1. The caller gets -1, not 1, when a
                ' compaction is requested.
                intCompact = True
                AddLog(0, M000, M001, A011, A012, "更新=30", 0, "ctﾕｰｻﾞｰ.mdb を更新しました。", "")

            End If

            ' The 31 step drops the A003W that the 30 step could leave in T274 unfilled and never
            ' renamed. The loop is driven by the template's fields, so the drop happens only if
            ' the template T274 has A003. The step also deletes the C274 and U274 links.
            If Recordset_Field_Value(4, "I000", False) < 31 Then
                mdlname = App_Path + "CTV.mdb"

                Check_ldb(mdlname)

                OleDbConnections(3) = OpenDatabase(3, 0, mdlname, False, False, ";PWD=" & "<UPDATE_DB_PASSWORD>" & ";")

                For Each tdf As DAO.TableDef In DaoAccess.TableDefs(2)
                    Select Case tdf.Name
                        Case "T274"
                            strTBLName = tdf.Name

                            ' Only the template field A003 triggers a lookup of a same-named W
                            ' field in the slot 2 table.
                            For Each fld As DAO.Field In DaoAccess.TableDefs_Fields(3, tdf.Name)
                                Select Case fld.Name
                                    Case "A003"

                                        For Each fld2 As DAO.Field In DaoAccess.TableDefs_Fields(2, tdf.Name)
                                            If fld2.Name = fld.Name + "W" Then
                                                Call Delete_Fields(2, tdf.Name, fld2.Name)
                                                Exit For
                                            End If
                                        Next
                                End Select
                            Next

                            ' Linked tables are cleaned up as in the 30 step. For T274 the names
                            ' are C274 and U274.
                            If Len(LINK) <> 0 Then

                                OleDbConnections(4) = OpenDatabase(4, 0, LINK, False, False, ";PWD=" & "<LINK_DB_PASSWORD>" & ";")

                                ' リンクテーブルの削除
                                For Each Database_TableDef As Models.dbTableDef In Database_TableDefs(4)

                                    With Database_TableDef
                                        If .TABLE_NAME = "C" & Mid(strTBLName, 2) Or .TABLE_NAME = "U" & Mid(strTBLName, 2) Then
                                            Call Delete_TableDef(4, .TABLE_NAME)
                                        End If
                                    End With
                                Next

                                Call Close_Database(4)
                                OleDbConnections(4) = Nothing

                            End If
                    End Select
                Next

                Close_Database(3)
                OleDbConnections(3) = Nothing

                ' The 31 step also sets intCompact, and the value is again -1.
                intCompact = True
                AddLog(0, M000, M001, A011, A012, "更新=31", 0, "ctﾕｰｻﾞｰ.mdb を更新しました。", "")

            End If

            ' ﾕｰｻﾞｰ(T282)
            If Recordset_Field_Value(4, "I000", False) < 34 Then

                mdlname = App_Path + "CTV.mdb"

                Check_ldb(mdlname)

                OleDbConnections(3) = OpenDatabase(3, 0, mdlname, False, False, ";PWD=" & "<UPDATE_DB_PASSWORD>" & ";")

                If intUserVerUp <> 1 Then

                    ' This first read of the template T284 writes nothing. It only gathers the
                    ' A004 list and the key prefix used by both passes below. If the template has
                    ' no rows, both values stay empty.
                    Recordsets(3) = OpenRecordset(3, 3, "T284", DAO.RecordsetTypeEnum.dbOpenTable, Nothing, 0)
                    Recordset_Index(3, 0) = "Key00"

                    If MoveFirst_Recordset(3) = False Then

                        Do Until Recordset_EOF(3)

                            ' strA004List collects the A004 of every CTV.mdb T284 row with a
                            ' non-null A000, each ending in vbCr. strNewKey ends up holding
                            ' the first three characters of the last such A000, and every new
                            ' key below uses that single prefix.
                            If IsDBNull(Recordset_Field_Value(3, "A000", False)) = False Then
                                strNewKey = Left(Recordset_Field_Value(3, "A000", False), 3)
                                strA004List = strA004List + Convert.ToString(Recordset_Field_Value(3, "A004", False)) + vbCr
                            End If

                            MoveNext_Recordset(3)
                        Loop
                    End If
                    Call Close_Recordset(3)
                    Recordsets(3) = Nothing

                    ' Each pass runs only if the slot 2 database has a table of that name. The
                    ' T284 pass must run first, because the T282 pass reads the lists it builds.
                    For Each lst_DatabaseTDef2 As Models.dbTableDef In Database_TableDefs(2)
                        With lst_DatabaseTDef2
                            Select Case .TABLE_NAME
                                Case "T284"
                                    frm._Label_1.Text = "部材集計帳票フォーム 更新中"
                                    frm._Label_1.Refresh()

                                    Recordsets(2) = OpenRecordset(2, 2, .TABLE_NAME, DAO.RecordsetTypeEnum.dbOpenTable, Nothing, 0)
                                    Recordset_Index(2, 0) = "Key00"

                                    Recordsets(3) = OpenRecordset(3, 3, .TABLE_NAME, DAO.RecordsetTypeEnum.dbOpenTable, Nothing, 0)
                                    Recordset_Index(3, 0) = "Key00"

                                    ' For ProcessDivision 3, 9 and 15 no rows change. The lists
                                    ' stay empty and the recordsets are still opened and closed.
                                    Select Case ProcessDivision
                                        Case 3

                                        Case 9

                                        Case 15

                                        Case Else
                                            Recordset_Index(2, 0) = "Key00"

                                            strKeyPrefix = strNewKey
                                            ' This key is used when the table has no key with the
                                            ' prefix yet. It is the prefix, then a 20-digit
                                            ' counter of 1, then "0000". With prefix "ABC" it is
                                            ' "ABC" & "00000000000000000001" & "0000".
                                            strNewKey = strKeyPrefix & StrDup(19, "0") & "10000"
                                            ' The seek on (0, prefix & 20 nines) lands on the
                                            ' highest Key00 entry that does not sort above that
                                            ' value. The check below accepts the entry only when
                                            ' its first three characters equal the prefix.
                                            Seek_Recordset(2, "<=", L000, strKeyPrefix & StrDup(20, "9"), Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)

                                            If Recordset_NoMatch(2, False) = False Then
                                                If Left(Recordset_Field_Value(2, "A000", False), 3) = strKeyPrefix Then
                                                    ' Characters 4 to 23 of A000 form the counter. CDec
                                                    ' holds all 20 digits, which a Long could not. For
                                                    ' example, a counter of "00000000000000000041" gives
                                                    ' the next key "ABC" & "00000000000000000042" &
                                                    ' "0000".
                                                    strNewKey = strKeyPrefix & (CDec(Mid(Recordset_Field_Value(2, "A000", False), 4, 20)) + CDec(1)).ToString(StrDup(20, "0")) & "0000"
                                                End If
                                            End If

                                            ' T282 への更新
                                            L000 = 0
                                            ' str1 is a working copy of the list. The loop below
                                            ' consumes it from the front one entry at a time, so
                                            ' strA004List itself is left unchanged.
                                            str1 = strA004List
                                            ' Every entry in strA004List ends with vbCr, so the loop
                                            ' visits each A004 once and stops when only the
                                            ' empty remainder is left.
                                            Do While InStr(1, str1, vbCr, vbBinaryCompare) > 0

                                                strEntry = Left(str1, InStr(1, str1, vbCr, vbBinaryCompare) - 1)
                                                str1 = Mid(str1, InStr(1, str1, vbCr, vbBinaryCompare) + 1)

                                                ' Key01 is the index used for the A004 lookups.
                                                ' After the seek, rows count as matches only while
                                                ' both L000 and A004 equal the entry, and the first
                                                ' mismatch ends the loop.
                                                Recordset_Index(2, 0) = "Key01"

                                                Seek_Recordset(2, ">", L000, strEntry, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)

                                                If Recordset_NoMatch(2, False) = False Then
                                                    Do Until Recordset_EOF(2)
                                                        If Recordset_Field_Value(2, "L000", False) = L000 And Recordset_Field_Value(2, "A004", False) = strEntry Then
                                                        Else
                                                            Exit Do
                                                        End If

                                                        ' The A000 of each row about to be deleted is
                                                        ' recorded, so the T282 pass can delete that key's
                                                        ' rows.
                                                        strDeletedKeys = strDeletedKeys + Convert.ToString(Recordset_Field_Value(2, "A000", False)) + vbCr
                                                        frm._Label_1.Text = Convert.ToString(Recordset_Field_Value(2, "A004", False)) & " 削除中"
                                                        frm._Label_1.Refresh()

                                                        Call Delete_Recordset(2, 0, 0, "")
                                                        ' After Delete the deleted record stays current in
                                                        ' DAO, so MoveNext is needed to reach the next row.
                                                        MoveNext_Recordset(2)
                                                    Loop
                                                End If

                                                Recordset_Index(3, 0) = "Key01"
                                                Seek_Recordset(3, ">", L000, strEntry, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)

                                                If Recordset_NoMatch(3, False) = False Then
                                                    ' Only the single template row at the seek position
                                                    ' is tested and copied. As a result, each A004 entry
                                                    ' adds at most one row.
                                                    If Recordset_Field_Value(3, "L000", False) = L000 And Recordset_Field_Value(3, "A004", False) = strEntry Then

                                                        frm._Label_1.Text = Convert.ToString(Recordset_Field_Value(3, "A004", False)) & " 更新中"
                                                        frm._Label_1.Refresh()

                                                        Call AddNew_Recordset(2, 0, 0, "")
                                                        ' Every field is copied by name from the template
                                                        ' row to the new row, A000 included. The A000 value
                                                        ' is replaced below.
                                                        For Each fld As DAO.Field In DaoAccess.Recordset_Fields2(3)
                                                            Recordset_Field_Value(2, fld.Name, False) = Recordset_Field_Value(3, fld.Name, False)
                                                        Next
                                                        ' The copied A000 is recorded before the next
                                                        ' statement overwrites it. strKeyMap holds "old=new"
                                                        ' entries ending in vbCr, and the T282 pass uses
                                                        ' them to renumber.
                                                        strKeyMap = strKeyMap & Convert.ToString(Recordset_Field_Value(2, "A000", False)) & "=" & strNewKey & vbCr
                                                        Recordset_Field_Value(2, "A000", False) = strNewKey
                                                        ' The counter advances once per copied row, for
                                                        ' example from ...42 to ...43, so the next entry
                                                        ' gets a new key.
                                                        strNewKey = strKeyPrefix & (CDec(Mid(strNewKey, 4, 20)) + CDec(1)).ToString(StrDup(20, "0")) & "0000"

                                                        Call Update_Recordset(2, 0, 0, "")
                                                    End If
                                                End If
                                            Loop

                                    End Select

                                    Call Close_Recordset(2)
                                    Recordsets(2) = Nothing
                                    Call Close_Recordset(3)
                                    Recordsets(3) = Nothing

                            End Select
                        End With
                    Next

                    For Each lst_DatabaseTDef2 As Models.dbTableDef In Database_TableDefs(2)
                        With lst_DatabaseTDef2
                            Select Case .TABLE_NAME
                                Case "T282"
                                    frm._Label_1.Text = "部材集計帳票フォーム 更新中"
                                    frm._Label_1.Refresh()

                                    ' Slot 2 holds the T282 rows that will be deleted and
                                    ' rewritten, and slot 3 holds the template rows that are read.
                                    Recordsets(2) = OpenRecordset(2, 2, .TABLE_NAME, DAO.RecordsetTypeEnum.dbOpenTable, Nothing, 0)
                                    Recordset_Index(2, 0) = "Key00"
                                    Recordsets(3) = OpenRecordset(3, 3, .TABLE_NAME, DAO.RecordsetTypeEnum.dbOpenTable, Nothing, 0)
                                    Recordset_Index(3, 0) = "Key00"

                                    ' The ProcessDivision values match those in the T284 pass,
                                    ' which leaves strDeletedKeys and strKeyMap empty in those
                                    ' cases.
                                    Select Case ProcessDivision
                                        Case 3
                                        Case 9
                                        Case 15

                                        Case Else

                                            L000 = 0

                                            ' This deletes the user's T282 rows whose A000 is
                                            ' one of the removed T284 keys collected in strDeletedKeys.
                                            str1 = strDeletedKeys
                                            Do While InStr(1, str1, vbCr, vbBinaryCompare) > 0

                                                strEntry = Left(str1, InStr(1, str1, vbCr, vbBinaryCompare) - 1)
                                                str1 = Mid(str1, InStr(1, str1, vbCr, vbBinaryCompare) + 1)

                                                Recordset_Index(2, 0) = "Key00"

                                                ' A Key00 seek on (0, deleted key) finds the first
                                                ' candidate row. Each following row with L000 = 0
                                                ' and that A000 is then deleted.
                                                Seek_Recordset(2, ">", L000, strEntry, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)

                                                If Recordset_NoMatch(2, False) = False Then
                                                    Do Until Recordset_EOF(2)

                                                        If Recordset_Field_Value(2, "L000", False) = L000 And Recordset_Field_Value(2, "A000", False) = strEntry Then
                                                        Else
                                                            Exit Do
                                                        End If

                                                        frm._Label_1.Text = Convert.ToString(Recordset_Field_Value(2, "A000", False)) & " 削除中"
                                                        frm._Label_1.Refresh()

                                                        Call Delete_Recordset(2, 0, 0, "")
                                                        MoveNext_Recordset(2)
                                                    Loop
                                                End If

                                            Loop

                                            strEntry = ""
                                            Recordset_Index(3, 0) = "Key00"

                                            ' strKeyPrefix is set only in the T284 pass above.
                                            ' Seeking ">" on L000 0 and the three-character
                                            ' prefix lands on the first key that starts with it,
                                            ' because the bare prefix sorts before every longer
                                            ' key beginning with it. Copying stops at the first
                                            ' row whose L000 or prefix differs.
                                            Seek_Recordset(3, ">", L000, strKeyPrefix, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)

                                            If Recordset_NoMatch(3, False) = False Then
                                                Do Until Recordset_EOF(3)

                                                    If Recordset_Field_Value(3, "L000", False) = L000 And Left(Recordset_Field_Value(3, "A000", False), 3) = strKeyPrefix Then
                                                    Else
                                                        Exit Do
                                                    End If

                                                    frm._Label_1.Text = Convert.ToString(Recordset_Field_Value(3, "A000", False)) & " 更新中"
                                                    frm._Label_1.Refresh()

                                                    ' Every template T282 row whose A000 has the prefix
                                                    ' is appended. This includes rows whose keys are not
                                                    ' in strKeyMap.
                                                    Call AddNew_Recordset(2, 0, 0, "")
                                                    For Each fld As DAO.Field In DaoAccess.Recordset_Fields2(3)
                                                        Recordset_Field_Value(2, fld.Name, False) = Recordset_Field_Value(3, fld.Name, False)
                                                    Next

                                                    ' This looks up "old=" in strKeyMap and takes the text up
                                                    ' to the next vbCr as the new key. For example, with
                                                    ' strKeyMap = "K1=N1" & vbCr & "K2=N2" & vbCr, an A000 of
                                                    ' "K2" becomes "N2". A row whose A000 has no entry
                                                    ' keeps the value it had in CTV.mdb.
                                                    intMapPos = InStr(1, strKeyMap, Convert.ToString(Recordset_Field_Value(2, "A000", False)) & "=", vbBinaryCompare)
                                                    If intMapPos > 0 Then

                                                        ' The value length is the position of the next vbCr
                                                        ' minus the value's start. In "K1=N1" & vbCr &
                                                        ' "K2=N2" & vbCr, "K2=" is found at 7, the value
                                                        ' starts at 10 and vbCr is at 12, so the length is 2
                                                        ' and the result is "N2".
                                                        strNewKey = Mid(strKeyMap, intMapPos + Len(Convert.ToString(Recordset_Field_Value(2, "A000", False)) & "="), (InStr(intMapPos, strKeyMap, vbCr, vbBinaryCompare)) - (intMapPos + Len(Convert.ToString(Recordset_Field_Value(2, "A000", False)) & "=")))
                                                        Recordset_Field_Value(2, "A000", False) = strNewKey
                                                    End If
                                                    Call Update_Recordset(2, 0, 0, "")

                                                    ' The template cursor (slot 3) is what advances
                                                    ' here, while slot 2 receives one appended row per
                                                    ' template row.
                                                    MoveNext_Recordset(3)
                                                Loop
                                            End If

                                    End Select

                                    Call Close_Recordset(2)
                                    Recordsets(2) = Nothing
                                    Call Close_Recordset(3)
                                    Recordsets(3) = Nothing
                            End Select
                        End With
                    Next

                End If

                ' The template connection is closed whether or not the intUserVerUp branch ran.
                Call Close_Database(3)
                OleDbConnections(3) = Nothing

                AddLog(0, M000, M001, A011, A012, "更新=34", 0, "ctﾕｰｻﾞｰ.mdb を更新しました。", "")

            End If

            ' ﾕｰｻﾞｰ(T276)
            If Recordset_Field_Value(4, "I000", False) < 35 Then

                frm._Label_1.Text = "ﾕｰｻﾞｰ(T276) 更新中"
                frm._Label_1.Refresh()

                mdlname = App_Path + "CTV.mdb"

                OleDbConnections(3) = OpenDatabase(3, 0, mdlname, False, False, ";PWD=" & "<UPDATE_DB_PASSWORD>" & ";")

                For Each lst_DatabaseTDef2 As Models.dbTableDef In Database_TableDefs(2)
                    With lst_DatabaseTDef2
                        Select Case .TABLE_NAME
                            Case "T276"

                                ' 使用キーセット
                                Recordsets(2) = OpenRecordset(2, 2, .TABLE_NAME, DAO.RecordsetTypeEnum.dbOpenTable, Nothing, 0)
                                Recordset_Index(2, 0) = "Key00"

                                ' T276 テーブルに更新
                                For L000 = 0 To 1
                                    ' The seek uses only the first key value, L000. The loop then
                                    ' deletes rows until the first one that has another L000 or an
                                    ' L001 of 10000 or more.
                                    Call Seek_Recordset(2, ">", L000, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
                                    If Recordset_NoMatch(2, False) = False Then
                                        Do Until Recordset_EOF(2)
                                            If Recordset_Field_Value(2, "L000", False) = L000 And Recordset_Field_Value(2, "L001", False) < 10000 Then
                                            Else
                                                Exit Do
                                            End If

                                            Call Delete_Recordset(2, 0, 0, "")
                                            MoveNext_Recordset(2)
                                        Loop

                                    End If
                                Next

                                ' 使用キーセット
                                Recordsets(3) = OpenRecordset(3, 3, .TABLE_NAME, DAO.RecordsetTypeEnum.dbOpenTable, Nothing, 0)
                                Recordset_Index(3, 0) = "Key00"

                                ' This copy is not filtered: every template row is appended in
                                ' Key00 order.
                                If MoveFirst_Recordset(3) = False Then

                                    Do Until Recordset_EOF(3)

                                        ' データレコード時の処理
                                        Call AddNew_Recordset(2, 0, 0, "")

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

                        End Select
                    End With
                Next

                Call Close_Database(3)
                OleDbConnections(3) = Nothing

                AddLog(0, M000, M001, A011, A012, "更新=35", 0, "ctﾕｰｻﾞｰ.mdb T276 を更新しました。", "")

            End If

            ' ﾕｰｻﾞｰ(T282)
            If Recordset_Field_Value(4, "I000", False) < 35 Then

                frm._Label_1.Text = "ﾕｰｻﾞｰ(T282) 更新中"
                frm._Label_1.Refresh()

                mdlname = App_Path + "CTV.mdb"

                Check_ldb(mdlname)

                OleDbConnections(3) = OpenDatabase(3, 0, mdlname, False, False, ";PWD=" & "<UPDATE_DB_PASSWORD>" & ";")

                For Each tdf As DAO.TableDef In DaoAccess.TableDefs(2)
                    Select Case tdf.Name
                        Case "T282"
                            strTBLName = tdf.Name

                            Call SetTableDef(2, strTBLName)

                            For Each fld As DAO.Field In DaoAccess.TableDefs_Fields(3, tdf.Name)
                                Select Case fld.Name
                                    ' The dropped field and the new field have the same name. Any
                                    ' index that covers one of these fields would block the
                                    ' delete, because no index step is taken here.
                                    Case "E010", "E011", "E012", "E013"

                                        For Each fld2 As DAO.Field In DaoAccess.TableDefs_Fields(2, tdf.Name)
                                            If fld2.Name = fld.Name Then
                                                Call Delete_Fields(2, tdf.Name, fld2.Name)
                                                Exit For
                                            End If
                                        Next

                                        ' The recreated field takes the template's type, size,
                                        ' Required and DefaultValue settings, and AllowZeroLength
                                        ' as well for text and memo fields.
                                        Dim newField As DAO.Field = CreateField(fld.Name, fld.Type, fld.Size)

                                        Select Case fld.Type
                                            Case DAO.DataTypeEnum.dbText, DAO.DataTypeEnum.dbMemo
                                                newField.AllowZeroLength = fld.AllowZeroLength
                                        End Select

                                        newField.Required = fld.Required
                                        newField.DefaultValue = fld.DefaultValue
                                        DaoAccess.SetField(newField)
                                        DaoAccess.Append_Fields()
                                End Select
                            Next

                            If Len(LINK) <> 0 Then

                                OleDbConnections(4) = OpenDatabase(4, 0, LINK, False, False, ";PWD=" & "<LINK_DB_PASSWORD>" & ";")

                                ' リンクテーブルの削除
                                For Each Database_TableDef As Models.dbTableDef In Database_TableDefs(4)

                                    With Database_TableDef
                                        If .TABLE_NAME = "C" & Mid(strTBLName, 2) Or .TABLE_NAME = "U" & Mid(strTBLName, 2) Then
                                            Call Delete_TableDef(4, .TABLE_NAME)
                                        End If
                                    End With
                                Next

                                Call Close_Database(4)
                                OleDbConnections(4) = Nothing

                            End If
                    End Select
                Next

                Call Close_Database(3)
                OleDbConnections(3) = Nothing

                AddLog(0, M000, M001, A011, A012, "更新=35", 0, "ctﾕｰｻﾞｰ.mdb T282 を更新しました。", "")

            End If

            ' ﾕｰｻﾞｰ(T276)
            If Recordset_Field_Value(4, "I000", False) < 36 Then

                frm._Label_1.Text = "ﾕｰｻﾞｰ(T276) 更新中"
                frm._Label_1.Refresh()

                mdlname = App_Path + "CTV.mdb"

                OleDbConnections(3) = OpenDatabase(3, 0, mdlname, False, False, ";PWD=" & "<UPDATE_DB_PASSWORD>" & ";")

                For Each lst_DatabaseTDef2 As Models.dbTableDef In Database_TableDefs(2)
                    With lst_DatabaseTDef2
                        Select Case .TABLE_NAME
                            Case "T276"

                                ' 使用キーセット
                                Recordsets(2) = OpenRecordset(2, 2, .TABLE_NAME, DAO.RecordsetTypeEnum.dbOpenTable, Nothing, 0)
                                Recordset_Index(2, 0) = "Key00"

                                ' T276 テーブルに更新
                                L000 = 0
                                Call Seek_Recordset(2, ">", L000, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
                                If Recordset_NoMatch(2, False) = False Then
                                    Do Until Recordset_EOF(2)
                                        If Recordset_Field_Value(2, "L000", False) = L000 And Recordset_Field_Value(2, "L001", False) < 10000 Then
                                        Else
                                            Exit Do
                                        End If

                                        Call Delete_Recordset(2, 0, 0, "")
                                        MoveNext_Recordset(2)
                                    Loop
                                End If

                                ' 使用キーセット
                                Recordsets(3) = OpenRecordset(3, 3, .TABLE_NAME, DAO.RecordsetTypeEnum.dbOpenTable, Nothing, 0)
                                Recordset_Index(3, 0) = "Key00"

                                ' The copy starts from the same seek position in the template and
                                ' stops at the first row that has another L000 or an L001 of 10000
                                ' or more.
                                Call Seek_Recordset(3, ">", L000, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
                                If Recordset_NoMatch(3, False) = False Then

                                    Do Until Recordset_EOF(3)
                                        If Recordset_Field_Value(3, "L000", False) = L000 And Recordset_Field_Value(3, "L001", False) < 10000 Then
                                        Else
                                            Exit Do
                                        End If

                                        ' データレコード時の処理
                                        Call AddNew_Recordset(2, 0, 0, "")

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

                        End Select
                    End With
                Next

                Call Close_Database(3)
                OleDbConnections(3) = Nothing

                AddLog(0, M000, M001, A011, A012, "更新=36", 0, "ctﾕｰｻﾞｰ.mdb T276 を更新しました。", "")
            End If

            ' The 37 step adds one T216 row from the template when the slot 2 table lacks it. An
            ' existing row with that key is left untouched.
            If Recordset_Field_Value(4, "I000", False) < 37 Then

                frm._Label_1.Text = "ﾕｰｻﾞｰ(T216) 更新中"
                frm._Label_1.Refresh()

                mdlname = App_Path + "CTV.mdb"

                OleDbConnections(3) = OpenDatabase(3, 0, mdlname, False, False, ";PWD=" & "<UPDATE_DB_PASSWORD>" & ";")
                For Each th_tbl As Models.dbTableDef In Database_TableDefs(2)
                    With th_tbl
                        Select Case .TABLE_NAME
                            Case "T216"

                                ' 使用キーセット
                                Recordsets(2) = OpenRecordset(2, 2, .TABLE_NAME, DAO.RecordsetTypeEnum.dbOpenTable, Nothing, 0)
                                Recordset_Index(2, 0) = "Key00"

                                Recordsets(3) = OpenRecordset(3, 3, .TABLE_NAME, DAO.RecordsetTypeEnum.dbOpenTable, Nothing, 0)
                                Recordset_Index(3, 0) = "Key00"

                                ' An "=" seek needs all four key values (0, 9 and the two fixed
                                ' dates in the call) to match. If the template has no such row,
                                ' the step changes nothing.
                                Call Seek_Recordset(3, "=", 0, 9, (New DateTime(1997, 1, 1, 0, 0, 0, 0)), (New DateTime(2099, 12, 31, 0, 0, 0, 0)), Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
                                If Recordset_NoMatch(3, False) = False Then

                                    Seek_Recordset(2, "=", 0, 9, (New DateTime(1997, 1, 1, 0, 0, 0, 0)), (New DateTime(2099, 12, 31, 0, 0, 0, 0)), Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
                                    ' The row is added only when the same exact-key seek finds
                                    ' nothing in slot 2, so running the step twice adds no
                                    ' duplicate.
                                    If Recordset_NoMatch(2, False) Then
                                        Call AddNew_Recordset(2, 0, 0, "")

                                        For Each fld As DAO.Field In DaoAccess.Recordset_Fields2(3)
                                            Recordset_Field_Value(2, fld.Name, False) = Recordset_Field_Value(3, fld.Name, False)
                                        Next

                                        Call Update_Recordset(2, 0, 0, "")
                                    End If
                                End If

                                Call Close_Recordset(2)
                                Recordsets(2) = Nothing
                                Call Close_Recordset(3)
                                Recordsets(3) = Nothing
                        End Select
                    End With
                Next

                Call Close_Database(3)
                OleDbConnections(3) = Nothing

                AddLog(0, M000, M001, A011, A012, "更新=37", 0, "ctﾕｰｻﾞｰ.mdb T216 を更新しました。", "")

            End If

            ' This is reached only if every due step finished without an exception.
            Wrt_Flg = True

        Catch sErr As Exception
            ' All four handles are closed regardless of which step failed.
            Call Close_Recordset(2) : Call Close_Recordset(3) : Call Close_Database(3) : Call Close_Database(4)
            AddLog(0, M000, M001, A011, A012, "", 1, "", sErr.Message + sErr.StackTrace)
            ' M000 is ByRef, so the caller sees -1 together with the False return value.
            M000 = -1
        End Try
        Data_Update_C_Sub2 = Wrt_Flg

    End Function

End Module
