Imports System.Collections.Generic
Imports System.Drawing
Imports System.IO
Imports System.Web
Imports System.Web.Hosting
Imports OfficeOpenXml
Imports Xunit

''' <summary>
''' Runs the report classes inside an ASP.NET application, as the application's pages call them.
''' The application's root is a new folder whose bin/ holds this test's assemblies.
''' </summary>
Public Class HostedCalls
    Inherits MarshalByRefObject

    ''' <summary>
    ''' Each call makes a new application root under the temp folder and copies the test's DLLs into
    ''' its bin, so ASP.NET can load HostedCalls and the report classes there. It returns a proxy to
    ''' a HostedCalls created inside that application's own app domain, hence MarshalByRefObject.
    ''' </summary>
    Public Shared Function Create(ByVal webConfig As String) As HostedCalls
        Dim root As String = Path.Combine(Path.GetTempPath(), Path.GetRandomFileName())
        Directory.CreateDirectory(Path.Combine(root, "bin"))
        For Each dll As String In Directory.GetFiles(AppDomain.CurrentDomain.BaseDirectory, "*.dll")
            File.Copy(dll, Path.Combine(root, "bin", Path.GetFileName(dll)))
        Next
        ' With Nothing, the application runs without a Web.config of its own.
        If webConfig IsNot Nothing Then File.WriteAllText(Path.Combine(root, "Web.config"), webConfig)
        Return CType(ApplicationHost.CreateApplicationHost(GetType(HostedCalls), "/", root), HostedCalls)
    End Function

    ''' <summary>
    ''' An infinite remoting lease keeps the proxy usable for as long as the shared Host lives
    ''' across tests.
    ''' </summary>
    Public Overrides Function InitializeLifetimeService() As Object
        Return Nothing
    End Function

    ''' <summary>
    ''' The expected paths in the ReportCall test append to this directly, relying on the separator
    ''' that ApplicationPhysicalPath ends with.
    ''' </summary>
    Public Function Root() As String
        Return HostingEnvironment.ApplicationPhysicalPath
    End Function

    ''' <summary>
    ''' Sets up a request for Default.aspx at the application's root.
    ''' </summary>
    Private Sub BeginRequest()
        HttpContext.Current = New HttpContext(New SimpleWorkerRequest("Default.aspx", "", New StringWriter()))
    End Sub

    Public Function CreateExcelDocument(ByVal ds As DataSet, ByVal FileName As String, ByVal ImageFile As String, ByVal ModuleId As Integer) As ArrayList
        Return CustomSpreadsheetService.CreateExcelDocument(ds, FileName, ImageFile, ModuleId)
    End Function

    Public Function ReportCall(ByVal ModuleIdentity As String, ByVal strReportName As String, ByVal intGUID As Integer) As String
        BeginRequest()
        Return Services.ReportCall(ModuleIdentity, strReportName, intGUID)
    End Function

    Public Function StylesheetLinks() As String()
        BeginRequest()
        Dim links As New List(Of ResourceURL)
        ' The ResourceFactory constructor fills links; each entry is flattened to "type rel href"
        ' for comparison.
        Dim factory As New ResourceFactory(links)
        Return links.Select(Function(l) l.ResourceType & " " & l.ResourceRel & " " & l.ResourceHref).ToArray()
    End Function

    Public Function RecycleFiles(ByVal ModuleId As Integer, ByVal FolderType As String) As Boolean
        Return AppPool.RecycleFiles(ModuleId, FolderType)
    End Function

    Public Function Encrypt(ByVal plain As String) As String
        Return New EncryptDecryptQueryString().Encrypt(plain)
    End Function

    Public Function Decrypt(ByVal cipher As String) As String
        Return New EncryptDecryptQueryString().Decrypt(cipher)
    End Function

    ''' <summary>
    ''' Logs "line 0" to "line (count - 1)" from as many threads as the pool gives, each through a
    ''' Logger of its own, as the web methods do.
    ''' </summary>
    Public Sub LogFromThreads(ByVal count As Integer)
        ' Every iteration makes its own Logger, so the concurrent writes to the same daily log
        ' come from separate instances.
        Threading.Tasks.Parallel.For(0, count, Sub(i) Call New Logger().WriteToFile("line " & i))
    End Sub
End Class

Public Class HostTests
    ''' <summary>
    ''' One application is shared by every test in this class, so files written into its root stay
    ''' there for later tests.
    ''' </summary>
    Private Shared ReadOnly Host As HostedCalls = HostedCalls.Create(Nothing)

    Private Shared Function WriteFile(ByVal relativePath As String) As String
        Dim full As String = Path.Combine(Host.Root(), relativePath)
        Directory.CreateDirectory(Path.GetDirectoryName(full))
        File.WriteAllText(full, "x")
        Return full
    End Function

    ''' <summary>
    ''' Tables(2) holds the rows and Tables(3) the columns to export. A column's SeqNo sets its
    ''' order, and Colwidth and DataFormat set its width and number format; Secret has no entry
    ''' there.
    ''' </summary>
    Private Shared Function ExcelData() As DataSet
        Dim ds As DataSet = PdfReportTests.HeaderData()
        Dim data As DataTable = ds.Tables.Add("Data")
        data.Columns.Add("Name")
        data.Columns.Add("Amount", GetType(Decimal))
        data.Columns.Add("Joined", GetType(DateTime))
        data.Columns.Add("Secret")
        data.Rows.Add("Ann", 1234.5D, New DateTime(2026, 4, 1), "hidden")
        data.Rows.Add("Bob", 20D, New DateTime(2026, 4, 2), "hidden")
        Dim columns As DataTable = ds.Tables.Add("Columns")
        For Each name As String In {"Column_Name", "SeqNo", "Datatype", "Colwidth", "DataFormat"}
            columns.Columns.Add(name)
        Next
        columns.Rows.Add("Amount", "1", "Money", "0", "0.00")
        columns.Rows.Add("Name", "2", "Text", "25", "")
        columns.Rows.Add("Joined", "3", "DateTime", "0", "dd/MM/yyyy")
        Return ds
    End Function

    <Fact>
    Public Sub CreateExcelDocumentWritesTheSheetUnderTheModule()
        Dim logo As String = Path.Combine(Host.Root(), "logo.png")
        Using bmp As New Bitmap(8, 8)
            bmp.Save(logo, Imaging.ImageFormat.Png)
        End Using
        Directory.CreateDirectory(Path.Combine(Host.Root(), "Highrise_Report", "4", "ExcelTemp"))
        Dim result As ArrayList = Host.CreateExcelDocument(ExcelData(), "Sales", logo, 4)
        ' On success the result is True and the file name with .xlsx added; the worksheet carries
        ' the same name.
        Assert.Equal(New Object() {True, "Sales.xlsx"}, result.ToArray())

        Using pck As New ExcelPackage(New FileInfo(Path.Combine(Host.Root(), "Highrise_Report", "4", "ExcelTemp", "Sales.xlsx")))
            Dim sheet As ExcelWorksheet = pck.Workbook.Worksheets("Sales.xlsx")
            Assert.NotNull(sheet.Drawings("logo"))
            ' The header fields sit one per row from A10, the column headings at row 12 and the
            ' data from row 13. A13 is the first row's Amount and C14 is the second row's date.
            Assert.Equal("Acme Builders", sheet.Cells("A10").Text)
            Assert.True(sheet.Cells("A10").Style.Font.Bold)
            Assert.Equal("April 2026", sheet.Cells("A11").Text)
            ' Tables(2)'s columns in Tables(3)'s order, Secret left out.
            Assert.Equal(New Object() {"Amount", "Name", "Joined"}, {sheet.Cells("A12").Value, sheet.Cells("B12").Value, sheet.Cells("C12").Value})
            Assert.Null(sheet.Cells("D12").Value)
            Assert.True(sheet.Cells("B12").Style.Font.Bold)
            Assert.Equal("0.00", sheet.Cells("A13").Style.Numberformat.Format)
            Assert.Equal(1234.5, CDbl(sheet.Cells("A13").Value))
            Assert.Equal("dd/MM/yyyy", sheet.Cells("C14").Style.Numberformat.Format)
            ' The third argument rounds both widths to one decimal place before comparing.
            Assert.Equal(25.0, sheet.Column(2).Width, 1)
            Assert.True(sheet.Cells("B13").Style.WrapText)
        End Using
        ' The export also logs the file name to the daily log under the application root.
        Assert.Contains("Account FileName : Sales.xlsx", File.ReadAllText(Path.Combine(Host.Root(), "HighriseReportingService", String.Format("{0:yyyy-MM-dd}", DateTime.Now) & " ReportingService.log")))
    End Sub

    <Fact>
    Public Sub CreateExcelDocumentAnswersFalseAndTheMessageOnFailure()
        Dim ds As DataSet = ExcelData()
        ' A spec row for a column that Tables(2) lacks makes the export fail. The result then has
        ' three entries: False, an empty file name and a message.
        ds.Tables(3).Rows.Add("Missing", "4", "Text", "0", "")
        Dim result As ArrayList = Host.CreateExcelDocument(ds, "Broken", Path.Combine(Host.Root(), "logo.png"), 4)
        Assert.Equal(3, result.Count)
        Assert.Equal(False, result(0))
        Assert.Equal("", result(1))
        Assert.NotEmpty(CStr(result(2)))
    End Sub

    <Fact>
    Public Sub ReportCallTakesTheGuidFolderFirstAndStaysUnderItsRoot()
        ' XML layouts resolve under the module's XML folder, trying the GUID's subfolder first.
        ' GUID 9 has no subfolder, so the plain XML folder is used.
        Dim guidXml As String = WriteFile("Highrise_Report/6/XML/3/Layout.xml")
        WriteFile("Highrise_Report/6/XML/Layout.xml")
        Assert.Equal(guidXml, Host.ReportCall("6", "Layout.xml", 3))
        Assert.Equal(Path.Combine(Host.Root(), "Highrise_Report", "6", "XML", "Layout.xml"), Host.ReportCall("6", "Layout.xml", 9))
        WriteFile("Layout.xml")
        ' A real file sits where the ..\ climb from the XML folder ends, at the application root.
        ' The answer is still empty, because only paths under the folder are returned.
        Assert.Equal("", Host.ReportCall("6", "..\..\..\Layout.xml", 9))

        ' Images resolve the same way under Images at the application root, whatever the module. A
        ' name found nowhere, such as Notes.txt, also gives the empty string.
        WriteFile("Images/3/Back.png")
        Assert.Equal(Host.Root() & "Images\3\Back.png", Host.ReportCall("6", "Back.png", 3))
        Assert.Equal(Host.Root() & "Images\Back.png", Host.ReportCall("6", "Back.png", 9))
        Assert.Equal("", Host.ReportCall("6", "..\..\Back.png", 9))
        Assert.Equal("", Host.ReportCall("6", "Notes.txt", 3))
    End Sub

    <Fact>
    Public Sub StylesheetLinksUseTheRequestsUrlOrTheDevHost()
        Assert.Equal({"text/css stylesheet http://127.0.0.1/Highrise/Resources/Style/Plugins/Header/bootstrap/bootstrap.min.css",
                      "text/css stylesheet http://127.0.0.1/Highrise/Resources/Style/Stylesheet/CSS/style.css"}, Host.StylesheetLinks())
        ' Setting Dev to True in Web.config swaps the request's host for a fixed development host
        ' and port.
        Dim dev As HostedCalls = HostedCalls.Create("<configuration><appSettings><add key=""Dev"" value=""True""/></appSettings></configuration>")
        Assert.StartsWith("text/css stylesheet http://devhost.example:85/Highrise/", dev.StylesheetLinks()(0))
    End Sub

    <Fact>
    Public Sub LoggerKeepsEveryLineOfThreadsThatLogAtOnce()
        ' A fresh application is used, so its log file holds only the lines written here.
        Dim site As HostedCalls = HostedCalls.Create(Nothing)
        site.LogFromThreads(200)
        Dim log As String() = File.ReadAllLines(Path.Combine(site.Root(), "HighriseReportingService", String.Format("{0:yyyy-MM-dd}", DateTime.Now) & " ReportingService.log"))
        Assert.Equal(200, log.Length)
        ' The text before " __ " is cut off; 200 distinct remainders across 200 lines show that
        ' each logged line is there exactly once.
        Assert.Equal(200, log.Select(Function(l) l.Substring(l.IndexOf(" __ "))).Distinct().Count())
    End Sub

    <Fact>
    Public Sub RecycleFilesDeletesFilesOverTwoHoursOld()
        Dim old As String = WriteFile("Highrise_Report/5/PDFTemp/old.pdf")
        ' Setting the time three hours back puts the old file over the two-hour age; the recent
        ' file must survive.
        File.SetLastWriteTime(old, DateTime.Now.AddHours(-3))
        Dim recent As String = WriteFile("Highrise_Report/5/PDFTemp/recent.pdf")
        Assert.True(Host.RecycleFiles(5, "PDFTemp"))
        Assert.False(File.Exists(old))
        Assert.True(File.Exists(recent))
    End Sub
End Class
