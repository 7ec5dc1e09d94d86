''' <summary>Paths and URLs of the web site.</summary>
Public Class Consts
    Public Class directories
        Public Class config
            ''' <summary>The site's config folder (the application's base folder under a web host).</summary>
            Public Shared ReadOnly Property path As String
                Get
                    Return IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "config")
                End Get
            End Property
        End Class
    End Class

    Public Class URLs
        Public Class Images
            Public Class Icons
                Public Class x48
                    Public Const pdf As String = "~/_images/icons/48/pdf.png"
                End Class
            End Class
        End Class
    End Class
End Class

Public Class AutoprovConsts
    ''' <summary>The tables HelpersAutoprov.DB.GetTableName names.</summary>
    Public Enum dbTables
        NinjaKeysRequestLicenseHistory
    End Enum
End Class

''' <summary>What a sign-in puts into Session("SessionVariables").</summary>
Public Class SessionVars
    Public Property agent As New SessionAgent

    Public Class SessionAgent
        Public Property GUID As String = ""
        Public Property AgentType As HelpersAutoprov.Enums.AgentType
        Public Property Rights As New List(Of HelpersAutoprov.Enums.Rights)
    End Class
End Class
