Imports System.Web

''' <summary>
''' A calculated month of a customer and scheme, as the licence calculation handlers store and read
''' it (table license_calc_hard_copies), and the access they share with the page.
''' </summary>
Public Class LicenseCalcHardCopy
    Public Property GUID As String
    Public Property CustomerDescription As String
    Public Property SchemeDescription As String
    Public Property Year As Integer
    Public Property Month As Integer
    Public Property Quantity As Integer
    Public Property Requests As String

    Public Class Request
        Public Property RequestType As HelpersAutoprov.Enums.ServiceRequestType
        Public Property InvoiceNumber As String
        Public Property CustomerNumber As String
        Public Property Quantity As Integer
        Public Property LicenseKey As String
        Public Property CreatedDate As DateTime
    End Class

    Public Const RequestsRootName As String = "requests"

    ''' <summary>As the page: an agent with Calculation_Show on a server whose licence enables licensing; else 403.</summary>
    Public Shared Function Allowed(ByVal context As HttpContext) As Boolean
        Dim vars = CType(context.Session("SessionVariables"), SessionVars)
        Dim license = CType(context.Application("AppVarName_License"), HelpersAutoprov.XLicense.Lic)
        If vars IsNot Nothing AndAlso license IsNot Nothing AndAlso license.Licensing.Enabled AndAlso HelpersObnorelPublic.PageRights.HasRight(vars.agent, HelpersAutoprov.Enums.Rights.Calculation_Show) Then Return True
        context.Response.StatusCode = 403
        Return False
    End Function
End Class
