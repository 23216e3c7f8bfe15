Option Strict Off
Option Explicit On

Imports H2.Sekisan

Partial Module ModuB

    ''' <summary>
    ''' Applies every T330 upgrade step whose number is above the version read from field I000 of
    ''' recordset 4, in order from 63 to 69. Each step checks "&lt; n", so a table at version 62
    ''' runs all seven steps and one at 68 runs only step 69. This function reads the version but
    ''' never writes it. Calling it again before the version is advanced repeats the steps, and
    ''' steps 66 and 67 give a different result when repeated. It returns True only when every step
    ''' that applied has finished. Any exception is logged and the result stays False. Nothing here
    ''' rolls back rows that earlier steps already wrote.
    ''' </summary>
    Public Function Data_Update_D_Sub1(frm As Object, A011 As String, A012 As String, Key As String, ByRef M000 As Integer, ByRef M001 As Integer, A11B As String, A11C As String) As Boolean
        Dim result As Boolean = False
        ' dbName holds the template path App_Path & "CTV.mdb" in steps 63 to 65. Step 66
        ' overwrites it with other text, and no later step reads it as a path.
        Dim dbName As String = ""
        Dim Table_Name As String = ""
        ' L000, A001, I000 and s2 are the four Key00 values of one T330 row, in index order:
        ' level, group name (stored in field A000), group number, and slot text (stored in field
        ' A001). Values left over from one block carry into the next, so each block sets every
        ' part it seeks with before seeking.
        Dim L000 As Integer = 0
        Dim I000 As Integer = 0
        Dim A001 As String = ""
        ' s1 counts slot numbers, list positions and base choices. s2 and s3 hold slot numbers as
        ' ten-digit text, usually the source and the target of a move.
        Dim s1 As Integer = 0
        Dim s3 As String = ""
        ' L001 is used only by the level-2 part of step 66. It lets that part look at levels 1 and
        ' 0 without changing L000.
        Dim L001 As Integer = 0
        Dim s2 As String = ""

        Dim strSetting As String = ""
        Dim strInitial As String = ""
        ' ln runs from 0 to 10 and adds 1000 * ln to a base group number. Each base therefore
        ' stands for eleven groups; base 11, for example, covers 11, 1011 and so on up to 10011.
        Dim ln As Integer = 0
        ' j picks an entry from a Choose list or a sibling group offset. aa is the slot counter
        ' for the step-65 shifts.
        Dim j As Integer = 0
        Dim aa As Integer = 0
        Dim ln_max As Integer = 0
        ' Add_Adapter_Flag is set only in step 66, from the registry, and stays False when step 66
        ' does not run. It decides the width value, the values written for slots 38 and 44, and
        ' whether the caps apply.
        Dim Add_Adapter_Flag As Boolean = False
        ' taiKohosei has two uses. In step 66 it marks that slot 44's value triggers the caps. In
        ' step 69 it holds the dialog result and then whether a new setting came back.
        Dim taiKohosei As Boolean = False
        ' One Dictionary serves every step. In the rotations and copies it holds slot values keyed
        ' by slot offset as text ("0", "1", and so on). In step 69 it carries named values to and
        ' from Show_Kihon. Every use clears it before adding, because Add would otherwise meet
        ' keys left from the last use.
        Dim Hash_txt As New Dictionary(Of String, Object)

        Try

            ' Each threshold is compared with the version still stored in recordset 4. For a
            ' stored version of 64, steps 63 and 64 are skipped and steps 65 to 69 all run in this
            ' one call.
            If Recordset_Field_Value(4, "I000", False) < 63 Then
                dbName = App_Path & "CTV.mdb"
                ' The template CTV.mdb is opened in connection slot 3 from App_Path. App_Path is
                ' joined directly, so it must end with a path separator.
                OleDbConnections(3) = OpenDatabase(3, 0, dbName, False, False, ";PWD=YOUR_DB_PASSWORD;")
                ' The tables of database 2 are scanned only to find T330. If it is absent nothing
                ' changes, but the step is still logged below.
                For Each tdf As DAO.TableDef In DaoAccess.TableDefs(2)
                    Table_Name = tdf.Name
                    ' Only a table named exactly T330 is processed. Every other table of database
                    ' 2 is passed over, and each later step uses the same test.
                    If Table_Name = "T330" Then
                        ' frm is late bound under Option Strict Off and must expose _Label_1.
                        ' Otherwise a MissingMemberException ends the upgrade through the Catch.
                        ' Refresh repaints at once, because the loop holds the UI thread.
                        frm._Label_1.Text = "初期値 更新中"
                        frm._Label_1.Refresh()

                        ' The learning file's T330 is opened in recordset slot 2 on connection 2,
                        ' as a table-type recordset. That type is what allows an index to be set
                        ' and Seek to be used.
                        Recordsets(2) = OpenRecordset(2, 2, tdf.Name, DAO.RecordsetTypeEnum.dbOpenTable, Nothing, 0)
                        Recordset_Index(2, 0) = "Key00"
                        ' Recordset 3 is the source of template rows. It uses the same Key00
                        ' index, so it is sought with the same key order as recordset 2.
                        Recordsets(3) = OpenRecordset(3, 3, tdf.Name, DAO.RecordsetTypeEnum.dbOpenTable, Nothing, 0)
                        Recordset_Index(3, 0) = "Key00"
                        ' Step 63 touches only the group with A000 = "T000_ss" and I000 = 30.
                        ' These two values stay fixed for the whole step while L000 changes.
                        A001 = "T000_ss"
                        I000 = 30
                        L000 = 0
                        ' Index Key00 is sought with values in the order L000, A000, I000, A001.
                        ' The local variable A001 holds the value for field A000, while s2 and s3
                        ' hold the value for field A001. A partial-key ">" seek only gives a
                        ' starting point, which is why the loop below checks the three leading
                        ' fields.
                        Seek_Recordset(2, ">", L000, A001, I000, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)

                        ' Level 0 of this group is replaced wholesale: every existing row is
                        ' deleted, then the template's rows are copied in. Levels 1 and 2 are
                        ' renumbered further down so that their stored values are kept.
                        If Not Recordset_NoMatch(2, False) Then
                            ' The group test is what keeps the deletion from running on to the end
                            ' of the table. The seek leaves the cursor on the first row past the
                            ' key, and the table carries on past the group.
                            Do Until Recordset_EOF(2)
                                If Not (Recordset_Field_Value(2, "L000", False) = L000 And Recordset_Field_Value(2, "A000", False) = A001 And Recordset_Field_Value(2, "I000", False) = I000) Then
                                    Exit Do
                                End If
                                frm._Label_1.Text = Recordset_Field_Value(2, "A000", False) & " 削除中"
                                frm._Label_1.Refresh()
                                ' After Delete the current record is gone, so MoveNext is what
                                ' steps to the next row. The loop stops at the first row outside
                                ' the group.
                                Delete_Recordset(2, 0, 0, "")
                                MoveNext_Recordset(2)
                            Loop
                        End If

                        ' Level 0 is now sought in the template, recordset 3. Its rows are copied
                        ' in Key00 order until its group ends, so the learning file's level 0 ends
                        ' up holding exactly the template's rows for this group.
                        L000 = 0
                        Seek_Recordset(3, ">", L000, A001, I000, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)

                        ' If the template has no rows for this group, level 0 of the learning file
                        ' stays empty after the deletion above.
                        If Not Recordset_NoMatch(3, False) Then
                            Do Until Recordset_EOF(3)
                                If Not (Recordset_Field_Value(3, "L000", False) = L000 And Recordset_Field_Value(3, "A000", False) = A001 And Recordset_Field_Value(3, "I000", False) = I000) Then
                                    Exit Do
                                End If
                                frm._Label_1.Text = Recordset_Field_Value(3, "A000", False) & " 更新中"
                                frm._Label_1.Refresh()
                                ' Every field is copied by name from the template row, including
                                ' the key fields. Both T330 tables must therefore share their
                                ' field names.
                                AddNew_Recordset(2, 0, 0, "")

                                ' The template's key fields hold level 0, T000_ss and 30, so each
                                ' copied row lands in the group just emptied. Because that group
                                ' was cleared first, no copied key meets an old row.
                                For Each fld As DAO.Field In DaoAccess.Recordset_Fields2(3)
                                    Recordset_Field_Value(2, fld.Name, False) = Recordset_Field_Value(3, fld.Name, False)
                                Next
                                Update_Recordset(2, 0, 0, "")
                                ' Only the template cursor moves forward here. AddNew and Update
                                ' on recordset 2 do not move recordset 3.
                                MoveNext_Recordset(3)
                            Loop
                        End If

                        ' Levels 1 and 2 are renumbered in bands from the top down. Each band
                        ' first deletes the targets that no source holds, then moves rows up by
                        ' a fixed gap, then inserts blank rows into the gaps. Net result: old
                        ' 29–34 become 37–42 (+8), old 26–28 become 32–34 (+6), old 23–25 become
                        ' 27–29 (+4) and old 20–22 become 22–24 (+2). New rows appear at 20, 21,
                        ' 25, 26, 30, 31, 35 and 36. The bands must run in this order, because
                        ' each band's targets were emptied by the bands before it.
                        For s1 = 42 To 37 Step -1
                            ' Levels 1 and 2 are handled the same way. Level 0 takes no part in
                            ' the renumbering because it was rebuilt above.
                            For L000 = 1 To 2
                                ' Ten-digit zero padding, e.g. 42 → "0000000042", keeps the text
                                ' key ordered the same way as the numbers.
                                s2 = s1.ToString("0000000000")
                                Seek_Recordset(2, "=", L000, A001, I000, s2, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
                                If Not Recordset_NoMatch(2, False) Then
                                    ' Whatever was stored at old slots 37 to 42 on levels 1 and 2
                                    ' is dropped here, before the rows from 29 to 34 move into
                                    ' those slots.
                                    Delete_Recordset(2, 0, 0, "")
                                End If
                            Next
                        Next


                        ' s1 = 42 moves the row at 34 to 42, and s1 = 37 moves the row at 29 to
                        ' 37. The targets were deleted just above.
                        For s1 = 42 To 37 Step -1
                            For L000 = 1 To 2
                                s2 = (s1 - 8).ToString("0000000000")
                                s3 = s1.ToString("0000000000")
                                ' When the source slot is missing at a level, its target stays
                                ' empty at that level. The blank-row inserts below do not cover 37
                                ' to 42, so such a slot remains absent.
                                Seek_Recordset(2, "=", L000, A001, I000, s2, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
                                If Not Recordset_NoMatch(2, False) Then
                                    Edit_Recordset(2, 0, 0, "")
                                    Recordset_Field_Value(2, "A001", False) = s3
                                    Update_Recordset(2, 0, 0, "")
                                End If
                            Next
                        Next

                        ' A blank row (M010 "0", M900 "") is added only at levels where the group
                        ' already has rows and the slot is still free.
                        For s1 = 36 To 35 Step -1
                            For L000 = 1 To 2
                                Seek_Recordset(2, ">", L000, A001, I000, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
                                If Not Recordset_NoMatch(2, False) Then
                                    ' This confirms the ">" seek landed inside the group at this
                                    ' level and not on a later group.
                                    If (Recordset_Field_Value(2, "L000", False) = L000 And Recordset_Field_Value(2, "A000", False) = A001 And Recordset_Field_Value(2, "I000", False) = I000) Then
                                        s2 = s1.ToString("0000000000")
                                        Seek_Recordset(2, "=", L000, A001, I000, s2, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
                                        ' No band touches old rows at 35 and 36. Where those rows
                                        ' exist they are kept as they were, and no blank row is
                                        ' written over them.
                                        If Recordset_NoMatch(2, False) Then
                                            AddNew_Recordset(2, 0, 0, "")
                                            Recordset_Field_Value(2, "L000", False) = L000
                                            Recordset_Field_Value(2, "A000", False) = A001
                                            Recordset_Field_Value(2, "I000", False) = I000
                                            Recordset_Field_Value(2, "A001", False) = s2
                                            ' A new row receives only the four key fields, M010
                                            ' and M900. Any other field is left at what the table
                                            ' gives a new record.
                                            Recordset_Field_Value(2, "M010", False) = "0"
                                            Recordset_Field_Value(2, "M900", False) = ""
                                            Update_Recordset(2, 0, 0, "")
                                        End If
                                    End If
                                End If
                            Next
                        Next

                        ' Old 32 to 34 already moved to 40 to 42, so this delete normally finds
                        ' nothing. It clears the targets before old 26 to 28 move in.
                        For s1 = 34 To 32 Step -1
                            For L000 = 1 To 2
                                s2 = s1.ToString("0000000000")
                                Seek_Recordset(2, "=", L000, A001, I000, s2, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
                                If Not Recordset_NoMatch(2, False) Then
                                    Delete_Recordset(2, 0, 0, "")
                                End If
                            Next
                        Next


                        For s1 = 34 To 32 Step -1
                            For L000 = 1 To 2
                                ' The source is six slots lower: s1 = 34 takes old 28, and s1 = 32
                                ' takes old 26.
                                s2 = (s1 - 6).ToString("0000000000")
                                s3 = s1.ToString("0000000000")
                                Seek_Recordset(2, "=", L000, A001, I000, s2, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
                                If Not Recordset_NoMatch(2, False) Then
                                    Edit_Recordset(2, 0, 0, "")
                                    Recordset_Field_Value(2, "A001", False) = s3
                                    Update_Recordset(2, 0, 0, "")
                                End If
                            Next
                        Next

                        ' Old 30 and 31 went to 38 and 39 in the first move band. At any level
                        ' where the group exists, both slots therefore receive blank rows.
                        For s1 = 31 To 30 Step -1
                            For L000 = 1 To 2
                                Seek_Recordset(2, ">", L000, A001, I000, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)

                                If Not Recordset_NoMatch(2, False) Then
                                    If Recordset_Field_Value(2, "L000", False) = L000 And Recordset_Field_Value(2, "A000", False) = A001 And Recordset_Field_Value(2, "I000", False) = I000 Then
                                        s2 = s1.ToString("0000000000")
                                        Seek_Recordset(2, "=", L000, A001, I000, s2, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)

                                        If Recordset_NoMatch(2, False) Then
                                            AddNew_Recordset(2, 0, 0, "")
                                            Recordset_Field_Value(2, "L000", False) = L000
                                            Recordset_Field_Value(2, "A000", False) = A001
                                            Recordset_Field_Value(2, "I000", False) = I000
                                            Recordset_Field_Value(2, "A001", False) = s2
                                            Recordset_Field_Value(2, "M010", False) = "0"
                                            Recordset_Field_Value(2, "M900", False) = ""
                                            Update_Recordset(2, 0, 0, "")
                                        End If
                                    End If
                                End If
                            Next
                        Next

                        ' Old 27 and 28 have moved to 33 and 34, and old 29 to 37. This band again
                        ' only clears its own targets.
                        For s1 = 29 To 27 Step -1
                            For L000 = 1 To 2
                                s2 = s1.ToString("0000000000")
                                Seek_Recordset(2, "=", L000, A001, I000, s2, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
                                If Not Recordset_NoMatch(2, False) Then
                                    Delete_Recordset(2, 0, 0, "")
                                End If
                            Next
                        Next


                        For s1 = 29 To 27 Step -1
                            For L000 = 1 To 2
                                ' The source is four slots lower: 29 takes old 25, 28 takes old
                                ' 24, and 27 takes old 23.
                                s2 = (s1 - 4).ToString("0000000000")
                                s3 = s1.ToString("0000000000")
                                Seek_Recordset(2, "=", L000, A001, I000, s2, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
                                If Not Recordset_NoMatch(2, False) Then
                                    Edit_Recordset(2, 0, 0, "")
                                    Recordset_Field_Value(2, "A001", False) = s3
                                    Update_Recordset(2, 0, 0, "")
                                End If
                            Next
                        Next


                        ' Old 25 moved to 29 and old 26 to 32, which leaves 25 and 26 free for
                        ' blank rows.
                        For s1 = 26 To 25 Step -1
                            For L000 = 1 To 2
                                Seek_Recordset(2, ">", L000, A001, I000, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)

                                If Not Recordset_NoMatch(2, False) Then
                                    If Recordset_Field_Value(2, "L000", False) = L000 And Recordset_Field_Value(2, "A000", False) = A001 And Recordset_Field_Value(2, "I000", False) = I000 Then
                                        s2 = s1.ToString("0000000000")
                                        Seek_Recordset(2, "=", L000, A001, I000, s2, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)

                                        If Recordset_NoMatch(2, False) Then
                                            AddNew_Recordset(2, 0, 0, "")
                                            Recordset_Field_Value(2, "L000", False) = L000
                                            Recordset_Field_Value(2, "A000", False) = A001
                                            Recordset_Field_Value(2, "I000", False) = I000
                                            Recordset_Field_Value(2, "A001", False) = s2
                                            Recordset_Field_Value(2, "M010", False) = "0"
                                            Recordset_Field_Value(2, "M900", False) = ""
                                            Update_Recordset(2, 0, 0, "")
                                        End If
                                    End If
                                End If
                            Next
                        Next

                        ' Old 23 and 24 have moved to 27 and 28, so this clears the targets for
                        ' the last band.
                        For s1 = 24 To 23 Step -1
                            For L000 = 1 To 2
                                s2 = s1.ToString("0000000000")
                                Seek_Recordset(2, "=", L000, A001, I000, s2, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
                                If Not Recordset_NoMatch(2, False) Then
                                    Delete_Recordset(2, 0, 0, "")
                                End If
                            Next
                        Next


                        ' This band is the only one where sources and targets overlap (22 is
                        ' both), so the descending order matters. Row 22 moves to 24 before row 20
                        ' moves into 22. Going upward would move 20 onto a slot that row 22 still
                        ' holds.
                        For s1 = 24 To 22 Step -1
                            For L000 = 1 To 2
                                ' The source is two slots lower: 24 takes old 22, 23 takes old 21,
                                ' and 22 takes old 20.
                                s2 = (s1 - 2).ToString("0000000000")
                                s3 = s1.ToString("0000000000")
                                Seek_Recordset(2, "=", L000, A001, I000, s2, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
                                If Not Recordset_NoMatch(2, False) Then
                                    Edit_Recordset(2, 0, 0, "")
                                    Recordset_Field_Value(2, "A001", False) = s3
                                    Update_Recordset(2, 0, 0, "")
                                End If
                            Next
                        Next


                        ' Old 20 and 21 have moved to 22 and 23, so the last blank rows go into 20
                        ' and 21.
                        For s1 = 21 To 20 Step -1
                            For L000 = 1 To 2
                                Seek_Recordset(2, ">", L000, A001, I000, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)

                                If Not Recordset_NoMatch(2, False) Then
                                    If Recordset_Field_Value(2, "L000", False) = L000 And Recordset_Field_Value(2, "A000", False) = A001 And Recordset_Field_Value(2, "I000", False) = I000 Then
                                        s2 = s1.ToString("0000000000")
                                        Seek_Recordset(2, "=", L000, A001, I000, s2, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)

                                        If Recordset_NoMatch(2, False) Then
                                            AddNew_Recordset(2, 0, 0, "")
                                            Recordset_Field_Value(2, "L000", False) = L000
                                            Recordset_Field_Value(2, "A000", False) = A001
                                            Recordset_Field_Value(2, "I000", False) = I000
                                            Recordset_Field_Value(2, "A001", False) = s2
                                            Recordset_Field_Value(2, "M010", False) = "0"
                                            Recordset_Field_Value(2, "M900", False) = ""
                                            Update_Recordset(2, 0, 0, "")
                                        End If
                                    End If
                                End If
                            Next
                        Next

                        ' Both recordsets are closed inside the table loop, so each later step
                        ' that needs them opens them again.
                        Close_Recordset(2)
                        Recordsets(2) = Nothing

                        Close_Recordset(3)
                        Recordsets(3) = Nothing

                    End If '(tdf.Name)
                Next

                ' The template connection is closed only after all tables have been scanned, and
                ' it is not needed again until step 64 reopens it.
                Close_Database(3)
                OleDbConnections(3) = Nothing
                ' The log entry is written whether or not T330 was found.
                AddLog(0, M000, M001, A011, A012, "更新=63", 0, "ct学習.mdb T330 を更新しました。", "")
            End If

            ' Step 64 reopens the template, because step 63 closed connection 3 at its end. When
            ' the stored version is already 63, this is the first time the template is opened in
            ' the call.
            If Recordset_Field_Value(4, "I000", False) < 64 Then
                dbName = App_Path & "CTV.mdb"
                OleDbConnections(3) = OpenDatabase(3, 0, dbName, False, False, ";PWD=YOUR_DB_PASSWORD;")
                For Each tdf As DAO.TableDef In DaoAccess.TableDefs(2)
                    Table_Name = tdf.Name
                    If Table_Name = "T330" Then
                        frm._Label_1.Text = "初期値 更新中"
                        frm._Label_1.Refresh()

                        Recordsets(2) = OpenRecordset(2, 2, tdf.Name, DAO.RecordsetTypeEnum.dbOpenTable, Nothing, 0)
                        Recordset_Index(2, 0) = "Key00"
                        Recordsets(3) = OpenRecordset(3, 3, tdf.Name, DAO.RecordsetTypeEnum.dbOpenTable, Nothing, 0)
                        Recordset_Index(3, 0) = "Key00"
                        ' Step 64 works on group INI_E210 with I000 = -1 and adds slots 28 and 29.
                        ' s2 is set once here and reused by the level loop below.
                        A001 = "INI_E210"
                        I000 = -1
                        s1 = 28
                        s2 = s1.ToString("0000000000")
                        L000 = 0
                        ' Level 0 gets the row from the template only when it is missing there. An
                        ' existing row is never overwritten.
                        Seek_Recordset(2, "=", L000, A001, I000, s2, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
                        ' The template is read only when the learning file lacks the level-0 slot.
                        ' A row is added only when the template has that slot; otherwise level 0
                        ' stays as it is.
                        If Recordset_NoMatch(2, False) Then
                            Seek_Recordset(3, "=", L000, A001, I000, s2, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
                            If Not Recordset_NoMatch(3, False) Then
                                AddNew_Recordset(2, 0, 0, "")
                                ' Every template field is copied, keys included, so the new row
                                ' gets level 0, INI_E210, -1 and slot 28 from the template row
                                ' itself.
                                For Each fld As DAO.Field In DaoAccess.Recordset_Fields2(3)
                                    Recordset_Field_Value(2, fld.Name, False) = Recordset_Field_Value(3, fld.Name, False)
                                Next
                                Update_Recordset(2, 0, 0, "")
                            End If
                        End If

                        ' Levels 1 and 2 get a fixed row (M010 "-1") only where the INI_E210 group
                        ' already exists and the slot is free.
                        For L000 = 1 To 2
                            ' A level counts as having the group when the row the ">" seek lands
                            ' on carries the same level, group name and group number. The template
                            ' is not consulted for levels 1 and 2.
                            Seek_Recordset(2, ">", L000, A001, I000, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
                            If Not Recordset_NoMatch(2, False) Then
                                If Recordset_Field_Value(2, "L000", False) = L000 And Recordset_Field_Value(2, "A000", False) = A001 And Recordset_Field_Value(2, "I000", False) = I000 Then
                                    Seek_Recordset(2, "=", L000, A001, I000, s2, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
                                    If Recordset_NoMatch(2, False) Then
                                        AddNew_Recordset(2, 0, 0, "")

                                        Recordset_Field_Value(2, "L000", False) = L000
                                        Recordset_Field_Value(2, "A000", False) = A001
                                        Recordset_Field_Value(2, "I000", False) = I000
                                        Recordset_Field_Value(2, "A001", False) = s2
                                        Recordset_Field_Value(2, "M010", False) = "-1"
                                        ' Levels 1 and 2 receive fixed values, M010 "-1" and a
                                        ' fixed M900 text. These do not depend on what the
                                        ' template holds for level 0.
                                        Recordset_Field_Value(2, "M900", False) = "ｽｸﾗｯﾌﾟ費"
                                        Update_Recordset(2, 0, 0, "")
                                    End If
                                End If
                            End If
                        Next

                        ' Slot 29 follows the same pattern: a template copy at level 0, then a
                        ' fixed row at levels 1 and 2 where the group exists.
                        s1 = 29
                        s2 = s1.ToString("0000000000")
                        L000 = 0
                        Seek_Recordset(2, "=", L000, A001, I000, s2, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
                        If Recordset_NoMatch(2, False) Then
                            Seek_Recordset(3, "=", L000, A001, I000, s2, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
                            If Not Recordset_NoMatch(3, False) Then
                                AddNew_Recordset(2, 0, 0, "")
                                For Each fld As DAO.Field In DaoAccess.Recordset_Fields2(3)
                                    Recordset_Field_Value(2, fld.Name, False) = Recordset_Field_Value(3, fld.Name, False)
                                Next
                                Update_Recordset(2, 0, 0, "")
                            End If
                        End If

                        For L000 = 1 To 2
                            Seek_Recordset(2, ">", L000, A001, I000, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
                            If Not Recordset_NoMatch(2, False) Then
                                If Recordset_Field_Value(2, "L000", False) = L000 And Recordset_Field_Value(2, "A000", False) = A001 And Recordset_Field_Value(2, "I000", False) = I000 Then

                                    Seek_Recordset(2, "=", L000, A001, I000, s2, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
                                    If Recordset_NoMatch(2, False) Then
                                        AddNew_Recordset(2, 0, 0, "")

                                        Recordset_Field_Value(2, "L000", False) = L000
                                        Recordset_Field_Value(2, "A000", False) = A001
                                        Recordset_Field_Value(2, "I000", False) = I000
                                        Recordset_Field_Value(2, "A001", False) = s2
                                        Recordset_Field_Value(2, "M010", False) = "-1"
                                        Recordset_Field_Value(2, "M900", False) = "週休補正区分"
                                        Update_Recordset(2, 0, 0, "")
                                    End If
                                End If
                            End If
                        Next

                        Close_Recordset(2)
                        Recordsets(2) = Nothing

                        Close_Recordset(3)
                        Recordsets(3) = Nothing

                    End If '(tdf.Name)
                Next

                ' The template connection is closed at the end of each of steps 63 to 65 and
                ' opened again at the start of the next one.
                Close_Database(3)
                OleDbConnections(3) = Nothing
                AddLog(0, M000, M001, A011, A012, "更新=64", 0, "ct学習.mdb T330 を更新しました。", "")
            End If

            ' Step 65 renumbers and fills slots in two families: group 20 of E230_ss and E250_ss,
            ' then 42 E200_ss groups. Every new row in this step takes M010 and M900 from the
            ' template's level-0 row at the same slot.
            If Recordset_Field_Value(4, "I000", False) < 65 Then
                dbName = App_Path & "CTV.mdb"
                OleDbConnections(3) = OpenDatabase(3, 0, dbName, False, False, ";PWD=YOUR_DB_PASSWORD;")
                For Each tdf As DAO.TableDef In DaoAccess.TableDefs(2)
                    Table_Name = tdf.Name
                    If Table_Name = "T330" Then
                        frm._Label_1.Text = "初期値 更新中"
                        frm._Label_1.Refresh()

                        Recordsets(2) = OpenRecordset(2, 2, tdf.Name, DAO.RecordsetTypeEnum.dbOpenTable, Nothing, 0)
                        Recordset_Index(2, 0) = "Key00"
                        Recordsets(3) = OpenRecordset(3, 3, tdf.Name, DAO.RecordsetTypeEnum.dbOpenTable, Nothing, 0)
                        Recordset_Index(3, 0) = "Key00"
                        For j = 1 To 2
                            ' j = 1 gives "E230_ss" and j = 2 gives "E250_ss". Choose returns an
                            ' Object, so the result is converted before "_ss" is appended.
                            A001 = Convert.ToString(Choose(j, "E230", "E250")) & "_ss"
                            ' Choose returns 20 for both j values, so both groups use I000 = 20.
                            I000 = Choose(j, 20, 20)
                            ' Row aa moves to aa + 4 only when the target slot is empty, so an
                            ' existing row is never overwritten. Descending order clears 23 → 27
                            ' before 19 → 23 needs slot 23. Net for this step: old 11–23 become
                            ' 15–27, old 8–10 become 10–12, and new rows 8, 9, 13 and 14 come from
                            ' the template.
                            For aa = 23 To 11 Step -1
                                s2 = aa.ToString("0000000000")
                                s3 = (aa + 4).ToString("0000000000")
                                ' Each level is shifted on its own. A level that lacks a given
                                ' source row is skipped for that slot only.
                                For L000 = 0 To 2
                                    ' The target is checked first. If slot aa + 4 is already
                                    ' filled, the row at aa is not moved, and slot aa then stays
                                    ' filled for the move of aa - 4. Example: with a row already
                                    ' at 27, old 23 stays at 23, so old 19 stays at 19, and so on
                                    ' down the chain.
                                    Seek_Recordset(2, "=", L000, A001, I000, s3, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
                                    If Recordset_NoMatch(2, False) Then
                                        Seek_Recordset(2, "=", L000, A001, I000, s2, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
                                        If Not Recordset_NoMatch(2, False) Then
                                            Edit_Recordset(2, 0, 0, "")
                                            Recordset_Field_Value(2, "A001", False) = s3
                                            Update_Recordset(2, 0, 0, "")
                                        End If
                                    End If
                                Next
                            Next

                            For aa = 13 To 14 Step 1
                                s2 = aa.ToString("0000000000")
                                L000 = 0
                                ' The template is always read at level 0. The template's level-0
                                ' M010 and M900 supply the new row at every level.
                                Seek_Recordset(3, "=", 0, A001, I000, s2, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
                                ' The template row is looked up first. Without it, no level
                                ' receives a row at this slot, even where the learning file's
                                ' group exists.
                                If Not Recordset_NoMatch(3, False) Then
                                    ' Level 0 receives the row whether or not the group already
                                    ' has other level-0 rows. Levels 1 and 2 below require the
                                    ' group to exist first.
                                    Seek_Recordset(2, "=", L000, A001, I000, s2, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
                                    If Recordset_NoMatch(2, False) Then
                                        AddNew_Recordset(2, 0, 0, "")
                                        Recordset_Field_Value(2, "L000", False) = L000
                                        Recordset_Field_Value(2, "A000", False) = A001
                                        Recordset_Field_Value(2, "I000", False) = I000
                                        Recordset_Field_Value(2, "A001", False) = s2
                                        Recordset_Field_Value(2, "M010", False) = Recordset_Field_Value(3, "M010", False)
                                        Recordset_Field_Value(2, "M900", False) = Recordset_Field_Value(3, "M900", False)
                                        Update_Recordset(2, 0, 0, "")
                                    End If
                                End If

                                ' Levels 1 and 2 get the row only when the group already has rows
                                ' at that level and the template has the slot.
                                For L000 = 1 To 2
                                    Seek_Recordset(2, ">", L000, A001, I000, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
                                    If Not Recordset_NoMatch(2, False) Then
                                        If Recordset_Field_Value(2, "L000", False) = L000 And Recordset_Field_Value(2, "A000", False) = A001 And Recordset_Field_Value(2, "I000", False) = I000 Then
                                            Seek_Recordset(3, "=", 0, A001, I000, s2, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
                                            If Not Recordset_NoMatch(3, False) Then
                                                Seek_Recordset(2, "=", L000, A001, I000, s2, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
                                                ' An existing row at this slot is never overwritten
                                                ' at any level. Only an absent slot is created.
                                                If Recordset_NoMatch(2, False) Then
                                                    AddNew_Recordset(2, 0, 0, "")
                                                    Recordset_Field_Value(2, "L000", False) = L000
                                                    Recordset_Field_Value(2, "A000", False) = A001
                                                    Recordset_Field_Value(2, "I000", False) = I000
                                                    Recordset_Field_Value(2, "A001", False) = s2
                                                    Recordset_Field_Value(2, "M010", False) = Recordset_Field_Value(3, "M010", False)
                                                    Recordset_Field_Value(2, "M900", False) = Recordset_Field_Value(3, "M900", False)
                                                    Update_Recordset(2, 0, 0, "")
                                                End If
                                            End If
                                        End If
                                    End If
                                Next

                            Next

                            ' Runs after 13 and 14 are filled. Slots 11 and 12 are still empty,
                            ' which lets 10 → 12, 9 → 11 and 8 → 10 go through.
                            For aa = 10 To 8 Step -1
                                s2 = aa.ToString("0000000000")
                                ' The shift is two up: aa = 10 moves to 12 and aa = 8 moves to 10.
                                ' Slot 10 is free by then, because old 10 moved first.
                                s3 = (aa + 2).ToString("0000000000")
                                For L000 = 0 To 2
                                    Seek_Recordset(2, "=", L000, A001, I000, s3, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
                                    If Recordset_NoMatch(2, False) Then
                                        Seek_Recordset(2, "=", L000, A001, I000, s2, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
                                        If Not Recordset_NoMatch(2, False) Then
                                            Edit_Recordset(2, 0, 0, "")
                                            Recordset_Field_Value(2, "A001", False) = s3
                                            Update_Recordset(2, 0, 0, "")
                                        End If
                                    End If
                                Next
                            Next

                            ' Old 8 moved to 10 and old 9 to 11, which vacates slots 8 and 9. They
                            ' are filled from the template in the same way as 13 and 14.
                            For aa = 8 To 9 Step 1
                                s2 = aa.ToString("0000000000")
                                L000 = 0
                                Seek_Recordset(3, "=", 0, A001, I000, s2, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
                                If Not Recordset_NoMatch(3, False) Then
                                    Seek_Recordset(2, "=", L000, A001, I000, s2, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
                                    If Recordset_NoMatch(2, False) Then
                                        AddNew_Recordset(2, 0, 0, "")
                                        Recordset_Field_Value(2, "L000", False) = L000
                                        Recordset_Field_Value(2, "A000", False) = A001
                                        Recordset_Field_Value(2, "I000", False) = I000
                                        Recordset_Field_Value(2, "A001", False) = s2
                                        Recordset_Field_Value(2, "M010", False) = Recordset_Field_Value(3, "M010", False)
                                        Recordset_Field_Value(2, "M900", False) = Recordset_Field_Value(3, "M900", False)
                                        Update_Recordset(2, 0, 0, "")
                                    End If
                                End If

                                For L000 = 1 To 2
                                    Seek_Recordset(2, ">", L000, A001, I000, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
                                    If Not Recordset_NoMatch(2, False) Then
                                        If Recordset_Field_Value(2, "L000", False) = L000 And Recordset_Field_Value(2, "A000", False) = A001 And Recordset_Field_Value(2, "I000", False) = I000 Then
                                            Seek_Recordset(3, "=", 0, A001, I000, s2, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
                                            If Not Recordset_NoMatch(3, False) Then
                                                Seek_Recordset(2, "=", L000, A001, I000, s2, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
                                                If Recordset_NoMatch(2, False) Then
                                                    AddNew_Recordset(2, 0, 0, "")
                                                    Recordset_Field_Value(2, "L000", False) = L000
                                                    Recordset_Field_Value(2, "A000", False) = A001
                                                    Recordset_Field_Value(2, "I000", False) = I000
                                                    Recordset_Field_Value(2, "A001", False) = s2
                                                    Recordset_Field_Value(2, "M010", False) = Recordset_Field_Value(3, "M010", False)
                                                    Recordset_Field_Value(2, "M900", False) = Recordset_Field_Value(3, "M900", False)
                                                    Update_Recordset(2, 0, 0, "")
                                                End If
                                            End If
                                        End If
                                    End If
                                Next

                            Next

                        Next

                        ' The second family covers six base groups with seven offsets each.
                        ' E200_ss is the group name shared by all 42.
                        A001 = "E200_ss"
                        For s1 = 1 To 6 Step 1
                            For j = 1 To 7 Step 1
                                ' Six bases times seven offsets give 42 groups. For example, s1 =
                                ' 3 and j = 2 give 110 + 5000 = 5110. j = 1 leaves the base
                                ' unchanged.
                                I000 = CInt(Choose(s1, 10, 20, 110, 120, 210, 220)) + CInt(Choose(j, 0, 5000, 6000, 7000, 8000, 9000, 10000))

                                ' Old 15–24 move to 18–27, but only into empty slots. Slots 16 and
                                ' 17 are then filled from the template. Old 12–14 move to 13–15,
                                ' and 12 is filled from the template.
                                For aa = 24 To 15 Step -1
                                    s2 = aa.ToString("0000000000")
                                    ' The shift is three up and runs downward: 24 goes to 27
                                    ' first, so that 21 can later move into 24. Each move goes
                                    ' ahead only if its target slot is empty.
                                    s3 = (aa + 3).ToString("0000000000")
                                    For L000 = 0 To 2
                                        Seek_Recordset(2, "=", L000, A001, I000, s3, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
                                        If Recordset_NoMatch(2, False) Then
                                            Seek_Recordset(2, "=", L000, A001, I000, s2, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
                                            If Not Recordset_NoMatch(2, False) Then
                                                Edit_Recordset(2, 0, 0, "")
                                                Recordset_Field_Value(2, "A001", False) = s3
                                                Update_Recordset(2, 0, 0, "")
                                            End If
                                        End If
                                    Next
                                Next

                                ' Old 15, 16 and 17 moved to 18, 19 and 20, so slots 16 and 17 are
                                ' free to be filled from the template. Slot 15 is kept for the
                                ' one-up move below.
                                For aa = 16 To 17
                                    s2 = aa.ToString("0000000000")
                                    L000 = 0
                                    Seek_Recordset(3, "=", 0, A001, I000, s2, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
                                    If Not Recordset_NoMatch(3, False) Then
                                        Seek_Recordset(2, "=", L000, A001, I000, s2, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
                                        If Recordset_NoMatch(2, False) Then
                                            AddNew_Recordset(2, 0, 0, "")
                                            Recordset_Field_Value(2, "L000", False) = L000
                                            Recordset_Field_Value(2, "A000", False) = A001
                                            Recordset_Field_Value(2, "I000", False) = I000
                                            Recordset_Field_Value(2, "A001", False) = s2
                                            Recordset_Field_Value(2, "M010", False) = Recordset_Field_Value(3, "M010", False)
                                            Recordset_Field_Value(2, "M900", False) = Recordset_Field_Value(3, "M900", False)
                                            Update_Recordset(2, 0, 0, "")
                                        End If
                                    End If

                                    For L000 = 1 To 2
                                        Seek_Recordset(2, ">", L000, A001, I000, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
                                        If Not Recordset_NoMatch(2, False) Then
                                            If Recordset_Field_Value(2, "L000", False) = L000 And Recordset_Field_Value(2, "A000", False) = A001 And Recordset_Field_Value(2, "I000", False) = I000 Then
                                                Seek_Recordset(3, "=", 0, A001, I000, s2, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
                                                If Not Recordset_NoMatch(3, False) Then
                                                    Seek_Recordset(2, "=", L000, A001, I000, s2, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
                                                    If Recordset_NoMatch(2, False) Then
                                                        AddNew_Recordset(2, 0, 0, "")
                                                        Recordset_Field_Value(2, "L000", False) = L000
                                                        Recordset_Field_Value(2, "A000", False) = A001
                                                        Recordset_Field_Value(2, "I000", False) = I000
                                                        Recordset_Field_Value(2, "A001", False) = s2
                                                        Recordset_Field_Value(2, "M010", False) = Recordset_Field_Value(3, "M010", False)
                                                        Recordset_Field_Value(2, "M900", False) = Recordset_Field_Value(3, "M900", False)
                                                        Update_Recordset(2, 0, 0, "")
                                                    End If
                                                End If
                                            End If
                                        End If
                                    Next
                                Next

                                ' Slot 15 was emptied by the first shift and now receives old 14,
                                ' so slot 12 is the only new slot left in this range.
                                For aa = 14 To 12 Step -1
                                    s2 = aa.ToString("0000000000")
                                    ' The shift is one up: 14 goes to 15, 13 to 14 and 12 to 13,
                                    ' each only into an empty slot.
                                    s3 = (aa + 1).ToString("0000000000")
                                    For L000 = 0 To 2
                                        Seek_Recordset(2, "=", L000, A001, I000, s3, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
                                        If Recordset_NoMatch(2, False) Then
                                            Seek_Recordset(2, "=", L000, A001, I000, s2, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
                                            If Not Recordset_NoMatch(2, False) Then
                                                Edit_Recordset(2, 0, 0, "")
                                                Recordset_Field_Value(2, "A001", False) = s3
                                                Update_Recordset(2, 0, 0, "")
                                            End If
                                        End If
                                    Next
                                Next

                                ' This loop makes a single pass, with aa = 12, reusing the
                                ' template-fill pattern.
                                For aa = 12 To 12 Step 1
                                    s2 = aa.ToString("0000000000")
                                    L000 = 0
                                    Seek_Recordset(3, "=", 0, A001, I000, s2, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
                                    If Not Recordset_NoMatch(3, False) Then
                                        Seek_Recordset(2, "=", L000, A001, I000, s2, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
                                        If Recordset_NoMatch(2, False) Then
                                            AddNew_Recordset(2, 0, 0, "")
                                            Recordset_Field_Value(2, "L000", False) = L000
                                            Recordset_Field_Value(2, "A000", False) = A001
                                            Recordset_Field_Value(2, "I000", False) = I000
                                            Recordset_Field_Value(2, "A001", False) = s2
                                            Recordset_Field_Value(2, "M010", False) = Recordset_Field_Value(3, "M010", False)
                                            Recordset_Field_Value(2, "M900", False) = Recordset_Field_Value(3, "M900", False)
                                            Update_Recordset(2, 0, 0, "")
                                        End If
                                    End If

                                    For L000 = 1 To 2
                                        Seek_Recordset(2, ">", L000, A001, I000, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
                                        If Not Recordset_NoMatch(2, False) Then
                                            If Recordset_Field_Value(2, "L000", False) = L000 And Recordset_Field_Value(2, "A000", False) = A001 And Recordset_Field_Value(2, "I000", False) = I000 Then
                                                Seek_Recordset(3, "=", 0, A001, I000, s2, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
                                                If Not Recordset_NoMatch(3, False) Then
                                                    Seek_Recordset(2, "=", L000, A001, I000, s2, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
                                                    If Recordset_NoMatch(2, False) Then
                                                        AddNew_Recordset(2, 0, 0, "")
                                                        Recordset_Field_Value(2, "L000", False) = L000
                                                        Recordset_Field_Value(2, "A000", False) = A001
                                                        Recordset_Field_Value(2, "I000", False) = I000
                                                        Recordset_Field_Value(2, "A001", False) = s2
                                                        Recordset_Field_Value(2, "M010", False) = Recordset_Field_Value(3, "M010", False)
                                                        Recordset_Field_Value(2, "M900", False) = Recordset_Field_Value(3, "M900", False)
                                                        Update_Recordset(2, 0, 0, "")
                                                    End If
                                                End If
                                            End If
                                        End If
                                    Next
                                Next

                            Next
                        Next


                        Close_Recordset(2)
                        Recordsets(2) = Nothing

                        Close_Recordset(3)
                        Recordsets(3) = Nothing

                    End If '(tdf.Name)

                Next
                Close_Database(3)
                OleDbConnections(3) = Nothing
                AddLog(0, M000, M001, A011, A012, "更新=65", 0, "ct学習.mdb T330 を更新しました。", "")
            End If

            ' Step 66 uses only the learning file. No template is opened, and every change moves
            ' or rewrites values already in T330.
            If Recordset_Field_Value(4, "I000", False) < 66 Then
                For Each tdf As DAO.TableDef In DaoAccess.TableDefs(2)
                    If tdf.Name = "T330" Then
                        frm._Label_1.Text = "初期値 更新中"
                        frm._Label_1.Refresh()

                        ' These divisions skip the region lookup and leave Add_Adapter_Flag False.
                        ' None of the flag-dependent values ("1950", "960" and the 1000/4500 caps)
                        ' are ever applied for them.
                        Select Case ProcessDivision
                            Case 3, 9, 15, 18
                                ' The jump skips only the registry read. For these divisions the
                                ' table is still opened, and the rotations, the 38–44 copy and the
                                ' swaps below all still run.
                                GoTo Label_D_Update_D_Sub1_e0
                        End Select
                        ' dbName is reused to hold the registry string, read with an empty
                        ' default. With no stored setting, the flag stays False.
                        dbName = GetSetting("CT" & SystemId, "INI", "対応県コード", String.Empty)
                        ' The code must have vbCr on both sides. A code at the very start or end
                        ' of the string with no surrounding vbCr does not match.
                        If InStr(1, dbName, vbCr & "1014" & vbCr) > 0 Then
                            Add_Adapter_Flag = True
                        End If
Label_D_Update_D_Sub1_e0:
                        Recordsets(2) = OpenRecordset(2, 2, tdf.Name, DAO.RecordsetTypeEnum.dbOpenTable, Nothing, 0)
                        Recordset_Index(2, 0) = "Key00"

                        ' The width change applies only when the region code matched. Otherwise
                        ' the VSE.1.Width rows of E200 keep their M010.
                        If Add_Adapter_Flag = True Then
                            A001 = "E200"
                            I000 = -1
                            ' Table_Name is reused as the A001 key value for this row.
                            Table_Name = "VSE.1.Width"
                            ' The fixed width is set at every level that has the row. Levels
                            ' without it get no new row.
                            For L000 = 0 To 2

                                Seek_Recordset(2, "=", L000, A001, I000, Table_Name, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
                                If Not Recordset_NoMatch(2, False) Then
                                    Edit_Recordset(2, 0, 0, "")
                                    Recordset_Field_Value(2, "M010", False) = "1950"
                                    Update_Recordset(2, 0, 0, "")
                                End If

                            Next
                        End If

                        ' Rotates slots 16–18 of every E200_ss group 10, 20, 110, 120, 210 and
                        ' 220, offset by 1000 per ln. For example, ln = 5 and j = 3 give I000 =
                        ' 5110. Slot 16 takes the old 17, 17 takes the old 18, and 18 takes the
                        ' old 16. So "a","b","c" becomes "b","c","a". A missing slot reads as "0"
                        ' and is created with B000 = 0. A level that has none of the three rows is
                        ' left alone. Each run rotates once more, so this block must run only once
                        ' per table.
                        For ln = 0 To 10
                            For j = 1 To 6
                                A001 = "E200_ss"
                                ' Choose returns an Object, which Option Strict Off converts to
                                ' Integer. The base is then raised by 1000 * ln; for example j = 6
                                ' and ln = 10 give 10220.
                                I000 = Choose(j, 10, 20, 110, 120, 210, 220)
                                I000 = I000 + (1000 * ln)

                                For L000 = 0 To 2
                                    ' Dictionary.Add throws on a key that already exists. Clearing
                                    ' before each level keeps the Adds below from raising and
                                    ' aborting the whole upgrade through the Catch.
                                    Hash_txt.Clear()
                                    ' ln_max serves here only as a found flag (-1 means at least
                                    ' one slot row exists), not as a maximum.
                                    ln_max = 0

                                    ' Values are read for all three slots before any slot is
                                    ' written, so the rotation works from the old values. Example:
                                    ' 16 holds "a", 17 is missing and 18 holds "c", which read as
                                    ' "a", "0", "c".
                                    For s1 = 16 To 18
                                        s2 = s1.ToString("0000000000")
                                        Hash_txt.Add((s1 - 16).ToString, "0")
                                        Seek_Recordset(2, "=", L000, A001, I000, s2, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
                                        If Not Recordset_NoMatch(2, False) Then
                                            ln_max = -1
                                            Hash_txt((s1 - 16).ToString) = SNull(2, "M010")
                                        End If
                                    Next


                                    If ln_max = -1 Then

                                        ' At a level where at least one slot was found, all three
                                        ' slots exist after this loop, because missing ones are
                                        ' added.
                                        For s1 = 16 To 18
                                            s2 = s1.ToString("0000000000")
                                            Seek_Recordset(2, "=", L000, A001, I000, s2, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
                                            If Not Recordset_NoMatch(2, False) Then
                                                Edit_Recordset(2, 0, 0, "")
                                            Else
                                                AddNew_Recordset(2, 0, 0, "")
                                                ' A created row gets B000 = 0, the key fields and an
                                                ' empty M900. The Select below sets M010 for created
                                                ' and edited rows alike.
                                                Recordset_Field_Value(2, "B000", False) = 0
                                                Recordset_Field_Value(2, "L000", False) = L000
                                                Recordset_Field_Value(2, "A000", False) = A001
                                                Recordset_Field_Value(2, "I000", False) = I000
                                                Recordset_Field_Value(2, "A001", False) = s2
                                                Recordset_Field_Value(2, "M900", False) = ""

                                            End If

                                            ' Key s1 - 16 + 1 takes the next slot's old value. The
                                            ' last slot wraps around to key "0", the old first
                                            ' slot.
                                            Select Case s1
                                                Case 16, 17
                                                    ' For s1 = 16 the key is "1" (old 17); for 17 it is
                                                    ' "2" (old 18). With the example above the slots end
                                                    ' as "0", "c", "a".
                                                    Recordset_Field_Value(2, "M010", False) = Hash_txt((s1 - 16 + 1).ToString)
                                                Case 18
                                                    Recordset_Field_Value(2, "M010", False) = Hash_txt("0")
                                            End Select

                                            Update_Recordset(2, 0, 0, "")

                                        Next

                                    End If
                                Next

                            Next


                        Next

                        ''--------------------------------------------

                        For ln = 0 To 10
                            ' Same rotation for slots 30–34 of groups 11, 21, 31, 111 … 231 (plus
                            ' 1000 per ln): 30 takes the old 31, and so on up to 33 taking the old
                            ' 34, and 34 takes the old 30. Repeating it rotates again.
                            For j = 1 To 9
                                A001 = "E200_ss"
                                ' There are nine bases: 11, 21 and 31, and each of these plus 100
                                ' and plus 200. With ln added, the highest group is 10231.
                                I000 = Choose(j, 11, 21, 31, 111, 121, 131, 211, 221, 231)

                                I000 = I000 + (1000 * ln)

                                For L000 = 0 To 2
                                    Hash_txt.Clear()
                                    ln_max = 0

                                    ' The five slots 30 to 34 are read into keys "0" to "4" before
                                    ' any of them is written.
                                    For s1 = 30 To 34
                                        s2 = s1.ToString("0000000000")
                                        Hash_txt.Add((s1 - 30).ToString, "0")
                                        Seek_Recordset(2, "=", L000, A001, I000, s2, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
                                        If Not Recordset_NoMatch(2, False) Then
                                            ln_max = -1
                                            Hash_txt((s1 - 30).ToString) = SNull(2, "M010")
                                        End If
                                    Next


                                    If ln_max = -1 Then

                                        For s1 = 30 To 34
                                            s2 = s1.ToString("0000000000")
                                            Seek_Recordset(2, "=", L000, A001, I000, s2, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
                                            If Not Recordset_NoMatch(2, False) Then
                                                Edit_Recordset(2, 0, 0, "")
                                            Else
                                                AddNew_Recordset(2, 0, 0, "")
                                                Recordset_Field_Value(2, "B000", False) = 0
                                                Recordset_Field_Value(2, "L000", False) = L000
                                                Recordset_Field_Value(2, "A000", False) = A001
                                                Recordset_Field_Value(2, "I000", False) = I000
                                                Recordset_Field_Value(2, "A001", False) = s2
                                                Recordset_Field_Value(2, "M900", False) = ""

                                            End If

                                            Select Case s1
                                                Case 30, 31, 32, 33
                                                    ' Example: old 30 to 34 holding "1", "2", "3", "4",
                                                    ' "5" become "2", "3", "4", "5", "1".
                                                    Recordset_Field_Value(2, "M010", False) = Hash_txt((s1 - 30 + 1).ToString)
                                                Case 34
                                                    Recordset_Field_Value(2, "M010", False) = Hash_txt("0")
                                            End Select

                                            Update_Recordset(2, 0, 0, "")

                                        Next

                                    End If
                                Next

                            Next


                        Next


                        '---------------
                        For ln = 0 To 10
                            ' For levels 0 and 1, group 11 + 100*j + 1000*ln takes slots 38–44
                            ' from its sibling group 21 + 100*j + 1000*ln at the same level. For
                            ' example, j = 2 and ln = 3 copy from 3221 into 3211. A target group
                            ' with no rows at that level is skipped entirely. The same is then
                            ' done for group 31 + … from the same 21 group.
                            For j = 0 To 2
                                A001 = "E200_ss"
                                ' Only levels 0 and 1 are handled in this loop. Level 2 has its
                                ' own rules further down.
                                For L000 = 0 To 1
                                    ln_max = 0

                                    ' The target group is 11 + 100*j + 1000*ln. Its existence at
                                    ' this level is tested before anything is read or written.
                                    I000 = 11 + (100 * j) + (1000 * ln)

                                    Seek_Recordset(2, ">", L000, A001, I000, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)

                                    If Not Recordset_NoMatch(2, False) Then
                                        If Recordset_Field_Value(2, "L000", False) = L000 And Recordset_Field_Value(2, "A000", False) = A001 And Recordset_Field_Value(2, "I000", False) = I000 Then
                                            ln_max = -1
                                        End If
                                    End If

                                    If ln_max = -1 Then
                                        ' The Dictionary is cleared before the source is read,
                                        ' because the same keys "0" to "6" are added again for
                                        ' every group and level.
                                        Hash_txt.Clear()

                                        ' The source is the 21 group with the same j and ln. Its
                                        ' seven slot values are all read first, and missing ones
                                        ' are held as "".
                                        I000 = 21 + (100 * j) + (1000 * ln)
                                        For s1 = 38 To 44

                                            s2 = s1.ToString("0000000000")
                                            ' The default here is "" rather than "0", so Len below
                                            ' can tell a missing source row from a stored "0".
                                            Hash_txt.Add((s1 - 38).ToString, "")
                                            Seek_Recordset(2, "=", L000, A001, I000, s2, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
                                            If Not Recordset_NoMatch(2, False) Then
                                                Hash_txt((s1 - 38).ToString) = SNull(2, "M010")
                                            End If
                                        Next

                                        ' I000 switches back to the target group. The writes and
                                        ' the caps below act on it.
                                        I000 = 11 + (100 * j) + (1000 * ln)
                                        ' The flag is reset for each group and level, so a cap
                                        ' trigger from one group never reaches another.
                                        taiKohosei = False
                                        For s1 = 38 To 44
                                            s2 = s1.ToString("0000000000")
                                            Seek_Recordset(2, "=", L000, A001, I000, s2, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
                                            ' All seven slots 38–44 exist in the target
                                            ' afterwards. Slots that had no row are created.
                                            If Not Recordset_NoMatch(2, False) Then
                                                Edit_Recordset(2, 0, 0, "")
                                            Else
                                                AddNew_Recordset(2, 0, 0, "")
                                                Recordset_Field_Value(2, "B000", False) = 0
                                                Recordset_Field_Value(2, "L000", False) = L000
                                                Recordset_Field_Value(2, "A000", False) = A001
                                                Recordset_Field_Value(2, "I000", False) = I000
                                                Recordset_Field_Value(2, "A001", False) = s2
                                                Recordset_Field_Value(2, "M900", False) = ""
                                            End If
                                            ' With the flag set, only slots 38 and 44 keep a
                                            ' value. A source whose Val is positive becomes "960".
                                            ' A non-empty source whose Val is zero or less is
                                            ' copied as it is; Val gives 0 for text that does not
                                            ' start with a number. A missing source becomes "0".
                                            ' Every other slot, and every slot when the flag is
                                            ' off, is written as "0". Example: source 38 = "1200"
                                            ' and 44 = "" give 38 = "960" and 44 = "0".
                                            If Add_Adapter_Flag = True Then
                                                Select Case s1
                                                    Case 38
                                                        If Val(Hash_txt((s1 - 38).ToString)) > 0 Then
                                                            Recordset_Field_Value(2, "M010", False) = "960"
                                                        ElseIf Len(Hash_txt((s1 - 38).ToString)) > 0 Then
                                                            Recordset_Field_Value(2, "M010", False) = Hash_txt((s1 - 38).ToString)
                                                        Else
                                                            Recordset_Field_Value(2, "M010", False) = "0"
                                                        End If
                                                    Case 44
                                                        If Val(Hash_txt((s1 - 38).ToString)) > 0 Then
                                                            Recordset_Field_Value(2, "M010", False) = "960"
                                                            taiKohosei = True
                                                        ElseIf Len(Hash_txt((s1 - 38).ToString)) > 0 Then
                                                            Recordset_Field_Value(2, "M010", False) = Hash_txt((s1 - 38).ToString)
                                                        Else
                                                            Recordset_Field_Value(2, "M010", False) = "0"
                                                        End If
                                                    Case Else
                                                        Recordset_Field_Value(2, "M010", False) = "0"
                                                End Select
                                            Else
                                                Recordset_Field_Value(2, "M010", False) = "0"
                                            End If
                                            Update_Recordset(2, 0, 0, "")
                                        Next
                                        ' The caps apply only at level 1, and only when slot 44's
                                        ' source was positive under the flag. Slot 11 is lowered
                                        ' to 1000 when above it, and slots 13–19 to 4500. Values
                                        ' at or below a cap, and non-numeric ones (Val 0), are
                                        ' left unchanged. Level 0 can set taiKohosei but never
                                        ' reaches the caps.
                                        If L000 = 1 And taiKohosei = True Then
                                            ' At level 1, slot 11 of the target group is capped at
                                            ' 1000. For example "1500" becomes "1000", while "800"
                                            ' stays as it is.
                                            s1 = 11
                                            s2 = s1.ToString("0000000000")
                                            Seek_Recordset(2, "=", L000, A001, I000, s2, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
                                            If Not Recordset_NoMatch(2, False) Then
                                                If Val(SNull(2, "M010")) > 1000 Then
                                                    Edit_Recordset(2, 0, 0, "")
                                                    Recordset_Field_Value(2, "M010", False) = "1000"
                                                    Update_Recordset(2, 0, 0, "")
                                                End If
                                            End If
                                            ' Slots 13 to 19 are capped at 4500. Val reads only
                                            ' the leading number, so "5000円" counts as 5000 and is
                                            ' replaced by "4500".
                                            For s1 = 13 To 19
                                                s2 = s1.ToString("0000000000")
                                                Seek_Recordset(2, "=", L000, A001, I000, s2, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
                                                If Not Recordset_NoMatch(2, False) Then
                                                    If Val(SNull(2, "M010")) > 4500 Then
                                                        Edit_Recordset(2, 0, 0, "")
                                                        Recordset_Field_Value(2, "M010", False) = "4500"
                                                        Update_Recordset(2, 0, 0, "")
                                                    End If
                                                End If
                                            Next
                                        End If

                                    End If
                                    ' ln_max is reset so that the 11 group's result does not count
                                    ' as proof that the 31 group exists.
                                    ln_max = 0
                                    ' The 31 group with the same j and ln gets the same treatment,
                                    ' again from the 21 group. For example, j = 1 and ln = 0 copy
                                    ' from 121 into 131.
                                    I000 = 31 + (100 * j) + (1000 * ln)

                                    Seek_Recordset(2, ">", L000, A001, I000, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)

                                    If Not Recordset_NoMatch(2, False) Then
                                        If Recordset_Field_Value(2, "L000", False) = L000 And Recordset_Field_Value(2, "A000", False) = A001 And Recordset_Field_Value(2, "I000", False) = I000 Then
                                            ln_max = -1
                                        End If
                                    End If

                                    If ln_max = -1 Then
                                        Hash_txt.Clear()

                                        I000 = 21 + (100 * j) + (1000 * ln)
                                        For s1 = 38 To 44

                                            s2 = s1.ToString("0000000000")
                                            Hash_txt.Add((s1 - 38).ToString, "")
                                            Seek_Recordset(2, "=", L000, A001, I000, s2, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
                                            If Not Recordset_NoMatch(2, False) Then
                                                Hash_txt((s1 - 38).ToString) = SNull(2, "M010")
                                            End If
                                        Next

                                        I000 = 31 + (100 * j) + (1000 * ln)
                                        taiKohosei = False
                                        For s1 = 38 To 44
                                            s2 = s1.ToString("0000000000")
                                            Seek_Recordset(2, "=", L000, A001, I000, s2, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
                                            If Not Recordset_NoMatch(2, False) Then
                                                Edit_Recordset(2, 0, 0, "")
                                            Else
                                                AddNew_Recordset(2, 0, 0, "")
                                                Recordset_Field_Value(2, "B000", False) = 0
                                                Recordset_Field_Value(2, "L000", False) = L000
                                                Recordset_Field_Value(2, "A000", False) = A001
                                                Recordset_Field_Value(2, "I000", False) = I000
                                                Recordset_Field_Value(2, "A001", False) = s2
                                                Recordset_Field_Value(2, "M900", False) = ""
                                            End If
                                            If Add_Adapter_Flag = True Then
                                                Select Case s1
                                                    Case 38
                                                        If Val(Hash_txt((s1 - 38).ToString)) > 0 Then
                                                            Recordset_Field_Value(2, "M010", False) = "960"
                                                        ElseIf Len(Hash_txt((s1 - 38).ToString)) > 0 Then
                                                            Recordset_Field_Value(2, "M010", False) = Hash_txt((s1 - 38).ToString)
                                                        Else
                                                            Recordset_Field_Value(2, "M010", False) = "0"
                                                        End If
                                                    Case 44
                                                        If Val(Hash_txt((s1 - 38).ToString)) > 0 Then
                                                            Recordset_Field_Value(2, "M010", False) = "960"
                                                            taiKohosei = True
                                                        ElseIf Len(Hash_txt((s1 - 38).ToString)) > 0 Then
                                                            Recordset_Field_Value(2, "M010", False) = Hash_txt((s1 - 38).ToString)
                                                        Else
                                                            Recordset_Field_Value(2, "M010", False) = "0"
                                                        End If
                                                    Case Else
                                                        Recordset_Field_Value(2, "M010", False) = "0"
                                                End Select
                                            Else
                                                Recordset_Field_Value(2, "M010", False) = "0"
                                            End If
                                            Update_Recordset(2, 0, 0, "")
                                        Next
                                        If L000 = 1 And taiKohosei = True Then
                                            s1 = 11
                                            s2 = s1.ToString("0000000000")
                                            Seek_Recordset(2, "=", L000, A001, I000, s2, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
                                            If Not Recordset_NoMatch(2, False) Then
                                                If Val(SNull(2, "M010")) > 1000 Then
                                                    Edit_Recordset(2, 0, 0, "")
                                                    Recordset_Field_Value(2, "M010", False) = "1000"
                                                    Update_Recordset(2, 0, 0, "")
                                                End If
                                            End If
                                            For s1 = 13 To 19
                                                s2 = s1.ToString("0000000000")
                                                Seek_Recordset(2, "=", L000, A001, I000, s2, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
                                                If Not Recordset_NoMatch(2, False) Then
                                                    If Val(SNull(2, "M010")) > 4500 Then
                                                        Edit_Recordset(2, 0, 0, "")
                                                        Recordset_Field_Value(2, "M010", False) = "4500"
                                                        Update_Recordset(2, 0, 0, "")
                                                    End If
                                                End If
                                            Next
                                        End If
                                    End If

                                Next

                                ' Level 2 follows different rules from levels 0 and 1. Positive
                                ' values are copied rather than turned into "960". The caps depend
                                ' only on the flag and slot 44, not on the level.
                                Hash_txt.Clear()
                                ' L000 stays at 2 for the rest of this ln/j pass. The seeks for
                                ' both the 11 group and the 31 group depend on it, since the loops
                                ' below count with L001 instead.
                                L000 = 2
                                ' The level-2 part runs once for each j and ln, outside the level
                                ' loop above.
                                ln_max = 0
                                ' The 11 group is checked at level 2 first.
                                I000 = 11 + (100 * j) + (1000 * ln)

                                Seek_Recordset(2, ">", L000, A001, I000, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
                                If Not Recordset_NoMatch(2, False) Then
                                    If Recordset_Field_Value(2, "L000", False) = L000 And Recordset_Field_Value(2, "A000", False) = A001 And Recordset_Field_Value(2, "I000", False) = I000 Then
                                        ln_max = -1
                                    End If
                                End If

                                For L001 = 1 To 0 Step -1
                                    Seek_Recordset(2, ">", L001, A001, I000, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
                                    If Not Recordset_NoMatch(2, False) Then
                                        If Recordset_Field_Value(2, "L000", False) = L001 And Recordset_Field_Value(2, "A000", False) = A001 And Recordset_Field_Value(2, "I000", False) = I000 Then
                                            Exit For
                                        End If
                                    End If
                                Next

                                ' taiKohosei is worked out again for this group, from the slot-44
                                ' value read below.
                                taiKohosei = False
                                For s1 = 38 To 44
                                    s2 = s1.ToString("0000000000")
                                    Hash_txt.Add((s1 - 38).ToString, "")
                                    ' Values are read back from level 2 of this same group.
                                    ' Writing them below keeps existing values and creates any
                                    ' absent slot as "0".
                                    Seek_Recordset(2, "=", L000, A001, I000, s2, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
                                    If Not Recordset_NoMatch(2, False) Then
                                        Hash_txt((s1 - 38).ToString) = SNull(2, "M010")
                                    End If
                                Next

                                If Add_Adapter_Flag = True Then
                                    ' Here only slot 44 decides the caps. For example, a stored
                                    ' "960" gives Val 960 > 0, so slot 11 and slots 13–19 of this
                                    ' level-2 group are capped.
                                    If Val(Hash_txt((44 - 38).ToString)) > 0 Then
                                        taiKohosei = True
                                    End If
                                End If

                                ' Nothing is written when the group has no level-2 rows, even if
                                ' the cap flag was set.
                                If ln_max = -1 Then
                                    For s1 = 38 To 44
                                        s2 = s1.ToString("0000000000")
                                        Seek_Recordset(2, "=", L000, A001, I000, s2, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
                                        If Not Recordset_NoMatch(2, False) Then
                                            Edit_Recordset(2, 0, 0, "")
                                        Else
                                            AddNew_Recordset(2, 0, 0, "")
                                            Recordset_Field_Value(2, "B000", False) = 0
                                            Recordset_Field_Value(2, "L000", False) = L000
                                            Recordset_Field_Value(2, "A000", False) = A001
                                            Recordset_Field_Value(2, "I000", False) = I000
                                            Recordset_Field_Value(2, "A001", False) = s2
                                            Recordset_Field_Value(2, "M900", False) = ""
                                        End If
                                        If Len(Hash_txt((s1 - 38).ToString)) > 0 Then
                                            Recordset_Field_Value(2, "M010", False) = Hash_txt((s1 - 38).ToString)
                                        Else
                                            Recordset_Field_Value(2, "M010", False) = "0"
                                        End If
                                        Update_Recordset(2, 0, 0, "")
                                    Next
                                    If taiKohosei = True Then
                                        s1 = 11
                                        s2 = s1.ToString("0000000000")
                                        Seek_Recordset(2, "=", L000, A001, I000, s2, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
                                        If Not Recordset_NoMatch(2, False) Then
                                            If Val(SNull(2, "M010")) > 1000 Then
                                                Edit_Recordset(2, 0, 0, "")
                                                Recordset_Field_Value(2, "M010", False) = "1000"
                                                Update_Recordset(2, 0, 0, "")
                                            End If
                                        End If
                                        For s1 = 13 To 19
                                            s2 = s1.ToString("0000000000")
                                            Seek_Recordset(2, "=", L000, A001, I000, s2, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
                                            If Not Recordset_NoMatch(2, False) Then
                                                If Val(SNull(2, "M010")) > 4500 Then
                                                    Edit_Recordset(2, 0, 0, "")
                                                    Recordset_Field_Value(2, "M010", False) = "4500"
                                                    Update_Recordset(2, 0, 0, "")
                                                End If
                                            End If
                                        Next
                                    End If
                                End If

                                Hash_txt.Clear()
                                ln_max = 0
                                ' The 31 group is checked at level 2 in the same way, but its
                                ' values come from a lower level.
                                I000 = 31 + (100 * j) + (1000 * ln)

                                Seek_Recordset(2, ">", L000, A001, I000, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
                                If Not Recordset_NoMatch(2, False) Then
                                    If Recordset_Field_Value(2, "L000", False) = L000 And Recordset_Field_Value(2, "A000", False) = A001 And Recordset_Field_Value(2, "I000", False) = I000 Then
                                        ln_max = -1
                                    End If
                                End If

                                ' Finds the highest level below 2 that has the 31 group, trying 1
                                ' and then 0. Exit For leaves L001 on the matching level. When
                                ' neither matches, the loop runs out and L001 ends at -1. No seek
                                ' then matches, and every slot below is written as "0".
                                For L001 = 1 To 0 Step -1
                                    Seek_Recordset(2, ">", L001, A001, I000, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
                                    If Not Recordset_NoMatch(2, False) Then
                                        If Recordset_Field_Value(2, "L000", False) = L001 And Recordset_Field_Value(2, "A000", False) = A001 And Recordset_Field_Value(2, "I000", False) = I000 Then
                                            Exit For
                                        End If
                                    End If
                                Next

                                taiKohosei = False
                                For s1 = 38 To 44
                                    ' Format with "0000000000" gives the same ten-digit text as
                                    ' the ToString calls elsewhere.
                                    s2 = Format(s1, "0000000000")
                                    Hash_txt.Add((s1 - 38).ToString, "")
                                    ' The source is the lower level found above, while the writes
                                    ' below go to level 2.
                                    Seek_Recordset(2, "=", L001, A001, I000, s2, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
                                    If Not Recordset_NoMatch(2, False) Then
                                        Hash_txt((s1 - 38).ToString) = SNull(2, "M010")
                                    End If
                                Next

                                If Add_Adapter_Flag = True Then
                                    If Val(Hash_txt((44 - 38).ToString)) > 0 Then
                                        taiKohosei = True
                                    End If
                                End If

                                ' Example: level 1 slot 40 holds "300" and level 2 has the group,
                                ' so level-2 slot 40 becomes "300". Slots that are missing at the
                                ' source level become "0".
                                If ln_max = -1 Then
                                    For s1 = 38 To 44
                                        s2 = s1.ToString("0000000000")
                                        Seek_Recordset(2, "=", L000, A001, I000, s2, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
                                        If Not Recordset_NoMatch(2, False) Then
                                            Edit_Recordset(2, 0, 0, "")
                                        Else
                                            AddNew_Recordset(2, 0, 0, "")
                                            Recordset_Field_Value(2, "B000", False) = 0
                                            Recordset_Field_Value(2, "L000", False) = L000
                                            Recordset_Field_Value(2, "A000", False) = A001
                                            Recordset_Field_Value(2, "I000", False) = I000
                                            Recordset_Field_Value(2, "A001", False) = s2
                                            Recordset_Field_Value(2, "M900", False) = ""
                                        End If
                                        If Len(Hash_txt((s1 - 38).ToString)) > 0 Then
                                            Recordset_Field_Value(2, "M010", False) = Hash_txt((s1 - 38).ToString)
                                        Else
                                            Recordset_Field_Value(2, "M010", False) = "0"
                                        End If
                                        Update_Recordset(2, 0, 0, "")
                                    Next
                                    If taiKohosei = True Then
                                        s1 = 11
                                        s2 = s1.ToString("0000000000")
                                        Seek_Recordset(2, "=", L000, A001, I000, s2, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
                                        If Not Recordset_NoMatch(2, False) Then
                                            If Val(SNull(2, "M010")) > 1000 Then
                                                Edit_Recordset(2, 0, 0, "")
                                                Recordset_Field_Value(2, "M010", False) = "1000"
                                                Update_Recordset(2, 0, 0, "")
                                            End If
                                        End If
                                        For s1 = 13 To 19
                                            s2 = s1.ToString("0000000000")
                                            Seek_Recordset(2, "=", L000, A001, I000, s2, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
                                            If Not Recordset_NoMatch(2, False) Then
                                                If Val(SNull(2, "M010")) > 4500 Then
                                                    Edit_Recordset(2, 0, 0, "")
                                                    Recordset_Field_Value(2, "M010", False) = "4500"
                                                    Update_Recordset(2, 0, 0, "")
                                                End If
                                            End If
                                        Next
                                    End If
                                End If

                            Next
                        Next


                        ' For E230_ss and E250_ss group 20, slots 13 and 14 swap values, missing
                        ' ones counting as "0". Repeating the step swaps them back.
                        For j = 1 To 2
                            ' Group 20 of both group names is processed, at each level.
                            A001 = CStr(Choose(j, "E230_ss", "E250_ss"))
                            I000 = 20

                            For L000 = 0 To 2
                                Hash_txt.Clear()
                                ln_max = 0

                                For s1 = 13 To 14
                                    s2 = s1.ToString("0000000000")
                                    ' Missing slots read as "0". For example, 13 holding "x" with
                                    ' 14 missing becomes 13 = "0" and 14 = "x".
                                    Hash_txt.Add((s1 - 13).ToString, "0")
                                    Seek_Recordset(2, "=", L000, A001, I000, s2, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
                                    If Not Recordset_NoMatch(2, False) Then
                                        ln_max = -1
                                        Hash_txt((s1 - 13).ToString) = SNull(2, "M010")
                                    End If
                                Next


                                ' When neither slot exists at a level, nothing is created there.
                                If ln_max = -1 Then

                                    For s1 = 13 To 14
                                        s2 = s1.ToString("0000000000")
                                        Seek_Recordset(2, "=", L000, A001, I000, s2, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
                                        If Not Recordset_NoMatch(2, False) Then
                                            Edit_Recordset(2, 0, 0, "")
                                        Else
                                            AddNew_Recordset(2, 0, 0, "")
                                            Recordset_Field_Value(2, "B000", False) = 0
                                            Recordset_Field_Value(2, "L000", False) = L000
                                            Recordset_Field_Value(2, "A000", False) = A001
                                            Recordset_Field_Value(2, "I000", False) = I000
                                            Recordset_Field_Value(2, "A001", False) = s2
                                            Recordset_Field_Value(2, "M900", False) = ""

                                        End If

                                        Select Case s1
                                            Case 13
                                                Recordset_Field_Value(2, "M010", False) = Hash_txt((s1 - 13 + 1).ToString)
                                            Case 14
                                                Recordset_Field_Value(2, "M010", False) = Hash_txt("0")
                                        End Select

                                        Update_Recordset(2, 0, 0, "")

                                    Next

                                End If
                            Next


                        Next

                        '----------------------------------------
                        For j = 1 To 2
                            ' For group 21, slots 17 to 20 rotate: 17 takes the old 18, 18 the old
                            ' 19, 19 the old 20, and 20 the old 17.
                            A001 = CStr(Choose(j, "E230_ss", "E250_ss"))
                            I000 = 21

                            For L000 = 0 To 2
                                Hash_txt.Clear()
                                ln_max = 0

                                ' The four slots go into keys "0" to "3". At least one of them
                                ' must exist for the level to be rewritten.
                                For s1 = 17 To 20
                                    s2 = s1.ToString("0000000000")
                                    Hash_txt.Add((s1 - 17).ToString, "0")
                                    Seek_Recordset(2, "=", L000, A001, I000, s2, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
                                    If Not Recordset_NoMatch(2, False) Then
                                        ln_max = -1
                                        Hash_txt((s1 - 17).ToString) = SNull(2, "M010")
                                    End If
                                Next


                                If ln_max = -1 Then

                                    For s1 = 17 To 20 Step 1
                                        s2 = s1.ToString("0000000000")
                                        Seek_Recordset(2, "=", L000, A001, I000, s2, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
                                        If Not Recordset_NoMatch(2, False) Then
                                            Edit_Recordset(2, 0, 0, "")
                                        Else
                                            AddNew_Recordset(2, 0, 0, "")
                                            Recordset_Field_Value(2, "B000", False) = 0
                                            Recordset_Field_Value(2, "L000", False) = L000
                                            Recordset_Field_Value(2, "A000", False) = A001
                                            Recordset_Field_Value(2, "I000", False) = I000
                                            Recordset_Field_Value(2, "A001", False) = s2
                                            Recordset_Field_Value(2, "M900", False) = ""

                                        End If

                                        Select Case s1
                                            Case 17, 18, 19
                                                ' Example: "a", "b", "c", "d" at slots 17–20 become
                                                ' "b", "c", "d", "a".
                                                Recordset_Field_Value(2, "M010", False) = Hash_txt((s1 - 17 + 1).ToString)
                                            Case 20
                                                Recordset_Field_Value(2, "M010", False) = Hash_txt("0")
                                        End Select

                                        Update_Recordset(2, 0, 0, "")

                                    Next

                                End If
                            Next

                        Next

                        ' Steps 66 to 69 open only recordset 2, so only it is closed here.
                        Close_Recordset(2)
                        Recordsets(2) = Nothing

                    End If '(tdf.Name)

                Next

                AddLog(0, M000, M001, A011, A012, "更新=66", 0, "ct学習.mdb T330 を更新しました。", "")
            End If

            If Recordset_Field_Value(4, "I000", False) < 67 Then

                ' Step 67 also works only on the learning file, with no template.
                For Each tdf As DAO.TableDef In DaoAccess.TableDefs(2)
                    Table_Name = tdf.Name
                    If Table_Name = "T330" Then
                        frm._Label_1.Text = "初期値、設定値 更新中"
                        frm._Label_1.Refresh()

                        Recordsets(2) = OpenRecordset(2, 2, tdf.Name, DAO.RecordsetTypeEnum.dbOpenTable, Nothing, 0)
                        Recordset_Index(2, 0) = "Key00"

                        ' For groups 11 … 231 (plus 1000 per ln), at every level where the group
                        ' exists, rows 80 and 81 are deleted. Old 79 moves to 81, or a blank 81 is
                        ' created. Row 78 is deleted. Old 44–77 move up by 3 to 47–80, and 44–46
                        ' are then created. Old 78, 80 and 81 are lost. Example: old 50 ends at 53
                        ' and old 77 at 80. A second run would shift everything by 3 again.
                        For ln = 0 To 10 Step 1
                            For j = 1 To 9
                                A001 = "E200_ss"
                                ' These are the same nine bases as the 30–34 rotation in step 66,
                                ' plus 1000 per ln.
                                I000 = Choose(j, 11, 21, 31, 111, 121, 131, 211, 221, 231)
                                I000 = I000 + (1000 * ln)

                                For L000 = 0 To 2
                                    ln_max = 0

                                    ' The group must have at least one row at the level. Otherwise
                                    ' the level is left alone and no rows are created for it.
                                    Seek_Recordset(2, ">", L000, A001, I000, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
                                    If Not Recordset_NoMatch(2, False) Then
                                        If Recordset_Field_Value(2, "L000", False) = L000 And Recordset_Field_Value(2, "A000", False) = A001 And Recordset_Field_Value(2, "I000", False) = I000 Then
                                            ln_max = -1
                                        End If
                                    End If

                                    If ln_max = -1 Then

                                        ' Old 81 and 80 are discarded first.
                                        For s1 = 81 To 80 Step -1
                                            s2 = s1.ToString("0000000000")
                                            Seek_Recordset(2, "=", L000, A001, I000, s2, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
                                            If Not Recordset_NoMatch(2, False) Then
                                                Delete_Recordset(2, 0, 0, "")
                                            End If
                                        Next

                                        s1 = 79
                                        s2 = s1.ToString("0000000000")
                                        ' The target is 81, which was deleted just above, so the
                                        ' move of 79 never collides.
                                        s3 = (s1 + 2).ToString("0000000000")
                                        Seek_Recordset(2, "=", L000, A001, I000, s3, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
                                        If Not Recordset_NoMatch(2, False) Then
                                            Delete_Recordset(2, 0, 0, "")
                                        End If

                                        ' Old 79 keeps its values and takes slot 81. When 79 is
                                        ' absent, a row with M010 "0" is created at 81 instead, so
                                        ' 81 always exists afterwards.
                                        Seek_Recordset(2, "=", L000, A001, I000, s2, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
                                        If Not Recordset_NoMatch(2, False) Then
                                            Edit_Recordset(2, 0, 0, "")
                                            Recordset_Field_Value(2, "A001", False) = s3
                                        Else
                                            AddNew_Recordset(2, 0, 0, "")
                                            Recordset_Field_Value(2, "B000", False) = 0
                                            Recordset_Field_Value(2, "L000", False) = L000
                                            Recordset_Field_Value(2, "A000", False) = A001
                                            Recordset_Field_Value(2, "I000", False) = I000
                                            Recordset_Field_Value(2, "A001", False) = s3
                                            Recordset_Field_Value(2, "M010", False) = "0"
                                            Recordset_Field_Value(2, "M900", False) = ""
                                        End If
                                        ' A single Update commits both the Edit branch and the
                                        ' AddNew branch.
                                        Update_Recordset(2, 0, 0, "")

                                        ' Old 78 is discarded. Its slot becomes the target of old
                                        ' 75 in the shift below.
                                        s1 = 78
                                        s2 = s1.ToString("0000000000")
                                        Seek_Recordset(2, "=", L000, A001, I000, s2, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
                                        If Not Recordset_NoMatch(2, False) Then
                                            Delete_Recordset(2, 0, 0, "")
                                        End If

                                        ' Descending order is required. Each target s1 + 3 is
                                        ' deleted and then refilled from s1, so going upward would
                                        ' delete old 47 before it had been moved to 50. A target
                                        ' whose source is missing is still created, with "0", so
                                        ' all of 47–80 exist afterwards.
                                        For s1 = 77 To 44 Step -1
                                            s2 = s1.ToString("0000000000")
                                            s3 = (s1 + 3).ToString("0000000000")
                                            ' The target is normally empty by now, because its old
                                            ' row has already moved three up or was deleted above.
                                            ' The delete makes sure the move cannot meet an
                                            ' existing key.
                                            Seek_Recordset(2, "=", L000, A001, I000, s3, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
                                            If Not Recordset_NoMatch(2, False) Then
                                                Delete_Recordset(2, 0, 0, "")
                                            End If
                                            Seek_Recordset(2, "=", L000, A001, I000, s2, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
                                            If Not Recordset_NoMatch(2, False) Then
                                                Edit_Recordset(2, 0, 0, "")
                                                Recordset_Field_Value(2, "A001", False) = s3
                                            Else
                                                AddNew_Recordset(2, 0, 0, "")
                                                Recordset_Field_Value(2, "B000", False) = 0
                                                Recordset_Field_Value(2, "L000", False) = L000
                                                Recordset_Field_Value(2, "A000", False) = A001
                                                Recordset_Field_Value(2, "I000", False) = I000
                                                Recordset_Field_Value(2, "A001", False) = s3
                                                Recordset_Field_Value(2, "M010", False) = "0"
                                                Recordset_Field_Value(2, "M900", False) = ""
                                            End If
                                            Update_Recordset(2, 0, 0, "")
                                        Next


                                        Hash_txt.Clear()

                                        ' Slot 43 itself is not moved. Example: 43 holding "12"
                                        ' gives 44, 45 and 46 all "12".
                                        s1 = 43
                                        s2 = s1.ToString("0000000000")
                                        Hash_txt.Add((s1 - 43).ToString, "0")
                                        Seek_Recordset(2, "=", L000, A001, I000, s2, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
                                        If Not Recordset_NoMatch(2, False) Then
                                            Hash_txt((s1 - 43).ToString) = SNull(2, "M010")
                                        End If

                                        ' Slots 44–46 are empty after the shift. They are created
                                        ' only when absent, each with the value held under key
                                        ' "0", which is "0" when nothing was read.
                                        For s1 = 46 To 44 Step -1
                                            s2 = s1.ToString("0000000000")
                                            ' s3 is equal to s2 here, so the new row is written at
                                            ' the slot that was just sought.
                                            s3 = s1.ToString("0000000000")
                                            Seek_Recordset(2, "=", L000, A001, I000, s2, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
                                            If Recordset_NoMatch(2, False) Then
                                                AddNew_Recordset(2, 0, 0, "")
                                                Recordset_Field_Value(2, "B000", False) = 0
                                                Recordset_Field_Value(2, "L000", False) = L000
                                                Recordset_Field_Value(2, "A000", False) = A001
                                                Recordset_Field_Value(2, "I000", False) = I000
                                                Recordset_Field_Value(2, "A001", False) = s2
                                                Recordset_Field_Value(2, "M010", False) = Hash_txt("0")
                                                Recordset_Field_Value(2, "M900", False) = ""
                                                Update_Recordset(2, 0, 0, "")
                                            End If


                                        Next

                                    End If

                                Next

                            Next

                        Next


                        ' For E230_ss and E250_ss group 21, at each level that has it, old 28–39
                        ' move up by 3 to 31–42, and old 40–42 are overwritten. Then 28–30 are
                        ' created from slot 27's value, or "0" when 27 is missing. Like step 67
                        ' above, this shifts again if repeated.
                        For j = 1 To 2
                            A001 = CStr(Choose(j, "E230_ss", "E250_ss"))
                            ' Group 21 is processed for both group names.
                            I000 = 21

                            For L000 = 0 To 2

                                ln_max = 0

                                Seek_Recordset(2, ">", L000, A001, I000, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
                                If Not Recordset_NoMatch(2, False) Then
                                    If Recordset_Field_Value(2, "L000", False) = L000 And Recordset_Field_Value(2, "A000", False) = A001 And Recordset_Field_Value(2, "I000", False) = I000 Then
                                        ln_max = -1
                                    End If
                                End If


                                If ln_max = -1 Then
                                    ' A source that is missing at this level still produces its
                                    ' target, with M010 "0". All of 31 to 42 therefore exist
                                    ' afterwards.
                                    For s1 = 39 To 28 Step -1
                                        s2 = s1.ToString("0000000000")
                                        s3 = (s1 + 3).ToString("0000000000")
                                        Seek_Recordset(2, "=", L000, A001, I000, s3, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
                                        If Not Recordset_NoMatch(2, False) Then
                                            Delete_Recordset(2, 0, 0, "")
                                        End If
                                        Seek_Recordset(2, "=", L000, A001, I000, s2, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
                                        If Not Recordset_NoMatch(2, False) Then
                                            Edit_Recordset(2, 0, 0, "")
                                            Recordset_Field_Value(2, "A001", False) = s3
                                        Else
                                            AddNew_Recordset(2, 0, 0, "")
                                            Recordset_Field_Value(2, "B000", False) = 0
                                            Recordset_Field_Value(2, "L000", False) = L000
                                            Recordset_Field_Value(2, "A000", False) = A001
                                            Recordset_Field_Value(2, "I000", False) = I000
                                            Recordset_Field_Value(2, "A001", False) = s3
                                            Recordset_Field_Value(2, "M010", False) = "0"
                                            Recordset_Field_Value(2, "M900", False) = ""
                                        End If
                                        Update_Recordset(2, 0, 0, "")
                                    Next

                                    Hash_txt.Clear()

                                    ' Slot 27 is not moved. Its value is copied into each of the
                                    ' new rows 28–30.
                                    s1 = 27
                                    s2 = s1.ToString("0000000000")
                                    Hash_txt.Add((s1 - 27).ToString, "0")
                                    Seek_Recordset(2, "=", L000, A001, I000, s2, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
                                    If Not Recordset_NoMatch(2, False) Then
                                        Hash_txt((s1 - 27).ToString) = SNull(2, "M010")
                                    End If

                                    For s1 = 30 To 28 Step -1
                                        s2 = s1.ToString("0000000000")
                                        s3 = s1.ToString("0000000000")
                                        Seek_Recordset(2, "=", L000, A001, I000, s2, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
                                        If Recordset_NoMatch(2, False) Then
                                            AddNew_Recordset(2, 0, 0, "")
                                            Recordset_Field_Value(2, "B000", False) = 0
                                            Recordset_Field_Value(2, "L000", False) = L000
                                            Recordset_Field_Value(2, "A000", False) = A001
                                            Recordset_Field_Value(2, "I000", False) = I000
                                            Recordset_Field_Value(2, "A001", False) = s3
                                            Recordset_Field_Value(2, "M010", False) = Hash_txt("0")
                                            Recordset_Field_Value(2, "M900", False) = ""
                                            Update_Recordset(2, 0, 0, "")
                                        End If
                                    Next
                                End If
                            Next

                        Next

                        Close_Recordset(2)
                        Recordsets(2) = Nothing

                    End If '(tdf.Name)

                Next
                AddLog(0, M000, M001, A011, A012, "更新=67", 0, "ct学習.mdb T330 を更新しました。", "")

            End If
            If Recordset_Field_Value(4, "I000", False) < 68 Then
                ' This step lists tables through Database_TableDefs and Models.dbTableDef rather
                ' than DAO. The table name member is spelled TABLE_NAME.
                For Each tdf As Models.dbTableDef In Database_TableDefs(2)
                    Table_Name = tdf.TABLE_NAME
                    If Table_Name = "T330" Then
                        frm._Label_1.Text = "初期値、設定値 更新中"
                        frm._Label_1.Refresh()

                        Recordsets(2) = OpenRecordset(2, 2, tdf.TABLE_NAME, DAO.RecordsetTypeEnum.dbOpenTable, Nothing, 0)
                        Recordset_Index(2, 0) = "Key00"

                        ' Only ProcessDivision 19 changes data here. For any other division the
                        ' table is opened and closed and the step is still logged.
                        Select Case ProcessDivision
                            ' Division 19 deletes every row of group T000_activeBar with I000 -1
                            ' at levels 0, 1 and 2, and adds nothing.
                            Case 19
                                A001 = "T000_activeBar"
                                I000 = -1

                                For L000 = 0 To 2 Step 1
                                    ' This uses the same partial seek and group test as step 63:
                                    ' delete, MoveNext, and stop at the first row of another group
                                    ' or at end of file.
                                    Seek_Recordset(2, ">", L000, A001, I000, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
                                    If Not Recordset_NoMatch(2, False) Then
                                        Do Until Recordset_EOF(2)
                                            If Not (Recordset_Field_Value(2, "L000", False) = L000 And Recordset_Field_Value(2, "A000", False) = A001 And Recordset_Field_Value(2, "I000", False) = I000) Then
                                                Exit Do
                                            End If
                                            frm._Label_1.Text = Recordset_Field_Value(2, "A000", False) & " 削除中"
                                            frm._Label_1.Refresh()
                                            Delete_Recordset(2, 0, 0, "")
                                            MoveNext_Recordset(2)
                                        Loop
                                    End If
                                Next

                        End Select


                        Close_Recordset(2)
                        Recordsets(2) = Nothing
                    End If
                Next

                AddLog(0, M000, M001, A011, A012, "更新=68", 0, "ct学習.mdb T330 を更新しました。", "")

            End If

            If Recordset_Field_Value(4, "I000", False) < 69 Then
                For Each tdf As Models.dbTableDef In Database_TableDefs(2)
                    Table_Name = tdf.TABLE_NAME
                    If Table_Name = "T330" Then
                        frm._Label_1.Text = "初期値、設定値 更新中"
                        frm._Label_1.Refresh()

                        Recordsets(2) = OpenRecordset(2, 2, tdf.TABLE_NAME, DAO.RecordsetTypeEnum.dbOpenTable, Nothing, 0)
                        Recordset_Index(2, 0) = "Key00"
                        ' Only a "学習" key runs this part. It reads the level-2 INI row whose A001
                        ' is held in Table_Name, here used as a key value and not a table name.
                        If Key = "学習" Then
                            ' Level 2 holds the setting that is offered for change. Levels 1 and 0
                            ' only supply the fallback shown with it.
                            L000 = 2
                            A001 = "INI"
                            I000 = -1
                            Table_Name = "パラメータセンタ設定"
                            ' A missing level-2 row skips the whole prompt, whatever levels 0 and
                            ' 1 hold.
                            Seek_Recordset(2, "=", L000, A001, I000, Table_Name, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
                            If Not Recordset_NoMatch(2, False) Then
                                strSetting = SNull(2, "M010")
                                ' Under Option Strict Off, a non-zero Len counts as True. An empty
                                ' level-2 value therefore skips the prompt.
                                If Len(strSetting) Then
                                    strInitial = ""
                                    ' The fallback value comes from level 1, else level 0, else
                                    ' stays "". The loop changes L000, which is why the code below
                                    ' sets it back to 2.
                                    For L000 = 1 To 0 Step -1
                                        Seek_Recordset(2, "=", L000, A001, I000, Table_Name, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
                                        If Not Recordset_NoMatch(2, False) Then
                                            strInitial = SNull(2, "M010")
                                            Exit For
                                        End If
                                    Next
                                    ' Show_Kihon receives this same Dictionary instance, so any
                                    ' "設定値" entry it adds is read back below.
                                    Hash_txt.Clear()
                                    ' Show_Kihon receives the mode name, ProMode, ProcessDivision,
                                    ' the current setting and the fallback value.
                                    Hash_txt.Add("モード", "パラメータセンタ設定学習初期化")
                                    Hash_txt.Add("ProMode", ProMode)
                                    Hash_txt.Add("ProKubu", ProcessDivision)
                                    Hash_txt.Add("パラメータセンタ設定", strSetting)
                                    Hash_txt.Add("初期値", strInitial)
                                    ' Show_Kihon's Boolean result is kept in taiKohosei, which
                                    ' serves from here on as a changed flag.
                                    taiKohosei = gh2Sekisan_Kihon.Show_Kihon(Hash_txt)
                                    ' A True result without a "設定値" entry counts as no change.
                                    If taiKohosei = True Then
                                        If Hash_txt.ContainsKey("設定値") = True Then
                                            ' Under Option Strict Off, the Object value is
                                            ' converted to String when it is assigned.
                                            strSetting = Hash_txt("設定値")
                                        Else
                                            taiKohosei = False
                                        End If
                                    End If
                                End If
                                ' Only the level-2 row is rewritten. Levels 0 and 1 keep their
                                ' values.
                                If taiKohosei = True Then
                                    L000 = 2
                                    Seek_Recordset(2, "=", L000, A001, I000, Table_Name, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
                                    If Not Recordset_NoMatch(2, False) Then
                                        Edit_Recordset(2, 0, 0, "")
                                        Recordset_Field_Value(2, "M010", False) = strSetting
                                        Update_Recordset(2, 0, 0, "")
                                    End If
                                End If

                            End If
                        End If
                        ' For ProcessDivision 10, nine INI rows named by the first list plus
                        ' "Format" get the pattern at the same position in the second list, at
                        ' every level where the row exists. The eighth pattern is "", so that row
                        ' is cleared.
                        Select Case ProcessDivision
                            ' This part checks only the division and not the key, so it runs for
                            ' any key.
                            Case 10
                                A001 = "INI"

                                I000 = -1

                                For L000 = 0 To 2

                                    For s1 = 1 To 9
                                        ' Example: s1 = 3 gives "特単Format", which is set to
                                        ' "00#号単価表". s1 = 7 gives "機械Format", which gets the same
                                        ' pattern.
                                        Table_Name = Choose(s1, "体系", "内訳", "特単", "特基", "特損", "標単", "機械", "標基", "標損") & "Format"

                                        s2 = Choose(s1, "0#号明細書", "内訳表000#号", "00#号単価表", "特基礎000#号", "特損料000#号", "00#号代価表", "00#号単価表", "", "標損料000#号")
                                        ' Only existing rows are edited. A level that lacks the
                                        ' row does not get one.
                                        Seek_Recordset(2, "=", L000, A001, I000, Table_Name, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
                                        If Not Recordset_NoMatch(2, False) Then
                                            Edit_Recordset(2, 0, 0, "")
                                            Recordset_Field_Value(2, "M010", False) = s2
                                            Update_Recordset(2, 0, 0, "")
                                        End If
                                    Next

                                Next
                        End Select
                        Close_Recordset(2)
                        Recordsets(2) = Nothing

                    End If  '(tdf.Name)
                Next

                ' The success log is written for each step that ran, whether or not any row
                ' changed.
                AddLog(0, M000, M001, A011, A012, "更新=69", 0, "ct学習.mdb T330 を更新しました。", "")
            End If
            ' Reached only when no step threw. Every other path returns the initial False.
            result = True

        Catch ex As Exception
            ' Recordset 2 may belong to any step, while recordset 3 and connection 3 belong only
            ' to steps 63 to 65. All three are closed here, whichever step threw. Recordset 4 and
            ' connection 2 stay open for Data_Update_D_Sub, which closes them.
            Close_Recordset(2) : Close_Recordset(3) : Close_Database(3)
            ' The failure entry passes 1 where success entries pass 0, with the message and stack
            ' trace as the last argument.
            AddLog(0, M000, M001, A011, A012, "", 1, "", ex.Message & ex.StackTrace)
            ' M000 is ByRef, so the caller sees -1 as well as the False result.
            M000 = -1

        End Try
        Return result
    End Function

End Module
