Imports System.IO
Imports iTextSharp.text
Imports iTextSharp.text.pdf

''' <summary>
''' Base for the grouped and flat reports. The page, margins, stream and cell builder come from
''' ITextLetterBaseCustom; this class adds the header block, the blank row, the cells built from
''' the layout's attribute strings and a page footer with the page number.
''' </summary>
Public Class ITextLetterBase
    Inherits ITextLetterBaseCustom

    Public HeaderFontSize As Integer
    Public HeaderFontWeight As Integer

    Public Sub New(ByVal leftmargin As Integer, ByVal rightmargin As Integer, ByVal PageSize As String, ByVal ReportTitle As String, ByVal PageIndex As Integer, ByVal Font As String, ByVal HeaderFontSize As Integer, ByVal HeaderFontWeight As Integer, ByVal FooterFontSize As Integer, ByVal FooterFontWeight As Integer, ByVal Orientation As Integer)
        MyBase.New(leftmargin, rightmargin, 10, 10, PageSize, ReportTitle, PageIndex, Font, Orientation)
        Me.HeaderFontSize = HeaderFontSize
        Me.HeaderFontWeight = HeaderFontWeight
        fontFooter = FontFactory.GetFont(Font, FooterFontSize, FooterFontWeight)
    End Sub

    ''' <summary>
    ''' The document that GenerateLetterBase opened.
    ''' </summary>
    Public ReadOnly Property Document() As Document
        Get
            Return l1
        End Get
    End Property

    ''' <summary>
    ''' The stream the writer writes into; it holds the finished PDF once Document is closed.
    ''' </summary>
    Public Function Document_PDF_Stream() As MemoryStream
        Return PDFStream
    End Function

    ''' <summary>
    ''' The client logo when ClientLogoPath names a file, the report title in the header font, then
    ''' every field of every row of dtHeader on its own line, labelled by the heading of its column.
    ''' </summary>
    Public Function AddHeaderTable(ByVal dtHeader As DataTable, ByVal strcolumnHeadingArray As String(), ByVal ClientLogoPath As String) As PdfPTable
        Dim table As New PdfPTable(1)
        table.WidthPercentage = 100
        If File.Exists(ClientLogoPath) Then
            Dim logo As iTextSharp.text.Image = iTextSharp.text.Image.GetInstance(ClientLogoPath)
            logo.ScaleToFit(120, 60)
            Dim logoCell As New PdfPCell(logo)
            logoCell.Border = 0
            table.AddCell(logoCell)
        End If
        table.AddCell(BuildCell(ReportHeadingTitle, "", Element.ALIGN_CENTER, 1, "White", HeaderFontSize, HeaderFontWeight, "Black", 1, 0))
        For Each headerRow As DataRow In dtHeader.Rows
            For j As Integer = 0 To dtHeader.Columns.Count - 1
                Dim strLabel As String = If(j < strcolumnHeadingArray.Length, strcolumnHeadingArray(j) & ": ", "")
                table.AddCell(BuildCell(headerRow(j), strLabel, Element.ALIGN_LEFT, 1, "White", HeaderFontSize, 0, "Black", 1, 0))
            Next
        Next
        Return table
    End Function

    ''' <summary>
    ''' A blank row between the header block and the main table.
    ''' </summary>
    Public Function REBlock() As PdfPTable
        Dim table As New PdfPTable(1)
        table.WidthPercentage = 100
        table.AddCell(BuildCell(" ", "", Element.ALIGN_LEFT, 1, "White", HeaderFontSize, 0, "Black", 1, 0))
        Return table
    End Function

    Public Function CellDataCustomizedHeader(ByVal Heading As Object, ByVal Prefix As String, ByVal HorizontalAlignment As Integer, ByVal ColSpan As Integer, ByVal BgColour As String, ByVal FontSize As Integer, ByVal FontWeight As Integer, ByVal RowSpan As Integer, ByVal Colour As String) As PdfPCell
        Return BuildCell(Heading, Prefix, HorizontalAlignment, ColSpan, BgColour, FontSize, FontWeight, Colour, RowSpan, 1)
    End Function

    Public Overloads Function CellDataCustomized(ByVal Value As Object, ByVal Prefix As String, ByVal HorizontalAlignment As Integer, ByVal ColSpan As Integer, ByVal BgColour As String, ByVal FontSize As Integer, ByVal FontWeight As Integer, ByVal Colour As String, ByVal RowSpan As Integer) As PdfPCell
        Return BuildCell(Value, Prefix, HorizontalAlignment, ColSpan, BgColour, FontSize, FontWeight, Colour, RowSpan, 1)
    End Function

    Private Function BuildCell(ByVal Value As Object, ByVal Prefix As String, ByVal HorizontalAlignment As Integer, ByVal ColSpan As Integer, ByVal BgColour As String, ByVal FontSize As Integer, ByVal FontWeight As Integer, ByVal Colour As String, ByVal RowSpan As Integer, ByVal Border As Decimal) As PdfPCell
        Dim objxmlCell As New xmlCell
        objxmlCell.CellText = Convert.ToString(Value)
        objxmlCell.CellPrefix = Prefix
        objxmlCell.HorizontalAlignment = HorizontalAlignment
        objxmlCell.ColSpan = ColSpan
        objxmlCell.RowSpan = RowSpan
        objxmlCell.BgColour = BgColour
        objxmlCell.Colour = Colour
        objxmlCell.FontSize = FontSize
        objxmlCell.FontWeight = FontWeight
        objxmlCell.Border = Border
        objxmlCell.clsroundpadding = New clsround With {.Left = 2, .Right = 2, .Top = 2, .Bottom = 2}
        Return CellDataCustomized(objxmlCell, XMLFont)
    End Function

    ''' <summary>
    ''' Writes the page number in the footer font, centred in the bottom margin.
    ''' </summary>
    Public Overrides Sub OnEndPage(writer As PdfWriter, document As Document)
        MyBase.OnEndPage(writer, document)
        ColumnText.ShowTextAligned(writer.DirectContent, Element.ALIGN_CENTER, New Phrase("Page " & writer.PageNumber, fontFooter), (document.Left + document.Right) / 2, document.BottomMargin / 3, 0)
    End Sub
End Class
