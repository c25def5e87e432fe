'The tests share Activity.log beside CoreUt.dll, so none runs in parallel.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

Public Class SendMailTests
    Private ReadOnly dllFolder As String = Path.GetDirectoryName(GetType(CoreUtils).Assembly.Location)
    Private ReadOnly work As String = Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString())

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
        Dim missing As String = Path.Combine(work, "missing.pdf")
        Dim eMsg As String = ""
        Assert.False(Send("secret", eMsg, at2:=missing))
        Assert.Equal(String.Format("Error with Attachment {0}, Error Message: File '{0}' not found", missing), eMsg)
    End Sub
End Class
