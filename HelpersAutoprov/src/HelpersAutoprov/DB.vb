Namespace HelpersAutoprov
    Public Class DB
        ''' <summary>The table's name in the database: NinjaKeysRequestLicenseHistory is ninja_keys_request_license_history.</summary>
        Public Shared Function GetTableName(ByVal table As AutoprovConsts.dbTables) As String
            Return Text.RegularExpressions.Regex.Replace(table.ToString(), "(?<=.)([A-Z])", "_$1").ToLower()
        End Function
    End Class
End Namespace
