Namespace AutoprovLibs.v2
    ''' <summary>The server configuration file, config/server_config.xml.</summary>
    Public Class Config
        Public Const FileName As String = "server_config.xml"
        Public Const RootName As String = "server_config"

        ''' <summary>Writes the configuration back to its file; False when it could not.</summary>
        Public Shared Function SaveConfig(ByVal config As Structures.Config) As Boolean
            Try
                HelpersObnorelPublic.Data.GenericToXML(config, RootName).Save(IO.Path.Combine(Consts.directories.config.path, FileName))
                Return True
            Catch ex As System.Exception
                Return False
            End Try
        End Function
    End Class
End Namespace
