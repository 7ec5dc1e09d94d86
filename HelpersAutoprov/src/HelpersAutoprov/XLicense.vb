Namespace HelpersAutoprov
    ''' <summary>The server's licence, config/license.xml, read at application start.</summary>
    Public Class XLicense
        Public Const FileName As String = "license.xml"
        Public Const RootName As String = "license"

        ''' <summary>
        ''' Read by XMLtoGeneric under root "license". XmlSerializer matches element names to these
        ''' property names with case, so "ServerGUID" would not fill serverGUID.
        ''' </summary>
        Public Class Lic
            ''' <summary>Nested here because dbSync names it through its licence parameter, xLicense.Enums.</summary>
            Public Class Enums
                ''' <summary>
                ''' The numbers stand as written. A serverType that the file does not set holds 0,
                ''' which is neither value.
                ''' </summary>
                Public Enum ServerType
                    Primary = 1
                    Fallback = 2
                End Enum
            End Class

            Public Property Licensing As New LicLicensing
            Public Property serverType As Lic.Enums.ServerType
            Public Property serverGUID As String
            Public Property autoprovURL As String
            Public Property fallbackServerGUID As String
            Public Property fallbackDescription As String
            Public Property fallbackAutoprovURL As String
            Public Property saltKey As String
            Public Property customerGUID As String
            ''' <summary>
            ''' Starts empty, so a licence file without primary servers still yields a usable list.
            ''' </summary>
            Public Property PrimaryServers As New List(Of LicPrimaryServer)
        End Class

        Public Class LicLicensing
            Public Property Enabled As Boolean
            Public Property UseInternRequest As Boolean
        End Class

        Public Class LicPrimaryServer
            Public Property Enabled As Boolean
            Public Property ServerGUID As String
            Public Property AutoprovURL As String
            Public Property Description As String
        End Class
    End Class
End Namespace
