' Builds Excel workbooks with EPPlus, either from a report DataSet or cell by cell through shared
' styling helpers. CreateExcelDocument drives the report path. It places a picture at the top
' left, then writes each value of the second table down column A from row 10, one cell per row.
' Below those values it loads the third table as a grid, with the columns chosen and ordered by
' the rows of the fourth table. It then styles each grid column according to that table's
' Datatype, Colwidth and DataFormat fields. All helpers address cells through A1-style range
' strings that ExcelColumnFromNumber builds from 1-based column numbers, and they only change the
' ranges they are given.
Imports Microsoft.VisualBasic
Imports System
Imports OfficeOpenXml
Imports OfficeOpenXml.Style
Imports System.Drawing
Imports System.IO
Imports System.Web.Hosting
Imports System.Data
Imports System.Math
Imports System.Collections

Public Class CustomSpreadsheetService

    ''' <summary>
    ''' Holds an export outcome as three fields: a success flag, a message for the caller, and the
    ''' produced file name.
    ''' </summary>
    Private Class CustomExportExcelResponse
        Public Property IsSuccess As Boolean
        Public Property ClientMessage As String
        Public Property FileName As String
    End Class


    ''' <summary>
    ''' Font style codes that callers pass as plain integers. Each font helper matches them in an If
    ''' chain, so any other value, including the default 0, leaves the font style unchanged.
    ''' </summary>
    Public Enum FontWeightIndex
        ''' <summary>
        ''' Sets Bold only; it does not clear Italic or other styles already on the range.
        ''' </summary>
        BoldFontWeight = 1
        ItalicFontWeight = 2
        StrikeFontWeight = 3
        UnderLineFontWeight = 4
        ''' <summary>
        ''' The only code that sets two styles at once, Bold and Italic.
        ''' </summary>
        BoldewithItalicFontWeight = 5
    End Enum

    ''' <summary>
    ''' Border codes; only value 1 is recognised, and it draws thin lines on all four sides of every
    ''' cell in the range.
    ''' </summary>
    Public Enum BorderStyleIndex
        ThinBorderStyle = 1
    End Enum

    ''' <summary>
    ''' Number format codes matched by ApplyDataCellFormat, which maps each one to a fixed Excel
    ''' format string.
    ''' </summary>
    Public Enum NumberFormatIndex
        IntegerNumberFormat = 1
        IntegerwithoutdisplayingthenumberFormat = 2
        Decimalplace1Format = 3
        Decimalplace2Format = 4
        Decimalplace3Format = 5
        Decimalplace4Format = 6
        Decimalplace2withseparatorFormat = 7
        Decimalplace3withseparatorFormat = 8
        ''' <summary>
        ''' Maps to the format "#,##0.0000" in ApplyDataCellFormat, which shows four decimals with a
        ''' thousands separator.
        ''' </summary>
        Decimalplace9withseparatorFormat = 9
        percentageFormat = 10
    End Enum

    ''' <summary>
    ''' Column letters numbered from 1, the same numbering ExcelColumnFromNumber takes, so
    ''' CellColIndex.C becomes "C". Only A to Z are named; wider columns need plain integers.
    ''' </summary>
    Public Enum CellColIndex

        A = 1
        B = 2
        C = 3
        D = 4
        E = 5
        F = 6
        G = 7
        H = 8
        I = 9
        J = 10
        K = 11
        L = 12
        M = 13
        N = 14
        O = 15
        P = 16
        Q = 17
        R = 18
        S = 19
        T = 20
        U = 21
        V = 22
        W = 23
        X = 24
        Y = 25
        Z = 26


    End Enum

    ''' <summary>
    ''' Writes one string into the range spanning the start and end cells, then applies each style
    ''' group whose Apply flag is True. Merging happens last and forces centred alignment. Column
    ''' width and row height work on whole worksheet columns and rows chosen by _ColumnNumber and
    ''' _RowIndex, not on the range, so those indexes must be valid 1-based numbers whenever their
    ''' flags are set.
    ''' </summary>
    Public Shared Sub ApplyHeaderTextCell(ByRef worksheet As ExcelWorksheet, ByVal _CellValue As String, ByVal _StartColIndex As Integer, ByVal _StartRowIndex As Integer, ByVal _EndColIndex As Integer, ByVal _EndRowIndex As Integer, Optional IsMerge As Boolean = True,
                                          Optional ByVal HorizontalAlignment As ExcelHorizontalAlignment = ExcelHorizontalAlignment.General, Optional ByVal VerticalAlignment As ExcelVerticalAlignment = ExcelVerticalAlignment.Center,
                                          Optional ByVal ApplyFont As Boolean = False, Optional ByVal _FontSize As Single = 10, Optional ByVal ApplyFontColor As Boolean = False, Optional ByVal _FontColor As String = "Black",
                                          Optional ByVal ApplyFontWeight As Boolean = False, Optional ByVal _FontWeight As Integer = 0, Optional ByVal _FontName As String = "Times New Roman",
                                          Optional ByVal ApplyBorder As Boolean = False, Optional ByVal _BorderStyle As Integer = 0,
                                          Optional ByVal ApplyFill As Boolean = False, Optional ByVal _PatternFill As String = "white",
                                          Optional ByVal ApplyColumnWidth As Boolean = False, Optional ByVal _ColumnNumber As Integer = 1, Optional ByVal _ColumnWidth As Double = 20,
                                          Optional ByVal ApplyAutoFit As Boolean = False, Optional ByVal _MinimumSize As Double = 0, Optional ByVal _MaximumSize As Double = 0,
                                          Optional ByVal ApplyRowHeight As Boolean = False, Optional ByVal _RowIndex As Integer = 0, Optional ByVal _RowHeight As Double = 10)

        Dim columnLetter_Start As String = ExcelColumnFromNumber(_StartColIndex)
        Dim columnLetter_End As String = ExcelColumnFromNumber(_EndColIndex)
        ' For start (2,5) and end (4,5) this builds "B5:D5".
        Dim cellRangeName As String = columnLetter_Start & _StartRowIndex & ":" & columnLetter_End & _EndRowIndex

        'ApplyCell Value
        worksheet.Cells(cellRangeName).Value = _CellValue

        'Apply Fontproperties
        If ApplyFont Then
            ' Size, colour and name are all controlled by the one ApplyFont flag.
            worksheet.Cells(cellRangeName).Style.Font.Size = _FontSize
            worksheet.Cells(cellRangeName).Style.Font.Color.SetColor(Color.FromName(_FontColor))
            ' An empty name keeps the font already on the cells.
            If _FontName <> "" Then
                worksheet.Cells(cellRangeName).Style.Font.Name = _FontName
            End If
        End If

        'Apply FontWeight property
        If ApplyFontWeight Then
            If _FontWeight = FontWeightIndex.BoldFontWeight Then
                worksheet.Cells(cellRangeName).Style.Font.Bold = True
            ElseIf _FontWeight = FontWeightIndex.ItalicFontWeight Then
                worksheet.Cells(cellRangeName).Style.Font.Italic = True
            ElseIf _FontWeight = FontWeightIndex.StrikeFontWeight Then
                worksheet.Cells(cellRangeName).Style.Font.Strike = True
            ElseIf _FontWeight = FontWeightIndex.UnderLineFontWeight Then
                worksheet.Cells(cellRangeName).Style.Font.UnderLine = True
            ElseIf _FontWeight = FontWeightIndex.BoldewithItalicFontWeight Then
                worksheet.Cells(cellRangeName).Style.Font.Bold = True
                worksheet.Cells(cellRangeName).Style.Font.Italic = True
            End If
        End If

        If ApplyBorder Then
            If _BorderStyle = BorderStyleIndex.ThinBorderStyle Then
                worksheet.Cells(cellRangeName).Style.Border.Bottom.Style = ExcelBorderStyle.Thin
                worksheet.Cells(cellRangeName).Style.Border.Top.Style = ExcelBorderStyle.Thin
                worksheet.Cells(cellRangeName).Style.Border.Left.Style = ExcelBorderStyle.Thin
                worksheet.Cells(cellRangeName).Style.Border.Right.Style = ExcelBorderStyle.Thin
            End If
        End If

        'Apply Pattern fill
        If ApplyFill Then
            worksheet.Cells(cellRangeName).Style.Fill.PatternType = ExcelFillStyle.Solid
            worksheet.Cells(cellRangeName).Style.Fill.BackgroundColor.SetColor(Color.FromName(_PatternFill))
        End If

        'Apply Column Width
        If ApplyColumnWidth Then
            ' Worksheet.Column takes a 1-based index, so the default 1 targets column A.
            worksheet.Column(_ColumnNumber).Width = _ColumnWidth
        End If

        'Apply Row Height
        If ApplyRowHeight Then
            ' The row index is 1-based; the default 0 does not name a worksheet row, so callers
            ' that set ApplyRowHeight must pass _RowIndex.
            worksheet.Row(_RowIndex).Height = _RowHeight
        End If

        'ApplyAllignement
        If IsMerge Then
            ' Merging a range whose cells overlap an existing merge fails in EPPlus, so a caller
            ' must not merge the same cells twice.
            worksheet.Cells(cellRangeName).Merge = True
            worksheet.Cells(cellRangeName).Style.HorizontalAlignment = ExcelHorizontalAlignment.Center
            worksheet.Cells(cellRangeName).Style.VerticalAlignment = ExcelVerticalAlignment.Center
        End If

    End Sub

    ''' <summary>
    ''' Loads the image from disk and adds it as a picture named "logo", placed at the top-left
    ''' corner of the sheet with zero offsets. Only ImageFile and worksheet affect the result.
    ''' </summary>
    Public Shared Sub AddImage(ByRef worksheet As ExcelWorksheet, ImageFile As String, _rowIndex As Integer, _colIndex As Integer, _PixelTop As Integer, _PixelLeft As Integer, _PixelHeight As Integer, _PixelWidth As Integer, _PixelPercent As Integer)
        ' Image.FromFile keeps the file open until the image is disposed.
        Dim img As Image = Image.FromFile(ImageFile)
        Dim pic As OfficeOpenXml.Drawing.ExcelPicture = worksheet.Drawings.AddPicture("logo", img)
        ' Row 0, column 0 with zero pixel offsets anchors the picture at cell A1.
        pic.SetPosition(0, 0, 0, 0)
        ' The image is disposed once AddPicture has been called, which releases the file.
        img.Dispose()
    End Sub

    ''' <summary>
    ''' Writes one field of a DataRow into a range and styles it by the column's .NET type. Numeric
    ''' columns are rewritten as Double and given a number format, then right-aligned. DateTime
    ''' columns that parse are rewritten as dates with a date format, then right-aligned. Every
    ''' other type is left-aligned. The optional style groups follow the same rules as
    ''' ApplyHeaderTextCell. The row height here uses _StartRowIndex. The column width uses
    ''' _ColumnNumber, which defaults to 1 (column A).
    ''' </summary>
    Public Shared Sub ApplyRowTextCell(ByRef worksheet As ExcelWorksheet, ByRef _DataRow As DataRow, ByVal ColName As String, ByVal _StartColIndex As Integer, ByVal _StartRowIndex As Integer, ByVal _EndColIndex As Integer, ByVal _EndRowIndex As Integer, Optional IsMerge As Boolean = True, Optional ByVal _ColumnNumber As Integer = 1,
                                           Optional ByVal HorizontalAlignment As ExcelHorizontalAlignment = ExcelHorizontalAlignment.General, Optional ByVal VerticalAlignment As ExcelVerticalAlignment = ExcelVerticalAlignment.Center,
                                          Optional ByVal ApplyFont As Boolean = False, Optional ByVal _FontSize As Single = 10, Optional ByVal ApplyFontColor As Boolean = False, Optional ByVal _FontColor As String = "Black",
                                          Optional ByVal ApplyFontWeight As Boolean = False, Optional ByVal _FontWeight As Integer = 0, Optional ByVal _FontName As String = "Times New Roman",
                                          Optional ByVal ApplyBorder As Boolean = False, Optional ByVal _BorderStyle As Integer = 0,
                                          Optional ByVal ApplyFill As Boolean = False, Optional ByVal _PatternFill As String = "white",
                                          Optional ByVal ApplyColumnWidth As Boolean = False, Optional ByVal _ColumnWidth As Double = 20,
                                          Optional ByVal ApplyAutoFit As Boolean = False, Optional ByVal _MinimumSize As Double = 0, Optional ByVal _MaximumSize As Double = 0,
                                          Optional ByVal ApplyRowHeight As Boolean = False, Optional ByVal _RowIndex As Integer = 0, Optional ByVal _RowHeight As Double = 10, Optional ByVal _NumberFormatId As Integer = 4, Optional ByVal _DateFormatCode As String = "dd/MM/yyyy")

        Dim cellValue As String
        Dim val As Double = 0

        Dim columnLetter_Start = ExcelColumnFromNumber(_StartColIndex)
        Dim columnLetter_End = ExcelColumnFromNumber(_EndColIndex)
        Dim cellRangeName As String = columnLetter_Start & _StartRowIndex & ":" & columnLetter_End & _EndRowIndex

        ' The raw field value is written first, so types that match no branch below still appear
        ' in the cell.
        worksheet.Cells(cellRangeName).Value = _DataRow(ColName)

        ' A DBNull field gives an empty string here, which fails both TryParse calls below, so the
        ' raw value stays in the cell.
        cellValue = _DataRow(ColName).ToString()

        ' The "System.Int" prefix covers Int16, Int32 and Int64, while Decimal, Double and Single
        ' are matched by exact name.
        If _DataRow.Table.Columns(ColName).DataType.FullName.StartsWith("System.Int") = True Or _DataRow.Table.Columns(ColName).DataType.FullName = "System.Decimal" Or _DataRow.Table.Columns(ColName).DataType.FullName = "System.Double" Or _DataRow.Table.Columns(ColName).DataType.FullName = "System.Single" Then
            ' The value goes through its string form; for example, a Decimal 1234.5 becomes
            ' "1234.5", parses to the Double 1234.5, and with the default _NumberFormatId 4 is
            ' shown as "1234.50".
            If Double.TryParse(cellValue, val) Then
                ' The number is stored as a number, so the number format below applies to it.
                worksheet.Cells(cellRangeName).Value = val
                ApplyDataCellFormat(worksheet, cellRangeName, False, "", True, _NumberFormatId)
            End If
            ' Right alignment is set for every numeric column, even when parsing failed and the
            ' cell kept its raw value.
            worksheet.Cells(cellRangeName).Style.HorizontalAlignment = ExcelHorizontalAlignment.Right
        ElseIf _DataRow.Table.Columns(ColName).DataType.FullName = "System.DateTime" Then

            Dim date_val As Date
            ' The date is rebuilt from its string form, so the round trip depends on the current
            ' culture's date parsing accepting what ToString produced.
            If Date.TryParse(cellValue, date_val) Then
                worksheet.Cells(cellRangeName).Value = date_val
                ApplyDataCellFormat(worksheet, cellRangeName, True, _DateFormatCode)
                ' Only a date that parsed is right-aligned; an unparsed DateTime field keeps the
                ' default alignment.
                worksheet.Cells(cellRangeName).Style.HorizontalAlignment = ExcelHorizontalAlignment.Right
            End If

        Else
            worksheet.Cells(cellRangeName).Style.HorizontalAlignment = ExcelHorizontalAlignment.Left
        End If

        'Apply Fontproperties
        If ApplyFont Then
            worksheet.Cells(cellRangeName).Style.Font.Size = _FontSize
            worksheet.Cells(cellRangeName).Style.Font.Color.SetColor(Color.FromName(_FontColor))
            If _FontName <> "" Then
                worksheet.Cells(cellRangeName).Style.Font.Name = _FontName
            End If
        End If

        'Apply FontWeight property
        If ApplyFontWeight Then
            If _FontWeight = FontWeightIndex.BoldFontWeight Then
                worksheet.Cells(cellRangeName).Style.Font.Bold = True
            ElseIf _FontWeight = FontWeightIndex.ItalicFontWeight Then
                worksheet.Cells(cellRangeName).Style.Font.Italic = True
            ElseIf _FontWeight = FontWeightIndex.StrikeFontWeight Then
                worksheet.Cells(cellRangeName).Style.Font.Strike = True
            ElseIf _FontWeight = FontWeightIndex.UnderLineFontWeight Then
                worksheet.Cells(cellRangeName).Style.Font.UnderLine = True
            ElseIf _FontWeight = FontWeightIndex.BoldewithItalicFontWeight Then
                worksheet.Cells(cellRangeName).Style.Font.Bold = True
                worksheet.Cells(cellRangeName).Style.Font.Italic = True
            End If
        End If

        'ApplyBorder
        If ApplyBorder Then
            If _BorderStyle = BorderStyleIndex.ThinBorderStyle Then
                worksheet.Cells(cellRangeName).Style.Border.Bottom.Style = ExcelBorderStyle.Thin
                worksheet.Cells(cellRangeName).Style.Border.Top.Style = ExcelBorderStyle.Thin
                worksheet.Cells(cellRangeName).Style.Border.Left.Style = ExcelBorderStyle.Thin
                worksheet.Cells(cellRangeName).Style.Border.Right.Style = ExcelBorderStyle.Thin
            End If
        End If

        'Apply Pattern fill
        If ApplyFill Then
            worksheet.Cells(cellRangeName).Style.Fill.PatternType = ExcelFillStyle.Solid
            worksheet.Cells(cellRangeName).Style.Fill.BackgroundColor.SetColor(Color.FromName(_PatternFill))
        End If

        'Apply Column Width
        If ApplyColumnWidth Then
            worksheet.Column(_ColumnNumber).Width = _ColumnWidth
        End If

        'Apply Row Height
        If ApplyRowHeight Then
            ' The height goes to the first row of the range, whatever _RowIndex holds.
            worksheet.Row(_StartRowIndex).Height = _RowHeight
        End If

        'Apply Alligement
        If IsMerge Then
            worksheet.Cells(cellRangeName).Merge = True
            worksheet.Cells(cellRangeName).Style.HorizontalAlignment = ExcelHorizontalAlignment.Center
            worksheet.Cells(cellRangeName).Style.VerticalAlignment = ExcelVerticalAlignment.Center
        End If

    End Sub

    ''' <summary>
    ''' Converts a 1-based column number to Excel letters in bijective base 26. Each pass takes
    ''' (n-1) mod 26 as the letter offset from "A", then removes that digit. For 28: modulo is 1,
    ''' giving "B", and temp becomes (28-2)/26 = 1; then modulo is 0, giving "A", so the result is
    ''' "AB". For 26: modulo is 25, giving "Z", and temp becomes 0, so the result is "Z". Zero or a
    ''' negative number returns an empty string.
    ''' </summary>
    Public Shared Function ExcelColumnFromNumber(ByVal column As Integer) As String

        ' Decimal keeps the division by 26 exact. Because the subtraction leaves a multiple of 26,
        ' temp stays a whole number on every pass.
        Dim temp As Decimal = column
        Dim columnString As String = ""

        While temp > 0
            Dim modulo As Decimal = (temp - 1) Mod 26
            Dim columnLetter As Char = ChrW(CInt(modulo + 65))
            columnString = columnLetter & columnString
            temp = (temp - (modulo + 1)) / 26
        End While

        Return columnString

    End Function

    ''' <summary>
    ''' Sets the number format of a range from one of three modes. The checks run in order, date
    ''' first, then number, then text, so only the first True flag has any effect. Codes that match
    ''' no case leave the existing format untouched.
    ''' </summary>
    Public Shared Sub ApplyDataCellFormat(ByVal worksheet As ExcelWorksheet, ByVal ExcelRang As String, Optional ApplyDateFormat As Boolean = False, Optional ByVal _DateFormatCode As String = "dd/MMM/yyyy", Optional ApplyNumberFormat As Boolean = False, Optional ByVal _NumberFormatId As Integer = 0,
                                               Optional ApplyTextFormat As Boolean = False, Optional ByVal _TextFormatId As Integer = 0)

        If ApplyDateFormat Then
            ' The date format code goes straight to Excel as given, so it must be an Excel date
            ' pattern such as "dd/MMM/yyyy".
            worksheet.Cells(ExcelRang).Style.Numberformat.Format = _DateFormatCode
        ElseIf ApplyNumberFormat Then
            If _NumberFormatId = NumberFormatIndex.IntegerNumberFormat Then
                'Numeric Format 
                worksheet.Cells(ExcelRang).Style.Numberformat.Format = "0"
            ElseIf _NumberFormatId = NumberFormatIndex.IntegerwithoutdisplayingthenumberFormat Then
                'Integer(without dispalying the number)
                worksheet.Cells(ExcelRang).Style.Numberformat.Format = "#"
            ElseIf _NumberFormatId = NumberFormatIndex.Decimalplace1Format Then
                '[Numeric] Decimal places 1
                worksheet.Cells(ExcelRang).Style.Numberformat.Format = "0.0"
            ElseIf _NumberFormatId = NumberFormatIndex.Decimalplace2Format Then
                '[Numeric] Decimal places 2
                worksheet.Cells(ExcelRang).Style.Numberformat.Format = "0.00"
            ElseIf _NumberFormatId = NumberFormatIndex.Decimalplace3Format Then
                '[Numeric] Decimal places 3
                worksheet.Cells(ExcelRang).Style.Numberformat.Format = "0.000"
            ElseIf _NumberFormatId = NumberFormatIndex.Decimalplace4Format Then
                '[Numeric] Decimal places 4
                worksheet.Cells(ExcelRang).Style.Numberformat.Format = "0.0000"
            ElseIf _NumberFormatId = NumberFormatIndex.Decimalplace2withseparatorFormat Then
                'Decimal places 2 with separator
                worksheet.Cells(ExcelRang).Style.Numberformat.Format = "#,##0.00"
            ElseIf _NumberFormatId = NumberFormatIndex.Decimalplace3withseparatorFormat Then
                'Decimal places 3 with separator
                worksheet.Cells(ExcelRang).Style.Numberformat.Format = "#,##0.000"
            ElseIf _NumberFormatId = NumberFormatIndex.Decimalplace9withseparatorFormat Then
                'Decimal places 4 with separator
                worksheet.Cells(ExcelRang).Style.Numberformat.Format = "#,##0.0000"
            ElseIf _NumberFormatId = NumberFormatIndex.percentageFormat Then
                'percentage
                worksheet.Cells(ExcelRang).Style.Numberformat.Format = "0%"
            End If
        ElseIf ApplyTextFormat Then
            ' Text mode knows only code 1, which sets "@" so Excel shows the content as typed.
            If _TextFormatId = 1 Then
                worksheet.Cells(ExcelRang).Style.Numberformat.Format = "@"
            End If
        End If
    End Sub

    ''' <summary>
    ''' Applies font size, colour and name together under ApplyFont, then a style from
    ''' FontWeightIndex under ApplyFontWeight. The two groups are independent, so a caller can set
    ''' bold alone without changing size or colour.
    ''' </summary>
    Public Shared Sub ApplyStyleSheetFontS(ByVal worksheet As ExcelWorksheet, ByVal ExcelRang As String, Optional ByVal ApplyFont As Boolean = False, Optional ByVal _FontSize As Integer = 10,
                                          Optional ByVal ApplyFontColor As Boolean = False, Optional ByVal _FontColor As String = "Black",
                                          Optional ByVal ApplyFontWeight As Boolean = False, Optional ByVal _FontWeight As Integer = 0, Optional ByVal _FontName As String = "Times New Roman")

        If ApplyFont Then
            ' Size is taken as an Integer here, unlike the Single used by the cell helpers, so
            ' fractional sizes cannot be passed through this method.
            worksheet.Cells(ExcelRang).Style.Font.Size = _FontSize
            worksheet.Cells(ExcelRang).Style.Font.Color.SetColor(Color.FromName(_FontColor))
            If _FontName <> "" Then
                worksheet.Cells(ExcelRang).Style.Font.Name = _FontName
            End If
        End If

        'Apply FontWeight property
        If ApplyFontWeight Then
            If _FontWeight = FontWeightIndex.BoldFontWeight Then
                worksheet.Cells(ExcelRang).Style.Font.Bold = True
            ElseIf _FontWeight = FontWeightIndex.ItalicFontWeight Then
                worksheet.Cells(ExcelRang).Style.Font.Italic = True
            ElseIf _FontWeight = FontWeightIndex.StrikeFontWeight Then
                worksheet.Cells(ExcelRang).Style.Font.Strike = True
            ElseIf _FontWeight = FontWeightIndex.UnderLineFontWeight Then
                worksheet.Cells(ExcelRang).Style.Font.UnderLine = True
            ElseIf _FontWeight = FontWeightIndex.BoldewithItalicFontWeight Then
                worksheet.Cells(ExcelRang).Style.Font.Bold = True
                worksheet.Cells(ExcelRang).Style.Font.Italic = True
            End If
        End If
    End Sub

    ''' <summary>
    ''' Applies border, fill, whole-column width, whole-row height, wrap and auto-fit to a range,
    ''' each under its own flag. Horizontal and vertical alignment are not behind a flag. Every call
    ''' writes them, so a call made only for a border still resets alignment to the passed or
    ''' default values.
    ''' </summary>
    Public Shared Sub ApplyStyleSheetBorder(ByVal worksheet As ExcelWorksheet, ByVal ExcelRang As String, Optional ByVal ApplyBorder As Boolean = False, Optional ByVal _BorderStyle As Integer = 0,
                                          Optional ByVal ApplyFill As Boolean = False, Optional ByVal _PatternFill As String = "white",
                                          Optional ByVal ApplyColumnWidth As Boolean = False, Optional ByVal _ColumnIndex As Integer = 0, Optional ByVal _ColumnWidth As Integer = 10,
                                          Optional ByVal ApplyWrapText As Boolean = False,
                                          Optional ByVal HorizontalAlignment As ExcelHorizontalAlignment = ExcelHorizontalAlignment.General, Optional ByVal VerticalAlignment As ExcelVerticalAlignment = ExcelVerticalAlignment.Center,
                                          Optional ByVal ApplyAutoFit As Boolean = False, Optional ByVal _MinimumSize As Double = 0, Optional ByVal _MaximumSize As Double = 0,
                                          Optional ByVal ApplyRowHeight As Boolean = False, Optional ByVal _RowIndex As Integer = 0, Optional ByVal _RowHeight As Integer = 10)

        If ApplyBorder Then
            If _BorderStyle = BorderStyleIndex.ThinBorderStyle Then
                worksheet.Cells(ExcelRang).Style.Border.Bottom.Style = ExcelBorderStyle.Thin
                worksheet.Cells(ExcelRang).Style.Border.Top.Style = ExcelBorderStyle.Thin
                worksheet.Cells(ExcelRang).Style.Border.Left.Style = ExcelBorderStyle.Thin
                worksheet.Cells(ExcelRang).Style.Border.Right.Style = ExcelBorderStyle.Thin
            End If
        End If

        If ApplyFill Then
            worksheet.Cells(ExcelRang).Style.Fill.PatternType = ExcelFillStyle.Solid
            worksheet.Cells(ExcelRang).Style.Fill.BackgroundColor.SetColor(Color.FromName(_PatternFill))
        End If

        If ApplyColumnWidth Then
            ' _ColumnIndex is a 1-based worksheet column and is separate from ExcelRang, so the
            ' width can land on a column outside the range.
            worksheet.Column(_ColumnIndex).Width = _ColumnWidth
        End If

        If ApplyRowHeight Then
            worksheet.Row(_RowIndex).Height = _RowHeight
        End If

        If ApplyWrapText Then
            worksheet.Cells(ExcelRang).Style.WrapText = True
        End If

        worksheet.Cells(ExcelRang).Style.HorizontalAlignment = HorizontalAlignment
        worksheet.Cells(ExcelRang).Style.VerticalAlignment = VerticalAlignment

        If ApplyAutoFit Then
            ' Auto-fit sizes the columns from the content present at call time, so it must run
            ' after the data is loaded.
            worksheet.Cells(ExcelRang).AutoFitColumns()
        End If

    End Sub

    ''' <summary>
    ''' Returns an ArrayList rather than a typed result. On success it holds True and the file name
    ''' with ".xlsx". On an exception it holds False, an empty string and the exception message. If
    ''' saving finished but the file is not found, the list is empty. Table indexes 1 to 3 of ds are
    ''' read by position, so the DataSet must have at least four tables in that order.
    ''' </summary>
    Public Shared Function CreateExcelDocument(ds As DataSet, _
                                                 FileName As String, _
                                                 ImageFile As String, _
                                                 ModuleId As Integer) As ArrayList

        Dim ReturnObjectArray As New ArrayList
        Dim log As Logger = Logger.GetInstance
        Dim pck As ExcelPackage = Nothing
        Try

            ' The file lands under the application's physical root, in a folder per ModuleId, for
            ' example Highrise_Report\7\ExcelTemp\Report.xlsx for module 7 and name "Report".
            Dim ExcelFilePath As String = System.Web.Hosting.HostingEnvironment.ApplicationPhysicalPath & "Highrise_Report\" & ModuleId & "\ExcelTemp\" & FileName & ".xlsx"
            ' The extension is added after the path is built, so the worksheet name and the
            ' returned name both include ".xlsx".
            FileName = FileName & ".xlsx"
            Dim excelFile As FileInfo = New FileInfo(ExcelFilePath)
            pck = New ExcelPackage(excelFile)
            Dim workSheet As ExcelWorksheet = pck.Workbook.Worksheets.Add(FileName)

            log.WriteToFile("Account FilePath : " & ExcelFilePath)
            log.WriteToFile("Account FileName : " & FileName)

            ' Only the worksheet and the image path affect AddImage; the numeric arguments are not
            ' used by it.
            AddImage(workSheet, ImageFile, 5, 0, 0, 0, 0, 0, 100)

            ' Row 10 leaves space above the text block for the picture anchored at A1.
            Dim rowNumberStartForDetail As Integer = 10
            Dim i, j As Integer
            ' Every value of every row of the second table gets its own bold row in column A, so 3
            ' rows of 2 columns fill rows 10 to 15 and leave the counter at 16.
            For i = 0 To ds.Tables(1).Rows.Count - 1
                For j = 0 To ds.Tables(1).Columns.Count - 1
                    ' IsMerge is False and the start and end cells are the same, so each value
                    ' fills one unmerged cell.
                    ApplyHeaderTextCell(workSheet, ds.Tables(1).Rows(i).ItemArray(j).ToString(), CellColIndex.A, rowNumberStartForDetail, CellColIndex.A, rowNumberStartForDetail, False, ExcelHorizontalAlignment.Left, ExcelVerticalAlignment.Top,
                                                  False, 9.5, False, "", True, FontWeightIndex.BoldFontWeight, "Times New Roman", False, 0, False, "white",
                                                  False, 1, 20, False, 0, 0, False, 0, 10)

                    rowNumberStartForDetail = rowNumberStartForDetail + 1

                Next j
            Next i

            Dim CellRangeName As String = ""
            Dim columnIndex() As String


            ' The fourth table lists the output columns; its Column_Name values decide which
            ' third-table columns appear and in what order.
            ReDim columnIndex(ds.Tables(3).Rows.Count - 1)
            For i = 0 To ds.Tables(3).Rows.Count - 1
                columnIndex(i) = ds.Tables(3).Rows(i)("Column_Name").ToString
            Next

            Dim dView As New DataView(ds.Tables(2))
            ' ToTable with distinct False keeps every row and copies only the named columns; a
            ' name missing from the third table makes this throw, which ends in the catch branch.
            Dim dTable As DataTable = dView.ToTable(False, columnIndex)

            ' This runs before the grid is loaded, so the widths follow the text block written so
            ' far.
            workSheet.Cells.AutoFitColumns()

            ' The header row lands on the row after the text block, and the data starts one row
            ' lower; with the counter at 16 and 5 data rows, the header is on row 16 and the data
            ' on rows 17 to 21.
            workSheet.Cells("A" & rowNumberStartForDetail).LoadFromDataTable(dTable, True)

            ' The header range runs from A to the letter for the number of listed columns, for
            ' example "A16:D16" for four columns.
            CellRangeName = "A" & rowNumberStartForDetail & ":" & ExcelColumnFromNumber(ds.Tables(3).Rows.Count) & rowNumberStartForDetail
            ApplyStyleSheetBorder(workSheet, CellRangeName, True, BorderStyleIndex.ThinBorderStyle, False, "", False, 0, 0, False, ExcelHorizontalAlignment.Left, ExcelVerticalAlignment.Center, False, 0, 0, False, 0, 10)
            ApplyStyleSheetFontS(workSheet, CellRangeName, False, 0, False, "", True, FontWeightIndex.BoldFontWeight, "Times New Roman")

            log.WriteToFile("errorlogs " + ds.Tables(3).Rows.Count.ToString)
            log.WriteToFile("errorlogs " + ds.Tables(2).Rows.Count.ToString)


            ' Each listed column is styled by its SeqNo position rather than its loop position, so
            ' SeqNo is expected to match the column order given by Column_Name.
            Dim CellName As String
            For i = 0 To ds.Tables(3).Rows.Count - 1
                ' Val reads the leading number of the field's text; a value with no leading digits
                ' gives 0, which ExcelColumnFromNumber turns into an empty string.
                CellName = ExcelColumnFromNumber(Val(ds.Tables(3).Rows(i).Item("SeqNo")))
                ' The data-only range excludes the header, so number and date formats never touch
                ' the header text.
                CellRangeName = CellName & (rowNumberStartForDetail + 1) & ":" & CellName & (ds.Tables(2).Rows.Count + rowNumberStartForDetail)

                Dim columnRangeName As String
                ' The full-column range includes the header row, so borders and alignment cover
                ' the header and the data alike.
                columnRangeName = CellName & rowNumberStartForDetail & ":" & CellName & (ds.Tables(2).Rows.Count + rowNumberStartForDetail)

                Dim datatype As String = ds.Tables(3).Rows(i).Item("Datatype").ToString.ToLower
                ' Datatype is compared in lower case; any value other than the four handled here
                ' leaves the column with only the header styling.
                Select Case datatype
                    Case "text"
                        ' A zero or missing Colwidth turns auto-fit on; any other value sets that
                        ' width and turns on wrapping.
                        If Val(ds.Tables(3).Rows(i).Item("Colwidth")) = 0 Then
                            ' With ApplyColumnWidth False the width argument is ignored and
                            ' auto-fit sizes the column from its content.
                            ApplyStyleSheetBorder(workSheet, columnRangeName, True, BorderStyleIndex.ThinBorderStyle, False, "", False, (i + 1), Val(ds.Tables(3).Rows(i).Item("Colwidth")), False, ExcelHorizontalAlignment.Left, ExcelVerticalAlignment.Top, True, 0, 0, False, 0, 10)
                        Else
                            ' The width goes to column i + 1, which is the loop position rather
                            ' than SeqNo.
                            ApplyStyleSheetBorder(workSheet, columnRangeName, True, BorderStyleIndex.ThinBorderStyle, False, "", True, (i + 1), Val(ds.Tables(3).Rows(i).Item("Colwidth")), True, ExcelHorizontalAlignment.Left, ExcelVerticalAlignment.Top, False, 0, 0, False, 0, 10)
                        End If
                    Case "datetime"
                        ' The DataFormat field is used directly as the Excel date format of the
                        ' data cells.
                        ApplyDataCellFormat(workSheet, CellRangeName, True, ds.Tables(3).Rows(i).Item("DataFormat"), False)
                        ApplyStyleSheetBorder(workSheet, columnRangeName, True, BorderStyleIndex.ThinBorderStyle, False, "", False, (i + 1), Val(ds.Tables(3).Rows(i).Item("Colwidth")), False, ExcelHorizontalAlignment.Left, ExcelVerticalAlignment.Top, True, 0, 0, False, 0, 10)
                    Case "money"


                        Dim dataFormat As String = ds.Tables(3).Rows(i).Item("DataFormat").ToString()
                        ' Only the four plain decimal patterns are mapped to number formats; any
                        ' other DataFormat leaves the money cells with their existing format.
                        Select Case dataFormat
                            Case "0.0"
                                ApplyDataCellFormat(workSheet, CellRangeName, False, ds.Tables(3).Rows(i).Item("DataFormat"), True, NumberFormatIndex.Decimalplace1Format)
                            Case "0.00"
                                ApplyDataCellFormat(workSheet, CellRangeName, False, ds.Tables(3).Rows(i).Item("DataFormat"), True, NumberFormatIndex.Decimalplace2Format)
                            Case "0.000"
                                ApplyDataCellFormat(workSheet, CellRangeName, False, ds.Tables(3).Rows(i).Item("DataFormat"), True, NumberFormatIndex.Decimalplace3Format)
                            Case "0.0000"
                                ApplyDataCellFormat(workSheet, CellRangeName, False, ds.Tables(3).Rows(i).Item("DataFormat"), True, NumberFormatIndex.Decimalplace4Format)
                        End Select
                        ApplyStyleSheetBorder(workSheet, columnRangeName, True, BorderStyleIndex.ThinBorderStyle, False, "", False, (i + 1), Val(ds.Tables(3).Rows(i).Item("Colwidth")), False, ExcelHorizontalAlignment.Right, ExcelVerticalAlignment.Top, True, 0, 0, False, 0, 10)
                    Case "integer"
                        ApplyStyleSheetBorder(workSheet, columnRangeName, True, BorderStyleIndex.ThinBorderStyle, False, "", False, (i + 1), Val(ds.Tables(3).Rows(i).Item("Colwidth")), False, ExcelHorizontalAlignment.Right, ExcelVerticalAlignment.Top, True, 0, 0, False, 0, 10)

                End Select
            Next i

            ' Save writes the package to the FileInfo path given to the constructor, so the target
            ' folder must already exist.
            pck.Save()

            ' Success is judged by the file being on disk after saving.
            If File.Exists(ExcelFilePath) Then
                ReturnObjectArray.Add(True)
                ReturnObjectArray.Add(FileName)
            End If
        Catch ex As Exception
            ReturnObjectArray.Add(False)
            ReturnObjectArray.Add("")
            ReturnObjectArray.Add(ex.Message)
            log.WriteToFile("errorlogs " + ex.Message)

        Finally
            ' Disposing in Finally releases the package on both the success and the failure path.
            If pck IsNot Nothing Then pck.Dispose()
        End Try
        Return ReturnObjectArray
    End Function

End Class
