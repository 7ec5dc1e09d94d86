Imports System.Xml.Linq
Imports Xunit

''' <summary>
''' Runs once before the CloudTests tests. It empties the five cloud tables and seeds three schemes:
''' S1 active with no end, SOFF inactive, and SOLD active but past its validUntil. It adds two S1
''' parameter rows, then restarts the server so it reads them.
''' </summary>
Public Class CloudFixture
    Public Sub New()
        For Each table In {"schemes", "scheme_params", "license_codes", "license_codes_params", "license_codes_phone_ids"}
            Exec("main", "DELETE FROM " & table)
        Next
        Exec("main", "INSERT INTO schemes (GUID, active, validUntil) VALUES ('S1', 1, NULL), ('SOFF', 0, NULL), ('SOLD', 1, '2020-01-01')")
        ' The active row P1 carries the multi-line text bound as @p0, and its \skiplist line pairs
        ' names with skip values split by '::'. The row P2 ends in 0, and no answer is expected to
        ' contain its z parameter.
        Exec("main", "INSERT INTO scheme_params VALUES ('P1', 'S1', 1, @p0, 1), ('P2', 'S1', 1, 'z=inactive', 0)", "zeta=1" & vbLf & "beta=2" & vbLf & "alpha=3" & vbLf & "\skiplist=beta=NEVER::zeta=EXISTS")
        Restart("main", 8080)
    End Sub
End Class

<Collection("main")>
Public Class CloudTests
    Implements IClassFixture(Of CloudFixture)

    ''' <summary>
    ''' Adds a licence of scheme S1 and customer C1 whose GUID and LicenseKey are both key. A
    ''' validUntil of Nothing is stored as NULL through DBNull, meaning no end date.
    ''' </summary>
    Private Shared Sub AddLicense(ByVal key As String, Optional ByVal counter As Integer = 2, Optional ByVal active As Integer = 1, Optional ByVal validUntil As Object = Nothing, Optional ByVal testKey As Integer = 0)
        Exec("main", "INSERT INTO license_codes (GUID, SchemeGUID, CustomerNumber, LicenseKey, LicenseCounter, IsActive, ValidUntil, IsTestKey) VALUES (@p0, 'S1', 'C1', @p0, @p1, @p2, @p3, @p4)", key, counter, active, If(validUntil, DBNull.Value), testKey)
    End Sub

    Private Shared Sub AddPhone(ByVal key As String, ByVal phone As String, ByVal status As Integer)
        ' The row GUID is key and phone joined, so queries can find it as, for example, AB01M-OLD.
        ' The expectations below treat status 0 as registered and 1 as unregistered.
        Exec("main", "INSERT INTO license_codes_phone_ids (GUID, LicenseKey, PhoneId, PhoneStatus) VALUES (@p0, @p1, @p2, @p3)", key & phone, key, phone, status)
    End Sub

    Private Shared Function Request(ByVal requ As Integer, ByVal key As String, ByVal machine As String, Optional ByVal customer As String = "C1") As XElement
        Return Phone(requ, String.Format("schemeguid=S1;machineid={0};partnerid=7;lcid=1033;customernumber={1};licensekey={2}", machine, customer, key))
    End Function

    <Fact>
    Public Sub StartupAnswersFullKeyWithSchemeAndLicenceParams()
        ' Both keys sit on machine M-ST and AA01 is a test key; the startup answer is expected to
        ' name AA02.
        AddLicense("AA01", testKey:=1)
        AddLicense("AA02")
        AddPhone("AA01", "M-ST", 0)
        AddPhone("AA02", "M-ST", 0)
        Exec("main", "INSERT INTO license_codes_params (GUID, LicenseKey, Name, Value) VALUES ('LP1', 'AA02', 'beta', '9'), ('LP2', 'AA02', 'gamma', '4')")
        ' A startup request carries no licence key or customer number, so the licence is found
        ' through the machine ID alone.
        Dim answer = Phone(6021, "schemeguid=S1;machineid=M-ST;partnerid=7;lcid=1033")
        Assert.Empty(Codes(answer))
        Assert.Equal("AA02", License(answer, "LicenseKey"))
        Assert.Equal("true", License(answer, "Registered"))
        Dim params = answer.Element("LicenseData").Element("Params").Elements("Param").Select(Function(p) String.Join("|", p.Element("Name").Value, p.Element("Value").Value, p.Element("Skip").Value))
        ' Params come in name order although the scheme text lists zeta, beta, alpha. Licence
        ' params get Skip ALWAYS, which replaces beta=NEVER from the skiplist. zeta keeps EXISTS,
        ' and alpha, absent from the skiplist, gets an empty Skip.
        Assert.Equal({"alpha|3|", "beta|9|ALWAYS", "gamma|4|ALWAYS", "zeta|1|EXISTS"}, params)
    End Sub

    <Fact>
    Public Sub RegisterPhoneUpToTheCounter()
        AddLicense("AB01")
        AddPhone("AB01", "M-OLD", 1)
        ' The key AB-01 still finds AB01. RegisteredPhones is 1 because M-OLD has status 1 and is
        ' not counted.
        Dim answer = Request(6031, "AB-01", "M-NEW")
        Assert.Empty(Codes(answer))
        Assert.Equal({"true", "true", "1"}, {License(answer, "Registered"), License(answer, "ActionRegistrationSuccess"), License(answer, "RegisteredPhones")})
        Assert.Equal("true", License(Request(6031, "AB01", "M-NEW"), "Registered"))
        ' Registering M-OLD again reuses its row and sets it back to status 0, so the count
        ' reaches 2 without a new row.
        Assert.Equal("2", License(Request(6031, "AB01", "M-OLD"), "RegisteredPhones"))
        Assert.Equal("0", Query("main", "SELECT PhoneStatus FROM license_codes_phone_ids WHERE GUID='AB01M-OLD'"))
        ' With a counter of 2 and two registered phones, a third is refused and no row is added
        ' for it.
        answer = Request(6031, "AB01", "M-THIRD")
        Assert.Equal({"Max_number_of_licenses_reached"}, Codes(answer))
        Assert.Equal("2", Query("main", "SELECT COUNT(*) FROM license_codes_phone_ids WHERE LicenseKey='AB01'"))
    End Sub

    <Fact>
    Public Sub LicenceFaultsOfRegisterAndCheck()
        AddLicense("AC01", active:=0)
        AddLicense("AC02", validUntil:=New Date(2020, 1, 1))
        AddLicense("AC03")
        ' Register (6031) and check (6061) are expected to report the same licence faults with the
        ' same messages.
        For Each requ In {6031, 6061}
            Assert.Equal({"License_not_found"}, Codes(Request(requ, "AC09", "M1")))
            Assert.Equal({"license_not_active"}, Codes(Request(requ, "AC01", "M1")))
            Assert.Equal({"license_exipred"}, Codes(Request(requ, "AC02", "M1")))
            Assert.Equal({"Customer_number_does_not_match"}, Codes(Request(requ, "AC03", "M1", "C2")))
        Next
        ' For unregister, a customer number with a leading 7107- part is accepted when the rest is
        ' C1 and refused for C2. AC03 has no phone rows, which is no error, as AD02 shows below.
        Assert.Equal({"Customer_number_does_not_match"}, Codes(Request(6041, "AC03", "M1", "7107-C2")))
        Assert.Empty(Codes(Request(6041, "AC03", "M1", "7107-C1")))
    End Sub

    <Fact>
    Public Sub UnregisterPhoneBranches()
        AddLicense("AD01", counter:=2)
        AddPhone("AD01", "M-REG", 0)
        AddPhone("AD01", "M-UNREG", 1)
        ' RegisteredPhones drops to 0 since only status 0 rows count; the row itself stays, now
        ' with status 1.
        Dim answer = Request(6041, "AD01", "M-REG")
        Assert.Empty(Codes(answer))
        Assert.Equal({"false", "true", "0"}, {License(answer, "Registered"), License(answer, "ActionUnregistrationSuccess"), License(answer, "RegisteredPhones")})
        Assert.Equal("1", Query("main", "SELECT PhoneStatus FROM license_codes_phone_ids WHERE GUID='AD01M-REG'"))
        Assert.Equal("true", License(Request(6041, "AD01", "M-UNREG"), "ActionUnregistrationSuccess"))
        Assert.Equal({"Phone_has_not_been_yet_registered"}, Codes(Request(6041, "AD01", "M-OTHER")))
        ' AD02 has no phone rows at all. Unregistering then succeeds and stores a new row with
        ' status 1, looked up by key and phone since its GUID is not known here.
        AddLicense("AD02", counter:=1)
        Assert.Equal("true", License(Request(6041, "AD02", "M-NEW"), "ActionUnregistrationSuccess"))
        Assert.Equal("1", Query("main", "SELECT PhoneStatus FROM license_codes_phone_ids WHERE LicenseKey='AD02' AND PhoneId='M-NEW'"))
        Assert.Equal({"License_not_found"}, Codes(Request(6041, "AD09", "M1")))
    End Sub

    <Fact>
    Public Sub CheckLicenseTellsStateAndRegistration()
        AddLicense("AE01", counter:=3)
        AddPhone("AE01", "M-REG", 0)
        AddPhone("AE01", "M-UNREG", 1)
        Dim answer = Request(6061, "AE01", "M-REG")
        Assert.Empty(Codes(answer))
        ' NumberOfLicenses echoes the counter 3, while RegisteredPhones is 1 because the status 1
        ' row is not counted.
        Assert.Equal({"true", "true", "3", "1", "true"}, {License(answer, "Registered"), License(answer, "IsActive"), License(answer, "NumberOfLicenses"), License(answer, "RegisteredPhones"), License(answer, "ActionLicenseCheckSuccess")})
        Assert.Equal("false", License(Request(6061, "AE01", "M-UNREG"), "Registered"))
    End Sub

    <Fact>
    Public Sub RequestChecks()
        Assert.Equal({"Unknown_request_type"}, Codes(Phone(7000, "schemeguid=S1")))
        Assert.Equal({"Empty_scheme_guid", "Empty_machine_ID", "PID_is_null", "LCID_is_null"}, Codes(Phone(6021, "brandid=1")))
        ' Check needs a licence key and a customer number. Here xyz is reported as a missing key,
        ' while startup accepts the same data.
        Assert.Equal({"License_key_is_null", "Customer_number_is_null"}, Codes(Phone(6061, "schemeguid=S1;machineid=M;partnerid=1;lcid=1;licensekey=xyz")))
        Assert.Empty(Codes(Phone(6021, "schemeguid=S1;machineid=M;partnerid=1;lcid=1;licensekey=xyz")))
        ' The three scheme faults map to the fixture's S9 (in no row), SOFF (inactive) and SOLD
        ' (past validUntil).
        Assert.Equal({"Scheme_not_found"}, Codes(Phone(6021, "schemeguid=S9;machineid=M;partnerid=1;lcid=1")))
        Assert.Equal({"Scheme_not_active"}, Codes(Phone(6021, "schemeguid=SOFF;machineid=M;partnerid=1;lcid=1")))
        Assert.Equal({"Scheme_no_more_active"}, Codes(Phone(6021, "schemeguid=SOLD;machineid=M;partnerid=1;lcid=1")))
    End Sub

    <Fact>
    Public Sub PlainAnswerOnRequest()
        Dim answer = Phone(6021, "schemeguid=S1;machineid=M-NONE;partnerid=1;lcid=1", plain:=True)
        Assert.Equal("EnterpriseCloudResponse", answer.Name.LocalName)
        Assert.Equal("M-NONE", answer.Element("RequestData").Element("MachineID").Value)
    End Sub

    <Fact>
    Public Sub SampleRequestDataIsReadByDoTask()
        ' The aes_sample page returns an encrypted sample request as ASCII text; decrypting it
        ' yields the semicolon-separated data.
        Dim sample = AutoprovLibs.v2017.Cloud.AESCrypto.Decryption.String2String(Text.Encoding.ASCII.GetString(Fetch(8080, "services.aspx?aes_sample")))
        Assert.StartsWith("sessionid=65412vsv213;schemeguid=YOUR_SCHEME_GUID;", sample)
        Dim answer = Phone(6031, sample)
        Assert.Equal({"YOUR_SCHEME_GUID", "12940", "YOUR_MACHINE_ID", "100"}, {"SchemeGUID", "PartnerID", "MachineID", "BrandID"}.Select(Function(f) answer.Element("RequestData").Element(f).Value))
        ' YOUR_SCHEME_GUID is in no scheme row, so only the scheme lookup fails.
        Assert.Equal({"Scheme_not_found"}, Codes(answer))
    End Sub

End Class
