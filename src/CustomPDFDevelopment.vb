' Builds a PDF report from a layout XML file and a DataSet, placing cells into iTextSharp tables
' according to the XML attributes. CreateCustomPdfReports reads the top-level cell list and hands
' each cell to AddMainTableCell. Text cells are styled by the inherited CellDataCustomized. Table
' cells are expanded by AddTable, which may in turn call AddSubTable once per data row. Every
' helper reloads the XML file from the same path rather than sharing one XmlDocument. The finished
' table is added to the inherited l1, and DocumentBytes is copied from PDFStream only after
' l1.Close().
Imports System
Imports System.Web
Imports iTextSharp.text
Imports iTextSharp.text.pdf
Imports System.Xml
Imports System.Data
Imports System.Drawing.Color
Imports System.Drawing

''' <summary>
''' Relies on inherited members GenerateLetterBase, CellDataCustomized, l1, PDFStream and
''' DocumentBytes; the constructor only forwards page and font settings to the base class.
''' </summary>
Public Class CustomPDFDevelopment
    Inherits ITextLetterBaseCustom

    Protected pdfdoc As iTextSharp.text.Document

    Public Sub New(ByVal leftmargin As Integer, ByVal rightmargin As Integer, ByVal topmargin As Integer, ByVal botommargin As Integer, ByVal strDocSIZE As String, ByVal ReportTitle As String, ByVal PageIndex As Integer, ByVal Font As String, ByVal Orientation As Integer)
        MyBase.New(leftmargin, rightmargin, topmargin, botommargin, strDocSIZE, ReportTitle, PageIndex, Font, Orientation)
    End Sub

    ''' <summary>
    ''' Creates PDF reports from the dataset based upon parameter supplied
    ''' </summary>
    ''' <param name="ds">a dataset containing the report data</param>
    Public Sub CreateCustomPdfReports(ByVal ds As DataSet, ByVal XMLFilePath As String, ByVal XMLRootNode As String, ByVal objReportProp As CustomReportProperties)

        ' GenerateLetterBase runs before the table is built, and l1 receives the table only at the
        ' end of this method.
        GenerateLetterBase()

        Dim actnodes As XmlNodeList


        ' The column count comes from the caller's width strings, not from the XML. For example,
        ' widths "30","70" give two columns, TotalWidth 100 and a 30:70 split; any entry that is
        ' not an integer makes Int32.Parse throw.
        Dim columnCount As Integer = objReportProp.strColumnWidthsarray.Count
        Dim table As PdfPTable = New PdfPTable(columnCount)
        Dim arrColMaxWidth As Integer() = Array.ConvertAll(objReportProp.strColumnWidthsarray, Function(s As String) Int32.Parse(s))
        table.HorizontalAlignment = Element.ALIGN_LEFT
        table.TotalWidth = arrColMaxWidth.Sum()
        ' With WidthPercentage 100 the table spans the usable page width, so the integers set
        ' below act as proportions rather than absolute points.
        table.WidthPercentage = 100
        table.SetWidths(arrColMaxWidth)

        Dim xml_doc As XmlDocument = New XmlDocument
        xml_doc.Load(XMLFilePath)
        ' Only cell elements directly under Table under the named root are read, in document
        ' order. PdfPTable fills rows left to right, so the cells' ColSpan values decide where
        ' each row breaks.
        actnodes = xml_doc.DocumentElement.SelectNodes("/" & XMLRootNode & "/Table/cell")

        Dim clsroundpadding As clsround
        For Each actnode As XmlNode In actnodes
            Dim xmlcell As New xmlCell
            clsroundpadding = New clsround

            ' Each attribute read here must be present, because a missing attribute yields Nothing
            ' and the .Value access then throws. Numeric attributes must parse, or Convert throws.
            xmlcell.FontSize = Convert.ToInt32(actnode.Attributes("FontSize").Value)
            xmlcell.FontWeight = Convert.ToInt32(actnode.Attributes("FontWeight").Value)
            xmlcell.ColSpan = Convert.ToInt32(actnode.Attributes("ColSpan").Value)
            xmlcell.RowSpan = Convert.ToInt32(actnode.Attributes("RowSpan").Value)
            xmlcell.Colour = actnode.Attributes("Colour").Value
            xmlcell.BgColour = actnode.Attributes("BgColour").Value
            xmlcell.DataType = actnode.Attributes("DataType").Value
            xmlcell.HorizontalAlignment = Convert.ToInt32(actnode.Attributes("HorizontalAlignment").Value)
            xmlcell.CellText = actnode.Attributes("CellText").Value
            xmlcell.CellPrefix = actnode.Attributes("CellPrefix").Value
            xmlcell.FromSql = actnode.Attributes("FromSql").Value
            ' Padding is "left,right,top,bottom", so "4,4,2,2" gives Left 4, Right 4, Top 2 and
            ' Bottom 2. Fewer than four parts throws when the missing index is read.
            Dim strPadding() As String = actnode.Attributes("Padding").Value.Split(",")
            ' The top-level cell reads its nested table name from the attribute "SubTableIdId",
            ' while AddTable reads "SubTableId".
            xmlcell.SubTableIdId = actnode.Attributes("SubTableIdId").Value
            clsroundpadding.Left = Convert.ToInt32(strPadding(0))
            clsroundpadding.Right = Convert.ToInt32(strPadding(1))
            clsroundpadding.Top = Convert.ToInt32(strPadding(2))
            clsroundpadding.Bottom = Convert.ToInt32(strPadding(3))
            xmlcell.Border = Convert.ToDecimal(actnode.Attributes("Border").Value)

            xmlcell.clsroundpadding = clsroundpadding
            ' The same XML path, DataSet, font and root name are passed down so that nested tables
            ' can be resolved from the same file.
            table.AddCell(AddMainTableCell(xmlcell, XMLFilePath, ds, objReportProp.Font, objReportProp.DSTable, XMLRootNode))
        Next

        l1.Add(table)
        l1.Close()
        ' The byte array is taken after the table has been added and l1 closed, so everything
        ' added earlier in this method is included.
        Me.DocumentBytes = PDFStream.ToArray()

    End Sub

    ''' <summary>
    ''' Converts one top-level cell description into a PdfPCell. A DataType of "Text" is styled by
    ''' CellDataCustomized, and "Table" wraps a nested table built by AddTable. Any other DataType
    ''' returns a blank default PdfPCell, which still occupies one column.
    ''' </summary>
    Private Function AddMainTableCell(ByVal objxmlCell As xmlCell, ByVal XMLFilePath As String, ByVal ds As DataSet, ByVal Font As String, ByVal dstable As Integer, ByVal XMLRootNode As String) As PdfPCell
        Dim tableCell As New PdfPCell
        Select Case objxmlCell.DataType
            Case "Text"
                If objxmlCell.FromSql = "Y" Then
                    ' When FromSql is "Y", CellText is treated as a column name and replaced by
                    ' that column's value in the first row of table dstable. An empty table makes
                    ' Rows(0) throw.
                    objxmlCell.CellText = Convert.ToString(ds.Tables(dstable).Rows(0)(objxmlCell.CellText))
                End If
                Return CellDataCustomized(objxmlCell, Font)
            Case "Table"
                ' The nested table's layout is looked up by the element name in SubTableIdId.
                ' Spans and padding are copied onto the wrapping cell here, because this branch
                ' does not go through CellDataCustomized.
                tableCell = New PdfPCell(AddTable(XMLFilePath, objxmlCell.SubTableIdId, ds, Font, XMLRootNode))
                ' BgColour is parsed by ColorTranslator.FromHtml, so it accepts forms such as
                ' "#FFCC00" or a named colour like "White".
                tableCell.BackgroundColor = New BaseColor(System.Drawing.ColorTranslator.FromHtml(objxmlCell.BgColour))
                tableCell.HorizontalAlignment = objxmlCell.HorizontalAlignment
                tableCell.Colspan = objxmlCell.ColSpan
                tableCell.Rowspan = objxmlCell.RowSpan
                tableCell.PaddingLeft = objxmlCell.clsroundpadding.Left
                tableCell.PaddingRight = objxmlCell.clsroundpadding.Right
                tableCell.PaddingTop = objxmlCell.clsroundpadding.Top
                tableCell.PaddingBottom = objxmlCell.clsroundpadding.Bottom
        End Select
        Return tableCell
    End Function
    ''' <summary>
    ''' Builds a table for one data row. Cells with FromSql "Y" take their value from DTRow, the row
    ''' currently being looped in AddTable. Every cell goes through CellDataCustomized whatever its
    ''' DataType, so a sub table cannot nest further.
    ''' </summary>
    Private Function AddSubTable(ByVal XMLFilePath As String, ByVal RootId As String, ByVal DTRow As DataRow, ByVal TableID As String, ByVal Font As String) As PdfPTable

        Dim objReportProp As New CustomReportProperties
        Dim actnodes As XmlNodeList

        Dim xml_doc As XmlDocument = New XmlDocument
        xml_doc.Load(XMLFilePath)
        ' "//" plus TableID finds the first element with that tag name anywhere in the file, and
        ' its ColumnWidths attribute sets the sub table's columns.
        Dim mainTable = TryCast(xml_doc.SelectSingleNode("//" & TableID), XmlElement)
        If mainTable IsNot Nothing Then
            objReportProp.strColumnWidthsarray = mainTable.GetAttribute("ColumnWidths").Split(",")
        End If

        Dim table As PdfPTable = New PdfPTable(objReportProp.strColumnWidthsarray.Count)

        Dim arrColMaxWidth As Integer() = Array.ConvertAll(objReportProp.strColumnWidthsarray, Function(s As String) Int32.Parse(s))

        table.TotalWidth = arrColMaxWidth.Sum()
        table.WidthPercentage = 100
        table.SetWidths(arrColMaxWidth)

        Dim clsroundpadding As clsround
        ' Cells are read from RootId/Elements/TableID, so the layout element must sit under
        ' Elements directly below the root.
        actnodes = xml_doc.DocumentElement.SelectNodes("/" & RootId & "/Elements/" & TableID & "/cell")
        For Each actnode As XmlNode In actnodes
            Dim xmlcell As New xmlCell
            clsroundpadding = New clsround
            xmlcell.FontSize = Convert.ToInt32(actnode.Attributes("FontSize").Value)
            xmlcell.FontWeight = Convert.ToInt32(actnode.Attributes("FontWeight").Value)
            xmlcell.ColSpan = Convert.ToInt32(actnode.Attributes("ColSpan").Value)
            xmlcell.RowSpan = Convert.ToInt32(actnode.Attributes("RowSpan").Value)
            xmlcell.Colour = actnode.Attributes("Colour").Value
            xmlcell.BgColour = actnode.Attributes("BgColour").Value
            xmlcell.HorizontalAlignment = Convert.ToInt32(actnode.Attributes("HorizontalAlignment").Value)
            xmlcell.FromSql = actnode.Attributes("FromSql").Value
            xmlcell.DataType = actnode.Attributes("DataType").Value
            xmlcell.CellPrefix = actnode.Attributes("CellPrefix").Value
            Dim strPadding() As String = actnode.Attributes("Padding").Value.Split(",")
            clsroundpadding.Left = Convert.ToInt32(strPadding(0))
            clsroundpadding.Right = Convert.ToInt32(strPadding(1))
            clsroundpadding.Top = Convert.ToInt32(strPadding(2))
            clsroundpadding.Bottom = Convert.ToInt32(strPadding(3))
            xmlcell.clsroundpadding = clsroundpadding
            xmlcell.Border = Convert.ToDecimal(actnode.Attributes("Border").Value)

            ' CellText holds a column name of DTRow when FromSql is "Y", and literal text
            ' otherwise.
            If xmlcell.FromSql = "Y" Then
                xmlcell.CellText = Convert.ToString(DTRow(actnode.Attributes("CellText").Value))
            Else
                xmlcell.CellText = actnode.Attributes("CellText").Value
            End If
            table.AddCell(CellDataCustomized(xmlcell, Font))
        Next
        AddSubTable = table
    End Function

    ''' <summary>
    ''' Builds a nested table from the element named Id, with three attributes driving it. dsTable
    ''' selects the DataSet table, ColumnWidths sets the columns, and Loop chooses the mode. With
    ''' "Y" the cell list repeats once per data row, and an optional totals row follows. With "N"
    ''' the cells are emitted once using the first row. Any other Loop value returns a table with no
    ''' cells.
    ''' </summary>
    Private Function AddTable(ByVal XMLFilePath As String, ByVal Id As String, ByVal ds As DataSet, ByVal Font As String, ByVal XMLRootNode As String) As PdfPTable
        Dim objReportProp As New CustomReportProperties
        Dim dt As System.Data.DataTable
        Dim actnodes As XmlNodeList

        Dim xml_doc As XmlDocument = New XmlDocument
        xml_doc.Load(XMLFilePath)
        Dim mainTable = TryCast(xml_doc.SelectSingleNode("//" & Id), XmlElement)
        If mainTable IsNot Nothing Then
            objReportProp.strColumnWidthsarray = mainTable.GetAttribute("ColumnWidths").Split(",")
            ' dsTable is an index into ds.Tables, so "1" selects the second table of the DataSet.
            objReportProp.DSTable = Convert.ToInt32(mainTable.GetAttribute("dsTable"))
            objReportProp.ISLoop = mainTable.GetAttribute("Loop")
        End If
        dt = ds.Tables(objReportProp.DSTable)

        Dim table As PdfPTable = New PdfPTable(objReportProp.strColumnWidthsarray.Count)
        Dim arrColMaxWidth As Integer() = Array.ConvertAll(objReportProp.strColumnWidthsarray, Function(s As String) Int32.Parse(s))
        table.TotalWidth = arrColMaxWidth.Sum()
        table.WidthPercentage = 100
        table.SetWidths(arrColMaxWidth)
        ' The cell list is fetched once and reused for every data row and for the totals row.
        actnodes = xml_doc.DocumentElement.SelectNodes("/" & XMLRootNode & "/Elements/" & Id & "/cell")
        Select Case objReportProp.ISLoop
            Case "Y"
                ' Each data row emits the full cell list in order. Three "Text" cells over a
                ' 3-column table therefore give one PDF row per data row.
                For Each rowitem As DataRow In dt.Rows
                    For Each actnode As XmlNode In actnodes
                        Dim xmlcell As New xmlCell
                        Dim clsroundpadding As New clsround
                        xmlcell.FontSize = Convert.ToInt32(actnode.Attributes("FontSize").Value)
                        xmlcell.FontWeight = Convert.ToInt32(actnode.Attributes("FontWeight").Value)
                        xmlcell.ColSpan = Convert.ToInt32(actnode.Attributes("ColSpan").Value)
                        xmlcell.RowSpan = Convert.ToInt32(actnode.Attributes("RowSpan").Value)
                        xmlcell.Colour = actnode.Attributes("Colour").Value
                        xmlcell.BgColour = actnode.Attributes("BgColour").Value
                        xmlcell.HorizontalAlignment = Convert.ToInt32(actnode.Attributes("HorizontalAlignment").Value)
                        xmlcell.FromSql = actnode.Attributes("FromSql").Value
                        xmlcell.DataType = actnode.Attributes("DataType").Value
                        xmlcell.CellPrefix = actnode.Attributes("CellPrefix").Value
                        Dim strPadding() As String = actnode.Attributes("Padding").Value.Split(",")
                        ' Cells in a looping table read the nested table name from "SubTableId".
                        xmlcell.SubTableIdId = actnode.Attributes("SubTableId").Value
                        clsroundpadding.Left = Convert.ToInt32(strPadding(0))
                        clsroundpadding.Right = Convert.ToInt32(strPadding(1))
                        clsroundpadding.Top = Convert.ToInt32(strPadding(2))
                        clsroundpadding.Bottom = Convert.ToInt32(strPadding(3))
                        xmlcell.clsroundpadding = clsroundpadding
                        xmlcell.Border = Convert.ToDecimal(actnode.Attributes("Border").Value)
                        Select Case xmlcell.DataType
                            Case "Text"
                                If xmlcell.FromSql = "Y" Then
                                    xmlcell.CellText = Convert.ToString(rowitem(actnode.Attributes("CellText").Value))
                                Else
                                    xmlcell.CellText = actnode.Attributes("CellText").Value
                                End If
                                table.AddCell(CellDataCustomized(xmlcell, Font))
                            Case "Table"
                                Dim tableCell As New PdfPCell
                                ' The sub table receives the current rowitem, so its FromSql cells
                                ' show values from the same data row. AddElement places the table
                                ' inside the cell's own content.
                                tableCell.AddElement(AddSubTable(XMLFilePath, XMLRootNode, rowitem, xmlcell.SubTableIdId, Font))
                                tableCell.BackgroundColor = New BaseColor(System.Drawing.ColorTranslator.FromHtml(xmlcell.BgColour))
                                tableCell.HorizontalAlignment = xmlcell.HorizontalAlignment
                                tableCell.Colspan = xmlcell.ColSpan
                                tableCell.Rowspan = xmlcell.RowSpan
                                tableCell.PaddingLeft = xmlcell.clsroundpadding.Left
                                tableCell.PaddingRight = xmlcell.clsroundpadding.Right
                                tableCell.PaddingTop = xmlcell.clsroundpadding.Top
                                tableCell.PaddingBottom = xmlcell.clsroundpadding.Bottom
                                ' A Border value of 0 removes the wrapping cell's border. Any
                                ' other value leaves the PdfPCell default.
                                If xmlcell.Border = 0 Then tableCell.Border = iTextSharp.text.Rectangle.NO_BORDER
                                table.AddCell(tableCell)
                        End Select

                    Next
                Next
                ' The table element's own ShowSum attribute must be exactly "1" to append a totals
                ' row after all data rows.
                If TryCast(xml_doc.SelectSingleNode("//" & Id), XmlElement).GetAttribute("ShowSum") = "1" Then

                    For Each actnode As XmlNode In actnodes
                        Dim xmlcell As New xmlCell
                        Dim clsroundpadding As New clsround
                        xmlcell.FontSize = Convert.ToInt32(actnode.Attributes("FontSize").Value)
                        ' Totals cells force FontWeight to 1 and add 2 to the top and bottom
                        ' padding. A padding of "4,4,2,2" therefore becomes top 4 and bottom 4
                        ' here.
                        xmlcell.FontWeight = 1
                        xmlcell.ColSpan = Convert.ToInt32(actnode.Attributes("ColSpan").Value)
                        xmlcell.RowSpan = Convert.ToInt32(actnode.Attributes("RowSpan").Value)
                        xmlcell.Colour = actnode.Attributes("Colour").Value
                        xmlcell.BgColour = actnode.Attributes("BgColour").Value
                        xmlcell.HorizontalAlignment = Convert.ToInt32(actnode.Attributes("HorizontalAlignment").Value)
                        xmlcell.FromSql = actnode.Attributes("FromSql").Value
                        xmlcell.DataType = actnode.Attributes("DataType").Value
                        xmlcell.CellPrefix = actnode.Attributes("CellPrefix").Value
                        xmlcell.CellText = actnode.Attributes("CellText").Value
                        Dim strPadding() As String = actnode.Attributes("Padding").Value.Split(",")
                        clsroundpadding.Left = Convert.ToInt32(strPadding(0))
                        clsroundpadding.Right = Convert.ToInt32(strPadding(1))
                        clsroundpadding.Top = Convert.ToInt32(strPadding(2)) + 2
                        clsroundpadding.Bottom = Convert.ToInt32(strPadding(3)) + 2
                        xmlcell.clsroundpadding = clsroundpadding
                        xmlcell.Border = Convert.ToDecimal(actnode.Attributes("Border").Value)
                        xmlcell.ShowSum = Convert.ToInt32(actnode.Attributes("ShowSum").Value)
                        ' Each cell's own ShowSum decides its content in the totals row. A value
                        ' of 0 gives an empty cell, and 1 gives the column sum with the prefix
                        ' removed. Any other value adds no cell, which shifts the rest of that
                        ' row.
                        Select Case xmlcell.ShowSum
                            Case 0
                                xmlcell.CellText = ""
                                table.AddCell(CellDataCustomized(xmlcell, Font))
                            Case 1
                                xmlcell.CellPrefix = ""
                                ' DataTable.Compute sums the column named by the cell's CellText;
                                ' the brackets allow spaces in the name. A column that is not
                                ' numeric makes Compute throw. With no rows the result is DBNull,
                                ' which Convert.ToString turns into an empty cell.
                                xmlcell.CellText = Convert.ToString(dt.Compute("Sum([" & xmlcell.CellText & "])", ""))
                                table.AddCell(CellDataCustomized(xmlcell, Font))
                        End Select
                    Next
                End If

            Case "N"
                ' The single-pass mode ignores DataType and SubTableId, so every cell is rendered
                ' as text through CellDataCustomized.
                For Each actnode As XmlNode In actnodes
                    Dim xmlcell As New xmlCell
                    Dim clsroundpadding As New clsround
                    xmlcell.FontSize = Convert.ToInt32(actnode.Attributes("FontSize").Value)
                    xmlcell.FontWeight = Convert.ToInt32(actnode.Attributes("FontWeight").Value)
                    xmlcell.ColSpan = Convert.ToInt32(actnode.Attributes("ColSpan").Value)
                    xmlcell.RowSpan = Convert.ToInt32(actnode.Attributes("RowSpan").Value)
                    xmlcell.Colour = actnode.Attributes("Colour").Value
                    xmlcell.BgColour = actnode.Attributes("BgColour").Value
                    xmlcell.HorizontalAlignment = Convert.ToInt32(actnode.Attributes("HorizontalAlignment").Value)
                    xmlcell.FromSql = actnode.Attributes("FromSql").Value
                    If xmlcell.FromSql = "Y" Then
                        ' FromSql cells read the first row of the selected table, and an empty
                        ' table makes Rows(0) throw.
                        xmlcell.CellText = Convert.ToString(dt.Rows(0)(actnode.Attributes("CellText").Value))
                    Else
                        xmlcell.CellText = actnode.Attributes("CellText").Value
                    End If
                    xmlcell.CellPrefix = actnode.Attributes("CellPrefix").Value
                    Dim strPadding() As String = actnode.Attributes("Padding").Value.Split(",")
                    clsroundpadding.Left = Convert.ToInt32(strPadding(0))
                    clsroundpadding.Right = Convert.ToInt32(strPadding(1))
                    clsroundpadding.Top = Convert.ToInt32(strPadding(2))
                    clsroundpadding.Bottom = Convert.ToInt32(strPadding(3))
                    xmlcell.clsroundpadding = clsroundpadding
                    xmlcell.Border = Convert.ToDecimal(actnode.Attributes("Border").Value)
                    table.AddCell(CellDataCustomized(xmlcell, Font))
                Next
        End Select

        AddTable = table

    End Function
    ''' <summary>
    ''' Reads page and main-table settings into a CustomReportProperties. Margins, page size and
    ''' font come from the element with id 'document'. Column widths, dsTable and Loop come from the
    ''' Table element with id 'MainTable'.
    ''' </summary>
    Private Function XMLReportHeading(ByVal xmlfilepath As String) As CustomReportProperties
        Dim objReportProp As New CustomReportProperties
        Dim DocumentElem As XmlElement
        Dim MainTable As XmlElement
        Dim xml_doc As XmlDocument = New XmlDocument
        xml_doc.Load(xmlfilepath)
        DocumentElem = TryCast(xml_doc.SelectSingleNode("//document[@id='document']"), XmlElement)
        MainTable = TryCast(xml_doc.SelectSingleNode("//Table[@id='MainTable']"), XmlElement)
        ' Both elements must be found, or the returned object keeps its default values. The margin
        ' attributes must be integers, or Convert.ToInt32 throws.
        If DocumentElem IsNot Nothing AndAlso MainTable IsNot Nothing Then
            objReportProp.LeftMargin = Convert.ToInt32(DocumentElem.GetAttribute("LeftMargin"))
            objReportProp.RightMargin = Convert.ToInt32(DocumentElem.GetAttribute("RightMargin"))
            objReportProp.TopMargin = Convert.ToInt32(DocumentElem.GetAttribute("TopMargin"))
            objReportProp.BottomMargin = Convert.ToInt32(DocumentElem.GetAttribute("BottomMargin"))
            objReportProp.PageSize = DocumentElem.GetAttribute("PageSize")
            objReportProp.Font = DocumentElem.GetAttribute("Font")
            objReportProp.strColumnWidthsarray = MainTable.GetAttribute("ColumnWidths").Split(",")
            objReportProp.DSTable = (MainTable.GetAttribute("dsTable"))
            objReportProp.ISLoop = MainTable.GetAttribute("Loop")
        End If
        XMLReportHeading = objReportProp
    End Function
End Class
