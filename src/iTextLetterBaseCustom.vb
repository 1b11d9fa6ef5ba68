' Sets up an iTextSharp PDF that is written into an in-memory stream, with page size, orientation
' and margins taken from constructor arguments. The constructor only creates and sizes the
' Document. GenerateLetterBase must then run before any content is added: it binds a PdfWriter to
' PDFStream, opens the document and registers the instance for page events. The page-event
' overrides only defer to the base helper. Two helpers build table cells: a plain borderless white
' one, and one styled entirely from an xmlCell's text, font, colours, alignment, spans and
' padding.
Imports Microsoft.VisualBasic
Imports System.Web
Imports System.Web.Security
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Web.UI.WebControls.WebControl
Imports System.Web.UI.HtmlControls
Imports System.Web.UI.WebControls.Image
Imports System.IO
Imports iTextSharp.text
Imports iTextSharp.text.pdf
Imports iTextSharp.text.html

''' <summary>
''' Inherits PdfPageEventHelper so the instance can be handed to the writer as its page-event
''' handler in GenerateLetterBase, and subclasses can override the start and end page callbacks.
''' </summary>
Public Class ITextLetterBaseCustom
    Inherits PdfPageEventHelper
    ''' <summary>
    ''' A bare line feed, not a carriage return plus line feed pair.
    ''' </summary>
    Protected Const NewLine As String = vbLf
    ''' <summary>
    ''' The document being built. The constructor assigns it only when Orientation is 1 or 2 and
    ''' DocSIZE matches one of the listed Case names. Any other combination leaves it Nothing when
    ''' SetMargins is called at the end of the constructor.
    ''' </summary>
    Protected l1 As iTextSharp.text.Document
    Protected fontTimes As BaseFont

    Protected footerTemplate As PdfTemplate
    ''' <summary>
    ''' Set by GenerateLetterBase to the writer's DirectContent, which is used for drawing at
    ''' absolute positions rather than in the flowing text.
    ''' </summary>
    Protected cb As PdfContentByte

    'Fonts
    Protected fontFooter, fontGeneralText, fontBoldText, fontCellHeader, fontLargeBoldText As iTextSharp.text.Font
    ''' <summary>
    ''' Created by GenerateLetterBase and tied to l1 and to whatever stream PDFStream held at that
    ''' moment.
    ''' </summary>
    Protected wr As iTextSharp.text.pdf.PdfWriter

    Private _PDFStream As New MemoryStream


    ''' <summary>
    ''' The writer captures this stream when GenerateLetterBase runs. Assigning a different stream
    ''' afterwards does not redirect output that has already been bound to the writer.
    ''' </summary>
    Public Property PDFStream() As MemoryStream
        Get
            Return _PDFStream
        End Get
        Set(ByVal value As MemoryStream)
            _PDFStream = value
        End Set
    End Property

    Public DocumentBytes As Byte()
    ''' <summary>
    ''' Margins are in PDF points (1/72 inch). These defaults are always overwritten by the
    ''' constructor's arguments.
    ''' </summary>
    Public DocLEFTMARGIN As Integer = 10
    Public DocRIGHTMARGIN As Integer = 10
    Public DocTOPMARGIN As Integer = 10
    Public DocBOTTOMMARGIN As Integer = 10
    ''' <summary>
    ''' Must equal one of the Case strings in the constructor, for example "A4" or "LETTER", for a
    ''' document to be created.
    ''' </summary>
    Public DocSIZE As String = "_11X17"
    Public ReportHeadingTitle As String = ""
    ''' <summary>
    ''' Holds the constructor's PageIndex argument unchanged.
    ''' </summary>
    Public FileIndex As Integer = 0
    Public XMLFont As String = "Arial"

    ''' <summary>
    ''' Orientation 1 uses the library's page rectangle as it is, and 2 uses its rotated form, with
    ''' width and height swapped. For example, "A4" gives 595 x 842 points with 1 and 842 x 595
    ''' points with 2.
    ''' </summary>
    Public Sub New(ByVal leftmargin As Integer, ByVal rightmargin As Integer, ByVal topmargin As Integer, ByVal botommargin As Integer, ByVal strDocSIZE As String, ByVal ReportTitle As String, ByVal PageIndex As Integer, ByVal Font As String, ByVal Orientation As Integer)
        DocLEFTMARGIN = leftmargin
        DocRIGHTMARGIN = rightmargin
        DocTOPMARGIN = topmargin
        DocBOTTOMMARGIN = botommargin
        DocSIZE = strDocSIZE
        ReportHeadingTitle = ReportTitle
        FileIndex = PageIndex
        XMLFont = Font
        ' Portrait branch: each name maps to the matching iTextSharp PageSize rectangle without
        ' rotation.
        If Orientation = 1 Then

            ' Matching is by exact string. A name outside this list falls through without creating
            ' a document.
            Select Case DocSIZE
                Case "_11X17" : l1 = New iTextSharp.text.Document(iTextSharp.text.PageSize._11X17)
                Case "A0" : l1 = New iTextSharp.text.Document(iTextSharp.text.PageSize.A0)
                Case "A1" : l1 = New iTextSharp.text.Document(iTextSharp.text.PageSize.A1)
                Case "A2" : l1 = New iTextSharp.text.Document(iTextSharp.text.PageSize.A2)
                Case "A3" : l1 = New iTextSharp.text.Document(iTextSharp.text.PageSize.A3)
                Case "A4" : l1 = New iTextSharp.text.Document(iTextSharp.text.PageSize.A4)
                Case "A5" : l1 = New iTextSharp.text.Document(iTextSharp.text.PageSize.A5)
                Case "A6" : l1 = New iTextSharp.text.Document(iTextSharp.text.PageSize.A6)
                Case "A7" : l1 = New iTextSharp.text.Document(iTextSharp.text.PageSize.A7)
                Case "A8" : l1 = New iTextSharp.text.Document(iTextSharp.text.PageSize.A8)
                Case "A9" : l1 = New iTextSharp.text.Document(iTextSharp.text.PageSize.A9)
                Case "A10" : l1 = New iTextSharp.text.Document(iTextSharp.text.PageSize.A10)
                Case "ARCH_A" : l1 = New iTextSharp.text.Document(iTextSharp.text.PageSize.ArchA)
                Case "ARCH_B" : l1 = New iTextSharp.text.Document(iTextSharp.text.PageSize.ArchB)
                Case "ARCH_C" : l1 = New iTextSharp.text.Document(iTextSharp.text.PageSize.ArchC)
                Case "ARCH_D" : l1 = New iTextSharp.text.Document(iTextSharp.text.PageSize.ArchD)
                Case "ARCH_E" : l1 = New iTextSharp.text.Document(iTextSharp.text.PageSize.ArchE)
                Case "B0" : l1 = New iTextSharp.text.Document(iTextSharp.text.PageSize.B0)
                Case "B1" : l1 = New iTextSharp.text.Document(iTextSharp.text.PageSize.B1)
                Case "B2" : l1 = New iTextSharp.text.Document(iTextSharp.text.PageSize.B2)
                Case "B3" : l1 = New iTextSharp.text.Document(iTextSharp.text.PageSize.B3)
                Case "B4" : l1 = New iTextSharp.text.Document(iTextSharp.text.PageSize.B4)
                Case "B5" : l1 = New iTextSharp.text.Document(iTextSharp.text.PageSize.B5)
                Case "B6" : l1 = New iTextSharp.text.Document(iTextSharp.text.PageSize.B6)
                Case "B7" : l1 = New iTextSharp.text.Document(iTextSharp.text.PageSize.B7)
                Case "B8" : l1 = New iTextSharp.text.Document(iTextSharp.text.PageSize.B8)
                Case "B9" : l1 = New iTextSharp.text.Document(iTextSharp.text.PageSize.B9)
                Case "B10" : l1 = New iTextSharp.text.Document(iTextSharp.text.PageSize.B10)
                Case "CROWN_OCTAVO" : l1 = New iTextSharp.text.Document(iTextSharp.text.PageSize.CrownOctavo)
                Case "CROWN_QUARTO" : l1 = New iTextSharp.text.Document(iTextSharp.text.PageSize.CrownQuarto)
                Case "DEMY_OCTAVO" : l1 = New iTextSharp.text.Document(iTextSharp.text.PageSize.DemyOctavo)
                Case "DEMY_QUARTO" : l1 = New iTextSharp.text.Document(iTextSharp.text.PageSize.DemyQuarto)
                Case "EXECUTIVE" : l1 = New iTextSharp.text.Document(iTextSharp.text.PageSize.EXECUTIVE)
                Case "FLSA" : l1 = New iTextSharp.text.Document(iTextSharp.text.PageSize.FLSA)
                Case "FLSE" : l1 = New iTextSharp.text.Document(iTextSharp.text.PageSize.FLSE)
                Case "HALFLETTER" : l1 = New iTextSharp.text.Document(iTextSharp.text.PageSize.HALFLETTER)
                Case "ID_1" : l1 = New iTextSharp.text.Document(iTextSharp.text.PageSize.Id1)
                Case "ID_2" : l1 = New iTextSharp.text.Document(iTextSharp.text.PageSize.Id2)
                Case "ID_3" : l1 = New iTextSharp.text.Document(iTextSharp.text.PageSize.Id3)
                Case "LARGE_CROWN_OCTAVO" : l1 = New iTextSharp.text.Document(iTextSharp.text.PageSize.LargeCrownOctavo)
                Case "LARGE_CROWN_QUARTO" : l1 = New iTextSharp.text.Document(iTextSharp.text.PageSize.LargeCrownQuarto)
                Case "LEDGER" : l1 = New iTextSharp.text.Document(iTextSharp.text.PageSize.LEDGER)
                Case "LEGAL" : l1 = New iTextSharp.text.Document(iTextSharp.text.PageSize.LEGAL)
                Case "LETTER" : l1 = New iTextSharp.text.Document(iTextSharp.text.PageSize.LETTER)
                Case "NOTE" : l1 = New iTextSharp.text.Document(iTextSharp.text.PageSize.NOTE)
                Case "PENGUIN_LARGE_PAPERBACK" : l1 = New iTextSharp.text.Document(iTextSharp.text.PageSize.PenguinLargePaperback)
                Case "PENGUIN_SMALL_PAPERBACK" : l1 = New iTextSharp.text.Document(iTextSharp.text.PageSize.PenguinSmallPaperback)
                Case "POSTCARD" : l1 = New iTextSharp.text.Document(iTextSharp.text.PageSize.POSTCARD)
                Case "ROYAL_OCTAVO" : l1 = New iTextSharp.text.Document(iTextSharp.text.PageSize.RoyalOctavo)
                Case "ROYAL_QUARTO" : l1 = New iTextSharp.text.Document(iTextSharp.text.PageSize.RoyalQuarto)
                Case "SMALL_PAPERBACK" : l1 = New iTextSharp.text.Document(iTextSharp.text.PageSize.SmallPaperback)
                Case "TABLOID" : l1 = New iTextSharp.text.Document(iTextSharp.text.PageSize.TABLOID)
            End Select
        End If
        ' Same name table as above, but each rectangle goes through Rotate, giving the landscape
        ' form of the size.
        If Orientation = 2 Then
            Select Case DocSIZE
                Case "_11X17" : l1 = New iTextSharp.text.Document(iTextSharp.text.PageSize._11X17.Rotate)
                Case "A0" : l1 = New iTextSharp.text.Document(iTextSharp.text.PageSize.A0.Rotate)
                Case "A1" : l1 = New iTextSharp.text.Document(iTextSharp.text.PageSize.A1.Rotate)
                Case "A2" : l1 = New iTextSharp.text.Document(iTextSharp.text.PageSize.A2.Rotate)
                Case "A3" : l1 = New iTextSharp.text.Document(iTextSharp.text.PageSize.A3.Rotate)
                Case "A4" : l1 = New iTextSharp.text.Document(iTextSharp.text.PageSize.A4.Rotate)
                Case "A5" : l1 = New iTextSharp.text.Document(iTextSharp.text.PageSize.A5.Rotate)
                Case "A6" : l1 = New iTextSharp.text.Document(iTextSharp.text.PageSize.A6.Rotate)
                Case "A7" : l1 = New iTextSharp.text.Document(iTextSharp.text.PageSize.A7.Rotate)
                Case "A8" : l1 = New iTextSharp.text.Document(iTextSharp.text.PageSize.A8.Rotate)
                Case "A9" : l1 = New iTextSharp.text.Document(iTextSharp.text.PageSize.A9.Rotate)
                Case "A10" : l1 = New iTextSharp.text.Document(iTextSharp.text.PageSize.A10.Rotate)
                Case "ARCH_A" : l1 = New iTextSharp.text.Document(iTextSharp.text.PageSize.ArchA.Rotate)
                Case "ARCH_B" : l1 = New iTextSharp.text.Document(iTextSharp.text.PageSize.ArchB.Rotate)
                Case "ARCH_C" : l1 = New iTextSharp.text.Document(iTextSharp.text.PageSize.ArchC.Rotate)
                Case "ARCH_D" : l1 = New iTextSharp.text.Document(iTextSharp.text.PageSize.ArchD.Rotate)
                Case "ARCH_E" : l1 = New iTextSharp.text.Document(iTextSharp.text.PageSize.ArchE.Rotate)
                Case "B0" : l1 = New iTextSharp.text.Document(iTextSharp.text.PageSize.B0.Rotate)
                Case "B1" : l1 = New iTextSharp.text.Document(iTextSharp.text.PageSize.B1.Rotate)
                Case "B2" : l1 = New iTextSharp.text.Document(iTextSharp.text.PageSize.B2.Rotate)
                Case "B3" : l1 = New iTextSharp.text.Document(iTextSharp.text.PageSize.B3.Rotate)
                Case "B4" : l1 = New iTextSharp.text.Document(iTextSharp.text.PageSize.B4.Rotate)
                Case "B5" : l1 = New iTextSharp.text.Document(iTextSharp.text.PageSize.B5.Rotate)
                Case "B6" : l1 = New iTextSharp.text.Document(iTextSharp.text.PageSize.B6.Rotate)
                Case "B7" : l1 = New iTextSharp.text.Document(iTextSharp.text.PageSize.B7.Rotate)
                Case "B8" : l1 = New iTextSharp.text.Document(iTextSharp.text.PageSize.B8.Rotate)
                Case "B9" : l1 = New iTextSharp.text.Document(iTextSharp.text.PageSize.B9.Rotate)
                Case "B10" : l1 = New iTextSharp.text.Document(iTextSharp.text.PageSize.B10.Rotate)
                Case "CROWN_OCTAVO" : l1 = New iTextSharp.text.Document(iTextSharp.text.PageSize.CrownOctavo.Rotate)
                Case "CROWN_QUARTO" : l1 = New iTextSharp.text.Document(iTextSharp.text.PageSize.CrownQuarto.Rotate)
                Case "DEMY_OCTAVO" : l1 = New iTextSharp.text.Document(iTextSharp.text.PageSize.DemyOctavo.Rotate)
                Case "DEMY_QUARTO" : l1 = New iTextSharp.text.Document(iTextSharp.text.PageSize.DemyQuarto.Rotate)
                Case "EXECUTIVE" : l1 = New iTextSharp.text.Document(iTextSharp.text.PageSize.EXECUTIVE.Rotate)
                Case "FLSA" : l1 = New iTextSharp.text.Document(iTextSharp.text.PageSize.FLSA.Rotate)
                Case "FLSE" : l1 = New iTextSharp.text.Document(iTextSharp.text.PageSize.FLSE.Rotate)
                Case "HALFLETTER" : l1 = New iTextSharp.text.Document(iTextSharp.text.PageSize.HALFLETTER.Rotate)
                Case "ID_1" : l1 = New iTextSharp.text.Document(iTextSharp.text.PageSize.Id1.Rotate)
                Case "ID_2" : l1 = New iTextSharp.text.Document(iTextSharp.text.PageSize.Id2.Rotate)
                Case "ID_3" : l1 = New iTextSharp.text.Document(iTextSharp.text.PageSize.Id3.Rotate)
                Case "LARGE_CROWN_OCTAVO" : l1 = New iTextSharp.text.Document(iTextSharp.text.PageSize.LargeCrownOctavo.Rotate)
                Case "LARGE_CROWN_QUARTO" : l1 = New iTextSharp.text.Document(iTextSharp.text.PageSize.LargeCrownQuarto.Rotate)
                Case "LEDGER" : l1 = New iTextSharp.text.Document(iTextSharp.text.PageSize.LEDGER.Rotate)
                Case "LEGAL" : l1 = New iTextSharp.text.Document(iTextSharp.text.PageSize.LEGAL.Rotate)
                Case "LETTER" : l1 = New iTextSharp.text.Document(iTextSharp.text.PageSize.LETTER.Rotate)
                Case "NOTE" : l1 = New iTextSharp.text.Document(iTextSharp.text.PageSize.NOTE.Rotate)
                Case "PENGUIN_LARGE_PAPERBACK" : l1 = New iTextSharp.text.Document(iTextSharp.text.PageSize.PenguinLargePaperback.Rotate)
                Case "PENGUIN_SMALL_PAPERBACK" : l1 = New iTextSharp.text.Document(iTextSharp.text.PageSize.PenguinSmallPaperback.Rotate)
                Case "POSTCARD" : l1 = New iTextSharp.text.Document(iTextSharp.text.PageSize.POSTCARD.Rotate)
                Case "ROYAL_OCTAVO" : l1 = New iTextSharp.text.Document(iTextSharp.text.PageSize.RoyalOctavo.Rotate)
                Case "ROYAL_QUARTO" : l1 = New iTextSharp.text.Document(iTextSharp.text.PageSize.RoyalQuarto.Rotate)
                Case "SMALL_PAPERBACK" : l1 = New iTextSharp.text.Document(iTextSharp.text.PageSize.SmallPaperback.Rotate)
                Case "TABLOID" : l1 = New iTextSharp.text.Document(iTextSharp.text.PageSize.TABLOID.Rotate)
            End Select
        End If
        ' Applied before Open, so these margins govern the first page as well as later ones.
        l1.SetMargins(DocLEFTMARGIN, DocRIGHTMARGIN, DocTOPMARGIN, DocBOTTOMMARGIN)
        ' Each instance gets a fresh stream here, replacing the one created by the field
        ' initializer.
        PDFStream = New MemoryStream
    End Sub

    ''' <summary>
    ''' Call once, after construction and before adding content. The writer must exist before Open
    ''' so that opening writes the PDF header into PDFStream.
    ''' </summary>
    Public Sub GenerateLetterBase()
        wr = PdfWriter.GetInstance(l1, PDFStream)
        l1.Open()
        ' DirectContent is read from the writer only after it has been attached to the document.
        cb = wr.DirectContent
        ' From here on the writer raises OnStartPage and OnEndPage on this instance.
        wr.PageEvent = Me
        ' Re-applies the left and right margins while keeping the current top and bottom. Because
        ' the document is already open, the values take effect from the next new page.
        l1.SetMargins(DocLEFTMARGIN, DocRIGHTMARGIN, l1.TopMargin, l1.BottomMargin) ' (leftMargin, rightMargin, topMargin, bottomMargin)
    End Sub

    ''' <summary>
    ''' Adds nothing beyond the base behaviour. Subclasses can override it to draw page headers.
    ''' </summary>
    Public Overrides Sub OnStartPage(writer As PdfWriter, document As Document)
        MyBase.OnStartPage(writer, document)
    End Sub

    ''' <summary>
    ''' Produces a single white cell in fontGeneralText. Setting Border to 0 removes all four sides,
    ''' so adjacent cells built this way show no grid lines.
    ''' </summary>
    Public Function CellDataNoBorder(ByVal text As String) As PdfPCell


        Dim paragraph As New Paragraph(text, fontGeneralText)
        Dim cell As New PdfPCell(paragraph)
        cell.Border = 0
        cell.BackgroundColor = BaseColor.WHITE
        Return cell
    End Function

    ''' <summary>
    ''' Only defers to the base implementation. Footer drawing would have to be added in an override
    ''' of this method.
    ''' </summary>
    Public Overrides Sub OnEndPage(writer As PdfWriter, document As Document)
        MyBase.OnEndPage(writer, document)

    End Sub

    ''' <summary>
    ''' Everything about the cell comes from objxmlCell, except the font family, which is passed in
    ''' by name and looked up through FontFactory. CellPrefix is placed directly before CellText, so
    ''' a prefix "$" and text "12" display as "$12".
    ''' </summary>
    Public Function CellDataCustomized(ByVal objxmlCell As xmlCell, ByVal Font As String) As PdfPCell

        ' Colour strings go through ColorTranslator.FromHtml, which accepts "#RRGGBB" or a named
        ' colour, so Colour "#FF0000" gives red text. FontSize and FontWeight are passed straight
        ' through as the iTextSharp size and style values.
        Dim cell As New PdfPCell(New Phrase(New Chunk(objxmlCell.CellPrefix + objxmlCell.CellText, FontFactory.GetFont(Font, objxmlCell.FontSize, objxmlCell.FontWeight, New BaseColor(System.Drawing.ColorTranslator.FromHtml(objxmlCell.Colour))))))
        ' BgColour is parsed the same way as the text colour. For example, "#FFFFFF" gives a white
        ' cell background.
        cell.BackgroundColor = New BaseColor(System.Drawing.ColorTranslator.FromHtml(objxmlCell.BgColour))
        ' HorizontalAlignment is assigned as a raw iTextSharp Element alignment constant, so
        ' objxmlCell must hold values such as ALIGN_LEFT or ALIGN_CENTER.
        cell.HorizontalAlignment = objxmlCell.HorizontalAlignment
        ' Vertical alignment is fixed at middle for every cell, whatever objxmlCell contains.
        cell.VerticalAlignment = iTextSharp.text.Element.ALIGN_MIDDLE
        ' A ColSpan of 2 makes the cell take two table columns, so the row needs one fewer cell to
        ' complete.
        cell.Colspan = objxmlCell.ColSpan
        cell.Rowspan = objxmlCell.RowSpan
        ' Padding is copied side by side from the cell's padding object, in points.
        cell.PaddingLeft = objxmlCell.clsroundpadding.Left
        cell.PaddingRight = objxmlCell.clsroundpadding.Right
        cell.PaddingTop = objxmlCell.clsroundpadding.Top
        cell.PaddingBottom = objxmlCell.clsroundpadding.Bottom
        ' Only a Border value of 0 changes anything: it removes every side. Any other value leaves
        ' PdfPCell's default full box border, rather than choosing particular sides.
        If objxmlCell.Border = 0 Then
            cell.Border = 0
        End If
        Return cell
    End Function
End Class
