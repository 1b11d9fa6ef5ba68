<%@ WebService Language="VB" CodeBehind="ReportExportService.asmx.vb" Class="ReportExportService" %>
