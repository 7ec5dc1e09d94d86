Imports System.Net
Imports HelpersAutoprov
Imports Xunit
Imports SyncError = AutoprovLibs.v2.Structures.Sync.ErrorType

''' <summary>Server "a" (8081) is a primary whose fallback is "b" (8082); the tests write their licences.</summary>
Public Class SyncFixture
    ''' <summary>
    ''' Sets up both servers before any test runs. It empties the four licence tables on each server
    ''' and writes server a's licence and server b's licence. It then restarts both servers and
    ''' waits until each config file shows a pull made today.
    ''' </summary>
    Public Sub New()
        For Each name In {"a", "b"}
            For Each table In {"license_codes", "license_codes_params", "license_codes_phone_ids", "license_codes_phone_ids_deleted"}
                ' Emptying every table on both servers first gives the tests known row counts and
                ' GUIDs to compare against.
                Exec(name, "DELETE FROM " & table)
            Next
        Next
        Save("a", SyncTests.Licence("A"))
        Dim b = SyncTests.Licence("B")
        ' Server b is a fallback that lists two primaries: a disabled "X" on port 9 and an enabled
        ' "A" on 8081. AnsweringSideErrors expects b to accept requests from both GUIDs and to
        ' reject any other GUID.
        b.serverType = XLicense.Lic.Enums.ServerType.Fallback
        b.PrimaryServers.Add(New XLicense.LicPrimaryServer With {.Enabled = False, .ServerGUID = "X", .AutoprovURL = "http://127.0.0.1:9/"})
        b.PrimaryServers.Add(New XLicense.LicPrimaryServer With {.Enabled = True, .ServerGUID = "A", .AutoprovURL = "http://127.0.0.1:8081/"})
        Save("b", b)
        IO.Directory.CreateDirectory(Consts.directories.config.path)
        Restart("a", 8081)
        Restart("b", 8082)
        ' Each has pulled once when its stamp has moved; later pulls take only recent changes.
        For Each name In {"a", "b"}
            ' Polls up to 30 times at 500 ms, about 15 seconds per server. If the stamp never
            ' appears, the loop ends without failing, and the tests start anyway.
            For i = 1 To 30
                ' The stamp counts as moved only when the config holds a TimeStamp element that
                ' begins with today's date in yyyy-MM-dd form.
                If SyncTests.ConfigText(name).Contains("<TimeStamp>" & Today.ToString("yyyy-MM-dd")) Then Exit For
                Threading.Thread.Sleep(500)
            Next
        Next
    End Sub

    Private Shared Sub Save(ByVal name As String, ByVal lic As XLicense.Lic)
        ' Serializes the licence as XML under XLicense.RootName into the site's config folder, the
        ' same path AnsweringSideErrors deletes and restores for server b.
        HelpersObnorelPublic.Data.GenericToXML(lic, XLicense.RootName).Save(IO.Path.Combine(Site(name), "config", XLicense.FileName))
    End Sub
End Class

Public Class SyncTests
    Implements IClassFixture(Of SyncFixture)

    ''' <summary>
    ''' Every licence built here is a primary with salt "salt-1", the default that Post and Request
    ''' also use, and names "B" as its fallback. Passing another URL, such as port 9, points the
    ''' sync at an address with nothing listening.
    ''' </summary>
    Public Shared Function Licence(ByVal guid As String, Optional ByVal fallbackURL As String = "http://127.0.0.1:8082/") As XLicense.Lic
        Return New XLicense.Lic With {.serverType = XLicense.Lic.Enums.ServerType.Primary, .serverGUID = guid, .saltKey = "salt-1", .fallbackServerGUID = "B", .fallbackAutoprovURL = fallbackURL}
    End Function

    Public Shared Function ConfigText(ByVal name As String) As String
        ' Reads the server's config file, which holds the sync time stamps, not the licence file.
        Return IO.File.ReadAllText(IO.Path.Combine(Site(name), "config", AutoprovLibs.v2.Config.FileName))
    End Function

    ''' <summary>
    ''' With the flag set, the config has one PhoneLicenses sync stamped with the current time.
    ''' Without it, ServerSyncs is empty, which the one-licence sync reports as
    ''' Could_not_find_server_sync_type_phone_licences while still copying rows.
    ''' </summary>
    Private Shared Function Config(ByVal withPhoneLicenses As Boolean) As Structures.Config
        Dim c As New Structures.Config
        If withPhoneLicenses Then c.ServerSyncs.Add(New Structures.Config.ServerSync With {.Type = HelpersAutoprov.Enums.Sync.SyncType.PhoneLicenses, .TimeStamp = Now, .BgTaskTimerInMinutes = 15})
        Return c
    End Function

    Private Shared Sub WaitFor(ByVal name As String, ByVal sql As String, ByVal expected As String)
        For i = 1 To 30
            If Query(name, sql) = expected Then Return
            Threading.Thread.Sleep(500)
        Next
        ' Runs the query once more so that a timeout fails with the last value actually seen.
        Assert.Equal(expected, Query(name, sql))
    End Sub

    Private Shared Function Post(ByVal port As Integer, ByVal body As Byte(), Optional ByVal saltKey As String = "salt-1") As Structures.Sync.SyncResponse
        Using wc As New WebClient
            ' Posts raw bytes to the sync_lic endpoint on the given port and decodes the reply
            ' with the given salt key. A key that differs from the answering server's licence salt
            ' will not decode.
            Return HelpersObnorelPublic.Data.DeserializeObject(Of Structures.Sync.SyncResponse)(wc.UploadData(String.Format("http://127.0.0.1:{0}/services.aspx?sync_lic", port), body), True, saltKey)
        End Using
    End Function

    Private Shared Function Request(ByVal requestServer As String, ByVal targetServer As String, Optional ByVal type As Enums.Sync.RequestType = Enums.Sync.RequestType.SendLicensesSyncRequest, Optional ByVal saltKey As String = "salt-1") As Byte()
        ' Only the request type, the two server GUIDs and the salt vary between tests. The time
        ' stamp and licence key EE01 are fixed.
        Dim req As New Structures.Sync.SyncRequest With {.RequestType = type, .RequestServer = requestServer, .TargetServer = targetServer, .TimeStamp = New Date(1899, 12, 31), .LicenseKey = "EE01"}
        Return HelpersObnorelPublic.Data.SerializeObject(req, True, saltKey)
    End Function

    Private Shared Function ErrorsOf(ByVal resp As Structures.Sync.SyncResponse) As SyncError()
        ' Reduces the response to its ordered error types, so Assert.Equal checks the whole list
        ' and Assert.Empty means no errors.
        Return resp.Errors.Select(Function(e) e.Type).ToArray()
    End Function

    <Fact>
    Public Sub ServersPullEachOthersRowsAtStart()
        Exec("a", "INSERT INTO license_codes (GUID, SchemeGUID, CustomerNumber, LicenseKey) VALUES ('LC1', 'S1', 'C1', 'DD01')")
        Exec("a", "INSERT INTO license_codes_params (GUID, LicenseKey, Name, Value) VALUES ('LP1', 'DD01', 'n', 'v')")
        Exec("a", "INSERT INTO license_codes_phone_ids (GUID, LicenseKey, PhoneId, CreatedDate, ChangedDate) VALUES ('PH1', 'DD01', 'M1', NOW(), NOW()), ('PH2', 'DD01', 'M2', NOW(), NOW())")
        ' Server b pulls again when it starts, so a's new rows should appear on b without a sync
        ' being called directly.
        Restart("b", 8082)
        ' GROUP_CONCAT ordered by GUID makes the expected text fixed: both phone IDs give
        ' "PH1,PH2".
        WaitFor("b", "SELECT GROUP_CONCAT(GUID ORDER BY GUID) FROM license_codes_phone_ids WHERE LicenseKey='DD01'", "PH1,PH2")
        Assert.Equal("v", Query("b", "SELECT Value FROM license_codes_params WHERE GUID='LP1'"))
        Assert.Equal("DD01", Query("b", "SELECT LicenseKey FROM license_codes WHERE GUID='LC1'"))
        Assert.Contains("<TimeStamp>" & Today.ToString("yyyy-MM-dd"), ConfigText("b"))

        ' PH1 is old on both servers: its change comes as a phone-id update.
        For Each name In {"a", "b"}
            Exec(name, "UPDATE license_codes_phone_ids SET CreatedDate='2020-01-01', ChangedDate='2020-01-01' WHERE GUID='PH1'")
        Next
        ' On b, PH1 gets status 1 with a fresh ChangedDate, PH2 is deleted and PH3 is added
        ' without dates.
        Exec("b", "UPDATE license_codes_phone_ids SET PhoneStatus=1, ChangedDate=NOW() WHERE GUID='PH1'")
        Exec("b", "DELETE FROM license_codes_phone_ids WHERE GUID='PH2'")
        Exec("b", "INSERT INTO license_codes_phone_ids (GUID, LicenseKey, PhoneId) VALUES ('PH3', 'DD01', 'M3')")
        Restart("a", 8081)
        ' CONCAT joins GUID and status. PH1 with status 1 reads "PH11", and PH3 with status 0
        ' reads "PH30". PH2 is absent, so the delete on b must also reach a.
        WaitFor("a", "SELECT GROUP_CONCAT(CONCAT(GUID, PhoneStatus) ORDER BY GUID) FROM license_codes_phone_ids WHERE LicenseKey='DD01'", "PH11,PH30")
    End Sub

    <Fact>
    Public Sub OneLicenceComesWhateverTheStamp()
        ' All rows carry an old ChangedDate. LC3 uses licence key EE02 and so falls outside the
        ' one-licence request for EE01.
        Exec("b", "INSERT INTO license_codes (GUID, SchemeGUID, CustomerNumber, LicenseKey, ChangedDate) VALUES ('LC2', 'S1', 'C1', 'EE01', '2020-01-01'), ('LC3', 'S1', 'C1', 'EE02', '2020-01-01')")
        Exec("b", "INSERT INTO license_codes_phone_ids (GUID, LicenseKey, PhoneId, CreatedDate, ChangedDate) VALUES ('PH4', 'EE01', 'M4', '2020-01-01', '2020-01-01')")
        Dim cfg = Config(True)
        ' The sync stamp is the current time, so rows older than it are not sent and the count is
        ' 0. Single() asserts that exactly one result, for fallback B, comes back.
        Dim result = dbSync.PhoneLicensing.SyncLicenses(Licence("A"), cfg, 10, Enums.Sync.RequestType.SendLicensesSyncRequest, "").Single()
        Assert.Empty(result.Errors)
        Assert.Equal(0, result.CountLicenseCodes)
        ' SyncLicenses writes the stamp it moved to back into the passed config.
        Assert.Equal(result.TimeStampUpdatedTo, cfg.ServerSyncs(0).TimeStamp)
        Assert.Equal({"B", "http://127.0.0.1:8082/"}, {result.TargetServer.GUID, result.TargetServer.URI})

        ' A one-licence request ignores the stamp: LC2 and PH4 arrive although they are old, and
        ' LC3 stays on b.
        result = dbSync.PhoneLicensing.SyncLicenses(Licence("A"), Config(False), 10, Enums.Sync.RequestType.SendOneLicenseSyncRequest, "EE01").Single()
        Assert.Equal({1, 1}, {result.CountLicenseCodes, result.CountLicenseCodesPhoneIDs})
        Assert.Equal("LC2", Query("a", "SELECT GROUP_CONCAT(GUID) FROM license_codes WHERE LicenseKey LIKE 'EE%'"))
        Assert.Equal({SyncError.Could_not_find_server_sync_type_phone_licences}, result.Errors.Select(Function(e) e.Type).ToArray())
    End Sub

    <Fact>
    Public Sub PullingSideErrors()
        Dim cfg = Config(True)
        Dim stamp = cfg.ServerSyncs(0).TimeStamp
        ' Server b knows only X and A, so a request from Z is refused.
        Dim result = dbSync.PhoneLicensing.SyncLicenses(Licence("Z"), cfg, 10, Enums.Sync.RequestType.SendOneLicenseSyncRequest, "EE01").Single()
        Assert.Equal({SyncError.Request_server_does_not_match}, result.Errors.Select(Function(e) e.Type).ToArray())
        Assert.Equal(0, result.CountLicenseCodes)
        ' A refused sync leaves the config stamp unchanged.
        Assert.Equal(stamp, cfg.ServerSyncs(0).TimeStamp)
        ' An unreachable fallback surfaces as a thrown WebException, not as an entry in Errors.
        Assert.ThrowsAny(Of WebException)(Sub() dbSync.PhoneLicensing.SyncLicenses(Licence("A", "http://127.0.0.1:9/"), cfg, 10, Enums.Sync.RequestType.SendLicensesSyncRequest, ""))
    End Sub

    <Fact>
    Public Sub AnsweringSideErrors()
        Dim licenceB = IO.Path.Combine(Site("b"), "config", XLicense.FileName)
        Dim text = IO.File.ReadAllText(licenceB)
        IO.File.Delete(licenceB)
        ' With its licence file removed, b restarts without a licence. The Finally block puts the
        ' file back and restarts b so that later tests see the fixture state.
        Restart("b", 8082)
        Try
            Assert.Equal({SyncError.Server_license_could_not_be_loaded}, ErrorsOf(Post(8082, Request("A", "B"), "")))
        Finally
            IO.File.WriteAllText(licenceB, text)
            Restart("b", 8082)
        End Try
        ' An empty body is reported as an empty input stream before any decoding.
        Assert.Equal({SyncError.Empty_input_stream_incomming}, ErrorsOf(Post(8081, {})))
        ' A request encrypted with a different salt cannot be decoded by a.
        Assert.Equal({SyncError.Could_not_convert_incoming_data_to_SyncRequest_object}, ErrorsOf(Post(8081, Request("B", "A", saltKey:="other"))))
        ' The target GUID must be the answering server's own GUID.
        Assert.Equal({SyncError.Target_server_does_not_match}, ErrorsOf(Post(8081, Request("B", "B"))))
        Assert.Equal({SyncError.Request_server_does_not_match}, ErrorsOf(Post(8081, Request("X", "A"))))
        Assert.Equal({SyncError.Request_server_does_not_match}, ErrorsOf(Post(8082, Request("Y", "B"))))
        ' Server a refuses the Receive request type. Earlier tests use only the Send types.
        Assert.Equal({SyncError.Wrong_request_type}, ErrorsOf(Post(8081, Request("B", "A", Enums.Sync.RequestType.ReceiveLicensesSyncRequest))))
        Assert.Empty(ErrorsOf(Post(8082, Request("X", "B"))))
    End Sub

End Class
