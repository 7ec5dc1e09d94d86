' Stand-in for the sign-in of the web site, which is not rebuilt: signin.ashx puts an agent into
' Session("SessionVariables") with the rights its request names, then goes on to "return".
'   signin.ashx?rights=Calculation_Show,Calculation_Edit&type=SuperAdmin&return=/editor/...
Imports System.Web

Public Class stubs_signin
    Implements IHttpHandler, SessionState.IRequiresSessionState

    Public Sub ProcessRequest(ByVal context As HttpContext) Implements IHttpHandler.ProcessRequest
        Dim vars As New SessionVars
        vars.agent.GUID = Guid.NewGuid().ToString("N")
        vars.agent.AgentType = If(context.Request("type") = "SuperAdmin", HelpersAutoprov.Enums.AgentType.SuperAdmin, HelpersAutoprov.Enums.AgentType.Agent)
        For Each right As String In Split(If(context.Request("rights"), ""), ",")
            Dim r As HelpersAutoprov.Enums.Rights
            If [Enum].TryParse(right, r) Then vars.agent.Rights.Add(r)
        Next
        context.Session("SessionVariables") = vars
        If context.Request("return") > "" Then
            context.Response.Redirect(context.Request("return"))
        Else
            context.Response.Write("Signed in with rights: " & String.Join(",", vars.agent.Rights))
        End If
    End Sub

    Public ReadOnly Property IsReusable As Boolean Implements IHttpHandler.IsReusable
        Get
            Return True
        End Get
    End Property
End Class
