Imports System.IO
Imports System.Text
Imports iTextSharp.text.pdf
Imports Xunit

Public Class PdfReportTests
    ''' <summary>
    ''' The decompressed content of every page, where iText writes the text as literal strings.
    ''' </summary>
    Public Shared Function PdfText(ByVal bytes As Byte()) As String
        Dim reader As New PdfReader(bytes)
        Dim sb As New StringBuilder
        For page As Integer = 1 To reader.NumberOfPages
            sb.Append(Encoding.GetEncoding(28591).GetString(reader.GetPageContent(page)))
        Next
        Return sb.ToString()
    End Function

    ''' <summary>
    ''' These attributes are shared by the grouping cells; the layout swaps in ColSpan 2 for the
    ''' group headers so that they span both columns.
    ''' </summary>
    Private Const Cell As String = "HorizontalAlignment=""0"" ColSpan=""1"" BgColour=""#FFFFFF"" FontSize=""9"" FontWeight=""0"" Colour=""#000000"""

    ''' <summary>
    ''' Groups by RegionId, then CityId, printing the Region or City value after its PrefixText.
    ''' GroupingHeader2 and the report set ShowSum to 1, and the grouped test expects the footer's
    ''' literal "Total" beside an Amount sum after each city, then a Grand Total.
    ''' </summary>
    Private Shared Function Layout(ByVal ReportType As String) As String
        Dim path As String = IO.Path.GetTempFileName()
        File.WriteAllText(path,
            "<Report><TableHeadings>" &
            "<TableHeading1><Column Heading=""Sales by city"" HorizontalAlignment=""1"" ColSpan=""2"" BgColour=""LightGray"" FontSize=""10"" FontWeight=""1"" RowSpan=""1"" Colour=""Black""/></TableHeading1>" &
            "<TableHeading2><Column Heading=""Item"" HorizontalAlignment=""0"" ColSpan=""1"" BgColour=""#FFFFFF"" FontSize=""9"" FontWeight=""1"" RowSpan=""1"" Colour=""#000000""/>" &
            "<Column Heading=""Amount"" HorizontalAlignment=""2"" ColSpan=""1"" BgColour=""#FFFFFF"" FontSize=""9"" FontWeight=""1"" RowSpan=""1"" Colour=""#000000""/></TableHeading2>" &
            "</TableHeadings><Groupings ReportType=""" & ReportType & """ ShowSum=""1"">" &
            "<GroupingHeader1 GroupingColumn=""RegionId"" ShowSum=""0""><Column Title=""Region"" PrefixText=""Region "" " & Cell.Replace("ColSpan=""1""", "ColSpan=""2""") & "/></GroupingHeader1>" &
            "<GroupingHeader2 GroupingColumn=""CityId"" ShowSum=""1""><Column Title=""City"" PrefixText=""City "" " & Cell.Replace("ColSpan=""1""", "ColSpan=""2""") & "/></GroupingHeader2>" &
            "<GroupingData><Column Title=""Item"" " & Cell & "/><Column Title=""Amount"" " & Cell & "/></GroupingData>" &
            "<GroupingFooter><Column Title=""Total"" ShowSum=""0"" " & Cell & "/><Column Title=""Amount"" ShowSum=""1"" " & Cell & "/></GroupingFooter>" &
            "</Groupings></Report>")
        Return path
    End Function

    ''' <summary>
    ''' A DataSet whose Tables(1) holds the report's header lines; the tests add the rest.
    ''' </summary>
    Public Shared Function HeaderData() As DataSet
        Dim ds As New DataSet
        ds.Tables.Add("Unused")
        Dim header As DataTable = ds.Tables.Add("Header")
        header.Columns.Add("Company")
        header.Columns.Add("Period")
        header.Rows.Add("Acme Builders", "April 2026")
        Return ds
    End Function

    ''' <summary>
    ''' The rows are not sorted: a North row follows the South one, so grouping must collect rows by
    ''' key rather than by runs in input order.
    ''' </summary>
    Private Shared Function SalesData() As DataSet
        Dim ds As DataSet = HeaderData()
        Dim data As DataTable = ds.Tables.Add("Data")
        data.Columns.Add("RegionId", GetType(Integer))
        data.Columns.Add("Region")
        data.Columns.Add("CityId", GetType(Integer))
        data.Columns.Add("City")
        data.Columns.Add("Item")
        data.Columns.Add("Amount", GetType(Integer))
        data.Rows.Add(1, "North", 10, "Oslo", "Cement", 100)
        data.Rows.Add(2, "South", 30, "Rome", "Steel", 7)
        data.Rows.Add(1, "North", 10, "Oslo", "Sand", 20)
        data.Rows.Add(1, "North", 20, "Bergen", "Brick", 3)
        Return ds
    End Function

    Private Shared Function Browse(ByVal ReportType As String, Optional ByVal ds As DataSet = Nothing) As Byte()
        Dim report As New PDFDevelopment(10, 10, "A4", "Sales Register", 0, "Helvetica", 12, 1, 8, 0, 1)
        report.HighrisePDFReports_Browsing(If(ds, SalesData()), Layout(ReportType), 2, {"3", "1"}, {"Company", "Period"}, "Report", "")
        Return report.DocumentBytes
    End Function

    <Fact>
    Public Sub GroupedReportHasHeaderHeadingsGroupsSubtotalsAndGrandTotal()
        Dim bytes As Byte() = Browse("Grouping")
        ' Nothing follows the PDF's end marker.
        Assert.EndsWith("%%EOF", Encoding.ASCII.GetString(bytes).TrimEnd())
        Dim text As String = PdfText(bytes)
        ' "(Page 1)" matches the footer that ITextLetterBase.OnEndPage writes at the end of each
        ' page.
        For Each s As String In {"(Sales Register)", "(Company: Acme Builders)", "(Period: April 2026)", "(Sales by city)", "(Item)", "(Amount)", "(Page 1)"}
            Assert.Contains(s, text)
        Next
        ' Groups come in the order their keys first appear: North (Oslo, Bergen), then South.
        Dim order As String() = {"(Region North)", "(City Oslo)", "(Cement)", "(100)", "(Sand)", "(20)", "(Total)", "(120)",
                                 "(City Bergen)", "(Brick)", "(3)", "(Total)", "(3)",
                                 "(Region South)", "(City Rome)", "(Steel)", "(7)", "(Total)", "(7)", "(Grand Total)", "(130)"}
        Dim at As Integer = 0
        For Each s As String In order
            ' Searching from the previous match checks the order. The "(3)" for Brick and the
            ' "(3)" for its total are told apart only because "(Total)" lies between them.
            at = text.IndexOf(s, at, StringComparison.Ordinal)
            Assert.True(at >= 0, s & " missing or out of order")
        Next
    End Sub

    <Fact>
    Public Sub GroupedReportOfNoRowsHasOnlyItsHeadings()
        Dim ds As DataSet = SalesData()
        ' With no data rows, the headings and the grand-total row still print, but no group header
        ' does.
        ds.Tables(2).Rows.Clear()
        Dim text As String = PdfText(Browse("Grouping", ds))
        Assert.Contains("(Sales by city)", text)
        Assert.Contains("(Grand Total)", text)
        Assert.DoesNotContain("(Region", text)
    End Sub

    <Fact>
    Public Sub NormalReportListsEveryRowWithoutSubtotals()
        ' The flat report lists every item and the grand total of 130, but no per-city Total rows
        ' and no group headers.
        Dim text As String = PdfText(Browse("Normal"))
        For Each s As String In {"(Cement)", "(Steel)", "(Sand)", "(Brick)", "(Grand Total)", "(130)"}
            Assert.Contains(s, text)
        Next
        Assert.DoesNotContain("(Total)", text)
        Assert.DoesNotContain("(Region North)", text)
    End Sub
End Class
