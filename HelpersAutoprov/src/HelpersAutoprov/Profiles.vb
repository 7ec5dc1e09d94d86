' Builds in-memory autoprovisioning profiles from scheme and parameter tables, and looks them up
' later from a list kept in application state under the key AppVarName_Profiles. GetAllProfiles
' only returns the list it builds and does not store it. GetProfile and GetSchemes read whatever
' list that key holds, so a list must be stored there before they are called.
Namespace HelpersAutoprov
Public Class Profiles


    Public Shared Function GetAllProfiles(ByVal dtSchemes As DataTable, ByVal dtParams As DataTable) As List(Of AutoprovLibs.v2.Structures.AutoprovProfile)
        Dim oProfiles As New List(Of AutoprovLibs.v2.Structures.AutoprovProfile)
        For Each drSchemes As DataRow In dtSchemes.Rows
            Dim sParamsApr As String = ""
            Dim sParamsTask As String = ""

            ' Each scheme gets at most one Apr and one TaskConfig parameter string. Only active
            ' rows for its GUID are searched, the first match is used, and a missing row leaves an
            ' empty string.
            Dim drApr As DataRow() = dtParams.Select(String.Format("Active=1 AND SchemeGUID='{0}' AND ParamsType={1}", drSchemes("GUID"), CInt(AutoprovLibs.v2.Enums.ParamsType.Apr)))
            Dim drTask As DataRow() = dtParams.Select(String.Format("Active=1 AND SchemeGUID='{0}' AND ParamsType={1}", drSchemes("GUID"), CInt(AutoprovLibs.v2.Enums.ParamsType.TaskConfig)))
            If drApr.Length > 0 Then sParamsApr = drApr(0)("Params")
            If drTask.Length > 0 Then sParamsTask = drTask(0)("Params")
            oProfiles.Add(New AutoprovLibs.v2.Structures.AutoprovProfile(drSchemes, sParamsApr, sParamsTask))
        Next

        Return oProfiles
    End Function

    Public Shared Function GetProfile(ByVal schemeGUID As String) As AutoprovLibs.v2.Structures.AutoprovProfile
        Dim oProfiles As List(Of AutoprovLibs.v2.Structures.AutoprovProfile) = System.Web.HttpContext.Current.Application.Item("AppVarName_Profiles")
        Return oProfiles.Find(Function(x) x.Scheme.GUID = schemeGUID)
    End Function

    Public Shared Function GetSchemes() As List(Of AutoprovLibs.v2.Structures.DB.Scheme)
        Dim oProfiles As List(Of AutoprovLibs.v2.Structures.AutoprovProfile) = System.Web.HttpContext.Current.Application.Item("AppVarName_Profiles")
        Dim oResult As New List(Of AutoprovLibs.v2.Structures.DB.Scheme)
        ' An absent application entry yields an empty list rather than Nothing.
        If Not oProfiles Is Nothing Then
            For Each p As AutoprovLibs.v2.Structures.AutoprovProfile In oProfiles
                oResult.Add(p.Scheme)
            Next
        End If
        Return oResult
    End Function


End Class
End Namespace
