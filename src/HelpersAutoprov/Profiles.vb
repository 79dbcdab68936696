Imports HelpersObnorelPublic

Namespace HelpersAutoprov
Public Class Profiles

    Public Class Profile
        Public Scheme As Structures.DB.Scheme
    End Class

    ''' <summary>
    ''' The profile of the scheme in the schemes table, or Nothing for an unknown scheme.
    ''' </summary>
    Public Shared Function GetProfile(ByVal schemeGUID As String) As Profile
        Dim row As DataRow = SQL2.SELECT_ROW_FROM_TABLE("ninja_schemes", schemeGUID, "GUID", "")
        If row Is Nothing Then Return Nothing
        Return New Profile With {.Scheme = HelpersObnorelPublic.Data.DataRowToGeneric(Of Structures.DB.Scheme)(row)}
    End Function

End Class
End Namespace
