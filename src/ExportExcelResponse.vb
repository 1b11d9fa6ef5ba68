Imports Microsoft.VisualBasic
Imports System.Collections.Generic

''' <summary>
''' Return shape for an Excel export call: success flag, message text, produced file names, and
''' page, file and record counts.
''' </summary>
Public Class ExportExcelResponse
    Public Property IsSuccess As Boolean
    Public Property ClientMessage As String
    Public Property Result As String
    Public Property ExportExcelFileList As List(Of ExportExcelFileList)
    Public Property TotalPages As Integer
    Public Property TottalFileCount As Integer
    Public Property TotalRecordCount As Integer
    Public Property CurrentFileIndex As Integer
    Public Property PDFFileName As String
End Class
''' <summary>
''' Wraps a single exported file name as a list item.
''' </summary>
Public Class ExportExcelFileList
    Public Property FileName As String
End Class
