Imports HelpersObnorelPublic

''' <summary>
''' The application class of Global.asax. At start it loads the profiles, the server's licence and
''' the server config, and, with a licence, starts the licence sync timer.
''' </summary>
Public Class GlobalApplication
    Inherits System.Web.HttpApplication

    Private Shared syncTimer As Threading.Timer

    Sub Application_Start(ByVal sender As Object, ByVal e As EventArgs)
        Application("AppVarName_Profiles") = HelpersAutoprov.Profiles.GetAllProfiles(SQL2.GetDataTable("SELECT * FROM schemes"), SQL2.GetDataTable("SELECT * FROM scheme_params"))

        Dim ex As Exception = Nothing
        Dim license = Data.XMLtoGeneric(Of HelpersAutoprov.XLicense.Lic)(InOut.ReadTextData(IO.Path.Combine(Consts.directories.config.path, HelpersAutoprov.XLicense.FileName), ex), HelpersAutoprov.XLicense.RootName, Nothing)
        Application("AppVarName_License") = license
        Dim config = Data.XMLtoGeneric(Of Structures.Config)(InOut.ReadTextData(IO.Path.Combine(Consts.directories.config.path, AutoprovLibs.v2.Config.FileName), ex), AutoprovLibs.v2.Config.RootName, Nothing)
        Application("AppVarName_Config") = config

        ' The first period starts at once; a sync that throws (a target that cannot be reached)
        ' waits for the next one.
        Dim serverSync = If(config Is Nothing, Nothing, config.ServerSyncs.Find(Function(x) x.Type = HelpersAutoprov.Enums.Sync.SyncType.PhoneLicenses))
        If license IsNot Nothing AndAlso serverSync IsNot Nothing AndAlso serverSync.BgTaskTimerInMinutes > 0 Then
            syncTimer = New Threading.Timer(
                Sub(state)
                    Try
                        HelpersAutoprov.dbSync.PhoneLicensing.SyncLicenses(license, config, 60, HelpersAutoprov.Enums.Sync.RequestType.SendLicensesSyncRequest, "")
                    Catch syncEx As Exception
                    End Try
                End Sub, Nothing, TimeSpan.Zero, TimeSpan.FromMinutes(serverSync.BgTaskTimerInMinutes))
        End If
    End Sub

End Class

Namespace ASP
    ''' <summary>The name the pages give the application class; Mono compiles Global.asax under this name itself.</summary>
    Public Class global_asax
        Inherits GlobalApplication
    End Class
End Namespace
