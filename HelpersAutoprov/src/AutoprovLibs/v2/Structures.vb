Imports LicensedPhoneStatus = AutoprovLibs.v2017.Enums.LicensedPhoneStatus

Namespace AutoprovLibs.v2
    ''' <summary>
    ''' Data shapes for the XML files, database rows and sync messages. DataTableToList fills them
    ''' by matching column names to property names without case, so renaming a property means that
    ''' column is no longer filled.
    ''' </summary>
    Public Class Structures

        Public Class DB
            ''' <summary>
            ''' One row of the schemes table, as read by AutoprovProfile.
            ''' </summary>
            Public Class Scheme
                Public Property GUID As String = ""
                Public Property active As Boolean
                ''' <summary>
                ''' This default stays whenever the validUntil column is NULL, because the
                ''' constructor assigns it only for non-null values.
                ''' </summary>
                Public Property validUntil As Date = New Date(1899, 12, 31)
            End Class
        End Class

        ''' <summary>A scheme with its Apr params, one "name=value" a line of the Apr text.</summary>
        Public Class AutoprovProfile
            Public Property Scheme As New DB.Scheme
            Public Property AprParams As New List(Of HelpersAutoprov.PhoneParams.AprParam)

            ''' <summary>
            ''' The GUID and active columns must be present and non-null; otherwise CStr or CBool
            ''' throws.
            ''' </summary>
            Public Sub New(ByVal drScheme As DataRow, ByVal aprText As String, ByVal taskText As String)
                Scheme.GUID = CStr(drScheme("GUID"))
                Scheme.active = CBool(drScheme("active"))
                If Not IsDBNull(drScheme("validUntil")) Then Scheme.validUntil = CDate(drScheme("validUntil"))
                ' Removing CR first lets both CRLF and LF text split into lines. Each line is cut
                ' at its first "=": "a = b=c" gives Name "a" and Value "b=c". Lines without "=" or
                ' starting with it are skipped.
                For Each line As String In Split(Replace(aprText, vbCr, ""), vbLf)
                    Dim i As Integer = line.IndexOf("="c)
                    If i > 0 Then AprParams.Add(New HelpersAutoprov.PhoneParams.AprParam With {.Name = Trim(line.Substring(0, i)), .Value = Trim(line.Substring(i + 1))})
                Next
            End Sub
        End Class

        ''' <summary>config/extern_scheme_definitions.xml: the schemes of each customer (root extern_schemes).</summary>
        Public Class ExternSchemesDefinition
            ''' <summary>
            ''' Read and written by XmlSerializer, so the property names are the XML element names.
            ''' </summary>
            Public Property Customers As New List(Of Customer)

            Public Class Customer
                Public Property CustomerGUID As String
                Public Property ExternSchemes As New List(Of ExternScheme)

                Public Class ExternScheme
                    Public Property SchemeGUID As String
                    Public Property Description As String
                End Class
            End Class
        End Class

        ''' <summary>
        ''' Property names match the license_codes columns in LicenseCodesColumns. Strings start as
        ''' "" so unfilled columns never leave Nothing. Dates start as MinValue, which NullDate
        ''' saves as NULL.
        ''' </summary>
        Public Class LicenseCode
            Public Property GUID As String = ""
            Public Property SchemeGUID As String = ""
            Public Property BrandID As Integer
            Public Property CustomerNumber As String = ""
            Public Property LicenseKey As String = ""
            Public Property InvoiceNumber As String = ""
            Public Property IsTestKey As Boolean
            Public Property IsActive As Boolean
            Public Property LicenseDate As DateTime
            Public Property ValidUntil As DateTime
            Public Property LicenseCounter As Integer
            Public Property RequestedOn As DateTime
            Public Property ChangedDate As DateTime
            ''' <summary>
            ''' Filled by PhoneLicensing.Fill. In timestamp sync responses they stay empty, because
            ''' the child rows travel in the response's own lists.
            ''' </summary>
            Public Property LicenseCodeParams As New List(Of LicenseCodeParam)
            Public Property LicenseCodePhoneIds As New List(Of LicenseCodePhoneId)
        End Class

        Public Class LicenseCodeParam
            Public Property GUID As String = ""
            Public Property LicenseKey As String = ""
            Public Property Name As String = ""
            Public Property Value As String = ""
            Public Property ChangedDate As DateTime
        End Class

        Public Class LicenseCodePhoneId
            Public Property GUID As String = ""
            Public Property LicenseKey As String = ""
            Public Property PhoneId As String = ""
            ''' <summary>
            ''' Left unset, this is 0, which is Registered.
            ''' </summary>
            Public Property PhoneStatus As LicensedPhoneStatus
            Public Property CreatedDate As DateTime
            Public Property ChangedDate As DateTime
        End Class

        ''' <summary>The server configuration, config/server_config.xml.</summary>
        Public Class Config
            ''' <summary>
            ''' Application_Start uses the entry whose Type is SyncType.PhoneLicenses (151) and
            ''' takes its BgTaskTimerInMinutes as the timer period. With no such entry, or a period
            ''' of 0, no timer starts.
            ''' </summary>
            Public Property ServerSyncs As New List(Of ServerSync)

            Public Class ServerSync
                Public Property Type As Integer
                Public Property TimeStamp As DateTime
                Public Property BgTaskTimerInMinutes As Integer
            End Class
        End Class

        Public Class Sync
            ''' <summary>
            ''' Values run from 0 in declaration order, so Exception is 0.
            ''' </summary>
            Public Enum ErrorType
                Exception
                No_data_received
                Sync_response_is_null
                Could_not_find_server_sync_type_phone_licences
                Could_not_update_sync_time_stamp
                Server_license_could_not_be_loaded
                Empty_input_stream_incomming
                Empty_data_buffer_in_incoming_stream
                Target_server_does_not_match
                Request_server_does_not_match
                Wrong_request_type
                Could_not_convert_incoming_data_to_SyncRequest_object
            End Enum

            Public Class [Error]
                Public Property Type As ErrorType
                Public Property Message As String

                ''' <summary>
                ''' XmlSerializer needs a parameterless constructor to create the object when
                ''' reading XML.
                ''' </summary>
                Public Sub New()
                End Sub

                Public Sub New(ByVal type As ErrorType, ByVal message As String)
                    Me.Type = type
                    Me.Message = message
                End Sub
            End Class

            Public Class SyncRequest
                Public Property RequestType As HelpersAutoprov.Enums.Sync.RequestType
                Public Property TimeStamp As DateTime
                Public Property LicenseKey As String
                Public Property RequestServer As String
                Public Property TargetServer As String
            End Class

            ''' <summary>
            ''' Every list starts empty, so code can AddRange to it without a null check, as
            ''' GetLicenses(licenseKey) does.
            ''' </summary>
            Public Class SyncResponse
                Public Property ResponseServer As String
                Public Property Errors As New List(Of [Error])
                Public Property LicenseCodes As New List(Of LicenseCode)
                Public Property LicenseCodesParams As New List(Of LicenseCodeParam)
                Public Property LicenseCodesPhoneIDs As New List(Of LicenseCodePhoneId)
                Public Property PhoneIdsUpdates As New List(Of LicenseCodePhoneId)
                Public Property PhoneIdsDeletes As New List(Of String)
            End Class

            Public Class SyncResult
                ''' <summary>
                ''' Server is the nested class below, describing one side of a sync.
                ''' </summary>
                Public Property RequesterServer As Server
                Public Property TargetServer As Server
                Public Property Errors As New List(Of [Error])
                Public Property CountLicenseCodes As Integer
                Public Property CountLicenseCodesParams As Integer
                Public Property CountLicenseCodesPhoneIDs As Integer
                Public Property CountLicenseCodesLogs As Integer
                Public Property CountLicenseCodesPhoneIDsDeletes As Integer
                Public Property CountUpdateErrors As Integer
                ''' <summary>
                ''' Set to the new sync stamp when it is updated.
                ''' </summary>
                Public Property TimeStampUpdatedTo As DateTime

                Public Class Server
                    Public Property GUID As String
                    Public Property URI As String
                    Public Property Description As String
                End Class
            End Class
        End Class

    End Class
End Namespace
