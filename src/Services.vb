' Resolves report, XML and image file names to physical paths and builds the service's base URL.
' ReportCall picks a folder by file extension. It prefers a file in an id-specific subfolder when
' that file exists, and otherwise falls back to the shared folder. Every candidate passes through
' IsUnderFolder, and an empty string comes back when a check fails or no extension matches. The
' .rpt and .xml branches and GetBaseURL's request case read HttpContext.Current, so they need an
' active request.
Imports System.Web
Imports System.Web.Hosting
Imports System.IO
Imports System.Configuration

Public Class Services
    Public Shared Function ReportCall(ByVal ModuleIdentity As String, ByVal strReportName As String, ByVal intGUID As Integer) As String
        Dim strreportpath As String = ""

        ' Contains is used rather than EndsWith, so "a.rpt.xml" takes this branch and the branch
        ' order matters. The lowercasing lets "Sales.RPT" match.
        If strReportName.ToLower().Contains(".rpt") Then

            Dim reportRoot As String = HttpContext.Current.Server.MapPath("Highrise_Report")
            Dim Rptpath As String = HttpContext.Current.Server.MapPath("Highrise_Report\" & ModuleIdentity & "\Reports\" & intGUID & "\" & strReportName)
            ' Example: module "Sales", id 7, name "a.rpt" gives
            ' Highrise_Report\Sales\Reports\7\a.rpt if it exists, else
            ' Highrise_Report\Sales\Reports\a.rpt. The fallback is not checked for existence.
            If IsUnderFolder(reportRoot, Rptpath) AndAlso File.Exists(Rptpath) Then
                strreportpath = HttpContext.Current.Server.MapPath("Highrise_Report\" & ModuleIdentity & "\Reports\" & intGUID & "\" & strReportName)
            Else
                strreportpath = HttpContext.Current.Server.MapPath("Highrise_Report\" & ModuleIdentity & "\Reports\" & strReportName)
            End If
            ' The fallback is rechecked because a name containing ".." could climb out of the
            ' root. Callers must treat "" as not found.
            If Not IsUnderFolder(reportRoot, strreportpath) Then
                strreportpath = ""
            End If
        ElseIf strReportName.ToLower().Contains(".xml") Then
            Dim xmlRoot As String = HttpContext.Current.Server.MapPath("Highrise_Report")
            Dim Xmlpath As String = HttpContext.Current.Server.MapPath("Highrise_Report\" & ModuleIdentity & "\XML\" & intGUID & "\" & strReportName)
            If IsUnderFolder(xmlRoot, Xmlpath) AndAlso File.Exists(Xmlpath) Then
                strreportpath = HttpContext.Current.Server.MapPath("Highrise_Report\" & ModuleIdentity & "\XML\" & intGUID & "\" & strReportName)
            Else
                strreportpath = HttpContext.Current.Server.MapPath("Highrise_Report\" & ModuleIdentity & "\XML\" & strReportName)
            End If
            If Not IsUnderFolder(xmlRoot, strreportpath) Then
                strreportpath = ""
            End If

        ElseIf strReportName.ToLower().Contains(".png") Then
            'Fetch background image for custom report
            Dim imageRoot As String = HostingEnvironment.ApplicationPhysicalPath & "Images"
            Dim ImagePath As String = HostingEnvironment.ApplicationPhysicalPath & "Images\" & intGUID & "\" & strReportName
            If IsUnderFolder(imageRoot, ImagePath) AndAlso File.Exists(ImagePath) Then
                strreportpath = HostingEnvironment.ApplicationPhysicalPath & "Images\" & intGUID & "\" & strReportName
            Else
                strreportpath = HostingEnvironment.ApplicationPhysicalPath & "Images\" & strReportName
            End If
            If Not IsUnderFolder(imageRoot, strreportpath) Then
                strreportpath = ""
            End If
        End If
        Return strreportpath
    End Function
    Friend Shared Function IsUnderFolder(ByVal basePath As String, ByVal candidate As String) As Boolean
        ' A trailing separator is added so a sibling such as Highrise_Report2 fails the prefix
        ' test. The root itself also fails, and GetFullPath collapses ".." before the comparison.
        Dim root As String = Path.GetFullPath(basePath).TrimEnd(Path.DirectorySeparatorChar, Path.AltDirectorySeparatorChar) & Path.DirectorySeparatorChar
        Dim fullPath As String = Path.GetFullPath(candidate)
        Return fullPath.StartsWith(root, StringComparison.OrdinalIgnoreCase)
    End Function
    Public Shared Function GetBaseURL() As String
        Dim apiURL As String

        If ConfigurationManager.AppSettings("Dev") IsNot Nothing Then
            If ConfigurationManager.AppSettings("Dev").ToLower() = "True".ToLower() Then
                apiURL = "http://devhost.example:85"  'Modify when merging with dev and Live
            Else
                apiURL = HttpContext.Current.Request.Url.Scheme & "://" & HttpContext.Current.Request.Url.Authority
            End If
        Else
            apiURL = HttpContext.Current.Request.Url.Scheme & "://" & HttpContext.Current.Request.Url.Authority
        End If
        Return apiURL
    End Function
End Class
