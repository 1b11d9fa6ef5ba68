Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports System.ComponentModel

''' <summary>
''' Exposes five SOAP web methods under WS-I Basic Profile 1.1. The class has no fields, so all
''' state for a request lives in method locals and is dropped when the call returns.
''' </summary>
<System.Web.Services.WebService(Namespace:="http://tempuri.org/")>
<System.Web.Services.WebServiceBinding(ConformsTo:=WsiProfiles.BasicProfile1_1)>
<ToolboxItem(False)>
Public Class ReportExportService
    Inherits System.Web.Services.WebService

    ''' <summary>
    ''' Returns a fixed string literal on every call, with no logging and no failure path.
    ''' </summary>
    <WebMethod()>
    Public Function GetVersion() As String
        Dim strOutput As String
        strOutput = "31.00.00"
        Return strOutput
    End Function

    <WebMethod()>
    Public Function AppPoolRecycle() As String
        Dim objLogger As Logger = Logger.GetInstance
        Dim strOutput As String
        Try
            objLogger.WriteToFile("AppPoolRecycle Web Method: - Start")
            Dim objAppPool As New AppPool()
            Dim strResult As String = objAppPool.Recycle()
            ' An empty result from Recycle is not logged, so only non-empty outcome text appears
            ' between the Start and End lines.
            If (strResult <> "") Then
                objLogger.WriteToFile(strResult)
            End If

            objLogger.WriteToFile("AppPoolRecycle Web Method: - End")
            strOutput = "Success"
        Catch ex As Exception
            objLogger.WriteToFile("Exception: - " + ex.Message)
            ' The End line is also written on the failure path, so every Start line in the log is
            ' followed by an End line.
            objLogger.WriteToFile("AppPoolRecycle Web Method: - End")
            strOutput = ex.Message
        End Try
        Return strOutput
    End Function

    <WebMethod()>
    Public Function AppPoolRecycleWithService() As String
        Dim objLogger As Logger = Logger.GetInstance
        Dim strOutput As String
        Try
            objLogger.WriteToFile("With Service AppPoolRecycle Web Method: - Start")
            Dim objAppPool As New AppPool()
            Dim strResult As String = objAppPool.RecycleWithService()
            If (strResult <> "") Then
                objLogger.WriteToFile(strResult)
            End If

            objLogger.WriteToFile("With Service AppPoolRecycle Web Method: - End")
            strOutput = "Success"
        Catch ex As Exception
            objLogger.WriteToFile("With Service Exception: - " + ex.Message)
            objLogger.WriteToFile("With Service AppPoolRecycle Web Method: - End")
            strOutput = ex.Message
        End Try
        Return strOutput
    End Function


    <WebMethod()>
    Public Function ExportReportToPDF(ByVal strSaveToLocation As String, ByVal strReportFileName As String, ByVal Sel_Formula As String, ByVal strLetterFormatTemplate As String, ByVal intGUID As Integer, ByVal intModuleID As Integer) As String

        Dim strOutput As String = String.Empty
        Dim objLogger As New Logger
        ' Stays Nothing unless the report file exists, so the Finally block only closes a document
        ' that was actually created.
        Dim objReportDocument As CrystalDecisions.CrystalReports.Engine.ReportDocument
        Dim objAppPool As AppPool
        Try
            objLogger.WriteToFile("Record Selected Formula:----> " & Sel_Formula)
            ' The module id is passed as text, for example intModuleID 7 becomes "7".
            Dim AbsolutePathForReport As String = Services.ReportCall(CStr(intModuleID), strReportFileName, intGUID)
            objLogger.WriteToFile("Report File Path:----> " & AbsolutePathForReport)
            objLogger.WriteToFile("strLetterFormatTemplate:------> " & strLetterFormatTemplate)

            ' A missing file is not treated as an exception: the method returns "Report file not
            ' found." and no document is created or disposed.
            If IO.File.Exists(AbsolutePathForReport) Then
                objLogger.WriteToFile("ExportReportToPDF:------> IF Part Start" & strLetterFormatTemplate)
                Dim objExportOptions As CrystalDecisions.Shared.ExportOptions
                Dim objExportFile As New CrystalDecisions.Shared.DiskFileDestinationOptions()
                Dim objFormatOptions As New CrystalDecisions.Shared.PdfRtfWordFormatOptions
                objReportDocument = New CrystalDecisions.CrystalReports.Engine.ReportDocument()
                ' Load must run before Database.Tables and ExportOptions are read, because both
                ' come from the loaded report.
                objReportDocument.Load(AbsolutePathForReport)
                Dim objConnInfo As CrystalDecisions.Shared.ConnectionInfo
                objConnInfo = New CrystalDecisions.Shared.ConnectionInfo
                ' Each setting is read with ToString, so a missing key raises an exception. That
                ' exception lands in the Catch, and its message is returned.
                objConnInfo.DatabaseName = System.Configuration.ConfigurationManager.AppSettings("ReportsInitialCatalog").ToString()
                objConnInfo.ServerName = System.Configuration.ConfigurationManager.AppSettings("ReportsDatasourceName").ToString()
                ' CBool must be able to convert the text. For example, "true" or "false" works,
                ' but text such as "yes" throws and falls into the Catch.
                objConnInfo.IntegratedSecurity = CBool(System.Configuration.ConfigurationManager.AppSettings("ReportsIntegratedSecurity").ToString())
                ' Credentials are set only when the same setting upper-cases to FALSE, for example
                ' "false". With integrated security, UserID and Password stay unset.
                If ("FALSE" = System.Configuration.ConfigurationManager.AppSettings("ReportsIntegratedSecurity").ToString().Trim().ToUpper()) Then
                    objConnInfo.UserID = System.Configuration.ConfigurationManager.AppSettings("ReportsUserID").ToString()
                    objConnInfo.Password = System.Configuration.ConfigurationManager.AppSettings("ReportsPassword").ToString()
                End If

                objLogger.WriteToFile("After User Name & Password" & strLetterFormatTemplate)

                ' A Nothing formula compares equal to "" in VB, so both Nothing and empty leave
                ' the report's stored selection formula untouched.
                If (Sel_Formula <> "") Then objReportDocument.RecordSelectionFormula = Sel_Formula
                Dim myTables As CrystalDecisions.CrystalReports.Engine.Tables = objReportDocument.Database.Tables
                ' Each table's LogOnInfo is fetched, given the shared ConnectionInfo and handed
                ' back through ApplyLogOnInfo. Only that call applies the change to the table.
                For Each myTable As CrystalDecisions.CrystalReports.Engine.Table In myTables
                    Dim myTableLogonInfo As CrystalDecisions.Shared.TableLogOnInfo = myTable.LogOnInfo
                    myTableLogonInfo.ConnectionInfo = objConnInfo
                    myTable.ApplyLogOnInfo(myTableLogonInfo)
                Next
                objLogger.WriteToFile("After RecordSelectionFormula" & strLetterFormatTemplate)
                objExportOptions = objReportDocument.ExportOptions
                With objExportOptions
                    .ExportDestinationType = CrystalDecisions.[Shared].ExportDestinationType.DiskFile
                    ' FormatOptions is cleared before the PDF format type is chosen, and the PDF
                    ' format options are attached only after it.
                    .FormatOptions = Nothing
                    .ExportFormatType = CrystalDecisions.[Shared].ExportFormatType.PortableDocFormat
                    ' DiskFileName on objExportFile is filled in below, after the folder check,
                    ' and must be set before Export runs.
                    .DestinationOptions = objExportFile
                    .FormatOptions = objFormatOptions
                End With

                ' The export is written only inside Highrise_Report, as the reports are read from there.
                If Not Services.IsUnderFolder(Server.MapPath("Highrise_Report"), strSaveToLocation) Then Throw New Exception("Save location is outside Highrise_Report.")
                ' Reached only when IsUnderFolder accepts the path. A rejected path throws before
                ' any file name is set, and its message reaches the caller through the last Else
                ' of the Catch.
                objExportFile.DiskFileName = strSaveToLocation
                objLogger.WriteToFile("Before Export" & strLetterFormatTemplate)
                ' Writes the PDF using the logons and formula set above. Connection or formula
                ' errors surface here and are handled by the Catch.
                objReportDocument.Export()
                objLogger.WriteToFile("After Export" & strLetterFormatTemplate)
                ' Runs after the file has been written, so it cannot change the exported PDF.
                objReportDocument.Refresh()
                strOutput = "Success"
            Else
                strOutput = "Report file not found."
            End If

        Catch ex As Exception
            objLogger.WriteToFile("Report Exception : " & ex.ToString)
            ' Messages are classified by substring in this order, so a message that contains both
            ' phrases yields "Recycle". That case recycles the app pool instead of returning the
            ' message.
            If (ex.Message.Trim.Contains("Load report")) Then
                objAppPool = New AppPool
                ' The result text from Recycle is discarded here, unlike in AppPoolRecycle.
                objAppPool.Recycle()
                strOutput = "Recycle"
            ElseIf (ex.Message.Trim.Contains("Invalid index. (Exception from HRESULT:")) Then
                strOutput = "Incorrect/Unsupported Report Format Found."
            Else
                strOutput = ex.Message
            End If
        Finally
            ' Close then Dispose runs on success and on failure alike, including after a recycle.
            If objReportDocument IsNot Nothing Then
                objReportDocument.Close()
                objReportDocument.Dispose()
            End If
        End Try

        Return strOutput
    End Function

    <WebMethod()>
    Public Function ExportReportToPDFWithService(ByVal strSaveToLocation As String, ByVal strReportFileName As String, ByVal Sel_Formula As String, ByVal strLetterFormatTemplate As String, ByVal intGUID As Integer, ByVal intModuleID As Integer) As ReportExportServiceResponse

        Dim objLogger As New Logger
        Dim objResp As New ReportExportServiceResponse
        Dim objReportDocument As CrystalDecisions.CrystalReports.Engine.ReportDocument
        Dim objAppPool As AppPool

        Try
            objLogger.WriteToFile("With Service Record Selected Formula:----> " & Sel_Formula)
            Dim AbsolutePathForReport As String = Services.ReportCall(CStr(intModuleID), strReportFileName, intGUID)
            objLogger.WriteToFile("With Service Report File Path:----> " & AbsolutePathForReport)
            objLogger.WriteToFile("With Service strLetterFormatTemplate:------> " & strLetterFormatTemplate)

            If IO.File.Exists(AbsolutePathForReport) Then
                objLogger.WriteToFile("With Service  ExportReportToPDF:------> IF Part Start" & strLetterFormatTemplate)
                Dim objExportOptions As CrystalDecisions.Shared.ExportOptions
                Dim objExportFile As New CrystalDecisions.Shared.DiskFileDestinationOptions()
                Dim objFormatOptions As New CrystalDecisions.Shared.PdfRtfWordFormatOptions
                objReportDocument = New CrystalDecisions.CrystalReports.Engine.ReportDocument()
                objReportDocument.Load(AbsolutePathForReport)
                Dim objConnInfo As CrystalDecisions.Shared.ConnectionInfo
                objConnInfo = New CrystalDecisions.Shared.ConnectionInfo
                objConnInfo.DatabaseName = System.Configuration.ConfigurationManager.AppSettings("ReportsInitialCatalog").ToString()
                objConnInfo.ServerName = System.Configuration.ConfigurationManager.AppSettings("ReportsDatasourceName").ToString()
                objConnInfo.IntegratedSecurity = CBool(System.Configuration.ConfigurationManager.AppSettings("ReportsIntegratedSecurity").ToString())
                If ("FALSE" = System.Configuration.ConfigurationManager.AppSettings("ReportsIntegratedSecurity").ToString().Trim().ToUpper()) Then
                    objConnInfo.UserID = System.Configuration.ConfigurationManager.AppSettings("ReportsUserID").ToString()
                    objConnInfo.Password = System.Configuration.ConfigurationManager.AppSettings("ReportsPassword").ToString()
                End If
                objLogger.WriteToFile("With Service After User Name & Password" & strLetterFormatTemplate)
                If (Sel_Formula <> "") Then objReportDocument.RecordSelectionFormula = Sel_Formula
                Dim myTables As CrystalDecisions.CrystalReports.Engine.Tables = objReportDocument.Database.Tables
                For Each myTable As CrystalDecisions.CrystalReports.Engine.Table In myTables
                    Dim myTableLogonInfo As CrystalDecisions.Shared.TableLogOnInfo = myTable.LogOnInfo
                    myTableLogonInfo.ConnectionInfo = objConnInfo
                    myTable.ApplyLogOnInfo(myTableLogonInfo)
                Next
                objLogger.WriteToFile("With Service After RecordSelectionFormula" & strLetterFormatTemplate)
                objExportOptions = objReportDocument.ExportOptions
                With objExportOptions
                    .ExportDestinationType = CrystalDecisions.[Shared].ExportDestinationType.DiskFile
                    .FormatOptions = Nothing
                    .ExportFormatType = CrystalDecisions.[Shared].ExportFormatType.PortableDocFormat
                    .DestinationOptions = objExportFile
                    .FormatOptions = objFormatOptions
                End With
                ' The export is written only inside Highrise_Report, as the reports are read from there.
                If Not Services.IsUnderFolder(Server.MapPath("Highrise_Report"), strSaveToLocation) Then Throw New Exception("Save location is outside Highrise_Report.")
                objExportFile.DiskFileName = strSaveToLocation
                objLogger.WriteToFile("With Service Before Export" & strLetterFormatTemplate)
                objReportDocument.Export()
                objLogger.WriteToFile("With Service After Export" & strLetterFormatTemplate)
                objReportDocument.Refresh()
                ' A successful export is the only outcome whose ClientMessage is empty, so callers
                ' tell success apart by an empty message.
                objResp.IsSuccess = True
                objResp.ClientMessage = ""
            Else
                objResp.IsSuccess = True
                objResp.ClientMessage = "Report file not found."
            End If
        Catch ex As Exception
            objLogger.WriteToFile("With Service Report Exception : " & ex.ToString)
            If (ex.Message.Trim.Contains("Load report")) Then
                objAppPool = New AppPool
                objAppPool.RecycleWithService()
                ' This branch is the only place IsSuccess is set to False.
                objResp.IsSuccess = False
                objResp.ClientMessage = "Recycle"
            ElseIf (ex.Message.Trim.Contains("Invalid index. (Exception from HRESULT:")) Then
                objResp.IsSuccess = True
                objResp.ClientMessage = "Incorrect/Unsupported Report Format Found."
            Else
                objResp.IsSuccess = True
                objResp.ClientMessage = ex.Message
            End If
        Finally
            If objReportDocument IsNot Nothing Then
                objReportDocument.Close()
                objReportDocument.Dispose()
            End If
        End Try

        Return objResp
    End Function

    ''' <summary>
    ''' The return type of ExportReportToPDFWithService. IsSuccess defaults to False and
    ''' ClientMessage to Nothing, but every path in that method sets both before returning.
    ''' </summary>
    Public Class ReportExportServiceResponse
        Public Property IsSuccess() As Boolean
            Get
                Return m_IsSuccess
            End Get
            Set(ByVal value As Boolean)
                m_IsSuccess = value
            End Set
        End Property
        Private m_IsSuccess As Boolean

        Public Property ClientMessage() As String
            Get
                Return m_ClientMessage
            End Get
            Set(ByVal value As String)
                m_ClientMessage = value
            End Set
        End Property
        Private m_ClientMessage As String
    End Class

End Class
