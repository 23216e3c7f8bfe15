' Brings shared Access databases up to a version level and records each step in a log table.
' Data_Update_S and Data_Update_L pick which ctsys and ctlink files to process from the globals
' strKub, strDat and strKey. They hand each file to a _Sub routine, which seeks the version row
' under a key in its "data" table and raises I000 when it is below the target. Data_Update_E_Sub2
' copies tables T430 and T436 from CTV.mdb into the tables listed by DaoAccess.TableDefs(2). The
' routines share the global slot arrays OleDbConnections and Recordsets by fixed index, report
' failure by logging through AddLog and setting the caller's M000 to -1, and advance the shared
' counter M001. DiskFreeSpace and Make_Directory are standalone file-system helpers.
Imports System.IO
Imports System.IO.Path
Imports System.Runtime.InteropServices
Imports System.Security.Cryptography
Imports Microsoft.VisualBasic.FileIO
Imports System.ComponentModel
Imports Microsoft.Win32
Imports System.Windows.Forms

Partial Public Module ModuB

    '                         その他の更新2
    Public Function Data_Update_E_Sub2(ByVal frm As Object, _
                               ByVal A011 As String, _
                               ByRef A012 As String, _
                               ByVal Key As String, _
                               ByRef M000 As Integer, ByRef M001 As Integer) As Boolean
        ' Runs only when recordset slot 4 is positioned on a row whose I000 is below 291 and Key
        ' is "その他"; slot 4 is read here but never opened, so the caller must have seeked it first.
        ' Otherwise nothing is touched.
        Dim strDatx As String
        Dim strTemp As String

        Data_Update_E_Sub2 = False
        strDatx = ""
        Try
            If Recordset_Field_Value(4, "I000") < 291 AndAlso Key = "その他" Then
                strDatx = App_Path & "CTV.mdb"
                ' Slot 3 holds the source CTV.mdb, whose tables are listed further down through
                ' DaoAccess.TableDefs(3), while TableDefs(2) lists the destination tables walked
                ' here.
                OleDbConnections(3) = OpenDatabase(3, 0, strDatx, False, False, ";PWD=UPDATE_DB_PASSWORD;")
                For Each td2 As DAO.TableDef In DaoAccess.TableDefs(2)
                    ' A012 is ByRef, so after the loop the caller and the log entry below see the
                    ' name of the last table enumerated, not necessarily T430 or T436.
                    A012 = td2.Name
                    Select Case td2.Name
                        Case "T430", "T436"
                            frm._Label_1.Text = "その他 更新中"
                            frm._Label_1.Refresh()

                            ' Slot 2 opens the destination table and slot 3 the same-named table
                            ' in CTV.mdb, both on index Key00, so the Seek_Recordset calls further
                            ' down match on that index's key columns.
                            Recordsets(2) = OpenRecordset(2, 2, td2.Name, DAO.RecordsetTypeEnum.dbOpenTable)
                            Recordset_Index(2) = "Key00"

                            Recordsets(3) = OpenRecordset(3, 3, td2.Name, DAO.RecordsetTypeEnum.dbOpenTable)
                            Recordset_Index(3) = "Key00"

                            '世代クリア
                            If MoveFirst_Recordset(2) = False Then
                                ' Every existing destination row is deleted before the copy, so
                                ' the table ends up as a copy of the source rather than a merge.
                                Do While Recordset_EOF(2) = False

                                    Delete_Recordset(2, 0, 0, "")

                                    MoveNext_Recordset(2)
                                Loop
                            End If

                            If MoveFirst_Recordset(3) = False Then
                                Do While Recordset_EOF(3) = False
                                    ' Each source row becomes a new destination row with every
                                    ' field copied by name; a source field absent from the
                                    ' destination table raises and ends in the Catch.
                                    AddNew_Recordset(2, 0, 0, "")

                                    For Each fieldx As DAO.Field In DaoAccess.Recordset_Fields2(3)
                                        Recordset_Field_Value(2, fieldx.Name) = Recordset_Field_Value(3, fieldx.Name)
                                    Next

                                    Update_Recordset(2, 0, 0, "")

                                    MoveNext_Recordset(3)
                                Loop
                            End If

                            ' Only for ProcessDivision 1 or 4, and only in T430, three copied rows
                            ' are adjusted afterwards: two are edited in place and the row found
                            ' by the third key is deleted. A key that is not found is skipped
                            ' without a log entry.
                            Select Case ProcessDivision
                                Case 1, 4

                                    If A012 = "T430" Then

                                        Call Seek_Recordset(2, "=", 0, -1, "ｴｲﾘｱｽ関数", 101)
                                        If Recordset_NoMatch(2) = False Then
                                            Call Edit_Recordset(2, 0, 0, "")
                                            Recordset_Field_Value(2, "M010") = "数値"
                                            Call Update_Recordset(2, 0, 0, "")
                                        End If
                                        Call Seek_Recordset(2, "=", 0, -1, "印刷", 9)
                                        If Recordset_NoMatch(2) = False Then
                                            Call Edit_Recordset(2, 0, 0, "")
                                            Recordset_Field_Value(2, "A010") = "ﾕｰｻﾞｰ名"
                                            Recordset_Field_Value(2, "A011") = "ﾕｰｻﾞｰ名"
                                            Call Update_Recordset(2, 0, 0, "")
                                        End If

                                        Call Seek_Recordset(2, "=", 0, -1, "出力帳票表紙", 37)
                                        If Recordset_NoMatch(2) = False Then
                                            Call Delete_Recordset(2, 0, 0, "")
                                        End If

                                    End If
                            End Select
                            ' Both recordsets are closed before the table properties are touched,
                            ' and the slots are cleared so later code does not reach a closed
                            ' object.
                            Call Close_Recordset(3)
                            Recordsets(3) = Nothing
                            Call Close_Recordset(2)
                            Recordsets(2) = Nothing

                            ' 更新前のTABLE DESCRIPTIONを待避する
                            For Each td1 As DAO.TableDef In DaoAccess.TableDefs(3)

                                ' Tables are matched by name and the loop stops at the first
                                ' match, so the destination table takes the source table's
                                ' DESCRIPTION property.
                                If td1.Name = td2.Name Then
                                    strTemp = td1.Properties("DESCRIPTION").Value
                                    td2.Properties("DESCRIPTION").Value = strTemp
                                    Exit For
                                End If
                            Next

                    End Select

                Next
                ' The log entry is written only on this path, not when the version condition above
                ' was false.
                Call Close_Database(3)
                OleDbConnections(3) = Nothing

                ' ログに登録
                Call AddLog(0, M000, M001, A011, A012, "更新=291", 0, "ctその他.mdb T430 T436 を更新しました。", "")
            End If

            ' True is returned both after a copy and when the condition skipped the work; only an
            ' exception leaves False.
            Data_Update_E_Sub2 = True
        Catch ex As Exception
            ' Slots are closed without checking whether they were open, and M000 = -1 tells the
            ' caller that this step failed.
            Call Close_Recordset(3) : Call Close_Recordset(2) : Call Close_Database(3)
            Call AddLog(0, M000, M001, A011, A012, "", 1, "", ex.Message & ex.StackTrace)
            M000 = -1
        End Try
    End Function

    '**********************************************************************************
    '　機能：ctsys.mdb  を更新する
    '**********************************************************************************
    Public Sub Data_Update_S(ByVal frm As Object, _
                             ByRef M000 As Integer, ByRef M001 As Integer)

        Dim strKeyx As String
        Dim A011 As String
        Dim A012 As String


        strKeyx = ""
        A011 = ""
        A012 = ""

        Try
            ' With strKub = "sys" the file and key come from strDat and strKey, an empty strKey
            ' falling back to "ｼｽﾃﾑ"; any other strKub updates CTsys.mdb under Act_Path with that
            ' default key.
            If strKub = "sys" Then
                A011 = strDat
                If Len(strKey) <> 0 Then
                    strKeyx = strKey
                Else
                    strKeyx = "ｼｽﾃﾑ"
                End If
                A012 = "S000"
            Else
                A011 = Act_Path & "CTsys.mdb"
                strKeyx = "ｼｽﾃﾑ"
                A012 = "S000"
            End If
            ' The Boolean result is not used; failures reach the caller only through M000 and the
            ' log.
            Data_Update_S_Sub(frm, A011, A012, strKeyx, M000, M001)

        Catch ex As Exception
            Call AddLog(0, M000, M001, A011, A012, "", 1, "", Err.Description)
            M000 = -1
        End Try

    End Sub

    '*******************************************************************************
    '　機能：共通マスター ctSys を最新の版数に更新する
    '　引数：I/O
    '   　   A011     I   -   ctSysファイルパス(フルパス)
    '   　   A012     I   -   物理テーブル
    '   　   Key      I   -   更新キー値
    '   　   M000     I/O -   ログ登録用
    '   　   M001     I/O -   　　　〃
    '　戻値：
    '   　   True   - 成功
    '   　   False  - 失敗
    '*******************************************************************************
    Public Function Data_Update_S_Sub(ByVal frm As Object, _
                                   ByVal A011 As String, _
                                   ByVal A012 As String, _
                                   ByVal Key As String, _
                                   ByRef M000 As Integer, ByRef M001 As Integer) As Boolean
        Dim intVer As Integer

        Data_Update_S_Sub = False
        ' intVer is the version this routine writes; the minimum accepted in the check below is
        ' also 9.
        intVer = 9
        Try
            ' An empty path or a missing file returns False without logging and without changing
            ' M000.
            If Len(A011) > 0 Then
                If FileExist(A011) = True Then

                    ' Connection slot 2 and recordset slot 4 are taken here, so another routine
                    ' holding them would lose its objects.
                    OleDbConnections(2) = OpenDatabase(2, 0, A011, False, False, ";PWD=SYS_DB_PASSWORD;")

                    Recordsets(4) = OpenRecordset(4, 2, "data")
                    Recordset_Index(4) = "Key00"

                    Call Seek_Recordset(4, "=", Key)
                    If Recordset_NoMatch(4) = False Then
                        ' A stored version below 9 is logged as too old and jumps to Proc_E1 so
                        ' the slots are still closed; for example I000 = 8 gives the entry "更新=8".
                        If Recordset_Field_Value(4, "I000") < 9 Then
                            Call AddLog(0, M000, M001, A011, A012, _
                                        "更新=" & Recordset_Field_Value(4, "I000").ToString, _
                                        1, _
                                        "ctsys.mdb のバージョンが古いです。", _
                                        "バージョンアップ出来ません。")
                            M000 = -1
                            GoTo Proc_E1
                        End If
                        ' The log entry is written before the edit, and True is returned only when
                        ' I000 was raised. With I000 = 9 the value is not below intVer 9, so
                        ' nothing is written and the result stays False.
                        If Recordset_Field_Value(4, "I000") < intVer Then

                            Call AddLog(0, M000, M001, A011, A012, _
                                        "バージョン=" & intVer, _
                                        0, _
                                        "ctsys.mdb システムを更新しました。", "")
                            Call Edit_Recordset(4, 0, 0, "")

                            Recordset_Field_Value(4, "I000") = intVer

                            Call Update_Recordset(4, 0, 0, "")

                            Data_Update_S_Sub = True
                        End If
                    Else
                        ' A missing key row counts as a failure: the key is logged and M000 is set
                        ' to -1.
                        Call AddLog(0, M000, M001, A011, A012, _
                                    "", _
                                    1, _
                                    "", _
                                    Key & " がありません。")
                        M000 = -1
                    End If
' Every path inside the opened file ends here, so the slots are closed once per call.
Proc_E1:
                    Call Close_Recordset(4)
                    Recordsets(4) = Nothing
                    Call Close_Database(2)
                    OleDbConnections(2) = Nothing
                End If

            End If
        Catch ex As Exception
            Call Close_Recordset(4) : Call Close_Database(2)
            Call AddLog(0, M000, M001, A011, A012, "", 1, "", Err.Description)
            M000 = -1
        End Try

    End Function

    '**********************************************************************************
    '　機能：ctlink.mdb  を更新する 共通フォルダのすべてのctlink.mdb
    '　引数：
    '   　   M000     I/O -   ログ登録用
    '   　   M001     I/O -   　　　〃
    '**********************************************************************************
    Public Sub Data_Update_L(ByVal frm As Object, _
                             ByRef M000 As Integer, ByRef M001 As Integer)

        Dim strType As String
        Dim strA000 As String
        Dim strDatx As String
        Dim A012 As String
        Dim strPath As String

        strType = ""
        strA000 = ""
        strDatx = ""
        strPath = ""
        A012 = ""
        Try
            ' The ctlink files are listed in table S000 of CTsys.mdb, opened in slot 1 so that the
            ' update routine's slots 2 and 4 do not disturb this walk.
            strPath = Act_Path & "CTsys.mdb"

            OleDbConnections(1) = OpenDatabase(1, 0, strPath, False, False, ";PWD=SYS_DB_PASSWORD;")
            Recordsets(1) = OpenRecordset(1, 1, "S000")
            Recordset_Index(1) = "Key00"

            If MoveFirst_Recordset(1) = False Then
                Do While Recordset_EOF(1) = False
                    strA000 = Recordset_Field_Value(1, "A000")
                    ' Only rows whose A000 is "\LINK" lead to an update; all other rows are passed
                    ' over.
                    If strA000 = "\LINK" Then
                        ' With strKub = "link" each "\LINK" row updates the same strDat file, so
                        ' several such rows repeat the call on it; otherwise each row supplies its
                        ' own path in A011 and table name in A012 through SNull.
                        If strKub = "link" Then
                            ' 個別の修正/バージョンアップ
                            strDatx = strDat
                            strType = "作業"
                            A012 = strA000
                        Else
                            ' 全てのctlink.mdbの更新
                            strDatx = SNull(1, "A011")
                            strType = "作業"
                            A012 = SNull(1, "A012")
                        End If
                        ' The key "作業" selects the version row in each ctlink data table; the
                        ' result is ignored and the walk continues after a failed file.
                        Data_Update_L_Sub(frm, strDatx, A012, strType, M000, M001)

                    End If
                    Call MoveNext_Recordset(1)
                Loop
            End If
            Call Close_Recordset(1)
            Recordsets(1) = Nothing
            Call Close_Database(1)
            OleDbConnections(1) = Nothing

        Catch ex As Exception
            Call Close_Recordset(1) : Call Close_Database(1)
            Call AddLog(0, M000, M001, strDatx, A012, "", 1, "", Err.Description)
            M000 = -1
        End Try

    End Sub

    '*******************************************************************************
    '　機能：共通マスター ctLink を最新の版数に更新する
    '　引数：I/O
    '   　   A011     I   -   ctLinkファイルパス(フルパス)
    '   　   A012     I   -   物理テーブル
    '   　   Key      I   -   更新キー値
    '   　   M000     I/O -   ログ登録用
    '   　   M001     I/O -   　　　〃
    '　戻値：
    '   　   True   - 成功
    '   　   False  - 失敗
    '*******************************************************************************
    Public Function Data_Update_L_Sub(ByVal frm As Object, _
                               ByVal A011 As String, _
                               ByVal A012 As String, _
                               ByVal Key As String, _
                               ByRef M000 As Integer, ByRef M001 As Integer) As Boolean
        Dim intVer As Integer

        Data_Update_L_Sub = False
        ' Target and minimum are both 7: a file at 6 is logged as too old and sets M000 to -1,
        ' while a file at 7 is left unchanged and returns False.
        intVer = 7
        Try
            If Len(A011) > 0 Then
                If FileExist(A011) = True Then

                    ' Follows the same steps as Data_Update_S_Sub with its own connection string
                    ' and version numbers, reusing slot 2 and recordset slot 4.
                    OleDbConnections(2) = OpenDatabase(2, 0, A011, False, False, ";PWD=LINK_DB_PASSWORD;")

                    Recordsets(4) = OpenRecordset(4, 2, "data")
                    Recordset_Index(4) = "Key00"

                    Call Seek_Recordset(4, "=", Key)
                    If Recordset_NoMatch(4) = False Then
                        If Recordset_Field_Value(4, "I000") < 7 Then
                            Call AddLog(0, M000, M001, A011, A012, _
                                        "更新=" & Recordset_Field_Value(4, "I000").ToString, _
                                        1, _
                                        "ct作業.mdb のバージョンが古いです。", _
                                        "バージョンアップ出来ません。")
                            M000 = -1
                            GoTo Proc_E1
                        End If
                        If Recordset_Field_Value(4, "I000") < intVer Then

                            Call AddLog(0, M000, M001, A011, A012, _
                                        "バージョン=" & intVer, _
                                        0, _
                                        "ct作業.mdb を更新しました。", "")
                            Call Edit_Recordset(4, 0, 0, "")

                            Recordset_Field_Value(4, "I000") = intVer

                            Call Update_Recordset(4, 0, 0, "")

                            Data_Update_L_Sub = True
                        End If
                    Else
                        Call AddLog(0, M000, M001, A011, A012, _
                                    "", _
                                    1, _
                                    "", _
                                    Key & " がありません。")
                        M000 = -1
                    End If
Proc_E1:
                    Call Close_Recordset(4)
                    Recordsets(4) = Nothing
                    Call Close_Database(2)
                    OleDbConnections(2) = Nothing
                End If

            End If
        Catch ex As Exception
            Call Close_Recordset(4) : Call Close_Database(2)
            Call AddLog(0, M000, M001, A011, A012, "", 1, "", Err.Description)
            M000 = -1
        End Try

    End Function

    ''' <summary>
    ''' Returns the free bytes on the volume holding strDriveRoot, or 0 for an empty path, a failed
    ''' call or any exception, so 0 does not tell a full disk from an error.
    ''' </summary>
    Public Function DiskFreeSpace(ByVal strDriveRoot As String) As Decimal
        Dim u64FreeBytesAvailable As UInt64 = 0
        Dim u64TotalNumberOfBytes As UInt64 = 0
        Dim u64TotalNumberOfFreeBytes As UInt64 = 0
        Dim strRoot As String = Nothing
        Try
            If String.IsNullOrWhiteSpace(strDriveRoot) Then Return 0
            If strDriveRoot.StartsWith("\\") Then

                ' DriveInfo does not accept network paths, so a UNC path is reduced to its share
                ' root, e.g. "\\srv\share\dir" becomes "\\srv\share\", and passed to
                ' GetDiskFreeSpaceEx, which needs the trailing backslash.
                strRoot = System.IO.Path.GetPathRoot(strDriveRoot)
                If Not strRoot.EndsWith("\") Then strRoot &= "\"
                Dim intRet = GetDiskFreeSpaceEx(strRoot, _
                    u64FreeBytesAvailable, _
                    u64TotalNumberOfBytes, _
                    u64TotalNumberOfFreeBytes)
                ' A zero return means the call failed; on success the total free bytes of the
                ' volume are returned, not the amount available to the current user.
                If intRet = 0 Then
                    Return 0
                Else
                    Return u64TotalNumberOfFreeBytes
                End If


            Else
                ' A local path goes to DriveInfo, which takes a drive letter or root such as
                ' "C:\"; an invalid name throws and is caught as 0.
                Dim di As System.IO.DriveInfo
                di = New System.IO.DriveInfo(strDriveRoot)
                Return di.TotalFreeSpace
            End If
        Catch
            Return 0
        End Try
    End Function

    ''' <summary>
    ''' Appends one row to the log table open in recordset slot ix0; every caller shown passes 0, so
    ''' that slot must already be open on the log table. L001 is ByRef and callers pass their M001,
    ''' so the sequence number carries across calls.
    ''' </summary>
    Public Sub AddLog(ByVal ix0 As Integer, _
                      ByVal L000 As Integer, _
                      ByRef L001 As Integer, _
                      ByVal A010 As String, _
                      ByVal A011 As String, _
                      ByVal A012 As String, _
                      ByVal I001 As Integer, _
                      ByVal M010 As String, _
                      ByVal M011 As String)

        ' The row is written again while Update_Recordset reports 3022, 3218 or 3260. Each pass
        ' raises L001, so a duplicate key moves on to the next number.
        Dim Erc As Integer
        Do
            ' Err and Erc are reset each pass, so only a retry code from this pass's
            ' Update_Recordset repeats the loop; any other code ends it without raising.
            Err.Clear()
            Erc = 0
            Call AddNew_Recordset(ix0, 0, 0, "")
            Recordset_Field_Value(ix0, "L000") = L000


            ' PrimaryKey
            L001 = L001 + 1
            Recordset_Field_Value(ix0, "L001") = L001
            ' I000 is always -1 and D000 the current time; the three A columns go through Lenstr
            ' with the column's defined size, while M010 and M011 are written as given.
            Recordset_Field_Value(ix0, "I000") = -1
            Recordset_Field_Value(ix0, "D000") = Date.Now
            Recordset_Field_Value(ix0, "A010") = Lenstr(A010, Recordset_Fields_Size(ix0, "A010"), 0, 0, "")
            Recordset_Field_Value(ix0, "A011") = Lenstr(A011, Recordset_Fields_Size(ix0, "A011"), 0, 0, "")
            Recordset_Field_Value(ix0, "A012") = Lenstr(A012, Recordset_Fields_Size(ix0, "A012"), 0, 0, "")
            Recordset_Field_Value(ix0, "I001") = I001
            Recordset_Field_Value(ix0, "M010") = M010
            Recordset_Field_Value(ix0, "M011") = M011
            Call Update_Recordset(ix0, Erc, 0, "")
        Loop While Erc = 3022 Or Erc = 3218 Or Erc = 3260
    End Sub
    '*******************************************************************************
    '　機能：指定されたパスのディレクトリを作成する
    '　引数：I/O
    '   　   strPath    I   -   ディレクトリパス
    '　戻値：
    '   　   0    - 成功
    '   　   -1   - 失敗
    '*******************************************************************************
    Function Make_Directory(ByRef strPath As String) As Integer
        ' Creates each missing folder along strPath from the top down; an empty path also returns
        ' 0, and strPath is not changed despite ByRef.
        Make_Directory = 0

        Dim intPos As Integer
        Dim strDir As String

        intPos = 0
        strDir = ""
        Try
            If Len(strPath) > 0 Then
                ' intPos marks each backslash and the prefix before it is the folder to test: for
                ' "C:\a\b" the prefixes are "C:" and "C:\a", and the full path is handled after
                ' the loop.
                intPos = InStr(1, strPath, "\")
                ' A network path starts with its server and share ("\\srv\share"), which cannot be
                ' created, so the walk starts after them.
                If Left(strPath, 2) = "\\" Then intPos = InStr(InStr(3, strPath, "\") + 1, strPath, "\")
                ' For "\\srv\share\x\y" the walk starts at the backslash after the share, so the
                ' first prefix tested is "\\srv\share", then "\\srv\share\x".
                Do While intPos > 0
                    strDir = Left(strPath, intPos - 1)
                    ' FolderExists returning 0 means the folder is absent; a nonzero result from
                    ' CreateFolder stops the walk with -1, leaving folders already made.
                    If FileSystemObject("FolderExists", strDir, "") = 0 Then
                        If FileSystemObject("CreateFolder", strDir, "") <> 0 Then Return -1
                    End If

                    intPos = InStr(intPos + 1, strPath, "\")
                Loop
                ' The last segment has no backslash after it, so the full path is checked here; a
                ' path ending in "\" was already reached by the loop and is only tested again.
                If FileSystemObject("FolderExists", strPath, "") = 0 Then
                    If FileSystemObject("CreateFolder", strPath, "") <> 0 Then Return -1
                End If

            End If
        Catch
            ' Any folders created before the error are left in place.
            Make_Directory = -1
        End Try

    End Function


End Module
