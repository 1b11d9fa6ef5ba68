' Stand-in for the Crystal Reports engine (CrystalDecisions.CrystalReports.Engine), a report
' renderer that is not to be had here. It does not render reports: Load takes any non-empty file
' as a report of one table, and Export writes a PDF through iTextSharp that names the report file,
' the record selection formula and the server and database each table was logged on with.
Imports System.IO
Imports CrystalDecisions.Shared
Imports iTextSharp.text
Imports iTextSharp.text.pdf

Namespace CrystalDecisions.CrystalReports.Engine
    Public Class ReportDocument
        Implements IDisposable
        Private _FileName As String
        Public Property RecordSelectionFormula As String = ""
        Public ReadOnly Property Database As New Database
        Public ReadOnly Property ExportOptions As New ExportOptions

        Public Sub Load(ByVal filename As String)
            If New FileInfo(filename).Length = 0 Then
                Throw New Exception("Load report failed. " & filename & " holds no report.")
            End If
            _FileName = filename
            Database.Tables.Add(New Table)
        End Sub

        Public Sub Export()
            Dim strTarget As String = DirectCast(ExportOptions.DestinationOptions, DiskFileDestinationOptions).DiskFileName
            Using fs As New FileStream(strTarget, FileMode.Create)
                Dim doc As New Document(PageSize.A4)
                PdfWriter.GetInstance(doc, fs)
                doc.Open()
                Dim font As Font = FontFactory.GetFont(FontFactory.HELVETICA, 8)
                doc.Add(New Paragraph("Report: " & _FileName, font))
                doc.Add(New Paragraph("Record selection formula: " & RecordSelectionFormula, font))
                For Each objTable As Table In Database.Tables
                    Dim objConn As ConnectionInfo = objTable.LogOnInfo.ConnectionInfo
                    doc.Add(New Paragraph("Table logged on to server " & objConn.ServerName & ", database " & objConn.DatabaseName, font))
                Next
                doc.Close()
            End Using
        End Sub

        Public Sub Refresh()
        End Sub

        Public Sub Close()
            _FileName = Nothing
            Database.Tables.Clear()
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            Close()
        End Sub
    End Class

    Public Class Database
        Public ReadOnly Property Tables As New Tables
    End Class

    Public Class Tables
        Inherits System.Collections.ObjectModel.Collection(Of Table)
    End Class

    Public Class Table
        Public ReadOnly Property LogOnInfo As New TableLogOnInfo

        Public Sub ApplyLogOnInfo(ByVal logOnInfo As TableLogOnInfo)
            Me.LogOnInfo.ConnectionInfo = logOnInfo.ConnectionInfo
        End Sub
    End Class
End Namespace
