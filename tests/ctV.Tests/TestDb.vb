Imports Mono.Data.Sqlite

''' <summary>
''' Makes the databases a test needs, in the layout of the DAO replacement (stubs/DAO.vb): SQLite
''' files whose tables use Access's type words and whose indexes are named "table.index".
''' </summary>
Module TestDb
    Public Const LogTable As String = "CREATE TABLE T000 (L000 LONG, L001 LONG, I000 LONG, D000 DATETIME, A010 TEXT(20), A011 TEXT(255), A012 TEXT(50), I001 LONG, M010 LONGTEXT, M011 LONGTEXT); CREATE UNIQUE INDEX ""T000.Key00"" ON T000 (L000, L001)"
    Public Const LockTable As String = "CREATE TABLE Lock (A000 TEXT(50), A001 TEXT(50), A002 TEXT(50), A003 TEXT(50), M010 LONGTEXT); CREATE UNIQUE INDEX ""Lock.Key00"" ON Lock (A000, A001, A002, A003); INSERT INTO Lock (A000, A001, A002, A003) VALUES ('Protectfile', 'Protectfile', 'Protectfile', 'Protectfile')"
    Public Const DataTable As String = "CREATE TABLE data (A000 TEXT(50), I000 LONG); CREATE UNIQUE INDEX ""data.Key00"" ON data (A000)"

    ''' <summary>A new empty folder, with a trailing separator.</summary>
    Function NewFolder() As String
        Dim dir As String = Path.Combine(Path.GetTempPath(), "ctv-test-" & Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(dir)
        Return dir & Path.DirectorySeparatorChar
    End Function

    Sub MakeDb(ByVal file As String, ParamArray sql As String())
        Using conn As New SqliteConnection("Data Source=" & file & ";Pooling=False")
            conn.Open()
            For Each s As String In sql
                Using cmd As SqliteCommand = conn.CreateCommand()
                    cmd.CommandText = s
                    cmd.ExecuteNonQuery()
                End Using
            Next
        End Using
    End Sub

    Function Rows(ByVal file As String, ByVal sql As String) As List(Of Object())
        Dim list As New List(Of Object())
        Using conn As New SqliteConnection("Data Source=" & file & ";Pooling=False")
            conn.Open()
            Using cmd As SqliteCommand = conn.CreateCommand()
                cmd.CommandText = sql
                Using r As SqliteDataReader = cmd.ExecuteReader()
                    While r.Read()
                        Dim v(r.FieldCount - 1) As Object
                        r.GetValues(v)
                        list.Add(v)
                    End While
                End Using
            End Using
        End Using
        Return list
    End Function

    ''' <summary>
    ''' What Main sets before the jobs: App_Path on a new folder, Act_Path on its sys folder,
    ''' and the log CTS.MDB there open in slot 0 with T000 on Key00. Returns the root folder.
    ''' </summary>
    Function StartLog() As String
        ' A rethrown error (GlobB's OpenDatabase) leaves Err set on the test thread, and FileExist
        ' reads Err.Number; a process starts with it clear.
        Err.Clear()
        Dim root As String = NewFolder()
        App_Path = root
        Act_Path = root & "sys" & Path.DirectorySeparatorChar
        Directory.CreateDirectory(Act_Path)
        strKub = "" : strDat = "" : strKey = "" : ProcessDivision = 0
        MakeDb(Act_Path & "CTS.MDB", LogTable)
        OpenDatabase(0, 0, Act_Path & "CTS.MDB", False, False, "")
        OpenRecordset(0, 0, "T000", 0, Nothing, 0)
        Recordset_Index(0, 0) = "Key00"
        Return root
    End Function

    ''' <summary>CTsys.mdb in Act_Path with the given S000 rows (A000, A011, A012 each).</summary>
    Sub MakeSys(ParamArray values As String())
        Dim sql As New List(Of String) From {"CREATE TABLE S000 (A000 TEXT(50), A011 TEXT(255), A012 TEXT(50)); CREATE UNIQUE INDEX ""S000.Key00"" ON S000 (A000, A011)"}
        For i As Integer = 0 To values.Length - 1 Step 3
            sql.Add("INSERT INTO S000 VALUES ('" & values(i) & "', '" & values(i + 1) & "', '" & values(i + 2) & "')")
        Next
        MakeDb(Act_Path & "CTsys.mdb", sql.ToArray())
    End Sub

    ''' <summary>CTV.mdb in App_Path from the shipped template text, then the test's own rows.</summary>
    Sub MakeTemplate(ParamArray sql As String())
        MakeDb(App_Path & "CTV.mdb", File.ReadAllText(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "CTV.sql")))
        MakeDb(App_Path & "CTV.mdb", sql)
    End Sub

    ''' <summary>Closes every slot the jobs use and returns the log rows as "A012|I001|M010|M011".</summary>
    Function StopLog() As List(Of String)
        For i As Integer = 0 To 4
            Close_Recordset(i)
            Close_Database(i)
        Next
        Return Rows(Act_Path & "CTS.MDB", "SELECT A012 || '|' || I001 || '|' || M010 || '|' || M011 FROM T000 ORDER BY L001").Select(Function(r) CStr(r(0))).ToList()
    End Function
End Module
