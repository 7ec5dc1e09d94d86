Namespace AutoprovLibs.v2
    Public Class Enums
        ''' <summary>The ParamsType column of the scheme params table.</summary>
        Public Enum ParamsType
            Apr = 1
            TaskConfig = 2
        End Enum
    End Class
End Namespace
