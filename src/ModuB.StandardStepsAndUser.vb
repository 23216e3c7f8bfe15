' Applies versioned updates to the standard data and then drives per-user updates.
' Data_Update_B_Sub1 compares the version number in field I000 of the row held in recordset slot 4
' with 36, 37 and 38. For each threshold not yet reached, it reopens CTV.mdb as connection 3 and
' either replaces rows of T176 or T146 in the database at slot 2, or rebuilds fields E010 to E013
' of T182. Data_Update_C walks table S000 of CTsys.mdb and passes each T254 row to
' Data_Update_C_Sub along with a T154 value read from an earlier row. All handles live in shared
' slot arrays, so each block opens, uses and clears its own slots before the next block reuses
' them.
Imports H2.Sekisan
Imports System.ComponentModel

Partial Public Module ModuB
    ' -----------------------------------------------------------------------------------------------------------------------------
    Public Function Data_Update_B_Sub1(ByVal frm As Object, ByVal A011 As String, ByVal A012 As String, ByVal Key As String, ByVal LINK As String, ByRef M000 As Integer, ByRef M001 As Integer, ByRef intCompact As Integer) As Boolean
        ' The result stays False unless every due block finishes; on any exception the Catch
        ' closes slots 2 and 3 and connections 3 and 4, logs the message and sets M000 to -1, so
        ' callers see the failure through both the return value and M000.
        Data_Update_B_Sub1 = False

        Dim sDBFILE As String = ""
        Dim xKey As Integer = 0
        Dim sNAME As String = ""

        Try

            ' The thresholds are cumulative and I000 is re-read for each block but never raised
            ' here, so a row with I000 = 35 runs all four blocks in order, 36 runs the 37 and 38
            ' blocks, and 37 runs only the T146 block.
            If Recordset_Field_Value(4, "I000", False) < 36 Then

                frm._Label_1.Text = "標準(T176) 更新中"
                frm._Label_1.Refresh()

                sDBFILE = App_Path & "CTV.mdb"

                Call Check_ldb(sDBFILE)

                OleDbConnections(3) = OpenDatabase(3, 0, sDBFILE, False, False, ";PWD=UPDATE_DB_PASSWORD;")

                ' Only the target table T176 is handled; every other table def falls to the empty
                ' Case Else.
                For Each objTableDef As Models.dbTableDef In Database_TableDefs(2)

                    Select Case objTableDef.TABLE_NAME
                        Case "T176"

                            Recordsets(2) = OpenRecordset(2, 2, objTableDef.TABLE_NAME, DAO.RecordsetTypeEnum.dbOpenTable, Nothing, 0)
                            Recordset_Index(2, 0) = "Key00"

                            ' Clears target rows for L000 keys 0, 1 and 2: after each Seek,
                            ' consecutive rows with that L000 and L001 below 10000 are deleted,
                            ' and the first row failing either test ends that key's pass, leaving
                            ' it and the rows after it in place.
                            For xKey = 0 To 2
                                Seek_Recordset(2, ">", xKey, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
                                ' NoMatch means no row lies past the sought key, so nothing is
                                ' deleted for that key.
                                If Recordset_NoMatch(2, False) = True Then

                                Else
                                    Do While Recordset_EOF(2) = False
                                        If Recordset_Field_Value(2, "L000", False) = xKey And Recordset_Field_Value(2, "L001", False) < 10000 Then
                                            ' MoveNext follows each Delete so the loop tests the
                                            ' next row instead of the deleted one.
                                            Delete_Recordset(2, 0, 0, "")
                                            MoveNext_Recordset(2)
                                        Else
                                            Exit Do
                                        End If
                                    Loop
                                End If
                            Next

                            ' ProcessDivision 1 takes rows from T176_1 in CTV.mdb, and any other
                            ' value takes them from T176_0; either is opened in slot 3.
                            Select Case ProcessDivision
                                Case 1
                                    Recordsets(3) = OpenRecordset(3, 3, objTableDef.TABLE_NAME & "_1", DAO.RecordsetTypeEnum.dbOpenTable, Nothing, 0)
                                Case Else
                                    Recordsets(3) = OpenRecordset(3, 3, objTableDef.TABLE_NAME & "_0", DAO.RecordsetTypeEnum.dbOpenTable, Nothing, 0)
                            End Select

                            Recordset_Index(3, 0) = "Key00"

                            ' Unlike the later blocks, this copy has no key filter: each source
                            ' row is appended with every field copied by name, so each source
                            ' field name must also exist in T176.
                            If MoveFirst_Recordset(3) = False Then
                                Do While Recordset_EOF(3) = False

                                    AddNew_Recordset(2, 0, 0, "")
                                    For Each objField As DAO.Field In DaoAccess.Recordset_Fields2(3)
                                        Recordset_Field_Value(2, objField.Name, False) = Recordset_Field_Value(3, objField.Name, False)
                                    Next

                                    Update_Recordset(2, 0, 0, "")

                                    MoveNext_Recordset(3)
                                Loop
                            End If

                            ' Slots 2 and 3 are closed and set to Nothing so the following blocks
                            ' can open them again.
                            Close_Recordset(2)
                            Recordsets(2) = Nothing

                            Close_Recordset(3)
                            Recordsets(3) = Nothing

                        Case Else

                    End Select
                Next

                Close_Database(3)
                OleDbConnections(3) = Nothing

                ' Success is logged with kind 0 and the 更新=36 tag, whereas the Catch logs kind 1
                ' with the exception message.
                AddLog(0, M000, M001, A011, A012, "更新=36", 0, "ct標準.mdb T176 を更新しました。", "")

            End If

            If Recordset_Field_Value(4, "I000", False) < 36 Then

                frm._Label_1.Text = "標準(T182) 更新中"
                frm._Label_1.Refresh()

                'ストラクチャー更新
                sDBFILE = App_Path & "CTV.mdb"

                Call Check_ldb(sDBFILE)

                OleDbConnections(3) = OpenDatabase(3, 0, sDBFILE, False, False, ";PWD=UPDATE_DB_PASSWORD;")

                ' This block changes structure rather than rows: for T182 in slot 2, fields E010
                ' to E013 are rebuilt from their definitions in the T182 table of CTV.mdb.
                For Each objTableDef As DAO.TableDef In DaoAccess.TableDefs(2)

                    Select Case objTableDef.Name
                        Case "T182"
                            sNAME = objTableDef.Name
                            ' SetTableDef is called once before the field loop, and SetField and
                            ' Append_Fields below take no table name, so they depend on this
                            ' selection.
                            SetTableDef(2, sNAME)

                            For Each objField As DAO.Field In DaoAccess.TableDefs_Fields(3, objTableDef.Name)

                                Select Case objField.Name
                                    ' Each of E010 to E013 found in the source is dropped from the
                                    ' target if present, then re-created with the source's type,
                                    ' size, Required and DefaultValue. AllowZeroLength is copied
                                    ' only for text and memo fields. Fields absent from the source
                                    ' are not touched.
                                    Case "E010", "E011", "E012", "E013"

                                        For Each objField2 As DAO.Field In DaoAccess.TableDefs_Fields(2, objTableDef.Name)
                                            If objField2.Name = objField.Name Then
                                                Delete_Fields(2, objTableDef.Name, objField2.Name)
                                                ' Exit For stops the scan once the field is deleted,
                                                ' so the loop does not continue over the changed
                                                ' Fields collection.
                                                Exit For
                                            End If
                                        Next

                                        Dim objNewField As DAO.Field = CreateField(objField.Name, objField.Type, objField.Size)
                                        Select Case objField.Type
                                            Case DAO.DataTypeEnum.dbText, DAO.DataTypeEnum.dbMemo
                                                objNewField.AllowZeroLength = objField.AllowZeroLength
                                        End Select
                                        objNewField.Required = objField.Required
                                        objNewField.DefaultValue = objField.DefaultValue
                                        DaoAccess.SetField(objNewField)
                                        DaoAccess.Append_Fields()

                                    Case Else

                                End Select
                            Next

                            ' An empty LINK skips the linked database; otherwise the tables whose
                            ' names derive from sNAME are dropped there.
                            If Len(LINK) = 0 Then
                            Else

                                OleDbConnections(4) = OpenDatabase(4, 0, LINK, False, False, ";PWD=LINK_DB_PASSWORD;")

                                For Each objLinkTableDef As Models.dbTableDef In Database_TableDefs(4)
                                    ' Example: sNAME "T182" gives Mid("T182", 2) = "182", so
                                    ' tables named C182 and U182 are deleted from the LINK
                                    ' database.
                                    If objLinkTableDef.TABLE_NAME = "C" & Mid(sNAME, 2) Or
                                        objLinkTableDef.TABLE_NAME = "U" & Mid(sNAME, 2) Then
                                        Delete_TableDef(4, objLinkTableDef.TABLE_NAME)
                                    End If
                                Next

                                Close_Database(4)
                                OleDbConnections(4) = Nothing
                            End If

                        Case Else
                    End Select
                Next

                Close_Database(3)
                OleDbConnections(3) = Nothing

                ' Both version-36 blocks log under the same 更新=36 tag and are told apart only by
                ' the message text.
                AddLog(0, M000, M001, A011, A012, "更新=36", 0, "ct標準.mdb T182 を更新しました。", "")

            End If

            ' Version 37 redoes T176 for key 0 only: target rows with L000 = 0 and L001 below
            ' 10000 are removed, then only the matching run of source rows is copied back, so rows
            ' for keys 1 and 2 are left as they are.
            If Recordset_Field_Value(4, "I000", False) < 37 Then

                frm._Label_1.Text = "標準(T176) 更新中"
                frm._Label_1.Refresh()

                sDBFILE = App_Path & "CTV.mdb"
                OleDbConnections(3) = OpenDatabase(3, 0, sDBFILE, False, False, ";PWD=UPDATE_DB_PASSWORD;")

                For Each objTableDef As Models.dbTableDef In Database_TableDefs(2)

                    Select Case objTableDef.TABLE_NAME
                        Case "T176"

                            Recordsets(2) = OpenRecordset(2, 2, objTableDef.TABLE_NAME, DAO.RecordsetTypeEnum.dbOpenTable, Nothing, 0)
                            Recordset_Index(2, 0) = "Key00"
                            xKey = 0
                            Seek_Recordset(2, ">", xKey, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
                            If Recordset_NoMatch(2, False) = True Then

                            Else
                                Do While Recordset_EOF(2) = False
                                    If Recordset_Field_Value(2, "L000", False) = xKey And Recordset_Field_Value(2, "L001", False) < 10000 Then

                                        Delete_Recordset(2, 0, 0, "")

                                        MoveNext_Recordset(2)
                                    Else
                                        Exit Do
                                    End If
                                Loop
                            End If

                            Select Case ProcessDivision
                                Case 1
                                    Recordsets(3) = OpenRecordset(3, 3, objTableDef.TABLE_NAME & "_1", DAO.RecordsetTypeEnum.dbOpenTable, Nothing, 0)
                                Case Else
                                    Recordsets(3) = OpenRecordset(3, 3, objTableDef.TABLE_NAME & "_0", DAO.RecordsetTypeEnum.dbOpenTable, Nothing, 0)
                            End Select

                            Recordset_Index(3, 0) = "Key00"
                            ' The source is positioned with the same Seek, and copying stops at
                            ' the first source row outside the run of L000 = 0 with L001 below
                            ' 10000.
                            Seek_Recordset(3, ">", xKey, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
                            If Recordset_NoMatch(3, False) = True Then

                            Else
                                Do While Recordset_EOF(3) = False
                                    If Recordset_Field_Value(3, "L000", False) = xKey And Recordset_Field_Value(3, "L001", False) < 10000 Then

                                        AddNew_Recordset(2, 0, 0, "")
                                        For Each objField As DAO.Field In DaoAccess.Recordset_Fields2(3)

                                            Recordset_Field_Value(2, objField.Name, False) = Recordset_Field_Value(3, objField.Name, False)

                                        Next

                                        Update_Recordset(2, 0, 0, "")

                                        MoveNext_Recordset(3)
                                    Else
                                        Exit Do
                                    End If
                                Loop
                            End If

                            Close_Recordset(2)
                            Recordsets(2) = Nothing

                            Close_Recordset(3)
                            Recordsets(3) = Nothing

                    End Select
                Next

                Close_Database(3)
                OleDbConnections(3) = Nothing

                AddLog(0, M000, M001, A011, A012, "更新=37", 0, "ct標準.mdb T176 を更新しました。", "")

            End If

            ' Version 38 applies the same filtered replace to T146 with L000 = 2.
            If Recordset_Field_Value(4, "I000", False) < 38 Then

                frm._Label_1.Text = "標準(T146) 更新中"
                frm._Label_1.Refresh()

                sDBFILE = App_Path & "CTV.mdb"
                Call Check_ldb(sDBFILE)
                OleDbConnections(3) = OpenDatabase(3, 0, sDBFILE, False, False, ";PWD=UPDATE_DB_PASSWORD;")
                For Each objTableDef As Models.dbTableDef In Database_TableDefs(2)

                    Select Case objTableDef.TABLE_NAME
                        Case "T146"

                            Recordsets(2) = OpenRecordset(2, 2, objTableDef.TABLE_NAME, DAO.RecordsetTypeEnum.dbOpenTable, Nothing, 0)
                            Recordset_Index(2, 0) = "Key00"
                            xKey = 2
                            Seek_Recordset(2, ">", xKey, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
                            If Recordset_NoMatch(2, False) = True Then

                            Else
                                Do While Recordset_EOF(2) = False
                                    If Recordset_Field_Value(2, "L000", False) = xKey And Recordset_Field_Value(2, "L001", False) < 10000 Then

                                        Delete_Recordset(2, 0, 0, "")

                                        MoveNext_Recordset(2)
                                    Else
                                        Exit Do
                                    End If
                                Loop
                            End If

                            ' The source table here is named T146 itself, with no ProcessDivision
                            ' suffix.
                            Recordsets(3) = OpenRecordset(3, 3, objTableDef.TABLE_NAME, DAO.RecordsetTypeEnum.dbOpenTable, Nothing, 0)

                            Recordset_Index(3, 0) = "Key00"
                            Seek_Recordset(3, ">", xKey, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
                            If Recordset_NoMatch(3, False) = True Then

                            Else
                                Do While Recordset_EOF(3) = False
                                    If Recordset_Field_Value(3, "L000", False) = xKey And Recordset_Field_Value(3, "L001", False) < 10000 Then

                                        AddNew_Recordset(2, 0, 0, "")
                                        For Each objField As DAO.Field In DaoAccess.Recordset_Fields2(3)

                                            Recordset_Field_Value(2, objField.Name, False) = Recordset_Field_Value(3, objField.Name, False)

                                        Next

                                        Update_Recordset(2, 0, 0, "")

                                        MoveNext_Recordset(3)
                                    Else
                                        Exit Do
                                    End If
                                Loop
                            End If

                            Close_Recordset(2)
                            Recordsets(2) = Nothing

                            Close_Recordset(3)
                            Recordsets(3) = Nothing

                        Case Else

                    End Select
                Next

                Close_Database(3)
                OleDbConnections(3) = Nothing

                AddLog(0, M000, M001, A011, A012, "更新=38", 0, "ct標準.mdb T146 を更新しました。", "")

            End If

            ' Reached only when no block raised an exception.
            Data_Update_B_Sub1 = True
        Catch ex As Exception
            Close_Recordset(2) : Close_Recordset(3) : Close_Database(3) : Close_Database(4)
            AddLog(0, M000, M001, A011, A012, "", 1, "", ex.Message)
            M000 = -1
        End Try

    End Function
    ' -----------------------------------------------------------------------------------------------------------------------------
    Public Sub Data_Update_C(ByVal frm As Object, ByRef M000 As Integer, ByRef M001 As Integer)

        Dim strLINK As String = ""
        Dim SYSDB As String = ""
        Dim sKey As String = ""
        Dim sDtKub As String = ""
        Dim sA011 As String = ""
        Dim sA012 As String = ""
        ' strLINK and T154 carry values from earlier S000 rows into each Data_Update_C_Sub call;
        ' T154 is still empty for a T254 row if no T154 row comes before it in Key00 order.
        Dim T154 As String = ""

        Try

            ' The control table S000 is read from CTsys.mdb under Act_Path, not App_Path as in the
            ' update blocks, using connection 1 and recordset slot 1 in Key00 order.
            SYSDB = Act_Path & "CTsys.mdb"
            OleDbConnections(1) = OpenDatabase(1, 0, SYSDB, False, False, ";PWD=SYS_DB_PASSWORD;")
            Recordsets(1) = OpenRecordset(1, 1, "S000", 0, Nothing, 0)
            Recordset_Index(1, 0) = "Key00"
            ' Rows are walked only when MoveFirst_Recordset returns False, the same test
            ' Data_Update_B_Sub1 uses before copying rows.
            If MoveFirst_Recordset(1) = False Then

                If Len(strKub) <> 0 Then
                Else
                    ' strLINK is read from the first S000 row only, and only when strKub is empty.
                    ' In any other mode it stays empty.
                    strLINK = SNull(1, "A011")
                End If

                Do While Recordset_EOF(1) = False
                    sDtKub = Recordset_Field_Value(1, "A000", False)
                    ' Column A000 selects the row kind; rows other than T154 and T254 are only
                    ' stepped over.
                    Select Case sDtKub
                        Case "T154"
                            T154 = SNull(1, "A011")
                        Case "T254"

                            ' In "datc" mode the keys come from the module fields strDat and
                            ' strKey, with 基本_ﾕｰｻﾞｰ when strKey is empty, and sA012 is the literal
                            ' "T254". Otherwise they come from the current row's A011 and A012.
                            If strKub = "datc" Then

                                sA011 = strDat
                                If Len(strKey) <> 0 Then
                                    sKey = strKey
                                Else
                                    sKey = "基本_ﾕｰｻﾞｰ"

                                End If
                                sA012 = sDtKub
                            Else
                                sA011 = SNull(1, "A011")
                                sKey = "基本_ﾕｰｻﾞｰ"
                                sA012 = SNull(1, "A012")
                            End If

                            ' Each T254 row triggers one Data_Update_C_Sub call, so several T254
                            ' rows give several calls in S000 order; in datc mode every call
                            ' receives the same strDat and key.
                            Data_Update_C_Sub(frm, sA011, sA012, sKey, strLINK, M000, M001, T154)

                        Case Else
                    End Select
                    MoveNext_Recordset(1)
                Loop
            End If

            ' Handles are closed and cleared so slot 1 and connection 1 are free for later users
            ' of the shared arrays.
            Close_Recordset(1)
            Recordsets(1) = Nothing

            Close_Database(1)
            OleDbConnections(1) = Nothing

        Catch ex As Exception
            ' An exception ends the walk, so later T254 rows are not processed; the error is
            ' logged with the sA011 and sA012 of the last T254 row reached, and this Catch does
            ' not set M000 to -1.
            Close_Recordset(1) : Close_Database(1)
            AddLog(0, M000, M001, sA011, sA012, "", 1, "", ex.Message)
        End Try
    End Sub

End Module
