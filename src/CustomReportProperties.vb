''' <summary>
''' Holds a report's page layout settings as plain auto-properties (four integer margins, page size,
''' column widths, font, title) with no defaults, logic or validation.
''' </summary>
Public Class CustomReportProperties
    Public Property LeftMargin() As Integer
    Public Property RightMargin() As Integer
    Public Property TopMargin() As Integer
    Public Property BottomMargin() As Integer
    Public Property PageSize() As String
    Public Property strColumnWidthsarray() As String()
    Public Property DSTable() As Integer
    Public Property ISLoop() As String
    Public Property Font() As String
    Public Property ReportTitle() As String
End Class
