' Synchronises phone licence data between a primary server and its fallback server over HTTP. On
' the sending side, SyncLicenses picks the partner servers from the server licence and calls
' SendSyncRequest once per partner. SendSyncRequest posts a serialized SyncRequest, deserializes
' the SyncResponse, writes its rows through Queries.Sync and advances the stored sync timestamp in
' the config. On the receiving side, ReceiveSyncRequest checks the request against its own licence
' and gathers the rows, and StreamSyncResponse writes them back as bytes. Both ends serialize with
' the licence salt key, so the keys must agree for either side to read the other's data.
Imports HelpersObnorelPublic
Imports AutoprovLibs.v2.Structures
Imports AutoprovLibs.v2.Structures.Sync

Namespace HelpersAutoprov
Public Class dbSync


    Public Class PhoneLicensing

        ''' <summary>
        ''' Sync one server licences to the target server
        ''' </summary>
        ''' <param name="xLicense">Server license</param>
        ''' <param name="config">Server configuration</param>
        ''' <param name="requestTimeout">Reequest timeout (sec)</param>
        ''' <param name="requestType">Type of request (licenses/one license)</param>
        ''' <param name="licenseKey">Specific keylicense</param>
        Public Shared Function SyncLicenses(ByVal xLicense As XLicense.Lic, ByVal config As Structures.Config, ByVal requestTimeout As Integer, requestType As Enums.Sync.RequestType, licenseKey As String) As List(Of Structures.Sync.SyncResult)
            ' Holds one result per partner server contacted; a server type other than Primary or
            ' Fallback returns it empty.
            Dim oResults As New List(Of Structures.Sync.SyncResult)

            ' This lower bound is used when no phone licence sync entry exists or a single licence
            ' is asked for, so all rows qualify.
            Dim defaultTimeStamp As DateTime = New DateTime(1899, 12, 31)


            Dim serverSync As Config.ServerSync
            If requestType = Enums.Sync.RequestType.SendLicensesSyncRequest Then
                serverSync = config.ServerSyncs.Find(Function(x) x.Type = Enums.Sync.SyncType.PhoneLicenses)
                If Not serverSync Is Nothing Then
                    ' For a bulk sync the lower bound is the last stored sync time minus one
                    ' background-timer period, so rows in that overlap are asked for again. For
                    ' example, a TimeStamp of 10:00 with BgTaskTimerInMinutes 15 gives 09:45.
                    defaultTimeStamp = serverSync.TimeStamp.AddMinutes(-serverSync.BgTaskTimerInMinutes)
                End If
            ElseIf requestType = Enums.Sync.RequestType.SendOneLicenseSyncRequest Then

            End If


            ' A primary server has a single partner, its fallback. The requester and target
            ' details are filled in after the call because SendSyncRequest does not set them.
            If xLicense.serverType = XLicense.Enums.ServerType.Primary Then

                'Synchronize all phone licenses with the fallback server if the server is Primary server
                Dim result As Structures.Sync.SyncResult = SendSyncRequest(config, requestTimeout, xLicense.Licensing.UseInternRequest, xLicense.serverGUID, xLicense.fallbackServerGUID, requestType, defaultTimeStamp, licenseKey, xLicense.saltKey, xLicense.fallbackAutoprovURL)
                result.RequesterServer = New Structures.Sync.SyncResult.Server
                result.RequesterServer.GUID = xLicense.serverGUID
                result.RequesterServer.URI = xLicense.autoprovURL

                result.TargetServer = New Structures.Sync.SyncResult.Server
                result.TargetServer.GUID = xLicense.fallbackServerGUID
                result.TargetServer.Description = xLicense.fallbackDescription
                result.TargetServer.URI = xLicense.fallbackAutoprovURL

                oResults.Add(result)


            ElseIf xLicense.serverType = XLicense.Enums.ServerType.Fallback Then

                ' A fallback server contacts each enabled primary server in turn, each with the
                ' same timestamp and licence key, and each gets its own result entry. Disabled
                ' primaries are skipped and get no entry.
                For Each primaryServer As XLicense.LicPrimaryServer In xLicense.PrimaryServers.FindAll(Function(x) x.Enabled)
                    Dim result As Structures.Sync.SyncResult = SendSyncRequest(config, requestTimeout, xLicense.Licensing.UseInternRequest, xLicense.serverGUID, primaryServer.ServerGUID, requestType, defaultTimeStamp, licenseKey, xLicense.saltKey, primaryServer.AutoprovURL)
                    result.RequesterServer = New Structures.Sync.SyncResult.Server
                    result.RequesterServer.GUID = xLicense.serverGUID
                    result.RequesterServer.URI = xLicense.autoprovURL

                    result.TargetServer = New Structures.Sync.SyncResult.Server
                    result.TargetServer.GUID = primaryServer.ServerGUID
                    result.TargetServer.Description = primaryServer.Description
                    result.TargetServer.URI = primaryServer.AutoprovURL

                    oResults.Add(result)
                Next

            End If


            Return oResults
        End Function

        ''' <summary>
        ''' Sends a synchronization request to the target server.
        ''' </summary>
        ''' <param name="config">Server configuration</param>
        ''' <param name="requestTimeout">Request timeout (sec)</param>
        ''' <param name="licensingUseInternRequest">Use internal proxy request</param>
        ''' <param name="requestServerGUID">Request server GUID</param>
        ''' <param name="targetServerGUID">Target server GUID</param>
        ''' <param name="requestType">Type of request (licenses/one license)</param>
        ''' <param name="timeStamp">Default timestamp</param>
        ''' <param name="licenseKey">Specific keylicense</param>
        ''' <param name="saltKey">Salt key</param>
        ''' <param name="targetServerBaseURL">Target server base URL</param>
        Public Shared Function SendSyncRequest(ByVal config As Structures.Config, ByVal requestTimeout As Integer, ByVal licensingUseInternRequest As Boolean, ByVal requestServerGUID As String, ByVal targetServerGUID As String, ByVal requestType As Enums.Sync.RequestType, timeStamp As DateTime, licenseKey As String, saltKey As String, ByVal targetServerBaseURL As String) As AutoprovLibs.v2.Structures.Sync.SyncResult
            ' A missing, unreadable or rejected reply is recorded in the result's Errors rather
            ' than thrown. Counts and the new timestamp are only filled when the partner sent data
            ' without errors.
            Dim oResult As New AutoprovLibs.v2.Structures.Sync.SyncResult

            'Build the request
            Dim req As New AutoprovLibs.v2.Structures.Sync.SyncRequest
            req.RequestType = requestType
            req.TimeStamp = timeStamp
            req.LicenseKey = licenseKey
            req.RequestServer = requestServerGUID
            req.TargetServer = targetServerGUID
            ' The request is serialized with the salt key, and the receiver deserializes it with
            ' its own licence salt key, so a mismatch makes the receiver answer with a conversion
            ' error.
            Dim reqBinary As Byte() = Data.SerializeObject(req, True, saltKey)

            Dim url As String = String.Format("{0}services.aspx?sync_lic", targetServerBaseURL)


            ' ServicePointManager is process-wide, so this TLS setting applies to every later
            ' outgoing connection in the application, not only this one.
            Net.ServicePointManager.SecurityProtocol = Net.SecurityProtocolType.Tls12 Or Net.SecurityProtocolType.Tls11

            Dim wc As New System.Net.WebClient
            wc.UploadData(url, "POST", reqBinary)


            'Send the request to the target server
            Dim reqWebReq As System.Net.WebRequest = System.Net.WebRequest.Create(url)
            reqWebReq.Method = "POST"
            reqWebReq.ContentType = "application/octet-stream"
            reqWebReq.ContentLength = reqBinary.Length
            ' Zero or a negative value leaves the WebRequest default timeout in place.
            If requestTimeout > 0 Then reqWebReq.Timeout = requestTimeout * 1000             'Timeout specified in seconds (pass to milliseconds)
            Dim reqStream As System.IO.Stream = reqWebReq.GetRequestStream()
            reqStream.Write(reqBinary, 0, reqBinary.Length)
            reqStream.Flush()
            reqStream.Close()

            'Receive the response
            Dim responseTimeStamp As DateTime = Now
            ' The responseTimeStamp just above is taken before waiting for the reply. On success
            ' it becomes the stored sync TimeStamp, from which the next bulk sync derives its
            ' lower bound.
            Dim respBinary As Byte() = Nothing
            Dim respWebReq As System.Net.WebResponse = Nothing
            Try
                ' A failed call, such as a timeout or an error status, is recorded with its
                ' message. respBinary then stays Nothing, so the No_data_received error is added
                ' as well.
                respWebReq = reqWebReq.GetResponse
            Catch ex As Exception
                oResult.Errors.Add(New Sync.Error(AutoprovLibs.v2.Structures.Sync.ErrorType.Exception, ex.Message))
            End Try

            If Not respWebReq Is Nothing Then
                Dim respStream As System.IO.Stream = respWebReq.GetResponseStream()
                Dim binReader As New System.IO.BinaryReader(respStream)
                Dim iContentLength As Integer = Convert.ToInt32(respWebReq.ContentLength)
                ' Reads as many bytes as the response declares in its Content-Length header.
                respBinary = binReader.ReadBytes(iContentLength)
                binReader.Close()
                respStream.Close()
                respWebReq.Close()
            End If

            If Not respBinary Is Nothing AndAlso respBinary.Length > 0 Then
                Dim resp As Structures.Sync.SyncResponse = Data.DeserializeObject(Of Structures.Sync.SyncResponse)(respBinary, True, saltKey)
                If resp Is Nothing Then
                    oResult.Errors.Add(New Structures.Sync.Error(AutoprovLibs.v2.Structures.Sync.ErrorType.Sync_response_is_null, ""))
                Else
                    ' Errors reported by the partner replace the local list, and none of the
                    ' response data is written.
                    If resp.Errors.Count > 0 Then
                        oResult.Errors = resp.Errors
                    Else

                        'Process the results
                        Dim countErrors As Integer = 0
                        Dim countAddedLicenseCode As Integer = 0
                        Dim countAddedLicenseCodeParams As Integer = 0
                        Dim countAddedLicenseCodePhoneIDs As Integer = 0
                        Dim countAddedLicenseCodeLogs As Integer = 0
                        Dim countDeletedLicenseCodePhoneIDs As Integer = 0

                        'Update phoneIDs
                        Queries.Sync.UpdatePhoneIDs(resp.PhoneIdsUpdates)

                        'Save licensecodes
                        Queries.Sync.SaveLicenseCodes(licensingUseInternRequest, resp.LicenseCodes, countErrors, 0, countAddedLicenseCode)

                        'Save licensecodes params
                        Queries.Sync.SaveLicenseCodesParams(resp.LicenseCodesParams, countErrors, 0, countAddedLicenseCodeParams)

                        'Save licensecodes phoneIDs
                        Queries.Sync.SaveLicenseCodesPhoneIDs(resp.LicenseCodesPhoneIDs, countErrors, 0, countAddedLicenseCodePhoneIDs)

                        'delete phoneIDs
                        Queries.Sync.DeletePhoneIDs(resp.PhoneIdsDeletes, countErrors, countDeletedLicenseCodePhoneIDs)

                        'summarise processed data into result
                        oResult.CountLicenseCodes = countAddedLicenseCode
                        ' The Queries.Sync writes above run in a fixed order: phone ID updates,
                        ' then licence codes, their parameters, their phone IDs, and finally phone
                        ' ID deletions. The counters passed to them are copied into the result
                        ' here.
                        oResult.CountLicenseCodesParams = countAddedLicenseCodeParams
                        oResult.CountLicenseCodesPhoneIDs = countAddedLicenseCodePhoneIDs
                        oResult.CountLicenseCodesLogs = countAddedLicenseCodeLogs
                        oResult.CountLicenseCodesPhoneIDsDeletes = countDeletedLicenseCodePhoneIDs
                        oResult.CountUpdateErrors = countErrors

                        'Set timeStamp
                        Dim serverSync As Config.ServerSync = config.ServerSyncs.Find(Function(x) x.Type = Enums.Sync.SyncType.PhoneLicenses)
                        ' This runs for both request types, so a successful single-licence sync
                        ' also moves the stored PhoneLicenses timestamp forward.
                        If serverSync Is Nothing Then
                            oResult.Errors.Add(New Structures.Sync.Error(AutoprovLibs.v2.Structures.Sync.ErrorType.Could_not_find_server_sync_type_phone_licences, ""))
                        Else

                            'Set time stamp
                            serverSync.TimeStamp = responseTimeStamp

                            'Save config to xml
                            If AutoprovLibs.v2.Config.SaveConfig(config) Then
                                ' Set only when SaveConfig writes the config back. A failed save
                                ' adds an error, while the rows written above stay written.
                                oResult.TimeStampUpdatedTo = responseTimeStamp
                            Else
                                oResult.Errors.Add(New Structures.Sync.Error(AutoprovLibs.v2.Structures.Sync.ErrorType.Could_not_update_sync_time_stamp, ""))
                            End If

                        End If

                    End If
                End If
            Else

                oResult.Errors.Add(New Structures.Sync.Error(AutoprovLibs.v2.Structures.Sync.ErrorType.No_data_received, ""))
            End If

            Return oResult
        End Function

        ''' <summary>
        ''' Receives sync request by fallback server from primary server 
        ''' </summary>
        ''' <param name="xlicense">Fallback server license</param>
        ''' <param name="inputStream">Incomming stream</param>
        ''' <param name="contentLength">Input stream content lenght</param>
        Public Shared Function ReceiveSyncRequest(ByVal xlicense As XLicense.Lic, ByVal inputStream As IO.Stream, contentLength As Integer) As SyncResponse

            ' Returns either a response holding only errors or the response built by Queries.Sync.
            ' The early returns cover a missing licence, a zero content length and an empty read
            ' buffer.
            Dim oResult As New SyncResponse


            If xlicense Is Nothing Then
                oResult.Errors.Add(New Structures.Sync.Error(AutoprovLibs.v2.Structures.Sync.ErrorType.Server_license_could_not_be_loaded, ""))
                Return oResult
            End If

            If contentLength = 0 Then
                oResult.Errors.Add(New Structures.Sync.Error(AutoprovLibs.v2.Structures.Sync.ErrorType.Empty_input_stream_incomming, ""))
                Return oResult
            End If


            Dim reqBinary As Byte() = HelpersObnorelPublic.InOut.StreamToByteArray(inputStream, contentLength)
            If reqBinary Is Nothing OrElse reqBinary.Length = 0 Then
                oResult.Errors.Add(New Structures.Sync.Error(AutoprovLibs.v2.Structures.Sync.ErrorType.Empty_data_buffer_in_incoming_stream, ""))
                Return oResult
            End If

            'Convert incoming stream to SynRequest object
            Try
                ' Set before deserializing, so error responses name the server that produced them.
                oResult.ResponseServer = xlicense.serverGUID
                Dim req As SyncRequest = Data.DeserializeObject(Of SyncRequest)(reqBinary, True, xlicense.saltKey)


                'Validations
                If req.TargetServer <> xlicense.serverGUID Then oResult.Errors.Add(New Structures.Sync.Error(ErrorType.Target_server_does_not_match, ""))

                ' Validation errors accumulate rather than returning early, so one reply can
                ' report a target mismatch and a requester mismatch together. A primary accepts
                ' requests only from its own fallback server, while a fallback accepts them from
                ' any server in its PrimaryServers list. Other server types skip the requester
                ' check.
                If xlicense.serverType = XLicense.Enums.ServerType.Primary Then

                    'If the receiver server is a primary proxy
                    If req.RequestServer <> xlicense.fallbackServerGUID Then oResult.Errors.Add(New Structures.Sync.Error(ErrorType.Request_server_does_not_match, ""))

                ElseIf xlicense.serverType = XLicense.Enums.ServerType.Fallback Then

                    'If the receiver server is a fallback server
                    Dim ps As XLicense.LicPrimaryServer = xlicense.PrimaryServers.Find(Function(x) x.ServerGUID = req.RequestServer)
                    If ps Is Nothing Then oResult.Errors.Add(New Structures.Sync.Error(ErrorType.Request_server_does_not_match, ""))

                End If


                ' Only the two Send request types are served; the Receive request types and any
                ' other value are rejected.
                If Not req.RequestType = Enums.Sync.RequestType.SendLicensesSyncRequest _
                    And Not req.RequestType = Enums.Sync.RequestType.SendOneLicenseSyncRequest Then
                    oResult.Errors.Add(New Structures.Sync.Error(ErrorType.Wrong_request_type, ""))
                End If


                ' A bulk request is answered by selecting on the requester's timestamp, and a
                ' single request by selecting on its licence key. Either way the query result is
                ' returned in place of oResult.
                If oResult.Errors.Count = 0 Then
                    If req.RequestType = Enums.Sync.RequestType.SendLicensesSyncRequest Then
                        Return Queries.Sync.GetLicenses(req.TimeStamp)
                    ElseIf req.RequestType = Enums.Sync.RequestType.SendOneLicenseSyncRequest Then
                        Return Queries.Sync.GetLicenses(req.LicenseKey)
                    End If

                End If

            Catch ex As Exception
                ' Any exception in the block is reported as this one error type, and its message
                ' is dropped. That includes a deserialization failure from a different salt key
                ' and a failure inside the Queries.Sync lookups.
                oResult.Errors.Add(New Structures.Sync.Error(ErrorType.Could_not_convert_incoming_data_to_SyncRequest_object, ""))
            End Try

            Return oResult
        End Function


        ''' <summary>
        ''' Stream sync response back to requester
        ''' </summary>
        Public Shared Sub StreamSyncResponse(ByVal syncResponse As SyncResponse, ByVal saltKey As String)
            'Return get license response to primary proxy
            Dim resBinary As Byte() = Data.SerializeObject(syncResponse, True, saltKey)
            ' The caller must pass the same salt key the requester uses, because SendSyncRequest
            ' deserializes the reply with it. The bytes go out as an octet stream named data.bin.
            HTTP.ResponseBYTE(resBinary, "data.bin", HTTP.ResponseType.OctetStream, Nothing)

        End Sub
    End Class


End Class
End Namespace
