Option Strict Off
Option Explicit On

Partial Module ModuB

	''' <summary>
	''' Refreshes categories of T400 from T400_0 for every stage whose number is above I000 of
	''' recordset 4, and only for the key その他. Recordset 4 must already sit on the row holding I000,
	''' and slot 2 must be open with T400 among its TableDefs. M000, M001, A011 and A012 are passed
	''' straight through to AddLog for every entry.
	''' </summary>
	Public Function Data_Update_E_Sub1(ByVal frm As Object, ByVal A011 As String, ByRef A012 As String, ByVal Key As String, ByRef M000 As Integer, ByRef M001 As Integer) As Boolean

		' Loop counter for the stages that take their labels from Choose. Each such stage resets
		' it in its own For header, from 1 up to the number of labels it passes, so no value
		' carries over from one stage into the next.
		Dim i As Integer
		' The return value. It becomes True only at the assignment after the last stage, so any
		' exception from any stage leaves it False on return.
		Dim result As Boolean
		' Scratch string that several stages use to hold the current table name while they scan
		' TableDefs. Other stages use SQL_Text or Msg1 for the same job, so none of them depends
		' on this one keeping its value.
		Dim Newpath As String
		' Shared scratch string with three roles. It is first the CTV.mdb path handed to
		' OpenDatabase, then the category label or prefix being refreshed, and in the 単価の種類 stage
		' a vbCr-separated list of names. Every stage assigns it before reading it.
		Dim Longpath As String
		' Holds the category label in the first stage. In the 単価の種類, 明細ﾕｰｻﾞｰ集計区分 and 県別仕様区分 stages
		' it holds the table name during the TableDefs scan instead.
		Dim SQL_Text As String
		' Holds the scanned table name in most later stages, the current list entry in the 単価の種類
		' stage, and the result of the 代理店 lookup in the stage gated at 270.
		Dim Msg1 As String
		' Used only in the 代理店 stage. It holds the M900 text of the current T400 row, which
		' C000GetMem reads and C000PutMem works on before the text is stored back.
		Dim Msg2 As String
		' Used only in the 代理店 stage. It holds A000 of the current row and decides which rows are
		' skipped.
		Dim Msg3 As String

        ' Set explicitly so that an exception thrown by the very first stage still returns False.
        result = False

        ' All the scratch strings start empty. Each stage writes the ones it uses before reading
        ' them, so the order of the stages does not depend on these starting values.
        Newpath = ""
        Longpath = ""
        Msg1 = ""
        Msg2 = ""
        Msg3 = ""

        ' Each stage below tests I000 of recordset 4 on its own, and nothing in this function
        ' writes I000, so every gate sees the version the file had on entry. That is why the
        ' stages need not appear in gate order. For example, I000 = 250 runs the 16 stages gated
        ' above 250 and skips the 13 gated at 250 or below. A file at 179, the lowest version
        ' Data_Update_E_Sub lets through, passes all 29 gates, since the lowest gate is 190.
        Try
            'ﾕｰｻﾞｰ集計区分
            If Recordset_Field_Value(4, "I000") < 190 Then

                ' Only the key その他 does any work. Any other key passes through every stage
                ' untouched and the function still returns True.
                If Key = "その他" Then

                    ' frm is late bound under Option Strict Off, so _Label_1 is resolved at run
                    ' time. A form without that member throws into the Catch before any stage has
                    ' changed data.
                    frm._Label_1.Text = "[ﾕｰｻﾞｰ集計区分] 更新中"
                    ' Refresh repaints immediately. The stages run without yielding to the message
                    ' loop, so without it the label would not show until the whole run ends.
                    frm._Label_1.Refresh()

                    ' CTV.mdb is found under App_Path. Data_Update_E finds CTsys.mdb under
                    ' Act_Path, a separate folder variable.
                    Longpath = App_Path & "CTV.mdb"

                    ' Each stage opens CTV.mdb into slot 3 and closes it after its own table loop.
                    ' No stage relies on a connection left by another, so stages can be reordered
                    ' or removed singly.
                    OleDbConnections(3) = OpenDatabase(3, 0, Longpath, False, False, ";PWD=DB_PASSWORD;")
                    ' The TableDefs loop only serves to find T400 in slot 2. When T400 is absent
                    ' nothing changes, yet the log line for the stage is still written.
                    For Each tdfTemp As DAO.TableDef In DaoAccess.TableDefs(2)
                        ' Inside the With block .Name is the current TableDef's name. It is
                        ' copied, compared and then used to open the table of that name.
                        With tdfTemp
                            Newpath = .Name

                            ' Only a table named exactly T400 enters the refresh. Every other
                            ' table in the file is passed over, and each stage repeats this scan
                            ' on its own.
                            If Newpath = "T400" Then

                                ' T400 is opened as a table-type recordset on connection 2, the
                                ' file being upgraded. DAO's Seek works only on table-type
                                ' recordsets.
                                Recordsets(2) = OpenRecordset(2, 2, .Name, DAO.RecordsetTypeEnum.dbOpenTable)
                                ' Seek searches the current index, so Key00 must be set before the
                                ' seek below. The target table therefore needs an index of that
                                ' name.
                                Recordset_Index(2, 0) = "Key00"
                                ' The reference table's name comes from the target's by appending
                                ' "_0". It is opened through connection 3, the CTV.mdb connection
                                ' opened just before the scan, not connection 2.
                                Recordsets(3) = OpenRecordset(3, 3, .Name & "_0", DAO.RecordsetTypeEnum.dbOpenTable)
                                ' The reference table gets the same index name, so both seeks
                                ' below order their rows by Key00.
                                Recordset_Index(3, 0) = "Key00"

                                ' The one string that drives the seek and the equality test on
                                ' both tables. Changing it changes which rows are deleted from
                                ' T400 and which are copied from T400_0.
                                SQL_Text = "ﾕｰｻﾞｰ集計区分"
                                ' The walk relies on the ">" seek landing on the first row of the
                                ' category in Key00 order, and it deletes until A000 changes. If
                                ' the seek lands on a later category, the first test exits with
                                ' nothing deleted. NoMatch skips the walk entirely.
                                Seek_Recordset(2, ">", SQL_Text)
                                ' The Then branch is empty on purpose. With no match there is
                                ' nothing to delete, and control goes straight on to the copy.
                                If Recordset_NoMatch(2) = True Then
                                Else
                                    ' EOF ends the walk when the category runs to the end of T400.
                                    ' Otherwise the A000 test below ends it.
                                    Do While Recordset_EOF(2) = False
                                        ' Exact comparison: only rows whose A000 equals the label
                                        ' are deleted. A category whose name merely starts with
                                        ' the label ends the walk.
                                        If Recordset_Field_Value(2, "A000") <> SQL_Text Then
                                            ' Leaving here at the first row of another category
                                            ' means no row past this point is reached, so only the
                                            ' contiguous run of the label is removed.
                                            Exit Do
                                        End If
                                        ' After Delete the removed row is still current. MoveNext
                                        ' is what advances to the next row; without it the loop
                                        ' would keep testing the deleted row.
                                        Call Delete_Recordset(2)
                                        Call MoveNext_Recordset(2)
                                    Loop
                                End If

                                ' Fresh rows come from T400_0, opened through slot 3 on CTV.mdb.
                                ' Deleting first means the copy replaces the category; copying
                                ' first would have the delete walk remove the new rows as well.
                                Seek_Recordset(3, ">", SQL_Text)
                                ' When T400_0 has no rows past the label, nothing is copied, and
                                ' T400 is left without this category after the delete above.
                                If Recordset_NoMatch(3) = True Then
                                Else
                                    ' The copy walk ends on the same two conditions as the delete
                                    ' walk: EOF, or the first row of another category in T400_0.
                                    Do While Recordset_EOF(3) = False
                                        ' The same exact comparison as on the T400 side, so the
                                        ' set copied matches the set deleted.
                                        If Recordset_Field_Value(3, "A000") <> SQL_Text Then
                                            Exit Do
                                        End If

                                        ' AddNew starts a blank row in T400. The row is stored
                                        ' only when Update_Recordset runs after the field copy.
                                        Call AddNew_Recordset(2)
                                        ' Fields are copied by name from T400_0 into T400, so
                                        ' every field of T400_0 needs a field of the same name in
                                        ' T400. A missing one throws, and the Catch ends the whole
                                        ' run. Fields that exist only in T400 keep whatever AddNew
                                        ' gives them.
                                        For Each objfield As DAO.Field In DaoAccess.Recordset_Fields2(3)
                                            ' Each value is read from the current T400_0 row and
                                            ' written to the same-named field of the new T400 row,
                                            ' so the copy follows T400_0's field list, not T400's.
                                            Recordset_Field_Value(2, objfield.Name) = Recordset_Field_Value(3, objfield.Name)
                                        Next

                                        ' Each Update commits one row and nothing wraps the stage
                                        ' in a transaction. An exception partway through leaves
                                        ' the category partly copied, and the old rows are already
                                        ' gone.
                                        Call Update_Recordset(2)
                                        ' Only the T400_0 cursor moves here. Each AddNew on T400
                                        ' starts a new row wherever T400 is positioned.
                                        Call MoveNext_Recordset(3)

                                    Loop
                                End If

                                ' Both recordset slots are closed and cleared so the next stage
                                ' can reopen slots 2 and 3 under the same numbers.
                                Call Close_Recordset(2) : Recordsets(2) = Nothing
                                ' Both recordsets are closed inside the T400 check, once for the
                                ' T400 table the scan finds.
                                Call Close_Recordset(3) : Recordsets(3) = Nothing

                            End If

                        End With

                    Next tdfTemp

                    ' Connection 3 is closed only after the whole TableDefs scan, because the
                    ' T400_0 recordset was opened on it. Clearing the slot lets the next stage
                    ' open it again.
                    Call Close_Database(3) : OleDbConnections(3) = Nothing

                    ' The 更新= tag repeats the stage's gate number, so the log shows which gate
                    ' fired. Status 0 marks a completed stage; the Catch uses 1.
                    AddLog(0, M000, M001, A011, A012, "更新=190", 0, "ctその他.mdb T400 [ﾕｰｻﾞｰ集計区分]を更新しました。", "")

                End If
            End If

            '単価の種類
            If Recordset_Field_Value(4, "I000") < 192 Then

                ' Gate 192: I000 of 191 or less runs this stage. It clears 単価の種類 and every
                ' category its rows name in A010, then refills them from T400_0.
                If Key = "その他" Then

                    ' The progress label now names 単価の種類. As in the first stage, Refresh makes the
                    ' text appear before the stage's work begins.
                    frm._Label_1.Text = "[単価の種類] 更新中"

                    frm._Label_1.Refresh()

                    ' Longpath holds the path only until OpenDatabase reads it. It is then
                    ' overwritten with the name list.
                    Longpath = App_Path & "CTV.mdb"

                    ' Connection 3 is opened afresh here, since the first stage closed and cleared
                    ' it.
                    OleDbConnections(3) = OpenDatabase(3, 0, Longpath, False, False, ";PWD=DB_PASSWORD;")
                    ' The same scan for T400 among the tables of connection 2.
                    For Each tdfTemp As DAO.TableDef In DaoAccess.TableDefs(2)
                        With tdfTemp
                            ' Here SQL_Text holds the table name, so in this stage it is never a
                            ' category label.
                            SQL_Text = .Name

                            If SQL_Text = "T400" Then

                                ' T400 is opened table-type with Key00 so the repeated seeks below
                                ' can be run against it for each name in the list.
                                Recordsets(2) = OpenRecordset(2, 2, .Name, DAO.RecordsetTypeEnum.dbOpenTable)
                                Recordset_Index(2, 0) = "Key00"
                                ' T400_0 is needed for the second list and for the copies. Its
                                ' cursor is seeked once per name in that list.
                                Recordsets(3) = OpenRecordset(3, 3, .Name & "_0", DAO.RecordsetTypeEnum.dbOpenTable)
                                Recordset_Index(3, 0) = "Key00"

                                ' Longpath is reused here as a list, not a path. It holds the
                                ' category label itself, then the A010 of every current 単価の種類 row,
                                ' each ended by vbCr. With two such rows holding X and Y it
                                ' becomes "単価の種類" & vbCr & "X" & vbCr & "Y" & vbCr.
                                Longpath = "単価の種類" & vbCr
                                ' This first walk only reads the 単価の種類 rows of T400 to collect
                                ' names. Nothing is deleted yet.
                                Seek_Recordset(2, ">", "単価の種類")
                                ' Without a match the list stays as just the label and vbCr, so
                                ' the clearing loop below removes only 単価の種類 itself.
                                If Recordset_NoMatch(2) = True Then

                                Else

                                    ' The names are collected before anything is deleted. Deleting
                                    ' the 単価の種類 rows first would lose the A010 values that name
                                    ' the other categories to clear.
                                    Do While Recordset_EOF(2) = False
                                        ' Only rows whose A000 equals 単価の種類 add a name. The first
                                        ' other category ends the collection.
                                        If Recordset_Field_Value(2, "A000") <> "単価の種類" Then
                                            Exit Do
                                        End If
                                        ' A010 of each row names another category to clear. If the
                                        ' value comes back as Nothing or DBNull, Convert.ToString
                                        ' yields an empty string, and that becomes an empty entry.
                                        Longpath = Longpath & Convert.ToString(Recordset_Field_Value(2, "A010")) & vbCr
                                        ' The cursor moves on without deleting. Removal happens in
                                        ' the loop that follows, once all names are known.
                                        Call MoveNext_Recordset(2)
                                    Loop

                                End If

                                ' Each pass takes the text up to the first vbCr and then drops
                                ' it. The trailing vbCr on every entry is what lets the last
                                ' entry be processed, and the loop ends once no vbCr is left.
                                ' The first entry is always 単価の種類 itself, so its own rows are
                                ' removed as well.
                                Do While InStr(1, Longpath, vbCr) > 0

                                    ' An empty A010 gives an empty entry here. Its walk then goes
                                    ' on only over rows whose A000 compares equal to an empty
                                    ' string.
                                    Msg1 = Left(Longpath, InStr(1, Longpath, vbCr) - 1)

                                    ' This pass removes every category the old T400 list named,
                                    ' including ones T400_0 no longer lists. The second pass below
                                    ' only reaches names found in T400_0.
                                    Seek_Recordset(2, ">", Msg1)
                                    ' No row past this entry means nothing to remove for this
                                    ' name. The entry is still dropped from the list below, so the
                                    ' loop moves on.
                                    If Recordset_NoMatch(2) = True Then
                                    Else
                                        ' This walk deletes only the contiguous rows whose A000
                                        ' equals the current entry.
                                        Do While Recordset_EOF(2) = False
                                            If Recordset_Field_Value(2, "A000") <> Msg1 Then
                                                Exit Do
                                            End If
                                            ' Removes one T400 row of the current entry. The
                                            ' MoveNext that follows is what brings the next row up
                                            ' for the test.
                                            Call Delete_Recordset(2)
                                            Call MoveNext_Recordset(2)
                                        Loop
                                    End If

                                    ' Drops the entry just handled, together with its vbCr. For
                                    ' Longpath = "AB" & vbCr & "C" & vbCr, InStr returns 3, so
                                    ' Left gave "AB", and Mid(Longpath, 4) leaves "C" & vbCr. The
                                    ' next pass takes "C" and leaves "", which ends the loop.
                                    Longpath = Mid(Longpath, InStr(1, Longpath, vbCr) + 1)

                                Loop

                                ' The list is rebuilt from T400_0, so the categories refilled
                                ' below are the ones the reference names, not the ones T400 had.
                                Longpath = "単価の種類" & vbCr
                                ' The second list is collected from T400_0 through recordset 3.
                                ' T400's 単価の種類 rows are already gone at this point.
                                Seek_Recordset(3, ">", "単価の種類")
                                ' With no 単価の種類 rows in T400_0, the list holds only the label. The
                                ' second pass then handles only that label, which has nothing to
                                ' copy, and the categories cleared in the first pass stay empty.
                                If Recordset_NoMatch(3) = True Then
                                Else

                                    Do While Recordset_EOF(3) = False

                                        ' Collection stops at the first T400_0 row outside 単価の種類,
                                        ' as it did for T400.
                                        If Recordset_Field_Value(3, "A000") <> "単価の種類" Then
                                            Exit Do
                                        End If

                                        ' Names come from A010 of T400_0, each ended by vbCr, in
                                        ' the same format as the first list so the same split loop
                                        ' can walk it.
                                        Longpath = Longpath & Convert.ToString(Recordset_Field_Value(3, "A010")) & vbCr
                                        Call MoveNext_Recordset(3)
                                    Loop

                                End If

                                ' For each name in T400_0's list, T400 is cleared and then
                                ' refilled from T400_0.
                                Do While InStr(1, Longpath, vbCr) > 0

                                    ' The same split as in the first pass: the text before the
                                    ' first vbCr becomes the current name.
                                    Msg1 = Left(Longpath, InStr(1, Longpath, vbCr) - 1)

                                    ' Deleting again before copying covers categories that T400_0
                                    ' names but the old list did not. A category already cleared
                                    ' in the first pass finds no row with its A000, so the walk
                                    ' exits at once.
                                    Seek_Recordset(2, ">", Msg1)
                                    ' If T400 has no row at or past this name, nothing is deleted,
                                    ' and the copy for the name still runs.
                                    If Recordset_NoMatch(2) = True Then
                                    Else
                                        Do While Recordset_EOF(2) = False
                                            If Recordset_Field_Value(2, "A000") <> Msg1 Then
                                                Exit Do
                                            End If
                                            Call Delete_Recordset(2)
                                            Call MoveNext_Recordset(2)
                                        Loop
                                    End If

                                    ' The copy for each name follows its delete. In the other
                                    ' order, the delete walk would remove the rows just copied.
                                    Seek_Recordset(3, ">", Msg1)
                                    ' With no matching rows in T400_0, nothing is copied for this
                                    ' name, and T400 keeps no rows for it.
                                    If Recordset_NoMatch(3) = True Then
                                    Else
                                        Do While Recordset_EOF(3) = False
                                            If Recordset_Field_Value(3, "A000") <> Msg1 Then
                                                Exit Do
                                            End If

                                            ' One new T400 row for each T400_0 row of the current
                                            ' name.
                                            Call AddNew_Recordset(2)
                                            For Each objfield As DAO.Field In DaoAccess.Recordset_Fields2(3)
                                                ' The by-name field copy used by every refresh
                                                ' stage. T400 needs every field that T400_0 has.
                                                Recordset_Field_Value(2, objfield.Name) = Recordset_Field_Value(3, objfield.Name)
                                            Next

                                            Call Update_Recordset(2)
                                            Call MoveNext_Recordset(3)

                                        Loop
                                    End If

                                    ' Removes the handled name and its vbCr, so the loop ends
                                    ' after the last entry.
                                    Longpath = Mid(Longpath, InStr(1, Longpath, vbCr) + 1)

                                Loop

                                ' The recordsets are closed after both passes, since every seek in
                                ' this stage reuses the same two.
                                Call Close_Recordset(2) : Recordsets(2) = Nothing
                                Call Close_Recordset(3) : Recordsets(3) = Nothing

                            End If

                        End With

                    Next tdfTemp

                    ' Connection 3 is released after the scan, as in the first stage.
                    Call Close_Database(3) : OleDbConnections(3) = Nothing

                    ' The log is written after the TableDefs scan whether or not T400 was found.
                    AddLog(0, M000, M001, A011, A012, "更新=192", 0, "ctその他.mdb T400 [単価の種類]を更新しました。", "")

                End If
            End If

            ' I000 is read again here but still holds its entry value, so a file that ran the 192
            ' stage runs this one too.
            If Recordset_Field_Value(4, "I000") < 193 Then
                ' Gate 193, exact match on 丸め桁. I000 of 192 runs this stage but not the 192 stage
                ' above.
                If Key = "その他" Then

                    ' The progress label names 丸め桁 and is repainted before the stage's work
                    ' begins.
                    frm._Label_1.Text = "[丸め桁] 更新中"
                    frm._Label_1.Refresh()

                    Longpath = App_Path & "CTV.mdb"

                    ' A new CTV.mdb connection on slot 3 for this stage alone.
                    OleDbConnections(3) = OpenDatabase(3, 0, Longpath, False, False, ";PWD=DB_PASSWORD;")
                    For Each tdfTemp As DAO.TableDef In DaoAccess.TableDefs(2)
                        With tdfTemp
                            ' Newpath holds the table name here, as in the first stage.
                            Newpath = .Name

                            If Newpath = "T400" Then

                                ' Only T400 is opened, on connection 2 with Key00, so the seek has
                                ' an index to use.
                                Recordsets(2) = OpenRecordset(2, 2, .Name, DAO.RecordsetTypeEnum.dbOpenTable)
                                Recordset_Index(2, 0) = "Key00"
                                Recordsets(3) = OpenRecordset(3, 3, .Name & "_0", DAO.RecordsetTypeEnum.dbOpenTable)
                                Recordset_Index(3, 0) = "Key00"

                                ' The label for this stage. Both walks compare A000 with it
                                ' exactly.
                                SQL_Text = "丸め桁"
                                ' Positions T400 for the 丸め桁 delete walk.
                                Seek_Recordset(2, ">", SQL_Text)
                                If Recordset_NoMatch(2) = True Then
                                Else
                                    Do While Recordset_EOF(2) = False
                                        ' Exact equality. A row named 丸め桁 followed by more text
                                        ' ends the delete walk rather than being removed.
                                        If Recordset_Field_Value(2, "A000") <> SQL_Text Then
                                            Exit Do
                                        End If
                                        ' Each matching row is deleted as the walk passes it.
                                        Call Delete_Recordset(2)
                                        Call MoveNext_Recordset(2)
                                    Loop
                                End If

                                ' The copy source is T400_0, searched with the same label.
                                Seek_Recordset(3, ">", SQL_Text)
                                If Recordset_NoMatch(3) = True Then
                                Else
                                    Do While Recordset_EOF(3) = False
                                        ' The copy stops at the first T400_0 row outside 丸め桁.
                                        If Recordset_Field_Value(3, "A000") <> SQL_Text Then
                                            Exit Do
                                        End If

                                        ' A fresh T400 row for each T400_0 row.
                                        Call AddNew_Recordset(2)
                                        For Each objfield As DAO.Field In DaoAccess.Recordset_Fields2(3)
                                            Recordset_Field_Value(2, objfield.Name) = Recordset_Field_Value(3, objfield.Name)
                                        Next

                                        ' Each row is committed on its own as the walk goes.
                                        Call Update_Recordset(2)
                                        Call MoveNext_Recordset(3)

                                    Loop
                                End If

                                ' Both recordsets are closed before the scan moves to the next
                                ' table.
                                Call Close_Recordset(2) : Recordsets(2) = Nothing
                                Call Close_Recordset(3) : Recordsets(3) = Nothing

                            End If

                        End With

                    Next tdfTemp

                    ' The stage's connection is closed once the TableDefs scan ends.
                    Call Close_Database(3) : OleDbConnections(3) = Nothing

                    ' Status 0 with tag 更新=193 records this stage as done.
                    AddLog(0, M000, M001, A011, A012, "更新=193", 0, "ctその他.mdb T400 [丸め桁]を更新しました。", "")

                End If
            End If

            '明細ﾕｰｻﾞｰ集計区分
            If Recordset_Field_Value(4, "I000") < 258 Then

                ' Gate 258, exact match on 明細ﾕｰｻﾞｰ集計区分.
                If Key = "その他" Then

                    ' The progress text names 明細ﾕｰｻﾞｰ集計区分. Refresh paints it straight away.
                    frm._Label_1.Text = "[明細ﾕｰｻﾞｰ集計区分] 更新中"
                    frm._Label_1.Refresh()

                    Longpath = App_Path & "CTV.mdb"

                    ' Slot 3 is opened again for the T400_0 reads of this stage.
                    OleDbConnections(3) = OpenDatabase(3, 0, Longpath, False, False, ";PWD=DB_PASSWORD;")
                    For Each tdfTemp As DAO.TableDef In DaoAccess.TableDefs(2)
                        With tdfTemp
                            ' SQL_Text holds the table name in this stage.
                            SQL_Text = .Name

                            If SQL_Text = "T400" Then

                                ' T400 is opened table-type with Key00 so that Seek can be used on
                                ' it.
                                Recordsets(2) = OpenRecordset(2, 2, .Name, DAO.RecordsetTypeEnum.dbOpenTable)
                                Recordset_Index(2, 0) = "Key00"
                                Recordsets(3) = OpenRecordset(3, 3, .Name & "_0", DAO.RecordsetTypeEnum.dbOpenTable)
                                Recordset_Index(3, 0) = "Key00"

                                ' Longpath is switched from the path to the label, after the
                                ' connection that needed the path is already open.
                                Longpath = "明細ﾕｰｻﾞｰ集計区分"
                                ' The seek positions T400 for the delete walk on 明細ﾕｰｻﾞｰ集計区分.
                                Seek_Recordset(2, ">", Longpath)
                                If Recordset_NoMatch(2) = True Then
                                Else
                                    Do While Recordset_EOF(2) = False
                                        ' Exact comparison, so only rows whose A000 is exactly
                                        ' this label are removed.
                                        If Recordset_Field_Value(2, "A000") <> Longpath Then
                                            Exit Do
                                        End If
                                        Call Delete_Recordset(2)
                                        ' MoveNext brings the row after the deleted one up for the
                                        ' next test.
                                        Call MoveNext_Recordset(2)
                                    Loop
                                End If

                                ' T400_0 is seeked with the same label to start the copy.
                                Seek_Recordset(3, ">", Longpath)
                                If Recordset_NoMatch(3) = True Then
                                Else
                                    Do While Recordset_EOF(3) = False
                                        ' The copy ends at the first T400_0 row of another
                                        ' category.
                                        If Recordset_Field_Value(3, "A000") <> Longpath Then
                                            Exit Do
                                        End If

                                        ' Each T400_0 row of the label gives one new T400 row.
                                        Call AddNew_Recordset(2)
                                        For Each objfield As DAO.Field In DaoAccess.Recordset_Fields2(3)
                                            Recordset_Field_Value(2, objfield.Name) = Recordset_Field_Value(3, objfield.Name)
                                        Next

                                        ' Commits the new row before the source advances.
                                        Call Update_Recordset(2)
                                        Call MoveNext_Recordset(3)

                                    Loop
                                End If

                                ' The recordsets are closed once the T400 refresh is done.
                                Call Close_Recordset(2) : Recordsets(2) = Nothing
                                Call Close_Recordset(3) : Recordsets(3) = Nothing

                            End If

                        End With

                    Next tdfTemp

                    ' Connection 3 is closed after the scan.
                    Call Close_Database(3) : OleDbConnections(3) = Nothing

                    ' Tag 更新=258 and status 0 for this stage.
                    AddLog(0, M000, M001, A011, A012, "更新=258", 0, "ctその他.mdb T400 [明細ﾕｰｻﾞｰ集計区分]を更新しました。", "")

                End If

            End If

            '処分費　特殊製品　スクラップ費
            If Recordset_Field_Value(4, "I000") < 252 Then

                ' Gate 252, exact match on three categories handled in one open of both tables.
                If Key = "その他" Then

                    ' One progress text covers all three labels handled in this stage.
                    frm._Label_1.Text = "[処分費] [特殊製品] [スクラップ費] 更新中"
                    frm._Label_1.Refresh()

                    Longpath = App_Path & "CTV.mdb"

                    ' One connection serves all three labels.
                    OleDbConnections(3) = OpenDatabase(3, 0, Longpath, False, False, ";PWD=DB_PASSWORD;")
                    For Each tdfTemp As DAO.TableDef In DaoAccess.TableDefs(2)
                        With tdfTemp

                            Newpath = .Name

                            If Newpath = "T400" Then
                                ' T400 and T400_0 are opened once and reused by each pass of the
                                ' label loop below.
                                Recordsets(2) = OpenRecordset(2, 2, .Name, DAO.RecordsetTypeEnum.dbOpenTable)
                                Recordset_Index(2, 0) = "Key00"
                                Recordsets(3) = OpenRecordset(3, 3, .Name & "_0", DAO.RecordsetTypeEnum.dbOpenTable)
                                Recordset_Index(3, 0) = "Key00"

                                ' Each label is fully deleted and refilled before the next one
                                ' starts. Choose returns Object, so Convert.ToString yields the
                                ' label string. i runs 1 to 3 to match the three choices; a fourth
                                ' label needs the upper bound raised too, or Choose returns
                                ' Nothing for it.
                                For i = 1 To 3
                                    ' Choose picks the label by i. For i = 3 it returns スクラップ費.
                                    ' Each pass deletes and refills one label before the next pass
                                    ' starts.
                                    Longpath = Convert.ToString(Choose(i, "処分費", "特殊製品", "スクラップ費"))
                                    ' Each pass re-seeks T400 from its label, so the cursor
                                    ' position left by the previous pass does not matter.
                                    Seek_Recordset(2, ">", Longpath)
                                    If Recordset_NoMatch(2) = True Then
                                    Else
                                        Do While Recordset_EOF(2) = False
                                            ' Exact match per label. Rows of the other two labels
                                            ' are left to their own passes.
                                            If Recordset_Field_Value(2, "A000") <> Longpath Then
                                                Exit Do
                                            End If
                                            ' Removes one T400 row of the current label.
                                            Call Delete_Recordset(2)
                                            Call MoveNext_Recordset(2)
                                        Loop
                                    End If
                                    ' T400_0 is seeked with the same label to refill it.
                                    Seek_Recordset(3, ">", Longpath)
                                    If Recordset_NoMatch(3) = True Then
                                    Else
                                        Do While Recordset_EOF(3) = False
                                            ' The copy for this label ends at the first T400_0 row
                                            ' outside it.
                                            If Recordset_Field_Value(3, "A000") <> Longpath Then
                                                Exit Do
                                            End If

                                            ' The new T400 rows take their values from T400_0 one
                                            ' row at a time.
                                            Call AddNew_Recordset(2)
                                            For Each objfield As DAO.Field In DaoAccess.Recordset_Fields2(3)
                                                Recordset_Field_Value(2, objfield.Name) = Recordset_Field_Value(3, objfield.Name)
                                            Next

                                            ' Each row is committed as it is built.
                                            Call Update_Recordset(2)
                                            Call MoveNext_Recordset(3)

                                        Loop
                                    End If
                                Next

                                ' The recordsets are closed after all three labels are done.
                                Call Close_Recordset(2) : Recordsets(2) = Nothing
                                Call Close_Recordset(3) : Recordsets(3) = Nothing

                            End If

                        End With

                    Next tdfTemp

                    ' Connection 3 is closed once after the scan.
                    Call Close_Database(3) : OleDbConnections(3) = Nothing

                    ' A single log entry names all three labels, tagged 更新=252.
                    AddLog(0, M000, M001, A011, A012, "更新=252", 0, "ctその他.mdb T400 [処分費] [特殊製品] [スクラップ費]を更新しました。", "")

                End If
            End If

            '端数処理、端数処理（有効桁）
            If Recordset_Field_Value(4, "I000") < 290 Then

                ' Gate 290, exact match on two categories.
                If Key = "その他" Then

                    ' The progress text lists both 端数処理 labels.
                    frm._Label_1.Text = "[端数処理] [端数処理（有効桁）] 更新中"
                    frm._Label_1.Refresh()

                    Longpath = App_Path & "CTV.mdb"

                    ' Slot 3 is opened for the reads from T400_0.
                    OleDbConnections(3) = OpenDatabase(3, 0, Longpath, False, False, ";PWD=DB_PASSWORD;")
                    For Each tdfTemp As DAO.TableDef In DaoAccess.TableDefs(2)
                        With tdfTemp

                            ' Msg1 holds the table name from this stage on.
                            Msg1 = .Name

                            If Msg1 = "T400" Then
                                ' T400 is opened once for both labels of the For loop.
                                Recordsets(2) = OpenRecordset(2, 2, .Name, DAO.RecordsetTypeEnum.dbOpenTable)
                                Recordset_Index(2, 0) = "Key00"
                                Recordsets(3) = OpenRecordset(3, 3, .Name & "_0", DAO.RecordsetTypeEnum.dbOpenTable)
                                Recordset_Index(3, 0) = "Key00"

                                ' The upper bound 2 must equal the number of labels given to
                                ' Choose.
                                For i = 1 To 2
                                    ' For i = 2 Choose returns 端数処理（有効桁）. Because the matching is
                                    ' exact, the first pass never deletes a 端数処理（有効桁） row, and the
                                    ' second pass handles that label on its own.
                                    Longpath = Convert.ToString(Choose(i, "端数処理", "端数処理（有効桁）"))
                                    ' The seek for the current label in T400.
                                    Seek_Recordset(2, ">", Longpath)
                                    If Recordset_NoMatch(2) = True Then
                                    Else
                                        Do While Recordset_EOF(2) = False
                                            ' Exact equality stops the walk at the first row of
                                            ' another name, including the longer 端数処理（有効桁）.
                                            If Recordset_Field_Value(2, "A000") <> Longpath Then
                                                Exit Do
                                            End If
                                            ' Deletes one matching row of the current label.
                                            Call Delete_Recordset(2)
                                            Call MoveNext_Recordset(2)
                                        Loop
                                    End If

                                    ' T400_0 supplies the fresh rows for the current label.
                                    Seek_Recordset(3, ">", Longpath)
                                    If Recordset_NoMatch(3) = True Then
                                    Else
                                        Do While Recordset_EOF(3) = False
                                            ' The copy ends on the first T400_0 row that does not
                                            ' equal the label.
                                            If Recordset_Field_Value(3, "A000") <> Longpath Then
                                                Exit Do
                                            End If

                                            ' A new T400 row for each source row.
                                            Call AddNew_Recordset(2)
                                            For Each objfield As DAO.Field In DaoAccess.Recordset_Fields2(3)
                                                Recordset_Field_Value(2, objfield.Name) = Recordset_Field_Value(3, objfield.Name)
                                            Next

                                            ' The row is committed before the source cursor moves.
                                            Call Update_Recordset(2)
                                            Call MoveNext_Recordset(3)

                                        Loop
                                    End If
                                Next

                                ' The recordsets are closed once both labels are done.
                                Call Close_Recordset(2) : Recordsets(2) = Nothing
                                Call Close_Recordset(3) : Recordsets(3) = Nothing

                            End If

                        End With

                    Next tdfTemp

                    ' The stage's connection is released.
                    Call Close_Database(3) : OleDbConnections(3) = Nothing

                    ' Logged with tag 更新=290, the same tag as two other stages.
                    AddLog(0, M000, M001, A011, A012, "更新=290", 0, "ctその他.mdb T400 [端数処理] [端数処理（有効桁）] を更新しました。", "")

                End If
            End If

            '計算設定説明
            If Recordset_Field_Value(4, "I000") < 290 Then

                ' Gate 290 again. This stage, the previous one and 県別仕様区分 share the number, so
                ' they always run together and all log 更新=290.
                If Key = "その他" Then

                    ' The progress text for the 計算設定説明 stage.
                    frm._Label_1.Text = "計算設定説明] 更新中"
                    frm._Label_1.Refresh()

                    Longpath = App_Path & "CTV.mdb"

                    ' Slot 3 is opened for this stage's reads from T400_0.
                    OleDbConnections(3) = OpenDatabase(3, 0, Longpath, False, False, ";PWD=DB_PASSWORD;")
                    For Each tdfTemp As DAO.TableDef In DaoAccess.TableDefs(2)
                        With tdfTemp

                            Msg1 = .Name

                            If Msg1 = "T400" Then
                                ' T400 is opened table-type and indexed for the seek.
                                Recordsets(2) = OpenRecordset(2, 2, .Name, DAO.RecordsetTypeEnum.dbOpenTable)
                                Recordset_Index(2, 0) = "Key00"
                                Recordsets(3) = OpenRecordset(3, 3, .Name & "_0", DAO.RecordsetTypeEnum.dbOpenTable)
                                Recordset_Index(3, 0) = "Key00"

                                ' A one-pass loop, so i is 1 and Choose returns its only label.
                                For i = 1 To 1
                                    ' Convert.ToString turns the Object from Choose into the label
                                    ' string.
                                    Longpath = Convert.ToString(Choose(i, "計算設定説明"))
                                    ' The seek positions T400 at 計算設定説明.
                                    Seek_Recordset(2, ">", Longpath)
                                    If Recordset_NoMatch(2) = True Then
                                    Else
                                        Do While Recordset_EOF(2) = False
                                            ' Only rows exactly named 計算設定説明 are deleted.
                                            If Recordset_Field_Value(2, "A000") <> Longpath Then
                                                Exit Do
                                            End If
                                            ' Deletes the current matching row.
                                            Call Delete_Recordset(2)
                                            Call MoveNext_Recordset(2)
                                        Loop
                                    End If

                                    ' The same label is seeked in T400_0 for the copy.
                                    Seek_Recordset(3, ">", Longpath)
                                    If Recordset_NoMatch(3) = True Then
                                    Else
                                        Do While Recordset_EOF(3) = False
                                            ' The copy stops at the first T400_0 row with another
                                            ' name.
                                            If Recordset_Field_Value(3, "A000") <> Longpath Then
                                                Exit Do
                                            End If

                                            ' Starts one new T400 row per source row.
                                            Call AddNew_Recordset(2)
                                            For Each objfield As DAO.Field In DaoAccess.Recordset_Fields2(3)
                                                Recordset_Field_Value(2, objfield.Name) = Recordset_Field_Value(3, objfield.Name)
                                            Next

                                            ' Commits the copied row.
                                            Call Update_Recordset(2)
                                            Call MoveNext_Recordset(3)

                                        Loop
                                    End If
                                Next

                                ' Both recordsets are closed after the single pass.
                                Call Close_Recordset(2) : Recordsets(2) = Nothing
                                Call Close_Recordset(3) : Recordsets(3) = Nothing

                            End If

                        End With

                    Next tdfTemp

                    ' Connection 3 is closed after the scan.
                    Call Close_Database(3) : OleDbConnections(3) = Nothing

                    ' Tag 更新=290 again. Only the message text tells this entry apart from the
                    ' other 290 stages.
                    AddLog(0, M000, M001, A011, A012, "更新=290", 0, "ctその他.mdb T400 [計算設定説明] を更新しました。", "")

                End If

            End If

            '工種
            If Recordset_Field_Value(4, "I000") < 291 Then

                ' Gate 291, exact match on 工種. I000 of exactly 290 runs only this stage among the
                ' three 290/291 gates.
                If Key = "その他" Then

                    ' The progress text for 工種.
                    frm._Label_1.Text = "工種 更新中"
                    frm._Label_1.Refresh()

                    Longpath = App_Path & "CTV.mdb"

                    ' Slot 3 is opened again, since each stage closes it when done.
                    OleDbConnections(3) = OpenDatabase(3, 0, Longpath, False, False, ";PWD=DB_PASSWORD;")
                    For Each tdfTemp As DAO.TableDef In DaoAccess.TableDefs(2)
                        With tdfTemp

                            Msg1 = .Name

                            If Msg1 = "T400" Then
                                ' T400 is opened and indexed for the 工種 seek.
                                Recordsets(2) = OpenRecordset(2, 2, .Name, DAO.RecordsetTypeEnum.dbOpenTable)
                                Recordset_Index(2, 0) = "Key00"
                                Recordsets(3) = OpenRecordset(3, 3, .Name & "_0", DAO.RecordsetTypeEnum.dbOpenTable)
                                Recordset_Index(3, 0) = "Key00"

                                ' A one-item Choose loop keeps the same shape as the multi-label
                                ' stages; adding a label means adding a choice and raising the
                                ' bound.
                                For i = 1 To 1
                                    ' For i = 1 Choose gives 工種, the only choice listed.
                                    Longpath = Convert.ToString(Choose(i, "工種"))
                                    ' The seek positions T400 at 工種.
                                    Seek_Recordset(2, ">", Longpath)
                                    If Recordset_NoMatch(2) = True Then
                                    Else
                                        Do While Recordset_EOF(2) = False
                                            ' An exact test: rows named 工種 followed by more text
                                            ' are not removed.
                                            If Recordset_Field_Value(2, "A000") <> Longpath Then
                                                Exit Do
                                            End If
                                            ' Deletes one 工種 row of T400.
                                            Call Delete_Recordset(2)
                                            Call MoveNext_Recordset(2)
                                        Loop
                                    End If

                                    ' T400_0's 工種 rows are the source for the refill.
                                    Seek_Recordset(3, ">", Longpath)
                                    If Recordset_NoMatch(3) = True Then
                                    Else
                                        Do While Recordset_EOF(3) = False
                                            ' The copy ends at the first non-工種 row of T400_0.
                                            If Recordset_Field_Value(3, "A000") <> Longpath Then
                                                Exit Do
                                            End If

                                            ' A fresh T400 row for each 工種 row in T400_0.
                                            Call AddNew_Recordset(2)
                                            For Each objfield As DAO.Field In DaoAccess.Recordset_Fields2(3)
                                                Recordset_Field_Value(2, objfield.Name) = Recordset_Field_Value(3, objfield.Name)
                                            Next

                                            ' Each copied row is committed on its own.
                                            Call Update_Recordset(2)
                                            Call MoveNext_Recordset(3)

                                        Loop
                                    End If
                                Next

                                ' The recordsets are closed once 工種 is done.
                                Call Close_Recordset(2) : Recordsets(2) = Nothing
                                Call Close_Recordset(3) : Recordsets(3) = Nothing

                            End If

                        End With

                    Next tdfTemp

                    ' Connection 3 is released after the scan.
                    Call Close_Database(3) : OleDbConnections(3) = Nothing

                    ' Tag 更新=291 matches the gate of this stage, the highest one in the function.
                    AddLog(0, M000, M001, A011, A012, "更新=291", 0, "ctその他.mdb T400 [工種]を更新しました。", "")

                End If
            End If

            '規格_機械賃貸長期割引
            If Recordset_Field_Value(4, "I000") < 240 Then
                ' Gate 240, prefix match on 規格_機械賃貸長期割引. The progress text is shared with two
                ' other stages, so only the log tag tells them apart.
                If Key = "その他" Then

                    ' The progress text says その他規格, not the label being refreshed.
                    frm._Label_1.Text = "その他規格 更新中"
                    frm._Label_1.Refresh()

                    Longpath = App_Path & "CTV.mdb"

                    ' Slot 3 is opened for this stage's copy.
                    OleDbConnections(3) = OpenDatabase(3, 0, Longpath, False, False, ";PWD=DB_PASSWORD;")
                    For Each tdfTemp As DAO.TableDef In DaoAccess.TableDefs(2)
                        With tdfTemp
                            Msg1 = .Name

                            If Msg1 = "T400" Then
                                ' T400 is opened table-type with Key00 for the prefix seek.
                                Recordsets(2) = OpenRecordset(2, 2, .Name, DAO.RecordsetTypeEnum.dbOpenTable)
                                Recordset_Index(2, 0) = "Key00"
                                Recordsets(3) = OpenRecordset(3, 3, .Name & "_0", DAO.RecordsetTypeEnum.dbOpenTable)
                                Recordset_Index(3, 0) = "Key00"

                                For i = 1 To 1
                                    ' The prefix is 11 characters long, so any A000 whose first 11
                                    ' characters equal 規格_機械賃貸長期割引 is part of this stage.
                                    Longpath = Convert.ToString(Choose(i, "規格_機械賃貸長期割引"))
                                    ' The seek positions T400 at the prefix.
                                    Seek_Recordset(2, ">", Longpath)
                                    If Recordset_NoMatch(2) = True Then
                                    Else
                                        Do While Recordset_EOF(2) = False
                                            ' Prefix match: the walk continues while A000 begins
                                            ' with the label. Categories named as the label plus
                                            ' further characters are deleted and copied too, not
                                            ' only the exact label. The exact-match stages stop at
                                            ' such rows.
                                            If Left(CStr(Recordset_Field_Value(2, "A000")), Len(Longpath)) <> Longpath Then
                                                ' For A000 = 規格_機械賃貸長期割引_X, Left takes the first 11
                                                ' characters, they equal the label, and the row is
                                                ' deleted. The first A000 whose first 11 characters
                                                ' differ ends the walk here.
                                                Exit Do
                                            End If
                                            ' Deletes one row that carries the prefix.
                                            Call Delete_Recordset(2)
                                            Call MoveNext_Recordset(2)
                                        Loop
                                    End If

                                    ' T400_0 is seeked with the same prefix for the copy.
                                    Seek_Recordset(3, ">", Longpath)
                                    If Recordset_NoMatch(3) = True Then
                                    Else
                                        Do While Recordset_EOF(3) = False
                                            ' The prefix test is applied to T400_0 too, so the
                                            ' names copied match the set of names deleted.
                                            If Left(CStr(Recordset_Field_Value(3, "A000")), Len(Longpath)) <> Longpath Then
                                                Exit Do
                                            End If

                                            ' One new T400 row per T400_0 row that carries the
                                            ' prefix.
                                            Call AddNew_Recordset(2)
                                            For Each objfield As DAO.Field In DaoAccess.Recordset_Fields2(3)
                                                Recordset_Field_Value(2, objfield.Name) = Recordset_Field_Value(3, objfield.Name)
                                            Next

                                            ' Commits the row before the source advances.
                                            Call Update_Recordset(2)
                                            Call MoveNext_Recordset(3)

                                        Loop
                                    End If
                                Next

                                ' The recordsets are closed after the single pass.
                                Call Close_Recordset(2) : Recordsets(2) = Nothing
                                Call Close_Recordset(3) : Recordsets(3) = Nothing

                            End If

                        End With

                    Next tdfTemp

                    ' Connection 3 is released.
                    Call Close_Database(3) : OleDbConnections(3) = Nothing

                    ' Logged with tag 更新=240.
                    AddLog(0, M000, M001, A011, A012, "更新=240", 0, "ctその他.mdb T400 [規格_機械賃貸長期割引]を更新しました。", "")

                End If
            End If

            '県別仕様区分
            If Recordset_Field_Value(4, "I000") < 290 Then

                ' Gate 290, prefix match on 県別仕様区分.
                If Key = "その他" Then

                    ' The progress text for 県別仕様区分.
                    frm._Label_1.Text = "県別仕様区分 更新中"
                    frm._Label_1.Refresh()

                    Longpath = App_Path & "CTV.mdb"
                    ' Slot 3 is opened for reading T400_0.
                    OleDbConnections(3) = OpenDatabase(3, 0, Longpath, False, False, ";PWD=DB_PASSWORD;")
                    For Each tdfTemp As DAO.TableDef In DaoAccess.TableDefs(2)
                        With tdfTemp

                            ' SQL_Text holds the table name here.
                            SQL_Text = .Name

                            If SQL_Text = "T400" Then

                                ' T400 is opened table-type with its Key00 index for the seek.
                                Recordsets(2) = OpenRecordset(2, 2, .Name, DAO.RecordsetTypeEnum.dbOpenTable)
                                Recordset_Index(2, 0) = "Key00"
                                Recordsets(3) = OpenRecordset(3, 3, .Name & "_0", DAO.RecordsetTypeEnum.dbOpenTable)
                                Recordset_Index(3, 0) = "Key00"

                                ' The 6-character prefix that both walks test.
                                Longpath = "県別仕様区分"
                                ' The seek positions T400 at 県別仕様区分.
                                Seek_Recordset(2, ">", Longpath)
                                If Recordset_NoMatch(2) = True Then
                                Else
                                    Do While Recordset_EOF(2) = False
                                        ' For A000 = 県別仕様区分_A, Left(..., 6) is 県別仕様区分, so the row
                                        ' goes. Any name whose first 6 characters differ stops the
                                        ' walk.
                                        If Left(CStr(Recordset_Field_Value(2, "A000")), Len(Longpath)) <> Longpath Then
                                            Exit Do
                                        End If
                                        ' Deletes one row that carries the prefix.
                                        Call Delete_Recordset(2)
                                        Call MoveNext_Recordset(2)
                                    Loop
                                End If

                                ' The same prefix is seeked in T400_0.
                                Seek_Recordset(3, ">", Longpath)
                                If Recordset_NoMatch(3) = True Then
                                Else
                                    Do While Recordset_EOF(3) = False
                                        ' The copy also takes only rows that carry the prefix.
                                        If Left(CStr(Recordset_Field_Value(3, "A000")), Len(Longpath)) <> Longpath Then
                                            Exit Do
                                        End If

                                        ' Starts the new T400 row.
                                        Call AddNew_Recordset(2)
                                        For Each objfield As DAO.Field In DaoAccess.Recordset_Fields2(3)
                                            Recordset_Field_Value(2, objfield.Name) = Recordset_Field_Value(3, objfield.Name)
                                        Next

                                        ' Commits it.
                                        Call Update_Recordset(2)
                                        Call MoveNext_Recordset(3)

                                    Loop
                                End If

                                ' The recordsets are closed when the T400 refresh is done.
                                Call Close_Recordset(2) : Recordsets(2) = Nothing
                                Call Close_Recordset(3) : Recordsets(3) = Nothing

                            End If

                        End With

                    Next tdfTemp

                    ' The stage's connection is released.
                    Call Close_Database(3) : OleDbConnections(3) = Nothing

                    ' Tag 更新=290, shared with two other stages.
                    AddLog(0, M000, M001, A011, A012, "更新=290", 0, "ctその他.mdb T400 [県別仕様区分]を更新しました。", "")

                End If
            End If

            '印刷関数
            If Recordset_Field_Value(4, "I000") < 283 Then
                ' Gate 283, prefix match on 印刷関数.
                If Key = "その他" Then

                    ' The progress text for 印刷関数.
                    frm._Label_1.Text = "印刷関数 更新中"
                    frm._Label_1.Refresh()

                    Longpath = App_Path & "CTV.mdb"

                    ' Slot 3 is opened for this stage.
                    OleDbConnections(3) = OpenDatabase(3, 0, Longpath, False, False, ";PWD=DB_PASSWORD;")
                    For Each tdfTemp As DAO.TableDef In DaoAccess.TableDefs(2)
                        With tdfTemp
                            Msg1 = .Name

                            If Msg1 = "T400" Then
                                ' T400 is opened for the 印刷関数 prefix walk.
                                Recordsets(2) = OpenRecordset(2, 2, .Name, DAO.RecordsetTypeEnum.dbOpenTable)
                                Recordset_Index(2, 0) = "Key00"
                                Recordsets(3) = OpenRecordset(3, 3, .Name & "_0", DAO.RecordsetTypeEnum.dbOpenTable)
                                Recordset_Index(3, 0) = "Key00"

                                ' A 4-character prefix. 印刷項目名 begins with different characters, so
                                ' its rows are untouched here.
                                Longpath = "印刷関数"
                                ' The seek positions T400 at 印刷関数.
                                Seek_Recordset(2, ">", Longpath)
                                If Recordset_NoMatch(2) = True Then
                                Else
                                    Do While Recordset_EOF(2) = False
                                        ' With Len = 4, A000 = 印刷関数_B matches and A000 = 印刷項目名
                                        ' does not, so the walk stops at the first row of the
                                        ' latter.
                                        If Left(CStr(Recordset_Field_Value(2, "A000")), Len(Longpath)) <> Longpath Then
                                            Exit Do
                                        End If
                                        ' Deletes one matching row.
                                        Call Delete_Recordset(2)
                                        Call MoveNext_Recordset(2)
                                    Loop
                                End If

                                ' T400_0 is seeked with the same prefix.
                                Seek_Recordset(3, ">", Longpath)
                                If Recordset_NoMatch(3) = True Then
                                Else
                                    Do While Recordset_EOF(3) = False
                                        ' The copy stops at the first source row without the
                                        ' prefix.
                                        If Left(CStr(Recordset_Field_Value(3, "A000")), Len(Longpath)) <> Longpath Then
                                            Exit Do
                                        End If

                                        ' A new T400 row for the source row.
                                        Call AddNew_Recordset(2)
                                        For Each objfield As DAO.Field In DaoAccess.Recordset_Fields2(3)
                                            Recordset_Field_Value(2, objfield.Name) = Recordset_Field_Value(3, objfield.Name)
                                        Next

                                        ' Commits it.
                                        Call Update_Recordset(2)
                                        Call MoveNext_Recordset(3)

                                    Loop
                                End If

                                ' The recordsets are closed.
                                Call Close_Recordset(2) : Recordsets(2) = Nothing
                                Call Close_Recordset(3) : Recordsets(3) = Nothing

                            End If

                        End With

                    Next tdfTemp

                    ' Connection 3 is closed.
                    Call Close_Database(3) : OleDbConnections(3) = Nothing

                    ' Logged with tag 更新=283.
                    AddLog(0, M000, M001, A011, A012, "更新=283", 0, "ctその他.mdb T400 [印刷関数]を更新しました。", "")

                End If
            End If

            '印刷項目名
            If Recordset_Field_Value(4, "I000") < 281 Then

                ' Gate 281, prefix match on 印刷項目名.
                If Key = "その他" Then

                    ' The progress text for 印刷項目名.
                    frm._Label_1.Text = "印刷項目名 更新中"
                    frm._Label_1.Refresh()

                    Longpath = App_Path & "CTV.mdb"

                    ' Slot 3 is opened for this stage.
                    OleDbConnections(3) = OpenDatabase(3, 0, Longpath, False, False, ";PWD=DB_PASSWORD;")
                    For Each tdfTemp As DAO.TableDef In DaoAccess.TableDefs(2)
                        With tdfTemp
                            Msg1 = .Name

                            If Msg1 = "T400" Then
                                ' T400 is opened for the 印刷項目名 walk.
                                Recordsets(2) = OpenRecordset(2, 2, .Name, DAO.RecordsetTypeEnum.dbOpenTable)
                                Recordset_Index(2, 0) = "Key00"
                                Recordsets(3) = OpenRecordset(3, 3, .Name & "_0", DAO.RecordsetTypeEnum.dbOpenTable)
                                Recordset_Index(3, 0) = "Key00"

                                ' A 5-character prefix that does not overlap the 印刷関数 stage's.
                                Longpath = "印刷項目名"
                                ' The seek positions T400 at the prefix.
                                Seek_Recordset(2, ">", Longpath)
                                If Recordset_NoMatch(2) = True Then
                                Else
                                    Do While Recordset_EOF(2) = False
                                        ' Left takes the first 5 characters of A000 and compares
                                        ' them with 印刷項目名.
                                        If Left(CStr(Recordset_Field_Value(2, "A000")), Len(Longpath)) <> Longpath Then
                                            Exit Do
                                        End If
                                        ' Deletes one matching row.
                                        Call Delete_Recordset(2)
                                        Call MoveNext_Recordset(2)
                                    Loop
                                End If

                                ' T400_0 is seeked for the rows to copy.
                                Seek_Recordset(3, ">", Longpath)
                                If Recordset_NoMatch(3) = True Then
                                Else
                                    Do While Recordset_EOF(3) = False
                                        ' The copy stops at the first T400_0 row whose first 5
                                        ' characters differ.
                                        If Left(CStr(Recordset_Field_Value(3, "A000")), Len(Longpath)) <> Longpath Then
                                            Exit Do
                                        End If

                                        ' Starts the new T400 row.
                                        Call AddNew_Recordset(2)
                                        For Each objfield As DAO.Field In DaoAccess.Recordset_Fields2(3)
                                            Recordset_Field_Value(2, objfield.Name) = Recordset_Field_Value(3, objfield.Name)
                                        Next

                                        ' Commits it.
                                        Call Update_Recordset(2)
                                        Call MoveNext_Recordset(3)

                                    Loop
                                End If

                                ' The recordsets are closed.
                                Call Close_Recordset(2) : Recordsets(2) = Nothing
                                Call Close_Recordset(3) : Recordsets(3) = Nothing

                            End If

                        End With

                    Next tdfTemp

                    ' Connection 3 is closed.
                    Call Close_Database(3) : OleDbConnections(3) = Nothing

                    ' Logged with tag 更新=281.
                    AddLog(0, M000, M001, A011, A012, "更新=281", 0, "ctその他.mdb T400 [印刷項目名]を更新しました。", "")

                End If
            End If

            'コードフォーマット施工Ｐ
            If Recordset_Field_Value(4, "I000") < 209 Then

                ' Gate 209, prefix match on コードフォーマット施工Ｐ.
                If Key = "その他" Then

                    ' The progress text for the コードフォーマット施工Ｐ stage.
                    frm._Label_1.Text = "コードフォーマット施工Ｐ 更新中"
                    frm._Label_1.Refresh()

                    Longpath = App_Path & "CTV.mdb"

                    ' Slot 3 is opened for this stage.
                    OleDbConnections(3) = OpenDatabase(3, 0, Longpath, False, False, ";PWD=DB_PASSWORD;")
                    For Each tdfTemp As DAO.TableDef In DaoAccess.TableDefs(2)
                        With tdfTemp

                            Msg1 = .Name

                            If Msg1 = "T400" Then
                                ' T400 is opened for the prefix walk.
                                Recordsets(2) = OpenRecordset(2, 2, .Name, DAO.RecordsetTypeEnum.dbOpenTable)
                                Recordset_Index(2, 0) = "Key00"
                                Recordsets(3) = OpenRecordset(3, 3, .Name & "_0", DAO.RecordsetTypeEnum.dbOpenTable)
                                Recordset_Index(3, 0) = "Key00"

                                ' The prefix ends in a full-width Ｐ. Left compares characters, so
                                ' a half-width P at that position would not match.
                                Longpath = "コードフォーマット施工Ｐ"
                                ' The seek positions T400 at the prefix.
                                Seek_Recordset(2, ">", Longpath)
                                If Recordset_NoMatch(2) = True Then
                                Else
                                    Do While Recordset_EOF(2) = False
                                        ' Rows whose A000 starts with the prefix are in the set.
                                        ' The first other row ends the walk.
                                        If Left(CStr(Recordset_Field_Value(2, "A000")), Len(Longpath)) <> Longpath Then
                                            Exit Do
                                        End If
                                        ' Deletes one matching row.
                                        Call Delete_Recordset(2)
                                        Call MoveNext_Recordset(2)
                                    Loop
                                End If

                                ' T400_0 is seeked for the refill.
                                Seek_Recordset(3, ">", Longpath)
                                If Recordset_NoMatch(3) = True Then
                                Else
                                    Do While Recordset_EOF(3) = False
                                        ' The same prefix test on the source.
                                        If Left(CStr(Recordset_Field_Value(3, "A000")), Len(Longpath)) <> Longpath Then
                                            Exit Do
                                        End If

                                        ' Starts the new T400 row.
                                        Call AddNew_Recordset(2)
                                        For Each objfield As DAO.Field In DaoAccess.Recordset_Fields2(3)
                                            Recordset_Field_Value(2, objfield.Name) = Recordset_Field_Value(3, objfield.Name)
                                        Next

                                        ' Commits it.
                                        Call Update_Recordset(2)
                                        Call MoveNext_Recordset(3)

                                    Loop
                                End If

                                ' The recordsets are closed.
                                Call Close_Recordset(2) : Recordsets(2) = Nothing
                                Call Close_Recordset(3) : Recordsets(3) = Nothing

                            End If

                        End With

                    Next tdfTemp

                    ' Connection 3 is closed.
                    Call Close_Database(3) : OleDbConnections(3) = Nothing

                    ' Logged with tag 更新=209.
                    AddLog(0, M000, M001, A011, A012, "更新=209", 0, "ctその他.mdb T400 [コードフォーマット施工Ｐ]を更新しました。", "")

                End If

            End If

            '規格_労務（夜間等）補正
            If Recordset_Field_Value(4, "I000") < 244 Then
                ' Gate 244. This stage uses no reference table: it only rewrites two A010 labels
                ' in T400, so slot 3 is neither opened nor closed.
                If Key = "その他" Then

                    ' The progress text says その他規格, the same text the 240 and 225 stages show.
                    frm._Label_1.Text = "その他規格 更新中"
                    frm._Label_1.Refresh()

                    ' No CTV.mdb connection is needed here. Only T400 on connection 2 is read and
                    ' edited.
                    For Each tdfTemp As DAO.TableDef In DaoAccess.TableDefs(2)
                        With tdfTemp
                            Msg1 = .Name

                            If Msg1 = "T400" Then
                                ' Only T400 is opened. The two seeks below both use its Key00
                                ' index.
                                Recordsets(2) = OpenRecordset(2, 2, .Name, DAO.RecordsetTypeEnum.dbOpenTable)
                                Recordset_Index(2, 0) = "Key00"

                                ' A one-pass loop. i is 1, and Choose gives the single label.
                                For i = 1 To 1
                                    ' The label names the category whose two rows are relabelled.
                                    Longpath = Convert.ToString(Choose(i, "規格_労務（夜間等）補正"))
                                    ' The "=" seek with a second key value targets one row, the
                                    ' one keyed by the label and 1. The next seek uses 2 for the
                                    ' second row.
                                    Seek_Recordset(2, "=", Longpath, 1)
                                    ' A missing row is skipped silently, and the second seek still
                                    ' runs.
                                    If Recordset_NoMatch(2) = True Then
                                    Else
                                        ' The label is rewritten only while the old text is still
                                        ' present. A rerun, or a value already changed by hand, is
                                        ' left as it is.
                                        If SNull(2, "A010") = "時間外：" Then
                                            ' Edit opens the found row for change. The new value
                                            ' is stored by Update_Recordset.
                                            Edit_Recordset(2)
                                            ' The old text 時間外： is replaced by 【時間外】.
                                            Recordset_Field_Value(2, "A010") = "【時間外】"
                                            Call Update_Recordset(2)
                                        End If
                                    End If
                                    ' The second row of the category is keyed by the label and 2.
                                    Seek_Recordset(2, "=", Longpath, 2)
                                    If Recordset_NoMatch(2) = True Then
                                    Else
                                        ' Rewritten only while the row still holds the old 夜間：
                                        ' text.
                                        If SNull(2, "A010") = "夜間：" Then
                                            Edit_Recordset(2)
                                            ' The bracketed form replaces the old text.
                                            Recordset_Field_Value(2, "A010") = "【夜間】"
                                            Call Update_Recordset(2)
                                        End If
                                    End If
                                Next
                                ' Only recordset 2 needs closing, since slot 3 was never opened in
                                ' this stage.
                                Call Close_Recordset(2) : Recordsets(2) = Nothing

                            End If

                        End With

                    Next tdfTemp

                    ' Logged whether or not either label was actually rewritten.
                    AddLog(0, M000, M001, A011, A012, "更新=244", 0, "ctその他.mdb T400 [規格_労務（夜間等）補正]を更新しました。", "")

                End If
            End If

            '管理費区分
            If Recordset_Field_Value(4, "I000") < 279 Then
                ' Gate 279, exact match on 管理費区分. Names that merely start with 管理費区分 are not
                ' touched here.
                If Key = "その他" Then

                    ' The progress text for 管理費区分.
                    frm._Label_1.Text = "管理費区分 更新中"
                    frm._Label_1.Refresh()

                    Longpath = App_Path & "CTV.mdb"

                    ' Slot 3 is opened for this stage.
                    OleDbConnections(3) = OpenDatabase(3, 0, Longpath, False, False, ";PWD=DB_PASSWORD;")
                    For Each tdfTemp As DAO.TableDef In DaoAccess.TableDefs(2)
                        With tdfTemp

                            Msg1 = .Name

                            If Msg1 = "T400" Then
                                ' T400 is opened for the exact-match walk.
                                Recordsets(2) = OpenRecordset(2, 2, .Name, DAO.RecordsetTypeEnum.dbOpenTable)
                                Recordset_Index(2, 0) = "Key00"
                                Recordsets(3) = OpenRecordset(3, 3, .Name & "_0", DAO.RecordsetTypeEnum.dbOpenTable)
                                Recordset_Index(3, 0) = "Key00"

                                ' 管理費区分 is matched exactly here, unlike the prefix stages.
                                Longpath = "管理費区分"
                                ' The seek positions T400 at 管理費区分.
                                Seek_Recordset(2, ">", Longpath)
                                If Recordset_NoMatch(2) = True Then
                                Else
                                    Do While Recordset_EOF(2) = False
                                        ' A row named 管理費区分X differs from the label and stops the
                                        ' walk, so it is neither deleted nor copied.
                                        If Recordset_Field_Value(2, "A000") <> Longpath Then
                                            Exit Do
                                        End If
                                        ' Deletes one 管理費区分 row.
                                        Call Delete_Recordset(2)
                                        Call MoveNext_Recordset(2)
                                    Loop
                                End If

                                ' T400_0 is seeked with the same label.
                                Seek_Recordset(3, ">", Longpath)
                                If Recordset_NoMatch(3) = True Then
                                Else
                                    Do While Recordset_EOF(3) = False
                                        ' The copy takes only rows exactly equal to the label.
                                        If Recordset_Field_Value(3, "A000") <> Longpath Then
                                            Exit Do
                                        End If

                                        ' Starts the new T400 row.
                                        Call AddNew_Recordset(2)
                                        For Each objfield As DAO.Field In DaoAccess.Recordset_Fields2(3)
                                            Recordset_Field_Value(2, objfield.Name) = Recordset_Field_Value(3, objfield.Name)
                                        Next

                                        ' Commits it.
                                        Call Update_Recordset(2)
                                        Call MoveNext_Recordset(3)

                                    Loop
                                End If

                                ' The recordsets are closed.
                                Call Close_Recordset(2) : Recordsets(2) = Nothing
                                Call Close_Recordset(3) : Recordsets(3) = Nothing

                            End If

                        End With

                    Next tdfTemp

                    ' Connection 3 is closed.
                    Call Close_Database(3) : OleDbConnections(3) = Nothing

                    ' Logged with tag 更新=279.
                    AddLog(0, M000, M001, A011, A012, "更新=279", 0, "ctその他.mdb T400 [管理費区分]を更新しました。", "")

                End If
            End If

            '施工パッケージ表示
            If Recordset_Field_Value(4, "I000") < 252 Then

                ' Gate 252, prefix match on 施工パッケージ表示. It shares its number with the three-label
                ' stage above, so both run together.
                If Key = "その他" Then

                    ' The progress text for 施工パッケージ表示.
                    frm._Label_1.Text = "施工パッケージ表示 更新中"
                    frm._Label_1.Refresh()

                    Longpath = App_Path & "CTV.mdb"

                    ' Slot 3 is opened for this stage.
                    OleDbConnections(3) = OpenDatabase(3, 0, Longpath, False, False, ";PWD=DB_PASSWORD;")
                    For Each tdfTemp As DAO.TableDef In DaoAccess.TableDefs(2)
                        With tdfTemp
                            Msg1 = .Name

                            If Msg1 = "T400" Then
                                ' T400 is opened for the prefix walk.
                                Recordsets(2) = OpenRecordset(2, 2, .Name, DAO.RecordsetTypeEnum.dbOpenTable)
                                Recordset_Index(2, 0) = "Key00"
                                Recordsets(3) = OpenRecordset(3, 3, .Name & "_0", DAO.RecordsetTypeEnum.dbOpenTable)
                                Recordset_Index(3, 0) = "Key00"

                                ' The prefix for this stage. Names that continue past it are
                                ' refreshed too.
                                Longpath = "施工パッケージ表示"
                                ' The seek positions T400 at the prefix.
                                Seek_Recordset(2, ">", Longpath)
                                If Recordset_NoMatch(2) = True Then
                                Else
                                    Do While Recordset_EOF(2) = False
                                        ' Left cuts A000 to the length of the prefix before
                                        ' comparing.
                                        If Left(CStr(Recordset_Field_Value(2, "A000")), Len(Longpath)) <> Longpath Then
                                            Exit Do
                                        End If
                                        ' Deletes one matching row.
                                        Call Delete_Recordset(2)
                                        Call MoveNext_Recordset(2)
                                    Loop
                                End If

                                ' T400_0 is seeked for the copy.
                                Seek_Recordset(3, ">", Longpath)
                                If Recordset_NoMatch(3) = True Then
                                Else
                                    Do While Recordset_EOF(3) = False
                                        ' The same prefix test on the source rows.
                                        If Left(CStr(Recordset_Field_Value(3, "A000")), Len(Longpath)) <> Longpath Then
                                            Exit Do
                                        End If

                                        ' Starts the new T400 row.
                                        Call AddNew_Recordset(2)
                                        For Each objfield As DAO.Field In DaoAccess.Recordset_Fields2(3)
                                            Recordset_Field_Value(2, objfield.Name) = Recordset_Field_Value(3, objfield.Name)
                                        Next

                                        ' Commits it.
                                        Call Update_Recordset(2)
                                        Call MoveNext_Recordset(3)

                                    Loop
                                End If

                                ' The recordsets are closed.
                                Call Close_Recordset(2) : Recordsets(2) = Nothing
                                Call Close_Recordset(3) : Recordsets(3) = Nothing

                            End If

                        End With
                    Next tdfTemp

                    ' Connection 3 is closed.
                    Call Close_Database(3) : OleDbConnections(3) = Nothing

                    ' Tag 更新=252, the same tag as the three-label stage.
                    AddLog(0, M000, M001, A011, A012, "更新=252", 0, "ctその他.mdb T400 [施工パッケージ表示]を更新しました。", "")

                End If

            End If

            '単価表表示
            If Recordset_Field_Value(4, "I000") < 275 Then

                ' Gate 275, prefix match on 単価表表示.
                If Key = "その他" Then

                    ' The progress text for 単価表表示.
                    frm._Label_1.Text = "単価表表示 更新中"
                    frm._Label_1.Refresh()

                    Longpath = App_Path & "CTV.mdb"

                    ' Slot 3 is opened for this stage.
                    OleDbConnections(3) = OpenDatabase(3, 0, Longpath, False, False, ";PWD=DB_PASSWORD;")
                    For Each tdfTemp As DAO.TableDef In DaoAccess.TableDefs(2)
                        With tdfTemp
                            Msg1 = .Name

                            If Msg1 = "T400" Then
                                ' T400 is opened for the prefix walk.
                                Recordsets(2) = OpenRecordset(2, 2, .Name, DAO.RecordsetTypeEnum.dbOpenTable)
                                Recordset_Index(2, 0) = "Key00"
                                Recordsets(3) = OpenRecordset(3, 3, .Name & "_0", DAO.RecordsetTypeEnum.dbOpenTable)
                                Recordset_Index(3, 0) = "Key00"

                                ' 単価表表示 shares only its first two characters with 単価の種類, so that
                                ' stage's rows fail this prefix test.
                                Longpath = "単価表表示"
                                ' The seek positions T400 at the prefix.
                                Seek_Recordset(2, ">", Longpath)
                                If Recordset_NoMatch(2) = True Then
                                Else
                                    Do While Recordset_EOF(2) = False
                                        ' A row whose first 5 characters equal 単価表表示 is deleted.
                                        ' The first one that does not match ends the walk.
                                        If Left(CStr(Recordset_Field_Value(2, "A000")), Len(Longpath)) <> Longpath Then
                                            Exit Do
                                        End If
                                        ' Deletes one matching row.
                                        Call Delete_Recordset(2)
                                        Call MoveNext_Recordset(2)
                                    Loop
                                End If

                                ' T400_0 is seeked for the copy.
                                Seek_Recordset(3, ">", Longpath)
                                If Recordset_NoMatch(3) = True Then
                                Else
                                    Do While Recordset_EOF(3) = False
                                        ' The same prefix test on the source.
                                        If Left(CStr(Recordset_Field_Value(3, "A000")), Len(Longpath)) <> Longpath Then
                                            Exit Do
                                        End If

                                        ' Starts the new T400 row.
                                        Call AddNew_Recordset(2)
                                        For Each objfield As DAO.Field In DaoAccess.Recordset_Fields2(3)
                                            Recordset_Field_Value(2, objfield.Name) = Recordset_Field_Value(3, objfield.Name)
                                        Next

                                        ' Commits it.
                                        Call Update_Recordset(2)
                                        Call MoveNext_Recordset(3)

                                    Loop
                                End If

                                ' The recordsets are closed.
                                Call Close_Recordset(2) : Recordsets(2) = Nothing
                                Call Close_Recordset(3) : Recordsets(3) = Nothing

                            End If

                        End With

                    Next tdfTemp

                    ' Connection 3 is closed.
                    Call Close_Database(3) : OleDbConnections(3) = Nothing

                    ' Logged with tag 更新=275.
                    AddLog(0, M000, M001, A011, A012, "更新=275", 0, "ctその他.mdb T400 [単価表表示]を更新しました。", "")

                End If

            End If

            '基礎単価表示
            If Recordset_Field_Value(4, "I000") < 289 Then

                ' Gate 289, prefix match on 基礎単価表示.
                If Key = "その他" Then

                    ' The progress text for 基礎単価表示.
                    frm._Label_1.Text = "基礎単価表示 更新中"
                    frm._Label_1.Refresh()

                    Longpath = App_Path & "CTV.mdb"

                    ' Slot 3 is opened for this stage.
                    OleDbConnections(3) = OpenDatabase(3, 0, Longpath, False, False, ";PWD=DB_PASSWORD;")
                    For Each tdfTemp As DAO.TableDef In DaoAccess.TableDefs(2)
                        With tdfTemp
                            Msg1 = .Name

                            If Msg1 = "T400" Then
                                ' T400 is opened for the prefix walk.
                                Recordsets(2) = OpenRecordset(2, 2, .Name, DAO.RecordsetTypeEnum.dbOpenTable)
                                Recordset_Index(2, 0) = "Key00"
                                Recordsets(3) = OpenRecordset(3, 3, .Name & "_0", DAO.RecordsetTypeEnum.dbOpenTable)
                                Recordset_Index(3, 0) = "Key00"

                                ' A 6-character prefix for this stage.
                                Longpath = "基礎単価表示"
                                ' The seek positions T400 at the prefix.
                                Seek_Recordset(2, ">", Longpath)
                                If Recordset_NoMatch(2) = True Then
                                Else
                                    Do While Recordset_EOF(2) = False
                                        ' The first 6 characters of A000 must equal 基礎単価表示 for the
                                        ' row to be deleted.
                                        If Left(CStr(Recordset_Field_Value(2, "A000")), Len(Longpath)) <> Longpath Then
                                            Exit Do
                                        End If
                                        ' Deletes one matching row.
                                        Call Delete_Recordset(2)
                                        Call MoveNext_Recordset(2)
                                    Loop
                                End If

                                ' T400_0 is seeked for the copy.
                                Seek_Recordset(3, ">", Longpath)
                                If Recordset_NoMatch(3) = True Then
                                Else
                                    Do While Recordset_EOF(3) = False
                                        ' The same prefix test on the source.
                                        If Left(CStr(Recordset_Field_Value(3, "A000")), Len(Longpath)) <> Longpath Then
                                            Exit Do
                                        End If

                                        ' Starts the new T400 row.
                                        Call AddNew_Recordset(2)
                                        For Each objfield As DAO.Field In DaoAccess.Recordset_Fields2(3)
                                            Recordset_Field_Value(2, objfield.Name) = Recordset_Field_Value(3, objfield.Name)
                                        Next

                                        ' Commits it.
                                        Call Update_Recordset(2)
                                        Call MoveNext_Recordset(3)

                                    Loop
                                End If

                                ' The recordsets are closed.
                                Call Close_Recordset(2) : Recordsets(2) = Nothing
                                Call Close_Recordset(3) : Recordsets(3) = Nothing

                            End If

                        End With

                    Next tdfTemp

                    ' Connection 3 is closed.
                    Call Close_Database(3) : OleDbConnections(3) = Nothing

                    ' Logged with tag 更新=289.
                    AddLog(0, M000, M001, A011, A012, "更新=289", 0, "ctその他.mdb T400 [基礎単価表示]を更新しました。", "")

                End If

            End If

            '検索_同等キーワード
            If Recordset_Field_Value(4, "I000") < 228 Then

                ' Gate 228, prefix match on 検索_同等キーワード.
                If Key = "その他" Then

                    ' The progress text for 検索_同等キーワード.
                    frm._Label_1.Text = "検索_同等キーワード 更新中"
                    frm._Label_1.Refresh()

                    Longpath = App_Path & "CTV.mdb"

                    ' Slot 3 is opened for this stage.
                    OleDbConnections(3) = OpenDatabase(3, 0, Longpath, False, False, ";PWD=DB_PASSWORD;")
                    For Each tdfTemp As DAO.TableDef In DaoAccess.TableDefs(2)
                        With tdfTemp
                            Msg1 = .Name

                            If Msg1 = "T400" Then
                                ' T400 is opened for the prefix walk.
                                Recordsets(2) = OpenRecordset(2, 2, .Name, DAO.RecordsetTypeEnum.dbOpenTable)
                                Recordset_Index(2, 0) = "Key00"
                                Recordsets(3) = OpenRecordset(3, 3, .Name & "_0", DAO.RecordsetTypeEnum.dbOpenTable)
                                Recordset_Index(3, 0) = "Key00"

                                ' The prefix includes the underscore, so only names that start
                                ' 検索_同等キーワード are touched.
                                Longpath = "検索_同等キーワード"
                                ' The seek positions T400 at the prefix.
                                Seek_Recordset(2, ">", Longpath)
                                If Recordset_NoMatch(2) = True Then
                                Else
                                    Do While Recordset_EOF(2) = False
                                        ' Matching is on the first characters of A000, as many as
                                        ' the prefix has.
                                        If Left(CStr(Recordset_Field_Value(2, "A000")), Len(Longpath)) <> Longpath Then
                                            Exit Do
                                        End If
                                        ' Deletes one matching row.
                                        Call Delete_Recordset(2)
                                        Call MoveNext_Recordset(2)
                                    Loop
                                End If

                                ' T400_0 is seeked for the copy.
                                Seek_Recordset(3, ">", Longpath)
                                If Recordset_NoMatch(3) = True Then
                                Else
                                    Do While Recordset_EOF(3) = False
                                        ' The same prefix test on the source.
                                        If Left(CStr(Recordset_Field_Value(3, "A000")), Len(Longpath)) <> Longpath Then
                                            Exit Do
                                        End If

                                        ' Starts the new T400 row.
                                        Call AddNew_Recordset(2)
                                        For Each objfield As DAO.Field In DaoAccess.Recordset_Fields2(3)
                                            Recordset_Field_Value(2, objfield.Name) = Recordset_Field_Value(3, objfield.Name)
                                        Next

                                        ' Commits it.
                                        Call Update_Recordset(2)
                                        Call MoveNext_Recordset(3)

                                    Loop
                                End If

                                ' The recordsets are closed.
                                Call Close_Recordset(2) : Recordsets(2) = Nothing
                                Call Close_Recordset(3) : Recordsets(3) = Nothing

                            End If

                        End With
                    Next tdfTemp

                    ' Connection 3 is closed.
                    Call Close_Database(3) : OleDbConnections(3) = Nothing

                    ' Logged with tag 更新=228.
                    AddLog(0, M000, M001, A011, A012, "更新=228", 0, "ctその他.mdb T400 [検索_同等キーワード]を更新しました。", "")

                End If
            End If

            '都市コード
            If Recordset_Field_Value(4, "I000") < 224 Then

                ' Gate 224, prefix match on 都市コード. A row whose A000 is 都市コード followed by more text
                ' is replaced as well.
                If Key = "その他" Then

                    ' The progress text for 都市コード.
                    frm._Label_1.Text = "都市コード 更新中"
                    frm._Label_1.Refresh()

                    Longpath = App_Path & "CTV.mdb"

                    ' Slot 3 is opened for this stage.
                    OleDbConnections(3) = OpenDatabase(3, 0, Longpath, False, False, ";PWD=DB_PASSWORD;")
                    For Each tdfTemp As DAO.TableDef In DaoAccess.TableDefs(2)
                        With tdfTemp
                            Msg1 = .Name

                            If Msg1 = "T400" Then
                                ' T400 is opened for the prefix walk.
                                Recordsets(2) = OpenRecordset(2, 2, .Name, DAO.RecordsetTypeEnum.dbOpenTable)
                                Recordset_Index(2, 0) = "Key00"
                                Recordsets(3) = OpenRecordset(3, 3, .Name & "_0", DAO.RecordsetTypeEnum.dbOpenTable)
                                Recordset_Index(3, 0) = "Key00"

                                ' A 5-character prefix for this stage.
                                Longpath = "都市コード"
                                ' The seek positions T400 at the prefix.
                                Seek_Recordset(2, ">", Longpath)
                                If Recordset_NoMatch(2) = True Then
                                Else
                                    Do While Recordset_EOF(2) = False
                                        ' For A000 = 都市コード2, Left(..., 5) equals the prefix, so
                                        ' the row is deleted.
                                        If Left(CStr(Recordset_Field_Value(2, "A000")), Len(Longpath)) <> Longpath Then
                                            Exit Do
                                        End If
                                        ' Deletes one matching row.
                                        Call Delete_Recordset(2)
                                        Call MoveNext_Recordset(2)
                                    Loop
                                End If

                                ' T400_0 is seeked for the copy.
                                Seek_Recordset(3, ">", Longpath)
                                If Recordset_NoMatch(3) = True Then
                                Else
                                    Do While Recordset_EOF(3) = False
                                        ' The same prefix test on the source.
                                        If Left(CStr(Recordset_Field_Value(3, "A000")), Len(Longpath)) <> Longpath Then
                                            Exit Do
                                        End If

                                        ' Starts the new T400 row.
                                        Call AddNew_Recordset(2)
                                        For Each objfield As DAO.Field In DaoAccess.Recordset_Fields2(3)
                                            Recordset_Field_Value(2, objfield.Name) = Recordset_Field_Value(3, objfield.Name)
                                        Next

                                        ' Commits it.
                                        Call Update_Recordset(2)
                                        Call MoveNext_Recordset(3)

                                    Loop
                                End If

                                ' The recordsets are closed.
                                Call Close_Recordset(2) : Recordsets(2) = Nothing
                                Call Close_Recordset(3) : Recordsets(3) = Nothing

                            End If

                        End With

                    Next tdfTemp

                    ' Connection 3 is closed.
                    Call Close_Database(3) : OleDbConnections(3) = Nothing

                    ' Logged with tag 更新=224.
                    AddLog(0, M000, M001, A011, A012, "更新=224", 0, "ctその他.mdb T400 [都市コード]を更新しました。", "")

                End If

            End If

            'その他コード
            If Recordset_Field_Value(4, "I000") < 231 Then

                ' Gate 231, prefix match on その他コード.
                If Key = "その他" Then

                    ' The progress text for その他コード.
                    frm._Label_1.Text = "その他コード 更新中"
                    frm._Label_1.Refresh()

                    Longpath = App_Path & "CTV.mdb"

                    ' Slot 3 is opened for this stage.
                    OleDbConnections(3) = OpenDatabase(3, 0, Longpath, False, False, ";PWD=DB_PASSWORD;")
                    For Each tdfTemp As DAO.TableDef In DaoAccess.TableDefs(2)
                        With tdfTemp
                            Msg1 = .Name

                            If Msg1 = "T400" Then
                                ' T400 is opened for the prefix walk.
                                Recordsets(2) = OpenRecordset(2, 2, .Name, DAO.RecordsetTypeEnum.dbOpenTable)
                                Recordset_Index(2, 0) = "Key00"
                                Recordsets(3) = OpenRecordset(3, 3, .Name & "_0", DAO.RecordsetTypeEnum.dbOpenTable)
                                Recordset_Index(3, 0) = "Key00"

                                ' This prefix begins with the same word as the key その他, but the
                                ' two are unrelated: the key gates the stage, and the prefix
                                ' selects rows.
                                Longpath = "その他コード"
                                ' The seek positions T400 at the prefix.
                                Seek_Recordset(2, ">", Longpath)
                                If Recordset_NoMatch(2) = True Then
                                Else
                                    Do While Recordset_EOF(2) = False
                                        ' The first 6 characters of A000 are compared with その他コード.
                                        If Left(CStr(Recordset_Field_Value(2, "A000")), Len(Longpath)) <> Longpath Then
                                            Exit Do
                                        End If
                                        ' Deletes one matching row.
                                        Call Delete_Recordset(2)
                                        Call MoveNext_Recordset(2)
                                    Loop
                                End If

                                ' T400_0 is seeked for the copy.
                                Seek_Recordset(3, ">", Longpath)
                                If Recordset_NoMatch(3) = True Then
                                Else
                                    Do While Recordset_EOF(3) = False
                                        ' The same prefix test on the source.
                                        If Left(CStr(Recordset_Field_Value(3, "A000")), Len(Longpath)) <> Longpath Then
                                            Exit Do
                                        End If

                                        ' Starts the new T400 row.
                                        Call AddNew_Recordset(2)
                                        For Each objfield As DAO.Field In DaoAccess.Recordset_Fields2(3)
                                            Recordset_Field_Value(2, objfield.Name) = Recordset_Field_Value(3, objfield.Name)
                                        Next

                                        ' Commits it.
                                        Call Update_Recordset(2)
                                        Call MoveNext_Recordset(3)

                                    Loop
                                End If

                                ' The recordsets are closed.
                                Call Close_Recordset(2) : Recordsets(2) = Nothing
                                Call Close_Recordset(3) : Recordsets(3) = Nothing

                            End If

                        End With

                    Next tdfTemp

                    ' Connection 3 is closed.
                    Call Close_Database(3) : OleDbConnections(3) = Nothing

                    ' Logged with tag 更新=231.
                    AddLog(0, M000, M001, A011, A012, "更新=231", 0, "ctその他.mdb T400 [その他コード]を更新しました。", "")

                End If

            End If

            '規格_管理費区分
            If Recordset_Field_Value(4, "I000") < 225 Then

                ' Gate 225, prefix match on 規格_管理費区分. This is distinct from the exact 管理費区分 stage,
                ' because the prefix here starts with 規格_.
                If Key = "その他" Then

                    ' The progress text is the shared その他規格 text.
                    frm._Label_1.Text = "その他規格 更新中"
                    frm._Label_1.Refresh()

                    Longpath = App_Path & "CTV.mdb"

                    ' Slot 3 is opened for this stage.
                    OleDbConnections(3) = OpenDatabase(3, 0, Longpath, False, False, ";PWD=DB_PASSWORD;")
                    For Each tdfTemp As DAO.TableDef In DaoAccess.TableDefs(2)
                        With tdfTemp
                            Msg1 = .Name

                            If Msg1 = "T400" Then
                                ' T400 is opened for the prefix walk.
                                Recordsets(2) = OpenRecordset(2, 2, .Name, DAO.RecordsetTypeEnum.dbOpenTable)
                                Recordset_Index(2, 0) = "Key00"
                                Recordsets(3) = OpenRecordset(3, 3, .Name & "_0", DAO.RecordsetTypeEnum.dbOpenTable)
                                Recordset_Index(3, 0) = "Key00"

                                For i = 1 To 1
                                    ' For i = 1 Choose returns 規格_管理費区分, the only choice listed.
                                    Longpath = Convert.ToString(Choose(i, "規格_管理費区分"))
                                    ' The seek positions T400 at the prefix.
                                    Seek_Recordset(2, ">", Longpath)
                                    If Recordset_NoMatch(2) = True Then
                                    Else
                                        Do While Recordset_EOF(2) = False
                                            ' An A000 that starts 規格_管理費区分 matches. A plain 管理費区分
                                            ' row fails, because its first characters differ.
                                            If Left(CStr(Recordset_Field_Value(2, "A000")), Len(Longpath)) <> Longpath Then
                                                Exit Do
                                            End If
                                            ' Deletes one matching row.
                                            Call Delete_Recordset(2)
                                            Call MoveNext_Recordset(2)
                                        Loop
                                    End If

                                    ' T400_0 is seeked for the copy.
                                    Seek_Recordset(3, ">", Longpath)
                                    If Recordset_NoMatch(3) = True Then
                                    Else
                                        Do While Recordset_EOF(3) = False
                                            ' The same prefix test on the source.
                                            If Left(CStr(Recordset_Field_Value(3, "A000")), Len(Longpath)) <> Longpath Then
                                                Exit Do
                                            End If

                                            ' Starts the new T400 row.
                                            Call AddNew_Recordset(2)
                                            For Each objfield As DAO.Field In DaoAccess.Recordset_Fields2(3)
                                                Recordset_Field_Value(2, objfield.Name) = Recordset_Field_Value(3, objfield.Name)
                                            Next

                                            ' Commits it.
                                            Call Update_Recordset(2)
                                            Call MoveNext_Recordset(3)

                                        Loop
                                    End If
                                Next

                                ' The recordsets are closed.
                                Call Close_Recordset(2) : Recordsets(2) = Nothing
                                Call Close_Recordset(3) : Recordsets(3) = Nothing
                            End If
                        End With
                    Next tdfTemp

                    ' Connection 3 is closed.
                    Call Close_Database(3) : OleDbConnections(3) = Nothing
                    ' Logged with tag 更新=225.
                    AddLog(0, M000, M001, A011, A012, "更新=225", 0, "ctその他.mdb T400 [規格_管理費区分]を更新しました。", "")

                End If

            End If

            '合計集計
            If Recordset_Field_Value(4, "I000") < 255 Then

                ' Gate 255, prefix match on 合計集計.
                If Key = "その他" Then

                    ' The progress text for 合計集計.
                    frm._Label_1.Text = "合計集計 更新中"
                    frm._Label_1.Refresh()

                    Longpath = App_Path & "CTV.mdb"

                    ' Slot 3 is opened for this stage.
                    OleDbConnections(3) = OpenDatabase(3, 0, Longpath, False, False, ";PWD=DB_PASSWORD;")
                    For Each tdfTemp As DAO.TableDef In DaoAccess.TableDefs(2)
                        With tdfTemp
                            Msg1 = .Name

                            If Msg1 = "T400" Then
                                ' T400 is opened for the prefix walk.
                                Recordsets(2) = OpenRecordset(2, 2, .Name, DAO.RecordsetTypeEnum.dbOpenTable)
                                Recordset_Index(2, 0) = "Key00"
                                Recordsets(3) = OpenRecordset(3, 3, .Name & "_0", DAO.RecordsetTypeEnum.dbOpenTable)
                                Recordset_Index(3, 0) = "Key00"

                                ' A 4-character prefix for this stage.
                                Longpath = "合計集計"
                                ' The seek positions T400 at the prefix.
                                Seek_Recordset(2, ">", Longpath)
                                If Recordset_NoMatch(2) = True Then
                                Else
                                    Do While Recordset_EOF(2) = False
                                        ' The first 4 characters of A000 must equal 合計集計.
                                        If Left(CStr(Recordset_Field_Value(2, "A000")), Len(Longpath)) <> Longpath Then
                                            Exit Do
                                        End If
                                        ' Deletes one matching row.
                                        Call Delete_Recordset(2)
                                        Call MoveNext_Recordset(2)
                                    Loop
                                End If

                                ' T400_0 is seeked for the copy.
                                Seek_Recordset(3, ">", Longpath)
                                If Recordset_NoMatch(3) = True Then
                                Else
                                    Do While Recordset_EOF(3) = False
                                        ' The same prefix test on the source.
                                        If Left(CStr(Recordset_Field_Value(3, "A000")), Len(Longpath)) <> Longpath Then
                                            Exit Do
                                        End If

                                        ' Starts the new T400 row.
                                        Call AddNew_Recordset(2)
                                        For Each objfield As DAO.Field In DaoAccess.Recordset_Fields2(3)
                                            Recordset_Field_Value(2, objfield.Name) = Recordset_Field_Value(3, objfield.Name)
                                        Next

                                        ' Commits it.
                                        Call Update_Recordset(2)
                                        Call MoveNext_Recordset(3)

                                    Loop
                                End If

                                ' The recordsets are closed.
                                Call Close_Recordset(2) : Recordsets(2) = Nothing
                                Call Close_Recordset(3) : Recordsets(3) = Nothing

                            End If

                        End With

                    Next tdfTemp
                    ' Connection 3 is closed after the scan.
                    Call Close_Database(3) : OleDbConnections(3) = Nothing
                    ' Logged with tag 更新=255.
                    AddLog(0, M000, M001, A011, A012, "更新=255", 0, "ctその他.mdb T400 [合計集計]を更新しました。", "")

                End If

            End If

            '広島県労務賃金調書対象
            If Recordset_Field_Value(4, "I000") < 200 Then

                ' Gate 200, prefix match on 広島県労務賃金調書対象. That label is not a prefix of
                ' 広島県業務委託労務賃金調書対象, so the two stages do not overlap.
                If Key = "その他" Then

                    ' The progress text for this stage.
                    frm._Label_1.Text = "広島県労務賃金調書対象 更新中"
                    frm._Label_1.Refresh()

                    Longpath = App_Path & "CTV.mdb"

                    ' Slot 3 is opened for this stage.
                    OleDbConnections(3) = OpenDatabase(3, 0, Longpath, False, False, ";PWD=DB_PASSWORD;")

                    For Each tdfTemp As DAO.TableDef In DaoAccess.TableDefs(2)

                        With tdfTemp
                            Msg1 = .Name

                            If Msg1 = "T400" Then

                                ' T400 is opened for the prefix walk.
                                Recordsets(2) = OpenRecordset(2, 2, .Name, DAO.RecordsetTypeEnum.dbOpenTable)
                                Recordset_Index(2, 0) = "Key00"
                                Recordsets(3) = OpenRecordset(3, 3, .Name & "_0", DAO.RecordsetTypeEnum.dbOpenTable)
                                Recordset_Index(3, 0) = "Key00"

                                ' The prefix for this stage. The 213 stage's label continues
                                ' differently after 広島県, so it fails this test.
                                Longpath = "広島県労務賃金調書対象"
                                ' The seek positions T400 at the prefix.
                                Seek_Recordset(2, ">", Longpath)
                                If Recordset_NoMatch(2) = True Then
                                Else
                                    Do While Recordset_EOF(2) = False
                                        ' Left cuts A000 to the prefix length before comparing.
                                        If Left(CStr(Recordset_Field_Value(2, "A000")), Len(Longpath)) <> Longpath Then
                                            Exit Do
                                        End If
                                        ' Deletes one matching row.
                                        Call Delete_Recordset(2)
                                        Call MoveNext_Recordset(2)
                                    Loop
                                End If

                                ' T400_0 is seeked for the copy.
                                Seek_Recordset(3, ">", Longpath)
                                If Recordset_NoMatch(3) = True Then
                                Else
                                    Do While Recordset_EOF(3) = False
                                        ' The same prefix test on the source.
                                        If Left(CStr(Recordset_Field_Value(3, "A000")), Len(Longpath)) <> Longpath Then
                                            Exit Do
                                        End If

                                        ' Starts the new T400 row.
                                        Call AddNew_Recordset(2)
                                        For Each objfield As DAO.Field In DaoAccess.Recordset_Fields2(3)
                                            Recordset_Field_Value(2, objfield.Name) = Recordset_Field_Value(3, objfield.Name)
                                        Next

                                        ' Commits it.
                                        Call Update_Recordset(2)
                                        Call MoveNext_Recordset(3)

                                    Loop
                                End If

                                ' The recordsets are closed.
                                Call Close_Recordset(2) : Recordsets(2) = Nothing
                                Call Close_Recordset(3) : Recordsets(3) = Nothing

                            End If

                        End With

                    Next tdfTemp

                    ' Connection 3 is closed.
                    Call Close_Database(3) : OleDbConnections(3) = Nothing

                    ' Logged with tag 更新=200.
                    AddLog(0, M000, M001, A011, A012, "更新=200", 0, "ctその他.mdb T400 [広島県労務賃金調書対象]を更新しました。", "")

                End If

            End If

            '処分場検索
            If Recordset_Field_Value(4, "I000") < 237 Then
                ' Gate 237. The stage is logged as 処分場検索 but refreshes the four
                ' underscore-suffixed prefixes below.
                If Key = "その他" Then

                    ' The progress text says 処分場検索, a name that matches none of the four prefixes
                    ' below.
                    frm._Label_1.Text = "処分場検索 更新中"
                    frm._Label_1.Refresh()

                    Longpath = App_Path & "CTV.mdb"

                    ' One connection serves all four prefixes.
                    OleDbConnections(3) = OpenDatabase(3, 0, Longpath, False, False, ";PWD=DB_PASSWORD;")
                    For Each tdfTemp As DAO.TableDef In DaoAccess.TableDefs(2)
                        With tdfTemp
                            Msg1 = .Name

                            If Msg1 = "T400" Then
                                ' T400 and T400_0 are opened once for the four passes.
                                Recordsets(2) = OpenRecordset(2, 2, .Name, DAO.RecordsetTypeEnum.dbOpenTable)
                                Recordset_Index(2, 0) = "Key00"
                                Recordsets(3) = OpenRecordset(3, 3, .Name & "_0", DAO.RecordsetTypeEnum.dbOpenTable)
                                Recordset_Index(3, 0) = "Key00"

                                For i = 1 To 4
                                    ' The "_" appended to each label narrows the match to names of
                                    ' the form label, "_", then more text. A category named
                                    ' exactly エリア is left alone, while one starting with エリア_ is
                                    ' replaced. For i = 1 this hits only names starting with
                                    ' 規格_機械賃貸長期割引_, a narrower set than the stage gated at 240,
                                    ' which also takes the bare label.
                                    Longpath = Convert.ToString(Choose(i, "規格_機械賃貸長期割引", "エリア", "無筋有筋", "昼夜")) & "_"
                                    ' Each pass re-seeks from its own prefix, so where the
                                    ' previous pass left the cursor does not matter.
                                    Seek_Recordset(2, ">", Longpath)
                                    If Recordset_NoMatch(2) = True Then
                                    Else
                                        Do While Recordset_EOF(2) = False
                                            ' For i = 2 the prefix is エリア_, 4 characters long.
                                            ' A000 = エリア_東 matches, while A000 = エリア gives Left =
                                            ' エリア, which differs, so the walk stops there.
                                            If Left(CStr(Recordset_Field_Value(2, "A000")), Len(Longpath)) <> Longpath Then
                                                Exit Do
                                            End If
                                            ' Deletes one row under the current prefix.
                                            Call Delete_Recordset(2)
                                            Call MoveNext_Recordset(2)
                                        Loop
                                    End If

                                    ' T400_0 is seeked with the same suffixed prefix.
                                    Seek_Recordset(3, ">", Longpath)
                                    If Recordset_NoMatch(3) = True Then
                                    Else
                                        Do While Recordset_EOF(3) = False
                                            ' The copy uses the same underscore prefix, so bare
                                            ' labels in T400_0 are not copied.
                                            If Left(CStr(Recordset_Field_Value(3, "A000")), Len(Longpath)) <> Longpath Then
                                                Exit Do
                                            End If

                                            ' Starts the new T400 row.
                                            Call AddNew_Recordset(2)
                                            For Each objfield As DAO.Field In DaoAccess.Recordset_Fields2(3)
                                                Recordset_Field_Value(2, objfield.Name) = Recordset_Field_Value(3, objfield.Name)
                                            Next

                                            ' Commits it.
                                            Call Update_Recordset(2)
                                            Call MoveNext_Recordset(3)

                                        Loop
                                    End If
                                Next

                                ' The recordsets are closed after all four prefixes are done.
                                Call Close_Recordset(2) : Recordsets(2) = Nothing
                                Call Close_Recordset(3) : Recordsets(3) = Nothing

                            End If

                        End With

                    Next tdfTemp

                    ' Connection 3 is closed.
                    Call Close_Database(3) : OleDbConnections(3) = Nothing

                    ' One log entry covers all four prefixes, tagged 更新=237.
                    AddLog(0, M000, M001, A011, A012, "更新=237", 0, "ctその他.mdb T400 [処分場検索]を更新しました。", "")

                End If

            End If

            '広島県業務委託労務賃金調書対象
            If Recordset_Field_Value(4, "I000") < 213 Then

                ' Gate 213, prefix match on 広島県業務委託労務賃金調書対象.
                If Key = "その他" Then

                    ' The progress text for this stage.
                    frm._Label_1.Text = "広島県業務委託労務賃金調書対象 更新中"
                    frm._Label_1.Refresh()

                    Longpath = App_Path & "CTV.mdb"

                    ' Slot 3 is opened for this stage.
                    OleDbConnections(3) = OpenDatabase(3, 0, Longpath, False, False, ";PWD=DB_PASSWORD;")
                    For Each tdfTemp As DAO.TableDef In DaoAccess.TableDefs(2)
                        With tdfTemp
                            Msg1 = .Name

                            If Msg1 = "T400" Then
                                ' T400 is opened for the prefix walk.
                                Recordsets(2) = OpenRecordset(2, 2, .Name, DAO.RecordsetTypeEnum.dbOpenTable)
                                Recordset_Index(2, 0) = "Key00"
                                Recordsets(3) = OpenRecordset(3, 3, .Name & "_0", DAO.RecordsetTypeEnum.dbOpenTable)
                                Recordset_Index(3, 0) = "Key00"

                                For i = 1 To 1
                                    ' For i = 1 Choose returns the single label listed.
                                    Longpath = Convert.ToString(Choose(i, "広島県業務委託労務賃金調書対象"))
                                    ' The seek positions T400 at the prefix.
                                    Seek_Recordset(2, ">", Longpath)
                                    If Recordset_NoMatch(2) = True Then
                                    Else
                                        Do While Recordset_EOF(2) = False
                                            ' The first characters of A000 are compared with the
                                            ' label, as many as it has.
                                            If Left(CStr(Recordset_Field_Value(2, "A000")), Len(Longpath)) <> Longpath Then
                                                Exit Do
                                            End If
                                            ' Deletes one matching row.
                                            Call Delete_Recordset(2)
                                            Call MoveNext_Recordset(2)
                                        Loop
                                    End If

                                    ' T400_0 is seeked for the copy.
                                    Seek_Recordset(3, ">", Longpath)
                                    If Recordset_NoMatch(3) = True Then
                                    Else
                                        Do While Recordset_EOF(3) = False
                                            ' The same prefix test on the source.
                                            If Left(CStr(Recordset_Field_Value(3, "A000")), Len(Longpath)) <> Longpath Then
                                                Exit Do
                                            End If

                                            ' Starts the new T400 row.
                                            Call AddNew_Recordset(2)
                                            For Each objfield As DAO.Field In DaoAccess.Recordset_Fields2(3)
                                                Recordset_Field_Value(2, objfield.Name) = Recordset_Field_Value(3, objfield.Name)
                                            Next

                                            ' Commits it.
                                            Call Update_Recordset(2)
                                            Call MoveNext_Recordset(3)

                                        Loop
                                    End If
                                Next

                                ' The recordsets are closed.
                                Call Close_Recordset(2) : Recordsets(2) = Nothing
                                Call Close_Recordset(3) : Recordsets(3) = Nothing

                            End If

                        End With

                    Next tdfTemp

                    ' Connection 3 is closed.
                    Call Close_Database(3) : OleDbConnections(3) = Nothing

                    ' Logged with tag 更新=213.
                    AddLog(0, M000, M001, A011, A012, "更新=213", 0, "ctその他.mdb T400 [広島県業務委託労務賃金調書対象]を更新しました。", "")

                End If

            End If

            '新営補正率、改修補正率
            If Recordset_Field_Value(4, "I000") < 288 Then

                ' Gate 288, prefix match on two categories, each deleted and refilled in turn.
                If Key = "その他" Then

                    ' One progress text for both 補正率 labels.
                    frm._Label_1.Text = "新営補正率 改修補正率 更新中"
                    frm._Label_1.Refresh()

                    Longpath = App_Path & "CTV.mdb"

                    ' Slot 3 is opened for this stage.
                    OleDbConnections(3) = OpenDatabase(3, 0, Longpath, False, False, ";PWD=DB_PASSWORD;")
                    For Each tdfTemp As DAO.TableDef In DaoAccess.TableDefs(2)
                        With tdfTemp
                            Msg1 = .Name

                            If Msg1 = "T400" Then
                                ' T400 is opened once for both passes.
                                Recordsets(2) = OpenRecordset(2, 2, .Name, DAO.RecordsetTypeEnum.dbOpenTable)
                                Recordset_Index(2, 0) = "Key00"
                                Recordsets(3) = OpenRecordset(3, 3, .Name & "_0", DAO.RecordsetTypeEnum.dbOpenTable)
                                Recordset_Index(3, 0) = "Key00"

                                For i = 1 To 2
                                    ' For i = 2 Choose returns 改修補正率. The two names share only
                                    ' their last three characters, so neither prefix test picks up
                                    ' the other's rows.
                                    Longpath = Convert.ToString(Choose(i, "新営補正率", "改修補正率"))

                                    ' Each pass seeks from its own label.
                                    Seek_Recordset(2, ">", Longpath)
                                    If Recordset_NoMatch(2) = True Then
                                    Else
                                        Do While Recordset_EOF(2) = False
                                            ' The first 5 characters of A000 are compared with the
                                            ' current label.
                                            If Left(CStr(Recordset_Field_Value(2, "A000")), Len(Longpath)) <> Longpath Then
                                                Exit Do
                                            End If
                                            ' Deletes one matching row.
                                            Call Delete_Recordset(2)
                                            Call MoveNext_Recordset(2)
                                        Loop
                                    End If

                                    ' T400_0 is seeked for the current label.
                                    Seek_Recordset(3, ">", Longpath)
                                    If Recordset_NoMatch(3) = True Then
                                    Else
                                        Do While Recordset_EOF(3) = False
                                            ' The same prefix test on the source.
                                            If Left(CStr(Recordset_Field_Value(3, "A000")), Len(Longpath)) <> Longpath Then
                                                Exit Do
                                            End If

                                            ' Starts the new T400 row.
                                            Call AddNew_Recordset(2)
                                            For Each objfield As DAO.Field In DaoAccess.Recordset_Fields2(3)
                                                Recordset_Field_Value(2, objfield.Name) = Recordset_Field_Value(3, objfield.Name)
                                            Next

                                            ' Commits it.
                                            Call Update_Recordset(2)
                                            Call MoveNext_Recordset(3)

                                        Loop
                                    End If
                                Next

                                ' The recordsets are closed after both labels.
                                Call Close_Recordset(2) : Recordsets(2) = Nothing
                                Call Close_Recordset(3) : Recordsets(3) = Nothing

                            End If

                        End With

                    Next tdfTemp

                    ' Connection 3 is closed.
                    Call Close_Database(3) : OleDbConnections(3) = Nothing

                    ' One entry for both labels, tagged 更新=288.
                    AddLog(0, M000, M001, A011, A012, "更新=288", 0, "ctその他.mdb T400 [新営補正率 改修補正率]を更新しました。", "")

                End If

            End If

            '週休補正区分
            If Recordset_Field_Value(4, "I000") < 287 Then

                ' Gate 287, prefix match on 週休補正区分.
                If Key = "その他" Then

                    ' The progress text for 週休補正区分.
                    frm._Label_1.Text = "週休補正区分 更新中"
                    frm._Label_1.Refresh()

                    Longpath = App_Path & "CTV.mdb"

                    ' Slot 3 is opened for this stage.
                    OleDbConnections(3) = OpenDatabase(3, 0, Longpath, False, False, ";PWD=DB_PASSWORD;")
                    For Each tdfTemp As DAO.TableDef In DaoAccess.TableDefs(2)
                        With tdfTemp
                            Msg1 = .Name

                            If Msg1 = "T400" Then
                                ' T400 is opened for the prefix walk.
                                Recordsets(2) = OpenRecordset(2, 2, .Name, DAO.RecordsetTypeEnum.dbOpenTable)
                                Recordset_Index(2, 0) = "Key00"
                                Recordsets(3) = OpenRecordset(3, 3, .Name & "_0", DAO.RecordsetTypeEnum.dbOpenTable)
                                Recordset_Index(3, 0) = "Key00"

                                For i = 1 To 1
                                    ' For i = 1 Choose returns 週休補正区分.
                                    Longpath = Convert.ToString(Choose(i, "週休補正区分"))

                                    ' The seek positions T400 at the prefix.
                                    Seek_Recordset(2, ">", Longpath)
                                    If Recordset_NoMatch(2) = True Then
                                    Else
                                        Do While Recordset_EOF(2) = False
                                            ' The first 6 characters of A000 must equal 週休補正区分.
                                            If Left(CStr(Recordset_Field_Value(2, "A000")), Len(Longpath)) <> Longpath Then
                                                Exit Do
                                            End If
                                            ' Deletes one matching row.
                                            Call Delete_Recordset(2)
                                            Call MoveNext_Recordset(2)
                                        Loop
                                    End If

                                    ' T400_0 is seeked for the copy.
                                    Seek_Recordset(3, ">", Longpath)
                                    If Recordset_NoMatch(3) = True Then
                                    Else
                                        Do While Recordset_EOF(3) = False
                                            ' The same prefix test on the source.
                                            If Left(CStr(Recordset_Field_Value(3, "A000")), Len(Longpath)) <> Longpath Then
                                                Exit Do
                                            End If

                                            ' Starts the new T400 row.
                                            Call AddNew_Recordset(2)
                                            For Each objfield As DAO.Field In DaoAccess.Recordset_Fields2(3)
                                                Recordset_Field_Value(2, objfield.Name) = Recordset_Field_Value(3, objfield.Name)
                                            Next

                                            ' Commits it.
                                            Call Update_Recordset(2)
                                            Call MoveNext_Recordset(3)

                                        Loop
                                    End If
                                Next

                                ' The recordsets are closed.
                                Call Close_Recordset(2) : Recordsets(2) = Nothing
                                Call Close_Recordset(3) : Recordsets(3) = Nothing

                            End If

                        End With

                    Next tdfTemp

                    ' Connection 3 is closed.
                    Call Close_Database(3) : OleDbConnections(3) = Nothing

                    ' Logged with tag 更新=287.
                    AddLog(0, M000, M001, A011, A012, "更新=287", 0, "ctその他.mdb T400 [週休補正区分]を更新しました。", "")

                End If

            End If

            '代理店
            If Recordset_Field_Value(4, "I000") < 270 Then

                ' Gate 270. Unlike the other stages, this one edits M900 across all of T400 rather
                ' than refreshing one category, and it needs no reference table.
                If Key = "その他" Then

                    ' The progress text names the table, since this stage works on rows of every
                    ' category.
                    frm._Label_1.Text = "T400 更新中"
                    frm._Label_1.Refresh()

                    ' No CTV.mdb connection is opened here. The stage reads and writes T400 on
                    ' connection 2 only.
                    For Each tdfTemp As DAO.TableDef In DaoAccess.TableDefs(2)
                        With tdfTemp
                            Msg1 = .Name

                            If Msg1 = "T400" Then
                                ' T400 is opened table-type. The walk goes in Key00 order but
                                ' needs no seek.
                                Recordsets(2) = OpenRecordset(2, 2, .Name, DAO.RecordsetTypeEnum.dbOpenTable)
                                Recordset_Index(2, 0) = "Key00"

                                ' The walk covers every row of T400 and starts only when
                                ' MoveFirst_Recordset returns False. The EOF test still ends it on
                                ' an empty table.
                                If MoveFirst_Recordset(2) = False Then
                                    ' The walk visits every row from the first to EOF, whatever
                                    ' its category.
                                    Do While Recordset_EOF(2) = False

                                        ' A000 is read through SNull and converted with CStr. The
                                        ' text is used only for the two skip tests.
                                        Msg3 = CStr(SNull(2, "A000"))
                                        ' Rows in ｴｲﾘｱｽ関数 and rows whose A000 starts with 自動読込 are
                                        ' skipped, and their M900 is not read or written.
                                        If Msg3 <> "ｴｲﾘｱｽ関数" Then
                                            ' With Len("自動読込") = 4, A000 = 自動読込X gives Left =
                                            ' 自動読込, so that row is skipped.
                                            If Left(Msg3, 4) <> "自動読込" Then

                                                ' The row's M900 text, handed to C000GetMem and
                                                ' C000PutMem below.
                                                Msg2 = CStr(SNull(2, "M900"))

                                                ' Msg1 held the table name for the T400 check above
                                                ' and is reused here for the lookup result. The next
                                                ' table in the outer loop reassigns it before
                                                ' comparing.
                                                Call C000GetMem(Msg2, "代理店", Msg1, Nothing)

                                                ' Only rows with a non-empty 代理店 entry are edited,
                                                ' so rows without one are never rewritten.
                                                If Len(Msg1) > 0 Then

                                                    ' Called with an empty value for 代理店. The Msg2 text
                                                    ' that results is what gets stored.
                                                    Call C000PutMem(Msg2, "代理店", "", Nothing)

                                                    ' Edit opens only rows that had a 代理店 entry, so
                                                    ' untouched rows are never rewritten.
                                                    Call Edit_Recordset(2)
                                                    ' Whatever C000PutMem leaves in Msg2 is what gets
                                                    ' stored back into M900.
                                                    Recordset_Field_Value(2, "M900") = Msg2
                                                    ' Commits the new M900 for this row before the walk
                                                    ' moves on.
                                                    Call Update_Recordset(2)

                                                End If
                                            End If
                                        End If

                                        ' Runs for skipped rows as well, so the walk never stalls
                                        ' on a row.
                                        Call MoveNext_Recordset(2)

                                    Loop
                                End If

                                ' Only recordset 2 is closed, since no reference table was opened
                                ' in this stage.
                                Call Close_Recordset(2) : Recordsets(2) = Nothing

                            End If

                        End With

                    Next tdfTemp

                    ' Logged with tag 更新=270 whether or not any row was changed.
                    AddLog(0, M000, M001, A011, A012, "更新=270", 0, "ctその他.mdb T400 [代理店]を更新しました。", "")

                End If

            End If

            ' Reached only when every gated stage finished without an exception, and also when no
            ' stage ran at all.
            result = True

        Catch ex As Exception
            ' Recordsets 2 and 3 and connection 3 are closed here. Connection 2 stays open, and
            ' Data_Update_E_Sub closes it together with recordset 4 once this function returns
            ' False.
            Call Close_Recordset(2) : Call Close_Recordset(3) : Call Close_Database(3)

            ' The message and stack trace are logged with status 1. Stages finished before the
            ' exception stay applied; nothing here undoes them.
            AddLog(0, M000, M001, A011, A012, "", 1, "", ex.Message & ex.StackTrace)
            ' M000 is ByRef, so the -1 reaches the caller. Data_Update_E_Sub then logs its own
            ' entry and sets -1 as well.
            M000 = -1
        End Try

        ' False means some stage threw. The log entry written in the Catch holds the detail.
        Return result

    End Function
End Module
