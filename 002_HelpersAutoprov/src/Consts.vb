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
End Class
