Imports System.Net
Imports Xunit

''' <summary>Browses server "main" with a session cookie, signing in through the sign-in stand-in.</summary>
Public Class Browser
    ''' <summary>
    ''' Holds the session cookie, so a sign-in on one request carries over to every later Get of the
    ''' same Browser.
    ''' </summary>
    Private ReadOnly cookies As New CookieContainer

    ''' <summary>
    ''' Returns the body read as ISO-8859-1, which maps each byte to one character, so even a PDF
    ''' keeps its %PDF start. location receives the Location header, if any.
    ''' </summary>
    Public Function [Get](ByVal path As String, Optional ByRef location As String = Nothing) As String
        Dim req = CType(WebRequest.Create("http://127.0.0.1:8080/" & path), HttpWebRequest)
        req.CookieContainer = cookies
        ' Redirects are not followed, so a test can see where the server sends it.
        req.AllowAutoRedirect = False
        ' GetResponse throws WebException for error statuses, which the rights test relies on.
        Using resp = CType(req.GetResponse(), HttpWebResponse)
            location = resp.Headers("Location")
            Using reader As New IO.StreamReader(resp.GetResponseStream(), Text.Encoding.GetEncoding("ISO-8859-1"))
                Return reader.ReadToEnd()
            End Using
        End Using
    End Function

    Public Shared Function SignedIn(ByVal rights As String) As Browser
        Dim b As New Browser
        ' Only the cookie this request sets matters; the body is dropped.
        b.Get("signin.ashx?rights=" & rights)
        Return b
    End Function
End Class

''' <summary>
''' Seeds three customers, four request history rows and one extern scheme (S1 for C1), then enables
''' licensing, which also restarts the server.
''' </summary>
Public Class PageFixture
    Public Sub New()
        For Each table In {"customers", "ninja_keys_request_license_history", "license_calc_hard_copies"}
            Exec("main", "DELETE FROM " & table)
        Next
        Exec("main", "INSERT INTO customers VALUES ('C1', 'Acme'), ('C2', 'Beta'), ('C3', 'No requests')")
        ' For C1 and S1, H1 and H2 fall in month 3 and give the 3 + 4 = 7 expected below. H3 falls
        ' in month 4, and H4 belongs to C2 and S3.
        Exec("main", "INSERT INTO ninja_keys_request_license_history (GUID, CustomerGUID, SchemeGUID, RequestType, InvoiceNumber, Quantity, CreatedDate) VALUES " &
             "('H1', 'C1', 'S1', 1, 'INV-1', 3, '2026-03-10'), ('H2', 'C1', 'S1', 1, 'INV-2', 4, '2026-03-31 23:00'), ('H3', 'C1', 'S1', 2, 'INV-3', 1, '2026-04-01'), ('H4', 'C2', 'S3', 1, 'INV-4', 2, '2026-05-01')")
        IO.File.WriteAllText(IO.Path.Combine(Site("main"), "config", "extern_scheme_definitions.xml"),
            "<extern_schemes><Customers><Customer><CustomerGUID>C1</CustomerGUID><ExternSchemes><ExternScheme><SchemeGUID>S1</SchemeGUID><Description>Scheme one</Description></ExternScheme></ExternSchemes></Customer></Customers></extern_schemes>")
        PageTests.License(True)
    End Sub
End Class

<Collection("main")>
Public Class PageTests
    Implements IClassFixture(Of PageFixture)

    ''' <summary>
    ''' Writes the server's licence file with licensing on or off, then restarts so the server reads
    ''' it again.
    ''' </summary>
    Public Shared Sub License(ByVal enabled As Boolean)
        Dim lic As New HelpersAutoprov.XLicense.Lic With {.serverGUID = "M", .customerGUID = "CUST", .serverType = HelpersAutoprov.XLicense.Lic.Enums.ServerType.Fallback}
        lic.Licensing.Enabled = enabled
        HelpersObnorelPublic.Data.GenericToXML(lic, HelpersAutoprov.XLicense.RootName).Save(IO.Path.Combine(Site("main"), "config", HelpersAutoprov.XLicense.FileName))
        Restart("main", 8080)
    End Sub

    Private Const PagePath As String = "editor/licensing/licenseCalculationBIS.aspx"

    <Fact>
    Public Sub WithoutSessionRedirectsToErrorPage()
        Dim location As String = Nothing
        ' Call is needed because a statement cannot begin with a New expression.
        Call New Browser().Get(PagePath, location)
        Assert.Equal("/editor/builder/error.aspx", location)
        Assert.Contains("not signed in", New Browser().Get("editor/builder/error.aspx"))
    End Sub

    <Fact>
    Public Sub WithoutRightOrEnabledLicenceNotAllowed()
        ' The edit right alone opens neither the page nor the hard copies handler.
        Assert.Equal("You are not allowed to see this page!", Browser.SignedIn("Calculation_Edit").Get(PagePath))
        Dim b = Browser.SignedIn("Calculation_Edit")
        Assert.ThrowsAny(Of WebException)(Function() b.Get("handlers/licensing/licenseCalcHardCopies.ashx?cid=C1&sid=S1"))
        ' With licensing off, even the show right is refused. Finally turns licensing back on so
        ' later tests in the collection are unaffected.
        License(False)
        Try
            Assert.Equal("You are not allowed to see this page!", Browser.SignedIn("Calculation_Show").Get(PagePath))
        Finally
            License(True)
        End Try
    End Sub

    <Fact>
    Public Sub PageListsCustomersSchemesAndFirstEntries()
        Dim html = Browser.SignedIn("Calculation_Show").Get(PagePath)
        ' Only customers with history rows get an option, after an empty one; C3 has none.
        Assert.Equal({"", "C1", "C2"}, Text.RegularExpressions.Regex.Matches(html, "<option value=""([^""]*)""").Cast(Of Text.RegularExpressions.Match).Select(Function(m) m.Groups(1).Value))
        Assert.Contains("arrSchemes.push({ cid:'C1', sid:'S1', sdesc:'Scheme one' });", html)
        ' The first entry is the first day of the month of C1's earliest S1 request, not that
        ' request's own day.
        Assert.Contains("arrFirstEntries.push({ cid:'C1', sid:'S1', date:'2026-03-01' });", html)
        Assert.Contains("akDialogShow('Select a customer first!', false)", html)
        Assert.Contains("$.ajax({ url: '/handlers/licensing/licenseCalcHardCopies.ashx'", html)
        ' Each click forgets the hard copies of the previous customer and scheme; descriptions go encoded.
        Assert.Contains("$('#div_results div').remove(); arrHardCopies = [];", html)
        Assert.Contains("data: { y:y, m:m, cid:cid, cdesc:cdesc, sid:sid, sdesc:sdesc }", html)
    End Sub

    <Fact>
    Public Sub MonthIsCalculatedStoredAndDownloaded()
        Dim b = Browser.SignedIn("Calculation_Show")
        ' The handler answers with the 32-character GUID of the stored hard copy.
        Dim guid = b.Get("handlers/licensing/licenseCalculation.ashx?y=2026&m=3&cid=C1&cdesc=Acme&sid=S1&sdesc=Scheme one")
        Assert.Equal(32, guid.Length)
        ' 3 from H1 plus 4 from H2.
        Assert.Equal("7", Query("main", "SELECT Quantity FROM license_calc_hard_copies WHERE GUID='" & guid & "'"))
        Assert.Contains("INV-2", Query("main", "SELECT Requests FROM license_calc_hard_copies WHERE GUID='" & guid & "'"))
        Assert.Contains("{""Year"":2026,""Month"":3,""GUID"":""" & guid & """}", b.Get("handlers/licensing/licenseCalcHardCopies.ashx?cid=C1&sid=S1"))
        Assert.StartsWith("%PDF", b.Get(String.Format("handlers/licensing/licenseCalcDownloadPDF.ashx?guid={0}&y=2026&m=3", guid)))
        ' A year that is not a number yields an empty body and no GUID.
        Assert.Equal("", b.Get("handlers/licensing/licenseCalculation.ashx?y=x&m=3&cid=C1&sid=S1"))
        ' %26, %3C, %3E and %3D decode to &, <, > and =, and + decodes to a space. The stored
        ' descriptions are the decoded text.
        guid = b.Get("handlers/licensing/licenseCalculation.ashx?y=2026&m=4&cid=C1&cdesc=Smith+%26+Sons+%3CLtd%3E&sid=S1&sdesc=A%3DB")
        Assert.Equal("Smith & Sons <Ltd> A=B", Query("main", "SELECT CONCAT(CustomerDescription, ' ', SchemeDescription) FROM license_calc_hard_copies WHERE GUID='" & guid & "'"))
    End Sub

End Class
