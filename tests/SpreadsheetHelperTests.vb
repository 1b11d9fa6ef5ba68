Imports OfficeOpenXml
Imports OfficeOpenXml.Style
Imports Xunit

Public Class SpreadsheetHelperTests
    ''' <summary>
    ''' Each call builds a fresh package holding one worksheet, so no test sees another test's cells
    ''' or styles.
    ''' </summary>
    Private Shared Function NewSheet() As ExcelWorksheet
        Return New ExcelPackage().Workbook.Worksheets.Add("Sheet")
    End Function

    <Fact>
    Public Sub ExcelColumnFromNumberCountsLettersFromOne()
        ' Numbers are one-based letters carried like digits, so 27 gives AA, 52 gives AZ, 702
        ' gives ZZ and 703 rolls over to AAA; 0 yields an empty string.
        Assert.Equal({"A", "Z", "AA", "AB", "AZ", "ZZ", "AAA", ""},
                     {1, 26, 27, 28, 52, 702, 703, 0}.Select(Function(n) CustomSpreadsheetService.ExcelColumnFromNumber(n)).ToArray())
    End Sub

    <Fact>
    Public Sub ApplyHeaderTextCellMergesOrFillsTheRange()
        Dim sheet As ExcelWorksheet = NewSheet()
        ' After the text come start column 2, start row 1, end column 4 and end row 1, so the
        ' range is B1:D1, and True asks for a merge.
        CustomSpreadsheetService.ApplyHeaderTextCell(sheet, "Title", 2, 1, 4, 1, True, ApplyFont:=True, _FontSize:=14, _FontColor:="Red",
                                                     ApplyFontWeight:=True, _FontWeight:=5, ApplyBorder:=True, _BorderStyle:=1,
                                                     ApplyFill:=True, _PatternFill:="Yellow", ApplyRowHeight:=True, _RowIndex:=1, _RowHeight:=30)
        Assert.True(sheet.Cells("B1:D1").Merge)
        Assert.Equal("Title", sheet.Cells("B1").Value)
        Assert.Equal(ExcelHorizontalAlignment.Center, sheet.Cells("B1").Style.HorizontalAlignment)
        Assert.Equal(14, sheet.Cells("B1").Style.Font.Size)
        Assert.True(sheet.Cells("B1").Style.Font.Bold AndAlso sheet.Cells("B1").Style.Font.Italic)
        ' The border is checked on D1 because the right edge of the merged range belongs to its
        ' last cell.
        Assert.Equal(ExcelBorderStyle.Thin, sheet.Cells("D1").Style.Border.Right.Style)
        Assert.Equal("FFFFFF00", sheet.Cells("B1").Style.Fill.BackgroundColor.Rgb)
        Assert.Equal(30, sheet.Row(1).Height)

        ' With merging off, the text is written into every cell of A3:B4, so both corners hold it.
        CustomSpreadsheetService.ApplyHeaderTextCell(sheet, "Same", 1, 3, 2, 4, False, ApplyFontWeight:=True, _FontWeight:=3)
        Assert.False(sheet.Cells("A3").Merge)
        Assert.Equal({"Same", "Same"}, {sheet.Cells("A3").Value, sheet.Cells("B4").Value})
        ' Weight 3 is expected to give strikethrough without bold, while weight 5 above gave bold
        ' plus italic.
        Assert.True(sheet.Cells("B4").Style.Font.Strike)
        Assert.False(sheet.Cells("B4").Style.Font.Bold)
    End Sub

    <Fact>
    Public Sub ApplyRowTextCellStylesByTheColumnsType()
        Dim table As New DataTable
        table.Columns.Add("Qty", GetType(Integer))
        table.Columns.Add("Price", GetType(Double))
        table.Columns.Add("Due", GetType(DateTime))
        table.Columns.Add("Name")
        table.Columns.Add("Code", GetType(Byte))
        ' Values follow the column order: integer, double, date, untyped string and byte.
        Dim row As DataRow = table.Rows.Add(12, 1234.5, New DateTime(2026, 5, 6), "Ann", 7)
        Dim sheet As ExcelWorksheet = NewSheet()
        For Each col As DataColumn In table.Columns
            ' Ordinal plus one turns the zero-based column index into a one-based sheet column, so
            ' Qty lands in A1, Price in B1 and so on.
            CustomSpreadsheetService.ApplyRowTextCell(sheet, row, col.ColumnName, col.Ordinal + 1, 1, col.Ordinal + 1, 1, False)
        Next
        ' Price stays a Double rather than text and gets a two-decimal number format.
        Assert.Equal(Of Object)(1234.5, sheet.Cells("B1").Value)
        Assert.Equal("0.00", sheet.Cells("B1").Style.Numberformat.Format)
        Assert.Equal(ExcelHorizontalAlignment.Right, sheet.Cells("A1").Style.HorizontalAlignment)
        ' Dates keep their DateTime value, take a day-first format and align right like numbers.
        Assert.Equal(New DateTime(2026, 5, 6), sheet.Cells("C1").Value)
        Assert.Equal("dd/MM/yyyy", sheet.Cells("C1").Style.Numberformat.Format)
        Assert.Equal(ExcelHorizontalAlignment.Right, sheet.Cells("C1").Style.HorizontalAlignment)
        Assert.Equal(ExcelHorizontalAlignment.Left, sheet.Cells("D1").Style.HorizontalAlignment)
        ' Byte is not one of the number types, so it is written as text.
        Assert.Equal(ExcelHorizontalAlignment.Left, sheet.Cells("E1").Style.HorizontalAlignment)

        ' The Name value spans A3:C3; a merged cell is expected centred, not left-aligned like the
        ' unmerged text in D1.
        CustomSpreadsheetService.ApplyRowTextCell(sheet, row, "Name", 1, 3, 3, 3, True, ApplyRowHeight:=True, _RowHeight:=22)
        Assert.True(sheet.Cells("A3:C3").Merge)
        Assert.Equal(ExcelHorizontalAlignment.Center, sheet.Cells("A3").Style.HorizontalAlignment)
        Assert.Equal(22, sheet.Row(3).Height)
    End Sub

    <Fact>
    Public Sub ApplyDataCellFormatPutsDateBeforeNumberBeforeText()
        Dim sheet As ExcelWorksheet = NewSheet()
        ' After the address come a date flag and pattern, a number flag and code, then a text flag
        ' and code; A2 and A4 show the number setting winning over text.
        CustomSpreadsheetService.ApplyDataCellFormat(sheet, "A1", True, "yyyy-MM-dd", True, 7)
        CustomSpreadsheetService.ApplyDataCellFormat(sheet, "A2", False, "", True, 7, True, 1)
        CustomSpreadsheetService.ApplyDataCellFormat(sheet, "A3", False, "", True, 10)
        CustomSpreadsheetService.ApplyDataCellFormat(sheet, "A4", False, "", False, 0, True, 1)
        ' Code 42 is not recognised as a number format, so A5 keeps General.
        CustomSpreadsheetService.ApplyDataCellFormat(sheet, "A5", False, "", True, 42)
        Assert.Equal({"yyyy-MM-dd", "#,##0.00", "0%", "@", "General"},
                     {1, 2, 3, 4, 5}.Select(Function(r) sheet.Cells("A" & r).Style.Numberformat.Format).ToArray())
    End Sub

    <Fact>
    Public Sub ApplyStyleSheetFontSAndBorderStyleTheRange()
        Dim sheet As ExcelWorksheet = NewSheet()
        sheet.Cells("D1").Value = "a much longer text than the column"
        ' The trailing arguments ask for weight 4, which the test expects as underline, and the
        ' font name Arial; the colour name becomes ARGB hex.
        CustomSpreadsheetService.ApplyStyleSheetFontS(sheet, "A1:B2", True, 12, True, "Blue", True, 4, "Arial")
        Assert.Equal("Arial", sheet.Cells("B2").Style.Font.Name)
        Assert.True(sheet.Cells("B2").Style.Font.UnderLine)
        Assert.Equal("FF0000FF", sheet.Cells("A1").Style.Font.Color.Rgb)

        ' Column 2 is sized to 30 and text wrapping is on, while row 2 gets height 25.
        CustomSpreadsheetService.ApplyStyleSheetBorder(sheet, "A1:B2", True, 1, True, "Yellow", True, 2, 30, True, ApplyRowHeight:=True, _RowIndex:=2, _RowHeight:=25)
        Assert.Equal(ExcelBorderStyle.Thin, sheet.Cells("B2").Style.Border.Bottom.Style)
        Assert.Equal("FFFFFF00", sheet.Cells("A1").Style.Fill.BackgroundColor.Rgb)
        Assert.Equal(30, sheet.Column(2).Width)
        Assert.True(sheet.Cells("A1").Style.WrapText)
        Assert.Equal(25, sheet.Row(2).Height)

        ' Only autofit is requested here, and D1's long text must widen column 4 beyond 20.
        CustomSpreadsheetService.ApplyStyleSheetBorder(sheet, "D1", ApplyAutoFit:=True)
        Assert.True(sheet.Column(4).Width > 20)
    End Sub

    <Fact>
    Public Sub AddImagePlacesTheLogoAtTheTopLeft()
        ' A real 8 by 8 PNG is written to a temporary file so the image call has a readable
        ' picture.
        Dim file As String = IO.Path.GetTempFileName()
        Using bmp As New System.Drawing.Bitmap(8, 8)
            bmp.Save(file, System.Drawing.Imaging.ImageFormat.Png)
        End Using
        Dim sheet As ExcelWorksheet = NewSheet()
        ' The drawing is named logo and anchored at zero-based row 0 and column 0, which is cell
        ' A1.
        CustomSpreadsheetService.AddImage(sheet, file, 5, 0, 0, 0, 0, 0, 100)
        Assert.Equal(0, sheet.Drawings("logo").From.Row)
        Assert.Equal(0, sheet.Drawings("logo").From.Column)
    End Sub
End Class
