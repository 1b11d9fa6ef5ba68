Imports System.IO                  'Required for File I/O operations
Imports System.Web.Hosting


''' <summary>
''' Writes timestamped lines to one log file per day. Use GetInstance to share one object.
''' </summary>
Public Class Logger
    Public IsTrackActive As Boolean = False
    'Generating class instance
    Private Shared logInstance As Logger = Nothing
    'Creating static read only object to lock
    Private Shared ReadOnly padlock As New Object()
    'Method to create Logger class object if does not exists
    Public Shared Property GetInstance() As Logger

        Get
            ' The lock makes threads that arrive together get the same object. Only the first
            ' creates it.
            SyncLock padlock
                'Synchronous call to single object if multiple call reached
                'at same instance , so only first one will be executed
                If logInstance Is Nothing Then
                    logInstance = New Logger()
                End If
                Return logInstance
            End SyncLock
        End Get
        Set(ByVal value As Logger)
        End Set
    End Property
    'Method to write contents of a log file
    Public Sub WriteToFile(ByVal strContent As String)
        Dim strFilePath As String = HostingEnvironment.ApplicationPhysicalPath + "HighriseReportingService"
        ' The folder must exist before CreateText, or creating the file fails.
        If Not Directory.Exists(strFilePath) Then
            Directory.CreateDirectory(strFilePath)
        End If

        ' The file name holds only the date, so a new file starts each day.
        Dim strTxtFileName As String = System.Web.Hosting.HostingEnvironment.ApplicationPhysicalPath & "\" & "HighriseReportingService" & "\" & [String].Format("{0:yyyy-MM-dd}", DateTime.Now) & " ReportingService.log"

        Dim strTraceRecord As String = [String].Format("{0:yyyy-MM-dd HH:mm:ss} __ {1}", DateTime.Now, strContent)
        ' One writer at a time, whichever Logger object it comes through: the file allows one.
        SyncLock padlock
            If Not File.Exists(strTxtFileName) Then
                Using sw As StreamWriter = File.CreateText(strTxtFileName)
                    sw.WriteLine(strTraceRecord)
                End Using
            Else
                Using sw As StreamWriter = File.AppendText(strTxtFileName)
                    sw.WriteLine(strTraceRecord)
                End Using

            End If
        End SyncLock
    End Sub
End Class
