Imports System.IO
Imports System.Text
Imports System.Web.UI
Imports System.Web.UI.WebControls

''' <summary>
''' Serves a licence-calculation page that runs its setup once, during Init. Setup loads the agent's
''' session, checks the show and edit rights against the application licence, and then registers a
''' client script. In the browser, the script fills the scheme drop-down for the chosen customer
''' from definitions in an XML config file. On the button click it loads stored hard copies over
''' AJAX, then walks month by month from the pair's first history entry up to the month before the
''' current one. For each month it takes a stored id or asks a handler for one, and renders a year
''' table whose cells link to a PDF download.
''' </summary>
Public Class editor_licensing_licenseCalculationBIS
    Inherits System.Web.UI.Page
    Implements System.Web.SessionState.IRequiresSessionState

    Protected WithEvents dd_customers As Global.System.Web.UI.WebControls.DropDownList
    Protected WithEvents dd_schemes As Global.System.Web.UI.WebControls.DropDownList
    Protected WithEvents btn_get As Global.System.Web.UI.WebControls.Button
    Protected WithEvents hid_date As Global.System.Web.UI.WebControls.HiddenField
    ''' <summary>
    ''' Receives one child div per year, and each new year's div is placed before the existing ones.
    ''' </summary>
    Protected WithEvents div_results As Global.System.Web.UI.HtmlControls.HtmlGenericControl
    Protected WithEvents div_licenseCalculation_console As Global.System.Web.UI.HtmlControls.HtmlGenericControl

#Region "Structures"

    ''' <summary>
    ''' Holds the row types; the properties of History match the columns selected in
    ''' GET_DATA_History, including the computed RequestMonth alias.
    ''' </summary>
    Private Class Structures
        Public Class History
            Public Property RequestType As HelpersAutoprov.Enums.ServiceRequestType
            Public Property InvoiceNumber As String
            Public Property CustomerNumber As String
            Public Property Quantity As Integer
            Public Property LicenseKey As String
            Public Property CreatedDate As DateTime
            ''' <summary>
            ''' Always the first day of the CreatedDate's month, computed in SQL; a CreatedDate on
            ''' the 17th of May becomes the 1st of May of the same year.
            ''' </summary>
            Public Property RequestMonth As DateTime
        End Class
    End Class

#End Region

#Region "Page variables"

    Protected vars As SessionVars
    ''' <summary>
    ''' Guards _initPage so the session load, rights check and script registration run only once per
    ''' page instance.
    ''' </summary>
    Private pPageInitialized As Boolean = False
    Private pLicense As HelpersAutoprov.XLicense.Lic
    ''' <summary>
    ''' Set in _initPage from the licence's customer GUID and the agent's type.
    ''' </summary>
    Private pIsWwwMyProvisioningSuperAdmin As Boolean = False
    ''' <summary>
    ''' True only when licensing is enabled in the application licence and the agent holds the
    ''' matching right.
    ''' </summary>
    Private pRightShow As Boolean = False
    Private pRightEdit As Boolean = False

#End Region

#Region "Page properties & methods"

    Protected ReadOnly Property Profile As System.Web.Profile.DefaultProfile
        Get
            Return CType(Context.Profile, System.Web.Profile.DefaultProfile)
        End Get
    End Property

    Protected ReadOnly Property ApplicationInstance As ASP.global_asax
        Get
            Return CType(Context.ApplicationInstance, ASP.global_asax)
        End Get
    End Property

    ''' <summary>
    ''' Order matters: the session variables come first because every rights check needs the agent,
    ''' and LoadJS must run after the rights are set because it emits control ClientIDs and data
    ''' into the page.
    ''' </summary>
    Private Sub _initPage()
        If pPageInitialized Then Return
        pPageInitialized = True
        vars = CType(Session("SessionVariables"), SessionVars)
        ' The single-argument Response.Redirect ends the response, so nothing below runs without a
        ' session or with an empty agent GUID.
        If vars Is Nothing OrElse vars.agent.GUID = "" Then Response.Redirect("../../editor/builder/error.aspx")
        pLicense = CType(Application("AppVarName_License"), HelpersAutoprov.XLicense.Lic)

        With vars.agent
            ' And, not AndAlso, so HasRight is called even when licensing is disabled; the result
            ' is still False in that case.
            pRightShow = pLicense.Licensing.Enabled And HelpersObnorelPublic.PageRights.HasRight(vars.agent, HelpersAutoprov.Enums.Rights.Calculation_Show)
            pRightEdit = pLicense.Licensing.Enabled And HelpersObnorelPublic.PageRights.HasRight(vars.agent, HelpersAutoprov.Enums.Rights.Calculation_Edit)

            ' Receives both flags together with the message used when access is refused.
            HelpersObnorelPublic.PageRights.HasPageRights(vars.agent, pRightShow, pRightEdit, "You are not allowed to see this page!")
            pIsWwwMyProvisioningSuperAdmin = HelpersAutoprov.Common.IsGlobalIpTelSuperAdmin(pLicense.customerGUID, .AgentType)
        End With

        DoCalculation()
        LoadJS()

    End Sub

    Protected Sub Page_Init(ByVal sender As Object, ByVal e As EventArgs) Handles Me.Init
        _initPage()
    End Sub

#End Region

    'Charge per plan (BIS)

    Private Function GET_DATA_History(SchemeGUID As String) As List(Of Structures.History)
        ' Returns the history rows of one scheme, oldest first, as typed History objects.
        Dim columns As String
        Dim WHERE As String

        ' Retrive data from Db...
        Dim TableName As String = HelpersAutoprov.DB.GetTableName(AutoprovConsts.dbTables.NinjaKeysRequestLicenseHistory)

        ' RequestMonth is built as a year-month-01 string and parsed back with STR_TO_DATE, which
        ' truncates each timestamp to its month.
        columns = "RequestType, InvoiceNumber, CustomerNumber, Quantity, LicenseKey, CreatedDate, " & _
                  "STR_TO_DATE(CONCAT(YEAR(CreatedDate), '-', MONTH(CreatedDate), '-01'), '%Y-%m-%d') AS RequestMonth"
        ' A null SchemeGUID becomes an empty string; backslashes are doubled first, then single
        ' quotes, so the value stays inside the quoted literal.
        WHERE = String.Format("SchemeGUID='{0}'", If(SchemeGUID, "").Replace("\", "\\").Replace("'", "''"))

        ' Ascending CreatedDate order puts the earliest request at index 0, which DoCalculation
        ' relies on.
        Dim dt As DataTable = HelpersObnorelPublic.SQL2.SELECT_FROM_TABLE(TableName, columns, "CreatedDate", HelpersObnorelPublic.SQL2.OrderBY._ASC, WHERE, 0)

        Return HelpersObnorelPublic.Data.DataTableToList(Of Structures.History)(dt)
    End Function

    ''' <summary>
    ''' Returns early when the scheme has no history, so index 0 below always exists.
    ''' </summary>
    Private Sub DoCalculation()

        Const schemeID As String = "973d69c961174d7796d2042fb6ada20c"

        Dim historyList As List(Of Structures.History) = GET_DATA_History(schemeID)
        If historyList.Count = 0 Then Return
        Dim dateBegin As DateTime = historyList(0).CreatedDate
        Dim dateEnd As DateTime = New DateTime(Today.Year, Today.Month, 1)
        ' Gives the last second of the previous month; if today is the 15th of March, the 1st of
        ' March at midnight minus one second is the end of February.
        dateEnd = dateEnd.AddSeconds(-1)
        ' Holds each distinct RequestMonth once, in the order the groups appear.
        Dim arrMonths As New ArrayList((From x In historyList
                                        Group By x.RequestMonth Into y = Group Select y.FirstOrDefault.RequestMonth).ToArray())

        ' Computes each year's month range: a begin month of 10 in the first year gives 10–12,
        ' middle years give 1–12, and the end year gives 1 to the end month.
        For y As Integer = dateBegin.Year To dateEnd.Year
            Dim MBegin, MEnd As Integer
            MBegin = CInt(IIf(y = dateBegin.Year, dateBegin.Month, 1))
            MEnd = CInt(IIf(y = dateEnd.Year, dateEnd.Month, 12))
        Next

    End Sub

    Private Sub LoadJS()

        Dim js As New StringBuilder()
        Dim crlf As String = Environment.NewLine

        Dim error_msg As Exception = Nothing
        Dim fileName As String = "extern_scheme_definitions.xml"
        Dim configPath As String = Path.Combine(Consts.directories.config.path, fileName)
        ' A read failure is reported through error_msg.
        Dim xmlText As String = HelpersObnorelPublic.InOut.ReadTextData(configPath, error_msg)

        ' Deserialises the XML using extern_schemes as the root element name.
        Dim ExternSchemeDefinitions As AutoprovLibs.v2.Structures.ExternSchemesDefinition = HelpersObnorelPublic.Data.XMLtoGeneric(Of AutoprovLibs.v2.Structures.ExternSchemesDefinition)(xmlText, "extern_schemes", Nothing)

        With dd_customers
            .DataSource = AutoprovLibs.v2.Queries.Licensing.GetRequestCustomers()
            .DataTextField = "Company"
            .DataValueField = "GUID"
            .DataBind()
            ' A blank first item makes the click handler's empty-value check catch a missing
            ' customer.
            .Items.Insert(0, New ListItem("", ""))
        End With

        ' Create a JS array of all Customer/Scheme combinations
        js.Append(crlf & "var arrHardCopies = new Array();")
        js.Append(crlf & "var arrSchemes = new Array();")
        For Each cust As AutoprovLibs.v2.Structures.ExternSchemesDefinition.Customer In ExternSchemeDefinitions.Customers
            For Each extScheme As AutoprovLibs.v2.Structures.ExternSchemesDefinition.Customer.ExternScheme In cust.ExternSchemes
                ' Only the description is JavaScript-string-encoded; the customer and scheme GUIDs
                ' are written into the quotes as they are.
                js.AppendFormat(crlf & "arrSchemes.push({{ cid:'{0}', sid:'{1}', sdesc:'{2}' }});", cust.CustomerGUID, extScheme.SchemeGUID, System.Web.HttpUtility.JavaScriptStringEncode(extScheme.Description))
            Next
        Next

        ' Create a JS array of all FirstEntries for every Customer/Scheme combinations
        Dim sql_firstEntries As String = "SELECT CustomerGUID, SchemeGUID, MIN(CreatedDate) AS FirstEntry FROM ninja_keys_request_license_history GROUP BY CustomerGUID, SchemeGUID"
        ' Returns one earliest CreatedDate per customer/scheme pair, giving the start of each
        ' client-side month walk.
        Dim dt_firstEntries As DataTable = HelpersObnorelPublic.SQL2.GetDataTable(sql_firstEntries)
        js.Append(crlf & "var arrFirstEntries = new Array();")
        For Each dr As DataRow In dt_firstEntries.Rows
            ' Formatting as yyyy-MM-01 snaps the first entry to the start of its month, so the
            ' client loop lands on day 1 of each month.
            js.AppendFormat(crlf & "arrFirstEntries.push({{ cid:'{0}', sid:'{1}', date:'{2}' }});", dr("CustomerGUID"), dr("SchemeGUID"), Format(dr("FirstEntry"), "yyyy-MM-01"))
        Next

        js.Append(crlf & "$(function(){")
        js.AppendFormat(crlf & "  var dd_schemes = $('#{0}');", dd_schemes.ClientID)
        ' Each change of customer rebuilds the scheme list with a blank first option and that
        ' customer's schemes.
        js.AppendFormat(crlf & "  $('#{0}').change(function(e){{", dd_customers.ClientID)
        js.Append(crlf & "            dd_schemes.empty();")
        js.Append(crlf & "            dd_schemes.append( $('<option/>') );")
        js.Append(crlf & "            for (var i=0; i<arrSchemes.length; i++) if (arrSchemes[i].cid == $(this).val()) dd_schemes.append( $('<option/>').val(arrSchemes[i].sid).text(arrSchemes[i].sdesc) );")
        js.Append(crlf & "        });")

        ' preventDefault stops the button's postback; after validation, the old year blocks and
        ' cached hard copies are cleared before the AJAX call refills them.
        js.AppendFormat(crlf & "  $('#{0}').click(function(e){{", btn_get.ClientID)
        js.Append(crlf & "            e.preventDefault();")
        js.AppendFormat(crlf & "      if ( $('#{0}').val()=='' ) {{ akDialogShow('Select a customer first!', false); return; }}", dd_customers.ClientID)
        js.AppendFormat(crlf & "      if ( $('#{0}').val()=='' ) {{ akDialogShow('Select a scheme for calculation!', false); return; }}", dd_schemes.ClientID)
        js.AppendFormat(crlf & "      $('#{0} div').remove(); arrHardCopies = [];", div_results.ClientID)
        LoadJS_AjaxHardCopies(js)
        js.Append(crlf & "        });")

        js.Append(crlf & "});")

        ' Do the calculation:
        Dim todayDate As Date = Today

        js.Append(crlf & "function doCalculation(){")

        js.AppendFormat(crlf & "  var cid = $('#{0}').val(), cdesc = $('#{0} option:selected').text();", dd_customers.ClientID)
        js.AppendFormat(crlf & "  var sid = $('#{0}').val(), sdesc = $('#{0} option:selected').text();", dd_schemes.ClientID)

        js.Append(crlf & "    var firstDate=null;")
        ' If several entries match, the last one wins; the T00:00 suffix makes the browser read
        ' the date as local midnight.
        js.Append(crlf & "    for (var i=0; i<arrFirstEntries.length; i++) if (cid==arrFirstEntries[i].cid && sid==arrFirstEntries[i].sid) firstDate=new Date(arrFirstEntries[i].date + 'T00:00');")
        ' A pair without history renders nothing.
        js.Append(crlf & "    if (firstDate==null) return;")

        js.AppendFormat(crlf & "  var $results = $('#{0}');", div_results.ClientID)
        js.Append(crlf & "        var calcDate = firstDate;")
        ' JavaScript months are zero-based, hence Month - 1; the loop stops before the current
        ' month, so a first entry in October and a date in March give October through February.
        js.AppendFormat(crlf & "  var dateEnd = new Date({0}, {1}, 1);", todayDate.Year, todayDate.Month - 1, 1)
        js.AppendFormat(crlf & "  var uri_download = '{0}';", ResolveUrl("~/handlers/licensing/licenseCalcDownloadPDF.ashx"))
        ' The placeholders are filled per month by the client-side format call when the link is
        ' built.
        js.Append(crlf & "        uri_download += '?guid={0}&y={1}&m={2}'")
        js.Append(crlf & "        while(calcDate<dateEnd) {")
        js.Append(crlf & "            var calcYear = calcDate.getFullYear();")
        js.Append(crlf & "            var calcMonth = calcDate.getMonth()+1;")
        js.Append(crlf & "            var selector_div_result = 'div.div_result_' + calcYear;")
        ' td:eq is zero-based, so month 3 selects the fourth cell.
        js.Append(crlf & "            var selector_div_month_td = selector_div_result + ' table td:eq('+ parseInt(calcMonth-1) +')';")

        ' Each year block is created once with twelve empty cells and placed in front, so later
        ' years appear above earlier ones.
        js.Append(crlf & "            if ( $results.find(selector_div_result).length == 0 ) {")
        js.Append(crlf & "                var $result = $('<div/>').addClass('div_result_'+calcYear).prependTo($results);")
        js.Append(crlf & "                $result.append( $('<div/>').html(calcYear) );")
        js.Append(crlf & "                $result.append( $('<table><tr><td/><td/><td/><td/><td/><td/><td/><td/><td/><td/><td/><td/></tr></table>') );")
        js.Append(crlf & "            }")
        js.Append(crlf & "            $(selector_div_month_td).addClass('td_loading');")
        js.Append(crlf & "            var $link = $('<a/>').prependTo($(selector_div_month_td));")
        ' A stored hard copy is preferred; only when none exists is the calculation handler called
        ' for that month.
        js.Append(crlf & "            var guid = get_guid_from_array(calcYear, calcMonth);")
        js.Append(crlf & "            if (!guid || guid.length==0) {")
        js.Append(crlf & "                guid = get_guid_from_handler(calcYear, calcMonth, cid, cdesc, sid, sdesc);")
        js.Append(crlf & "            }")
        ' An empty handler response marks the month cell as an error with no download link.
        js.Append(crlf & "            if (guid.length>0) {")
        js.AppendFormat(crlf & "          $link.append( $('<div/>').append( $('<img/>').attr('src', '{0}') ) );", ResolveUrl(Consts.URLs.Images.Icons.x48.pdf))
        js.Append(crlf & "                $link.append( $('<div/>').html( '{0}{1}.{2}'.format(calcMonth<10?'0':'', calcMonth, calcYear) ) );")
        js.Append(crlf & "                $link.attr('href', uri_download.format(guid, calcYear, calcMonth));")
        js.Append(crlf & "                $link.attr('target', '_blank')")
        js.Append(crlf & "            } else {")
        js.Append(crlf & "                $link.append( $('<div/>').html( '{0}{1}.{2}'.format(calcMonth<10?'0':'', calcMonth, calcYear) ) );")
        js.Append(crlf & "                $(selector_div_month_td).addClass('td_error');")
        js.Append(crlf & "            }")
        js.Append(crlf & "            $(selector_div_month_td).removeClass('td_loading');")
        ' calcDate always sits on day 1, so adding a month never skips a short month.
        js.Append(crlf & "            calcDate.setMonth(calcDate.getMonth()+1);")
        js.Append(crlf & "        }")

        js.Append(crlf & "}")

        js.Append(crlf & "function get_guid_from_array(y, m){")
        ' Returns undefined when no entry matches, which the caller's !guid test handles.
        js.Append(crlf & "    for (var i=0; i<arrHardCopies.length; i++) if (arrHardCopies[i].y==y && arrHardCopies[i].m==m) return arrHardCopies[i].guid;")
        js.Append(crlf & "}")

        js.Append(crlf & "function get_guid_from_handler(y, m, cid, cdesc, sid, sdesc){")
        js.Append(crlf & "    return $.ajax({")
        js.Append(crlf & "        type: 'GET',")
        ' The synchronous request makes responseText available on return, so the browser waits for
        ' the handler once per missing month.
        js.Append(crlf & "        async: false,")
        js.AppendFormat(crlf & "  url: '{0}',", ResolveUrl("~/handlers/licensing/licenseCalculation.ashx"))
        js.Append(crlf & "        data: { y:y, m:m, cid:cid, cdesc:cdesc, sid:sid, sdesc:sdesc }")
        js.Append(crlf & "    }).responseText;")
        js.Append(crlf & "}")

        ' The True argument wraps the text in script tags; the key lets the block register only
        ' once per page.
        ScriptManager.RegisterClientScriptBlock(Page, Page.GetType(), "js_editor_licensing_licenseCalculation", js.ToString(), True)
    End Sub

    ''' <summary>
    ''' The success callback first fills arrHardCopies and then calls doCalculation, so the month
    ''' loop sees the stored copies before it queries the handler.
    ''' </summary>
    Private Sub LoadJS_AjaxHardCopies(ByRef js As StringBuilder)
        Dim crlf As String = Environment.NewLine
        Dim url As String = ResolveUrl("~/handlers/licensing/licenseCalcHardCopies.ashx")
        ' Reads the selected customer and scheme values at click time, not at render time.
        Dim data As String = String.Format("cid:$('#{0}').val(), sid:$('#{1}').val()", dd_customers.ClientID, dd_schemes.ClientID)
        Dim jsSuccess As String = ""
        Dim jsError As String = ""
        Dim jsOnData As New StringBuilder()
        jsOnData.Append("if (data) {")
        jsOnData.Append("  for (var i=0; i<data.length; i++) arrHardCopies.push({ y:data[i].Year, m:data[i].Month, guid:data[i].GUID })")
        jsOnData.Append("}")
        jsOnData.Append("doCalculation();")

        js.AppendLine()
        js.Append(HelpersObnorelPublic.jQuery.jQueryAjax(url, 10, data, jsOnData.ToString(), jsSuccess, jsError))
        js.AppendLine()
    End Sub

End Class
