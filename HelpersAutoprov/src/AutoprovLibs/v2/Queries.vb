Imports HelpersObnorelPublic
Imports AutoprovLibs.v2.Structures
Imports AutoprovLibs.v2.Structures.Sync
Imports LicensedPhoneStatus = AutoprovLibs.v2017.Enums.LicensedPhoneStatus

Namespace AutoprovLibs.v2
    Public Class Queries

        Private Const LicenseCodesColumns As String = "GUID, SchemeGUID, BrandID, CustomerNumber, LicenseKey, InvoiceNumber, IsTestKey, IsActive, LicenseDate, ValidUntil, LicenseCounter, RequestedOn, ChangedDate"

        ''' <summary>
        ''' Reads a scheme's licence codes together with their child rows, and writes the
        ''' registration status of single phone rows.
        ''' </summary>
        Public Class PhoneLicensing

            ''' <summary>The scheme's licence codes that hold a phone id of this machine, each with all its phone ids and params.</summary>
            Public Shared Function GetPhoneLicenses(ByVal schemeGUID As String, ByVal machineID As String, ByVal prevMachineID As String, ByVal brandID As Integer, ByRef innerEx As System.Exception) As List(Of LicenseCode)
                ' The subquery keeps only keys that have a phone row for machineID. Fill then
                ' loads every phone row of those keys, so other machines' phone ids come back as
                ' well.
                Try
                    Return Fill(Data.DataTableToList(Of LicenseCode)(SQL2.GetDataTable("SELECT " & LicenseCodesColumns & " FROM license_codes WHERE SchemeGUID=@p0 AND LicenseKey IN (SELECT LicenseKey FROM license_codes_phone_ids WHERE PhoneId=@p1)", schemeGUID, machineID)))
                Catch ex As System.Exception
                    ' Errors from the query and from Fill both end here. The caller gets Nothing
                    ' rather than an empty list and must check innerEx.
                    innerEx = ex
                    Return Nothing
                End Try
            End Function

            ''' <summary>The scheme's licence code with this key, with all its phone ids and params; an empty one when there is none.</summary>
            Public Shared Function GetPhoneLicense(ByVal schemeGUID As String, ByVal machineID As String, ByVal prevMachineID As String, ByVal brandID As Integer, ByVal licenseKey As String) As LicenseCode
                ' Nothing is caught here, so a database error reaches the caller. This differs
                ' from GetPhoneLicenses.
                Dim codes = Fill(Data.DataTableToList(Of LicenseCode)(SQL2.GetDataTable("SELECT " & LicenseCodesColumns & " FROM license_codes WHERE SchemeGUID=@p0 AND LicenseKey=@p1", schemeGUID, licenseKey)))
                ' When no row matches, the result is a new LicenseCode whose LicenseKey and GUID
                ' are "". Callers test the key instead of Nothing. If several rows share the key,
                ' the first in query order wins.
                Return If(codes.FirstOrDefault(), New LicenseCode)
            End Function

            ''' <summary>
            ''' Changes each code in place and returns the same list. Each code costs two more
            ''' queries, so 5 codes make 10 queries after the first. Lists set earlier are replaced.
            ''' </summary>
            Friend Shared Function Fill(ByVal codes As List(Of LicenseCode)) As List(Of LicenseCode)
                For Each code In codes
                    code.LicenseCodeParams = Data.DataTableToList(Of LicenseCodeParam)(SQL2.GetDataTable("SELECT * FROM license_codes_params WHERE LicenseKey=@p0", code.LicenseKey))
                    code.LicenseCodePhoneIds = Data.DataTableToList(Of LicenseCodePhoneId)(SQL2.GetDataTable("SELECT * FROM license_codes_phone_ids WHERE LicenseKey=@p0", code.LicenseKey))
                Next
                Return codes
            End Function

            ''' <summary>Registers the phone id row guid, or adds the phone as registered when guid is empty.</summary>
            Public Shared Function RegisterPhone(ByVal guid As String, ByVal licenseKey As String, ByVal machineID As String, ByVal updateChangedDate As Boolean) As Boolean
                Return SetPhoneStatus(guid, licenseKey, machineID, LicensedPhoneStatus.Registered, updateChangedDate)
            End Function

            ''' <summary>Unregisters the phone id row guid, or adds the phone as unregistered when guid is empty.</summary>
            Public Shared Function UnregisterPhone(ByVal guid As String, ByVal licenseKey As String, ByVal machineID As String, ByVal updateChangedDate As Boolean) As Boolean
                Return SetPhoneStatus(guid, licenseKey, machineID, LicensedPhoneStatus.Unregistered, updateChangedDate)
            End Function

            Private Shared Function SetPhoneStatus(ByVal guid As String, ByVal licenseKey As String, ByVal machineID As String, ByVal status As LicensedPhoneStatus, ByVal updateChangedDate As Boolean) As Boolean
                ' An empty guid means there is no phone row yet. A row is inserted with a new
                ' 32-hex-digit GUID ("N" format, no hyphens). @p4 is used twice, so CreatedDate
                ' and ChangedDate get the same instant. The result is True only when exactly one
                ' row was inserted.
                If guid = "" Then
                    Return SQL2.Execute("INSERT INTO license_codes_phone_ids (GUID, LicenseKey, PhoneId, PhoneStatus, CreatedDate, ChangedDate) VALUES (@p0, @p1, @p2, @p3, @p4, @p4)", System.Guid.NewGuid().ToString("N"), licenseKey, machineID, CInt(status), Now) = 1
                End If
                ' Sync.GetLicenses finds phone updates by ChangedDate, so a status change made
                ' without updateChangedDate is not sent by the next timestamp sync.
                If updateChangedDate Then
                    Return SQL2.Execute("UPDATE license_codes_phone_ids SET PhoneStatus=@p1, ChangedDate=@p2 WHERE GUID=@p0", guid, CInt(status), Now) = 1
                End If
                ' A guid that matches no row gives 0, so the result is False.
                Return SQL2.Execute("UPDATE license_codes_phone_ids SET PhoneStatus=@p1 WHERE GUID=@p0", guid, CInt(status)) = 1
            End Function
        End Class

        Public Class Licensing
            ''' <summary>The customers that have licence requests in the history (Company, GUID).</summary>
            Public Shared Function GetRequestCustomers() As DataTable
                ' A customer shows only when its GUID appears as a CustomerGUID in the request
                ' history. IN lists each customer once, however many requests it has.
                Return SQL2.GetDataTable("SELECT GUID, Company FROM customers WHERE GUID IN (SELECT CustomerGUID FROM ninja_keys_request_license_history) ORDER BY Company")
            End Function
        End Class

        ''' <summary>
        ''' Server side of the licence sync: it collects rows changed since a stamp or for one key,
        ''' and applies received rows by GUID.
        ''' </summary>
        Public Class Sync

            ''' <summary>The licence codes, params and phone ids changed since the stamp; phone ids created before it count as updates.</summary>
            Public Shared Function GetLicenses(ByVal timeStamp As DateTime) As SyncResponse
                Dim resp As New SyncResponse
                ' Each table is filtered on its own. Because of >=, a row stamped exactly at
                ' timeStamp is included.
                resp.LicenseCodes = Data.DataTableToList(Of LicenseCode)(SQL2.GetDataTable("SELECT " & LicenseCodesColumns & " FROM license_codes WHERE ChangedDate>=@p0", timeStamp))
                resp.LicenseCodesParams = Data.DataTableToList(Of LicenseCodeParam)(SQL2.GetDataTable("SELECT * FROM license_codes_params WHERE ChangedDate>=@p0", timeStamp))
                ' Phone rows are split by CreatedDate, so each row lands in only one of the two
                ' lists. With a stamp of 10:00, a row created at 10:15 comes here as a full row. A
                ' row created at 9:00 and changed at 10:30 goes to PhoneIdsUpdates.
                resp.LicenseCodesPhoneIDs = Data.DataTableToList(Of LicenseCodePhoneId)(SQL2.GetDataTable("SELECT * FROM license_codes_phone_ids WHERE CreatedDate>=@p0", timeStamp))
                resp.PhoneIdsUpdates = Data.DataTableToList(Of LicenseCodePhoneId)(SQL2.GetDataTable("SELECT * FROM license_codes_phone_ids WHERE ChangedDate>=@p0 AND CreatedDate<@p0", timeStamp))
                ' Deletions come from a separate table and carry only the GUIDs of the removed
                ' rows.
                resp.PhoneIdsDeletes = SQL2.GetDataTable("SELECT GUID FROM license_codes_phone_ids_deleted WHERE DeletedDate>=@p0", timeStamp).Rows.Cast(Of DataRow).Select(Function(r) CStr(r("GUID"))).ToList()
                Return resp
            End Function

            ''' <summary>All rows of the licence code with this key.</summary>
            Public Shared Function GetLicenses(ByVal licenseKey As String) As SyncResponse
                Dim resp As New SyncResponse
                ' Only the key is matched, with no scheme filter, so codes of any scheme that
                ' share the key are returned.
                resp.LicenseCodes = PhoneLicensing.Fill(Data.DataTableToList(Of LicenseCode)(SQL2.GetDataTable("SELECT " & LicenseCodesColumns & " FROM license_codes WHERE LicenseKey=@p0", licenseKey)))
                For Each code In resp.LicenseCodes
                    ' The child rows move into the flat lists and the nested lists are emptied.
                    ' The response then has the same shape as the timestamp overload, and each
                    ' child row is sent once.
                    resp.LicenseCodesParams.AddRange(code.LicenseCodeParams)
                    resp.LicenseCodesPhoneIDs.AddRange(code.LicenseCodePhoneIds)
                    code.LicenseCodeParams = New List(Of LicenseCodeParam)
                    code.LicenseCodePhoneIds = New List(Of LicenseCodePhoneId)
                Next
                Return resp
            End Function

            ''' <summary>Sets the status of the phone ids that exist here.</summary>
            Public Shared Sub UpdatePhoneIDs(ByVal phoneIds As List(Of LicenseCodePhoneId))
                For Each p In phoneIds
                    ' ChangedDate is taken from the received row, not Now, so the sender's stamp
                    ' is kept. A GUID that matches no row changes nothing and is not reported. An
                    ' exception stops the loop.
                    SQL2.Execute("UPDATE license_codes_phone_ids SET PhoneStatus=@p1, ChangedDate=@p2 WHERE GUID=@p0", p.GUID, CInt(p.PhoneStatus), p.ChangedDate)
                Next
            End Sub

            ''' <summary>Updates each row by GUID, or adds it; a row that fails counts as an error. Intern requests save the same rows.</summary>
            Public Shared Sub SaveLicenseCodes(ByVal useInternRequest As Boolean, ByVal codes As List(Of LicenseCode), ByRef countErrors As Integer, ByRef countUpdated As Integer, ByRef countAdded As Integer)
                For Each c In codes
                    ' NullDate writes unset dates as NULL. ChangedDate is written as it is.
                    Save("license_codes", LicenseCodesColumns, {c.GUID, c.SchemeGUID, c.BrandID, c.CustomerNumber, c.LicenseKey, c.InvoiceNumber, c.IsTestKey, c.IsActive, NullDate(c.LicenseDate), NullDate(c.ValidUntil), c.LicenseCounter, NullDate(c.RequestedOn), c.ChangedDate}, countErrors, countUpdated, countAdded)
                Next
            End Sub

            Public Shared Sub SaveLicenseCodesParams(ByVal params As List(Of LicenseCodeParam), ByRef countErrors As Integer, ByRef countUpdated As Integer, ByRef countAdded As Integer)
                For Each p In params
                    ' Same update-or-insert by GUID. The column string and the value array must
                    ' match position for position.
                    Save("license_codes_params", "GUID, LicenseKey, Name, Value, ChangedDate", {p.GUID, p.LicenseKey, p.Name, p.Value, p.ChangedDate}, countErrors, countUpdated, countAdded)
                Next
            End Sub

            Public Shared Sub SaveLicenseCodesPhoneIDs(ByVal phoneIds As List(Of LicenseCodePhoneId), ByRef countErrors As Integer, ByRef countUpdated As Integer, ByRef countAdded As Integer)
                For Each p In phoneIds
                    ' PhoneStatus is stored as its number, so Registered is 0 and Unregistered is
                    ' 1.
                    Save("license_codes_phone_ids", "GUID, LicenseKey, PhoneId, PhoneStatus, CreatedDate, ChangedDate", {p.GUID, p.LicenseKey, p.PhoneId, CInt(p.PhoneStatus), p.CreatedDate, p.ChangedDate}, countErrors, countUpdated, countAdded)
                Next
            End Sub

            ''' <summary>Deletes the phone ids with these GUIDs, counting those deleted.</summary>
            Public Shared Sub DeletePhoneIDs(ByVal guids As List(Of String), ByRef countErrors As Integer, ByRef countDeleted As Integer)
                For Each guid In guids
                    Try
                        ' Adds the rows actually removed. A GUID that is not present adds 0 and is
                        ' not counted as an error; only an exception counts.
                        countDeleted += SQL2.Execute("DELETE FROM license_codes_phone_ids WHERE GUID=@p0", guid)
                    Catch ex As System.Exception
                        countErrors += 1
                    End Try
                Next
            End Sub

            Private Shared Function NullDate(ByVal d As DateTime) As Object
                ' DateTime.MinValue is what an unset DateTime property holds, for example after
                ' DataTableToList skipped a NULL column. Turning it back into DBNull keeps NULL as
                ' NULL.
                Return If(d = DateTime.MinValue, CObj(DBNull.Value), d)
            End Function

            Private Shared Sub Save(ByVal table As String, ByVal columns As String, ByVal values As Object(), ByRef countErrors As Integer, ByRef countUpdated As Integer, ByRef countAdded As Integer)
                ' Splits on exactly ", ", so every column string passed in must use a comma
                ' followed by one space.
                Dim names = Split(columns, ", ")
                ' The first column, GUID, is skipped and the rest are numbered from @p1. For
                ' example, "GUID, LicenseKey, Name" becomes "LicenseKey=@p1, Name=@p2", and GUID
                ' stays @p0 for the WHERE.
                Dim sets = String.Join(", ", names.Skip(1).Select(Function(n, i) String.Format("{0}=@p{1}", n, i + 1)))
                Try
                    ' The update runs first. Only when it touches no row is the insert tried, with
                    ' the same value array.
                    If SQL2.Execute(String.Format("UPDATE {0} SET {1} WHERE GUID=@p0", table, sets), values) > 0 Then
                        countUpdated += 1
                    Else
                        ' Here every column is numbered from @p0, so one array binds both
                        ' statements.
                        SQL2.Execute(String.Format("INSERT INTO {0} ({1}) VALUES ({2})", table, columns, String.Join(", ", names.Select(Function(n, i) "@p" & i))), values)
                        countAdded += 1
                    End If
                Catch ex As System.Exception
                    ' A failure in either statement counts one error, and the loop moves on.
                    ' Nothing is wrapped in a transaction, so rows saved earlier stay saved.
                    countErrors += 1
                End Try
            End Sub
        End Class

    End Class
End Namespace
