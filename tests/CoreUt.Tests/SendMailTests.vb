'The tests share CoreUtAddress.config and Activity.log beside CoreUt.dll, so none runs in parallel.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

Public Class SendMailTests
    ''' <summary>
    ''' Folder of the CoreUt assembly, where CoreUt reads CoreUtAddress.config and writes
    ''' Activity.log, so every test that writes here touches shared files.
    ''' </summary>
    Private ReadOnly dllFolder As String = Path.GetDirectoryName(GetType(CoreUtils).Assembly.Location)
    Private ReadOnly work As String = Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString())
    Private ReadOnly outbox As String = Path.Combine(work, "outbox")

    Private Shared Function ServiceUrl(ByVal port As Integer) As String
        Return String.Format("http://localhost:{0}/coreutilityservice/service.asmx", port)
    End Function

    ''' <summary>
    ''' Binding port 0 lets the OS pick a free loopback port, which is then released. Nothing holds
    ''' the port afterwards, so it is only likely, not certain, to stay free.
    ''' </summary>
    Private Shared Function FreePort() As Integer
        Dim probe As New Net.Sockets.TcpListener(Net.IPAddress.Loopback, 0)
        probe.Start()
        FreePort = CType(probe.LocalEndpoint, Net.IPEndPoint).Port
        probe.Stop()
    End Function

    'Starts the stand-in service and points CoreUtAddress.config at the given urls (Nothing: the stand-in's)
    Private Function StartService(ByVal port As Integer, ParamArray urls As String()) As CoreUtilityServer
        Dim server As New CoreUtilityServer(port, "mailer", "secret", outbox)
        server.Start()
        Dim settings = <configuration><appSettings/></configuration>
        For i As Integer = 0 To urls.Length - 1
            settings.<appSettings>(0).Add(<add key=<%= If(i = 0, "CoreUtWSUrl", "Url" & i) %> value=<%= If(urls(i), ServiceUrl(port)) %>/>)
        Next
        settings.Save(Path.Combine(dllFolder, "CoreUtAddress.config"))
        Return server
    End Function

    ''' <summary>
    ''' Every send uses user "mailer" and a fixed subject and body, so tests vary only the password,
    ''' addresses and attachment paths.
    ''' </summary>
    Private Function Send(ByVal password As String, ByRef eMsg As String, Optional ByVal from As String = "from@example.com", Optional ByVal sTo As String = "to@example.com", Optional ByVal cc As String = "", Optional ByVal bcc As String = "", Optional ByVal at1 As String = "", Optional ByVal at2 As String = "") As Boolean
        Dim utils As ICoreUtils = New CoreUtils()
        Return utils.SendMail("mailer", password, from, sTo, cc, bcc, "Quarterly report", "See attached.", at1, at2, eMsg)
    End Function

    <Theory>
    <InlineData("", "to@example.com", "", "", "Invalid From Address")>
    <InlineData("from@example.com", "not an address", "", "", "Invalid To Address")>
    <InlineData("from@example.com", "to@example.com", "cc@", "", "Invalid CC Address")>
    <InlineData("from@example.com", "to@example.com", "", "bcc.example.com", "Invalid BCC Address")>
    Public Sub BadAddressIsRefusedBeforeTheServiceIsCalled(ByVal from As String, ByVal sTo As String, ByVal cc As String, ByVal bcc As String, ByVal expected As String)
        Dim eMsg As String = ""
        Assert.False(Send("secret", eMsg, from, sTo, cc, bcc))
        Assert.Equal(expected, eMsg)
    End Sub

    <Fact>
    Public Sub MissingAttachmentIsRefusedBeforeTheServiceIsCalled()
        ' The work folder is never created in this test, so this path cannot exist.
        Dim missing As String = Path.Combine(work, "missing.pdf")
        Dim eMsg As String = ""
        Assert.False(Send("secret", eMsg, at2:=missing))
        Assert.Equal(String.Format("Error with Attachment {0}, Error Message: File '{0}' not found", missing), eMsg)
    End Sub

    <Fact>
    Public Sub SendDeliversTheMailWithCcAndBothAttachments()
        Dim server As CoreUtilityServer = StartService(FreePort(), Nothing, Nothing, Nothing)
        Try
            Dim at1 As String = Path.Combine(work, "report.pdf"), at2 As String = Path.Combine(work, "figures.xlsx")
            File.WriteAllText(at1, "%PDF-1.4")
            File.WriteAllText(at2, "sheet")
            ' eMsg starts as Nothing, so the later Equal("") proves that a successful send writes
            ' an empty message back.
            Dim eMsg As String = Nothing
            Assert.True(Send("secret", eMsg, cc:="cc@example.com", at1:=at1, at2:=at2))
            Assert.Equal("", eMsg)
            Dim mail As String = File.ReadAllText(Directory.GetFiles(outbox, "*.eml").Single())
            Assert.Contains("Cc: cc@example.com", mail)
            Assert.Contains("Subject: Quarterly report", mail)
            Assert.Contains("filename=report.pdf", mail)
            Assert.Contains("filename=figures.xlsx", mail)
        Finally
            server.Stop()
        End Try
    End Sub

    <Fact>
    Public Sub WrongServicePasswordReturnsTheServicesRefusal()
        Dim server As CoreUtilityServer = StartService(FreePort(), Nothing, Nothing, Nothing)
        Try
            Dim eMsg As String = ""
            Assert.False(Send("wrong", eMsg))
            Assert.Equal("Invalid service user name or password", eMsg)
        Finally
            server.Stop()
        End Try
    End Sub

    <Fact>
    Public Sub FailsOverToTheNextUrlSavesItAndThrowsWhenAllAreDead()
        Dim port As Integer = FreePort()
        ' Nothing listens on this second free port, so calls to this url fail to connect.
        Dim dead As String = ServiceUrl(FreePort())
        ' The config becomes CoreUtWSUrl=dead, Url1=live and Url2=dead, so CoreUt must move past
        ' the first url to succeed.
        Dim server As CoreUtilityServer = StartService(port, dead, Nothing, dead)
        Try
            ' A literal passed ByRef goes through a temporary, so the message is discarded.
            Assert.True(Send("secret", ""))
        Finally
            server.Stop()
        End Try
        ' After the successful send, the live url has become CoreUtWSUrl and the dead one has
        ' moved to Url1.
        Dim saved = XElement.Load(Path.Combine(dllFolder, "CoreUtAddress.config")).<appSettings>.<add>.ToDictionary(Function(a) a.@key, Function(a) a.@value)
        Assert.Equal(ServiceUrl(port), saved("CoreUtWSUrl"))
        Assert.Equal(dead, saved("Url1"))
        ' With the server stopped, every url is dead. The WebException escapes SendMail instead of
        ' being returned as False.
        Assert.Throws(Of Net.WebException)(Sub() Send("secret", ""))
    End Sub

    <Fact>
    Public Sub SendWritesItsStepsToActivityLog()
        Dim port As Integer = FreePort()
        Dim server As CoreUtilityServer = StartService(port, Nothing, Nothing, Nothing)
        ' The log is deleted after the server starts, so the ^ anchor below matches the first line
        ' written by this test's first send.
        File.Delete(Path.Combine(dllFolder, "Activity.log"))
        Try
            Assert.True(Send("secret", ""))
            'Sends at the same time share the log and still go through
            Dim sends = Enumerable.Range(0, 8).Select(Function(i) Threading.Tasks.Task.Run(Function() Send("secret", ""))).ToArray()
            Assert.All(sends, Sub(s) Assert.True(s.Result))
        Finally
            server.Stop()
        End Try
        Dim log As String = File.ReadAllText(Path.Combine(dllFolder, "Activity.log"))
        Assert.Matches("^\d\d-\d\d-\d\d \d\d:\d\d:\d\d\.\d{3}: xxxxxxx Starting Send mail", log)
        ' This line has no timestamp prefix, which shows that entries can be written bare, as
        ' LogActivity(..., False) does below.
        Assert.Contains(Environment.NewLine & "Validating input" & Environment.NewLine, log)
        Assert.Contains(": Current url to be attempted = " & ServiceUrl(port), log)
        Assert.Contains(": Exiting from SendMail function with value : True", log)
    End Sub

    <Fact>
    Public Sub LogIsStartedAfreshOver10MBAndNotWrittenWhenWriteLogIsFalse()
        Dim log As String = Path.Combine(dllFolder, "Activity.log")
        ' New Byte(10485760) {} holds 10485761 bytes, one more than 10 × 1024 × 1024, so the file
        ' is just over the 10 MB limit.
        File.WriteAllBytes(log, New Byte(10485760) {})
        Logger.LogActivity("after the cap", False)
        ' Only the new, unprefixed line remains, which shows the oversized file was replaced
        ' rather than appended to.
        Assert.Equal("after the cap" & Environment.NewLine, File.ReadAllText(log))
        ' The settings object is reached through reflection on My.MySettings.Default, and its
        ' indexer is called late-bound. WriteLog is restored in Finally so later tests still get a
        ' log.
        Dim settings As Object = GetType(CoreUtils).Assembly.GetType("CoreUt.My.MySettings").GetProperty("Default").GetValue(Nothing)
        settings("WriteLog") = False
        Try
            Logger.LogActivity("not written", False)
        Finally
            settings("WriteLog") = True
        End Try
        ' The unchanged content proves nothing was written while WriteLog was False.
        Assert.Equal("after the cap" & Environment.NewLine, File.ReadAllText(log))
    End Sub

    <Fact>
    Public Sub SendMailAsyncRaisesSendMailCompletedWithTheResult()
        Dim port As Integer = FreePort()
        ' No urls are given, so the config has no entries, and the service url is set directly on
        ' the proxy instead.
        Dim server As CoreUtilityServer = StartService(port)
        Try
            Dim completed As New Threading.Tasks.TaskCompletionSource(Of SvcCoreUtils.SendMailCompletedEventArgs)
            Dim service As New SvcCoreUtils.Service With {.Url = ServiceUrl(port)}
            AddHandler service.SendMailCompleted, Sub(sender, e) completed.SetResult(e)
            service.SendMailAsync("mailer", "secret", "from@example.com", "to@example.com", "", "", "Async", "Body", "", "", "", "", "")
            ' Waits at most 10000 ms for the SendMailCompleted handler to complete the
            ' TaskCompletionSource. The wait returns False if the event never fires.
            Assert.True(completed.Task.Wait(10000))
            Assert.True(completed.Task.Result.Result)
            Assert.Equal("", completed.Task.Result.eMsg)
        Finally
            server.Stop()
        End Try
    End Sub
End Class
