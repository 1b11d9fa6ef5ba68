' Recycles an application pool by running RecycleAppPoolWithService.bat under credentials read
' from appSettings, and deletes old report files. Recycle and RecycleWithService follow the same
' steps. Each checks that its three keys exist, then passes the stored password through
' Base64.Base64Decode into a SecureString. It then maps the batch file against the current request
' and starts it as that user. The two differ only in which keys they read and what they log. Both
' need a live HttpContext and return an empty string whatever happens, so failures show up only in
' the Logger file.
Imports System.IO
Imports System.Security
Imports System.Security.Principal
Imports System.Web.Configuration
Imports System.Diagnostics
Imports System.Web.Hosting
Imports System.Security.Permissions

Public Class AppPool
#Region "DO NOT USE"
    ''' <summary>
    ''' Reads the RecycleServer* keys. Every failure, including a missing key, is caught below,
    ''' logged and turned into an empty string.
    ''' </summary>
    Public Function Recycle() As String

        Dim objLog As New Logger

        Try
            Dim objsecurestring As New SecureString

            ' A missing key throws here, so the key's name reaches the log through the Catch
            ' block.
            If IsNothing(Configuration.ConfigurationManager.AppSettings("RecycleServerUserName")) Then
                Throw New Exception("RecycleServerUserName Key Configuration Missing")
            End If

            If IsNothing(Configuration.ConfigurationManager.AppSettings("RecycleServerEncryptedPassword")) Then
                Throw New Exception("RecycleServerEncryptedPassword Key Configuration Missing")
            End If

            If IsNothing(Configuration.ConfigurationManager.AppSettings("RecycleServerDomainName")) Then
                Throw New Exception("RecycleServerDomainName Key Configuration Missing")
            End If

            Dim strRecycleServerUserName As String = Configuration.ConfigurationManager.AppSettings("RecycleServerUserName")
            Dim strRecycleServerPassword As String = Configuration.ConfigurationManager.AppSettings("RecycleServerEncryptedPassword")
            Dim strRecycleServerDomainName As String = Configuration.ConfigurationManager.AppSettings("RecycleServerDomainName")

            Dim strDecryptedPassword As String
            strDecryptedPassword = Base64.Base64Decode(strRecycleServerPassword)

            objLog.WriteToFile("AppPoolClass : RecycleServerUserName " & strRecycleServerUserName)
            objLog.WriteToFile("AppPoolClass : RecycleServerDomainName " & strRecycleServerDomainName)

            ' The credential overload of Process.Start takes the password only as a SecureString,
            ' so the decoded text is copied in one character at a time.
            For Each ch As Char In strDecryptedPassword
                objsecurestring.AppendChar(ch)
            Next

            objLog.WriteToFile("AppPoolClass : Start Recycling")
            'will run a bat file to recycle app pool
            Dim cmdPath As String = ""
            ' MapPath resolves the name against the current request's path. It needs
            ' Web.HttpContext.Current, so this method works only while handling a request.
            cmdPath = Web.HttpContext.Current.Request.MapPath("RecycleAppPoolWithService.bat")
            objLog.WriteToFile("Invoking : " & cmdPath)
            ' Dispose frees the Process handle straight away without waiting, so the batch file
            ' may still be running, or may later fail, after "End Recycling" is logged.
            Process.Start(cmdPath, strRecycleServerUserName, objsecurestring, strRecycleServerDomainName).Dispose()
            objLog.WriteToFile("AppPoolClass : End Recycling")

            Return ""
        Catch ex As Exception
            objLog.WriteToFile("AppPoolClass : Exception : " & ex.Message)
            Return ""
        End Try

    End Function
#End Region
    ''' <summary>
    ''' Deletes every file in Highrise_Report\&lt;ModuleId&gt;\&lt;FolderType&gt;\ under the
    ''' application root whose hour count from DateDiff is above 2. For example, a count of 3
    ''' deletes the file and a count of 2 keeps it. Nothing here catches errors: GetFiles throws if
    ''' the folder is absent. The method returns True whenever it finishes.
    ''' </summary>
    Public Shared Function RecycleFiles(ByVal ModuleId As Integer, ByVal FolderType As String) As Boolean

        Dim strReportFolderPath As String = HostingEnvironment.ApplicationPhysicalPath & "Highrise_Report\" & ModuleId & "\" & FolderType & "\"
        Dim objReportsFolder = New DirectoryInfo(strReportFolderPath)
        Dim iHours As Integer
        For Each FilesChild As FileInfo In objReportsFolder.GetFiles()
            ' Age is measured from CreationTime, not the last write, against local DateTime.Now.
            iHours = DateDiff("h", FilesChild.CreationTime, DateTime.Now)
            If iHours > 2 Then
                FilesChild.Delete()
            End If
        Next FilesChild
        Return True

    End Function
#Region "Using Procdump"
    ''' <summary>
    ''' Does the same as Recycle but with the ReportsUser* keys, and it does not log the user ID or
    ''' domain.
    ''' </summary>
    Public Function RecycleWithService() As String

        Dim objLog As New Logger

        Try
            Dim objsecurestring As New SecureString

            If IsNothing(Configuration.ConfigurationManager.AppSettings("ReportsUserID")) Then
                Throw New Exception("ReportsUserID Key Configuration Missing")
            End If

            If IsNothing(Configuration.ConfigurationManager.AppSettings("ReportsUserEncryptedPwd")) Then
                Throw New Exception("ReportsUserEncryptedPwd Key Configuration Missing")
            End If

            If IsNothing(Configuration.ConfigurationManager.AppSettings("ReportsUserDomainName")) Then
                Throw New Exception("ReportsUserDomainName Key Configuration Missing")
            End If

            Dim strReportsUserID As String = Configuration.ConfigurationManager.AppSettings("ReportsUserID")
            Dim strReportsUserEncryptedPwd As String = Configuration.ConfigurationManager.AppSettings("ReportsUserEncryptedPwd")
            Dim strReportsUserDomainName As String = Configuration.ConfigurationManager.AppSettings("ReportsUserDomainName")

            Dim strDecryptedPassword As String
            strDecryptedPassword = Base64.Base64Decode(strReportsUserEncryptedPwd)

            For Each ch As Char In strDecryptedPassword
                objsecurestring.AppendChar(ch)
            Next

            objLog.WriteToFile("AppPoolWithServiceClass : Start Recycling")
            'will run a bat file to recycle app pool
            Dim cmdPath As String = ""
            cmdPath = Web.HttpContext.Current.Request.MapPath("RecycleAppPoolWithService.bat")
            objLog.WriteToFile("InvokingWithService : " & cmdPath)
            ' As in Recycle, the process is started and its handle disposed without waiting for it
            ' to exit.
            Process.Start(cmdPath, strReportsUserID, objsecurestring, strReportsUserDomainName).Dispose()
            objLog.WriteToFile("AppPoolWithServiceClass : End Recycling")
            Return ""
        Catch ex As Exception
            objLog.WriteToFile("AppPoolWithServiceClass : Exception : " & ex.Message)
            Return ""
        End Try

    End Function
#End Region
End Class
