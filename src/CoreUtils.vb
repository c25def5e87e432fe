Imports System.IO
Imports System.Configuration
Imports System.Reflection
''' <summary>
''' Sends mail through a remote web service. Addresses and attachment files are checked locally
''' first. Candidate service URLs from CoreUtAddress.config are then tried in turn until one reports
''' success, and the working URL is written back to that file so the next send tries it first.
''' </summary>
Public Class CoreUtils
    Implements ICoreUtils

    ''' <summary>
    ''' Any validation failure returns False with eMsg set and never contacts the service. Otherwise
    ''' it makes up to MaxAttemptsForUrl attempts, and attempt n uses the URL that GetCoreUtAddress
    ''' returns for n. A True reply saves that URL and ends the loop. A False reply moves on to the
    ''' next URL. Exceptions are swallowed until the last attempt, which rethrows. If every attempt
    ''' replies False, it returns False with the last service message in eMsg. If the setting is
    ''' zero or negative, it returns False and leaves eMsg untouched.
    ''' </summary>
    Public Function SendMail(ByVal sUserName As String, ByVal sPassword As String, ByVal sFrom As String, ByVal sTo As String, ByVal sCC As String, ByVal sBCC As String, ByVal sSubject As String, ByVal sBody As String, ByVal at1FilePath As String, ByVal at2FilePath As String, ByRef eMsg As String) As Boolean Implements ICoreUtils.SendMail
        Logger.LogActivity("xxxxxxx Starting Send mail xxxxxxxxxxx", True)
        ' Logs the configuration file of the running executable, which is separate from
        ' CoreUtAddress.config, where the service URLs are kept.
        Logger.LogActivity("CoreUT.dll config path: " & ConfigurationManager.OpenExeConfiguration(ConfigurationUserLevel.None).FilePath, False)
        Dim bRetval As Boolean = False


        Dim eMsgInput As String = String.Empty
        Logger.LogActivity("Validating input", False)
        ' Only the address fields are checked here. Subject, body and credentials are passed on as
        ' given.
        If Not ValidateInput(sFrom, sTo, sCC, sBCC, eMsgInput) Then
            eMsg = eMsgInput
            Logger.LogActivity("Issue in input returning error msg:" & eMsgInput, True)
            Return False
        End If

        ' The a*B64 variables hold base64 file content and the fa* variables hold bare file names.
        ' When an attachment is not given, empty strings are sent in its place. aErr is shared by
        ' both attachment checks.
        Dim a1B64, a2B64, fa1, fa2, aErr As String
        a1B64 = ""
        a2B64 = ""
        fa1 = ""
        fa2 = ""
        aErr = ""
        Logger.LogActivity("Input is OK, Validating Attachement 1", False)
        'validate attachments
        If Not String.IsNullOrEmpty(at1FilePath) Then
            If Not ValidateAttachment(at1FilePath, aErr, a1B64) Then
                eMsg = String.Format("Error with Attachment {0}, Error Message: {1}", at1FilePath, aErr)
                Logger.LogActivity("Issue in attachment 1 returning error msg:" & eMsg, True)
                Return False
            End If
        End If
        If Not String.IsNullOrEmpty(at1FilePath) Then
            ' Only the file name is sent with the content, so "C:\docs\report.pdf" goes to the
            ' service as "report.pdf".
            fa1 = IO.Path.GetFileName(at1FilePath)
        End If
        Logger.LogActivity("Input is OK, Validating Attachement 2", False)
        If Not String.IsNullOrEmpty(at2FilePath) Then
            If Not ValidateAttachment(at2FilePath, aErr, a2B64) Then
                eMsg = String.Format("Error with Attachment {0}, Error Message: {1}", at2FilePath, aErr)
                Logger.LogActivity("Issue in attachment 2 returning error msg:" & eMsg, True)
                Return False
            End If
        End If
        If Not String.IsNullOrEmpty(at2FilePath) Then
            fa2 = IO.Path.GetFileName(at2FilePath)
        End If

        Logger.LogActivity("Initializing CoreUtility service", True)
        ' The constructor sets a default URL from settings, but every loop iteration replaces it.
        Dim svcCoreUt As New SvcCoreUtils.Service
        Logger.LogActivity("Initializing completed", True)
        Dim loopCount As Integer = 0
        ' With a value of 3, the URLs tried are CoreUtWSUrl, Url1 and Url2, in that order.
        Dim totalUrlsToBeTried As Integer = My.Settings.MaxAttemptsForUrl
        Logger.LogActivity("Reading max attempts urls=" & totalUrlsToBeTried.ToString, False)
        While loopCount < totalUrlsToBeTried
            Logger.LogActivity("Total Urls attempted yet = " & loopCount.ToString, False)
            ' This call is outside the Try, so an error while reading the address file ends
            ' SendMail at once instead of moving to the next URL. A missing or empty key gives an
            ' empty URL.
            Dim addURL As String = GetCoreUtAddress(loopCount) 'get the new one
            Logger.LogActivity("Current url to be attempted = " & addURL, True)
            svcCoreUt.Url = addURL
            Logger.LogActivity("Url is set. Sending mail...", True)
            Try
                ' eMsg is passed ByRef, so the service's message reaches the caller even when the
                ' reply is False.
                bRetval = svcCoreUt.SendMail(sUserName, sPassword, sFrom, sTo, sCC, sBCC, sSubject, sBody, fa1, a1B64, fa2, a2B64, eMsg)
                Logger.LogActivity("Checking for SendMail result[" & bRetval.ToString & "] returned from webservice", True)
                If bRetval = True Then
                    Logger.LogActivity("Saving current URL", False)
                    ' loopCount tells SaveCoreUtAddress which fallback slot held this URL, so the
                    ' previous primary URL can be moved into that slot.
                    SaveCoreUtAddress(svcCoreUt.Url, loopCount) 'send mail was succesfull so save addurl
                    Exit While
                End If
                ' A False reply is not an exception, but it still uses up one attempt.
                loopCount += 1
            Catch wex As Net.WebException
                Logger.LogActivity("WebException caught:" & wex.Message, True)
                loopCount += 1
                If wex.Message.Contains("remote name could not be resolved") Then
                    If loopCount >= totalUrlsToBeTried Then
                        Logger.LogActivity("Throwing ex:" & wex.Message, True)
                        Throw wex
                    End If
                Else
                    If loopCount >= totalUrlsToBeTried Then
                        Logger.LogActivity("Throwing ex:" & wex.Message, True)
                        Throw wex
                    End If
                End If
            Catch ex As Exception
                ' Other errors follow the same rule: log, count the attempt, and rethrow only on
                ' the last one.
                Logger.LogActivity("Exception caught:" & ex.Message, True)
                loopCount += 1
                If loopCount >= totalUrlsToBeTried Then
                    Logger.LogActivity("Throwing ex:" & ex.Message, True)
                    Throw ex
                End If
            End Try
        End While
        Logger.LogActivity("Exiting from SendMail function with value : " & bRetval.ToString, True)
        Return bRetval
    End Function

    ''' <summary>
    ''' Reads the whole file into memory and base64-encodes it. A 10-byte file becomes 16
    ''' characters, four for every three bytes rounded up. Any I/O error, such as denied access,
    ''' becomes False with the exception message. On success eMsg is cleared.
    ''' </summary>
    Private Function ValidateAttachment(ByVal fname As String, ByRef eMsg As String, ByRef b64String As String) As Boolean
        Try
            ' The existence check gives a clearer message than the open would give on a missing
            ' file.
            If Not File.Exists(fname) Then
                eMsg = String.Format("File '{0}' not found", fname)
                Return False
            End If
            Dim filDat() As Byte
            Using fs As New IO.FileStream(fname, IO.FileMode.Open, IO.FileAccess.Read)
                Using br As New IO.BinaryReader(fs)
                    filDat = br.ReadBytes(fs.Length)
                    br.Close()
                End Using
                fs.Close()
            End Using
            b64String = Convert.ToBase64String(filDat)
            eMsg = String.Empty
            Return True
        Catch ex As Exception
            eMsg = ex.Message
            Return False
        End Try
    End Function

    Private Function ValidateInput(ByVal sFrom As String, ByVal sTo As String, ByVal sCC As String, ByVal sBCC As String, ByRef eMsg As String) As Boolean
        If String.IsNullOrEmpty(sFrom) OrElse Not System.Text.RegularExpressions.Regex.IsMatch(sFrom, "^\w+([-+.]\w+)*@\w+([-.]\w+)*\.\w+([-.]\w+)*$") Then
            eMsg = "Invalid From Address"
            Return False
        End If
        If String.IsNullOrEmpty(sTo) OrElse Not System.Text.RegularExpressions.Regex.IsMatch(sTo, "^\w+([-+.]\w+)*@\w+([-.]\w+)*\.\w+([-.]\w+)*$") Then
            eMsg = "Invalid To Address"
            Return False
        End If
        If Not String.IsNullOrEmpty(sCC) AndAlso Not System.Text.RegularExpressions.Regex.IsMatch(sCC, "^\w+([-+.]\w+)*@\w+([-.]\w+)*\.\w+([-.]\w+)*$") Then
            eMsg = "Invalid CC Address"
            Return False
        End If
        If Not String.IsNullOrEmpty(sBCC) AndAlso Not System.Text.RegularExpressions.Regex.IsMatch(sBCC, "^\w+([-+.]\w+)*@\w+([-.]\w+)*\.\w+([-.]\w+)*$") Then
            eMsg = "Invalid BCC Address"
            Return False
        End If
        eMsg = String.Empty
        Return True
    End Function

    ''' <summary>
    ''' Returns the url of web service to be used to send the mail
    ''' </summary>
    Private Function GetCoreUtAddress(ByVal attemptCount As Integer) As String
        ' Looks for CoreUtAddress.config next to this assembly first, then in the system
        ' directory. The file is reopened on every attempt, so edits between attempts are picked
        ' up.
        Try
            Logger.LogActivity("Reading CoreUtAddress.config for attempt number:" & (attemptCount + 1).ToString, False)
            Dim retVal As String = ""
            Dim addressFilePath As String = IO.Path.GetDirectoryName(System.Reflection.Assembly.GetExecutingAssembly.Location)
            Dim configurationFile As String = addressFilePath + "\CoreUtAddress.config"
            Logger.LogActivity("Looking at path: " & configurationFile, False)
            If File.Exists(configurationFile) Then
                Logger.LogActivity("Address configuration found", False)
            Else
                Logger.LogActivity("Address configuration not found looking in System Folder.", False)
                addressFilePath = Environment.SystemDirectory
                If getOSArchitectureLegacy() = 64 Then
                    ' The whole path is lowercased before the swap, so "C:\Windows\System32"
                    ' becomes "c:\windows\syswow64".
                    addressFilePath = addressFilePath.ToLower().Replace("system32", "SysWOW64".ToLower)
                End If
                configurationFile = addressFilePath + "\CoreUtAddress.config"
                Logger.LogActivity("Looking at path: " & configurationFile, False)
            End If
            ' Processing continues with this path even when the file is absent here too.
            If File.Exists(configurationFile) Then
                Logger.LogActivity("Address configuration found", False)
            Else
                Logger.LogActivity("Address configuration not found", False)
            End If
            Dim exeMap As ExeConfigurationFileMap = New ExeConfigurationFileMap()
            exeMap.ExeConfigFilename = configurationFile
            Dim configurationSettings As Configuration = ConfigurationManager.OpenMappedExeConfiguration(exeMap, ConfigurationUserLevel.None)
            ' Attempt 0 reads CoreUtWSUrl, and attempt n reads "Url" followed by n, so attempt 2
            ' reads Url2. A missing or empty key returns "".
            If attemptCount = 0 Then
                If configurationSettings.AppSettings.Settings.Item("CoreUtWSUrl") IsNot Nothing AndAlso Not String.IsNullOrEmpty(configurationSettings.AppSettings.Settings.Item("CoreUtWSUrl").Value) Then
                    Logger.LogActivity("Reading 'CoreUtWSUrl' key from config file", False)
                    retVal = configurationSettings.AppSettings.Settings.Item("CoreUtWSUrl").Value
                    Logger.LogActivity("CoreUtWSUrl=" & retVal, False)
                End If
            Else
                Dim confKey As String = String.Format("Url{0}", attemptCount)
                If configurationSettings.AppSettings.Settings.Item(confKey) IsNot Nothing AndAlso Not String.IsNullOrEmpty(configurationSettings.AppSettings.Settings.Item(confKey).Value) Then
                    Logger.LogActivity("Reading '" & confKey & "' key from config file", False)
                    retVal = configurationSettings.AppSettings.Settings.Item(confKey).Value
                    Logger.LogActivity(confKey & "=" & retVal, False)
                End If
            End If
            Return retVal
        Catch ex As Exception
            Throw ex
        End Try
    End Function

    ''' <summary>
    ''' Finds the file the same way GetCoreUtAddress does, and promotes the working URL to
    ''' CoreUtWSUrl. For example, if CoreUtWSUrl=A and Url1=B and attempt 1 succeeds with B, then
    ''' Url1 becomes A and CoreUtWSUrl becomes B. The next send then tries B first and A second.
    ''' Errors, such as lacking write access to the folder, are only logged, so a successful send
    ''' still returns True.
    ''' </summary>
    Private Sub SaveCoreUtAddress(ByVal urlToSave As String, ByVal attemptCount As Integer)
        Try
            Logger.LogActivity("xxxxxx Entering SaveCoreUtAddress function xxxxxxxxx", True)
            Dim fileNeedsSaving As Boolean = False
            Dim addressFilePath As String = IO.Path.GetDirectoryName(System.Reflection.Assembly.GetExecutingAssembly.Location)
            Dim configurationFile As String = addressFilePath + "\CoreUtAddress.config"
            If Not File.Exists(configurationFile) Then
                addressFilePath = Environment.SystemDirectory
                If getOSArchitectureLegacy() = 64 Then
                    addressFilePath = addressFilePath.ToLower().Replace("system32", "SysWOW64".ToLower)
                End If
                configurationFile = addressFilePath + "\CoreUtAddress.config"
            End If
            Logger.LogActivity("Saving file : " & configurationFile, False)
            Dim exeMap As ExeConfigurationFileMap = New ExeConfigurationFileMap()
            exeMap.ExeConfigFilename = configurationFile
            Dim configurationSettings As Configuration = ConfigurationManager.OpenMappedExeConfiguration(exeMap, ConfigurationUserLevel.None)
            If configurationSettings.AppSettings.Settings.Item("CoreUtWSUrl") IsNot Nothing Then
                ' The comparison ignores case. A success on attempt 0 matches the stored value, so
                ' nothing is written.
                If String.Compare(configurationSettings.AppSettings.Settings.Item("CoreUtWSUrl").Value, urlToSave, True) <> 0 Then
                    'if attemptCount > 0, before overwriting the old url, save it as fallback
                    If attemptCount > 0 Then
                        Dim confKey As String = String.Format("Url{0}", attemptCount)
                        If configurationSettings.AppSettings.Settings.Item(confKey) IsNot Nothing Then
                            configurationSettings.AppSettings.Settings.Item(confKey).Value = configurationSettings.AppSettings.Settings.Item("CoreUtWSUrl").Value
                        Else
                            configurationSettings.AppSettings.Settings.Add(confKey, configurationSettings.AppSettings.Settings.Item("CoreUtWSUrl").Value)
                        End If
                    End If
                    'Now just save the working url
                    configurationSettings.AppSettings.Settings.Item("CoreUtWSUrl").Value = urlToSave
                    fileNeedsSaving = True
                End If
                configurationSettings.AppSettings.Settings.Item("CoreUtWSUrl").Value = urlToSave
            Else
                ' If there is no primary key yet, the working URL becomes the primary one.
                configurationSettings.AppSettings.Settings.Add("CoreUtWSUrl", urlToSave)
                fileNeedsSaving = True
            End If
            If fileNeedsSaving Then
                Logger.LogActivity("File needs Saving", False)
                ' Minimal mode writes only the settings that differ from inherited configuration.
                configurationSettings.Save(ConfigurationSaveMode.Minimal)
            Else
                Logger.LogActivity("File does not needs Saving", False)
            End If
        Catch ex As Exception
            Logger.LogActivity("Error while saving file: " & ex.Message, True)
        End Try
        Logger.LogActivity("xxxxxx Exiting SaveCoreUtAddress function xxxxxxxxx", True)
    End Sub

    ''' <summary>
    ''' Returns 32 when PROCESSOR_ARCHITECTURE is unset or starts with "x86" (case-insensitive), and
    ''' 64 otherwise. For example, "AMD64" gives 64.
    ''' </summary>
    Private Function getOSArchitectureLegacy() As Integer
        Dim pa As String = System.Environment.GetEnvironmentVariable("PROCESSOR_ARCHITECTURE")
        Return IIf(((String.IsNullOrEmpty(pa)) Or (String.Compare(pa, 0, "x86", 0, 3, True) = 0)), 32, 64)
    End Function
End Class
