' Collects the application's global constants and shared state and routes all DAO database work
' through one shared DaoAccess object. Databases and recordsets are addressed by integer slot
' numbers: a database is opened into a slot, a recordset is opened into its own slot against a
' database slot, and the move, seek, edit, field and update wrappers then take only the recordset
' slot. Field values are normalized by the first letter of the field name, both when read and when
' written. Failures come back in three styles depending on the wrapper: an exception, a message
' box with a Boolean or Nothing result, or an Erc/Msg pair passed by reference. Two helpers at the
' end read and write string values in the Windows registry.
Option Explicit On
Imports DAO = ctV.globDAO
Imports ctV.LibDB
Public Module GlobB
    Public Const Id = "CT" ' アプリケーションID
    ''' <summary>
    ''' USERN and USERP are passed as the user name and password, together with MdwName, on every
    ''' DaoAccess.OpenDatabase call made by OpenDatabase below.
    ''' </summary>
    Public Const USERN = "CTﾕｰｻﾞｰ"           ' 一般ユーザー
    Public Const USERP = "<USER_PASSWORD>"           ' 一般ユーザーパスワード
    Public Const IdPassword = "<ID_PASSWORD>" ' 参照ＩＤ
    Public Const SYSP = "<SYS_PASSWORD>"
    Public Const LINKP = "<LINK_PASSWORD>"
    Public Const LOCKP = "<LOCK_PASSWORD>"
    'DB用の定数文字
    Public Const DATAP = "<DATA_A_PASSWORD>"
    Public Const DATBP = "<DATA_B_PASSWORD>"
    Public Const DATCP = "<DATA_C_PASSWORD>"
    Public Const DATDP = "<DATA_D_PASSWORD>"
    Public Const DATEP = "<DATA_E_PASSWORD>"
    Public Const DataFPassword = "<DATA_F_PASSWORD>"
    Public Const WORKP = "<WORK_PASSWORD>" ' ﾜｰｸｽﾍﾟｰｽ用ﾊﾟｽﾜｰﾄﾞ
    Public Const UpdatePassword = "<UPDATE_PASSWORD>" ' 産廃アップロード用パスワード
    '-----------------------------------------------
    ' 変数宣言
    '-----------------------------------------------
    Public ProductId As String = "" 'プログラムＩＤ
    Public SystemId As String = ""
    Public ProductCode2 As String = "" 'プロジェクトＩＤ
    Public App_Path As String = ""
    Public Act_Path As String = ""

    ''' <summary>
    ''' All wrappers in this module delegate to this single instance, so a slot opened through one
    ''' wrapper can be used by every other wrapper.
    ''' </summary>
    Public DaoAccess As DAOAccess = New DAOAccess
    ''' <summary>
    ''' Both arrays have 257 entries, indexed 0 through 256.
    ''' </summary>
    Public OleDbConnections(0 To 256) As System.Data.OleDb.OleDbConnection
    Public Recordsets(0 To 256) As DAO.Recordset
    ''' <summary>
    ''' Read on each OpenDatabase call, so a change affects only databases opened after it.
    ''' </summary>
    Public MdwName As String = ""    ' workspace  ID
    Public strNum As String = ""    '連番

    Public gintPro As Integer = 0
    Public gintDownLoad As Integer = 0
    Public gintManifest As Integer = 0
    Public gintStart As Integer = 0
    'この変数は各メニューで初期化してください。
    Public gh2Sekisan_Kihon As H2.Sekisan.VB6_Kihon = New H2.Sekisan.VB6_Kihon
    '通信関連
    Public gintProtocol As Integer = 0
    Public gintServerName As Integer = 0
    Public gstrIPAddress As String = ""
    ''' <summary>
    ''' データベースの格納領域とデータベースの初期化をするためのコード
    ''' </summary>
    Public Function OpenDatabase(ByVal intDatabase As Integer, ByVal intWorkspace As Integer, ByVal strDatabase As String, _
   Optional ByVal objOptions As Boolean = False, _
   Optional ByVal objReadOnly As Boolean = False, _
   Optional ByVal objConnect As String = Nothing) As Data.OleDb.OleDbConnection
        Try
            ' A False result becomes an exception whose message starts with the database path, and
            ' the Catch rethrows it unchanged, so a failed open always reaches the caller as an
            ' exception.
            If Not DaoAccess.OpenDatabase(intDatabase, intWorkspace, strDatabase, objOptions, objReadOnly, objConnect, MdwName, USERN, USERP) Then
                Throw New Exception(strDatabase & " OpenDatabase できません。")
            End If
        Catch ex As Exception
            Throw
        End Try
        ' Nothing is returned on success as well, so callers refer to the opened database through
        ' intDatabase in the other wrappers.
        Return Nothing
    End Function 'OpenDatabase()
    Public Sub Close_Database(ByVal intDatabase As Integer)
        Try
            ' A failure while closing does not reach the caller.
            DaoAccess.Close_Database(intDatabase)
        Catch ex As Exception

        End Try
    End Sub
    Public Sub Delete_Recordset(ByVal intRecordset As Integer, _
       Optional ByRef Erc As Integer = 0, _
       Optional ByVal Dsp As Integer = 0, _
       Optional ByRef Msg As String = "")
        Try
            ' Erc keeps the first error code seen and Msg appends each description, so one pair of
            ' variables passed through several calls keeps the earliest code and all the texts; a
            ' nonzero Dsp also beeps and shows the accumulated text.
            DaoAccess.Delete_Recordset(intRecordset)
        Catch ex As Exception
            If Erc = 0 Then Erc = Err.Number
            Msg = Msg & Err.Description
            If Dsp <> 0 Then
                Beep()
                MsgBox(Msg, MsgBoxStyle.Critical Or MsgBoxStyle.MsgBoxHelp, "確認")
            End If
        End Try
    End Sub
    Public Sub Delete_Fields(ByVal intDataBase As Integer, ByVal strTable As String, ByVal strField As String)
        Try
            DaoAccess.Delete_Fields(intDataBase, strTable, strField)
        Catch ex As Exception

        End Try
    End Sub
    Public Sub Delete_Indexes(ByVal intDataBase As Integer, ByVal strTable As String, ByVal strIndex As String)
        Try
            ' Unlike Delete_Fields and Delete_TableDef, a failure here is rethrown to the caller.
            DaoAccess.Delete_Indexes(intDataBase, strTable, strIndex)
        Catch ex As Exception
            Throw
        End Try
    End Sub
    Public ReadOnly Property Database_TableDefs(ByVal intDatabase As Integer) As List(Of Models.dbTableDef)
        Get
            ' No error handling here, so any exception from DaoAccess reaches the caller.
            Return DaoAccess.Database_TableDefs(intDatabase)
        End Get
    End Property
    Public Sub Delete_TableDef(ByVal intDatabase As Integer, ByVal strTable As String)
        Try
            DaoAccess.Delete_TableDef(intDatabase, strTable)
        Catch ex As Exception

        End Try
    End Sub
    Public Function OpenRecordset(ByVal intRecordset As Integer, ByVal intDatabase As Integer, ByVal strRecordset As String, _
       Optional ByVal objType As DAO.RecordsetTypeEnum = Nothing, _
       Optional ByVal objOptions As Object = Nothing, _
       Optional ByVal objLockEdit As Integer = Nothing) As DAO.Recordset

        ' A failure is shown in a message box and not thrown; Nothing is returned either way, and
        ' the recordset is later addressed by intRecordset.
        If Not DaoAccess.OpenRecordset(intRecordset, intDatabase, strRecordset, objType, objOptions, objLockEdit) Then
            MessageBox.Show(strRecordset & " OpenRecordset できません。", "確認", MessageBoxButtons.OK)
        End If
        Return Nothing
    End Function


    Public Sub Close_Recordset(ByVal intRecordset As Integer)
        DaoAccess.Close_Recordset(intRecordset)
    End Sub
    Public Sub CompactDatabase(ByVal file1 As String, ByVal file2 As String, _
          ByVal dstLocale As Object, ByVal dstOption As Object, _
          ByVal srcLocale As Object)
        Try
            DaoAccess.CompactDatabase(file1, file2, dstLocale, dstOption, srcLocale)
        Catch ex As Exception

        End Try
    End Sub
    Public Property Recordset_Fields_Size(ByVal intRecordset As Integer, strField As String) As Integer
        Get
            Return DaoAccess.Recordset_Fields_Size(intRecordset, strField)
        End Get
        Set(value As Integer)
            Exit Property
        End Set
    End Property
    Public Property Recordset_Field_Value(ByVal intRecordset As Integer, strField As String, Optional ByVal blnSQL_DataSet As Boolean = False) As Object
        Get

            ' DBNull is turned into "" only for fields whose names start with A, E or M; for other
            ' prefixes DBNull is returned as is. For example, a null in field "I1" comes back as
            ' DBNull, and SNull is the wrapper that turns it into 0.
            Dim val As Object = DaoAccess.Recordset_Field_GetValue(intRecordset, strField)
            If IsDBNull(val) Then
                If strField.StartsWith("A") Or strField.StartsWith("E") Or strField.StartsWith("M") Then
                    val = ""
                End If
            End If
            Return val
        End Get
        Set(value As Object)
            ' Any failure during normalizing or storing reaches the caller, so a write that did
            ' not happen is not taken for one that did.
            Try
                ' The prefix test is case-sensitive, so a field named "aX" falls to Case Else and
                ' is stored unchanged, as does an empty field name.
                Select Case Left$(strField, 1)
                    Case "A", "M"
                        ' Nothing has length 0 here, so it is stored as "" rather than null;
                        ' DBNull is left as is.
                        If Not IsDBNull(value) AndAlso Len(value) = 0 Then
                            value = ""
                        End If
                    Case "I", "L", "C", "S"
                        ' For these prefixes only Nothing is changed, to DBNull; numbers, text and
                        ' DBNull all pass through unchanged.
                        If value Is Nothing Then
                            value = DBNull.Value
                        Else
                            If value Is DBNull.Value Then
                            ElseIf IsNumeric(value) Then
                            Else

                            End If
                        End If
                    Case "B"
                        ' Nothing and any non-numeric value become DBNull; for example "abc" is
                        ' stored as null while "12" is passed on unchanged as text.
                        If value Is Nothing Then
                            value = DBNull.Value
                        Else
                            If IsNumeric(value) Then
                            Else
                                value = DBNull.Value
                            End If
                        End If
                    Case "D"
                        If value Is Nothing Then
                            value = DBNull.Value
                        Else
                            If value Is DBNull.Value Then
                            Else
                                ' A value that is already a date is stored as is. A number is
                                ' a date serial number (45000 is 2023/03/15). Any other text
                                ' becomes Date.MinValue instead of null.
                                If IsDate(value) = True Then
                                Else
                                    If IsNumeric(value) Then
                                        value = Date.FromOADate(CDbl(value))
                                    Else
                                        value = Date.MinValue
                                    End If
                                End If
                            End If
                        End If
                    ' Nothing becomes DBNull; the empty Select leaves every other value unchanged.
                    Case "E"
                        If value Is Nothing Then
                            value = DBNull.Value
                        Else
                            Select Case value
                            End Select
                        End If
                    Case Else
                End Select
                ' The normalized value is written here, and any failure from the write is rethrown
                ' by the Catch below.
                DaoAccess.Recordset_Field_SetValue(intRecordset, strField, value)
            Catch ex As Exception
                Throw
            End Try
        End Set
    End Property
    Public Property Recordset_Index(ByVal intRecordset As Integer, _
      Optional ByVal intIndexField As Integer = 0) As String
        Get
            ' intIndexField takes no part in getting or setting the index.
            Return DaoAccess.Recordset_Index(intRecordset)
        End Get
        Set(value As String)
            DaoAccess.Recordset_Index(intRecordset) = value
        End Set
    End Property
    Public ReadOnly Property Recordset_EOF(ByVal intRecordset As Integer) As Boolean
        Get
            Recordset_EOF = DaoAccess.Recordset_EOF(intRecordset)
        End Get
    End Property
    Public ReadOnly Property Recordset_NoMatch(ByVal intRecordset As Integer, _
       Optional ByVal SQL_Dataset As Boolean = False) As Boolean
        Get
            Return DaoAccess.Recordset_NoMatch(intRecordset)
        End Get
    End Property
    ''' <summary>
    ''' The result is True when the move failed and False when it succeeded.
    ''' </summary>
    Public Function MoveFirst_Recordset(ByVal intRecordset As Integer) As Boolean
        Dim bret As Boolean = False
        Try
            DaoAccess.MoveFirst_Recordset(intRecordset)
        Catch ex As Exception
            bret = True
        End Try
        Return bret
    End Function
    Public Sub MoveNext_Recordset(ByVal intRecordset As Integer)
        DaoAccess.MoveNext_Recordset(intRecordset)
    End Sub
    ''' <summary>
    ''' As with MoveFirst_Recordset, True means the move threw.
    ''' </summary>
    Public Function MoveLast_Recordset(ByVal intRecordset As Integer) As Boolean
        Dim bret As Boolean = False
        Try
            DaoAccess.MoveLast_Recordset(intRecordset)
        Catch ex As Exception
            bret = True
        End Try
        Return bret
    End Function
    Public Sub AddNew_Recordset(ByVal intRecordset As Integer, _
       Optional ByRef Erc As Integer = 0, _
       Optional ByVal Dsp As Integer = 0, _
       Optional ByRef Msg As String = "")
        Try
            ' Uses the same Erc/Msg/Dsp handling as Delete_Recordset.
            DaoAccess.AddNew_Recordset(intRecordset)
        Catch ex As Exception
            If Erc = 0 Then Erc = Err.Number
            Msg = Msg & Err.Description
            If Dsp <> 0 Then
                Beep()
                MsgBox(Msg, MsgBoxStyle.Critical Or MsgBoxStyle.MsgBoxHelp, "確認")
            End If
        End Try
    End Sub
    Public Sub Edit_Recordset(ByVal intRecordset As Integer, _
       Optional ByRef Erc As Integer = 0, _
       Optional ByVal Dsp As Integer = 0, _
       Optional ByRef Msg As String = "")
        Try
            ' Uses the same Erc/Msg/Dsp handling as Delete_Recordset.
            DaoAccess.Edit_Recordset(intRecordset)
        Catch ex As Exception
            If Erc = 0 Then Erc = Err.Number
            Msg = Msg & Err.Description
            If Dsp <> 0 Then
                Beep()
                MsgBox(Msg, MsgBoxStyle.Critical Or MsgBoxStyle.MsgBoxHelp, "確認")
            End If
        End Try
    End Sub
    Public ReadOnly Property Recordset_Updatable(ByVal intRecordset As Integer) As Boolean
        Get
            Recordset_Updatable = DaoAccess.Recordset_Updatable(intRecordset)
        End Get
    End Property
    Public Sub Update_Recordset(ByVal intRecordset As Integer, _
      Optional ByRef Erc As Integer = 0, _
      Optional ByVal Dsp As Integer = 0, _
      Optional ByRef Msg As String = "")
        Try
            ' When the recordset is not updatable, Erc is set to -1 without a message, even if Dsp
            ' is nonzero, and Msg is left as it was; only an exception goes through the message
            ' path.
            If DaoAccess.Recordset_Updatable(intRecordset) = True Then
                DaoAccess.Update_Recordset(intRecordset, 1, False)
            Else
                Erc = -1
            End If
        Catch ex As Exception
            If Erc = 0 Then Erc = Err.Number
            Msg = Msg + Err.Description
            If Dsp <> 0 Then
                Beep()
                MsgBox(Msg, MsgBoxStyle.Critical Or MsgBoxStyle.MsgBoxHelp, "確認")
            End If
        End Try
    End Sub
    Public Sub CancelUpdate_Recordset(ByVal intRecordset As Integer, _
      Optional ByRef Erc As Integer = 0, _
      Optional ByVal Dsp As Integer = 0, _
      Optional ByRef Msg As String = "")

    End Sub
    ''' <summary>
    ''' The result type is Object and the value is Nothing in every path; a failure is reported only
    ''' by the message box.
    ''' </summary>
    Public Function CreateDatabase(ByVal intDatabase As Integer, ByVal intWorkspace As Integer, ByVal strDatabase As String, _
    ByVal strConnect As String, Optional ByVal objOption As Object = Nothing)
        If Not DaoAccess.CreateDatabase(intDatabase, intWorkspace, strDatabase, strConnect, objOption) Then
            MessageBox.Show(strDatabase & " CreateDatabase できません。", "確認", MessageBoxButtons.OK)
        End If
        Return Nothing
    End Function 'CreateDatabase()
    ''' <summary>
    ''' True when the query ran without an exception and False on any exception.
    ''' </summary>
    Public Function Execute_Database(ByVal intDatabase As Integer, ByRef strQuery As String, _
    Optional ByVal objOptions As Object = Nothing) As Boolean
        Try
            DaoAccess.Execute_Database(intDatabase, strQuery, objOptions)
            Execute_Database = True
        Catch ex As Exception
            Execute_Database = False
        End Try

    End Function
    Public Function CreateField(ByVal strField As String, _
       Optional ByVal objType As Object = Nothing, _
       Optional ByVal objSize As Object = Nothing) As DAO.Field
        Return DaoAccess.CreateField(strField, objType, objSize)
    End Function
    Public Function CreateIndex(ByVal strIndex As String) As DAO.Index
        Return DaoAccess.CreateIndex(strIndex)
    End Function
    Public Function CreateIndex_CopyFrom(ByVal intDatabase As Integer, ByVal strTable As String, _
           ByVal intFromDatabase As Integer, ByVal strFromTable As String) As Boolean
        Dim ret As Boolean = False
        ' The result is True on success; on failure a message naming the target table is shown and
        ' False is returned.
        If DaoAccess.CreateIndex_CopyFrom(intDatabase, strTable, intFromDatabase, strFromTable) Then
            ret = True
        Else
            MessageBox.Show(strTable & " CreateIndex_CopyFrom できません。", "確認", MessageBoxButtons.OK)
        End If
        Return ret
    End Function
    Public Function CreateTableDef_CopyFrom(ByVal intDatabase As Integer, ByVal strTable As String, _
     ByVal intFromDatabase As Integer, ByVal strFromTable As String) As Boolean
        Dim ret As Boolean = False
        ' Same pattern as CreateIndex_CopyFrom: True on success, otherwise a message naming the
        ' target table and False.
        If DaoAccess.CreateTableDef_CopyFrom(intDatabase, strTable, intFromDatabase, strFromTable) Then
            ret = True
        Else
            MessageBox.Show(strTable & " CreateTableDef_CopyFrom できません。", "確認", MessageBoxButtons.OK)
        End If
        Return ret
    End Function
    Public Sub SetTableDef(ByVal intDatabase As Integer, ByVal strTable As String)
        DaoAccess.SetTableDef(intDatabase, strTable)
    End Sub
    Public ReadOnly Property Database_Containers(ByVal intDatabase As Integer) As DAO.Containers
        Get
            Return DaoAccess.Database_Containers(intDatabase)
        End Get
    End Property
    Public Sub Seek_Recordset(ByVal intRecordset As Integer, _
       ByVal strComparison As String, _
       ByVal objKey1 As Object, _
       Optional ByVal objKey2 As Object = Nothing, _
       Optional ByVal objKey3 As Object = Nothing, _
       Optional ByVal objKey4 As Object = Nothing, _
       Optional ByVal objKey5 As Object = Nothing, _
       Optional ByVal objKey6 As Object = Nothing, _
       Optional ByVal objKey7 As Object = Nothing, _
       Optional ByVal objKey8 As Object = Nothing, _
       Optional ByVal objKey9 As Object = Nothing, _
       Optional ByVal objKey10 As Object = Nothing, _
       Optional ByVal objKey11 As Object = Nothing, _
       Optional ByVal objKey12 As Object = Nothing, _
       Optional ByVal objKey13 As Object = Nothing)
        ' Keys the caller leaves out are passed on as Nothing, so up to 13 key values can be given
        ' in order.
        DaoAccess.Seek_Recordset(intRecordset, strComparison, objKey1, objKey2, objKey3, objKey4, objKey5, objKey6, objKey7, objKey8, objKey9, objKey10, objKey11, objKey12, objKey13)
    End Sub
    ''' <summary>
    ''' Reads a field through Recordset_Field_Value and replaces a null with a default chosen by the
    ''' field name's first letter, so callers get a usable value in place of DBNull.
    ''' </summary>
    Public Function SNull(ByVal Index As Integer, ByVal txt As String) As Object
        Dim RetV As Object
        Try
            RetV = Recordset_Field_Value(Index, txt)
            If IsDBNull(RetV) Then
                Select Case Left$(txt, 1)
                    Case "A", "E", "M"
                        SNull = ""
                    Case "B", "C", "I", "L", "S", "O"
                        SNull = 0
                    Case "D"
                        ' A null date field yields today's date as text in yyyy/MM/dd form, not as
                        ' a Date value.
                        SNull = Today.ToString("yyyy/MM/dd")
                    Case "Y"
                        SNull = 0
                    Case Else
                        ' For an unlisted prefix, a message is shown and the function returns
                        ' Nothing because SNull is never assigned.
                        Program_Check("予期しない select 文です。[ctuglob.bas] 1 (snull) left$(txt, 1) = " & Left$(txt, 1))
                End Select
            Else
                SNull = RetV
            End If
        Catch ex As Exception
            ' Any exception while reading is shown with its description, and Nothing is returned.
            Beep()
            MsgBox(Err.Description, MsgBoxStyle.Critical Or MsgBoxStyle.MsgBoxHelp, "確認")
            SNull = Nothing
        End Try
    End Function 'SNull()

    ''' <summary>
    ''' Beeps and shows strText in an exclamation message box captioned 確認.
    ''' </summary>
    Public Sub Program_Check(ByVal strText As String)
        Beep()
        MessageBox.Show(strText, "確認", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
    End Sub
    ''' <summary>
    ''' RegGetValue and RegSetValue use the member name from ToString as the root key text. For
    ''' example, HKEY_CURRENT_USER with the subkey "Software\App" gives the key path
    ''' "HKEY_CURRENT_USER\Software\App".
    ''' </summary>
    Public Enum hKeyConstants As Integer
        HKEY_CLASSES_ROOT = &H80000000
        HKEY_CURRENT_USER = &H80000001
        HKEY_LOCAL_MACHINE = &H80000002
        HKEY_USERS = &H80000003
        HKEY_PERFORMANCE_DATA = &H80000004
        HKEY_CURRENT_CONFIG = &H80000005
        HKEY_DYN_DATA = &H80000006
    End Enum
    ''' <summary>
    ''' REG_DWORD and REG_DWORD_LITTLE_ENDIAN share the value 4.
    ''' </summary>
    Public Enum RegTypeConstants As Integer
        REG_NONE = (0)
        REG_SZ = (1)
        REG_EXPAND_SZ = (2)
        REG_BINARY = (3)
        REG_DWORD = (4)
        REG_DWORD_LITTLE_ENDIAN = (4)
        REG_DWORD_BIG_ENDIAN = (5)
        REG_LINK = (6)
        REG_MULTI_SZ = (7)
        REG_RESOURCE_LIST = (8)
    End Enum
    Private Declare Function SHGetValue Lib "SHLWAPI.DLL" Alias "SHGetValueA" (ByVal hKey As Integer, ByVal pszSubKey As String, ByVal pszValue As String, ByRef pdwType As Integer, ByRef pvData As Object, ByRef pcbData As Integer) As Integer
    Private Declare Function SHSetValue Lib "SHLWAPI.DLL" Alias "SHSetValueA" (ByVal hKey As Integer, ByVal pszSubKey As String, ByVal pszValue As String, ByVal dwType As Integer, ByRef pvData As Object, ByVal cbData As Integer) As Integer
    Public Property SystemDB() As String
        Get
            ' Get and Set both pass straight through to DaoAccess.SystemDB.
            Return DaoAccess.SystemDB
        End Get
        Set(ByVal Value As String)
            DaoAccess.SystemDB = Value
        End Set
    End Property
    Public Function RegGetValue(lnghInKey As hKeyConstants,
                                strSubKey As String,
                                strValName As String,
                                lngType As RegTypeConstants,
                                varDefault As String) As String

        Try
            ' Registry.GetValue returns Nothing when the key does not exist and "" when the key
            ' exists but the value does not. A stored value that is not a String makes DirectCast
            ' throw, and the error is then shown in a message box.
            Return DirectCast(Microsoft.Win32.Registry.GetValue(lnghInKey.ToString & "\" & strSubKey, strValName, ""), String)
        Catch ex As Exception
            MessageBox.Show(ex.ToString)
        End Try
    End Function

    Public Function RegSetValue(lnghInKey As hKeyConstants,
                                strSubKey As String,
                                strValName As String,
                                lngType As RegTypeConstants,
                                varValue As String) As Boolean

        Try
            ' Registry.SetValue creates the key if it is missing and stores a String as a string
            ' value. On success the result is True; after an exception the message box is shown
            ' and the function ends with its default result, False.
            Microsoft.Win32.Registry.SetValue(lnghInKey.ToString & "\" & strSubKey, strValName, varValue)
            Return True
        Catch ex As Exception
            MessageBox.Show(ex.ToString)
        End Try
    End Function

End Module
