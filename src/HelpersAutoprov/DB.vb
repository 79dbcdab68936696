Namespace HelpersAutoprov
Public Class DB

    Public Shared Function GetTableName(ByVal table As AutoprovConsts.dbTables) As String
        ' The table name is the dbTables member's name, so renaming a member changes the table
        ' queried.
        Return table.ToString()
    End Function

End Class
End Namespace
