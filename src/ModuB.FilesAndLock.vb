' Gathers file helpers, a named lock kept in the Lock table, and parsing of name=value memo
' strings. Process_Lock writes the name plus LockHolder into M010 with a conditional UPDATE, then
' reads the row back through Recordsets slot 1 to see who holds it. Process_UnLock clears M010
' only where it matches, then checks it is empty. C000GetMem reads and C000PutMem adds, replaces
' or removes one entry of a delimited memo.
Partial Public Module ModuB

    ''' <summary>
    ''' Runs one Scripting.FileSystemObject operation chosen by strMode through late binding. Action
    ''' modes return 0; FileExists and FolderExists convert the Boolean to Integer, so True gives -1
    ''' and False 0; Name, ParentFolder and Path return results through the ByRef strings.
    ''' </summary>
    Public Function FileSystemObject(ByVal strMode As String, ByRef strFile1 As String, ByRef strFile2 As String) As Integer
        Dim IDX As Integer = 0
        Dim wfso As Object = Nothing
        Dim wfile As Object = Nothing
        Try
            wfso = CreateObject("Scripting.FileSystemObject")
            Select Case strMode
                Case "CopyFile"
                    wfso.CopyFile(strFile1, strFile2)
                Case "CreateFolder"
                    wfso.CreateFolder(strFile1)
                Case "DeleteFile"
                    wfso.DeleteFile(strFile1, True)
                Case "FileExists"
                    IDX = wfso.FileExists(strFile1)
                Case "FolderExists"
                    IDX = wfso.FolderExists(strFile1)
                Case "MoveFile"
                    wfso.MoveFile(strFile1, strFile2)
                Case "Name"
                    wfile = wfso.GetFile(strFile1)
                    strFile2 = Convert.ToString(wfile.Name)
                Case "ParentFolder"
                    wfile = wfso.GetFile(strFile1)
                    strFile2 = Convert.ToString(wfile.ParentFolder)
                Case "Path"
                    wfile = wfso.GetFile(strFile1)
                    ' Path mode overwrites strFile1: for work.txt in folder D:\data it becomes
                    ' D:\data and strFile2 becomes work.txt.
                    strFile1 = Convert.ToString(wfile.ParentFolder)
                    strFile2 = Convert.ToString(wfile.Name)
                Case Else
                    Program_Check("予期しない select 文です。[ctvmodu.bas] 51 (filesystemobject) strmode = " & strMode)
            End Select
        Catch ex As Exception
            ' A COM failure, such as a missing file, makes the Err number the return value after a
            ' critical message box shows its description.
            IDX = Err.Number
            Beep()
            Call MsgBox(Err.Description, MsgBoxStyle.Critical +
                                     MsgBoxStyle.MsgBoxHelp, "確認")
        End Try
        Return IDX
    End Function

    ''' <summary>
    ''' What this process writes after the lock's name into Lock.M010: the machine and the process,
    ''' so that another instance taking the same lock reads back a holder that is not its own.
    ''' </summary>
    Private ReadOnly LockHolder As String = "," & Environment.MachineName & "," & Process.GetCurrentProcess().Id

    '''---------------------------------------------------------------------------------------
    ''' <summary>
    '''     Process_Lock --- 処理名でロックを取得する </summary>
    '''---------------------------------------------------------------------------------------
    Public Function Process_Lock(ByVal ProcessName As String) As Boolean
        ' Only one caller can claim the lock because the UPDATE sets M010 only while it is Null.
        ' The read-back then confirms who holds it: the name followed by this process's
        ' LockHolder. Returns False if the row is missing, is held under another name or by
        ' another instance, or any step throws. When cDEBUG is not 0 the body is compiled out
        ' and the result is always False.
        Dim rtn As Boolean = False
        Dim SQL As String = ""

#If cDEBUG = 0 Then  ''' デバック時にはチェックを無効

        Try
            ' Single quotes are doubled so a name containing one stays inside the SQL literals;
            ' the stored value is treated the same way.
            Dim sqlName As String = Replace(ProcessName, "'", "''")
            SQL = "UPDATE Lock SET Lock.M010 = '" & Replace(ProcessName & LockHolder, "'", "''") & "' WHERE" &
                " (((Lock.A000)='" & sqlName & "')" &
                " AND ((Lock.A001)='" & sqlName & "')" &
                " AND ((Lock.A002)='" & sqlName & "')" &
                " AND ((Lock.A003)='" & sqlName & "')" &
                " AND ((Lock.M010) Is Null));"
            ' With dbFailOnError a failed update raises an error that the Catch turns into False;
            ' an UPDATE matching no row is not an error, so the read-back decides.
            Call Execute_Database(1, SQL, DAO.RecordsetOptionEnum.dbFailOnError)

            ' Seeks on index Key00 with the name in all four key parts, the same row the A000–A003
            ' conditions of the UPDATE select.
            Recordsets(1) = OpenRecordset(1, 1, "lock", DAO.RecordsetTypeEnum.dbOpenTable, Nothing, 0)
            Recordset_Index(1, 0) = "Key00"
            Call Seek_Recordset(1, "=", ProcessName, ProcessName, ProcessName, ProcessName, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
            If Recordset_NoMatch(1, False) = False Then
                ' Another instance under the same name holds it with its own machine and process.
                If SNull(1, "M010") = ProcessName & LockHolder Then
                    rtn = True
                Else
                    rtn = False
                End If
            Else
                rtn = False
            End If
            Call Close_Recordset(1)

            Recordsets(1) = Nothing
        Catch ex As Exception
            rtn = False
            Call Close_Recordset(1)
        End Try

#End If
        Return rtn
    End Function

    ''' <summary>
    ''' LockName defaults to ProcessName with this process's LockHolder, as Process_Lock writes it,
    ''' and is written back to the caller through ByRef.
    ''' </summary>
    Public Function Process_UnLock(ByVal ProcessName As String, Optional ByRef LockName As String = "") As Boolean
        Dim rtn As Boolean = False
        Dim SQL As String = ""

        Try
            ' A caller passing LockName can clear a lock stored under a holder value other than
            ' this process's.
            If Len(LockName) = 0 Then
                LockName = ProcessName & LockHolder
            End If
            Dim sqlName As String = Replace(ProcessName, "'", "''")
            Dim sqlLock As String = Replace(LockName, "'", "''")
            '  チェック前にロック情報をクリア
            SQL = "UPDATE Lock SET Lock.M010 = Null WHERE" &
                " (((Lock.A000)='" & sqlName & "')" &
                " AND ((Lock.A001)='" & sqlName & "')" &
                " AND ((Lock.A002)='" & sqlName & "')" &
                " AND ((Lock.A003)='" & sqlName & "')" &
                " AND ((Lock.M010)='" & sqlLock & "'));"
            ' An UPDATE that matches nothing leaves M010 as it was and raises no error.
            Call Execute_Database(1, SQL, DAO.RecordsetOptionEnum.dbFailOnError)
            Recordsets(1) = OpenRecordset(1, 1, "lock", DAO.RecordsetTypeEnum.dbOpenTable, Nothing, 0)
            Recordset_Index(1, 0) = "Key00"
            Call Seek_Recordset(1, "=", ProcessName, ProcessName, ProcessName, ProcessName, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
            If Recordset_NoMatch(1, False) = False Then
                ' True when M010 is Null or empty, so releasing a lock that was already free also
                ' returns True, while one still held under another value returns False.
                If IsDBNull(Recordset_Field_Value(1, "M010", False)) Or String.IsNullOrEmpty(Recordset_Field_Value(1, "M010", False)) Then
                    rtn = True
                Else
                    rtn = False
                End If
            Else
                rtn = False
            End If
            Call Close_Recordset(1)
            Recordsets(1) = Nothing
        Catch ex As Exception
            rtn = False
            Call Close_Recordset(1)
        End Try
        Return rtn

    End Function

    ''' <summary>
    ''' Waits for the lock file beside a database to go away. The last four characters are replaced,
    ''' so work.mdb is checked as work.ldb; each round sleeps until Timer shows a second has passed.
    ''' Returns True only when the file existed at all 60 checks, about a minute.
    ''' </summary>
    Public Function Check_ldb(ByVal strFullPath As String) As Boolean
        Dim rtn As Boolean = False
        Dim ii As Integer = 0
        Dim strldb As String = ""
        Dim t As Single = 0

        strldb = Left(strFullPath, Len(strFullPath) - 4) & ".ldb"
        Do While FileExist(strldb) = True And ii < 60
            ii += 1
            t = Timer
            Do While Timer - t < 1
                Sleep(1000)
            Loop
        Loop
        If ii >= 60 Then rtn = True
        Return rtn
    End Function

    ''' <summary>
    ''' Finds one name=value entry, leaving strData empty when absent. The name must start the memo
    ''' or follow a delimiter, so B does not match AB=. For "A=1;B=22" and name B, the memo becomes
    ''' "A=1;B=22;", ";B=" is found and strData is "22".
    ''' </summary>
    Public Sub C000GetMem(ByVal strMemo As String, ByVal strName As String, ByRef strData As String, Optional ByRef strMoji As String = Nothing)

        Try
            Dim msg As String = ""

            ' The default ";" is written back to the caller's strMoji through ByRef.
            If Len(strMoji) = 0 Then strMoji = ";"
            If Right(strMemo, Len(strMoji)) = strMoji Then
                msg = strMemo
            Else
                msg = strMemo & strMoji
            End If

            strData = ""
            If InStr(1, msg, strName & "=") = 1 Then
                msg = Mid(msg, InStr(1, msg, strName & "=") + Len(strName & "="))
                If InStr(1, msg, strMoji) > 0 Then
                    strData = Left(msg, InStr(1, msg, strMoji) - 1)
                End If
            Else
                If InStr(1, msg, strMoji & strName & "=") > 0 Then
                    msg = Mid(msg, InStr(1, msg, strMoji & strName & "=") + Len(strMoji & strName & "="))
                    If InStr(1, msg, strMoji) > 0 Then
                        strData = Left(msg, InStr(1, msg, strMoji) - 1)
                    End If
                End If
            End If
        Catch ex As Exception
            ' Errors are only logged; the caller gets no sign of the failure.
            AddLog(0, 0, 0, "", "", "", 1, "", ex.Message & ex.StackTrace)
        End Try
    End Sub

    ''' <summary>
    ''' Sets, replaces or removes one entry in place; empty strData removes it with its delimiter,
    ''' and an absent name with empty data leaves the memo unchanged. For "A=1;B=2;", setting A to 9
    ''' gives "A=9;B=2;" and clearing A gives "B=2;".
    ''' </summary>
    Public Sub C000PutMem(ByRef strMemo As String, ByVal strName As String, ByVal strData As String, Optional ByRef strMoji As String = Nothing)

        Try
            Dim msg As String = ""
            Dim Fst As String = ""
            Dim Lst As String = ""

            msg = strMemo
            If Len(strMoji) = 0 Then strMoji = ";"
            If InStr(1, msg, strName & "=") = 1 Then                        ' 先頭にある
                If Len(strData) = 0 Then
                    Fst = ""
                Else
                    ' Fst keeps the memo up to and including "name=", so the new value goes
                    ' straight after it.
                    Fst = Left(msg, InStr(1, msg, strName & "=") + Len(strName & "=") - 1)
                End If
                msg = Mid(msg, InStr(1, msg, strName & "=") + Len(strName & "="))

                If InStr(1, msg, strMoji) > 0 Then                          ' デリミタ以降あり
                    If Len(strData) = 0 Then
                        ' Skipping past the delimiter drops it with the old value on removal;
                        ' otherwise it is kept to separate the new value from the rest.
                        Lst = Mid(msg, InStr(1, msg, strMoji) + Len(strMoji))
                    Else
                        Lst = Mid(msg, InStr(1, msg, strMoji))
                    End If
                    strMemo = Fst & strData & Lst
                Else                                                        ' デリミタ以降なし
                    strMemo = Fst & strData
                    If Len(strData) <> 0 Then strMemo = strMemo & strMoji
                End If
            Else                                                            ' 先頭にない
                If InStr(1, msg, strMoji & strName & "=") > 0 Then          ' デリミタを含んでいる
                    If Len(strData) = 0 Then
                        ' On removal Fst stops at the delimiter before the name: for "A=1;B=2;"
                        ' and name B it keeps "A=1;" and the rest of the B entry is cut out.
                        Fst = Left(msg, InStr(1, msg, strMoji & strName & "="))
                    Else
                        Fst = Left(msg, InStr(1, msg, strMoji & strName & "=") + Len(strMoji & strName & "=") - 1)
                    End If
                    msg = Mid(msg, InStr(1, msg, strMoji & strName & "=") + Len(strMoji & strName & "="))

                    If InStr(1, msg, strMoji) > 0 Then
                        If Len(strData) = 0 Then
                            Lst = Mid(msg, InStr(1, msg, strMoji) + Len(strMoji))
                        Else
                            Lst = Mid(msg, InStr(1, msg, strMoji))
                        End If
                        strMemo = Fst & strData & Lst
                    Else
                        ' Fst already ends with the delimiter when the entry is removed.
                        strMemo = Fst & strData
                        If Len(strData) <> 0 Then strMemo = strMemo & strMoji
                    End If
                Else                                                        ' 含まれていない
                    If Len(msg) = 0 Then                                    ' メモが空である
                        If Len(strData) <> 0 Then
                            strMemo = strName & "=" & strData & strMoji
                        End If
                    Else
                        ' A new entry is appended, with a delimiter first when the memo does not
                        ' already end with one, and the memo ends with the delimiter afterwards.
                        If Right(msg, Len(strMoji)) = strMoji Then
                            If Len(strData) <> 0 Then
                                strMemo = msg & strName & "=" & strData & strMoji
                            End If
                        Else
                            If Len(strData) <> 0 Then
                                strMemo = msg & strMoji & strName & "=" & strData & strMoji
                            End If
                        End If
                    End If
                End If
            End If
        Catch ex As Exception
            AddLog(0, 0, 0, "", "", "", 1, "", ex.Message & ex.StackTrace)
        End Try

    End Sub

    ''' <summary>
    ''' IO.File.Copy fails by default when the target exists; any failure goes to Program_Check and
    ''' returns False instead of throwing.
    ''' </summary>
    Public Function CopyFile(ByVal sourcefileName As String, ByVal destFileName As String, Optional ByVal overwrite As Boolean = False) As Boolean
        Try
            IO.File.Copy(sourcefileName, destFileName, overwrite)
            Return True
        Catch ex As Exception
            Program_Check(ex.Message)
            Return False
        End Try
    End Function

    'データベース用
    Public Structure BugRecord
        ''' <summary>
        ''' The arrays have no declared size, so each stays Nothing until the code filling a record
        ''' allocates it.
        ''' </summary>
        Public BugDate() As Byte
        Public BugTag() As Byte
        Public BugFlag() As Byte
    End Structure

    Public Structure Ksotan
        Public KsoDate() As Byte
        Public KsoTag() As Byte
        Public KsoCode() As Byte
        Public KsoName() As Byte
        Public KsoMark() As Byte
    End Structure

    Public Structure ProtectionRecord
        Public Usr_Key As Integer
        Public UserCode() As Byte
        Public UserName() As Byte
        Public UserRight() As Byte
        Public UserProfile() As Byte
        Public UserData() As Byte
        Public UserBugs() As BugRecord
        Public Usr_Tan() As Ksotan
    End Structure

End Module
