Imports System.IO
Imports System.Net
Imports System.Threading
Imports System.Xml
Imports Xunit

''' <summary>
''' Starts the service with the README's start command on a port of its own, and stops it after.
''' </summary>
Public Class ServiceHost
    Implements IDisposable

    Public Const Port As Integer = 18089
    Public ReadOnly Root As String
    Public ReadOnly SiteRoot As String
    Private ReadOnly _Start As Process

    ''' <summary>
    ''' Climbs from the test's output folder to the first folder holding start.sh; the service's
    ''' site is its src folder. xUnit builds one ServiceHost for the whole ServiceTests class.
    ''' </summary>
    Public Sub New()
        Root = AppDomain.CurrentDomain.BaseDirectory
        Do Until File.Exists(Path.Combine(Root, "start.sh"))
            ' The trailing "/" is trimmed first, because GetDirectoryName of a path ending in a
            ' separator gives that same folder and the loop would not climb.
            Root = Path.GetDirectoryName(Root.TrimEnd("/"c))
        Loop
        SiteRoot = Path.Combine(Root, "src")
        ' UseShellExecute must be False for EnvironmentVariables to reach the process.
        Dim info As New ProcessStartInfo("sh", "start.sh") With {.WorkingDirectory = Root, .UseShellExecute = False}
        info.EnvironmentVariables("PORT") = Port.ToString()
        _Start = Process.Start(info)
        ' Polls GetVersion about once a second, ignoring failures while the service starts. Each
        ' Call_ may retry on its own, so the wait can run well past 120 seconds. A missing result
        ' element comes back as Nothing and also keeps the loop waiting.
        For i As Integer = 1 To 120
            Try
                If Call_("GetVersion", "") IsNot Nothing Then Exit Sub
            Catch ex As Exception
            End Try
            Thread.Sleep(1000)
        Next
        Throw New Exception("The service did not start.")
    End Sub

    ''' <summary>
    ''' Calls a web method with SOAP 1.1 and returns its result element. The Mono host may lose a
    ''' request that comes while the application restarts after a Web.config change (an empty
    ''' answer, a 502 or no answer at all); such a call is sent again.
    ''' </summary>
    Public Function Call_(ByVal method As String, ByVal args As String) As XmlElement
        ' The arguments go into the body as raw XML, so callers must pass values that are already
        ' escaped. The method element's namespace is the one the SOAPAction header repeats.
        Dim body As Byte() = Text.Encoding.UTF8.GetBytes(
            "<?xml version=""1.0"" encoding=""utf-8""?><soap:Envelope xmlns:soap=""http://schemas.xmlsoap.org/soap/envelope/""><soap:Body>" &
            "<" & method & " xmlns=""http://tempuri.org/"">" & args & "</" & method & "></soap:Body></soap:Envelope>")
        For attempt As Integer = 1 To 5
            Try
                ' A fresh request is made for every attempt, because an HttpWebRequest cannot be
                ' sent twice.
                Dim request As HttpWebRequest = CType(WebRequest.Create("http://127.0.0.1:" & Port & "/ReportExportService.asmx"), HttpWebRequest)
                request.Method = "POST"
                request.Timeout = 15000
                request.ContentType = "text/xml; charset=utf-8"
                request.Headers("SOAPAction") = """http://tempuri.org/" & method & """"
                Using stream As Stream = request.GetRequestStream()
                    stream.Write(body, 0, body.Length)
                End Using
                Using response As WebResponse = request.GetResponse(), reader As New StreamReader(response.GetResponseStream())
                    Dim text As String = reader.ReadToEnd()
                    ' An empty answer is not parsed; it falls through to the pause and another
                    ' attempt. GetElementsByTagName gives Nothing at index 0 when there is no
                    ' result element.
                    If text <> "" Then
                        Dim doc As New XmlDocument
                        doc.LoadXml(text)
                        Return CType(doc.GetElementsByTagName(method & "Result")(0), XmlElement)
                    End If
                End Using
            Catch ex As WebException When attempt < 5
            End Try
            Thread.Sleep(1000)
        Next
        Throw New Exception(method & " got no answer.")
    End Function

    ''' <summary>
    ''' Waits until the application that a recycle restarted answers again.
    ''' </summary>
    Public Sub AwaitRestart()
        ' The pause lets the restart begin before GetVersion, whose retries then cover the time
        ' until the application answers.
        Thread.Sleep(3000)
        Call_("GetVersion", "")
    End Sub

    Public Function LogFile() As String
        Return Path.Combine(SiteRoot, "HighriseReportingService", String.Format("{0:yyyy-MM-dd}", DateTime.Now) & " ReportingService.log")
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        ' Sends SIGTERM to the sh process running start.sh and waits for kill itself, then gives
        ' the script up to ten seconds to exit.
        Process.Start("kill", "-TERM " & _Start.Id).WaitForExit()
        _Start.WaitForExit(10000)
    End Sub
End Class

Public Class ServiceTests
    Implements IClassFixture(Of ServiceHost)
    Implements IDisposable

    ''' <summary>
    ''' The test module; its whole folder is deleted after each test.
    ''' </summary>
    Private Const ModuleId As Integer = 990
    Private ReadOnly _Host As ServiceHost
    Private ReadOnly _Reports As String

    ''' <summary>
    ''' xUnit makes a new instance per test, so these files are written before every test. They are
    ''' Sales.rpt in GUID folder 7 and in Reports itself, a zero-length Empty.rpt, and Outside.rpt
    ''' at the site root.
    ''' </summary>
    Public Sub New(ByVal host As ServiceHost)
        _Host = host
        _Reports = Path.Combine(host.SiteRoot, "Highrise_Report", ModuleId.ToString(), "Reports")
        Directory.CreateDirectory(Path.Combine(_Reports, "7"))
        File.WriteAllText(Path.Combine(_Reports, "7", "Sales.rpt"), "report")
        File.WriteAllText(Path.Combine(_Reports, "Sales.rpt"), "report")
        File.WriteAllText(Path.Combine(_Reports, "Empty.rpt"), "")
        File.WriteAllText(Path.Combine(host.SiteRoot, "Outside.rpt"), "report")
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Directory.Delete(Path.GetDirectoryName(_Reports), True)
        File.Delete(Path.Combine(_Host.SiteRoot, "Outside.rpt"))
    End Sub

    ''' <summary>
    ''' Exports a report of module 990 to a new file in its folder, or in the given one; returns
    ''' the result element and the text of the PDF written there, or Nothing when none was written.
    ''' </summary>
    Private Function Export(ByVal method As String, ByVal report As String, ByVal guid As Integer, ByRef pdfText As String, Optional ByVal folder As String = Nothing) As XmlElement
        ' By default the PDF goes to the module folder, the parent of Reports, under a random
        ' name, so no earlier file can be mistaken for the result.
        Dim target As String = Path.Combine(If(folder, Path.GetDirectoryName(_Reports)), Path.GetRandomFileName() & ".pdf")
        Dim result As XmlElement = _Host.Call_(method, "<strSaveToLocation>" & target & "</strSaveToLocation><strReportFileName>" & report &
            "</strReportFileName><Sel_Formula>{Sales.Region} = 'North'</Sel_Formula><strLetterFormatTemplate></strLetterFormatTemplate><intGUID>" & guid &
            "</intGUID><intModuleID>" & ModuleId & "</intModuleID>")
        pdfText = If(File.Exists(target), PdfReportTests.PdfText(File.ReadAllBytes(target)), Nothing)
        Return result
    End Function

    <Fact>
    Public Sub GetVersionAnswersTheVersion()
        Assert.Equal("31.00.00", _Host.Call_("GetVersion", "").InnerText)
    End Sub

    <Theory>
    <InlineData("AppPoolRecycle", "AppPoolClass : ")>
    <InlineData("AppPoolRecycleWithService", "AppPoolWithServiceClass : ")>
    Public Sub RecycleRunsTheScriptThatTouchesWebConfig(ByVal method As String, ByVal logPrefix As String)
        Dim webConfig As String = Path.Combine(_Host.SiteRoot, "Web.config")
        Dim before As DateTime = File.GetLastWriteTimeUtc(webConfig)
        ' The log may not exist yet. Only what is appended after this length is read below.
        Dim logLength As Long = If(File.Exists(_Host.LogFile()), New FileInfo(_Host.LogFile()).Length, 0)
        Assert.Equal("Success", _Host.Call_(method, "").InnerText)
        Dim log As String = File.ReadAllText(_Host.LogFile()).Substring(CInt(logLength))
        Assert.Contains(logPrefix & "Start Recycling", log)
        Assert.Contains("RecycleAppPoolWithService.bat", log)
        Assert.Contains(logPrefix & "End Recycling", log)
        Assert.DoesNotContain("Exception", log)
        ' Waits up to about ten seconds (50 × 200 ms) for Web.config's write time to move past its
        ' earlier value.
        For i As Integer = 1 To 50
            If File.GetLastWriteTimeUtc(webConfig) > before Then Exit For
            Thread.Sleep(200)
        Next
        Assert.True(File.GetLastWriteTimeUtc(webConfig) > before, "Web.config was not touched")
        ' Touching Web.config restarts the application, so the test waits for it before the next
        ' test runs.
        _Host.AwaitRestart()
    End Sub

    <Fact>
    Public Sub ExportReportToPDFTakesTheGuidFolderFirstAndRecyclesOnAReportItCannotLoad()
        Dim text As String = Nothing
        ' The ReportDocument used here writes the report path, the selection formula and each
        ' table's server and database into the PDF, which is what these asserts read.
        Assert.Equal("Success", Export("ExportReportToPDF", "Sales.rpt", 7, text).InnerText)
        Assert.Contains("Reports/7/Sales.rpt", text)
        Assert.Contains("{Sales.Region} = 'North'", text)
        Assert.Contains("server localhost, database HighriseReports", text)
        ' GUID 8 has no folder under Reports, so the report in Reports itself is used.
        Assert.Equal("Success", Export("ExportReportToPDF", "Sales.rpt", 8, text).InnerText)
        Assert.Contains("Reports/Sales.rpt", text)

        Assert.Equal("Report file not found.", Export("ExportReportToPDF", "Missing.rpt", 7, text).InnerText)
        Assert.Null(text)
        ' Outside.rpt exists and the ..\ path climbs three levels from Reports to it, yet the
        ' answer is the same as for a missing file.
        Assert.Equal("Report file not found.", Export("ExportReportToPDF", "..\..\..\Outside.rpt", 7, text).InnerText)
        ' A target under the temp folder is refused, and nothing is written.
        Assert.Equal("Save location is outside Highrise_Report.", Export("ExportReportToPDF", "Sales.rpt", 7, text, Path.GetTempPath()).InnerText)
        Assert.Null(text)

        Dim logLength As Long = New FileInfo(_Host.LogFile()).Length
        ' ReportDocument.Load throws for a zero-length file. The service then answers "Recycle",
        ' logs the failure and runs the same recycle as AppPoolRecycle.
        Assert.Equal("Recycle", Export("ExportReportToPDF", "Empty.rpt", 7, text).InnerText)
        Dim log As String = File.ReadAllText(_Host.LogFile()).Substring(CInt(logLength))
        Assert.Contains("Load report failed.", log)
        Assert.Contains("AppPoolClass : End Recycling", log)
        _Host.AwaitRestart()
    End Sub

    <Fact>
    Public Sub ExportReportToPDFWithServiceAnswersSuccessAndMessage()
        Dim text As String = Nothing
        ' This variant answers with IsSuccess and ClientMessage elements instead of a single
        ' string.
        Dim result As XmlElement = Export("ExportReportToPDFWithService", "Sales.rpt", 7, text)
        Assert.Equal("true", result("IsSuccess").InnerText)
        Assert.Equal("", result("ClientMessage").InnerText)
        Assert.Contains("Reports/7/Sales.rpt", text)

        result = Export("ExportReportToPDFWithService", "Missing.rpt", 7, text)
        ' A missing report still counts as a success, with the reason given in ClientMessage.
        Assert.Equal("true", result("IsSuccess").InnerText)
        Assert.Equal("Report file not found.", result("ClientMessage").InnerText)

        ' The site root is outside Highrise_Report, though inside the site, and is refused too.
        result = Export("ExportReportToPDFWithService", "Sales.rpt", 7, text, _Host.SiteRoot)
        Assert.Equal("Save location is outside Highrise_Report.", result("ClientMessage").InnerText)
        Assert.Null(text)

        result = Export("ExportReportToPDFWithService", "Empty.rpt", 7, text)
        ' A load failure gives IsSuccess false, with "Recycle" as its message.
        Assert.Equal("false", result("IsSuccess").InnerText)
        Assert.Equal("Recycle", result("ClientMessage").InnerText)
        _Host.AwaitRestart()
    End Sub
End Class
