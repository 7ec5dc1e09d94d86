Namespace AutoprovLibs.v2017
    Public Class Enums
        ''' <summary>The status of a phone id of a licence code, as the phone ids table stores it.</summary>
        Public Enum LicensedPhoneStatus
            Registered = 0
            Unregistered = 1
        End Enum
    End Class
End Namespace
