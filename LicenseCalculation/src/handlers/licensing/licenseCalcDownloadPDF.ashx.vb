Imports System.Web
Imports HelpersObnorelPublic
Imports PdfSharp.Drawing

''' <summary>The hard copy with this guid as a PDF: its customer, scheme and month, the month's requests and their sum.</summary>
Public Class handlers_licensing_licenseCalcDownloadPDF
    Inherits LicenseCalcHandler

    ''' <summary>PDFsharp takes its fonts from here: DejaVu Sans of Debian's fonts-dejavu-core.</summary>
    Private Class Fonts
        Implements PdfSharp.Fonts.IFontResolver

        ''' <summary>
        ''' Every face PDFsharp asks for comes here: familyName and italic are ignored, so any
        ''' family maps to the face name DejaVuSans, or DejaVuSans-Bold when bold. GetFont then
        ''' receives that face name.
        ''' </summary>
        Public Function ResolveTypeface(ByVal familyName As String, ByVal bold As Boolean, ByVal italic As Boolean) As PdfSharp.Fonts.FontResolverInfo Implements PdfSharp.Fonts.IFontResolver.ResolveTypeface
            Return New PdfSharp.Fonts.FontResolverInfo(If(bold, "DejaVuSans-Bold", "DejaVuSans"))
        End Function

        Public Function GetFont(ByVal faceName As String) As Byte() Implements PdfSharp.Fonts.IFontResolver.GetFont
            ' The face name from ResolveTypeface becomes the file name, and the file is read on
            ' every call. If the file is absent, ReadAllBytes throws and the request fails.
            Return IO.File.ReadAllBytes("/usr/share/fonts/truetype/dejavu/" & faceName & ".ttf")
        End Function
    End Class

    Protected Overrides Sub Process(ByVal context As HttpContext)
        ' FirstOrDefault gives Nothing when no row has this GUID, which the next check answers
        ' with 404.
        Dim copy = Data.DataTableToList(Of LicenseCalcHardCopy)(SQL2.GetDataTable("SELECT * FROM license_calc_hard_copies WHERE GUID=@p0", context.Request("guid"))).FirstOrDefault()
        If copy Is Nothing Then
            context.Response.StatusCode = 404
            Return
        End If
        ' The Requests column holds the XML that licenseCalculation wrote with GenericToXML under
        ' the same root name, so both sides must use RequestsRootName.
        Dim requests = Data.XMLtoGeneric(Of List(Of LicenseCalcHardCopy.Request))(copy.Requests, LicenseCalcHardCopy.RequestsRootName, Nothing)

        ' The resolver is global to the process, so it is set by the first request and reused by
        ' the rest.
        If PdfSharp.Fonts.GlobalFontSettings.FontResolver Is Nothing Then PdfSharp.Fonts.GlobalFontSettings.FontResolver = New Fonts
        Dim doc As New PdfSharp.Pdf.PdfDocument
        Dim page = doc.AddPage()
        Using g = XGraphics.FromPdfPage(page)
            Dim font As New XFont("DejaVu Sans", 9)
            Dim y As Double = 50
            ' The lambda captures y: each call draws at the current y and then moves down 16. The
            ' title is at 50, customer at 66 and scheme at 82; after the 8-point gap the first
            ' request is at 106.
            Dim line = Sub(text As String, f As XFont)
                           g.DrawString(text, f, XBrushes.Black, 40, y)
                           y += 16
                       End Sub
            line(String.Format("Licence calculation {0:00}.{1}", copy.Month, copy.Year), New XFont("DejaVu Sans", 14, XFontStyleEx.Bold))
            line("Customer: " & copy.CustomerDescription, font)
            line("Scheme: " & copy.SchemeDescription, font)
            y += 8
            For Each r In requests
                line(String.Format("{0:yyyy-MM-dd HH:mm}   {1}   invoice {2}   customer {3}   key {4}   quantity {5}", r.CreatedDate, r.RequestType, r.InvoiceNumber, r.CustomerNumber, r.LicenseKey, r.Quantity), font)
            Next
            y += 8
            ' The sum is the Quantity stored at calculation time. For example, requests of 2, 5
            ' and 1 print "3 requests, quantity 8".
            line(String.Format("{0} requests, quantity {1}", requests.Count, copy.Quantity), New XFont("DejaVu Sans", 10, XFontStyleEx.Bold))
        End Using
        Using ms As New IO.MemoryStream
            doc.Save(ms)
            context.Response.ContentType = "application/pdf"
            context.Response.AddHeader("Content-Disposition", String.Format("inline; filename=license_calculation_{0}_{1:00}.pdf", copy.Year, copy.Month))
            context.Response.BinaryWrite(ms.ToArray())
        End Using
    End Sub
End Class
