Namespace LibDB.Models

    ''' <summary>
    ''' One table of a database as Database_TableDefs lists it.
    ''' </summary>
    Public Class dbTableDef
        Public Property TABLE_NAME As String
    End Class

End Namespace
