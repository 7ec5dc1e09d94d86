Imports System.Web
Imports HelpersObnorelPublic

''' <summary>
''' Calculates month m of year y for a customer (cid, cdesc) and scheme (sid, sdesc) from the
''' request history, stores it as a hard copy and answers its GUID, or nothing on failure.
''' The descriptions are plain text that may hold markup; they go only into the database and the PDF.
''' </summary>
Public Class handlers_licensing_licenseCalculation
    Inherits LicenseCalcHandler

    Protected Overrides Sub Process(ByVal context As HttpContext)
        Dim q = context.Request.Unvalidated.QueryString
        Try
            Dim monthStart As New Date(CInt(q("y")), CInt(q("m")), 1)
            Dim requests = Data.DataTableToList(Of LicenseCalcHardCopy.Request)(SQL2.GetDataTable("SELECT RequestType, InvoiceNumber, CustomerNumber, Quantity, LicenseKey, CreatedDate FROM ninja_keys_request_license_history WHERE CustomerGUID=@p0 AND SchemeGUID=@p1 AND CreatedDate>=@p2 AND CreatedDate<@p3 ORDER BY CreatedDate", q("cid"), q("sid"), monthStart, monthStart.AddMonths(1)))
            Dim guid As String = System.Guid.NewGuid().ToString("N")
            SQL2.Execute("INSERT INTO license_calc_hard_copies (GUID, CustomerGUID, CustomerDescription, SchemeGUID, SchemeDescription, Year, Month, Quantity, Requests, CreatedDate) VALUES (@p0, @p1, @p2, @p3, @p4, @p5, @p6, @p7, @p8, @p9)",
                         guid, q("cid"), If(q("cdesc"), ""), q("sid"), If(q("sdesc"), ""), monthStart.Year, monthStart.Month, requests.Sum(Function(r) r.Quantity), Data.GenericToXML(requests, LicenseCalcHardCopy.RequestsRootName).OuterXml, Now)
            context.Response.Write(guid)
        Catch ex As Exception
        End Try
    End Sub
End Class
