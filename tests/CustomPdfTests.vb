Imports System.IO
Imports Xunit

Public Class CustomPdfTests
    ''' <summary>
    ''' Every cell in the layout shares these attributes: font, colours, alignment, padding and
    ''' border. The trailing space lets each cell's own attributes follow straight after.
    ''' </summary>
    Private Const A As String = "FontSize=""9"" FontWeight=""0"" ColSpan=""1"" RowSpan=""1"" Colour=""#000000"" BgColour=""White"" HorizontalAlignment=""0"" Padding=""2,2,2,2"" Border=""1"" "

    <Fact>
    Public Sub CustomLayoutHasCellsNestedTablesTotalsAndSubTables()
        ' The main Table has four cells: the Customer field of the DSTable given in the
        ' properties, a literal, and two cells that embed Lines and Summary by SubTableIdId. Lines
        ' loops over ds.Tables(2), nests Notes in each row and sums Qty, while Summary reads
        ' ds.Tables(1) once.
        Dim layout As String = Path.GetTempFileName()
        File.WriteAllText(layout,
            "<Report><Table>" &
            "<cell " & A & "DataType=""Text"" CellText=""Customer"" CellPrefix=""Customer: "" FromSql=""Y"" SubTableIdId=""""/>" &
            "<cell " & A & "DataType=""Text"" CellText=""Invoice"" CellPrefix="""" FromSql=""N"" SubTableIdId=""""/>" &
            "<cell " & A & "DataType=""Table"" CellText="""" CellPrefix="""" FromSql=""N"" SubTableIdId=""Lines""/>" &
            "<cell " & A & "DataType=""Table"" CellText="""" CellPrefix="""" FromSql=""N"" SubTableIdId=""Summary""/>" &
            "</Table><Elements>" &
            "<Lines ColumnWidths=""2,1,2,1"" dsTable=""2"" Loop=""Y"" ShowSum=""1"">" &
            "<cell " & A & "DataType=""Text"" FromSql=""Y"" CellText=""Item"" CellPrefix="""" SubTableId="""" ShowSum=""0""/>" &
            "<cell " & A & "DataType=""Text"" FromSql=""Y"" CellText=""Qty"" CellPrefix=""x"" SubTableId="""" ShowSum=""1""/>" &
            "<cell " & A & "DataType=""Table"" FromSql=""N"" CellText="""" CellPrefix="""" SubTableId=""Notes"" ShowSum=""0""/>" &
            "<cell " & A & "DataType=""Text"" FromSql=""N"" CellText=""each"" CellPrefix="""" SubTableId="""" ShowSum=""0""/>" &
            "</Lines>" &
            "<Notes ColumnWidths=""1""><cell " & A & "DataType=""Text"" FromSql=""Y"" CellText=""Note"" CellPrefix=""Note: ""/>" &
            "<cell " & A & "DataType=""Text"" FromSql=""N"" CellText=""checked"" CellPrefix=""""/></Notes>" &
            "<Summary ColumnWidths=""1,1"" dsTable=""1"" Loop=""N"">" &
            "<cell " & A & "FromSql=""Y"" CellText=""Customer"" CellPrefix=""Signed ""/><cell " & A & "FromSql=""N"" CellText=""Thank you"" CellPrefix=""""/>" &
            "</Summary></Elements></Report>")
        ' Tables are picked by position, so the placeholder at index 0 puts the header at 1 and
        ' the lines at 2, matching DSTable and dsTable in the layout.
        Dim ds As New DataSet
        ds.Tables.Add("Unused")
        ds.Tables.Add("Header").Columns.Add("Customer")
        ds.Tables(1).Rows.Add("Acme")
        Dim lines As DataTable = ds.Tables.Add("Lines")
        lines.Columns.Add("Item")
        lines.Columns.Add("Qty", GetType(Integer))
        lines.Columns.Add("Note")
        lines.Rows.Add("Cement", 4, "dry")
        lines.Rows.Add("Sand", 6, "wet")

        Dim report As New CustomPDFDevelopment(10, 10, 10, 10, "A4", "Invoice", 0, "Helvetica", 2)
        report.CreateCustomPdfReports(ds, layout, "Report", New CustomReportProperties With {.strColumnWidthsarray = {"1"}, .DSTable = 1, .Font = "Helvetica"})
        Dim text As String = PdfReportTests.PdfText(report.DocumentBytes)
        Dim at As Integer = 0
        ' Trace: each line gives Item, "x" and Qty, then the nested Notes with that row's Note and
        ' its literal, then "each". After both rows comes the Qty total 4 + 6 = 10, then Summary's
        ' "Signed" prefix with the header's customer.
        For Each s As String In {"(Customer: Acme)", "(Invoice)", "(Cement)", "(x4)", "(Note: dry)", "(checked)", "(each)", "(Sand)", "(x6)", "(Note: wet)", "(checked)", "(each)", "(10)", "(Signed Acme)", "(Thank you)"}
            ' Each search starts at the previous match, so the strings must appear in this order.
            ' A repeated string such as "(checked)" is only proved to occur twice because other
            ' strings are matched between its two hits.
            at = text.IndexOf(s, at, StringComparison.Ordinal)
            Assert.True(at >= 0, s & " missing or out of order")
        Next
        ' The total cell shows the sum without the Qty cell's "x" prefix.
        Assert.DoesNotContain("(x10)", text)

        ' With no lines, the total of Qty is an empty cell.
        lines.Rows.Clear()
        ' The same layout and data set run again with the Lines table emptied; the Summary must
        ' still print and no row content may.
        report = New CustomPDFDevelopment(10, 10, 10, 10, "A4", "Invoice", 0, "Helvetica", 2)
        report.CreateCustomPdfReports(ds, layout, "Report", New CustomReportProperties With {.strColumnWidthsarray = {"1"}, .DSTable = 1, .Font = "Helvetica"})
        text = PdfReportTests.PdfText(report.DocumentBytes)
        Assert.Contains("(Thank you)", text)
        Assert.DoesNotContain("(Cement)", text)
    End Sub
End Class
