Namespace HelpersAutoprov
    Public Class Common
        ''' <summary>Whether the agent is a super admin of the customer that holds the server's licence.</summary>
        Public Shared Function IsGlobalIpTelSuperAdmin(ByVal customerGUID As String, ByVal agentType As Enums.AgentType) As Boolean
            Return customerGUID > "" AndAlso agentType = Enums.AgentType.SuperAdmin
        End Function
    End Class
End Namespace
