''' <summary>
''' Describes one table cell as plain properties: spans, font size and weight, colours, alignment,
''' data type, text, prefix, a FromSql string, border width and a sum flag. Padding lives in a
''' separate clsround object with four integer sides, and neither class sets defaults.
''' </summary>
Public Class xmlCell
    Public Property ColSpan() As Integer
    Public Property RowSpan() As Integer
    Public Property FontSize() As Integer
    Public Property FontWeight() As Integer
    Public Property BgColour() As String
    Public Property Colour() As String
    Public Property HorizontalAlignment() As Integer
    Public Property DataType() As String
    Public Property CellText() As String
    Public Property CellPrefix() As String
    Public Property FromSql() As String
    Public Property Border() As Decimal
    Public Property ShowSum() As Integer
    Public Property clsroundpadding() As clsround
    Public Property SubTableIdId() As String
End Class

Public Class clsround
    Public Property Left() As Integer
    Public Property Right() As Integer
    Public Property Top() As Integer
    Public Property Bottom() As Integer
End Class
