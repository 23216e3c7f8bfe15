Namespace LibDB

    ''' <summary>
    ''' Keeps the open databases and recordsets in numbered slots, as GlobB addresses them, and
    ''' the table, field and index that the Set*/Append* calls build on.
    ''' </summary>
    Public Class DAOAccess
        Private ReadOnly Engine As New DAO.DBEngine
        ''' <summary>
        ''' Both arrays are declared with an upper bound of 256, so each has 257 slots, numbered 0
        ''' to 256. A slot with nothing in it holds Nothing. Only the Open, Create and Close members
        ''' check for that; every other member throws when given an empty or out-of-range slot.
        ''' </summary>
        Private ReadOnly Databases(256) As DAO.Database
        Private ReadOnly Recordsets(256) As DAO.Recordset
        ''' <summary>
        ''' These four fields are builder state. The Set* calls fill them and the Append* calls read
        ''' them. They are never cleared after an append, so a later Append uses whatever object was
        ''' set last.
        ''' </summary>
        Private CurrentTableDef As DAO.TableDef
        Private CurrentField As DAO.Field
        Private CurrentIndex As DAO.Index
        Private CurrentIndexField As DAO.Field
        Public UserName As String = ""
        Public Password As String = ""

        ''' <summary>
        ''' The value passes straight through to the shared engine. OpenDatabase also writes it, so
        ''' the current value applies to every database opened after it is set.
        ''' </summary>
        Public Property SystemDB As String
            Get
                Return Engine.SystemDB
            End Get
            Set(ByVal value As String)
                Engine.SystemDB = value
            End Set
        End Property

        ''' <summary>
        ''' Opens a file into a slot, closing what the slot held. False when it cannot be opened.
        ''' The workgroup file and user are recorded; there is no user-level security.
        ''' </summary>
        Public Function OpenDatabase(ByVal intDatabase As Integer, ByVal intWorkspace As Integer, ByVal strDatabase As String, ByVal objOptions As Boolean, ByVal objReadOnly As Boolean, ByVal objConnect As String, ByVal strMdw As String, ByVal strUser As String, ByVal strPassword As String) As Boolean
            Try
                ' An empty strMdw leaves the engine's current workgroup file in place for this and
                ' later opens.
                If Len(strMdw) > 0 Then Engine.SystemDB = strMdw
                UserName = strUser : Password = strPassword
                ' The slot is closed before the new open. If the open then fails, the slot stays
                ' empty and the function returns False. For example, if slot 2 held file A and
                ' opening file B fails, slot 2 is Nothing and A is no longer open.
                Close_Database(intDatabase)
                ' objOptions, objReadOnly and objConnect go to the engine unchanged. intWorkspace
                ' is not used in this call.
                Databases(intDatabase) = Engine.OpenDatabase(strDatabase, objOptions, objReadOnly, objConnect)
                Return True
            Catch ex As Exception
                Return False
            End Try
        End Function

        Public Sub Close_Database(ByVal intDatabase As Integer)
            ' An empty slot is left as it is, so calling Close_Database twice, or on a slot that
            ' was never used, does nothing more.
            If Databases(intDatabase) IsNot Nothing Then Databases(intDatabase).Close()
            Databases(intDatabase) = Nothing
        End Sub

        Public Function CreateDatabase(ByVal intDatabase As Integer, ByVal intWorkspace As Integer, ByVal strDatabase As String, ByVal strConnect As String, ByVal objOption As Object) As Boolean
            Try
                ' The slot is cleared first, the same way OpenDatabase does it, so a failed create
                ' also leaves it empty.
                Close_Database(intDatabase)
                Databases(intDatabase) = Engine.CreateDatabase(strDatabase, strConnect, objOption)
                Return True
            Catch ex As Exception
                Return False
            End Try
        End Function

        Public Sub CompactDatabase(ByVal file1 As String, ByVal file2 As String, ByVal dstLocale As Object, ByVal dstOption As Object, ByVal srcLocale As Object)
            ' The call goes to the engine by file path, not through a slot.
            Engine.CompactDatabase(file1, file2, dstLocale, dstOption, srcLocale)
        End Sub

        Public Sub Execute_Database(ByVal intDatabase As Integer, ByVal strQuery As String, ByVal objOptions As Object)
            ' Unlike the Open and Create members, errors here are not caught and reach the caller.
            Databases(intDatabase).Execute(strQuery, objOptions)
        End Sub

        Public ReadOnly Property TableDefs(ByVal intDatabase As Integer) As DAO.TableDefs
            Get
                Return Databases(intDatabase).TableDefs
            End Get
        End Property

        Public ReadOnly Property Database_TableDefs(ByVal intDatabase As Integer) As List(Of Models.dbTableDef)
            Get
                ' ToList builds a new list of names on each call. Deleting tables while looping
                ' over this list, as the upgrade code does, therefore does not change the loop.
                Return TableDefs(intDatabase).Select(Function(t) New Models.dbTableDef With {.TABLE_NAME = t.Name}).ToList()
            End Get
        End Property

        Public ReadOnly Property Database_Containers(ByVal intDatabase As Integer) As DAO.Containers
            Get
                Return Databases(intDatabase).Containers
            End Get
        End Property

        Private Function TableDef(ByVal intDatabase As Integer, ByVal strTable As String) As DAO.TableDef
            ' The name match ignores case, so "t041" finds a table named "T041".
            Dim tdf As DAO.TableDef = TableDefs(intDatabase).Find(Function(t) String.Equals(t.Name, strTable, StringComparison.OrdinalIgnoreCase))
            ' Err.Raise throws, so this function never returns Nothing. TableDefs_Fields,
            ' TableDefs_Indexes and SetTableDef all raise error 3265 for a missing table.
            If tdf Is Nothing Then Err.Raise(3265, "DAO", "Item not found in this collection.")
            Return tdf
        End Function

        Public ReadOnly Property TableDefs_Fields(ByVal intDatabase As Integer, ByVal strTable As String) As DAO.Fields
            Get
                Return TableDef(intDatabase, strTable).Fields
            End Get
        End Property

        Public ReadOnly Property TableDefs_Indexes(ByVal intDatabase As Integer, ByVal strTable As String) As DAO.Indexes
            Get
                Return TableDef(intDatabase, strTable).Indexes
            End Get
        End Property

        Public Sub Delete_TableDef(ByVal intDatabase As Integer, ByVal strTable As String)
            ' The name goes straight to the collection's Delete, without the case-insensitive
            ' lookup that TableDef uses.
            Databases(intDatabase).TableDefs.Delete(strTable)
        End Sub

        Public Sub Delete_Fields(ByVal intDatabase As Integer, ByVal strTable As String, ByVal strField As String)
            ' The table is found through TableDef, so a missing table raises 3265 before the field
            ' delete is tried.
            TableDefs_Fields(intDatabase, strTable).Delete(strField)
        End Sub

        Public Sub Delete_Indexes(ByVal intDatabase As Integer, ByVal strTable As String, ByVal strIndex As String)
            TableDefs_Indexes(intDatabase, strTable).Delete(strIndex)
        End Sub

        ''' <summary>Chooses the table that Append_Fields and Append_Indexes build on.</summary>
        Public Sub SetTableDef(ByVal intDatabase As Integer, ByVal strTable As String)
            ' This must run before Append_Fields or Append_Indexes, because those members read
            ' CurrentTableDef.
            CurrentTableDef = TableDef(intDatabase, strTable)
        End Sub

        Public Function CreateField(ByVal strField As String, ByVal objType As Object, ByVal objSize As Object) As DAO.Field
            ' A missing type or size becomes 0. A value that CInt cannot convert throws.
            Return New DAO.Field(strField, If(objType Is Nothing, 0, CInt(objType)), If(objSize Is Nothing, 0, CInt(objSize)))
        End Function

        Public Function CreateIndex(ByVal strIndex As String) As DAO.Index
            Return New DAO.Index(strIndex)
        End Function

        Public Sub SetField(ByVal objField As DAO.Field)
            CurrentField = objField
        End Sub

        Public Sub Append_Fields()
            ' A field is added in this order: CreateField, then SetField, then Append_Fields.
            CurrentTableDef.Fields.Append(CurrentField)
        End Sub

        Public Sub SetIndex(ByVal objIndex As DAO.Index)
            CurrentIndex = objIndex
        End Sub

        Public Sub SetIndexfield(ByVal objField As DAO.Field)
            CurrentIndexField = objField
        End Sub

        Public Sub Append_IndexFields()
            ' An index is built in this order: CreateIndex, then SetIndex. For each key field,
            ' call CreateField, SetIndexfield and Append_IndexFields. Finally call Append_Indexes
            ' to attach the index to the current table.
            CurrentIndex.Fields.Append(CurrentIndexField)
        End Sub

        Public Sub Append_Indexes()
            CurrentTableDef.Indexes.Append(CurrentIndex)
        End Sub

        ''' <summary>Creates strTable with the fields of strFromTable in another slot.</summary>
        Public Function CreateTableDef_CopyFrom(ByVal intDatabase As Integer, ByVal strTable As String, ByVal intFromDatabase As Integer, ByVal strFromTable As String) As Boolean
            Try
                ' The new table is added to the database only after all its fields are appended.
                ' If any field append throws, the table is never added and the function returns
                ' False.
                Dim tdf As DAO.TableDef = Databases(intDatabase).CreateTableDef(strTable)
                For Each fld As DAO.Field In TableDefs_Fields(intFromDatabase, strFromTable)
                    tdf.Fields.Append(fld)
                Next
                Databases(intDatabase).TableDefs.Append(tdf)
                Return True
            Catch ex As Exception
                Return False
            End Try
        End Function

        ''' <summary>Builds on strTable the indexes of strFromTable in another slot.</summary>
        Public Function CreateIndex_CopyFrom(ByVal intDatabase As Integer, ByVal strTable As String, ByVal intFromDatabase As Integer, ByVal strFromTable As String) As Boolean
            Try
                ' The target table must already exist. Indexes are appended one at a time, so a
                ' failure part way through keeps the ones already appended and returns False.
                Dim target As DAO.Indexes = TableDefs_Indexes(intDatabase, strTable)
                For Each idx As DAO.Index In TableDefs_Indexes(intFromDatabase, strFromTable)
                    target.Append(idx)
                Next
                Return True
            Catch ex As Exception
                Return False
            End Try
        End Function

        ''' <summary>Opens a table into a recordset slot. False when it cannot be opened.</summary>
        Public Function OpenRecordset(ByVal intRecordset As Integer, ByVal intDatabase As Integer, ByVal strRecordset As String, ByVal objType As Object, ByVal objOptions As Object, ByVal objLockEdit As Object) As Boolean
            Try
                ' The slot is overwritten without closing the recordset it held before. Callers
                ' close it with Close_Recordset. An empty database slot throws here and is
                ' reported as False.
                Recordsets(intRecordset) = Databases(intDatabase).OpenRecordset(strRecordset, objType, objOptions, objLockEdit)
                Return True
            Catch ex As Exception
                Return False
            End Try
        End Function

        Public Sub Close_Recordset(ByVal intRecordset As Integer)
            ' This matches Close_Database: an empty slot is left as it is.
            If Recordsets(intRecordset) IsNot Nothing Then Recordsets(intRecordset).Close()
            Recordsets(intRecordset) = Nothing
        End Sub

        Public ReadOnly Property Recordset_Fields2(ByVal intRecordset As Integer) As DAO.Fields
            Get
                Return Recordsets(intRecordset).Fields
            End Get
        End Property

        Public ReadOnly Property Recordset_Fields_Size(ByVal intRecordset As Integer, ByVal strField As String) As Integer
            Get
                ' The field is looked up by name in the current recordset. An unknown name throws.
                Return Recordsets(intRecordset).Fields(strField).Size
            End Get
        End Property

        Public Function Recordset_Field_GetValue(ByVal intRecordset As Integer, ByVal strField As String) As Object
            Return Recordsets(intRecordset).Fields(strField).Value
        End Function

        Public Sub Recordset_Field_SetValue(ByVal intRecordset As Integer, ByVal strField As String, ByVal value As Object)
            ' The value is only written to the edit buffer. It is saved by Update_Recordset after
            ' an earlier AddNew_Recordset or Edit_Recordset.
            Recordsets(intRecordset).Fields(strField).Value = value
        End Sub

        Public Property Recordset_Index(ByVal intRecordset As Integer) As String
            Get
                Return Recordsets(intRecordset).Index
            End Get
            Set(ByVal value As String)
                ' Seek_Recordset searches on this index, so the index must be set before the first
                ' Seek.
                Recordsets(intRecordset).Index = value
            End Set
        End Property

        Public ReadOnly Property Recordset_EOF(ByVal intRecordset As Integer) As Boolean
            Get
                Return Recordsets(intRecordset).EOF
            End Get
        End Property

        Public ReadOnly Property Recordset_NoMatch(ByVal intRecordset As Integer) As Boolean
            Get
                ' This reflects the most recent Seek on the slot. It is read after Seek_Recordset
                ' to tell whether a key was found.
                Return Recordsets(intRecordset).NoMatch
            End Get
        End Property

        Public ReadOnly Property Recordset_Updatable(ByVal intRecordset As Integer) As Boolean
            Get
                Return Recordsets(intRecordset).Updatable
            End Get
        End Property

        Public Sub MoveFirst_Recordset(ByVal intRecordset As Integer)
            Recordsets(intRecordset).MoveFirst()
        End Sub

        Public Sub MoveNext_Recordset(ByVal intRecordset As Integer)
            Recordsets(intRecordset).MoveNext()
        End Sub

        Public Sub MoveLast_Recordset(ByVal intRecordset As Integer)
            Recordsets(intRecordset).MoveLast()
        End Sub

        Public Sub AddNew_Recordset(ByVal intRecordset As Integer)
            Recordsets(intRecordset).AddNew()
        End Sub

        Public Sub Edit_Recordset(ByVal intRecordset As Integer)
            Recordsets(intRecordset).Edit()
        End Sub

        Public Sub Update_Recordset(ByVal intRecordset As Integer, ByVal intUpdateType As Integer, ByVal blnForce As Boolean)
            ' intUpdateType and blnForce go to the recordset's Update unchanged.
            Recordsets(intRecordset).Update(intUpdateType, blnForce)
        End Sub

        Public Sub Delete_Recordset(ByVal intRecordset As Integer)
            Recordsets(intRecordset).Delete()
        End Sub

        Public Sub Seek_Recordset(ByVal intRecordset As Integer, ByVal strComparison As String, ParamArray objKeys() As Object)
            ' All keys after strComparison arrive as one array and are passed on together. A
            ' caller can fill the unused key positions with Nothing.
            Recordsets(intRecordset).Seek(strComparison, objKeys)
        End Sub
    End Class

End Namespace
