Imports System.IO
Imports System.Text.RegularExpressions
Imports System.Xml.Linq
Imports belsania.log
Imports Xunit

''' <summary>The logs of logi and minilog, the UDP broadcast and the log console.</summary>
<Collection("stand-in")>
Public Class LogTests
    Implements IDisposable

    Private ReadOnly folder As String = Directory.CreateDirectory(Path.Combine(Path.GetTempPath(), "belsania-log-" & Guid.NewGuid().ToString("N"))).FullName

    ''' <summary>A logi or a minilog of the library, or the updater's copy of one ("001 logi"), in the
    ''' folder given (they share no type, so the tests call them late bound).</summary>
    Friend Shared Function NewLog(kind As String, logFolder As String, name As String, Optional xml As Boolean = False, Optional limit As Long = 512 * 1024) As Object
        ' The Boolean becomes the numeric log type, 1 for XML and 0 for plain. The size limit is
        ' passed through unchanged.
        Dim type As Integer = If(xml, 1, 0)
        Select Case kind
            Case "logi" : Return New logi(logFolder, name, type, limit)
            Case "minilog" : Return New minilog(logFolder, name, type, limit)
            Case "001 logi" : Return New belsania.upgrade.file.logi(logFolder, name, type, limit)
            Case Else : Return New belsania.upgrade.file.minilog(logFolder, name, type, limit)
        End Select
    End Function

    Private Function NewLog(kind As String, name As String, Optional xml As Boolean = False, Optional limit As Long = 512 * 1024) As Object
        Return NewLog(kind, folder, name, xml, limit)
    End Function

    <Theory>
    <InlineData("logi")>
    <InlineData("minilog")>
    <InlineData("001 logi")>
    <InlineData("001 minilog")>
    Public Sub PlainLogHasHeaderThenTimeAndTextLines(kind As String)
        ' The name "App.exe" gives the file App.log, as the read below shows.
        Dim log As Object = NewLog(kind, "App.exe")
        log.dodaj("first")
        log.dodaj(New Exception("Denied"), "Save")
        log.dodaj(New Exception("Denied"))
        log.dodaj(Nothing, "text only")
        ' A second log in the same folder must write to its own file and leave App.log's entries
        ' alone.
        NewLog(kind, "Other").dodaj("other")

        Dim lines As String() = File.ReadAllLines(Path.Combine(folder, "App.log"))
        Assert.StartsWith("START LOG ERROR ON #", lines(0))
        ' The greedy ".*" makes the group the text after the last " - " on each line after the
        ' header. None of these entries contains " - " itself.
        Dim entries As String() = lines.Skip(1).Select(Function(line) Regex.Match(line, "^\S.* - (.*)$").Groups(1).Value).ToArray()
        ' An exception with text gives "text [message] " with a trailing space. One without text
        ' gives its message alone, and Nothing with text gives the text alone.
        Assert.Equal({"first", "Save [Denied] ", "Denied", "text only"}, entries)
        Assert.True(File.Exists(Path.Combine(folder, "Other.log")))
    End Sub

    <Theory>
    <InlineData("logi")>
    <InlineData("minilog")>
    <InlineData("001 logi")>
    <InlineData("001 minilog")>
    Public Sub LogThatCannotBeCreatedThrowsNothing(kind As String)
        ' The folder "missing" is never created, so every write fails. dodaj must swallow the
        ' failure and create nothing, not even the folder.
        Dim log As Object = NewLog(kind, Path.Combine(folder, "missing"), "App")

        log.dodaj("entry")
        log.dodaj(New Exception("Denied"), "Save")

        Assert.Empty(Directory.GetFiles(folder, "*", SearchOption.AllDirectories))
    End Sub

    <Theory>
    <InlineData("logi")>
    <InlineData("minilog")>
    Public Sub LogPastItsLimitMovesToTheNextFreeNumber(kind As String)
        ' With a 10-byte limit every entry overflows the file. "first" moves to App.log.0.log,
        ' "second" to App.log.1.log (the next free number), and "third" stays alone in App.log.
        Dim log As Object = NewLog(kind, "App", limit:=10)
        log.dodaj("first")
        log.dodaj("second")
        log.dodaj("third")

        Dim logFile As String = Path.Combine(folder, "App.log")
        Assert.Contains(" - first", File.ReadAllText(logFile & ".0.log"))
        Assert.EndsWith(" - second", File.ReadAllText(logFile & ".1.log").TrimEnd())
        Assert.Single(File.ReadAllLines(logFile))
        Assert.EndsWith(" - third", File.ReadAllText(logFile).TrimEnd())
    End Sub

    <Theory>
    <InlineData("logi")>
    <InlineData("minilog")>
    Public Sub XmlEntriesAreLogInfoFragments(kind As String)
        Dim log As Object = NewLog(kind, "App.log", xml:=True)
        log.dodaj("plain")
        log.dodaj(New Exception("boom"), "failed")

        ' Each line must parse on its own as an XElement, so entries are single-line fragments
        ' with no root element around them.
        Dim entries = File.ReadAllLines(Path.Combine(folder, "App.log")).Select(Function(line) XElement.Parse(line)).ToArray()
        Assert.Equal(2, entries.Length)
        Assert.All(entries, Sub(entry) Assert.Equal("LogInfo", entry.Name.LocalName))
        Assert.NotEmpty(entries(0).Element("Time").Value)
        ' An entry without an exception stores NO_DATA in exMessage.
        Assert.Equal({"plain", "NO_DATA"}, {entries(0).Element("txt").Value, entries(0).Element("exMessage").Value})
        Assert.Equal({"failed", "boom"}, {entries(1).Element("txt").Value, entries(1).Element("exMessage").Value})
    End Sub

    <Fact>
    Public Sub PlainEntriesGoOverUdpToTheServer()
        Dim received As New Concurrent.BlockingCollection(Of String)
        Dim server As New UDP.Server(50099)
        AddHandler server.MessageReceived, Sub(ByRef client As UDP.Server, data() As Byte) received.Add(Text.Encoding.UTF8.GetString(data))
        server.Start()
        Try
            ' The name is already a full path inside folder, and Path.Combine returns that
            ' absolute second part unchanged, so the log is folder/Udp.log.
            Dim log As New logi(folder, Path.Combine(folder, "Udp"))
            log.WriteSendToUdp = True
            log.dodaj("zażółć over udp")
            Dim message As String = Nothing
            Assert.True(received.TryTake(message, 5000))
            ' The datagram reads machine name, dash, time, dash, text. It is decoded as UTF-8, so
            ' the Polish letters must come through intact.
            Assert.Matches("^" & Regex.Escape(Environment.MachineName) & "-\S.*-zażółć over udp$", message)
            Assert.EndsWith(" - zażółć over udp", File.ReadAllLines(Path.Combine(folder, "Udp.log")).Last())

            ' An address that cannot be used must neither throw nor send anything. The one-second
            ' wait confirms that no datagram arrives.
            Call New UDP.Client().Broadcast("no address", 50099, "lost")
            Assert.False(received.TryTake(message, 1000))
        Finally
            ' Shutting down in Finally frees port 50099 even when an assertion fails, so later
            ' tests can bind it.
            server.ShutDown()
        End Try
    End Sub

    <Fact>
    Public Sub LogConsoleOpensWithItsTitle()
        Using console As New frmLogConsole()
            console.Show()
            Windows.Forms.Application.DoEvents()
            Assert.True(console.Visible)
            Assert.Equal("BelsaNia Log Console", console.Text)
        End Using
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Directory.Delete(folder, True)
    End Sub
End Class
