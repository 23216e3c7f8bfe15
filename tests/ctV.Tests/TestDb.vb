Imports Mono.Data.Sqlite

''' <summary>
''' Makes the databases a test needs, in the layout of the DAO replacement (stubs/DAO.vb): SQLite
''' files whose tables use Access's type words and whose indexes are named "table.index".
''' </summary>
Module TestDb
    Public Const LogTable As String = "CREATE TABLE T000 (L000 LONG, L001 LONG, I000 LONG, D000 DATETIME, A010 TEXT(20), A011 TEXT(255), A012 TEXT(50), I001 LONG, M010 LONGTEXT, M011 LONGTEXT); CREATE UNIQUE INDEX ""T000.Key00"" ON T000 (L000, L001)"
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
    ''' What Main sets before the jobs: App_Path and Act_Path on a new folder, and the log
    ''' CTS.MDB open in slot 0 with T000 on Key00.
    ''' </summary>
    Function StartLog() As String
        Dim dir As String = NewFolder()
        App_Path = dir
        Act_Path = dir
        strKub = "" : strDat = "" : strKey = ""
        MakeDb(dir & "CTS.MDB", LogTable)
        OpenDatabase(0, 0, dir & "CTS.MDB", False, False, "")
        OpenRecordset(0, 0, "T000", 0, Nothing, 0)
        Recordset_Index(0, 0) = "Key00"
        Return dir
    End Function

    ''' <summary>Closes every slot the jobs use, and returns the log's M010 and M011 texts.</summary>
    Function StopLog(ByVal dir As String) As List(Of String)
        For i As Integer = 0 To 4
            Close_Recordset(i)
            Close_Database(i)
        Next
        Return Rows(dir & "CTS.MDB", "SELECT M010 || '|' || M011 FROM T000 ORDER BY L001").Select(Function(r) CStr(r(0))).ToList()
    End Function
End Module
