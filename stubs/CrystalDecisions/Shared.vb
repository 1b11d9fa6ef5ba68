' Stand-in for the Crystal Reports runtime (CrystalDecisions.Shared), which is not to be had here:
' only the members that ReportExportService calls.
Namespace CrystalDecisions.Shared
    Public Enum ExportDestinationType
        DiskFile
    End Enum

    Public Enum ExportFormatType
        PortableDocFormat
    End Enum

    Public Class ExportOptions
        Public Property ExportDestinationType As ExportDestinationType
        Public Property ExportFormatType As ExportFormatType
        Public Property FormatOptions As Object
        Public Property DestinationOptions As Object
    End Class

    Public Class DiskFileDestinationOptions
        Public Property DiskFileName As String
    End Class

    ''' <summary>
    ''' Empty here, whereas the Crystal Reports class carries page-range settings such as
    ''' UsePageRange.
    ''' </summary>
    Public Class PdfRtfWordFormatOptions
    End Class

    Public Class ConnectionInfo
        Public Property ServerName As String
        Public Property DatabaseName As String
        Public Property IntegratedSecurity As Boolean
        Public Property UserID As String
        Public Property Password As String
    End Class

    Public Class TableLogOnInfo
        Public Property ConnectionInfo As New ConnectionInfo
    End Class
End Namespace
