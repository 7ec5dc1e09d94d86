<%@ WebHandler Language="C#" Class="handlers_licensing_licenseCalcDownloadPDF" %>
