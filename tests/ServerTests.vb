Imports System.IO
Imports belsania.log
Imports Xunit

''' <summary>Against the stand-in servers: the mail of the logs, the upgrade check and the report
''' to the log server.</summary>
<Collection("stand-in")>
Public Class ServerTests

    Private ReadOnly servers As StandInServers
    ' SendLogsViaMail mails and deletes the logs of the program's folder, the folder of the tests; the
    ' logs are written there, and it is the current folder too.
    Private Shared ReadOnly programFolder As String = AppDomain.CurrentDomain.BaseDirectory

    Public Sub New(servers As StandInServers)
        Me.servers = servers
        ' LogText, the log check and the mail's relative file names resolve against the program
        ' folder only because the constructor makes it current before each test.
        Environment.CurrentDirectory = programFolder
    End Sub

    Private Shared Function NewLog(kind As String) As Object
        ' The log is written to the program folder as mail-<kind>.log, which is where
        ' SendLogsViaMail looks for logs.
        Return LogTests.NewLog(kind, programFolder, "mail-" & kind)
    End Function

    Private Shared Function LogText(kind As String) As String
        Return If(File.Exists("mail-" & kind & ".log"), File.ReadAllText("mail-" & kind & ".log"), "")
    End Function

    Private Function SendWithSmtpHost(log As Object, host As String) As Boolean
        Environment.SetEnvironmentVariable("BELSANIA_SMTP_HOST", host)
        Try
            Return log.SendLogsViaMail()
        Finally
            ' The host is reset to "localhost", not to its previous value, so the other tests in
            ' the collection rely on the servers listening there.
            Environment.SetEnvironmentVariable("BELSANIA_SMTP_HOST", "localhost")
        End Try
    End Function

    <Theory>
    <InlineData("logi")>
    <InlineData("minilog")>
    Public Sub SendLogsViaMailMailsTheLogsOverTlsAndDeletesThem(kind As String)
        Dim log As Object = NewLog(kind)
        log.dodaj("entry to mail")
        Dim before As String() = servers.Mails()

        Assert.True(log.SendLogsViaMail())

        ' Removing the earlier files leaves exactly one new file. Single fails if the send wrote
        ' none or more than one.
        Dim mail As String = File.ReadAllText(servers.Mails().Except(before).Single())
        Assert.Contains("Subject: Log error from app mail-" & kind, mail)
        Assert.Contains("filename=mail-" & kind & ".log", mail)
        ' A successful send deletes the log. If the file no longer exists, LogText returns an
        ' empty string.
        Assert.DoesNotContain("entry to mail", LogText(kind))
    End Sub

    <Fact>
    Public Sub LogiTriesPort465OverTlsWhen587DoesNotAnswer()
        ' The stand-in answers on 127.0.0.2 at port 465 alone, and takes AUTH only after STARTTLS.
        Dim log As Object = NewLog("logi")
        Dim before As String() = servers.Mails()

        ' Only a fallback from 587 to 465 on the same host can succeed here, since nothing answers
        ' on 587 at 127.0.0.2.
        Assert.True(SendWithSmtpHost(log, "127.0.0.2"))

        Assert.Single(servers.Mails().Except(before))
    End Sub

    <Theory>
    <InlineData("logi")>
    <InlineData("minilog")>
    <InlineData("001 logi")>
    <InlineData("001 minilog")>
    Public Sub SendLogsViaMailWithoutMailServerKeepsTheLogsOpenToWrite(kind As String)
        Dim log As Object = NewLog(kind)
        log.dodaj("entry to keep")

        Assert.False(SendWithSmtpHost(log, "127.0.0.3"))

        log.dodaj("entry after the send")
        Assert.Contains("entry to keep", LogText(kind))
        Assert.Contains("entry after the send", LogText(kind))
    End Sub

    <Theory>
    <InlineData("1.2.4", True, False)>
    <InlineData("2.0", True, False)>
    <InlineData("1.2.3", False, False)>
    <InlineData("1.2.x", False, True)>
    Public Sub RunCheckUpgradeComparesTheServerVersion(serverVersion As String, newer As Boolean, failed As Boolean)
        servers.Serve("app.exe", serverVersion)
        Dim table As DataTable = Nothing
        Dim errors As Exception = Nothing

        ' Versions compare part by part: 1.2.4 and 2.0 are newer than 1.2.3, and 1.2.3 equals it.
        ' 1.2.x cannot be compared, so the result is False with an error, yet the table still
        ' holds the served value.
        Assert.Equal(newer, New upgrade().RunCheckUpgrade("app.exe", "1.2.3", table, errors))

        Assert.Equal(serverVersion, table.Rows(0).Item("Version"))
        Assert.Equal(failed, errors IsNot Nothing)
    End Sub

    <Fact>
    Public Sub UpgradeCheckWithNoTableFromTheServerIsFalse()
        Dim table As DataTable = Nothing
        Dim errors As Exception = Nothing
        ' For a program the server serves "_" + name + ".xml". This one holds text that is not
        ' XML, so no table can be read from it.
        File.WriteAllText(Path.Combine(servers.Folder, "_not-xml.exe.xml"), "not xml")

        Assert.False(New upgrade().RunCheckUpgrade("not-xml.exe", "1.0.0.0", table, errors))
        Assert.NotNull(errors)
        ' A program the server lacks gives 404. This overload has no error argument and leaves an
        ' empty table.
        Assert.False(New upgrade().RunCheckUpgrade("not-served.exe", "1.0.0.0", table))
        Assert.Equal(0, table.Rows.Count)
        ' When the server has no version file, CheckAppVersion falls back to 0.0.0.0.
        Assert.Equal("0.0.0.0", New upgrade().CheckAppVersion("not-served.exe"))

        ' The log is named after the program, or after the library where there is none (the test runner).
        Dim log As String = If(Reflection.Assembly.GetEntryAssembly(), GetType(upgrade).Assembly).GetName().Name & ".log"
        ' Failed downloads are logged as ERR_DOWNLOAD_DATA in the log named above, which lies in
        ' the current folder.
        Assert.Contains("ERR_DOWNLOAD_DATA", File.ReadAllText(log))
    End Sub

    <Fact>
    Public Sub CheckAppVersionReturnsTheServedVersion()
        File.WriteAllText(Path.Combine(servers.Folder, "_app.exe.txt"), "2.0.1.7")

        Assert.Equal("2.0.1.7", New upgrade().CheckAppVersion("app.exe"))
    End Sub

    <Fact>
    Public Sub SendInfoReportsTheApplicationToTheLogServer()
        ' Its Base64 form, WmFtw7N3aWVuaWF+MQ==, holds a plus sign.
        Dim answer As String = New loginServer("Zamówienia~1", "2.1.0").SendInfo()

        Dim stored As String = File.ReadAllLines(Path.Combine(servers.Folder, "log_app2.txt")).Last()
        Assert.Equal(stored, answer)
        ' The server decodes '+' in form fields as a space. The app name comes back whole only if
        ' the client percent-encodes the '+' in its Base64. The field "work" is sent empty.
        Assert.Equal({"ip=127.0.0.1", "work=", "app=Zamówienia~1", "app_ver=2.1.0"}, stored.Split(ControlChars.Tab).Take(4))
        ' The last two fields, user and domain, both carry the machine name on this machine.
        Assert.EndsWith(vbTab & "user=" & Environment.MachineName & vbTab & "domain=" & Environment.MachineName, stored)
    End Sub
End Class
