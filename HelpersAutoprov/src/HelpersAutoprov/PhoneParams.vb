Namespace HelpersAutoprov
    Public Class PhoneParams
        ''' <summary>One "name=value" line of a scheme's Apr params.</summary>
        Public Class AprParam
            Public Property Name As String
            Public Property Value As String
        End Class
    End Class
End Namespace
