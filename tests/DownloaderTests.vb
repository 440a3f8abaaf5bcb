Imports System.IO
Imports System.Threading
Imports System.Windows.Forms
Imports belsania.upgrade.file.belsania.net.downloader
Imports Xunit

''' <summary>The updater's FileDownloader, used as main uses it: filled, started, and waited for on
''' the form's thread while it pumps its messages.</summary>
<Collection("stand-in")>
Public Class DownloaderTests
    Implements IDisposable

    Private ReadOnly servers As StandInServers
    ''' <summary>
    ''' Each test gets its own fresh folder under the temp path, because xUnit builds a new instance
    ''' for every test. Dispose deletes the folder with its contents, so the two Facts never see
    ''' each other's files.
    ''' </summary>
    Private ReadOnly target As String = Directory.CreateDirectory(Path.Combine(Path.GetTempPath(), "belsania-download-" & Guid.NewGuid().ToString("N"))).FullName
    Private ReadOnly events As New List(Of String)

    Public Sub New(servers As StandInServers)
        Me.servers = servers
    End Sub

    Private Sub Download(ParamArray names As String())
        Dim previous As SynchronizationContext = SynchronizationContext.Current
        ' With this context installed, Start captures it and every event is posted back to this
        ' thread. Finally restores the previous context, so later tests find the thread as it was.
        SynchronizationContext.SetSynchronizationContext(New WindowsFormsSynchronizationContext())
        Dim formThread As Integer = Thread.CurrentThread.ManagedThreadId
        Dim downloader As New FileDownloader(False)
        ' Events that arrive on any other thread get the prefix "other thread: ". An exact match
        ' of the expected list therefore also proves that every event was marshalled.
        Dim record = Sub(text As String) events.Add(If(Thread.CurrentThread.ManagedThreadId = formThread, text, "other thread: " & text))
        AddHandler downloader.CalculatingFileSize, Sub(sender, fileNumber) record("size " & fileNumber)
        AddHandler downloader.FileDownloadAttempting, Sub(sender, e) record("attempt " & downloader.CurrentFile.Path.Substring(servers.Url.Length))
        AddHandler downloader.FileDownloadStarted, Sub(sender, e) record("start " & downloader.CurrentFile.Name)
        ' ProgressChanged fires once per whole percent. Only the first one is kept, so the
        ' expected list does not depend on how the reads happen to split.
        AddHandler downloader.ProgressChanged, Sub(sender, e) If Not events.Contains("progress") Then record("progress")
        AddHandler downloader.Completed, Sub(sender, e) record("completed")
        Try
            With downloader
                .DeleteCompletedFilesAfterCancel = True
                .SupportsProgress = True
                .LocalDirectory = target
                .Files.Clear()
                For Each name As String In names
                    .Files.Add(New FileDownloader.FileInfo(servers.Url & name))
                Next
                .Start()
            End With
            Dim until As DateTime = DateTime.Now.AddSeconds(30)
            ' Posted events run only while messages are pumped, and IsBusy is cleared inside the
            ' last posted callback. Without DoEvents this loop would run until the 30-second
            ' bound.
            While downloader.IsBusy AndAlso DateTime.Now < until
                Application.DoEvents()
            End While
        Finally
            SynchronizationContext.SetSynchronizationContext(previous)
        End Try
    End Sub

    <Fact>
    Public Sub DownloadsEachFileUnderItsNameWithEventsOnTheFormThread()
        ' 200000 bytes span several 64 KiB reads, so progress is raised. The 0..250 pattern lets
        ' the byte compare catch any misplaced block.
        Dim one As Byte() = Enumerable.Range(0, 200000).Select(Function(i) CByte(i Mod 251)).ToArray()
        File.WriteAllBytes(Path.Combine(servers.Folder, "_one.dll"), one)
        File.WriteAllText(Path.Combine(servers.Folder, "_two.exe"), "two")

        Download("_one.dll", "_two.exe")

        Assert.Equal({"size 1", "size 2", "attempt _one.dll", "start _one.dll", "progress", "attempt _two.exe", "start _two.exe", "completed"}, events)
        Assert.Equal(one, File.ReadAllBytes(Path.Combine(target, "_one.dll")))
        Assert.Equal("two", File.ReadAllText(Path.Combine(target, "_two.exe")))
    End Sub

    <Fact>
    Public Sub FileTheServerLacksIsLeftOutAndTheRestDownloaded()
        File.WriteAllText(Path.Combine(servers.Folder, "_two.exe"), "two")

        ' The server answers 404 for _missing.dll. Its size counts as 0, and GetResponse throws
        ' before FileDownloadStarted and before the target file is created, so only _two.exe is
        ' written.
        Download("_missing.dll", "_two.exe")

        Assert.Equal("completed", events.Last())
        Assert.DoesNotContain("start _missing.dll", events)
        Assert.Equal({"_two.exe"}, Directory.GetFiles(target).Select(Function(file) Path.GetFileName(file)))
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Directory.Delete(target, True)
    End Sub
End Class
