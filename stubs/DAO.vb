' Stand-in for the DAO 3.6 / ACE DAO COM library (DBEngine, Database, Recordset, TableDef, Field,
' Index), which does not exist outside Windows. Only the members that ctV.LibDB.DAOAccess calls are
' here. Storage and SQL are handed to SQLite through Mono.Data.Sqlite: a .mdb file is a SQLite file.
'
' Layout inside the SQLite file:
' - An Access table is a SQLite table of the same name. Names are matched without regard to case.
'   Tables whose names start with MSys are system tables and are not listed.
' - A field's DAO type and size are its declared column type, in Access DDL words:
'   BIT (dbBoolean 1), BYTE (2), SHORT (3), LONG (4), CURRENCY (5), SINGLE (6), DOUBLE (7),
'   DATETIME (8), TEXT(n) (dbText 10, size n), LONGTEXT (dbMemo 12). INTEGER counts as LONG,
'   VARCHAR(n) as TEXT(n), MEMO as LONGTEXT. Dates are stored as text "yyyy-MM-dd HH:mm:ss".
'   A NOT NULL column is Required; a DEFAULT clause is the DefaultValue.
' - An index is a SQLite index named "<table>.<index>" (UNIQUE when Unique or Primary).
' - Everything else lives in the table MSysDao (Tbl, Obj, Prop, Val), one row a property:
'   (table, field, 'Required' | 'AllowZeroLength', '1'), (table, field, 'DefaultValue', text),
'   (table, index, 'Primary' | 'IgnoreNulls' | 'Required', '1'), (table, '', 'DESCRIPTION', text)
'   and ('', '', 'PWD', password) for a database password.
' Errors are raised with DAO's numbers (3021, 3022, 3024, 3031, 3265, 3270, ...).
Imports System.Data
Imports System.Globalization
Imports System.IO
Imports System.Text.RegularExpressions
Imports Mono.Data.Sqlite

Namespace ctV.globDAO

    Public Enum RecordsetTypeEnum
        dbOpenTable = 1
    End Enum

    Public Enum RecordsetOptionEnum
        dbFailOnError = 128
    End Enum

    Public Enum DataTypeEnum
        dbText = 10
        dbMemo = 12
    End Enum

    ''' <summary>The engine: opening, creating and compacting database files.</summary>
    Public Class DBEngine
        Public Property SystemDB As String = ""

        ''' <summary>
        ''' Options, which asks for exclusive access in DAO, is ignored here, and only the pwd= part
        ''' of Connect is read.
        ''' </summary>
        Public Function OpenDatabase(ByVal Name As String, Optional ByVal Options As Object = False, Optional ByVal [ReadOnly] As Boolean = False, Optional ByVal Connect As String = "") As Database
            If Not File.Exists(Name) Then Err.Raise(3024, "DAO", "Could not find file '" & Name & "'.")
            ' A read-only open still gives a writable SQLite connection. Only Recordset.AddNew and
            ' Edit check the flag, so Execute and changes to tables, fields and indexes still
            ' write, whereas DAO refuses writes to a database opened read-only.
            Dim db As New Database(Name, [ReadOnly])
            Dim stored As String = ""
            Try
                stored = db.GetMeta("", "", "PWD")
            Catch ex As SqliteException
                db.Close()
                Err.Raise(3343, "DAO", "Unrecognized database format '" & Name & "'.")
            End Try
            If stored <> "" AndAlso stored <> Password(Connect) Then
                db.Close()
                Err.Raise(3031, "DAO", "Not a valid password.")
            End If
            Return db
        End Function

        ''' <summary>
        ''' Only the pwd= part of Locale is used and Options is ignored, so a version or encryption
        ''' choice, which DAO honours here, has no effect.
        ''' </summary>
        Public Function CreateDatabase(ByVal Name As String, ByVal Locale As String, Optional ByVal Options As Object = Nothing) As Database
            If File.Exists(Name) Then Err.Raise(3204, "DAO", "Database already exists.")
            Dim db As New Database(Name, False)
            db.SetMeta("", "", "PWD", Password(Locale))
            Return db
        End Function

        ''' <summary>Writes a compacted copy of SrcName to DstName, which must not exist yet.</summary>
        Public Sub CompactDatabase(ByVal SrcName As String, ByVal DstName As String, Optional ByVal DstLocale As Object = Nothing, Optional ByVal Options As Object = Nothing, Optional ByVal SrcLocale As Object = Nothing)
            If File.Exists(DstName) Then Err.Raise(3204, "DAO", "Database already exists.")
            ' DstLocale and Options are ignored here, so a ";pwd=" in DstLocale, which sets the
            ' copy's password in DAO, has no effect. VACUUM INTO copies the MSysDao table too, so
            ' the copy keeps the source's password.
            Dim db As Database = OpenDatabase(SrcName, False, True, Convert.ToString(SrcLocale))
            Try
                db.Run("VACUUM INTO @p0", Database.NativePath(DstName))
            Finally
                db.Close()
            End Try
        End Sub

        Friend Shared Function Password(ByVal Connect As String) As String
            Dim m As Match = Regex.Match(If(Connect, ""), "pwd=([^;]*)", RegexOptions.IgnoreCase)
            Return If(m.Success, m.Groups(1).Value, "")
        End Function
    End Class

    Public Class Database
        Friend Conn As SqliteConnection
        Friend ReadOnly IsReadOnly As Boolean

        Friend Sub New(ByVal path As String, ByVal [readOnly] As Boolean)
            IsReadOnly = [readOnly]
            Conn = New SqliteConnection("Data Source=" & NativePath(path) & ";Pooling=False")
            Conn.Open()
            Run("PRAGMA busy_timeout = 5000")
        End Sub

        ''' <summary>The code's paths use backslashes, which Mono's IO mapping turns into slashes
        ''' for managed file access; SQLite opens files itself, so it gets them mapped here.</summary>
        Friend Shared Function NativePath(ByVal file As String) As String
            Return If(Path.DirectorySeparatorChar = "/"c, file.Replace("\"c, "/"c), file)
        End Function

        Public Sub Close()
            If Conn IsNot Nothing Then Conn.Close() : Conn.Dispose() : Conn = Nothing
        End Sub

        Friend Function Cmd(ByVal sql As String, ByVal args() As Object) As SqliteCommand
            If Conn Is Nothing Then Err.Raise(3420, "DAO", "Object invalid or no longer set.")
            Dim c As SqliteCommand = Conn.CreateCommand()
            c.CommandText = sql
            For i As Integer = 0 To args.Length - 1
                c.Parameters.AddWithValue("@p" & i, If(args(i), DBNull.Value))
            Next
            Return c
        End Function

        Friend Function Run(ByVal sql As String, ParamArray args() As Object) As Integer
            Using c As SqliteCommand = Cmd(sql, args)
                Return c.ExecuteNonQuery()
            End Using
        End Function

        Friend Function Query(ByVal sql As String, ParamArray args() As Object) As List(Of Object())
            Dim rows As New List(Of Object())
            Using c As SqliteCommand = Cmd(sql, args), r As IDataReader = c.ExecuteReader()
                While r.Read()
                    Dim v(r.FieldCount - 1) As Object
                    r.GetValues(v)
                    rows.Add(v)
                End While
            End Using
            Return rows
        End Function

        Friend Function GetMeta(ByVal tbl As String, ByVal obj As String, ByVal prop As String) As String
            If TableName("MSysDao") Is Nothing Then Return Nothing
            Dim rows = Query("SELECT Val FROM MSysDao WHERE Tbl = @p0 COLLATE NOCASE AND Obj = @p1 COLLATE NOCASE AND Prop = @p2", tbl, obj, prop)
            Return If(rows.Count = 0, Nothing, Convert.ToString(rows(0)(0)))
        End Function

        Friend Sub SetMeta(ByVal tbl As String, ByVal obj As String, ByVal prop As String, ByVal val As String)
            Run("CREATE TABLE IF NOT EXISTS MSysDao (Tbl TEXT, Obj TEXT, Prop TEXT, Val TEXT)")
            Run("DELETE FROM MSysDao WHERE Tbl = @p0 COLLATE NOCASE AND Obj = @p1 COLLATE NOCASE AND Prop = @p2", tbl, obj, prop)
            If val IsNot Nothing Then Run("INSERT INTO MSysDao (Tbl, Obj, Prop, Val) VALUES (@p0, @p1, @p2, @p3)", tbl, obj, prop, val)
        End Sub

        ''' <summary>Removes the MSysDao rows of a table, or of one of its fields or indexes.</summary>
        Friend Sub DropMeta(ByVal tbl As String, Optional ByVal obj As String = Nothing)
            If TableName("MSysDao") Is Nothing Then Return
            Run("DELETE FROM MSysDao WHERE Tbl = @p0 COLLATE NOCASE AND (@p1 IS NULL OR Obj = @p1 COLLATE NOCASE)", tbl, obj)
        End Sub

        ''' <summary>The stored name of a table, or Nothing.</summary>
        Friend Function TableName(ByVal name As String) As String
            Dim rows = Query("SELECT name FROM sqlite_master WHERE type = 'table' AND name = @p0 COLLATE NOCASE", name)
            Return If(rows.Count = 0, Nothing, CStr(rows(0)(0)))
        End Function

        ''' <summary>A snapshot of the user tables.</summary>
        Public ReadOnly Property TableDefs As TableDefs
            Get
                Dim list As New TableDefs(Me)
                ' Names starting with MSys are left out here, unlike DAO, whose TableDefs also
                ' lists the system tables. The list is built anew on each read, so a TableDefs
                ' object obtained earlier does not show later changes.
                For Each r In Query("SELECT name FROM sqlite_master WHERE type = 'table' AND name NOT LIKE 'MSys%' AND name NOT LIKE 'sqlite%' ORDER BY name")
                    list.Add(New TableDef(Me, CStr(r(0))))
                Next
                Return list
            End Get
        End Property

        Public Function CreateTableDef(ByVal Name As String) As TableDef
            Return New TableDef(Nothing, Name)
        End Function

        Public ReadOnly Property Containers As Containers
            Get
                ' This is a fixed list of three containers, each with only a name. DAO reads
                ' Containers from the database and gives each Container a Documents collection and
                ' further properties.
                Return New Containers From {New Container With {.Name = "Databases"}, New Container With {.Name = "Tables"}, New Container With {.Name = "Relationships"}}
            End Get
        End Property

        ''' <summary>Runs Jet SQL. Jet qualifies the SET columns of an UPDATE with the table name
        ''' (UPDATE Lock SET Lock.M010 = ...), which SQLite refuses, so that qualifier is dropped.</summary>
        Public Sub Execute(ByVal Query As String, Optional ByVal Options As Object = Nothing)
            Dim m As Match = Regex.Match(Query, "^\s*UPDATE\s+(\w+)\s", RegexOptions.IgnoreCase)
            If m.Success Then Query = Regex.Replace(Query, "\b" & m.Groups(1).Value & "\.", "", RegexOptions.IgnoreCase)
            Try
                Run(Query)
            Catch ex As SqliteException
                ' Every SQLite failure, syntax errors and constraint violations alike, is raised
                ' as 3061, which in DAO means too few parameters. The Options argument, such as
                ' dbFailOnError, is never consulted.
                Err.Raise(3061, "DAO", ex.Message)
            End Try
        End Sub

        ''' <summary>
        ''' Type, Options and LockEdit are ignored, and Name must be a table. DAO also opens saved
        ''' queries and SQL statements here and honours the recordset type, while this always gives
        ''' a table-type recordset over all rows.
        ''' </summary>
        Public Function OpenRecordset(ByVal Name As String, Optional ByVal Type As Object = Nothing, Optional ByVal Options As Object = Nothing, Optional ByVal LockEdit As Object = Nothing) As Recordset
            Dim tbl As String = TableName(Name)
            If tbl Is Nothing Then Err.Raise(3078, "DAO", "The Microsoft Jet database engine cannot find the input table or query '" & Name & "'.")
            Return New Recordset(Me, tbl)
        End Function
    End Class

    Public Class Container
        Public Property Name As String
    End Class

    Public Class Containers
        Inherits List(Of Container)
    End Class

    ''' <summary>A snapshot of a database's tables; Append creates and Delete drops a table.</summary>
    Public Class TableDefs
        Inherits List(Of TableDef)
        Private ReadOnly db As Database

        Friend Sub New(ByVal owner As Database)
            db = owner
        End Sub

        Public Overloads Sub Append(ByVal tdf As TableDef)
            Dim cols As New List(Of String)
            For Each f As Field In tdf.Fields
                cols.Add(Quote(f.Name) & " " & f.Declared())
            Next
            ' If the table name is already taken, SQLite's own exception comes through here rather
            ' than a DAO error such as 3010.
            db.Run("CREATE TABLE " & Quote(tdf.Name) & " (" & String.Join(", ", cols) & ")")
            tdf.Bind(db)
            For Each f As Field In tdf.Fields
                f.SaveMeta(db, tdf.Name)
            Next
        End Sub

        Public Sub Delete(ByVal Name As String)
            Dim tbl As String = db.TableName(Name)
            If tbl Is Nothing Then Err.Raise(3265, "DAO", "Item not found in this collection.")
            db.Run("DROP TABLE " & Quote(tbl))
            db.DropMeta(tbl)
        End Sub

        Friend Shared Function Quote(ByVal name As String) As String
            Return """" & name.Replace("""", """""") & """"
        End Function
    End Class

    Public Class TableDef
        Friend db As Database
        Private _name As String
        Private ReadOnly pending As New Fields(Nothing, Nothing)

        Friend Sub New(ByVal owner As Database, ByVal name As String)
            db = owner
            _name = name
        End Sub

        Friend Sub Bind(ByVal owner As Database)
            db = owner
        End Sub

        ''' <summary>
        ''' Name is read-only here, while DAO lets a saved TableDef be renamed by setting Name.
        ''' </summary>
        Public ReadOnly Property Name As String
            Get
                Return _name
            End Get
        End Property

        ''' <summary>The table's fields as they are now; an unsaved TableDef holds its own list.</summary>
        Public ReadOnly Property Fields As Fields
            Get
                If db Is Nothing Then Return pending
                Dim list As New Fields(db, _name)
                For Each r In db.Query("PRAGMA table_info(" & TableDefs.Quote(_name) & ")")
                    list.Add(New Field(db, _name, CStr(r(1)), Convert.ToString(r(2)), Convert.ToInt32(r(3)) <> 0, r(4)))
                Next
                Return list
            End Get
        End Property

        Public ReadOnly Property Indexes As Indexes
            Get
                Dim list As New Indexes(db, _name)
                For Each r In db.Query("PRAGMA index_list(" & TableDefs.Quote(_name) & ")")
                    Dim full As String = CStr(r(1))
                    If full.StartsWith("sqlite_autoindex", StringComparison.OrdinalIgnoreCase) Then Continue For
                    Dim idx As New Index(If(full.StartsWith(_name & ".", StringComparison.OrdinalIgnoreCase), full.Substring(_name.Length + 1), full))
                    idx.Unique = Convert.ToInt32(r(2)) <> 0
                    idx.Primary = db.GetMeta(_name, idx.Name, "Primary") = "1"
                    idx.Required = db.GetMeta(_name, idx.Name, "Required") = "1"
                    idx.IgnoreNulls = db.GetMeta(_name, idx.Name, "IgnoreNulls") = "1"
                    For Each c In db.Query("PRAGMA index_info(" & TableDefs.Quote(full) & ")")
                        idx.Fields.Add(New Field(CStr(c(2))))
                    Next
                    list.Add(idx)
                Next
                Return list
            End Get
        End Property

        Public ReadOnly Property Properties(ByVal Name As String) As [Property]
            Get
                Return New [Property](db, _name, Name)
            End Get
        End Property
    End Class

    Public Class [Property]
        Private ReadOnly db As Database
        Private ReadOnly tbl As String
        Private ReadOnly prop As String

        Friend Sub New(ByVal owner As Database, ByVal table As String, ByVal name As String)
            db = owner : tbl = table : prop = name
        End Sub

        Public Property Value As Object
            Get
                Dim v As String = db.GetMeta(tbl, "", prop)
                If v Is Nothing Then Err.Raise(3270, "DAO", "Property not found.")
                Return v
            End Get
            Set(ByVal v As Object)
                ' Setting a property that is not stored simply creates it, and reading always
                ' gives back a string. DAO raises 3270 when a property that was never added with
                ' CreateProperty is set, and it keeps the property's own type.
                db.SetMeta(tbl, "", prop, Convert.ToString(v))
            End Set
        End Property
    End Class

    Public Class Field
        Private ReadOnly db As Database
        Private ReadOnly tbl As String
        Private _name As String
        Friend rs As Recordset
        Public Property Type As Integer
        Public Property Size As Integer
        Public Property Required As Boolean
        Public Property AllowZeroLength As Boolean
        Public Property DefaultValue As Object = ""

        Public Sub New(ByVal name As String, Optional ByVal type As Integer = 0, Optional ByVal size As Integer = 0)
            _name = name
            Me.Type = type
            Me.Size = If(size = 0, DefaultSize(type), size)
        End Sub

        ''' <summary>A field of a stored table, read from its declared type and MSysDao.</summary>
        Friend Sub New(ByVal owner As Database, ByVal table As String, ByVal name As String, ByVal declared As String, ByVal notNull As Boolean, ByVal dflt As Object)
            Me.New(name)
            db = owner : tbl = table
            Dim m As Match = Regex.Match(declared.ToUpperInvariant(), "^\s*(\w+)\s*(?:\(\s*(\d+)\s*\))?")
            Select Case m.Groups(1).Value
                Case "BIT", "YESNO", "BOOLEAN", "LOGICAL" : Type = 1
                Case "BYTE", "TINYINT" : Type = 2
                Case "SHORT", "SMALLINT" : Type = 3
                Case "LONG", "INTEGER", "INT", "COUNTER", "AUTOINCREMENT" : Type = 4
                Case "CURRENCY", "MONEY" : Type = 5
                Case "SINGLE", "REAL" : Type = 6
                Case "DOUBLE", "FLOAT", "NUMERIC" : Type = 7
                Case "DATETIME", "DATE", "TIME" : Type = 8
                Case "LONGTEXT", "MEMO", "NOTE" : Type = 12
                Case Else : Type = 10
            End Select
            Size = If(m.Groups(2).Success, CInt(m.Groups(2).Value), DefaultSize(Type))
            Required = notNull OrElse owner.GetMeta(tbl, name, "Required") = "1"
            AllowZeroLength = owner.GetMeta(tbl, name, "AllowZeroLength") = "1"
            DefaultValue = If(owner.GetMeta(tbl, name, "DefaultValue"), If(IsDBNull(dflt), "", CStr(dflt)))
        End Sub

        Private Shared Function DefaultSize(ByVal type As Integer) As Integer
            Select Case type
                Case 1, 2 : Return 1
                Case 3 : Return 2
                Case 4, 6 : Return 4
                Case 5, 7, 8 : Return 8
                Case 10 : Return 255
                Case Else : Return 0
            End Select
        End Function

        ''' <summary>Setting the name of a stored field renames the column and keeps its data.</summary>
        Public Property Name As String
            Get
                Return _name
            End Get
            Set(ByVal value As String)
                If db IsNot Nothing Then
                    db.Run("ALTER TABLE " & TableDefs.Quote(tbl) & " RENAME COLUMN " & TableDefs.Quote(_name) & " TO " & TableDefs.Quote(value))
                    If db.TableName("MSysDao") IsNot Nothing Then db.Run("UPDATE MSysDao SET Obj = @p2 WHERE Tbl = @p0 COLLATE NOCASE AND Obj = @p1 COLLATE NOCASE", tbl, _name, value)
                End If
                _name = value
            End Set
        End Property

        ''' <summary>The value in the current row of the recordset this field belongs to.</summary>
        Public Property Value As Object
            Get
                Return rs.GetValue(_name)
            End Get
            Set(ByVal v As Object)
                rs.SetValue(_name, v)
            End Set
        End Property

        Friend Function Declared() As String
            Select Case Type
                Case 1 : Return "BIT"
                Case 2 : Return "BYTE"
                Case 3 : Return "SHORT"
                Case 4 : Return "LONG"
                Case 5 : Return "CURRENCY"
                Case 6 : Return "SINGLE"
                Case 7 : Return "DOUBLE"
                Case 8 : Return "DATETIME"
                Case 12 : Return "LONGTEXT"
                Case Else : Return "TEXT(" & Size & ")"
            End Select
        End Function

        Friend Sub SaveMeta(ByVal owner As Database, ByVal table As String)
            owner.SetMeta(table, _name, "Required", If(Required, "1", Nothing))
            owner.SetMeta(table, _name, "AllowZeroLength", If(AllowZeroLength, "1", Nothing))
            Dim d As String = Convert.ToString(DefaultValue)
            owner.SetMeta(table, _name, "DefaultValue", If(d = "", Nothing, d))
        End Sub

        ''' <summary>A value turned into this field's type, as Jet converts on assignment.</summary>
        Friend Function Cast(ByVal v As Object) As Object
            If v Is Nothing OrElse IsDBNull(v) Then Return DBNull.Value
            Try
                Select Case Type
                    Case 1 : Return CBool(v)
                    Case 2 : Return CByte(v)
                    Case 3 : Return CShort(v)
                    Case 4 : Return CInt(v)
                    Case 5 : Return CDec(v)
                    Case 6 : Return CSng(v)
                    Case 7 : Return CDbl(v)
                    Case 8 : Return If(TypeOf v Is String, Date.Parse(CStr(v), CultureInfo.InvariantCulture), CDate(v))
                    Case Else : Return CStr(v)
                End Select
            Catch ex As Exception When TypeOf ex Is InvalidCastException OrElse TypeOf ex Is FormatException OrElse TypeOf ex Is OverflowException
                Err.Raise(3421, "DAO", "Data type conversion error.")
            End Try
            Return Nothing
        End Function

        ''' <summary>The DefaultValue expression as a value: "text", a number or nothing.</summary>
        Friend Function DefaultOf() As Object
            Dim d As String = Trim(Convert.ToString(DefaultValue))
            If d.Length >= 2 AndAlso (d.StartsWith("""") OrElse d.StartsWith("'")) Then Return Cast(d.Substring(1, d.Length - 2))
            If IsNumeric(d) Then Return Cast(Val(d))
            Return DBNull.Value
        End Function
    End Class

    ''' <summary>A table's fields; Append adds a column and Delete drops one.</summary>
    Public Class Fields
        Inherits List(Of Field)
        Private ReadOnly db As Database
        Private ReadOnly tbl As String

        Friend Sub New(ByVal owner As Database, ByVal table As String)
            db = owner : tbl = table
        End Sub

        Default Public Overloads ReadOnly Property Item(ByVal Name As String) As Field
            Get
                Dim f As Field = Find(Function(x) String.Equals(x.Name, Name, StringComparison.OrdinalIgnoreCase))
                If f Is Nothing Then Err.Raise(3265, "DAO", "Item not found in this collection.")
                Return f
            End Get
        End Property

        Public Overloads Sub Append(ByVal fld As Field)
            If db IsNot Nothing Then
                db.Run("ALTER TABLE " & TableDefs.Quote(tbl) & " ADD COLUMN " & TableDefs.Quote(fld.Name) & " " & fld.Declared())
                fld.SaveMeta(db, tbl)
            Else
                Add(fld)
            End If
        End Sub

        ''' <summary>Fails, as Jet does, while an index still uses the field.</summary>
        Public Sub Delete(ByVal Name As String)
            Dim f As Field = Item(Name)
            Try
                db.Run("ALTER TABLE " & TableDefs.Quote(tbl) & " DROP COLUMN " & TableDefs.Quote(f.Name))
            Catch ex As SqliteException
                Err.Raise(3280, "DAO", "Can't delete a field that is part of an index or is needed by the system.")
            End Try
            db.DropMeta(tbl, f.Name)
        End Sub
    End Class

    Public Class Index
        Public Property Name As String
        Public Property Primary As Boolean
        Public Property Unique As Boolean
        Public Property Required As Boolean
        Public Property IgnoreNulls As Boolean
        Public ReadOnly Property Fields As New Fields(Nothing, Nothing)

        Public Sub New(ByVal name As String)
            Me.Name = name
        End Sub
    End Class

    ''' <summary>A table's indexes; Append builds an index and Delete drops one.</summary>
    Public Class Indexes
        Inherits List(Of Index)
        Private ReadOnly db As Database
        Private ReadOnly tbl As String

        Friend Sub New(ByVal owner As Database, ByVal table As String)
            db = owner : tbl = table
        End Sub

        Public Overloads Sub Append(ByVal idx As Index)
            Dim cols As New List(Of String)
            For Each f As Field In idx.Fields
                cols.Add(TableDefs.Quote(f.Name))
            Next
            Dim full As String = TableDefs.Quote(tbl & "." & idx.Name)
            Try
                db.Run("CREATE " & If(idx.Unique OrElse idx.Primary, "UNIQUE ", "") & "INDEX " & full & " ON " & TableDefs.Quote(tbl) & " (" & String.Join(", ", cols) & ")")
            Catch ex As SqliteException
                Err.Raise(3022, "DAO", ex.Message)
            End Try
            db.SetMeta(tbl, idx.Name, "Primary", If(idx.Primary, "1", Nothing))
            ' Required and IgnoreNulls are only stored as flags. The SQLite index still accepts
            ' rows with null keys and Seek still finds them, unlike a DAO index with these
            ' settings.
            db.SetMeta(tbl, idx.Name, "Required", If(idx.Required, "1", Nothing))
            db.SetMeta(tbl, idx.Name, "IgnoreNulls", If(idx.IgnoreNulls, "1", Nothing))
        End Sub

        Public Sub Delete(ByVal Name As String)
            Dim idx As Index = Find(Function(x) String.Equals(x.Name, Name, StringComparison.OrdinalIgnoreCase))
            If idx Is Nothing Then Err.Raise(3265, "DAO", "Item not found in this collection.")
            Dim full As String = If(db.Query("SELECT name FROM sqlite_master WHERE type = 'index' AND name = @p0 COLLATE NOCASE", tbl & "." & idx.Name).Count > 0, tbl & "." & idx.Name, idx.Name)
            db.Run("DROP INDEX " & TableDefs.Quote(full))
            db.DropMeta(tbl, idx.Name)
        End Sub
    End Class

    ''' <summary>A table-type recordset: the table's rows held in memory in index order, written
    ''' through to SQLite on Update and Delete.</summary>
    Public Class Recordset
        Private Class Row
            Public Id As Long
            Public Values() As Object
        End Class

        Private ReadOnly db As Database
        Private ReadOnly tbl As String
        Private ReadOnly cols As Fields
        Private ReadOnly rows As New List(Of Row)
        Private pos As Integer
        Private deleted As Boolean
        Private editMode As Integer ' 0 none, 1 AddNew, 2 Edit
        Private buffer() As Object
        Private _index As String = ""
        Private keyCols() As Integer = {}
        Public ReadOnly Property NoMatch As Boolean

        Friend Sub New(ByVal owner As Database, ByVal table As String)
            db = owner : tbl = table
            cols = New TableDef(owner, table).Fields
            For Each f As Field In cols
                f.rs = Me
            Next
            For Each r In db.Query("SELECT rowid, * FROM " & TableDefs.Quote(tbl))
                Dim v(cols.Count - 1) As Object
                For i As Integer = 0 To cols.Count - 1
                    v(i) = cols(i).Cast(r(i + 1))
                Next
                rows.Add(New Row With {.Id = CLng(r(0)), .Values = v})
            Next
        End Sub

        Public ReadOnly Property Fields As Fields
            Get
                Return cols
            End Get
        End Property

        Public ReadOnly Property Updatable As Boolean
            Get
                Return Not db.IsReadOnly
            End Get
        End Property

        Public ReadOnly Property EOF As Boolean
            Get
                Return pos >= rows.Count
            End Get
        End Property

        ''' <summary>Chooses one of the table's indexes and orders the rows by its fields.</summary>
        Public Property Index As String
            Get
                Return _index
            End Get
            Set(ByVal value As String)
                Dim idx As Index = New TableDef(db, tbl).Indexes.Find(Function(x) String.Equals(x.Name, value, StringComparison.OrdinalIgnoreCase))
                If idx Is Nothing Then Err.Raise(3800, "DAO", "'" & value & "' is not an index in this table.")
                _index = idx.Name
                keyCols = idx.Fields.Select(Function(f) cols.FindIndex(Function(c) String.Equals(c.Name, f.Name, StringComparison.OrdinalIgnoreCase))).ToArray()
                Sort()
                pos = 0 : deleted = False
            End Set
        End Property

        Private Sub Sort()
            Dim ordered = rows.OrderBy(Function(r) r, Comparer(Of Row).Create(Function(a, b) CompareKeys(a.Values, b.Values, keyCols.Length))).ToList()
            rows.Clear()
            rows.AddRange(ordered)
        End Sub

        ''' <summary>Puts a new or changed row where the current index orders it.</summary>
        Private Sub Place(ByVal row As Row)
            Dim at As Integer = rows.IndexOf(row)
            If at >= 0 AndAlso keyCols.Length = 0 Then Return
            If at >= 0 Then rows.RemoveAt(at)
            Dim i As Integer = rows.FindIndex(Function(r) CompareKeys(r.Values, row.Values, keyCols.Length) > 0)
            rows.Insert(If(i < 0, rows.Count, i), row)
        End Sub

        Private Function CompareKeys(ByVal a() As Object, ByVal b() As Object, ByVal n As Integer) As Integer
            For i As Integer = 0 To n - 1
                Dim c As Integer = CompareValue(a(keyCols(i)), b(keyCols(i)))
                If c <> 0 Then Return c
            Next
            Return 0
        End Function

        ''' <summary>Nulls first; text without regard to case, in Windows' sort order (symbols before
        ''' letters), as Jet sorts.</summary>
        Private Shared Function CompareValue(ByVal x As Object, ByVal y As Object) As Integer
            If IsDBNull(x) Then Return If(IsDBNull(y), 0, -1)
            If IsDBNull(y) Then Return 1
            If TypeOf x Is String Then Return String.Compare(CStr(x), CStr(y), CultureInfo.InvariantCulture, CompareOptions.IgnoreCase)
            Return DirectCast(x, IComparable).CompareTo(y)
        End Function

        ''' <summary>Finds a row by the current index. The first Nothing ends the key; a row whose
        ''' leading fields equal a partial key sorts after it.</summary>
        Public Sub Seek(ByVal Comparison As String, ParamArray Keys() As Object)
            Dim n As Integer = 0
            Do While n < Keys.Length AndAlso n < keyCols.Length AndAlso Keys(n) IsNot Nothing
                n += 1
            Loop
            Dim key(cols.Count - 1) As Object
            For i As Integer = 0 To n - 1
                key(keyCols(i)) = cols(keyCols(i)).Cast(Keys(i))
            Next
            Dim cmp = Function(r As Row) As Integer
                          Dim c As Integer = CompareKeys(r.Values, key, n)
                          Return If(c = 0 AndAlso n < keyCols.Length, 1, c)
                      End Function
            Dim found As Integer = -1
            Select Case Trim(Comparison)
                Case "=" : found = rows.FindIndex(Function(r) CompareKeys(r.Values, key, n) = 0)
                Case ">" : found = rows.FindIndex(Function(r) cmp(r) > 0)
                Case ">=" : found = rows.FindIndex(Function(r) cmp(r) >= 0)
                Case "<" : found = rows.FindLastIndex(Function(r) cmp(r) < 0)
                Case "<=" : found = rows.FindLastIndex(Function(r) cmp(r) <= 0)
                Case Else : Err.Raise(3001, "DAO", "Invalid argument.")
            End Select
            _NoMatch = found < 0
            pos = If(found < 0, rows.Count, found)
            deleted = False
        End Sub

        Public Sub MoveFirst()
            If rows.Count = 0 Then Err.Raise(3021, "DAO", "No current record.")
            pos = 0 : deleted = False
        End Sub

        Public Sub MoveLast()
            If rows.Count = 0 Then Err.Raise(3021, "DAO", "No current record.")
            pos = rows.Count - 1 : deleted = False
        End Sub

        ''' <summary>After Delete the next row already stands at the current position.</summary>
        Public Sub MoveNext()
            If deleted Then deleted = False : Return
            If EOF Then Err.Raise(3021, "DAO", "No current record.")
            pos += 1
        End Sub

        Private Function Column(ByVal name As String) As Integer
            Dim i As Integer = cols.FindIndex(Function(c) String.Equals(c.Name, name, StringComparison.OrdinalIgnoreCase))
            If i < 0 Then Err.Raise(3265, "DAO", "Item not found in this collection.")
            Return i
        End Function

        Friend Function GetValue(ByVal name As String) As Object
            Dim i As Integer = Column(name)
            If editMode <> 0 Then Return buffer(i)
            If deleted Then Err.Raise(3167, "DAO", "Record is deleted.")
            If EOF Then Err.Raise(3021, "DAO", "No current record.")
            Return rows(pos).Values(i)
        End Function

        Friend Sub SetValue(ByVal name As String, ByVal v As Object)
            Dim i As Integer = Column(name)
            If editMode = 0 Then Err.Raise(3020, "DAO", "Update or CancelUpdate without AddNew or Edit.")
            buffer(i) = cols(i).Cast(v)
        End Sub

        Public Sub AddNew()
            If Not Updatable Then Err.Raise(3027, "DAO", "Cannot update. Database or object is read-only.")
            buffer = cols.Select(Function(c) c.DefaultOf()).ToArray()
            editMode = 1
        End Sub

        Public Sub Edit()
            If Not Updatable Then Err.Raise(3027, "DAO", "Cannot update. Database or object is read-only.")
            If deleted OrElse EOF Then Err.Raise(3021, "DAO", "No current record.")
            buffer = CType(rows(pos).Values.Clone(), Object())
            editMode = 2
        End Sub

        ''' <summary>Writes the AddNew or Edit buffer; a duplicate on a unique index raises 3022.
        ''' The current row stays the one that was current before.</summary>
        Public Sub Update(Optional ByVal UpdateType As Integer = 1, Optional ByVal Force As Boolean = False)
            If editMode = 0 Then Err.Raise(3020, "DAO", "Update or CancelUpdate without AddNew or Edit.")
            Dim args As Object() = buffer.Select(Function(v) If(TypeOf v Is Date, CType(v, Date).ToString("yyyy-MM-dd HH:mm:ss", CultureInfo.InvariantCulture), v)).ToArray()
            Dim names As String() = cols.Select(Function(c) TableDefs.Quote(c.Name)).ToArray()
            Dim current As Row = If(EOF, Nothing, rows(pos))
            Try
                If editMode = 1 Then
                    ' Required and AllowZeroLength set through this stub live only in MSysDao, and
                    ' SQLite does not limit TEXT(n) sizes. A null, an empty string or an overlong
                    ' text is therefore stored where DAO would raise 3314, 3315 or 3163.
                    db.Run("INSERT INTO " & TableDefs.Quote(tbl) & " (" & String.Join(", ", names) & ") VALUES (" & String.Join(", ", names.Select(Function(c, i) "@p" & i)) & ")", args)
                    Place(New Row With {.Id = CLng(db.Query("SELECT last_insert_rowid()")(0)(0)), .Values = buffer})
                Else
                    db.Run("UPDATE " & TableDefs.Quote(tbl) & " SET " & String.Join(", ", names.Select(Function(c, i) c & " = @p" & i)) & " WHERE rowid = " & current.Id, args)
                    current.Values = buffer
                    Place(current)
                End If
            Catch ex As SqliteException
                If ex.Message.Contains("UNIQUE") Then Err.Raise(3022, "DAO", "The changes you requested to the table were not successful because they would create duplicate values in the index, primary key, or relationship.")
                Err.Raise(3146, "DAO", ex.Message)
            End Try
            editMode = 0
            pos = If(current Is Nothing, rows.Count, rows.IndexOf(current))
        End Sub

        Public Sub Delete()
            If deleted OrElse EOF Then Err.Raise(3021, "DAO", "No current record.")
            db.Run("DELETE FROM " & TableDefs.Quote(tbl) & " WHERE rowid = " & rows(pos).Id)
            rows.RemoveAt(pos)
            deleted = True
        End Sub

        Public Sub Close()
            ' After Close the object stays usable with an empty row list, so moving raises 3021
            ' and EOF is true. DAO raises 3420 for any use of a closed Recordset.
            rows.Clear()
            editMode = 0
        End Sub
    End Class

End Namespace
