' Builds a PDF report from a DataSet and an XML layout file with iTextSharp. The public method
' first adds a header table built from ds.Tables(1) and the block returned by REBlock. It then
' builds a main table whose heading rows come from MainTable and whose body comes from
' ds.Tables(2), either as flat rows or as groups nested up to four levels with optional subtotal
' rows. A grand-total row can follow. GenerateLetterBase is called before the stream and Document
' are used, the Document is closed last, and DocumentBytes is then read from PDFStream.
Imports Microsoft.VisualBasic
Imports System.Data
Imports iTextSharp.text
Imports iTextSharp.text.pdf
Imports System.Xml
Imports System.Web
Imports iTextSharp.text.html

''' <summary>
''' Uses the Document, PDFStream and DocumentBytes members of ITextLetterBase, together with its
''' cell helpers (CellDataCustomizedHeader, CellDataCustomized, AddHeaderTable, REBlock), to lay out
''' one report per call of HighrisePDFReports_Browsing.
''' </summary>
Public Class PDFDevelopment
    Inherits ITextLetterBase
    ''' <summary>
    ''' Passes every layout setting to ITextLetterBase unchanged and keeps no state of its own.
    ''' </summary>
    Public Sub New(ByVal leftmargin As Integer, ByVal rightmargin As Integer, ByVal PageSize As String, ByVal ReportTitle As String, ByVal PageIndex As Integer, ByVal Font As String, ByVal HeaderFontSize As Integer, ByVal HeaderFontWeight As Integer, ByVal FooterFontSize As Integer, ByVal FooterFontWeight As Integer, ByVal Orientation As Integer)
        MyBase.New(leftmargin, rightmargin, PageSize, ReportTitle, PageIndex, Font, HeaderFontSize, HeaderFontWeight, FooterFontSize, FooterFontWeight, Orientation)

    End Sub
    ''' <summary>
    ''' Creates the main table with one column per entry in strColumnWidthsarray, then adds heading
    ''' cells from TableHeading1 up to TableHeading&lt;TableHeadingCount&gt;, in that order. Cells
    ''' fill the columns left to right, so the ColSpan values of each TableHeading should fill
    ''' exactly one row. If they do, the rows counted by HeaderRows are exactly the heading rows.
    ''' </summary>
    Private Function MainTable(ByVal dt As DataTable, ByVal XMLFilePath As String, ByVal strColumnWidthsarray As String(), Optional ByVal TableHeadingCount As Integer = 1, Optional ByVal XMLRootNode As String = "") As PdfPTable
        ' Each width string must parse as an integer, or Int32.Parse throws FormatException. For
        ' example, {"100","200","50"} gives a three-column table, a TotalWidth of 350 and relative
        ' widths of 2:4:1.
        Dim int_ColumnWidthsarray As Integer() = Array.ConvertAll(Of String, Integer)(strColumnWidthsarray, New Converter(Of String, Integer)(AddressOf Int32.Parse))
        Dim xmlMetaDoc As XmlDocument = New XmlDocument
        ' The XML file is read from disk on every call, and a missing or malformed file throws
        ' here before any table is built.
        xmlMetaDoc.Load(XMLFilePath)
        ' This one-column table is kept only when TableHeadingCount is not 1, 2 or 3, and no
        ' heading cells are added to it. SetWidths below needs as many widths as the table has
        ' columns.
        Dim table As New PdfPTable(1)
        Select Case TableHeadingCount
            Case 1
                ' The XPath is built from XMLRootNode. With "Report" it reads
                ' "/Report/TableHeadings/TableHeading1/Column". With the default "" it becomes
                ' "//TableHeadings/TableHeading1/Column", which searches the whole document.
                Dim xmlTableHeadings = xmlMetaDoc.DocumentElement.SelectNodes("/" & XMLRootNode & "/TableHeadings/TableHeading1/Column")
                table = New PdfPTable(int_ColumnWidthsarray.Count)
                For Each heading_col As XmlNode In xmlTableHeadings
                    ' Every Column element must carry all nine attributes read here. A missing one
                    ' makes Attributes(...) return Nothing, and reading .Value then throws
                    ' NullReferenceException.
                    table.AddCell(CellDataCustomizedHeader(heading_col.Attributes("Heading").Value, "", heading_col.Attributes("HorizontalAlignment").Value, heading_col.Attributes("ColSpan").Value, heading_col.Attributes("BgColour").Value, heading_col.Attributes("FontSize").Value, heading_col.Attributes("FontWeight").Value, heading_col.Attributes("RowSpan").Value, heading_col.Attributes("Colour").Value))
                Next
            ' Repeats the first heading row exactly as in case 1, then adds the TableHeading2
            ' cells beneath it.
            Case 2
                Dim xmlTableHeadings = xmlMetaDoc.DocumentElement.SelectNodes("/" & XMLRootNode & "/TableHeadings/TableHeading1/Column")
                Dim xmlTableHeadings2 = xmlMetaDoc.DocumentElement.SelectNodes("/" & XMLRootNode & "/TableHeadings/TableHeading2/Column")
                table = New PdfPTable(int_ColumnWidthsarray.Count)
                For Each heading_col As XmlNode In xmlTableHeadings
                    table.AddCell(CellDataCustomizedHeader(heading_col.Attributes("Heading").Value, "", heading_col.Attributes("HorizontalAlignment").Value, heading_col.Attributes("ColSpan").Value, heading_col.Attributes("BgColour").Value, heading_col.Attributes("FontSize").Value, heading_col.Attributes("FontWeight").Value, heading_col.Attributes("RowSpan").Value, heading_col.Attributes("Colour").Value))
                Next
                For Each heading_col As XmlNode In xmlTableHeadings2
                    table.AddCell(CellDataCustomizedHeader(heading_col.Attributes("Heading").Value, "", heading_col.Attributes("HorizontalAlignment").Value, heading_col.Attributes("ColSpan").Value, heading_col.Attributes("BgColour").Value, heading_col.Attributes("FontSize").Value, heading_col.Attributes("FontWeight").Value, heading_col.Attributes("RowSpan").Value, heading_col.Attributes("Colour").Value))
                Next
            ' Adds all three heading rows in order, so a layout with three rows needs
            ' TableHeading1, TableHeading2 and TableHeading3 under TableHeadings.
            Case 3
                Dim xmlTableHeadings = xmlMetaDoc.DocumentElement.SelectNodes("/" & XMLRootNode & "/TableHeadings/TableHeading1/Column")
                Dim xmlTableHeadings2 = xmlMetaDoc.DocumentElement.SelectNodes("/" & XMLRootNode & "/TableHeadings/TableHeading2/Column")
                Dim xmlTableHeadings3 = xmlMetaDoc.DocumentElement.SelectNodes("/" & XMLRootNode & "/TableHeadings/TableHeading3/Column")
                table = New PdfPTable(int_ColumnWidthsarray.Count)
                For Each heading_col As XmlNode In xmlTableHeadings
                    table.AddCell(CellDataCustomizedHeader(heading_col.Attributes("Heading").Value, "", heading_col.Attributes("HorizontalAlignment").Value, heading_col.Attributes("ColSpan").Value, heading_col.Attributes("BgColour").Value, heading_col.Attributes("FontSize").Value, heading_col.Attributes("FontWeight").Value, heading_col.Attributes("RowSpan").Value, heading_col.Attributes("Colour").Value))
                Next
                For Each heading_col As XmlNode In xmlTableHeadings2
                    table.AddCell(CellDataCustomizedHeader(heading_col.Attributes("Heading").Value, "", heading_col.Attributes("HorizontalAlignment").Value, heading_col.Attributes("ColSpan").Value, heading_col.Attributes("BgColour").Value, heading_col.Attributes("FontSize").Value, heading_col.Attributes("FontWeight").Value, heading_col.Attributes("RowSpan").Value, heading_col.Attributes("Colour").Value))
                Next
                For Each heading_col As XmlNode In xmlTableHeadings3
                    table.AddCell(CellDataCustomizedHeader(heading_col.Attributes("Heading").Value, "", heading_col.Attributes("HorizontalAlignment").Value, heading_col.Attributes("ColSpan").Value, heading_col.Attributes("BgColour").Value, heading_col.Attributes("FontSize").Value, heading_col.Attributes("FontWeight").Value, heading_col.Attributes("RowSpan").Value, heading_col.Attributes("Colour").Value))
                Next
        End Select
        ' Marks the first TableHeadingCount rows as header rows, so iTextSharp repeats them at
        ' the top of every page.
        table.HeaderRows = TableHeadingCount
        table.HorizontalAlignment = Element.ALIGN_LEFT
        ' TotalWidth is the sum of the widths. Because WidthPercentage is 100, the table still
        ' spans the page width, and SetWidths treats the integers as proportions.
        table.TotalWidth = int_ColumnWidthsarray.Sum
        table.WidthPercentage = 100
        table.SetWidths(int_ColumnWidthsarray)
        Return table
    End Function
    ''' <summary>
    ''' Expects ds to hold at least three tables: Tables(1) feeds the page header and Tables(2)
    ''' feeds the main table body. The XML file supplies the headings, the Groupings section
    ''' (ReportType, ShowSum, GroupingHeader1–4, GroupingData, GroupingFooter) and the cell styling.
    ''' </summary>
    Public Sub HighrisePDFReports_Browsing(ByVal ds As DataSet, ByVal XMLFilePath As String, ByVal TableHeadingCpount As Integer, ByVal strColumnWidthsarray As String(), ByVal strcolumnHeadingArray As String(), ByVal XMLRootNode As String, ByVal ClientLogoPath As String)
        ' GenerateLetterBase runs before Document_PDF_Stream and before anything is added to
        ' Document, so the header, block and main table are written in that order into the stream
        ' held in PDFStream.
        GenerateLetterBase()
        PDFStream = MyBase.Document_PDF_Stream()
        '****************************************** Add header Detail **************************************
        Document.Add(AddHeaderTable(ds.Tables(1), strcolumnHeadingArray, ClientLogoPath))

        '****************************************** Add Blank Row ******************************************
        Document.Add(REBlock())
        ' The local variable MainTable has the same name as the function, so Me.MainTable is
        ' needed to call the function rather than refer to the variable.
        Dim MainTable As PdfPTable = Me.MainTable(ds.Tables(2), XMLFilePath, strColumnWidthsarray, TableHeadingCpount, XMLRootNode)
        Dim xmlMetaDoc As XmlDocument = New XmlDocument
        ' The same file is loaded a second time here to read the Groupings section, which
        ' MainTable does not return.
        xmlMetaDoc.Load(XMLFilePath)
        ' The document must contain a Groupings element, or DirectCast yields Nothing and
        ' GetAttribute throws. A ReportType other than "Grouping" or "Normal" adds no body rows,
        ' and only the grand total below can still be added.
        Dim ReportMode As String = DirectCast(xmlMetaDoc.SelectSingleNode("//Groupings"), XmlElement).GetAttribute("ReportType")
        Dim bool_IsGroupingHeader2Present As Boolean = False
        Dim bool_IsGroupingHeader3Present As Boolean = False
        Dim bool_IsGroupingHeader4Present As Boolean = False
        ' These two are untyped Object variables that stay Nothing when their section is absent.
        ' Any loop below that reaches them with Nothing throws, so Normal mode and every innermost
        ' group level need GroupingData.
        Dim xmldataGroupingcolumns
        Dim xmlfooterGroupingcolumns
        ' The existence check searches anywhere in the document with "//", but the node list uses
        ' the rooted path. A GroupingData element placed elsewhere therefore passes the check and
        ' yields an empty list.
        If xmlMetaDoc.SelectSingleNode("//GroupingData") IsNot Nothing Then
            xmldataGroupingcolumns = xmlMetaDoc.DocumentElement.SelectNodes("/" & XMLRootNode & "/Groupings/GroupingData/Column")
        End If
        If xmlMetaDoc.SelectSingleNode("//GroupingFooter") IsNot Nothing Then
            xmlfooterGroupingcolumns = xmlMetaDoc.DocumentElement.SelectNodes("/" & XMLRootNode & "/Groupings/GroupingFooter/Column")
        End If
        Select Case ReportMode
            ' Each group level adds header cells from GroupingHeaderN. Only the innermost level
            ' present adds detail rows from GroupingData, followed by its own subtotal row when
            ' that level's ShowSum is "1".
            Case "Grouping"
                Dim xmlheadergroupingcolumns As XmlNodeList
                If xmlMetaDoc.SelectSingleNode("//GroupingHeader1") IsNot Nothing Then
                    xmlheadergroupingcolumns = xmlMetaDoc.DocumentElement.SelectNodes("/" & XMLRootNode & "/Groupings/GroupingHeader1/Column")
                End If
                Dim xmlheadergroupingcolumns2
                If xmlMetaDoc.SelectSingleNode("//GroupingHeader2") IsNot Nothing Then
                    bool_IsGroupingHeader2Present = True
                    xmlheadergroupingcolumns2 = xmlMetaDoc.DocumentElement.SelectNodes("/" & XMLRootNode & "/Groupings/GroupingHeader2/Column")
                End If
                Dim xmlheadergroupingcolumns3
                If xmlMetaDoc.SelectSingleNode("//GroupingHeader3") IsNot Nothing Then
                    bool_IsGroupingHeader3Present = True
                    xmlheadergroupingcolumns3 = xmlMetaDoc.DocumentElement.SelectNodes("/" & XMLRootNode & "/Groupings/GroupingHeader3/Column")
                End If
                Dim xmlheadergroupingcolumns4
                If xmlMetaDoc.SelectSingleNode("//GroupingHeader4") IsNot Nothing Then
                    bool_IsGroupingHeader4Present = True
                    xmlheadergroupingcolumns4 = xmlMetaDoc.DocumentElement.SelectNodes("/" & XMLRootNode & "/Groupings/GroupingHeader4/Column")
                End If
                ' GroupingHeader1 is required in Grouping mode. Without it this DirectCast yields
                ' Nothing, and the GetAttribute call throws.
                Dim str_GroupingColumn1 As String = DirectCast(xmlMetaDoc.SelectSingleNode("//GroupingHeader1"), XmlElement).GetAttribute("GroupingColumn")
                ' The GroupingColumn must be an Integer column without nulls, or Field(Of Integer)
                ' throws. GroupBy keeps the order in which keys first appear, and the first row of
                ' each group supplies the header values. With no rows in ds.Tables(2) there are no
                ' groups, and the report holds only its headings.
                Dim grouping As System.Data.DataTable = ds.Tables(2).Clone()
                ' Cloning keeps the schema of Tables(2), so the first row of each group can be
                ' loaded into it. For example, keys 5, 5, 7, 5 give two rows in grouping: the
                ' first row with key 5 and the first row with key 7.
                ds.Tables(2).AsEnumerable().GroupBy(Of Integer)(Function(i) i.Field(Of Integer)(str_GroupingColumn1)) _
                    .Select(Function(g) g.First()) _
                    .CopyToDataTable(grouping, LoadOption.OverwriteChanges)
                For Each groupRow1 As DataRow In grouping.Rows
                    For Each header_col As XmlNode In xmlheadergroupingcolumns
                        ' An empty Title gives a blank cell. Otherwise the cell shows the named
                        ' column from the group's first row, with PrefixText passed alongside. The
                        ' final argument is fixed at 1 here, where Normal mode passes the RowSpan
                        ' attribute.
                        MainTable.AddCell(CellDataCustomized(If(header_col.Attributes("Title").Value = "", "", groupRow1(header_col.Attributes("Title").Value)), header_col.Attributes("PrefixText").Value, header_col.Attributes("HorizontalAlignment").Value, header_col.Attributes("ColSpan").Value, header_col.Attributes("BgColour").Value, header_col.Attributes("FontSize").Value, header_col.Attributes("FontWeight").Value, header_col.Attributes("Colour").Value, 1))
                    Next
                    ' Selects every row sharing this group's key. The result is never empty,
                    ' because groupRow1 came from these same rows, so CopyToDataTable cannot fail
                    ' here. The key is compared through its string form, which converts back to
                    ' the same integer.
                    Dim GroupRows_Level_1 As DataTable = (From row In ds.Tables(2).AsEnumerable() Where row.Field(Of Integer)(str_GroupingColumn1) = groupRow1(str_GroupingColumn1).ToString() Select row).CopyToDataTable()
                    ' When a second level exists, level 1 adds only its header cells. Its detail
                    ' rows and its own ShowSum are then handled inside the level-2 loop, so
                    ' GroupingHeader1's ShowSum is not consulted.
                    If bool_IsGroupingHeader2Present Then
                        Dim str_GroupingColumn2 As String = DirectCast(xmlMetaDoc.SelectSingleNode("//GroupingHeader2"), XmlElement).GetAttribute("GroupingColumn")
                        ' Groups only the rows of the current level-1 group. The input is never
                        ' empty, so CopyToDataTable without a target table succeeds, and key order
                        ' follows first appearance within that group.
                        Dim grouping2 As System.Data.DataTable = GroupRows_Level_1.AsEnumerable().GroupBy(Of Integer)(Function(i) i.Field(Of Integer)(str_GroupingColumn2)) _
                            .Select(Function(g) g.First()) _
                            .CopyToDataTable()
                        For Each groupRow2 As DataRow In grouping2.Rows
                            For Each header_col As XmlNode In xmlheadergroupingcolumns2
                                MainTable.AddCell(CellDataCustomized(If(header_col.Attributes("Title").Value = "", "", groupRow2(header_col.Attributes("Title").Value)), header_col.Attributes("PrefixText").Value, header_col.Attributes("HorizontalAlignment").Value, header_col.Attributes("ColSpan").Value, header_col.Attributes("BgColour").Value, header_col.Attributes("FontSize").Value, header_col.Attributes("FontWeight").Value, header_col.Attributes("Colour").Value, 1))
                            Next
                            ' Narrows the level-1 rows to those sharing this level-2 key. It is
                            ' compared through the string form in the same way as level 1, and
                            ' each deeper level filters the table of the level above.
                            Dim GroupRows_Level_12 As DataTable = (From row In GroupRows_Level_1.AsEnumerable() Where row.Field(Of Integer)(str_GroupingColumn2) = groupRow2(str_GroupingColumn2).ToString() Select row).CopyToDataTable()
                            If bool_IsGroupingHeader3Present Then
                                ' GroupingHeader3 is looked up only when it was found earlier, so
                                ' this cast cannot return Nothing here. The same holds for
                                ' GroupingHeader4 below.
                                Dim str_GroupingColumn3 As String = DirectCast(xmlMetaDoc.SelectSingleNode("//GroupingHeader3"), XmlElement).GetAttribute("GroupingColumn")
                                Dim grouping3 As System.Data.DataTable = GroupRows_Level_12.AsEnumerable().GroupBy(Of Integer)(Function(i) i.Field(Of Integer)(str_GroupingColumn3)) _
                                    .Select(Function(g) g.First()) _
                                    .CopyToDataTable()
                                For Each groupRow3 As DataRow In grouping3.Rows
                                    For Each header_col As XmlNode In xmlheadergroupingcolumns3
                                        MainTable.AddCell(CellDataCustomized(If(header_col.Attributes("Title").Value = "", "", groupRow3(header_col.Attributes("Title").Value)), header_col.Attributes("PrefixText").Value, header_col.Attributes("HorizontalAlignment").Value, header_col.Attributes("ColSpan").Value, header_col.Attributes("BgColour").Value, header_col.Attributes("FontSize").Value, header_col.Attributes("FontWeight").Value, header_col.Attributes("Colour").Value, 1))
                                    Next
                                    Dim GroupRows_Level_123 As DataTable = (From row In GroupRows_Level_12.AsEnumerable() Where row.Field(Of Integer)(str_GroupingColumn3) = groupRow3(str_GroupingColumn3).ToString() Select row).CopyToDataTable()
                                    If bool_IsGroupingHeader4Present Then
                                        Dim str_GroupingColumn4 As String = DirectCast(xmlMetaDoc.SelectSingleNode("//GroupingHeader4"), XmlElement).GetAttribute("GroupingColumn")
                                        Dim grouping4 As System.Data.DataTable = GroupRows_Level_123.AsEnumerable().GroupBy(Of Integer)(Function(i) i.Field(Of Integer)(str_GroupingColumn4)) _
                                            .Select(Function(g) g.First()) _
                                            .CopyToDataTable()

                                        For Each groupRow4 As DataRow In grouping4.Rows
                                            For Each header_col As XmlNode In xmlheadergroupingcolumns4
                                                MainTable.AddCell(CellDataCustomized(If(header_col.Attributes("Title").Value = "", "", groupRow4(header_col.Attributes("Title").Value)), header_col.Attributes("PrefixText").Value, header_col.Attributes("HorizontalAlignment").Value, header_col.Attributes("ColSpan").Value, header_col.Attributes("BgColour").Value, header_col.Attributes("FontSize").Value, header_col.Attributes("FontWeight").Value, header_col.Attributes("Colour").Value, 1))
                                            Next
                                            Dim GroupRows_Level_1234 As DataTable = (From row In GroupRows_Level_123.AsEnumerable() Where row.Field(Of Integer)(str_GroupingColumn4) = groupRow4(str_GroupingColumn4).ToString() Select row).CopyToDataTable()
                                            ' At the deepest level every row of the four-level
                                            ' group becomes one detail row, with one cell per
                                            ' GroupingData column, in the row order of Tables(2).
                                            For Each detailRow As DataRow In GroupRows_Level_1234.Rows
                                                For Each header_col As XmlNode In xmldataGroupingcolumns
                                                    MainTable.AddCell(CellDataCustomized(If(header_col.Attributes("Title").Value = "", "", detailRow(header_col.Attributes("Title").Value)), "", header_col.Attributes("HorizontalAlignment").Value, header_col.Attributes("ColSpan").Value, header_col.Attributes("BgColour").Value, header_col.Attributes("FontSize").Value, header_col.Attributes("FontWeight").Value, header_col.Attributes("Colour").Value, 1))
                                                Next
                                            Next
                                            ' The subtotal follows each level-4 group only when
                                            ' GroupingHeader4 has ShowSum "1" and a GroupingFooter
                                            ' exists.
                                            If DirectCast(xmlMetaDoc.SelectSingleNode("//GroupingHeader4"), XmlElement).GetAttribute("ShowSum") = "1" Then
                                                If xmlMetaDoc.SelectSingleNode("//GroupingFooter") IsNot Nothing Then
                                                    For Each footer_col As XmlNode In xmlfooterGroupingcolumns
                                                        ' Footer columns with ShowSum "1" show the sum of
                                                        ' the named column over this group's rows, and other
                                                        ' footer columns show their Title text. For example,
                                                        ' Title "Amount" over values 10 and 20.5 shows 30.5.
                                                        ' The brackets allow column names that contain
                                                        ' spaces, and a non-numeric column makes Compute
                                                        ' throw.
                                                        MainTable.AddCell(CellDataCustomized(If(footer_col.Attributes("ShowSum").Value = "1", GroupRows_Level_1234.Compute("Sum([" & footer_col.Attributes("Title").Value & "])", String.Empty), footer_col.Attributes("Title").Value), "", footer_col.Attributes("HorizontalAlignment").Value, footer_col.Attributes("ColSpan").Value, footer_col.Attributes("BgColour").Value, footer_col.Attributes("FontSize").Value, footer_col.Attributes("FontWeight").Value, footer_col.Attributes("Colour").Value, 1))
                                                    Next
                                                End If
                                            End If
                                        Next
                                    Else
                                        ' With no fourth level, the level-3 group's rows are
                                        ' printed directly, and the level-3 ShowSum controls its
                                        ' subtotal.
                                        For Each detailRow As DataRow In GroupRows_Level_123.Rows
                                            For Each header_col As XmlNode In xmldataGroupingcolumns
                                                MainTable.AddCell(CellDataCustomized(If(header_col.Attributes("Title").Value = "", "", detailRow(header_col.Attributes("Title").Value)), "", header_col.Attributes("HorizontalAlignment").Value, header_col.Attributes("ColSpan").Value, header_col.Attributes("BgColour").Value, header_col.Attributes("FontSize").Value, header_col.Attributes("FontWeight").Value, header_col.Attributes("Colour").Value, 1))
                                            Next
                                        Next
                                        If DirectCast(xmlMetaDoc.SelectSingleNode("//GroupingHeader3"), XmlElement).GetAttribute("ShowSum") = "1" Then
                                            If xmlMetaDoc.SelectSingleNode("//GroupingFooter") IsNot Nothing Then
                                                For Each footer_col As XmlNode In xmlfooterGroupingcolumns
                                                    MainTable.AddCell(CellDataCustomized(If(footer_col.Attributes("ShowSum").Value = "1", GroupRows_Level_123.Compute("Sum([" & footer_col.Attributes("Title").Value & "])", String.Empty), footer_col.Attributes("Title").Value), "", footer_col.Attributes("HorizontalAlignment").Value, footer_col.Attributes("ColSpan").Value, footer_col.Attributes("BgColour").Value, footer_col.Attributes("FontSize").Value, footer_col.Attributes("FontWeight").Value, footer_col.Attributes("Colour").Value, 1))
                                                Next
                                            End If
                                        End If
                                    End If
                                Next
                            Else
                                ' With no third level, the detail rows and subtotal come from the
                                ' level-2 group.
                                For Each detailRow As DataRow In GroupRows_Level_12.Rows
                                    For Each header_col As XmlNode In xmldataGroupingcolumns
                                        MainTable.AddCell(CellDataCustomized(If(header_col.Attributes("Title").Value = "", "", detailRow(header_col.Attributes("Title").Value)), "", header_col.Attributes("HorizontalAlignment").Value, header_col.Attributes("ColSpan").Value, header_col.Attributes("BgColour").Value, header_col.Attributes("FontSize").Value, header_col.Attributes("FontWeight").Value, header_col.Attributes("Colour").Value, 1))
                                    Next
                                Next
                                If DirectCast(xmlMetaDoc.SelectSingleNode("//GroupingHeader2"), XmlElement).GetAttribute("ShowSum") = "1" Then
                                    If xmlMetaDoc.SelectSingleNode("//GroupingFooter") IsNot Nothing Then
                                        For Each footer_col As XmlNode In xmlfooterGroupingcolumns
                                            MainTable.AddCell(CellDataCustomized(If(footer_col.Attributes("ShowSum").Value = "1", GroupRows_Level_12.Compute("Sum([" & footer_col.Attributes("Title").Value & "])", String.Empty), footer_col.Attributes("Title").Value), "", footer_col.Attributes("HorizontalAlignment").Value, footer_col.Attributes("ColSpan").Value, footer_col.Attributes("BgColour").Value, footer_col.Attributes("FontSize").Value, footer_col.Attributes("FontWeight").Value, footer_col.Attributes("Colour").Value, 1))
                                        Next
                                    End If
                                End If
                            End If
                        Next
                    Else
                        ' With only one grouping level, each level-1 group lists all its rows,
                        ' followed by its subtotal when GroupingHeader1 has ShowSum "1".
                        For Each detailRow As DataRow In GroupRows_Level_1.Rows
                            For Each header_col As XmlNode In xmldataGroupingcolumns
                                MainTable.AddCell(CellDataCustomized(If(header_col.Attributes("Title").Value = "", "", detailRow(header_col.Attributes("Title").Value)), "", header_col.Attributes("HorizontalAlignment").Value, header_col.Attributes("ColSpan").Value, header_col.Attributes("BgColour").Value, header_col.Attributes("FontSize").Value, header_col.Attributes("FontWeight").Value, header_col.Attributes("Colour").Value, 1))
                            Next
                        Next
                        If DirectCast(xmlMetaDoc.SelectSingleNode("//GroupingHeader1"), XmlElement).GetAttribute("ShowSum") = "1" Then
                            If xmlMetaDoc.SelectSingleNode("//GroupingFooter") IsNot Nothing Then
                                For Each footer_col As XmlNode In xmlfooterGroupingcolumns
                                    MainTable.AddCell(CellDataCustomized(If(footer_col.Attributes("ShowSum").Value = "1", GroupRows_Level_1.Compute("Sum([" & footer_col.Attributes("Title").Value & "])", String.Empty), footer_col.Attributes("Title").Value), "", footer_col.Attributes("HorizontalAlignment").Value, footer_col.Attributes("ColSpan").Value, footer_col.Attributes("BgColour").Value, footer_col.Attributes("FontSize").Value, footer_col.Attributes("FontWeight").Value, footer_col.Attributes("Colour").Value, 1))
                                Next
                            End If
                        End If
                    End If
                Next
            Case "Normal"
                ' Normal mode writes every row of Tables(2) in table order, with no group headers
                ' or subtotals.
                For Each detailRow As DataRow In ds.Tables(2).Rows
                    For Each header_col As XmlNode In xmldataGroupingcolumns
                        ' RowSpan is optional here and falls back to 1 when the attribute is
                        ' absent, unlike the grouping branches, which always pass 1.
                        MainTable.AddCell(CellDataCustomized(If(header_col.Attributes("Title").Value = "", "", detailRow(header_col.Attributes("Title").Value)), "", header_col.Attributes("HorizontalAlignment").Value, header_col.Attributes("ColSpan").Value, header_col.Attributes("BgColour").Value, header_col.Attributes("FontSize").Value, header_col.Attributes("FontWeight").Value, header_col.Attributes("Colour").Value, If(header_col.Attributes("RowSpan") IsNot Nothing, header_col.Attributes("RowSpan").Value, 1)))
                    Next
                Next
        End Select
        ' The grand total depends only on the ShowSum attribute of Groupings, so it can follow
        ' both Grouping and Normal reports. It reuses the GroupingFooter columns for its cells.
        If DirectCast(xmlMetaDoc.SelectSingleNode("//Groupings"), XmlElement).GetAttribute("ShowSum") = "1" Then 'Grand Total
            If xmlMetaDoc.SelectSingleNode("//GroupingFooter") IsNot Nothing Then
                For Each footer_col As XmlNode In xmlfooterGroupingcolumns
                    ' A non-empty Title is prefixed with "Grand ". A label column with Title
                    ' "Total" and ShowSum "0" therefore prints "Grand Total", and a blank Title
                    ' stays blank.
                    Dim grand_value = ""
                    If Not String.IsNullOrEmpty(footer_col.Attributes("Title").Value) Then
                        grand_value = "Grand "
                    End If
                    ' Sum columns total the chosen column over all rows of Tables(2), not over a
                    ' single group. With no rows, Compute returns DBNull and the cell receives
                    ' that value.
                    MainTable.AddCell(CellDataCustomized(If(footer_col.Attributes("ShowSum").Value = "1", ds.Tables(2).Compute("Sum([" & footer_col.Attributes("Title").Value & "])", String.Empty), grand_value & footer_col.Attributes("Title").Value), "", footer_col.Attributes("HorizontalAlignment").Value, footer_col.Attributes("ColSpan").Value, footer_col.Attributes("BgColour").Value, footer_col.Attributes("FontSize").Value, footer_col.Attributes("FontWeight").Value, footer_col.Attributes("Colour").Value, 1))
                Next
            End If
        End If
        ' The table is added to the Document only after every cell has been placed, and its
        ' heading rows repeat on each page it spans.
        Document.Add(MainTable)
        ' The document must be closed before the bytes are read. Closing finishes writing the PDF,
        ' so reading earlier would capture an incomplete file.
        Document.Close()
        ' DocumentBytes receives the finished PDF as a byte array taken from PDFStream, which the
        ' caller can send or save.
        DocumentBytes = PDFStream.ToArray()
    End Sub

End Class
