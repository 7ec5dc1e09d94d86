Imports System.Web

''' <summary>The stored hard copies of a customer (cid) and scheme (sid), as JSON: Year, Month, GUID.</summary>
Public Class handlers_licensing_licenseCalcHardCopies
    Inherits LicenseCalcHandler

    Protected Overrides Sub Process(ByVal context As HttpContext)
        Dim dt = HelpersObnorelPublic.SQL2.GetDataTable("SELECT Year, Month, GUID FROM license_calc_hard_copies WHERE CustomerGUID=@p0 AND SchemeGUID=@p1 ORDER BY Year, Month", context.Request("cid"), context.Request("sid"))
        context.Response.ContentType = "application/json"
        context.Response.Write(New Script.Serialization.JavaScriptSerializer().Serialize(dt.Rows.Cast(Of DataRow).Select(Function(r) New With {.Year = r("Year"), .Month = r("Month"), .GUID = r("GUID")})))
    End Sub
End Class
