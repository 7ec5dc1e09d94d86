Imports System.Web
Imports Xunit

Public Class ProfilesTests

    ' An HttpContext changes the configuration of its application domain, so this runs in its own.
    <Fact>
    Public Sub ProfilesFromSchemesAndParams()
        ' Profiles is Shared, so the delegate carries no instance into the new domain, which
        ' copies the current setup.
        AppDomain.CreateDomain("profiles", Nothing, AppDomain.CurrentDomain.SetupInformation).DoCallBack(AddressOf Profiles)
    End Sub

    Private Shared Sub Profiles()
        Dim schemes As New DataTable
        schemes.Columns.Add("GUID")
        schemes.Columns.Add("active", GetType(Integer))
        schemes.Columns.Add("validUntil", GetType(Date))
        schemes.Rows.Add("S1", 1, DBNull.Value)
        schemes.Rows.Add("S2", 0, New Date(2030, 1, 1))
        Dim params As New DataTable
        For Each c In {"SchemeGUID", "ParamsType", "Params", "Active"}
            params.Columns.Add(c, If(c = "SchemeGUID" Or c = "Params", GetType(String), GetType(Integer)))
        Next
        ' Of S1's type 1 rows only the active one, c=3, is expected in its profile. The type 2 row
        ' is left out as well.
        params.Rows.Add("S1", 1, "a=1" & vbCrLf & "b = x=y", 0)
        params.Rows.Add("S1", 1, "c=3", 1)
        params.Rows.Add("S1", 2, "t=1", 1)
        Dim profiles = HelpersAutoprov.Profiles.GetAllProfiles(schemes, params)

        ' A bare HttpContext supplies the Application state that GetProfile and GetSchemes read
        ' the profiles from.
        HttpContext.Current = New HttpContext(New HttpRequest("", "http://127.0.0.1/", ""), New HttpResponse(New IO.StringWriter))
        HttpContext.Current.Application("AppVarName_Profiles") = profiles
        Assert.Equal({"c=3"}, HelpersAutoprov.Profiles.GetProfile("S1").AprParams.Select(Function(p) p.Name & "=" & p.Value))
        ' S2 is inactive yet still has a profile, with no params; an unknown GUID gives Nothing.
        Assert.Empty(HelpersAutoprov.Profiles.GetProfile("S2").AprParams)
        Assert.Null(HelpersAutoprov.Profiles.GetProfile("S3"))
        Assert.Equal({"S1|True", "S2|False"}, HelpersAutoprov.Profiles.GetSchemes().Select(Function(s) s.GUID & "|" & s.active))
        Assert.Equal(New Date(2030, 1, 1), HelpersAutoprov.Profiles.GetSchemes()(1).validUntil)
        HttpContext.Current.Application.Remove("AppVarName_Profiles")
        ' Without the application entry, GetSchemes returns an empty list.
        Assert.Empty(HelpersAutoprov.Profiles.GetSchemes())
    End Sub

End Class
