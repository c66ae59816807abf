' Builds a diagnostic page about the running environment and renders it as HTML.
' EnvironmentInformation collects the component's assembly identity, the configured log targets,
' optional live tests of each target, the hosting trust level, the request's user and the license
' state into an XML document. InfoPageXmlToHtml reads the posted form to decide which target tests
' to run, then passes the XML to PageInfoAsHtml, which walks it recursively through
' PageInfoXmlToText. Each test method writes its pass or fail text as child elements of the
' element it is handed, so results appear under their own target. Attributes set while building
' (hideHeader, class, groupName, name, checked) control how the renderer draws headers, checkboxes
' and groups.
Imports System.IO
Imports System.Reflection
Imports System.Security
Imports System.Security.Permissions
Imports System.Configuration
Imports System.Text
Imports System.Web
Imports System.Web.UI
Imports System.Web.UI.HtmlControls
Imports System.Data.SqlClient
Imports System.Xml
Imports System.Net

''' <summary>
''' Internal Class to hold methods that will display the Information Page
''' </summary>
Friend NotInheritable Class InfoPage

#Region "Private And Viewstate Variables"

    ''' <summary>
    ''' Numbered access kinds, with Read as 1 and Write as 2.
    ''' </summary>
    Private Enum FileAccessType
        Read = 1
        Write = 2
    End Enum

#End Region

#Region "Constructor(s)"

    ''' <summary>
    ''' The class holds no fields, so an instance carries no state between calls.
    ''' </summary>
    Friend Sub New()
        'None Required
    End Sub

#End Region

#Region "Internal Methods"

    '''-----------------------------------------------------------------------------
    ''' Function	: AssemblyInformation
    ''' 
    '''-----------------------------------------------------------------------------
    ''' <summary>
    ''' Gets the key-value pairs of information in an assembly's full name.
    ''' The assembly full name contains comma separated sections one of which cannot
    ''' be used to identify anything as it contains a cultural code (e.g.)
    ''' Culture=neutral.
    ''' </summary>
    ''' <param name="assemblyFullName">
    ''' The full name of an assembly
    ''' </param>
    '''-----------------------------------------------------------------------------
    Private Shared Function AssemblyInformation(ByVal assemblyFullName As String) As Specialized.NameValueCollection
        Dim results As New Collections.Specialized.NameValueCollection
        Dim fields As String() = assemblyFullName.Split(","c)
        Dim field As String
        Dim keyValues As String()
        For Each field In fields
            keyValues = field.Split("="c)
            ' A section without '=' is stored as the assembly name. In a full name this is the
            ' leading section.
            If keyValues.Length = 1 Then
                results.Add("AssemblyName", keyValues(0))
            Else
                ' Only the key is trimmed. A repeated key is added under the same name, and
                ' reading that name then returns the values joined by commas.
                results.Add(keyValues(0).Trim(" "c), keyValues(1))
            End If
        Next
        Return results
    End Function

    '''-----------------------------------------------------------------------------
    ''' <summary>
    ''' Tests if the application config file has a valid connection to a database.
    ''' </summary>
    '''-----------------------------------------------------------------------------
    Private Shared Function HasDataConnection() As String
        ' When no connection string has the configured name, dataCon is Nothing. Reading its
        ' ConnectionString then raises NullReferenceException, which the outer handler turns into
        ' the failure text.
        Dim dataCon As ConnectionStringSettings = ConfigurationManager.ConnectionStrings(LogSettings.ConnectionStringName)
        Dim results As String = String.Empty
        ' An empty return means the connection opened. Any caught failure returns the localized
        ' failure text with the exception message in {0}, which the caller treats as a failed
        ' connection.
        Try
            Using sqlConn As New SqlConnection(dataCon.ConnectionString)
                Try
                    sqlConn.Open()
                Catch exOper As InvalidOperationException
                    results = RSManager.GetInfoPageResource("PageInfoAccessTestFailed").Replace("{0}", exOper.Message)
                Catch exArg As ArgumentException
                    results = RSManager.GetInfoPageResource("PageInfoAccessTestFailed").Replace("{0}", exArg.Message)
                Catch exSql As SqlException
                    results = RSManager.GetInfoPageResource("PageInfoAccessTestFailed").Replace("{0}", exSql.Message)
                Catch exNull As NullReferenceException
                    results = RSManager.GetInfoPageResource("PageInfoAccessTestFailed").Replace("{0}", exNull.Message)
                Finally
                    ' The connection is closed here only if Open succeeded. The Using block
                    ' disposes it on every path.
                    If sqlConn.State = ConnectionState.Open Then
                        sqlConn.Close()
                    End If
                End Try
            End Using
        Catch exNRef As NullReferenceException
            results = RSManager.GetInfoPageResource("PageInfoAccessTestFailed").Replace("{0}", exNRef.Message)
        End Try
        Return results
    End Function

    '''-----------------------------------------------------------------------------
    ''' 
    ''' <summary>
    ''' Gets the assembly reference for the current component
    ''' </summary>
    ''' <returns>
    ''' Returns the current assembly reference, or NULL in the case of insufficient permissions
    ''' to read this information.
    ''' </returns>
    '''-----------------------------------------------------------------------------
    Private Function CurrentAssembly() As Assembly
        ' Returns Nothing when the security check refuses access to the assembly.
        ' EnvironmentInformation then leaves the assembly header without children.
        Dim results As Assembly = Nothing
        Try
            results = Assembly.GetAssembly(GetType(InfoPage))
        Catch exSec As SecurityException
            'can't get extended assembly data
            results = Nothing
        End Try
        Return results
    End Function

    '''-----------------------------------------------------------------------------
    ''' <summary>
    ''' Test the ability to carry out memory log operations.
    ''' </summary>
    '''-----------------------------------------------------------------------------
    Private Shared Sub TestMemoryLog(ByVal parent As XmlElement)
        Dim readResult As String = RSManager.GetInfoPageResource("PageInfoCouldNotBeDetermined")
        Dim assignedResult As String = RSManager.GetInfoPageResource("PageInfoCouldNotBeDetermined")
        Dim testExecutionTime As Date
        ' Wraps a single test entry in a list because LogToMemoryXml takes a list of queued
        ' details.
        Dim testMessages As New List(Of LogQueDetails)
        testExecutionTime = Now()
        ' The test entry is an Information event with code 3005, carrying the localized test
        ' message.
        testMessages.Add(EventLogger.ExtendedProviderDetails(RSManager.GetInfoPageResource("PageInfoTestMessage"), 3005, EventLogTypes.Information))
        Try
            ' The 5 is passed to the memory logger unchanged as its second argument.
            EventLogger.LogToMemoryXml(testMessages, 5)
            ' Reports the elapsed whole milliseconds since testExecutionTime. CInt rounds the
            ' value, so 12.6 ms is reported as 13.
            assignedResult = RSManager.GetInfoPageResource("PageInfoAccessTestPassed").Replace("{0}", CInt(Now.Subtract(testExecutionTime).TotalMilliseconds))
        Catch exArgNull As ArgumentNullException
            assignedResult = RSManager.GetInfoPageResource("PageInfoAccessTestFailed").Replace("{0}", exArgNull.Message)
        Catch exArgOufRange As ArgumentOutOfRangeException
            assignedResult = RSManager.GetInfoPageResource("PageInfoAccessTestFailed").Replace("{0}", exArgOufRange.Message)
        Catch exArg As ArgumentException
            assignedResult = RSManager.GetInfoPageResource("PageInfoAccessTestFailed").Replace("{0}", exArg.Message)
        End Try
        testExecutionTime = Now()
        Dim memoryCacheKey As String = My.Resources.EventXmlMemoryCacheName
        ' The read test only checks that the cache holds an entry under the memory cache key. The
        ' count placed in {1} is fixed at 1 and is not counted from the entry.
        If HttpRuntime.Cache(memoryCacheKey) IsNot Nothing Then
            readResult = RSManager.GetInfoPageResource("PageInfoSelectTestPassed").Replace("{0}", CInt(Now.Subtract(testExecutionTime).TotalMilliseconds)).Replace("{1}", 1)
        Else
            readResult = RSManager.GetInfoPageResource("PageInfoMemoryAccessTestFailed")
        End If
        ' Both results are written on every path, under the element created by
        ' EnvironmentInformation for the memory target.
        XmlUtilities.SetElementValue(parent, "PageInfoLogToMemoryTestRead", readResult)
        XmlUtilities.SetElementValue(parent, "PageInfoLogToMemoryTestWrite", assignedResult)
    End Sub

    '''-----------------------------------------------------------------------------
    ''' <summary>
    ''' Test the ability to carry out all file log operations.
    ''' </summary>
    '''-----------------------------------------------------------------------------
    Private Shared Sub FileLogTest(ByVal parent As XmlElement)
        ' The directory comes from the configured log directory path. Its FullName is used for the
        ' write test file.
        Dim dirInfo As New DirectoryInfo(Helper.PathInfo(PathInfoTypes.Logdirectory))
        Dim readResult As String = RSManager.GetInfoPageResource("PageInfoCouldNotBeDetermined")
        Dim writeResult As String = RSManager.GetInfoPageResource("PageInfoCouldNotBeDetermined")
        Dim testExecutionTime As Date = Now()
        Try
            ' The window runs from 100 years ago up to now, so the count covers events stamped
            ' anywhere in that range.
            Dim fromDate As DateTime = Now.AddYears(-100)
            Dim tillDate As DateTime = Now()
            Dim errorInformation As InformationMessage = Nothing
            Dim retrievedEvents As List(Of BasicEventInformation) = EventCollection.GetBasicInformationFromXmlFile(fromDate, tillDate, errorInformation)
            ' {0} holds the elapsed read milliseconds and {1} holds the number of events returned.
            readResult = RSManager.GetInfoPageResource("PageInfoSelectTestPassed").Replace("{0}", CInt(Now.Subtract(testExecutionTime).TotalMilliseconds)).Replace("{1}", retrievedEvents.Count)
            Dim logFileInfo As New FileInfo(Helper.PathInfo(PathInfoTypes.LogFile))
            If logFileInfo.Exists Then
                Dim xmlLogData As New XmlDocument
                ' With XmlResolver set to Nothing, the loader does not fetch external resources
                ' such as DTDs named in the file.
                xmlLogData.XmlResolver = Nothing
                Try
                    ' A log file that is not valid XML is ignored here and does not change
                    ' readResult.
                    xmlLogData.Load(logFileInfo.FullName)
                Catch exXml As XmlException
                    'file content is not valid xml
                End Try
            End If
        Catch exSec As SecurityException
            readResult = RSManager.GetInfoPageResource("PageInfoAccessTestFailed").Replace("{0}", exSec.Message)
            ' A failed read jumps straight to WriteResults. The write test is then not attempted,
            ' and writeResult keeps the "could not be determined" text.
            GoTo WriteResults
        Catch exUnAuth As UnauthorizedAccessException
            readResult = RSManager.GetInfoPageResource("PageInfoAccessTestFailed").Replace("{0}", exUnAuth.Message)
            GoTo WriteResults
        End Try
        Try
            testExecutionTime = Now()
            ' Writes the current UTC time to testwrite.xml in the log directory. The file only
            ' exists to show that the directory accepts writes, and it is deleted after timing.
            Using testWriter As New System.IO.StreamWriter(dirInfo.FullName & "\testwrite.xml")
                testWriter.Write(DateTime.UtcNow.ToString(LogSettings.DefaultCulture))
                testWriter.Close()
            End Using
            ' The reported time covers creating and writing the file. The delete runs after this
            ' measurement.
            writeResult = RSManager.GetInfoPageResource("PageInfoAccessTestPassed").Replace("{0}", CInt(Now.Subtract(testExecutionTime).TotalMilliseconds))
            Dim logFileInfo As New FileInfo(dirInfo.FullName & "\testwrite.xml")
            If logFileInfo.Exists Then
                ' Removes the probe file so that repeated tests leave nothing behind in the log
                ' directory.
                logFileInfo.Delete()
            End If
        Catch exSec As SecurityException
            writeResult = RSManager.GetInfoPageResource("PageInfoAccessTestFailed").Replace("{0}", exSec.Message)
        Catch exUnAuth As UnauthorizedAccessException
            writeResult = RSManager.GetInfoPageResource("PageInfoAccessTestFailed").Replace("{0}", exUnAuth.Message)
        End Try
' Both the read and write outcomes are written to parent here on every path that reaches the
' label.
WriteResults:
        XmlUtilities.SetElementValue(parent, "PageInfoLogToXmlTestRead", readResult)
        XmlUtilities.SetElementValue(parent, "PageInfoLogToXmlTestWrite", writeResult)
    End Sub

    '''-----------------------------------------------------------------------------
    ''' <summary>
    ''' Sends a test email to the first recipient listed in the config file
    ''' </summary>
    '''-----------------------------------------------------------------------------
    Private Shared Sub TestEmailSend(ByVal parent As XmlElement)
        ' The message goes from the configured sender to the first configured recipient only.
        Dim testMessage As New System.Net.Mail.MailMessage(EmailSettings.EmailSenderAddress, _
        EmailSettings.EmailRecipientAddress(0))
        ' The subject is the localized test message with the application name in {0}. It is reused
        ' as the body, formatted as HTML when EmailSettings.UseHtml is set.
        testMessage.Subject = RSManager.GetInfoPageResource("PageInfoTestMessage").Replace("{0}", LogSettings.ApplicationName)
        testMessage.IsBodyHtml = EmailSettings.UseHtml
        testMessage.Body = testMessage.Subject
        Dim resultString As String = RSManager.GetInfoPageResource("PageInfoCouldNotBeDetermined")
        Try
            MailManager.SendMessage(testMessage)
            resultString = RSManager.GetInfoPageResource("PageInfoEmailTestPassed")
        Catch exSmtp As System.Net.Mail.SmtpException
            ' The SMTP message is kept. The innermost exception's message is appended when it
            ' differs, so a wrapped cause such as a network or authentication error is also shown.
            Dim errorDetail As String = exSmtp.Message
            Dim innerError As Exception = exSmtp.GetBaseException
            If Not innerError Is Nothing Then
                If Not innerError.Message = errorDetail Then
                    errorDetail &= My.Resources.SpaceCharacter & exSmtp.GetBaseException.Message
                End If
            End If
            resultString = RSManager.GetInfoPageResource("PageInfoAccessTestFailed").Replace("{0}", errorDetail)
        End Try
        ' Only SmtpException is handled. Without one, the send counts as passed and the passed
        ' text is written.
        XmlUtilities.SetElementValue(parent, "PageInfoLogToEmailTestSend", resultString)
    End Sub

    '''-----------------------------------------------------------------------------
    ''' <summary>
    ''' Test the ability to carry out mssql DB server and procedure operations.
    ''' </summary>
    '''-----------------------------------------------------------------------------
    Private Shared Sub TestMSSQLDatabase(ByVal parent As XmlElement)
        Dim infoBasic As BasicEventInformation
        Dim connectionMessage As String
        Dim insertResult As String = RSManager.GetInfoPageResource("PageInfoCouldNotBeDetermined")
        ' Select and delete start with the same "could not be determined" text, so any step
        ' skipped by a jump keeps it.
        Dim selectResult As String = insertResult
        Dim deleteResult As String = insertResult
        Dim testExecutionTime As DateTime
        ' The row count of the range select; it stays -1 unless the select succeeds.
        Dim retrievedCount As Integer = -1
        Dim retrievedTable As New DataTable
        ' Sets the table locale from the configured default culture.
        retrievedTable.Locale = LogSettings.DefaultCulture
        Dim errorInformation As InformationMessage = Nothing
        ' The connection is tested before anything else. On failure only the connection line is
        ' written, named with the connection string name, and insert, select and delete keep their
        ' defaults.
        connectionMessage = HasDataConnection()
        If connectionMessage <> String.Empty Then
            XmlUtilities.SetElementValue(parent, "PageInfoLogToSqlTestConnection", LogSettings.ConnectionStringName & My.Resources.SpaceCharacter & connectionMessage)
            GoTo WriteResults
        End If
        ' Builds a test event with a fresh Guid, codes of 0 and a UTC timestamp. The Guid is later
        ' used to read back and delete this same row.
        infoBasic = New BasicEventInformation
        infoBasic.ApplicationName = LogSettings.ApplicationName
        infoBasic.EventCode = 0
        infoBasic.EventDetailCode = 0
        infoBasic.EventID = Guid.NewGuid
        infoBasic.EventMessage = RSManager.GetInfoPageResource("PageInfoTestMessage").Replace("{0}", LogSettings.ApplicationName)
        infoBasic.EventTime = Date.UtcNow
        infoBasic.EventType = EventLogTypes.Information
        ' The extended data is an EventInformation document holding the current request details.
        ' It is compressed from its OuterXml string before insertion.
        Dim extendedEventInfo As XmlDocument = XmlUtilities.CreateXmlDocument(True, "EventInformation")
        extendedEventInfo.DocumentElement.AppendChild(XmlUtilities.RequestDetailsXml(extendedEventInfo, Helper.CurrentRequest))
        testExecutionTime = Now()
        Try
            DataManager.InsertEventToLog(infoBasic, EventLogger.CompressFromString(extendedEventInfo.OuterXml))
            insertResult = RSManager.GetInfoPageResource("PageInfoAccessTestPassed").Replace("{0}", CInt(Now.Subtract(testExecutionTime).TotalMilliseconds))
        Catch exNull As NullReferenceException
            insertResult = RSManager.GetInfoPageResource("PageInfoAccessTestFailed").Replace("{0}", exNull.Message)
            ' An insert failure skips the select and delete, leaving both at "could not be
            ' determined".
            GoTo WriteResults
        Catch exSec As SecurityException
            insertResult = RSManager.GetInfoPageResource("PageInfoAccessTestFailed").Replace("{0}", exSec.Message)
            GoTo WriteResults
        Catch exSql As SqlException
            insertResult = RSManager.GetInfoPageResource("PageInfoAccessTestFailed").Replace("{0}", exSql.Message)
            GoTo WriteResults
        End Try
        testExecutionTime = Now()
        ' The range select covers the last 100 years in UTC and fills retrievedTable. Problems are
        ' reported through errorInformation.
        DataManager.SelectEventsFromLog(Date.UtcNow.AddYears(-100), Date.UtcNow, retrievedTable, errorInformation)
        ' The start of the single select is also the end of the range select, so the reported
        ' select time covers the range select only. For example, a start at 10:00:00.000 and a
        ' single select at 10:00:00.045 report 45.
        Dim singleSelectStart As Date = Now()
        ' Fetches the just-inserted event by its Guid. This call shares errorInformation with the
        ' range select.
        DataManager.SelectSingleEventDataFromLog(infoBasic.EventID.ToString, errorInformation)
        ' Success is judged only by errorInformation staying Nothing after both selects.
        If errorInformation Is Nothing Then
            retrievedCount = retrievedTable.Rows.Count
            selectResult = RSManager.GetInfoPageResource("PageInfoSelectTestPassed").Replace("{0}", CInt(singleSelectStart.Subtract(testExecutionTime).TotalMilliseconds)).Replace("{1}", retrievedCount)
        Else
            selectResult = RSManager.GetInfoPageResource("PageInfoAccessTestFailed").Replace("{0}", errorInformation.MessageString)
        End If
        ' Cleared so that a select error does not make the delete appear to fail.
        errorInformation = Nothing
        testExecutionTime = Now()
        ' Deletes the test event by its Guid, removing the row this test added.
        DataManager.ClearEventsFromLogByIDs(infoBasic.EventID.ToString, errorInformation)
        If errorInformation Is Nothing Then
            deleteResult = RSManager.GetInfoPageResource("PageInfoAccessTestPassed").Replace("{0}", CInt(Now.Subtract(testExecutionTime).TotalMilliseconds))
        Else
            deleteResult = RSManager.GetInfoPageResource("PageInfoAccessTestFailed").Replace("{0}", errorInformation.MessageString)
        End If
' All three outcomes are written here, whether the code reaches the label in order or by a jump.
WriteResults:
        XmlUtilities.SetElementValue(parent, "PageInfoLogToSqlTestInsert", insertResult)
        XmlUtilities.SetElementValue(parent, "PageInfoLogToSqlTestSelect", selectResult)
        XmlUtilities.SetElementValue(parent, "PageInfoLogToSqlTestDelete", deleteResult)
    End Sub

    '''-----------------------------------------------------------------------------
    ''' <summary>
    ''' Determines the trust level of the current application
    ''' </summary>
    '''-----------------------------------------------------------------------------
    Private Shared Function GetCurrentTrustLevel() As AspNetHostingPermissionLevel
        ' The levels are ordered from lowest to highest, so the first refused demand marks the
        ' level above the granted one.
        Dim trustLevels As AspNetHostingPermissionLevel() = New AspNetHostingPermissionLevel() {AspNetHostingPermissionLevel.None, AspNetHostingPermissionLevel.Minimal, AspNetHostingPermissionLevel.Low, AspNetHostingPermissionLevel.Medium, AspNetHostingPermissionLevel.High, AspNetHostingPermissionLevel.Unrestricted}
        ' Tracks the array position of the level being demanded.
        Dim levelIndex As Short = 0
        For Each trustLevel As AspNetHostingPermissionLevel In trustLevels
            ' Example: if Medium is granted and High is refused, the demand fails at index 4 and
            ' returns trustLevels(3), Medium. A refusal at None, index 0, is held at index 0 by
            ' Math.Max.
            Try
                Dim appHostPermit As New AspNetHostingPermission(trustLevel)
                appHostPermit.Demand()
            Catch exSec As SecurityException
                'can't demand hosting permission at this trust level
                Return trustLevels(Math.Max(0, levelIndex - 1))
            End Try
            ' Advances only after a successful demand, so levelIndex - 1 is always the last
            ' granted level.
            levelIndex += 1
        Next
        'if no exception trapped then must be unrestricted
        Return AspNetHostingPermissionLevel.Unrestricted
    End Function

    '''-----------------------------------------------------------------------------
    ''' <summary>
    ''' Creates an Xml document containing information about the current environment
    ''' </summary>
    ''' <returns>
    ''' An Xml document holding the environment information
    ''' </returns>
    '''-----------------------------------------------------------------------------
    Friend Function EnvironmentInformation(ByVal testFile As Boolean, ByVal testMSSQL As Boolean, ByVal testEmail As Boolean, ByVal testMemory As Boolean) As XmlDocument
        ' The trust level is computed before any target tests run.
        Dim trustLevel As AspNetHostingPermissionLevel = GetCurrentTrustLevel()
        Dim infoXml As XmlDocument = XmlUtilities.CreateXmlDocument(True, "Environment")
        ' With hideHeader set on the root, the renderer draws no header paragraph for the document
        ' element itself.
        infoXml.DocumentElement.SetAttribute("hideHeader", "true")
        Dim element As XmlElement = infoXml.DocumentElement
        ' The group headers carry class infogroup_header, which the renderer applies to their
        ' header paragraph in place of the default "h".
        Dim headerElement As XmlElement = XmlUtilities.SetElementValue(element, "PageInfoAssemblyHeader", String.Empty)
        headerElement.SetAttribute("class", "infogroup_header")
        ' Keeps the assembly version for the license text below. It stays empty when the assembly
        ' is unavailable or has no Version section.
        Dim version As String = String.Empty
        Dim assemblyRef As Assembly = CurrentAssembly()
        If Not assemblyRef Is Nothing Then
            Dim extInfo As System.Collections.Specialized.NameValueCollection = AssemblyInformation(assemblyRef.FullName)
            Dim value As String = extInfo("AssemblyName")
            If value Is Nothing = False Then
                XmlUtilities.SetElementValue(headerElement, "PageInfoAssemblyName", value)
            End If
            value = extInfo("Version")
            If value Is Nothing = False Then
                version = value
                XmlUtilities.SetElementValue(headerElement, "PageInfoAssemblyVersion", value)
            End If
            value = extInfo("PublicKeyToken")
            If value Is Nothing = False Then
                XmlUtilities.SetElementValue(headerElement, "PageInfoAssemblyToken", value)
            End If
            ' Reports whether the assembly was loaded from the global assembly cache or from the
            ' application's bin folder.
            If assemblyRef.GlobalAssemblyCache Then
                XmlUtilities.SetElementValue(headerElement, "PageInfoAssemblyLocation", RSManager.GetInfoPageResource("PageInfoAssemblyLocationGAC"))
            Else
                XmlUtilities.SetElementValue(headerElement, "PageInfoAssemblyLocation", RSManager.GetInfoPageResource("PageInfoAssemblyLocationBin"))
            End If
        End If
        Dim eventHeaderElement As XmlElement = XmlUtilities.SetElementValue(element, "PageInfoLogHeader", String.Empty)
        eventHeaderElement.SetAttribute("class", "infogroup_header")
        ' Becomes True when at least one target kind is configured. This chooses between the
        ' no-targets message and the test button.
        Dim hasTargets As Boolean = False
        ' A target's element appears only when that target is configured. Its name attribute
        ' becomes a checkbox name that InfoPageXmlToHtml reads back from the posted form.
        If Not LogSettings.EventLogTargets.Find(Function(p) p.Target = LogTargets.ToFile) Is Nothing Then
            Dim targetElement As XmlElement = XmlUtilities.SetElementValue(eventHeaderElement, "PageInfoLogToXml", "")
            targetElement.SetAttribute("name", "testFileLog")
            ' When this test was requested, a results child is added with hideHeader and the
            ' result_group group. The checked attribute keeps the box ticked on the returned page.
            If testFile Then
                Dim infoElement As XmlElement = XmlUtilities.SetElementValue(targetElement, "PageInfoAccessTestResults", String.Empty)
                infoElement.SetAttribute("hideHeader", "true")
                infoElement.SetAttribute("groupName", "result_group")
                targetElement.SetAttribute("checked", "true")
                FileLogTest(infoElement)
            End If
            hasTargets = True
        End If
        ' Follows the same pattern for the SQL Server target, posting back as testMSSQLLog.
        If Not LogSettings.EventLogTargets.Find(Function(p) p.Target = LogTargets.ToMSSQL) Is Nothing Then
            Dim targetElement As XmlElement = XmlUtilities.SetElementValue(eventHeaderElement, "PageInfoLogToMSSql", "")
            targetElement.SetAttribute("name", "testMSSQLLog")
            If testMSSQL Then
                Dim infoElement As XmlElement = XmlUtilities.SetElementValue(targetElement, "PageInfoAccessTestResults", String.Empty)
                infoElement.SetAttribute("hideHeader", "true")
                infoElement.SetAttribute("groupName", "result_group")
                targetElement.SetAttribute("checked", "true")
                TestMSSQLDatabase(infoElement)
            End If
            hasTargets = True
        End If
        ' Follows the same pattern for the memory target, posting back as testMemoryLog.
        If Not LogSettings.EventLogTargets.Find(Function(p) p.Target = LogTargets.ToMemory) Is Nothing Then
            Dim targetElement As XmlElement = XmlUtilities.SetElementValue(eventHeaderElement, "PageInfoLogToMemory", "")
            targetElement.SetAttribute("name", "testMemoryLog")
            If testMemory Then
                Dim infoElement As XmlElement = XmlUtilities.SetElementValue(targetElement, "PageInfoAccessTestResults", String.Empty)
                infoElement.SetAttribute("hideHeader", "true")
                infoElement.SetAttribute("groupName", "result_group")
                targetElement.SetAttribute("checked", "true")
                TestMemoryLog(infoElement)
            End If
            hasTargets = True
        End If
        ' Follows the same pattern for the email target, posting back as testEmailLog.
        If Not LogSettings.EventLogTargets.Find(Function(p) p.Target = LogTargets.ToEmail) Is Nothing Then
            Dim targetElement As XmlElement = XmlUtilities.SetElementValue(eventHeaderElement, "PageInfoLogToEmail", "")
            targetElement.SetAttribute("name", "testEmailLog")
            If testEmail Then
                Dim infoElement As XmlElement = XmlUtilities.SetElementValue(targetElement, "PageInfoAccessTestResults", String.Empty)
                infoElement.SetAttribute("groupName", "result_group")
                infoElement.SetAttribute("hideHeader", "true")
                targetElement.SetAttribute("checked", "true")
                TestEmailSend(infoElement)
            End If
            hasTargets = True
        End If
        ' With no targets, a plain localized message is shown. Otherwise PageInfoCheckTargets is
        ' added, which the renderer turns into the test submit button.
        If Not hasTargets Then
            Dim targetElement As XmlElement = XmlUtilities.SetElementValue(eventHeaderElement, "PageInfoNoLogTargetsConfigured", RSManager.GetInfoPageResource("PageInfoNoLogTargetsConfigured"))
            targetElement.SetAttribute("hideHeader", "true")
        Else
            Dim targetElement As XmlElement = XmlUtilities.SetElementValue(eventHeaderElement, "PageInfoCheckTargets", "")
            targetElement.SetAttribute("hideHeader", "true")
        End If
        Dim hostElement As XmlElement = XmlUtilities.SetElementValue(element, "PageInfoHostHeader", String.Empty)
        hostElement.SetAttribute("class", "infogroup_header")
        XmlUtilities.SetElementValue(hostElement, "PageInfoHostTrustLevel", trustLevel.ToString)
        ' LogonUserIdentity can raise InvalidOperationException. In that case the user line shows
        ' "could not be determined".
        Try
            XmlUtilities.SetElementValue(hostElement, "PageInfoHostThreadUser", Helper.CurrentRequest.LogonUserIdentity.Name)
        Catch exOper As InvalidOperationException
            XmlUtilities.SetElementValue(hostElement, "PageInfoHostThreadUser", RSManager.GetInfoPageResource("PageInfoCouldNotBeDetermined"))
        End Try
        Dim currentUrl As String = Helper.CurrentRequest.Url.Host
        XmlUtilities.SetElementValue(hostElement, "PageInfoHostCurrentUrl", Helper.CurrentRequest.Url.Host)
        Dim requestIP As String = Helper.CurrentRequest.UserHostAddress
        ' UserHostAddress is parsed as an IP address. A loopback request gets the local license
        ' text with the current host name.
        Dim hostAddress As IPAddress = IPAddress.Parse(requestIP)
        If IPAddress.IsLoopback(hostAddress) Then
            XmlUtilities.SetElementValue(hostElement, "PageInfoLogLicense", RSManager.GetInfoPageResource("PageInfoLicenseTypeLocal").Replace("{0}", currentUrl))
        Else
            ' For other hosts, the text shows the version and the licensed domain, as valid or not
            ' valid depending on License.Verified.
            If License.Verified Then
                XmlUtilities.SetElementValue(hostElement, "PageInfoLogLicense", RSManager.GetInfoPageResource("PageInfoLicenseIsValid").Replace("{0}", version).Replace("{1}", License.GetLicensedDomain))
                Dim expires As Date = License.GetExpiryDate
                ' The expiry line is left out when GetExpiryDate returns the default Date value.
                If expires <> Nothing Then
                    ' Formats the expiry with the long-date pattern "D" in the configured default
                    ' culture.
                    XmlUtilities.SetElementValue(hostElement, "PageInfoLicenseExpiryDateHeader", expires.Date.ToString("D", LogSettings.DefaultCulture))
                End If
            Else
                XmlUtilities.SetElementValue(hostElement, "PageInfoLogLicense", RSManager.GetInfoPageResource("PageInfoLicenseIsNotValid").Replace("{0}", version).Replace("{1}", License.GetLicensedDomain))
            End If
        End If
        Return infoXml
    End Function

    '''-----------------------------------------------------------------------------
    ''' <summary>
    ''' Converts the Xml version of the info page to HTML
    ''' </summary>
    '''-----------------------------------------------------------------------------
    Friend Function InfoPageXmlToHtml(ByVal TypeOfInfoPage As InfoPageTypes) As String
        Dim infoXml As XmlDocument = Nothing
        ' All four flags start False, so no target test runs unless the page type is
        ' TestLogTargets.
        Dim trackLogFile, trackMSSQL, trackEmail, trackMemory As Boolean
        If TypeOfInfoPage = InfoPageTypes.TestLogTargets Then
            'gets the original form submit variables
            Dim formVariables As Specialized.NameValueCollection = HttpContext.Current.Request.Form
            ' A flag is set by the presence of the posted field, not its value. A browser leaves
            ' unchecked checkboxes out of the form.
            If Not formVariables("testFileLog") Is Nothing Then
                trackLogFile = True
            End If
            If Not formVariables("testMSSQLLog") Is Nothing Then
                trackMSSQL = True
            End If
            If Not formVariables("testEmailLog") Is Nothing Then
                trackEmail = True
            End If
            If Not formVariables("testMemoryLog") Is Nothing Then
                trackMemory = True
            End If
        End If
        ' The flags map onto the parameter order file, SQL, email, memory. This differs from the
        ' order in which EnvironmentInformation tests the targets.
        infoXml = EnvironmentInformation(trackLogFile, trackMSSQL, trackEmail, trackMemory)
        Return PageInfoAsHtml(infoXml)
    End Function

#End Region

#Region "Private Methods"

    '''-----------------------------------------------------------------------------
    ''' <summary>
    ''' Creates an HTML presentation of the xml info page passed in
    ''' </summary>
    ''' <param name="xml">
    ''' The xml to be converted to html
    ''' </param>
    '''-----------------------------------------------------------------------------
    Private Shared Function PageInfoAsHtml(ByVal xml As XmlDocument) As String
        'creates an html version of the xml sent
        'creates a new div element
        Dim mainDiv As New HtmlGenericControl("div")
        'creates a stringbuilder, textwriter, and html textwriter that will be 
        'used to capture the output
        Dim builderString As New StringBuilder
        ' The StringWriter wraps builderString, so rendering through htmlWriter fills the builder
        ' returned below.
        Dim stringWriter As New IO.StringWriter(builderString, LogSettings.DefaultCulture)
        Dim htmlWriter As New HtmlTextWriter(stringWriter)
        'populates the div with the xml transformation
        mainDiv = PageInfoXmlToText(xml.DocumentElement, mainDiv)
        'renders the div (and especially its children) into the string builder
        mainDiv.RenderControl(htmlWriter)
        ' Returns the markup of the outer div and everything added under it.
        Return builderString.ToString
    End Function

    '''-----------------------------------------------------------------------------
    ''' <summary>
    ''' Output and format the xml document retrieved for the information page
    ''' </summary>
    ''' <param name="xNode">
    ''' create output for an xml node and its children
    ''' </param>
    ''' <param name="hElement">
    ''' The html element the node will be written into
    ''' </param>
    '''-----------------------------------------------------------------------------
    Private Shared Function PageInfoXmlToText(ByVal xNode As XmlNode, ByVal hElement As HtmlGenericControl) As HtmlGenericControl
        ' Recursive: elements become divs, text becomes value paragraphs, and other node types add
        ' nothing.
        Select Case xNode.NodeType
            Case XmlNodeType.Element
                Dim xNodeList As XmlNodeList = xNode.ChildNodes
                Dim newHeaderClass As String = String.Empty
                Dim isHeaderNode As Boolean = False
                Dim tagGroup As String = String.Empty
                ' The groupName value is passed to Helper.CreateControl as the second argument for
                ' this element's div.
                If Not xNode.Attributes("groupName") Is Nothing Then
                    tagGroup = xNode.Attributes("groupName").Value
                End If
                If Not xNode.Attributes("class") Is Nothing Then
                    newHeaderClass = xNode.Attributes("class").Value
                End If
                ' An element without hideHeader gets a header paragraph. Its class comes from the
                ' class attribute, or "h" when that attribute is missing.
                If xNode.Attributes("hideHeader") Is Nothing = True Then
                    If newHeaderClass = String.Empty Then
                        newHeaderClass = "h"
                    End If
                    isHeaderNode = True
                End If
                Dim newElement As HtmlGenericControl = Helper.CreateControl("div", tagGroup, "")
                If isHeaderNode = True Then
                    Dim newP As HtmlGenericControl
                    newP = Helper.CreateControl("p", "", "")
                    newP.Attributes.Add("class", newHeaderClass)
                    newElement.Controls.Add(newP)
                    Dim newHelperText As HtmlGenericControl
                    ' The header text is the localized resource named after the XML element,
                    ' HTML-encoded.
                    newHelperText = Helper.CreateControl("span", "", HttpContext.Current.Server.HtmlEncode(RSManager.GetInfoPageResource(xNode.Name)))
                    ' An element with a name attribute gets a checkbox whose Name and ID are that
                    ' value, so it posts back under the field InfoPageXmlToHtml checks. The
                    ' checked attribute ticks it.
                    If Not xNode.Attributes("name") Is Nothing Then
                        Dim elementName As String = xNode.Attributes("name").Value
                        Dim nodeCheckbox As New HtmlInputCheckBox
                        nodeCheckbox.Name = elementName
                        nodeCheckbox.ID = elementName
                        If Not xNode.Attributes("checked") Is Nothing Then
                            nodeCheckbox.Checked = True
                        End If
                        newP.Controls.Add(nodeCheckbox)
                        newHelperText.Attributes.Add("class", "normal_font")
                    End If
                    newP.Controls.Add(newHelperText)
                End If
                ' PageInfoCheckTargets adds a submit area whose button calls a client-side check
                ' with the localized wait and no-selection texts before submitting as
                ' testLogTargets.
                If xNode.Name = "PageInfoCheckTargets" Then
                    Dim submitContainer As HtmlGenericControl = Helper.CreateControl("div", "", "")
                    submitContainer.Attributes.Add("id", "submitContainer")
                    Dim targetTest As HtmlGenericControl
                    targetTest = Helper.CreateControl("button", "", RSManager.GetInfoPageResource("PageInfoLogTestSelected"))
                    Dim checkCode As String = String.Concat("return Spotafault_ValidateTargetChecks(this.parentNode,'", _
                         RSManager.GetInfoPageResource("PageInfoLoadWait"), _
                         "', '", RSManager.GetInfoPageResource("PageInfoNoSelection"), "');")
                    targetTest.Attributes.Add("onclick", checkCode)
                    targetTest.Attributes.Add("name", "testLogTargets")
                    submitContainer.Controls.Add(targetTest)
                    newElement.Controls.Add(submitContainer)
                End If
                ' The new div is attached before its children are rendered into it, so the HTML
                ' keeps the XML document order.
                hElement.Controls.Add(newElement)
                For Each nNode As XmlNode In xNodeList
                    PageInfoXmlToText(nNode, newElement)
                Next
            ' Text nodes become a paragraph with "v" as the second argument to
            ' Helper.CreateControl, holding the HTML-encoded text.
            Case XmlNodeType.Text
                'alter the incoming text as needed
                Dim alteredText As String = HttpContext.Current.Server.HtmlEncode(xNode.InnerText)
                'create the element to display the message
                Dim elementValue As HtmlGenericControl
                elementValue = Helper.CreateControl("p", "v", alteredText)
                hElement.Controls.Add(elementValue)
            Case XmlNodeType.Comment
                'do nothing
        End Select
        ' Returns the same control it was given, which lets PageInfoAsHtml keep mainDiv after the
        ' call.
        Return hElement
    End Function
#End Region

End Class
