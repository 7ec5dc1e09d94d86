''' <summary>
''' The services of the server: "?sync_lic" answers a licence sync pull, "?aes_sample" the sample
''' request data encrypted, and any other query is a phone request.
''' </summary>
Public Class services
    Inherits System.Web.UI.Page

    Protected Sub Page_Load(ByVal sender As Object, ByVal e As EventArgs) Handles Me.Load
        Dim keys As String() = Split(Mid(Request.Url.Query, 2), "&")
        If keys.Contains("sync_lic") Then
            Dim license = CType(Application("AppVarName_License"), HelpersAutoprov.XLicense.Lic)
            Dim result = HelpersAutoprov.dbSync.PhoneLicensing.ReceiveSyncRequest(license, Request.InputStream, Request.ContentLength)
            HelpersAutoprov.dbSync.PhoneLicensing.StreamSyncResponse(result, If(license Is Nothing, "", license.saltKey))
        ElseIf keys.Contains("aes_sample") Then
            AutoprovLibs.v2017.Cloud.AESCrypto.DoTask()
        Else
            AutoprovLibs.v2017.Cloud.Services.DoTask()
        End If
    End Sub

End Class
