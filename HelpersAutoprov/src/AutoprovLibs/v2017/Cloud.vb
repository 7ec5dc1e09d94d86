Imports System.Web.HttpContext
Imports LicensedPhoneStatus = AutoprovLibs.v2017.Enums.LicensedPhoneStatus

Namespace AutoprovLibs.v2017
    Public Class Cloud

        ''' <summary>
        ''' Starting value of TrialExpiryDays in each new response license. SetExipryDays overwrites
        ''' it with 0 or the real remaining time, so it stays only in responses built without that
        ''' call, such as a PhoneStartup request that finds no license rows or whose lookup fails.
        ''' </summary>
        Private Const pDefaultTrialDays As Integer = 7

        Public Class Enums
            ''' <summary>
            ''' Request type codes. The XmlEnum attributes make each member serialize in the
            ''' response XML as its number, so RegisterPhone appears as "6031" and not as its name.
            ''' DoTask maps any value not listed here to NotSet.
            ''' </summary>
            Public Enum RequestType
                <System.Xml.Serialization.XmlEnum("0")> NotSet = 0
                <System.Xml.Serialization.XmlEnum("6021")> PhoneStartup = 6021
                <System.Xml.Serialization.XmlEnum("6031")> RegisterPhone = 6031
                <System.Xml.Serialization.XmlEnum("6041")> UnregisterPhone = 6041
                <System.Xml.Serialization.XmlEnum("6061")> CheckLicense = 6061
            End Enum
        End Class

        Public Class Request
            ''' <summary>
            ''' Request type taken from the URL query; DoTask checks it against the defined members
            ''' before use.
            ''' </summary>
            Public Property requ As Enums.RequestType
            ''' <summary>
            ''' Base64 text of the AES-encrypted, semicolon-separated name=value list that DoTask
            ''' decrypts into Licenscing.
            ''' </summary>
            Public Property Data As String
        End Class

        Public Class IncomingParams
            'Licensing
            Public Class PhoneConfiguration
                Public Property sessionid As String
                'identification
                Public Property bid As Integer
                Public Property pid As Integer
                Public Property lic As String
                Public Property prevlicid As String
                Public Property lcid As Integer
                Public Property id As String
                Public Property winuser As String
                Public Property workgroup As String
                Public Property domain As String
                Public Property comname As String
                'id param 10
                Public Property pcip As String
                'int user pass
                Public Property intusername As String
                Public Property intpassword As String
                Public Property akticketid As String
                'authentification
                Public Property user As String
                Public Property auth As String
                Public Property display As String
                Public Property password As String
                'server guid
                Public Property server_guid As String
            End Class
            ''' <summary>
            ''' Request parameters after decryption. Tools.ParseRequestData normalizes them in
            ''' place, and the same object is echoed back as RequestData in every response, error
            ''' replies included.
            ''' </summary>
            Public Class Licenscing
                'Identification
                Public Property SchemeGUID As String   'text50
                Public Property PartnerID As Integer
                Public Property MachineID As String
                Public Property PrevMachineID As String

                Public Property LCID As Integer
                'Authorization
                Public Property CustomerNumber As String
                Public Property LicenseKey As String
                'Curent window
                Public Property ParentWindow As String  'f.e. customerdetails
                Public Property SessionID As String
                Public Property BrandID As Integer
            End Class
            Public Class CheckLicense
                Public Property aid As String
                Public Property licid As String
                Public Property lcid As String
                Public Property tagstr As String
                Public Property winuser As String
                Public Property localip As String
                Public Property vid As String
                Public Property user As String
                Public Property sessionid As String
            End Class
        End Class

        ''' <summary>
        ''' Error entry serialized into the response. Inside Cloud it shadows System.Exception,
        ''' which is why DoTask names System.Exception in full for the lookup failure. Message may
        ''' be empty when created; Tools.SetExceptionsInfo fills it from the code name before
        ''' serialization, and InnerException forms a chain that is filled the same way.
        ''' </summary>
        Public Class [Exception]
            Public Property Code As ExceptionCode
            Public Property Message As String
            Public Property InnerException As [Exception]
            ''' <summary>
            ''' DoTask's empty-field checks use codes in the 2000s. The scheme and license lookups
            ''' use the 3000s, a failed registration save uses the 6000s, and 9999 carries the text
            ''' of a System.Exception reported by the PhoneStartup lookup. XmlEnum makes each code
            ''' serialize as its number.
            ''' </summary>
            Public Enum ExceptionCode
                <System.Xml.Serialization.XmlEnum("0")> NotSet = 0

                <System.Xml.Serialization.XmlEnum("1001")> Unknown_request_type = 1001

                <System.Xml.Serialization.XmlEnum("2011")> Empty_scheme_guid = 2011
                <System.Xml.Serialization.XmlEnum("2021")> Empty_machine_ID = 2021
                <System.Xml.Serialization.XmlEnum("2031")> BID_is_null = 2031
                <System.Xml.Serialization.XmlEnum("2041")> PID_is_null = 2041
                <System.Xml.Serialization.XmlEnum("2051")> LCID_is_null = 2051
                <System.Xml.Serialization.XmlEnum("2061")> License_key_is_null = 2061
                <System.Xml.Serialization.XmlEnum("2071")> Customer_number_is_null = 2071

                <System.Xml.Serialization.XmlEnum("3011")> Scheme_not_found = 3011
                <System.Xml.Serialization.XmlEnum("3013")> Scheme_not_active = 3013
                <System.Xml.Serialization.XmlEnum("3015")> Scheme_no_more_active = 3015
                <System.Xml.Serialization.XmlEnum("3031")> Brand_id_does_not_match = 3031
                <System.Xml.Serialization.XmlEnum("3051")> License_not_found = 3051
                <System.Xml.Serialization.XmlEnum("3055")> license_not_active = 3055
                <System.Xml.Serialization.XmlEnum("3057")> license_exipred = 3057
                <System.Xml.Serialization.XmlEnum("3071")> Customer_number_does_not_match = 3071
                <System.Xml.Serialization.XmlEnum("3081")> Max_number_of_licenses_reached = 3081
                <System.Xml.Serialization.XmlEnum("3091")> Phone_has_not_been_yet_registered = 3091
                <System.Xml.Serialization.XmlEnum("6021")> Could_not_save_registration_in_db = 6021
                <System.Xml.Serialization.XmlEnum("6023")> Could_not_save_unregistration_in_db = 6023

                <System.Xml.Serialization.XmlEnum("9999")> External_exception = 9999
            End Enum
        End Class

        ''' <summary>
        ''' Root object of every reply, serialized by ResponseXML under the element name
        ''' EnterpriseCloudResponse. LicenseData is Nothing when DoTask stops during validation.
        ''' </summary>
        Public Class Response_Licensing
            Public Property RequestType As Enums.RequestType
            Public Property RequestTypeString As String
            Public Property RequestData As IncomingParams.Licenscing
            Public Property Exceptions As List(Of [Exception])
            Public Property LicenseData As License
            Public Property SDKLicensedFunctionality As String

            ''' <summary>
            ''' Licensing state sent back to the phone. A date of 1899-12-31 means "no date" and is
            ''' tested elsewhere with Year &gt; 1899. The Action...Success flags show which
            ''' requested action completed.
            ''' </summary>
            Public Class License
                Public Property SchemeGUID As String
                Public Property MachineID As String
                Public Property BrandID As Integer
                Public Property IsActive As Boolean
                Public Property IsTrial As Boolean
                Public Property LicenseKey As String
                Public Property CustomerNumber As String
                Public Property InvoiceNumber As String
                Public Property LicenseDate As DateTime
                Public Property ValidUntil As DateTime
                Public Property NumberOfLicenses As Integer
                Public Property TrialRequestedOn As DateTime
                Public Property TrialExpiryDays As Integer
                Public Property TrialExpiryHours As Integer
                Public Property TrialExpiryMinutes As Integer
                Public Property Registered As Boolean
                Public Property ActionRegistrationSuccess As Boolean
                Public Property ActionUnregistrationSuccess As Boolean
                Public Property ActionLicenseCheckSuccess As Boolean
                Public Property RegisteredPhones As Integer
                ''' <summary>
                ''' Phone parameters from the scheme profile merged with license-specific
                ''' parameters. In the shown code only SetPhoneLicense fills this list, so only
                ''' PhoneStartup replies carry entries.
                ''' </summary>
                Public Property Params As New List(Of Param)
                Public Class Enums
                    Public Enum PhoneStatus
                        Registered
                        Unregistered
                    End Enum
                End Class
                Public Class Param
                    Public Property Name As String
                    Public Property Value As String
                    ''' <summary>
                    ''' Empty, a value taken from the profile's \skiplist entry, or "ALWAYS" for
                    ''' values that come from the license itself.
                    ''' </summary>
                    Public Property Skip As String
                End Class
            End Class
        End Class

        Public Class Tools

            ''' <summary>
            ''' Normalizes the decrypted fields in place before any check runs. This way the
            ''' empty-string tests in DoTask and the customer number comparisons in RegisterPhone,
            ''' UnregisterPhone and CheckLicense all see trimmed values.
            ''' </summary>
            Public Shared Sub ParseRequestData(ByRef data As IncomingParams.Licenscing)
                'Identification
                data.MachineID = Trim(data.MachineID)
                data.PrevMachineID = Trim(data.PrevMachineID)
                data.SchemeGUID = Trim(data.SchemeGUID)
                'Authorization
                data.CustomerNumber = Trim(data.CustomerNumber)
                data.LicenseKey = Trim(data.LicenseKey)
                ' Strips one leading "7107-", so a customer number sent as "7107-12345" is
                ' compared as "12345". StartsWith ensures the match is at the front, and Replace
                ' with start 1 and count 1 removes only that first occurrence.
                If data.CustomerNumber > "" AndAlso data.CustomerNumber.StartsWith("7107-") Then
                    data.CustomerNumber = Replace(data.CustomerNumber, "7107-", "", 1, 1)
                End If
                ' Keeps only hexadecimal digits and drops dashes, spaces and every other
                ' character. For example "ab-12 CD-ZZ" becomes "ab12CD"; letter case is kept.
                data.LicenseKey = System.Text.RegularExpressions.Regex.Replace(data.LicenseKey, "[^a-fA-F0-9]", "")
            End Sub

            ''' <summary>
            ''' Builds a blank license that echoes scheme, brand and machine from the request. Each
            ''' Services path starts from this object, so any field a path doesn't set reaches the
            ''' response with these defaults.
            ''' </summary>
            Public Shared Function InitResponseLicense(requestData As IncomingParams.Licenscing) As Response_Licensing.License
                Dim license = New Response_Licensing.License
                license.SchemeGUID = requestData.SchemeGUID
                license.BrandID = requestData.BrandID
                license.MachineID = requestData.MachineID

                license.CustomerNumber = ""
                license.LicenseKey = ""
                license.InvoiceNumber = ""
                license.IsTrial = False
                license.IsActive = False
                ' 1899-12-31 is the "no date" value; SetExipryDays and the scheme and license date
                ' checks treat any date in year 1899 or earlier as unset.
                license.LicenseDate = New Date(1899, 12, 31)
                license.ValidUntil = New Date(1899, 12, 31)
                license.TrialRequestedOn = New Date(1899, 12, 31)
                license.RegisteredPhones = 0
                license.NumberOfLicenses = 0
                license.TrialExpiryDays = pDefaultTrialDays
                license.TrialExpiryHours = 0
                license.TrialExpiryMinutes = 0
                license.Registered = False
                license.ActionRegistrationSuccess = False
                license.ActionUnregistrationSuccess = False
                license.ActionLicenseCheckSuccess = False
                Return license
            End Function

            ''' <summary>
            ''' Splits the time left until ValidUntil into whole days, hours and minutes, but only
            ''' for trial licenses with a real end date. For example, an end 2 days 5 hours 30
            ''' minutes ahead of Now gives 2, 5 and 30. A past end date gives negative parts, and
            ''' non-trial or undated licenses get 0 for all three. Callers must set IsTrial and
            ''' ValidUntil before calling.
            ''' </summary>
            Public Shared Sub SetExipryDays(license As Response_Licensing.License)
                license.TrialExpiryDays = 0
                license.TrialExpiryHours = 0
                license.TrialExpiryMinutes = 0
                If license.IsTrial And license.ValidUntil.Year > 1899 Then
                    Dim diff = license.ValidUntil.Subtract(Now)
                    license.TrialExpiryDays = diff.Days
                    license.TrialExpiryHours = diff.Hours
                    license.TrialExpiryMinutes = diff.Minutes
                End If
            End Sub

            ''' <summary>
            ''' Runs just before serialization so that each listed error, and each error chained
            ''' under it, carries readable text.
            ''' </summary>
            Public Shared Sub SetExceptionsInfo(exceptions As List(Of [Exception]))
                For Each ex In exceptions
                    SetExceptionInfo(ex)
                Next
            End Sub

            ''' <summary>
            ''' Fills an empty Message with the enum member name: Code 3051 with no message becomes
            ''' "License_not_found". A message already set, such as the text of a caught
            ''' System.Exception, is kept. The recursion follows InnerException until it reaches
            ''' Nothing.
            ''' </summary>
            Private Shared Sub SetExceptionInfo(ex As [Exception])
                If ex IsNot Nothing Then
                    If ex.Message = "" Then
                        ex.Message = [Enum].GetName(GetType(Exception.ExceptionCode), ex.Code)
                    End If
                    SetExceptionInfo(ex.InnerException)
                End If
            End Sub

        End Class

        ''' <summary>
        ''' Request handling for the licensing endpoint. DoTask reads and validates the request and
        ''' dispatches by type to one of the license methods. Each of its exit paths writes exactly
        ''' one reply through ResponseXML.
        ''' </summary>
        Public Class Services

            ''' <summary>
            ''' Validation runs in stages and answers as soon as a stage fails: unknown type first,
            ''' then all missing fields together, then the scheme profile. Only when all stages pass
            ''' is the type-specific method called. A RegisterPhone request missing both key and
            ''' customer number gets a reply listing both 2061 and 2071, and no lookup is made.
            ''' </summary>
            Public Shared Sub DoTask()
                Dim exceptions = New List(Of [Exception])
                'Request
                Dim request = HelpersObnorelPublic.Data.QueryStringToObject(Of Request)(Current.Request.Url.Query)
                Dim requestType As Enums.RequestType = Enums.RequestType.NotSet
                ' TryParse also accepts numeric values that are not members, so IsDefined sends
                ' such values back to NotSet, which is then answered with Unknown_request_type.
                If [Enum].TryParse(request.requ, False, requestType) Then
                    If [Enum].IsDefined(GetType(Enums.RequestType), requestType) = False Then
                        requestType = Enums.RequestType.NotSet
                    End If
                End If

                'Request Data
                Dim sData = request.Data
                ' Base64 text may contain "+", which query-string decoding reads as a space.
                ' Putting it back lets the Base64 decode inside Decryption.String2String succeed.
                sData = Replace(sData, " ", "+")
                sData = AESCrypto.Decryption.String2String(sData)
                ' The decrypted text separates name=value pairs with ";", as in the
                ' AESCrypto.DoTask sample. Turning them into "&" lets it be read as a query string
                ' into Licenscing.
                sData = Replace(sData, ";", "&")
                Dim licensingData = HelpersObnorelPublic.Data.QueryStringToObject(Of IncomingParams.Licenscing)(sData)
                Tools.ParseRequestData(licensingData)

                ' The payload is decrypted and normalized before this check so that even an
                ' unknown-type reply can echo the request data.
                If requestType = Enums.RequestType.NotSet Then
                    exceptions.Add(New [Exception] With {.Code = [Exception].ExceptionCode.Unknown_request_type})
                    ResponseXML(exceptions, requestType, licensingData, Nothing, "")
                    Exit Sub
                End If

                ' Each missing field adds its own error instead of stopping at the first, so one
                ' reply reports all of them. PhoneStartup requests need only these four fields.
                If licensingData.SchemeGUID = "" Then exceptions.Add(New [Exception] With {.Code = [Exception].ExceptionCode.Empty_scheme_guid})
                If licensingData.MachineID = "" Then exceptions.Add(New [Exception] With {.Code = [Exception].ExceptionCode.Empty_machine_ID})
                If licensingData.PartnerID = 0 Then exceptions.Add(New [Exception] With {.Code = [Exception].ExceptionCode.PID_is_null})
                If licensingData.LCID = 0 Then exceptions.Add(New [Exception] With {.Code = [Exception].ExceptionCode.LCID_is_null})

                ' Only these three types work on one specific license key, so only they also
                ' require the key and the customer number.
                If requestType = Enums.RequestType.RegisterPhone _
                Or requestType = Enums.RequestType.UnregisterPhone _
                Or requestType = Enums.RequestType.CheckLicense Then
                    If licensingData.LicenseKey = "" Then exceptions.Add(New [Exception] With {.Code = [Exception].ExceptionCode.License_key_is_null})
                    If licensingData.CustomerNumber = "" Then exceptions.Add(New [Exception] With {.Code = [Exception].ExceptionCode.Customer_number_is_null})
                End If

                If exceptions.Count > 0 Then
                    ResponseXML(exceptions, requestType, licensingData, Nothing, "")
                    Exit Sub
                End If

                ' The profile is looked up by scheme GUID. A missing profile or one with an empty
                ' GUID counts as not found. The ElseIf chain reports only the first of not found,
                ' inactive and expired.
                Dim profile = HelpersAutoprov.Profiles.GetProfile(licensingData.SchemeGUID)
                If profile Is Nothing OrElse profile.Scheme.GUID = "" Then
                    exceptions.Add(New [Exception] With {.Code = [Exception].ExceptionCode.Scheme_not_found})
                ElseIf profile.Scheme.active = False Then
                    exceptions.Add(New [Exception] With {.Code = [Exception].ExceptionCode.Scheme_not_active})
                ElseIf profile.Scheme.validUntil.Year > 1899 And profile.Scheme.validUntil < Today Then
                    exceptions.Add(New [Exception] With {.Code = [Exception].ExceptionCode.Scheme_no_more_active})
                End If
                If exceptions.Count > 0 Then
                    ResponseXML(exceptions, requestType, licensingData, Nothing, "")
                    Exit Sub
                End If

                ' Default license for the reply. Each Case below replaces it, except when the
                ' PhoneStartup lookup reports a failure; then this blank one is sent with the
                ' error.
                Dim license = Tools.InitResponseLicense(licensingData)
                Select Case requestType
                    Case Enums.RequestType.NotSet
                        exceptions.Add(New [Exception] With {.Code = [Exception].ExceptionCode.Unknown_request_type})
                    Case Enums.RequestType.PhoneStartup
                        ' The query reports a failure through this ByRef argument. A non-Nothing
                        ' value means the lookup failed, and its message is passed on under code
                        ' 9999.
                        Dim innerEx As System.Exception = Nothing
                        Dim phoneLicenses = Queries.PhoneLicensing.GetPhoneLicenses(licensingData.SchemeGUID, licensingData.MachineID, licensingData.PrevMachineID, licensingData.BrandID, innerEx)
                        If innerEx IsNot Nothing Then
                            exceptions.Add(New [Exception] With {.Code = [Exception].ExceptionCode.External_exception, .Message = innerEx.Message})
                        Else
                            ' The profile's AprParams become the parameter list of the startup
                            ' reply.
                            license = SetPhoneLicense(licensingData, phoneLicenses, profile.AprParams)
                        End If
                    ' These three get the shared exceptions list and add at most one error before
                    ' returning; the license they return goes out together with that error.
                    Case Enums.RequestType.RegisterPhone
                        license = RegisterPhone(licensingData, profile.AprParams, exceptions)
                    Case Enums.RequestType.UnregisterPhone
                        license = UnregisterPhone(licensingData, profile.AprParams, exceptions)
                    Case Enums.RequestType.CheckLicense
                        license = CheckLicense(licensingData, profile.AprParams, exceptions)
                End Select

                ResponseXML(exceptions, requestType, licensingData, license, "")
            End Sub

            ''' <summary>
            ''' Serializes the reply to XML bytes and sends them AES-encrypted as a file named
            ''' data.exml. The sdkLicensedFunctionality argument is overwritten with a fixed value,
            ''' so whatever callers pass has no effect.
            ''' </summary>
            Private Shared Sub ResponseXML(exceptions As List(Of [Exception]), requestType As Enums.RequestType, requestData As IncomingParams.Licenscing, license As Response_Licensing.License, sdkLicensedFunctionality As String)
                Tools.SetExceptionsInfo(exceptions)
                sdkLicensedFunctionality = "0x0000080004120000"
                'fill in the data
                Dim resp = New Response_Licensing
                resp.RequestType = requestType
                resp.RequestTypeString = [Enum].GetName(GetType(Enums.RequestType), requestType)
                resp.RequestData = requestData
                resp.Exceptions = exceptions
                resp.LicenseData = license
                resp.SDKLicensedFunctionality = sdkLicensedFunctionality
                Dim xml = HelpersObnorelPublic.Data.GenericToXML(Of Response_Licensing)(resp, "EnterpriseCloudResponse")
                Dim data = HelpersObnorelPublic.XML.Converts.XmlDocToBytes(xml)
                ' When the query contains the text do_not_encrypt_response, the unencrypted XML is
                ' also written, as data.xml, before the encrypted bytes.
                If Current.Request.Url.Query.Contains("do_not_encrypt_response") Then
                    HelpersObnorelPublic.HTTP.ResponseBYTE(data, "data.xml", HelpersObnorelPublic.HTTP.ResponseType.file, System.Text.Encoding.UTF8)
                End If

                Dim encryptedData = AESCrypto.Encryption.Bytes2Bytes(data)
                HelpersObnorelPublic.HTTP.ResponseBYTE(encryptedData, "data.exml", HelpersObnorelPublic.HTTP.ResponseType.file, System.Text.Encoding.UTF8)
            End Sub

            ''' <summary>
            ''' Picks one license for the phone from the license rows found for it and copies its
            ''' data into the reply, then builds the parameter list. Only the first full-key row and
            ''' the first test-key row are considered, since List.Find returns the first match.
            ''' </summary>
            Private Shared Function SetPhoneLicense(requestData As IncomingParams.Licenscing, phoneLicenses As List(Of Structures.LicenseCode), params As List(Of HelpersAutoprov.PhoneParams.AprParam)) As Response_Licensing.License
                Dim license = Tools.InitResponseLicense(requestData)
                Dim licensedFound = False
                Dim lcParams As New List(Of Structures.LicenseCodeParam)
                If phoneLicenses IsNot Nothing AndAlso phoneLicenses.Count > 0 Then
                    Dim registeredFullKey = False
                    Dim registeredTestKey = False
                    'Check if the phone are already registered, check real key 1st test second
                    Dim fullLicense = phoneLicenses.Find(Function(x) Not x.IsTestKey)
                    Dim testLicense = phoneLicenses.Find(Function(x) x.IsTestKey)

                    'if real license and phoneid registered
                    If fullLicense IsNot Nothing AndAlso fullLicense.IsActive AndAlso fullLicense.LicenseCodePhoneIds.Find(Function(x) x.PhoneStatus = LicensedPhoneStatus.Registered) IsNot Nothing Then
                        registeredFullKey = True
                        'if trial license and phoneid registered
                    ElseIf testLicense IsNot Nothing AndAlso testLicense.IsActive AndAlso testLicense.LicenseCodePhoneIds.Find(Function(x) x.PhoneStatus = LicensedPhoneStatus.Registered) IsNot Nothing Then
                        registeredTestKey = True
                        'if real license and phone id unregistered
                    ElseIf fullLicense IsNot Nothing AndAlso fullLicense.IsActive AndAlso fullLicense.LicenseCodePhoneIds.Find(Function(x) x.PhoneStatus = LicensedPhoneStatus.Unregistered) IsNot Nothing Then
                        registeredFullKey = True
                        'if trial license and phone id unregistered
                    ElseIf testLicense IsNot Nothing AndAlso testLicense.IsActive AndAlso testLicense.LicenseCodePhoneIds.Find(Function(x) x.PhoneStatus = LicensedPhoneStatus.Unregistered) IsNot Nothing Then
                        registeredTestKey = True
                    End If

                    ' When no active key matched above, a full key is still used even if inactive,
                    ' otherwise a test key, so any row found yields a filled license.
                    If Not registeredFullKey And Not registeredTestKey Then
                        If fullLicense IsNot Nothing Then
                            registeredFullKey = True
                        ElseIf testLicense IsNot Nothing Then
                            registeredTestKey = True
                        End If
                    End If

                    ' On the full-key path the trial values are zeroed and NumberOfLicenses is the
                    ' key's counter. Registered tells whether this machine's own entry is
                    ' Registered, while RegisteredPhones counts all Registered entries of the key.
                    If registeredFullKey Then
                        With license
                            .BrandID = fullLicense.BrandID
                            .CustomerNumber = fullLicense.CustomerNumber
                            .IsTrial = fullLicense.IsTestKey
                            .IsActive = fullLicense.IsActive
                            .InvoiceNumber = fullLicense.InvoiceNumber
                            .LicenseDate = fullLicense.LicenseDate
                            .ValidUntil = fullLicense.ValidUntil
                            .LicenseKey = fullLicense.LicenseKey
                            .RegisteredPhones = fullLicense.LicenseCodePhoneIds.FindAll(Function(x) x.PhoneStatus = LicensedPhoneStatus.Registered).Count
                            .NumberOfLicenses = fullLicense.LicenseCounter
                            .TrialRequestedOn = New Date(1899, 12, 31)
                            .TrialExpiryDays = 0
                            .Registered = (fullLicense.LicenseCodePhoneIds.Find(Function(x) x.PhoneId = requestData.MachineID).PhoneStatus = LicensedPhoneStatus.Registered)
                        End With
                        licensedFound = True
                        lcParams = fullLicense.LicenseCodeParams
                    ElseIf registeredTestKey Then
                        With license
                            .BrandID = testLicense.BrandID
                            .CustomerNumber = testLicense.CustomerNumber
                            .IsTrial = testLicense.IsTestKey
                            .IsActive = testLicense.IsActive
                            .InvoiceNumber = testLicense.InvoiceNumber
                            .LicenseDate = testLicense.LicenseDate
                            .ValidUntil = testLicense.ValidUntil
                            .LicenseKey = testLicense.LicenseKey
                            .RegisteredPhones = testLicense.LicenseCodePhoneIds.FindAll(Function(x) x.PhoneStatus = LicensedPhoneStatus.Registered).Count
                            .NumberOfLicenses = 1
                            .TrialRequestedOn = testLicense.RequestedOn
                            .Registered = (testLicense.LicenseCodePhoneIds.Find(Function(x) x.PhoneId = requestData.MachineID).PhoneStatus = LicensedPhoneStatus.Registered)

                        End With
                        Tools.SetExipryDays(license)
                        licensedFound = True
                        lcParams = testLicense.LicenseCodeParams
                    End If
                    ' The parameter list is built in this order: profile parameters (without the
                    ' \skiplist entry itself), each tagged with its skip value; then license
                    ' parameters, which override or add entries; finally a sort by name.
                    If licensedFound Then
                        Dim skp = New List(Of Response_Licensing.License.Param)
                        ' The \skiplist value holds name=value pairs separated by "::". For
                        ' example "a=1::b=2" gives skip "1" for parameter a and "2" for b. Parts
                        ' without "=" are ignored, and for "a=1=2" only "1" is kept.
                        Dim skip = params.Find(Function(x) HelpersObnorelPublic.Common.StringsEqual(x.Name, "\skiplist"))
                        If skip IsNot Nothing Then
                            Dim prms = Split(skip.Value, "::")
                            For Each prm In prms
                                Dim nv = Split(prm, "=")
                                If nv.Length > 1 Then
                                    skp.Add(New Response_Licensing.License.Param With {.Name = nv(0), .Value = nv(1)})
                                End If
                            Next
                        End If
                        For Each param In params.FindAll(Function(x) Not HelpersObnorelPublic.Common.StringsEqual(x.Name, "\skiplist"))
                            Dim skipVal As String = ""
                            ' Equals compares the two names as exact, case-sensitive strings.
                            Dim sk = skp.Find(Function(x) Equals(x.Name, param.Name))
                            If sk IsNot Nothing Then skipVal = sk.Value
                            license.Params.Add(New Response_Licensing.License.Param With {.Name = param.Name, .Value = param.Value, .Skip = skipVal})
                        Next
                        ' License parameters take precedence. An entry found by name gets the
                        ' license value; otherwise a new entry is added. Both are marked ALWAYS.
                        If lcParams IsNot Nothing Then
                            For Each p In lcParams
                                Dim ld = license.Params.Find(Function(x) HelpersObnorelPublic.Common.StringsEqual(x.Name, p.Name))
                                If ld Is Nothing Then
                                    license.Params.Add(New Response_Licensing.License.Param With {.Name = p.Name, .Value = p.Value, .Skip = "ALWAYS"})
                                Else
                                    ld.Value = p.Value
                                    ld.Skip = "ALWAYS"
                                End If
                            Next
                        End If

                        ' String.CompareTo uses culture-sensitive ordering; the sorted list is
                        ' what the reply contains.
                        license.Params.Sort(Function(x, y) x.Name.CompareTo(y.Name))
                    End If

                End If
                Return license
            End Function

            ''' <summary>
            ''' Loads the license by key and copies its fields into the reply before any check. The
            ''' checks run in the order not found, customer mismatch, inactive, expired, and the
            ''' first failure ends the call with one error.
            ''' </summary>
            Private Shared Function RegisterPhone(requestData As IncomingParams.Licenscing, params As List(Of HelpersAutoprov.PhoneParams.AprParam), ByRef exceptions As List(Of [Exception])) As Response_Licensing.License
                Dim licence = Queries.PhoneLicensing.GetPhoneLicense(requestData.SchemeGUID, requestData.MachineID, requestData.PrevMachineID, requestData.BrandID, requestData.LicenseKey)
                Dim license = Tools.InitResponseLicense(requestData)
                With license
                    .CustomerNumber = licence.CustomerNumber
                    .LicenseKey = licence.LicenseKey
                    .IsTrial = licence.IsTestKey
                    .IsActive = licence.IsActive
                    .InvoiceNumber = licence.InvoiceNumber
                    ' A record date left at Date's default (year 1) is mapped to the 1899-12-31
                    ' "no date" value. IIf returns Object, which is converted back to Date on
                    ' assignment.
                    .LicenseDate = IIf(licence.LicenseDate = New Date, New Date(1899, 12, 31), licence.LicenseDate)
                    .LicenseKey = licence.LicenseKey
                    ' For test keys the license date is reported as the trial request date.
                    .TrialRequestedOn = IIf(licence.IsTestKey, licence.LicenseDate, New Date(1899, 12, 31))
                    Tools.SetExipryDays(license)
                End With
                ' An empty key on the returned record means no license matched the request.
                If licence.LicenseKey = "" Then
                    exceptions.Add(New [Exception] With {.Code = [Exception].ExceptionCode.License_not_found})
                    Return license
                End If
                ' The comparison uses the request number after ParseRequestData removed a leading
                ' "7107-".
                If licence.CustomerNumber <> requestData.CustomerNumber Then
                    exceptions.Add(New [Exception] With {.Code = [Exception].ExceptionCode.Customer_number_does_not_match})
                    Return license
                End If
                If licence.IsActive = False Then
                    exceptions.Add(New [Exception] With {.Code = [Exception].ExceptionCode.license_not_active})
                    Return license
                End If
                ' An end date in 1899 or earlier means no expiry. A license ending today is still
                ' accepted, because only the date part is compared with Today.
                If licence.ValidUntil.Year > 1899 AndAlso licence.ValidUntil.Date < Today Then
                    exceptions.Add(New [Exception] With {.Code = [Exception].ExceptionCode.license_exipred})
                    Return license
                End If

                license.NumberOfLicenses = licence.LicenseCounter
                Dim registeredPhones = licence.LicenseCodePhoneIds.FindAll(Function(x) x.PhoneStatus = LicensedPhoneStatus.Registered)

                ' Registering a phone that is already Registered succeeds without a database
                ' write, so repeating the request gives the same answer.
                If Not licence.LicenseCodePhoneIds.Find(Function(x) x.PhoneId = requestData.MachineID And x.PhoneStatus = LicensedPhoneStatus.Registered) Is Nothing Then
                    license.RegisteredPhones = registeredPhones.Count
                    license.Registered = True
                    license.ActionRegistrationSuccess = True
                    Return license
                End If

                ' Seats are counted over entries marked Registered only. For example, with a
                ' counter of 3, two Registered phones let this one in, while three reject it with
                ' Max_number_of_licenses_reached.
                If registeredPhones.Count >= licence.LicenseCounter Then
                    exceptions.Add(New [Exception] With {.Code = [Exception].ExceptionCode.Max_number_of_licenses_reached})
                    license.RegisteredPhones = registeredPhones.Count
                    Return license
                End If
                ' If this machine already has an entry of any status, that entry's GUID is passed
                ' to the query; a machine without an entry passes an empty string.
                Dim guid = ""
                Dim phone = licence.LicenseCodePhoneIds.Find(Function(x) x.PhoneId = requestData.MachineID)
                If phone IsNot Nothing Then guid = phone.GUID
                If Queries.PhoneLicensing.RegisterPhone(guid, requestData.LicenseKey, requestData.MachineID, True) Then
                    ' The count is raised locally by one and not reloaded from the database.
                    license.RegisteredPhones = registeredPhones.Count + 1
                    license.Registered = True
                    license.ActionRegistrationSuccess = True
                Else
                    exceptions.Add(New [Exception] With {.Code = [Exception].ExceptionCode.Could_not_save_registration_in_db})
                End If

                Return license
            End Function

            ''' <summary>
            ''' Runs the same load and the first two checks as RegisterPhone, but inactive or
            ''' expired licenses are not rejected here. Unregistering a phone whose entry is already
            ''' Unregistered succeeds without a database write.
            ''' </summary>
            Private Shared Function UnregisterPhone(requestData As IncomingParams.Licenscing, params As List(Of HelpersAutoprov.PhoneParams.AprParam), ByRef exceptions As List(Of [Exception])) As Response_Licensing.License
                Dim licence = Queries.PhoneLicensing.GetPhoneLicense(requestData.SchemeGUID, requestData.MachineID, requestData.PrevMachineID, requestData.BrandID, requestData.LicenseKey)
                Dim license = Tools.InitResponseLicense(requestData)
                With license
                    .CustomerNumber = licence.CustomerNumber
                    .LicenseKey = licence.LicenseKey
                    .IsTrial = licence.IsTestKey
                    .IsActive = licence.IsActive
                    .InvoiceNumber = licence.InvoiceNumber
                    .LicenseDate = IIf(licence.LicenseDate = New Date, New Date(1899, 12, 31), licence.LicenseDate)
                    .LicenseKey = licence.LicenseKey
                    .TrialRequestedOn = IIf(licence.IsTestKey, licence.LicenseDate, New Date(1899, 12, 31))
                    Tools.SetExipryDays(license)
                End With
                If licence.LicenseKey = "" Then
                    exceptions.Add(New [Exception] With {.Code = [Exception].ExceptionCode.License_not_found})
                    Return license
                End If
                If licence.CustomerNumber <> requestData.CustomerNumber Then
                    exceptions.Add(New [Exception] With {.Code = [Exception].ExceptionCode.Customer_number_does_not_match})
                    Return license
                End If

                license.NumberOfLicenses = licence.LicenseCounter
                Dim registeredPhones = licence.LicenseCodePhoneIds.FindAll(Function(x) x.PhoneStatus = LicensedPhoneStatus.Registered)

                If Not licence.LicenseCodePhoneIds.Find(Function(x) x.PhoneId = requestData.MachineID And x.PhoneStatus = LicensedPhoneStatus.Unregistered) Is Nothing Then
                    license.RegisteredPhones = registeredPhones.Count
                    license.Registered = False
                    license.ActionUnregistrationSuccess = True
                    Return license
                End If

                ' A machine with a Registered entry is unregistered using that entry's GUID.
                Dim registered = False
                Dim guid = ""
                If Not licence.LicenseCodePhoneIds.Find(Function(x) x.PhoneId = requestData.MachineID And x.PhoneStatus = LicensedPhoneStatus.Registered) Is Nothing Then
                    guid = licence.LicenseCodePhoneIds.Find(Function(x) x.PhoneId = requestData.MachineID).GUID
                    registered = True
                End If

                ' A machine with no entry at all is rejected only when the key already has as many
                ' entries of any status as its counter; otherwise the unregister query runs with
                ' an empty GUID. With a counter of 3 and 2 entries, for example, an unknown
                ' machine goes on to the query. An entry whose status is neither Registered nor
                ' Unregistered leaves registered False, so nothing is written and no error is
                ' added.
                If licence.LicenseCodePhoneIds.Find(Function(x) x.PhoneId = requestData.MachineID) Is Nothing Then
                    If licence.LicenseCodePhoneIds.Count >= licence.LicenseCounter Then
                        exceptions.Add(New [Exception] With {.Code = [Exception].ExceptionCode.Phone_has_not_been_yet_registered})
                        Return license
                    Else
                        guid = ""
                        registered = True
                    End If
                End If

                If registered Then
                    If Queries.PhoneLicensing.UnregisterPhone(guid, requestData.LicenseKey, requestData.MachineID, True) Then
                        ' The count is lowered locally by one from the count taken before the
                        ' call.
                        license.RegisteredPhones = registeredPhones.Count - 1
                        license.Registered = False
                        license.ActionUnregistrationSuccess = True
                    Else
                        exceptions.Add(New [Exception] With {.Code = [Exception].ExceptionCode.Could_not_save_unregistration_in_db})
                    End If
                End If

                Return license
            End Function

            ''' <summary>
            ''' Applies the same checks as RegisterPhone in the same order but calls no register or
            ''' unregister query. On success it reports the seat count, the number of Registered
            ''' entries and whether this machine holds one of them.
            ''' </summary>
            Private Shared Function CheckLicense(requestData As IncomingParams.Licenscing, params As List(Of HelpersAutoprov.PhoneParams.AprParam), ByRef exceptions As List(Of [Exception])) As Response_Licensing.License
                Dim licence = Queries.PhoneLicensing.GetPhoneLicense(requestData.SchemeGUID, requestData.MachineID, requestData.PrevMachineID, requestData.BrandID, requestData.LicenseKey)
                Dim license = Tools.InitResponseLicense(requestData)
                With license
                    .CustomerNumber = licence.CustomerNumber
                    .LicenseKey = licence.LicenseKey
                    .IsTrial = licence.IsTestKey
                    .IsActive = licence.IsActive
                    .InvoiceNumber = licence.InvoiceNumber
                    .LicenseDate = IIf(licence.LicenseDate = New Date, New Date(1899, 12, 31), licence.LicenseDate)
                    .LicenseKey = licence.LicenseKey
                    .TrialRequestedOn = IIf(licence.IsTestKey, licence.LicenseDate, New Date(1899, 12, 31))
                    ' This flag is set before the checks, so it is True in the reply even when a
                    ' check below adds an error.
                    .ActionLicenseCheckSuccess = True
                    Tools.SetExipryDays(license)
                End With
                If licence.LicenseKey = "" Then
                    exceptions.Add(New [Exception] With {.Code = [Exception].ExceptionCode.License_not_found})
                    Return license
                End If
                If licence.CustomerNumber <> requestData.CustomerNumber Then
                    exceptions.Add(New [Exception] With {.Code = [Exception].ExceptionCode.Customer_number_does_not_match})
                    Return license
                End If
                If licence.IsActive = False Then
                    exceptions.Add(New [Exception] With {.Code = [Exception].ExceptionCode.license_not_active})
                    Return license
                End If
                If licence.ValidUntil.Year > 1899 AndAlso licence.ValidUntil.Date < Today Then
                    exceptions.Add(New [Exception] With {.Code = [Exception].ExceptionCode.license_exipred})
                    Return license
                End If

                Dim registeredPhones = licence.LicenseCodePhoneIds.FindAll(Function(x) x.PhoneStatus = LicensedPhoneStatus.Registered)
                license.NumberOfLicenses = licence.LicenseCounter
                license.RegisteredPhones = registeredPhones.Count
                ' Only Registered entries are searched, so a machine whose entry is Unregistered
                ' reports Registered = False.
                license.Registered = (registeredPhones.Find(Function(x) x.PhoneId = requestData.MachineID) IsNot Nothing)

                Return license
            End Function

        End Class

        ''' <summary>
        ''' AES with 128-bit blocks and key, CBC mode and zero padding, used both to decrypt
        ''' requests and to encrypt replies. Encryption and Decryption use the same key and
        ''' settings, so the other side of the exchange must use them too.
        ''' </summary>
        Public Class AESCrypto
            ''' <summary>
            ''' AESEncrypt and AESDecrypt take this key as ASCII bytes, which must come to 16 bytes
            ''' for KeySize 128, and use the same bytes as the IV.
            ''' </summary>
            Const Key As String = "YOUR-AES-KEY-16B"

            ''' <summary>
            ''' Encrypts a sample payload in the semicolon-separated form that Services.DoTask
            ''' expects and writes the Base64 result as the response text.
            ''' </summary>
            Public Shared Sub DoTask()
                Dim dat = Encryption.String2String("sessionid=65412vsv213;schemeguid=YOUR_SCHEME_GUID;brandid=100;partnerid=12940;machineid=YOUR_MACHINE_ID;prevmachineid=YOUR_PREV_MACHINE_ID;lcid=1033;id=;customernumber=YOUR_CUSTOMER_NUMBER;licensekey=YOUR_LICENSE_KEY;parentwindow=splashscreen")
                HelpersObnorelPublic.HTTP.ResponseString(dat)
            End Sub

            ''' <summary>
            ''' Returns "" for Nothing or an empty array instead of calling Convert.
            ''' </summary>
            Private Shared Function ToBase64(inBytes() As Byte) As String
                If inBytes IsNot Nothing AndAlso inBytes.Length > 0 Then
                    Return Convert.ToBase64String(inBytes, Base64FormattingOptions.None)
                End If
                Return ""
            End Function

            ''' <summary>
            ''' Formats each byte as "0x" plus two lowercase hex digits and a space, so bytes 10 and
            ''' 255 give "0x0a 0xff ".
            ''' </summary>
            Private Shared Function ToHexString(inBytes() As Byte) As String
                If inBytes IsNot Nothing AndAlso inBytes.Length > 0 Then
                    Dim sb = New System.Text.StringBuilder()
                    For Each b In inBytes
                        sb.AppendFormat("0x{0:x2} ", b)
                    Next
                    Return sb.ToString()
                End If
                Return ""
            End Function

            Public Class Encryption

                Public Shared Function Bytes2Bytes(inBytes() As Byte) As Byte()
                    Return AESEncrypt(inBytes)
                End Function

                Public Shared Function Bytes2String(inBytes() As Byte) As String
                    Return ToBase64(AESEncrypt(inBytes))
                End Function

                Public Shared Function String2Bytes(inString As String) As Byte()
                    ' ASCII encoding replaces each character outside ASCII with "?", so such text
                    ' cannot survive a round trip.
                    Return AESEncrypt(System.Text.Encoding.ASCII.GetBytes(inString))
                End Function

                Public Shared Function String2String(inString As String) As String
                    Return ToBase64(String2Bytes(inString))
                End Function

                ''' <summary>
                ''' Zero padding fills the last block with 0 bytes: a 20-byte input becomes 32 bytes
                ''' of cipher text, while an input that is already a multiple of 16 bytes gets no
                ''' extra block.
                ''' </summary>
                Private Shared Function AESEncrypt(inBytes() As Byte) As Byte()
                    Dim aes_encr As New System.Security.Cryptography.AesCryptoServiceProvider()

                    aes_encr.BlockSize = 128
                    aes_encr.KeySize = 128
                    aes_encr.Padding = System.Security.Cryptography.PaddingMode.Zeros
                    aes_encr.Mode = System.Security.Cryptography.CipherMode.CBC
                    aes_encr.Key = System.Text.Encoding.ASCII.GetBytes(Key)
                    aes_encr.IV = aes_encr.Key

                    Dim d_enc As System.Security.Cryptography.ICryptoTransform = aes_encr.CreateEncryptor()
                    Dim outBytes As Byte() = d_enc.TransformFinalBlock(inBytes, 0, inBytes.Length)
                    Return outBytes
                End Function
            End Class

            Public Class Decryption
                Public Shared Function Bytes2Bytes(inBytes() As Byte) As Byte()
                    Return AESDecrypt(inBytes)
                End Function

                Public Shared Function String2Bytes(inString As String) As Byte()
                    ' Convert.FromBase64String throws a FormatException for text that is not valid
                    ' Base64, for example when a "+" arrived as a space.
                    Return AESDecrypt(Convert.FromBase64String(inString))
                End Function

                ''' <summary>
                ''' Zero padding comes back from decryption as trailing 0 bytes, which are removed
                ''' here. A 20-byte message, for example, decrypts to 32 bytes and loses the 12
                ''' zeros. Any 0 byte inside the text is removed as well, while Bytes2Bytes keeps
                ''' the padding.
                ''' </summary>
                Public Shared Function Bytes2String(inBytes() As Byte) As String
                    Dim s = HelpersObnorelPublic.InOut.ByteArrayToString(AESDecrypt(inBytes), System.Text.Encoding.ASCII)
                    s = Replace(s, Chr(0), "")
                    Return s
                End Function

                Public Shared Function String2String(inString As String) As String
                    Return Bytes2String(Convert.FromBase64String(inString))
                End Function

                ''' <summary>
                ''' Must use the same key, IV, mode and padding as AESEncrypt. The input must be a
                ''' whole number of 16-byte blocks, since zero padding adds nothing that could be
                ''' checked or stripped here.
                ''' </summary>
                Private Shared Function AESDecrypt(inBytes() As Byte) As Byte()
                    Dim aes_encr As New System.Security.Cryptography.AesCryptoServiceProvider()

                    aes_encr.BlockSize = 128
                    aes_encr.KeySize = 128
                    aes_encr.Padding = System.Security.Cryptography.PaddingMode.Zeros
                    aes_encr.Mode = System.Security.Cryptography.CipherMode.CBC
                    aes_encr.Key = System.Text.Encoding.ASCII.GetBytes(Key)
                    aes_encr.IV = aes_encr.Key

                    Dim d_enc As System.Security.Cryptography.ICryptoTransform = aes_encr.CreateDecryptor()
                    Dim outBytes As Byte() = d_enc.TransformFinalBlock(inBytes, 0, inBytes.Length)
                    Return outBytes
                End Function
            End Class

        End Class

    End Class

End Namespace
