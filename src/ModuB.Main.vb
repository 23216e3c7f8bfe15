' Reads settings from two ini files and the registry, fixes the install folder, starts copy
' protection through the shared SkProtection_GI instance, then upgrades the program's Access
' databases and may restart the main program. Settings land in module-level globals, first from
' the ini files and then from the protection object, so later sources overwrite earlier ones. The
' command line picks the work: a leading "M" walks .mdb files named by a file or a folder, a
' longer argument names one data kind by fixed columns, and anything else runs every update step
' in order. Errors not caught locally end in the single outer Catch.
Imports H2.Sekisan
Partial Public Module ModuB

    <STAThread>
    Public Sub Main(args As String())
        ' frm is typed Object, so ProgressBar and _Label_0 are bound at run time; a misspelt
        ' member fails only when it runs, and the outer Catch then reports it.
        Dim frm As Object = Nothing
        Dim dmyNameal As Boolean, dmyjiAll As Boolean
        ' i_err holds, in turn, the result of MainPro or File_Check, where -1 lets the updates
        ' run, and then the MsgBox answer; at the end only vbYes starts the program again. The
        ' update logic reads an intLogNo of -1 as a failed update.
        Dim i_err As Integer, intLogNo As Integer, dmyVerMDB As Integer
        Dim Buff As String
        ' dmyI1 takes the status from AddNew_Recordset and Update_Recordset, and any nonzero value
        ' aborts. dmyI2 counts the .mdb files found in folder mode.
        Dim intFile As Integer, str1 As String, str2 As String, dmyX As String, dmyI1 As Integer
        Dim dmyI2 As Integer, dmyI3 As Integer, blnErr As Boolean
        Try
            Dim DmyMsg As String

            strNum = ""
            ' App_Path always ends in "\", so later joins such as App_Path & "CT.EXE" need no
            ' extra separator.
            App_Path = System.Windows.Forms.Application.StartupPath & "\"

            ' CTsys.ini is read first. For the four keys that CT.ini only fills while they are
            ' still unset, its value wins. For レジストリ, the later read of CT.ini wins, because both
            ' files assign SystemId unconditionally.
            Fname = App_Path & "\CTsys.ini"
            If FileExist(Fname) = True Then
                intFile = FreeFile()
                FileOpen(intFile, Fname, OpenMode.Input)
                ' Do...Loop Until tests its condition only after the first pass, so this check is
                ' what keeps LineInput from being called on an empty file.
                If Not EOF(intFile) Then
                    Do
                        Buff = LineInput(intFile)
                        ' Only lines holding "=" are used, so section headers and blank lines drop
                        ' out. The split is at the first "=": the line "a=b=c" gives the key "a"
                        ' and the value "b=c".
                        If InStr(1, Buff, "=") > 0 Then
                            str1 = Left(Buff, InStr(1, Buff, "=") - 1)
                            str2 = Mid(Buff, InStr(1, Buff, "=") + 1)
                            Select Case str1
                                ' 区分, ノットセットアップ, 特殊 and メンテナンス are accepted and ignored. Any other
                                ' unknown key in this file is dropped silently, with no
                                ' Program_Check report.
                                Case "区分"
                                Case "ダウンロード"
                                    ' str2 is assigned to the globals through implicit conversion.
                                    ' Text that cannot be converted raises an exception, and that
                                    ' ends the whole run in the outer Catch.
                                    gintDownLoad = str2
                                Case "レジストリ"
                                    SystemId = str2
                                Case "マニフェスト"
                                    gintManifest = str2
                                Case "スタート"
                                    gintStart = str2
                                Case "プロテクト２"
                                    ProductCode2 = str2
                                Case "ノットセットアップ"
                                Case "特殊"
                                Case "メンテナンス"
                            End Select
                        End If
                    Loop Until EOF(intFile)
                End If
                ' The handle is closed before CT.ini is opened, and FreeFile is called again for
                ' that file, so the two files never share an open number.
                FileClose(intFile)
            End If

            ' This CT.ini sits in App_Path and is scanned key by key, with no regard for sections.
            ' The protection block later reads a CT.ini in Act_Path by section, and the two can be
            ' different files.
            Fname = App_Path & "\CT.ini"
            If FileExist(Fname) = True Then
                intFile = FreeFile()
                FileOpen(intFile, Fname, OpenMode.Input)
                If Not EOF(intFile) Then
                    Do
                        Buff = LineInput(intFile)
                        If InStr(1, Buff, "=") > 0 Then
                            str1 = Left(Buff, InStr(1, Buff, "=") - 1)
                            str2 = Mid(Buff, InStr(1, Buff, "=") + 1)
                            Select Case str1
                                Case "プログラム"
                                    ProductId = str2
                                    ' ProCode is the last comma-separated part of プログラム, converted
                                    ' with CLng: "A,B,120" gives 120, and text with no comma is
                                    ' converted whole. A non-numeric tail throws. Once
                                    ' InitaInitialize succeeds, ProCode is replaced by the
                                    ' protection object's code.
                                    Dim ProId As String() = Split(ProductId, ",")
                                    ProCode = CLng(ProId(UBound(ProId)))
                                Case "暗号１"
                                    PassKe0 = str2
                                Case "暗号２"
                                    PassKe1 = str2
                                Case "暗号３"
                                    PassKe2 = str2
                                Case "ダウンロード"
                                    ' These four keys are filled here only while they are still 0
                                    ' or empty, so a CTsys.ini value takes precedence. A 0 in
                                    ' CTsys.ini counts as unset and lets CT.ini supply the value.
                                    If gintDownLoad = 0 Then gintDownLoad = str2
                                Case "レジストリ"
                                    SystemId = str2
                                Case "マニフェスト"
                                    If gintManifest = 0 Then gintManifest = str2
                                Case "スタート"
                                    If gintStart = 0 Then gintStart = str2
                                Case "プロテクト２"
                                    If ProductCode2 = "" Then ProductCode2 = str2
                                Case "プロテクトチェック"
                                    ProTest = str2
                                Case "センチネルプロトコル"
                                    gintProtocol = str2
                                Case "センチネルアクセスモード"
                                    gintServerName = str2
                                Case "センチネルＩＰアドレス"
                                    gstrIPAddress = str2
                                Case Else
                                    ' Unlike CTsys.ini, any key in this file without a Case is
                                    ' reported through Program_Check with its name, so a new key
                                    ' added to CT.ini needs a Case here.
                                    Program_Check("予期しない select 文です。[ctvmodu.bas] 1 (main) ftx0 = " & str1)
                            End Select
                        End If
                    Loop Until EOF(intFile)
                End If
                FileClose(intFile)
            End If

            ' ソリューション ====================================================================================
            ' SystemId must already be read from the two ini files, because it forms the registry
            ' key "CT" & SystemId; read any later and the lookup would use "CT" alone.
            dmyX = GetSetting("CT" & SystemId, "setup", "path", String.Empty)
            ' When the registry holds no path and the program runs from a folder ending in
            ' "\sys\", in any case, the lower-cased parent is stored. "C:\CT\Sys\" gives "c:\ct",
            ' so Act_Path becomes "c:\ct\sys\". A stored path is used as it is, without a check.
            ' If there is no stored path and no "\sys\" ending, Act_Path is just "\sys\".
            If Len(dmyX) = 0 Then
                If LCase(Right(App_Path, 5)) = "\sys\" Then
                    dmyX = LCase(Left(App_Path, Len(App_Path) - 5))
                    SaveSetting("CT" & SystemId, "setup", "path", dmyX)
                End If
            End If
            Act_Path = dmyX & "\sys\"
            '====================================================================================================

            ' プロテクト ====================================================================================================
            str1 = Act_Path

            ' str1, just set to Act_Path, keeps that value through this whole block. It is the
            ' folder for the second CT.ini, for Protection_FilePath and for CTsys.mdb, and it
            ' appears in the setup message. The "M" branch later reuses str1 as its file list, so
            ' all of those uses must come first. The instance is shared, so the properties set
            ' here are the ones MainPro receives later.
            Dim pSkProtect As SkProtection.SkProtection_GI = SkProtection.SkProtection_GI.Instance
            With pSkProtect
                Dim strPath_re As String
                ' Registry_Name is cleared first, so a value left on the shared instance does not
                ' survive when this CT.ini has no レジストリ entry.
                .Registry_Name = ""

                ' Each IniFile_Get asks for one section and key, with "" as the default. A
                ' property changes only when its entry is non-empty, so missing entries keep
                ' whatever the instance already holds.
                strPath_re = System.IO.Path.Combine(str1, "CT.ini")
                If System.IO.File.Exists(strPath_re) Then
                    Dim pSkFile As New SkFile.SkFile
                    Dim strWork As String

                    strWork = pSkFile.IniFile_Get("プロテクト", "プログラム", "", strPath_re)
                    If strWork.Length > 0 Then
                        .Protection_Program = strWork
                    End If
                    strWork = pSkFile.IniFile_Get("設定", "レジストリ", "", strPath_re)
                    If strWork.Length > 0 Then
                        .Registry_Name = strWork
                    End If
                    strWork = pSkFile.IniFile_Get("設定", "プロテクト２", "", strPath_re)
                    If strWork.Length > 0 Then
                        .Protection_2Code = strWork
                    End If
                    strWork = pSkFile.IniFile_Get("設定", "プロテクトチェック", "", strPath_re)
                    If strWork.Length > 0 Then
                        ' CShort throws on non-numeric text, and that ends the run in the outer
                        ' Catch before any database is touched.
                        .Protection_Test = CShort(strWork)
                    End If
                    strWork = pSkFile.IniFile_Get("Sentinel", "センチネルプロトコル", "", strPath_re)
                    If strWork.Length > 0 Then
                        .Protocol = CShort(strWork)
                    End If
                    strWork = pSkFile.IniFile_Get("Sentinel", "センチネルアクセスモード", "", strPath_re)
                    If strWork.Length > 0 Then
                        .SP_ServerName = CShort(strWork)
                    End If
                    strWork = pSkFile.IniFile_Get("Sentinel", "センチネルＩＰアドレス", "", strPath_re)
                    If strWork.Length > 0 Then
                        .IPAddress = strWork
                    End If
                End If

                ' This registry key is built from Registry_Name, taken from the protection ini,
                ' not from SystemId, so it can point at a different subkey from the other registry
                ' calls in this method.
                .Protection_WithOut = GetSetting("CT" & .Registry_Name, "Protect", "WithOut", String.Empty)

                ' dmyX no longer holds the install path. It is cleared so it can serve as the
                ' string argument for InitaInitialize, Superpro_Get and Server_Get.
                dmyX = ""
                .Protection_FilePath = str1
                ' All further work, database maintenance included, runs only when InitaInitialize
                ' returns True. Otherwise the device message is shown, and the Mainte.verflg flag
                ' is still written at the end.
                If .InitaInitialize(dmyX, 1) = True Then

                    gintServerName = .SP_ServerName
                    gintPro = .Protection_Type

                    ' Only Superpro and Server get an extra call here. With Superpro, a False
                    ' result from Superpro_Get releases the license. The other listed types fall
                    ' through with nothing done.
                    Select Case .Protection_Type
                        Case LicenseType.Superpro
                            If (.Superpro_Get(5, dmyX, 1) = False) Then
                                .Superpro_ReleaseLicense()
                            End If

                        Case LicenseType.Server
                            .Server_Get(5, dmyX)

                        Case LicenseType.Hasp4
                        Case LicenseType.Pasori
                        Case LicenseType.Cloud
                        Case LicenseType.LockStarPk
                    End Select

                    ' These overwrite the ProCode parsed from プログラム in App_Path's CT.ini, so the
                    ' protection object's code is the one that gets logged.
                    ProCode = .Protection_Code
                    ProMode = .Protection_Mode

                    Fname = Act_Path & "CTSYS.MDW"
                    ' CTSYS.MDW must exist in Act_Path. Without it, only the setup message is
                    ' shown, with Act_Path appended from str1.
                    If FileExist(Fname) = True Then

                        SystemDB = Fname
                        MdwName = Fname

                        Cursor.Current = Cursors.WaitCursor
                        ' The bar starts at Maximum 10 with two steps done. On the run-all path,
                        ' seven update steps plus the closing step reach exactly 2 + 7 + 1 = 10.
                        ' "M" mode raises the maximum by one for each file found.
                        frm = UpgradeForm.DefInstance
                        frm.Show()
                        frm.ProgressBar.Visible = True
                        frm.ProgressBar.Maximum = 10
                        frm.ProgressBar.Value += 1
                        frm.ProgressBar.Value += 1

                        ' システム ====================================================================================================
                        Fname = Act_Path & "CTS.MDB"
                        ' CTS.MDB holds log table T000 in slot 0. It stays open through every
                        ' update and is closed only near the end, after the messages.
                        If FileExist(Fname) = True Then
                            OleDbConnections(0) = OpenDatabase(0, 0, Fname, False, False, ";PWD=SYS_DB_PASSWORD;")
                            Recordsets(0) = OpenRecordset(0, 0, "T000", 0, Nothing, 0)
                            Recordset_Index(0, 0) = "Key00"
                            ' With "U", the last log row's number and version, L000 and L001, are
                            ' reused, so this run's entries share that row's number. Otherwise the
                            ' new number is one past the last, so 41 becomes 42, and dmyVerMDB
                            ' stays 0. Only a False result from MoveLast_Recordset leads to a
                            ' field read; any other result starts the numbering at 1.
                            If Command() = "U" Then
                                If MoveLast_Recordset(0) = False Then
                                    intLogNo = Recordset_Field_Value(0, "L000", False)
                                    dmyVerMDB = Recordset_Field_Value(0, "L001", False)
                                Else
                                    intLogNo = 1
                                    dmyVerMDB = 0
                                End If
                            Else
                                If MoveLast_Recordset(0) = False Then
                                    intLogNo = Recordset_Field_Value(0, "L000", False) + 1
                                Else
                                    intLogNo = 1
                                End If
                            End If
                            ' Two entries are written: the protection type with ProCode, then the
                            ' raw arguments joined by commas. The args "M" and "C:\data" give
                            ' "M,C:\data".
                            Dim appName As String = System.AppDomain.CurrentDomain.FriendlyName
                            AddLog(0, intLogNo, dmyVerMDB, "", "", "", 0, $"{appName} プロテクションタイプ={.Protection_Type}, プロテクトID={ProCode}", "")
                            Dim appArgs As String = String.Join(",", args)
                            AddLog(0, intLogNo, dmyVerMDB, "", "", "", 0, appArgs, "")

                            ' CTsys.mdb is looked up in Act_Path, through str1, not in App_Path.
                            ' When it is missing, File_Check decides alone whether the updates may
                            ' run.
                            Fname = str1 & "CTsys.mdb"
                            If FileExist(Fname) = True Then
                                OleDbConnections(1) = OpenDatabase(1, 0, Fname, False, False, ";PWD=SYS_DB_PASSWORD;")
                                Recordsets(1) = OpenRecordset(1, 1, "lock", DAO.RecordsetTypeEnum.dbOpenTable, Nothing, 0)
                                Recordset_Index(1, 0) = "Key00"

                                ' Every row of the lock table is scanned. A flag is set when a row
                                ' has the same word in all four columns A000 to A003. Afterwards a
                                ' row is added for each word not found, so each word has at least
                                ' one row; rows already present are left alone.
                                If MoveFirst_Recordset(1) = False Then
                                    Do While Recordset_EOF(1) = False
                                        If Recordset_Field_Value(1, "A000", False) = "Protectfile" And
                                        Recordset_Field_Value(1, "A001", False) = "Protectfile" And
                                        Recordset_Field_Value(1, "A002", False) = "Protectfile" And
                                        Recordset_Field_Value(1, "A003", False) = "Protectfile" Then
                                            dmyNameal = True
                                        ElseIf Recordset_Field_Value(1, "A000", False) = "Maintenance" And
                                        Recordset_Field_Value(1, "A001", False) = "Maintenance" And
                                        Recordset_Field_Value(1, "A002", False) = "Maintenance" And
                                        Recordset_Field_Value(1, "A003", False) = "Maintenance" Then
                                            dmyjiAll = True
                                        End If
                                        MoveNext_Recordset(1)
                                    Loop
                                End If
                                If dmyNameal = False Then
                                    AddNew_Recordset(1, dmyI1, dmyI3, DmyMsg)
                                    ' AddNew_Recordset and Update_Recordset report failure through
                                    ' dmyI1. A nonzero value throws a plain Exception, which the
                                    ' outer Catch shows as an error. That skips MainPro, all
                                    ' updates and the final registry flag.
                                    If dmyI1 <> 0 Then Throw New Exception()
                                    Recordset_Field_Value(1, "A000", False) = "Protectfile"
                                    Recordset_Field_Value(1, "A001", False) = "Protectfile"
                                    Recordset_Field_Value(1, "A002", False) = "Protectfile"
                                    Recordset_Field_Value(1, "A003", False) = "Protectfile"
                                    Update_Recordset(1, dmyI1, dmyI3, DmyMsg)
                                    If dmyI1 <> 0 Then Throw New Exception()
                                End If
                                If dmyjiAll = False Then
                                    AddNew_Recordset(1, dmyI1, dmyI3, DmyMsg)
                                    If dmyI1 <> 0 Then Throw New Exception()
                                    Recordset_Field_Value(1, "A000", False) = "Maintenance"
                                    Recordset_Field_Value(1, "A001", False) = "Maintenance"
                                    Recordset_Field_Value(1, "A002", False) = "Maintenance"
                                    Recordset_Field_Value(1, "A003", False) = "Maintenance"
                                    Update_Recordset(1, dmyI1, dmyI3, DmyMsg)
                                    If dmyI1 <> 0 Then Throw New Exception()
                                End If
                                ' The lock recordset is closed before MainPro runs, but connection
                                ' 1 stays open until MainPro returns and is closed only
                                ' afterwards.
                                Close_Recordset(1)
                                Recordsets(1) = Nothing
                                i_err = MainPro(pSkProtect)
                                Close_Database(1)
                                OleDbConnections(1) = Nothing

                            Else
                                i_err = .File_Check(DmyMsg)
                            End If

                            ' These values are copied from the protection object whether or not
                            ' i_err is -1, so the globals are set even when maintenance is
                            ' refused.
                            YuzName = .User_Name     ' 営業所名
                            YuzCode = .User_Code     ' 会社コード

                            ProcessDivision = .ProKubu     ' 企業提供の場合は、Case 番号
                            ProSeki = .ProSeki
                            ProcessReading = .ProYomi
                            ProUnit = .ProUnit
                            ProSekou = .ProSekou
                            ProcessCo2 = .ProCO2
                            ProWebK = .ProWebK
                            ProSyobun = .ProSyobun
                            ProInnsatu = .ProInnsatu
                            ' Division 10 forces ProKihon to 1, whatever the object holds. The
                            ' same division also picks IH.Sekisan.EXE for the restart.
                            Select Case ProcessDivision
                                Case 10
                                    ProKihon = 1 ' その他
                                Case Else
                                    ProKihon = .ProKihon
                            End Select
                            ProAllSet = .ProAllSet
                            ProKiniriHaccyuuEtsuran = .ProKiniriHaccyuuEtsuran ' 下: 2019/09/02 追加 発注用物参の非表示
                            ProJidoSekisan = .ProJidoSekisan ' 下: 2022/06/17 追加 自動積算
                            ProcessComparison = .ProHikaku ' 下: 2023/04/03 追加 比較追加

                            BukaNen = .BukaNen
                            BukaKou = .BukaKou
                            KisoTan = .KisoTan

                            YuzProd = .User_ID
                            YuzPass = .User_Password

                            ' The keys from the protection object replace the 暗号 values read
                            ' earlier from App_Path's CT.ini.
                            PassKe0 = .Encryption_key0 ' 2022.10.02 暗号１
                            PassKe1 = .Encryption_key1 ' 2022.10.02 暗号２
                            PassKe2 = .Encryption_key2 ' 2022.10.02 暗号３

                            ' -1 is the only result that lets the updates run. Any other value
                            ' writes the protect-file error to the log with flag 1 and goes
                            ' straight to closing CTS.MDB.
                            If i_err = -1 Then
                                ' In "M" mode, the trimmed text after M names either an .mdb file
                                ' or a folder. The file case is recognised by the last four
                                ' characters, compared without regard to case.
                                If Left(Command(), 1) = "M" Then
                                    intUserVerUp = 1
                                    str1 = "" : str2 = Trim(Mid(Command(), 2))
                                    dmyX = LCase(Right(str2, 4))

                                    If dmyX = ".mdb" Then
                                        ' For a single file, the list holds the one name that
                                        ' FileSystemObject hands back in strDat when it returns 0.
                                        ' Any other result leaves the list empty, so nothing is
                                        ' updated.
                                        If FileSystemObject("Path", str2, strDat) = 0 Then
                                            If Not Right(str2, 1) = "\" Then str2 = str2 & "\"
                                            str1 = strDat & vbCr
                                        End If
                                    Else
                                        ' In folder mode the path is built as str2 & file name, so
                                        ' a folder given without its last "\" gets one. For
                                        ' example "M C:\data" gives "C:\data\a.mdb".
                                        If Not Right(str2, 1) = "\" Then str2 = str2 & "\"
                                        ' Dir with a pattern starts the search, and each Dir()
                                        ' call with no argument continues it until it returns "".
                                        ' Each name is added with a trailing vbCr and counted in
                                        ' dmyI2.
                                        strDat = Dir(str2 & "*.mdb")
                                        Do While Len(strDat) > 0
                                            str1 = str1 & strDat & vbCr : dmyI2 = dmyI2 + 1
                                            strDat = Dir()
                                        Loop
                                    End If
                                    ' In single-file mode dmyI2 stays 0, so the maximum remains
                                    ' 10.
                                    frm.ProgressBar.Maximum = 10 + dmyI2
                                    ' str1 is a vbCr-terminated list consumed from the front.
                                    ' "a.mdb<CR>b.mdb<CR>" yields a.mdb, then b.mdb, and then the
                                    ' text is empty and the loop stops. Each name needs its
                                    ' trailing vbCr, or it would never be picked up.
                                    Do While InStr(1, str1, vbCr) > 0
                                        strDat = Left(str1, InStr(1, str1, vbCr) - 1)
                                        ' strKey is reset for each file, so a key found in an
                                        ' earlier file cannot trigger an update of this one.
                                        strKey = ""
                                        Try
                                            ' The file's kind is recognised by the password that
                                            ' opens it, tried in the order datc, datb, datd, date,
                                            ' data. strKub keeps the first kind that succeeds.
                                            ' Each failure is caught and Err is cleared before the
                                            ' next try, and only the kind that opened decides
                                            ' which keys are searched.
                                            strKub = "datc"
                                            OleDbConnections(2) = OpenDatabase(2, 0, str2 & strDat, False, False, ";PWD=DATC_DB_PASSWORD;")
                                            blnErr = False
                                        Catch ex As Exception
                                            blnErr = True
                                        End Try
                                        If blnErr Then
                                            Err.Clear()
                                            Try
                                                strKub = "datb"
                                                OleDbConnections(2) = OpenDatabase(2, 0, str2 & strDat, False, False, ";PWD=DATB_DB_PASSWORD;")
                                                blnErr = False
                                            Catch ex As Exception
                                                blnErr = True
                                            End Try
                                            If blnErr Then
                                                Err.Clear()
                                                Try
                                                    strKub = "datd"
                                                    OleDbConnections(2) = OpenDatabase(2, 0, str2 & strDat, False, False, ";PWD=DATD_DB_PASSWORD;")
                                                    blnErr = False
                                                Catch ex As Exception
                                                    blnErr = True
                                                End Try
                                                If blnErr Then
                                                    Err.Clear()
                                                    Try
                                                        strKub = "date"
                                                        OleDbConnections(2) = OpenDatabase(2, 0, str2 & strDat, False, False, ";PWD=DATE_DB_PASSWORD;")
                                                        blnErr = False
                                                    Catch ex As Exception
                                                        blnErr = True
                                                    End Try
                                                    If blnErr Then
                                                        Err.Clear()
                                                        Try
                                                            strKub = "data"
                                                            OleDbConnections(2) = OpenDatabase(2, 0, str2 & strDat, False, False, ";PWD=DATA_DB_PASSWORD;")
                                                            blnErr = False
                                                        Catch ex As Exception
                                                            blnErr = True
                                                        End Try
                                                        ' When none of the five passwords opens the file,
                                                        ' strKey stays empty and the file is skipped with no
                                                        ' progress step.
                                                        If blnErr Then
                                                            Err.Clear()
                                                        Else
                                                            ' For a data file, only the exact key 設計書 is looked
                                                            ' up in table data, through index Key00.
                                                            Recordsets(4) = OpenRecordset(4, 2, "data", DAO.RecordsetTypeEnum.dbOpenTable, Nothing, 0)
                                                            Recordset_Index(4, 0) = "Key00"
                                                            Seek_Recordset(4, "=", "設計書", Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
                                                            If Recordset_NoMatch(4, False) = False Then strKey = Convert.ToString(Recordset_Field_Value(4, "A000", False))
                                                            ' 2020.02.26 追加
                                                            Close_Recordset(4)
                                                            Recordsets(4) = Nothing
                                                        End If
                                                    Else
                                                        Recordsets(4) = OpenRecordset(4, 2, "data", DAO.RecordsetTypeEnum.dbOpenTable, Nothing, 0)
                                                        Recordset_Index(4, 0) = "Key00"
                                                        ' Seek with ">" lands on the first key after "書出_"
                                                        ' in index order. Left(…, 3) then confirms the key
                                                        ' still has that three-character prefix, because the
                                                        ' next key can belong to another group. With keys
                                                        ' "書出_01" and "書出_02", the seek lands on "書出_01".
                                                        Seek_Recordset(4, ">", "書出_", Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
                                                        If Recordset_NoMatch(4, False) = False Then
                                                            If Left(Recordset_Field_Value(4, "A000", False), 3) = "書出_" Then
                                                                strKey = Convert.ToString(Recordset_Field_Value(4, "A000", False))
                                                            End If
                                                        End If
                                                        ' 2020.02.26 追加
                                                        Close_Recordset(4)
                                                        Recordsets(4) = Nothing
                                                    End If
                                                Else
                                                    Recordsets(4) = OpenRecordset(4, 2, "data", DAO.RecordsetTypeEnum.dbOpenTable, Nothing, 0)
                                                    Recordset_Index(4, 0) = "Key00"
                                                    ' A datd file tries the exact key 学習 first, then the
                                                    ' prefixes 書出_, 基礎_ and 損料_, each only while nothing
                                                    ' has been found. A 基礎_ or 損料_ hit changes strKub to
                                                    ' ksob or sonb, which the dispatch below accepts
                                                    ' without running an update.
                                                    Seek_Recordset(4, "=", "学習", Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
                                                    If Recordset_NoMatch(4, False) = False Then strKey = Convert.ToString(Recordset_Field_Value(4, "A000", False))
                                                    If Len(strKey) = 0 Then
                                                        Seek_Recordset(4, ">", "書出_", Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
                                                        If Recordset_NoMatch(4, False) = False Then
                                                            If Left(Recordset_Field_Value(4, "A000", False), 3) = "書出_" Then
                                                                strKey = Convert.ToString(Recordset_Field_Value(4, "A000", False))
                                                            End If
                                                        End If
                                                    End If
                                                    If Len(strKey) = 0 Then
                                                        Seek_Recordset(4, ">", "基礎_", Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
                                                        If Recordset_NoMatch(4, False) = False Then
                                                            If Left(Recordset_Field_Value(4, "A000", False), 3) = "基礎_" Then
                                                                strKub = "ksob"
                                                                strKey = Convert.ToString(Recordset_Field_Value(4, "A000", False))
                                                            End If
                                                        End If
                                                    End If
                                                    If Len(strKey) = 0 Then
                                                        Seek_Recordset(4, ">", "損料_", Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
                                                        If Recordset_NoMatch(4, False) = False Then
                                                            If Left(Recordset_Field_Value(4, "A000", False), 3) = "損料_" Then
                                                                strKub = "sonb"
                                                                strKey = Convert.ToString(Recordset_Field_Value(4, "A000", False))
                                                            End If
                                                        End If
                                                    End If
                                                    Close_Recordset(4)
                                                    Recordsets(4) = Nothing
                                                End If
                                            Else
                                                Recordsets(4) = OpenRecordset(4, 2, "data", DAO.RecordsetTypeEnum.dbOpenTable, Nothing, 0)
                                                Recordset_Index(4, 0) = "Key00"
                                                ' A datb file uses the same chain, starting from the
                                                ' exact key 基本_標準, with the same ksob and sonb
                                                ' switch for 基礎_ and 損料_ hits.
                                                Seek_Recordset(4, "=", "基本_標準", Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
                                                If Recordset_NoMatch(4, False) = False Then strKey = Convert.ToString(Recordset_Field_Value(4, "A000", False))
                                                If Len(strKey) = 0 Then
                                                    Seek_Recordset(4, ">", "書出_", Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
                                                    If Recordset_NoMatch(4, False) = False Then
                                                        If Left(Recordset_Field_Value(4, "A000", False), 3) = "書出_" Then
                                                            strKey = Convert.ToString(Recordset_Field_Value(4, "A000", False))
                                                        End If
                                                    End If
                                                End If
                                                If Len(strKey) = 0 Then
                                                    Seek_Recordset(4, ">", "基礎_", Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
                                                    If Recordset_NoMatch(4, False) = False Then
                                                        If Left(Recordset_Field_Value(4, "A000", False), 3) = "基礎_" Then
                                                            strKub = "ksob"
                                                            strKey = Convert.ToString(Recordset_Field_Value(4, "A000", False))
                                                        End If
                                                    End If
                                                End If
                                                If Len(strKey) = 0 Then
                                                    Seek_Recordset(4, ">", "損料_", Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
                                                    If Recordset_NoMatch(4, False) = False Then
                                                        If Left(Recordset_Field_Value(4, "A000", False), 3) = "損料_" Then
                                                            strKub = "sonb"
                                                            strKey = Convert.ToString(Recordset_Field_Value(4, "A000", False))
                                                        End If
                                                    End If
                                                End If
                                                Close_Recordset(4)
                                                Recordsets(4) = Nothing
                                            End If
                                        Else
                                            Recordsets(4) = OpenRecordset(4, 2, "data", DAO.RecordsetTypeEnum.dbOpenTable, Nothing, 0)
                                            Recordset_Index(4, 0) = "Key00"
                                            ' A datc file starts from 基本_ﾕｰｻﾞｰ. Its 基礎_ and 損料_
                                            ' hits become ksoc and sonc instead of the b forms,
                                            ' and those are also accepted without an update.
                                            Seek_Recordset(4, "=", "基本_ﾕｰｻﾞｰ", Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
                                            If Recordset_NoMatch(4, False) = False Then strKey = Convert.ToString(Recordset_Field_Value(4, "A000", False))
                                            If Len(strKey) = 0 Then
                                                Seek_Recordset(4, ">", "書出_", Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
                                                If Recordset_NoMatch(4, False) = False Then
                                                    If Left(Recordset_Field_Value(4, "A000", False), 3) = "書出_" Then
                                                        strKey = Convert.ToString(Recordset_Field_Value(4, "A000", False))
                                                    End If
                                                End If
                                            End If
                                            If Len(strKey) = 0 Then
                                                Seek_Recordset(4, ">", "基礎_", Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
                                                If Recordset_NoMatch(4, False) = False Then
                                                    If Left(Recordset_Field_Value(4, "A000", False), 3) = "基礎_" Then
                                                        strKub = "ksoc"
                                                        strKey = Convert.ToString(Recordset_Field_Value(4, "A000", False))
                                                    End If
                                                End If
                                            End If
                                            If Len(strKey) = 0 Then
                                                Seek_Recordset(4, ">", "損料_", Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
                                                If Recordset_NoMatch(4, False) = False Then
                                                    If Left(Recordset_Field_Value(4, "A000", False), 3) = "損料_" Then
                                                        strKub = "sonc"
                                                        strKey = Convert.ToString(Recordset_Field_Value(4, "A000", False))
                                                    End If
                                                End If
                                            End If
                                            Close_Recordset(4)
                                            Recordsets(4) = Nothing
                                        End If
                                        ' Connection 2 is closed before the matching update
                                        ' routine receives the full path str2 & strDat, so slot 2
                                        ' is free again for the next file.
                                        Close_Database(2)
                                        OleDbConnections(2) = Nothing
                                        ' Only a file with a key advances the bar, changes the
                                        ' label and gets its update routine.
                                        If Len(strKey) > 0 Then
                                            Select Case strKub
                                                Case "data" : frm.ProgressBar.Value = frm.ProgressBar.Value + 1
                                                    frm._Label_0.Text = "設計書 メンテナンス中 "
                                                    frm._Label_0.Refresh()
                                                    Data_Update_A_Sub(frm, str2 & strDat, "", strKey, "", intLogNo, dmyVerMDB)
                                                Case "datb" : frm.ProgressBar.Value = frm.ProgressBar.Value + 1
                                                    frm._Label_0.Text = "標準 メンテナンス中 "
                                                    frm._Label_0.Refresh()
                                                    Data_Update_B_Sub(frm, str2 & strDat, "", strKey, "", intLogNo, dmyVerMDB)
                                                Case "datc" : frm.ProgressBar.Value = frm.ProgressBar.Value + 1
                                                    frm._Label_0.Text = "ユーザー メンテナンス中 "
                                                    frm._Label_0.Refresh()
                                                    Data_Update_C_Sub(frm, str2 & strDat, "", strKey, "", intLogNo, dmyVerMDB, "")
                                                Case "datd" : frm.ProgressBar.Value = frm.ProgressBar.Value + 1
                                                    frm._Label_0.Text = "学習 メンテナンス中 "
                                                    frm._Label_0.Refresh()
                                                    Data_Update_D_Sub(frm, str2 & strDat, "", strKey, intLogNo, dmyVerMDB, "", "")
                                                Case "date" : frm.ProgressBar.Value = frm.ProgressBar.Value + 1
                                                    frm._Label_0.Text = "その他 メンテナンス中 "
                                                    frm._Label_0.Refresh()
                                                    Data_Update_E_Sub(frm, str2 & strDat, "", strKey, intLogNo, dmyVerMDB)
                                                ' These four kinds are recognised, so they skip the
                                                ' Program_Check report, but no update runs and the
                                                ' bar does not move.
                                                Case "ksob", "sonb"
                                                Case "ksoc", "sonc"
                                                Case Else
                                                    Program_Check("予期しない select 文です。[ctvmodu.bas] 3 (main) strkub = " & strKub)
                                            End Select
                                        End If
                                        ' This drops the name just handled together with its vbCr,
                                        ' so the next pass sees the following name.
                                        str1 = Mid(str1, InStr(1, str1, vbCr) + 1)
                                    Loop
                                ElseIf Len(Command()) > 1 Then
                                    ' Other arguments longer than one character use fixed columns:
                                    ' character 1 is the mode letter, 2 to 5 the kind, 6 to 8 a
                                    ' code, and 9 onward a path. "Sdatb001C:\d\x.mdb" gives the
                                    ' kind "datb", the code "001" and the path "C:\d\x.mdb".
                                    ' Shorter kinds need padding: "Ssys 001" gives "sys", while
                                    ' "Ssys001" would give "sys0".
                                    strKub = Trim(Mid(Command(), 2, 4))
                                    str1 = Trim(Mid(Command(), 6, 3))
                                    ' The code is turned into strKey by Code_Key only when it is
                                    ' non-empty.
                                    If Len(str1) <> 0 Then strKey = Code_Key(str1)
                                    strDat = Trim(Mid(Command(), 9))
                                    ' With a code, datb to date go to the per-file routines with
                                    ' the path and key, while sys, link and data use the same
                                    ' whole-set routines as without a code. Here ksob, sonb, ksoc
                                    ' and sonc have no Case, so they reach Program_Check.
                                    If Len(str1) <> 0 Then
                                        intUserVerUp = 1
                                        Select Case strKub
                                            Case "sys" : frm.ProgressBar.Value = frm.ProgressBar.Value + 1
                                                frm._Label_0.Text = "システム メンテナンス中 "
                                                frm._Label_0.Refresh()
                                                Data_Update_S(frm, intLogNo, dmyVerMDB)
                                            Case "link" : frm.ProgressBar.Value = frm.ProgressBar.Value + 1
                                                frm._Label_0.Text = "作業 メンテナンス中 "
                                                frm._Label_0.Refresh()
                                                Data_Update_L(frm, intLogNo, dmyVerMDB)
                                            Case "data" : frm.ProgressBar.Value = frm.ProgressBar.Value + 1
                                                frm._Label_0.Text = "設計書 メンテナンス中 "
                                                frm._Label_0.Refresh()
                                                Data_Update_A(frm, intLogNo, dmyVerMDB)
                                            Case "datb" : frm.ProgressBar.Value = frm.ProgressBar.Value + 1
                                                frm._Label_0.Text = "標準 メンテナンス中 "
                                                frm._Label_0.Refresh()
                                                Data_Update_B_Sub(frm, strDat, "", strKey, "", intLogNo, dmyVerMDB)
                                            Case "datc" : frm.ProgressBar.Value = frm.ProgressBar.Value + 1
                                                frm._Label_0.Text = "ユーザー メンテナンス中 "
                                                frm._Label_0.Refresh()
                                                Data_Update_C_Sub(frm, strDat, "", strKey, "", intLogNo, dmyVerMDB, "")
                                            Case "datd" : frm.ProgressBar.Value = frm.ProgressBar.Value + 1
                                                frm._Label_0.Text = "学習 メンテナンス中 "
                                                frm._Label_0.Refresh()
                                                Data_Update_D_Sub(frm, strDat, "", strKey, intLogNo, dmyVerMDB, "", "")
                                            Case "date" : frm.ProgressBar.Value = frm.ProgressBar.Value + 1
                                                frm._Label_0.Text = "その他 メンテナンス中 "
                                                frm._Label_0.Refresh()
                                                Data_Update_E_Sub(frm, strDat, "", strKey, intLogNo, dmyVerMDB)
                                            Case Else
                                                Program_Check("予期しない select 文です。[ctvmodu.bas] 4 (main) strkub = " & strKub)
                                        End Select
                                    Else
                                        ' Without a code, each kind uses its whole-set routine.
                                        ' Data_Update_B runs only with False here, unlike the
                                        ' run-all path, which runs it with both values.
                                        Select Case strKub
                                            Case "sys" : frm.ProgressBar.Value = frm.ProgressBar.Value + 1
                                                frm._Label_0.Text = "システム メンテナンス中 "
                                                frm._Label_0.Refresh()
                                                Data_Update_S(frm, intLogNo, dmyVerMDB)
                                            Case "link" : frm.ProgressBar.Value = frm.ProgressBar.Value + 1
                                                frm._Label_0.Text = "作業 メンテナンス中 "
                                                frm._Label_0.Refresh()
                                                Data_Update_L(frm, intLogNo, dmyVerMDB)
                                            Case "data" : frm.ProgressBar.Value = frm.ProgressBar.Value + 1
                                                frm._Label_0.Text = "設計書 メンテナンス中 "
                                                frm._Label_0.Refresh()
                                                Data_Update_A(frm, intLogNo, dmyVerMDB)
                                            Case "datb" : frm.ProgressBar.Value = frm.ProgressBar.Value + 1
                                                frm._Label_0.Text = "標準 メンテナンス中 "
                                                frm._Label_0.Refresh()
                                                Data_Update_B(frm, intLogNo, dmyVerMDB, False)
                                            Case "ksob", "sonb"
                                            Case "datc" : frm.ProgressBar.Value = frm.ProgressBar.Value + 1
                                                frm._Label_0.Text = "ユーザー メンテナンス中 "
                                                frm._Label_0.Refresh()
                                                Data_Update_C(frm, intLogNo, dmyVerMDB)
                                            Case "ksoc", "sonc"
                                            Case "datd" : frm.ProgressBar.Value = frm.ProgressBar.Value + 1
                                                frm._Label_0.Text = "学習 メンテナンス中 "
                                                frm._Label_0.Refresh()
                                                Data_Update_D(frm, intLogNo, dmyVerMDB)
                                            Case "date" : frm.ProgressBar.Value = frm.ProgressBar.Value + 1
                                                frm._Label_0.Text = "その他 メンテナンス中 "
                                                frm._Label_0.Refresh()
                                                Data_Update_E(frm, intLogNo, dmyVerMDB)
                                            Case Else
                                                Program_Check("予期しない select 文です。[ctvmodu.bas] 5 (main) strkub = " & strKub)
                                        End Select
                                    End If
                                    frm._Label_0.Text = ""
                                    frm._Label_0.Refresh()
                                    ' An intLogNo of -1 is taken as a failed update. The mode
                                    ' letter then decides the rest: "S" shows only a success
                                    ' notice, "K" stays silent, and any other letter asks about a
                                    ' restart. The answer goes into i_err, and only Yes starts the
                                    ' program again.
                                    If intLogNo = -1 Then
                                        Beep()
                                        MessageBox.Show("データのバージョンを更新できませんでした。サポートに連絡してください。", "確認", System.Windows.Forms.MessageBoxButtons.OK, System.Windows.Forms.MessageBoxIcon.Information)
                                    ElseIf Left(Command(), 1) = "S" Then
                                        Beep()
                                        MessageBox.Show("データのバージョンを更新しました。", "確認", System.Windows.Forms.MessageBoxButtons.OK, System.Windows.Forms.MessageBoxIcon.Information)
                                    ElseIf Left(Command(), 1) <> "K" Then
                                        Beep()
                                        i_err = MsgBox("データのバージョンを更新しました。再起動しますか。", MsgBoxStyle.YesNo, "確認")
                                    End If
                                Else
                                    ' The run-all path covers no argument or any single character
                                    ' other than M, such as "U". The seven steps run in a fixed
                                    ' order, and each is skipped once intLogNo is -1, so one
                                    ' failure stops every step after it.
                                    If intLogNo <> -1 Then
                                        frm.ProgressBar.Value = frm.ProgressBar.Value + 1
                                        frm._Label_0.Text = "システム メンテナンス中 "
                                        frm._Label_0.Refresh()
                                        Data_Update_S(frm, intLogNo, dmyVerMDB)
                                    End If
                                    If intLogNo <> -1 Then
                                        frm.ProgressBar.Value = frm.ProgressBar.Value + 1
                                        frm._Label_0.Text = "作業 メンテナンス中 "
                                        frm._Label_0.Refresh()
                                        Data_Update_L(frm, intLogNo, dmyVerMDB)
                                    End If
                                    If intLogNo <> -1 Then
                                        frm.ProgressBar.Value = frm.ProgressBar.Value + 1
                                        frm._Label_0.Text = "設計書 メンテナンス中 "
                                        frm._Label_0.Refresh()
                                        Data_Update_A(frm, intLogNo, dmyVerMDB)
                                    End If
                                    If intLogNo <> -1 Then
                                        frm.ProgressBar.Value = frm.ProgressBar.Value + 1
                                        frm._Label_0.Text = "標準 メンテナンス中 "
                                        frm._Label_0.Refresh()
                                        ' Data_Update_B runs twice here, first with False and then
                                        ' with True. Both calls share one progress step.
                                        Data_Update_B(frm, intLogNo, dmyVerMDB, False)
                                        ' 2021/03/23 追加 課金予測対応
                                        Data_Update_B(frm, intLogNo, dmyVerMDB, True)
                                    End If
                                    If intLogNo <> -1 Then
                                        frm.ProgressBar.Value = frm.ProgressBar.Value + 1
                                        frm._Label_0.Text = "ユーザー メンテナンス中 "
                                        frm._Label_0.Refresh()
                                        Data_Update_C(frm, intLogNo, dmyVerMDB)
                                    End If
                                    If intLogNo <> -1 Then
                                        frm.ProgressBar.Value = frm.ProgressBar.Value + 1
                                        frm._Label_0.Text = "学習 メンテナンス中 "
                                        frm._Label_0.Refresh()
                                        Data_Update_D(frm, intLogNo, dmyVerMDB)
                                    End If
                                    If intLogNo <> -1 Then
                                        frm.ProgressBar.Value = frm.ProgressBar.Value + 1
                                        frm._Label_0.Text = "その他 メンテナンス中 "
                                        frm._Label_0.Refresh()
                                        Data_Update_E(frm, intLogNo, dmyVerMDB)
                                    End If
                                    frm._Label_0.Text = ""
                                    frm._Label_0.Refresh()
                                    ' A "U" run shows no message and leaves i_err at -1, so it
                                    ' never reaches the restart.
                                    If (Command() <> "U") Then
                                        If intLogNo = -1 Then
                                            Beep()
                                            MessageBox.Show("データのバージョンを更新できませんでした。サポートに連絡してください。", "確認", System.Windows.Forms.MessageBoxButtons.OK, System.Windows.Forms.MessageBoxIcon.Information)
                                        Else
                                            Beep()
                                            i_err = MsgBox("データのバージョンを更新しました。再起動しますか。", MsgBoxStyle.YesNo, "確認")
                                        End If
                                    End If
                                End If
                            Else
                                AddLog(0, intLogNo, dmyVerMDB, "", "", "", 1, "プロテクトファイルが不正です。", "")
                            End If

                            ' The log recordset and CTS.MDB are closed only after all updates and
                            ' messages, and before the restart decision.
                            Close_Recordset(0)
                            Recordsets(0) = Nothing
                            Close_Database(0)
                            OleDbConnections(0) = Nothing
                            ' Only a "U" run deletes CTV.LOG from App_Path, and only if the file
                            ' exists.
                            If Command() = "U" Then
                                If FileExist(App_Path & "CTV.LOG") Then DeleteFile(App_Path & "CTV.LOG")
                            End If

                        Else
                            Beep()
                            MessageBox.Show(Fname & " がありません。メンテナンスの確認してください。", "確認", System.Windows.Forms.MessageBoxButtons.OK, System.Windows.Forms.MessageBoxIcon.Information)
                        End If
                        ' The closing step, the hidden bar and the closed form apply both when
                        ' CTS.MDB was found and when it was missing; in the missing case the bar
                        ' ends at 3 of 10.
                        frm.ProgressBar.Value = frm.ProgressBar.Value + 1
                        frm.ProgressBar.Visible = (False)
                        frm.Close() : frm = Nothing
                        Cursor.Current = Cursors.Default
                    Else
                        Beep()
                        MessageBox.Show("システムのセットアップを確認してください。" & str1, "確認", System.Windows.Forms.MessageBoxButtons.OK, System.Windows.Forms.MessageBoxIcon.Information)
                    End If
                Else
                    Beep()
                    MessageBox.Show("プロテクト装置が不正です。", "確認", System.Windows.Forms.MessageBoxButtons.OK, System.Windows.Forms.MessageBoxIcon.Information)
                End If
            End With

            ' vbYes comes only from one of the MsgBox calls above, so -1 from the protection check
            ' cannot trigger a restart. Divisions 6, 10 and 19 start IH.Sekisan.EXE from App_Path,
            ' and every other division starts CT.EXE.
            If i_err = vbYes Then
                Select Case ProcessDivision
                    Case 6, 10
                        Shell(App_Path & "IH.Sekisan.EXE", AppWinStyle.NormalFocus)
                    Case 19
                        Shell(App_Path & "IH.Sekisan.EXE", AppWinStyle.NormalFocus)
                    Case Else
                        Shell(App_Path & "CT.EXE", AppWinStyle.NormalFocus)
                End Select
            End If
            ' The flag is written after every run that ends without an exception, including runs
            ' where protection failed or files were missing. It goes under "CT" & SystemId, not
            ' Registry_Name.
            SaveSetting("CT" & SystemId, "mainte", "Mainte.verflg", "1")
        Catch ex As Exception
            ' Conversion errors, failed opens outside the per-file Try blocks, and the plain
            ' Exceptions thrown after AddNew_Recordset or Update_Recordset all end here with one
            ' message, and the Mainte.verflg flag is not written.
            Beep()
            MessageBox.Show(ex.Message & " エラーが発生しました。", "確認", System.Windows.Forms.MessageBoxButtons.OK, System.Windows.Forms.MessageBoxIcon.Information)
        End Try

    End Sub


End Module
