Imports System.Web

''' <summary>
''' A calculated month of a customer and scheme, as the licence calculation handlers store and read
''' it (table license_calc_hard_copies).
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

End Class

''' <summary>
''' A handler of the licence calculation page. As the page, it serves only an agent with
''' Calculation_Show on a server whose licence enables licensing, and answers 403 to others.
''' </summary>
Public MustInherit Class LicenseCalcHandler
    Implements IHttpHandler, SessionState.IRequiresSessionState

    Protected MustOverride Sub Process(ByVal context As HttpContext)

    Public Sub ProcessRequest(ByVal context As HttpContext) Implements IHttpHandler.ProcessRequest
        Dim vars = CType(context.Session("SessionVariables"), SessionVars)
        Dim license = CType(context.Application("AppVarName_License"), HelpersAutoprov.XLicense.Lic)
        If vars IsNot Nothing AndAlso license IsNot Nothing AndAlso license.Licensing.Enabled AndAlso HelpersObnorelPublic.PageRights.HasRight(vars.agent, HelpersAutoprov.Enums.Rights.Calculation_Show) Then
            Process(context)
        Else
            context.Response.StatusCode = 403
        End If
    End Sub

    Public ReadOnly Property IsReusable As Boolean Implements IHttpHandler.IsReusable
        Get
            Return True
        End Get
    End Property
End Class
