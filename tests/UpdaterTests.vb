Imports System.IO
Imports Xunit

''' <summary>
''' The updater's modes and its closing: the built updater started as its users start it (mono,
''' MONO_IOMAP=all, the display of the run), in a folder of its own, against the stand-in update
''' server.
''' </summary>
<Collection("stand-in")>
Public Class UpdaterTests
    Implements IDisposable

    Private ReadOnly servers As StandInServers
    ''' <summary>
    ''' xUnit makes a new instance for each test, so each test gets a fresh, empty folder of its
    ''' own, and Dispose deletes it afterwards.
    ''' </summary>
    Private ReadOnly folder As String = Directory.CreateDirectory(Path.Combine(Path.GetTempPath(), "belsania-updater-" & Guid.NewGuid().ToString("N"))).FullName
    ''' <summary>
    ''' Every process started through Start, so that Dispose can kill any that are still running.
    ''' </summary>
    Private ReadOnly started As New List(Of Process)
    Private ReadOnly library As Byte() = File.ReadAllBytes(StandInServers.Bin("belsanialog.dll"))
    ''' <summary>
    ''' The library with three ASCII bytes appended, so its content differs from library; byte
    ''' comparisons then show which copy ended up as belsanialog.dll.
    ''' </summary>
    Private ReadOnly newLibrary As Byte() = library.Concat(Text.Encoding.ASCII.GetBytes("NEW")).ToArray()
    ''' <summary>
    ''' The start marker program: each run appends a line to started.txt beside it, so that file's
    ''' appearance proves the application was started.
    ''' </summary>
    Private ReadOnly app As Byte() = File.ReadAllBytes(StandInServers.Bin("startmarker.exe"))

    ''' <summary>
    ''' Copies the updater, its config and the dlls it loads into the test folder, so the updater
    ''' runs from there and writes its log there.
    ''' </summary>
    Public Sub New(servers As StandInServers)
        Me.servers = servers
        For Each name As String In {"belsaniaupgradefile.exe", "belsaniaupgradefile.exe.config", "System.Resources.Extensions.dll",
                                    "System.Memory.dll", "System.Buffers.dll", "System.Numerics.Vectors.dll", "System.Runtime.CompilerServices.Unsafe.dll"}
            File.Copy(StandInServers.Bin(name), Path.Combine(folder, name))
        Next
    End Sub

    ''' <summary>
    ''' Runs the program under mono from the test folder with MONO_IOMAP=all, and records the
    ''' process for Dispose; an empty arguments string leaves only a trailing space.
    ''' </summary>
    Private Function Start(program As String, Optional arguments As String = "") As Process
        Dim info As New ProcessStartInfo("mono", program & " " & arguments)
        info.UseShellExecute = False
        info.WorkingDirectory = folder
        info.EnvironmentVariables("MONO_IOMAP") = "all"
        Dim process As Process = Process.Start(info)
        started.Add(process)
        Return process
    End Function

    Private Function Updater(Optional arguments As String = "") As Process
        Return Start("belsaniaupgradefile.exe", arguments)
    End Function

    ''' <summary>Waits for the text in the updater's log beside it, and returns the log.</summary>
    Private Function WaitForLog(text As String) As String
        Dim logFile As String = Path.Combine(folder, "belsania.upgrade.file.log")
        ' Re-reads the whole log on each poll, for up to 60 seconds, because the updater writes it
        ' while the test waits.
        If StandInServers.WaitUntil(Function() File.Exists(logFile) AndAlso File.ReadAllText(logFile).Contains(text), 60) Then Return File.ReadAllText(logFile)
        ' The message carries the log as it stands, or "no log", so a failed wait shows how far
        ' the updater got.
        Throw New TimeoutException(text & " not in the log: " & If(File.Exists(logFile), File.ReadAllText(logFile), "no log"))
    End Function

    Private Sub WaitForExit(process As Process)
        ' Fails the test if the updater has not ended within 60 seconds.
        Assert.True(process.WaitForExit(60000), "the updater did not exit by itself")
    End Sub

    Private Function Here(name As String) As String
        Return Path.Combine(folder, name)
    End Function

    Private Sub ServeNewLibrary(version As String)
        File.WriteAllBytes(Path.Combine(servers.Folder, "_belsanialog.dll"), newLibrary)
        servers.Serve("belsanialog.dll", version, servers.Url & "_belsanialog.dll")
        File.WriteAllBytes(Here("belsanialog.dll"), library)
    End Sub

    <Theory>
    <InlineData("", "1.0.0.1")>
    <InlineData("app upgrade", "1.1")>
    Public Sub UpgradeAllFilesReplacesANewerFileFromTheServer(arguments As String, version As String)
        ServeNewLibrary(version)

        Updater(arguments)

        Dim log As String = WaitForLog("INF_REPLACE_UPGRADE_APP")
        Assert.Contains("UPGRADE_FOUND: belsanialog.dll from version 1.0.0.0 to " & version, log)
        Assert.Contains("INF_COMPLETED_DOWNLOAD_FILE: TOTAL:1", log)
        Assert.Equal(newLibrary, File.ReadAllBytes(Here("belsanialog.dll")))
        ' The downloaded _belsanialog.dll must not remain once it has been moved into place.
        Assert.False(File.Exists(Here("_belsanialog.dll")))
    End Sub

    <Fact>
    Public Sub UpgradeAllFilesWithNothingNewerChangesNothing()
        ' Serves the same version the local library has, so nothing counts as newer.
        ServeNewLibrary("1.0.0.0")
        ' A dll without a version, and answers of the update server that are not XML.
        File.WriteAllText(Here("notes.dll"), "no version")
        ' Both names get answers that are not XML; the updater is still expected to finish with
        ' TOTAL:0 and log these files as not found.
        File.WriteAllText(Path.Combine(servers.Folder, "_xFKpcm.exe.xml"), "not xml")
        File.WriteAllText(Path.Combine(servers.Folder, "_belsaniaupgradefile.exe.xml"), "not xml")

        Updater()

        Dim log As String = WaitForLog("INF_COMPLETED_DOWNLOAD_FILE: TOTAL:0")
        Assert.Contains("UPGRADE_NOT_FOUND: belsanialog.dll version: 1.0.0.0", log)
        Assert.Contains("UPGRADE_NOT_FOUND: notes.dll", log)
        Assert.Contains("UPGRADE_NOT_FOUND: belsaniaupgradefile.exe version: 1.0.0.0", log)
        Assert.Equal(library, File.ReadAllBytes(Here("belsanialog.dll")))
    End Sub

    <Fact>
    Public Sub UpdateOneApplicationReplacesItAndStartsItAgain()
        File.WriteAllBytes(Here("app.exe"), app)
        Dim newApp As Byte() = app.Concat(Text.Encoding.ASCII.GetBytes("NEW")).ToArray()
        ' The replacement sits beside the updater as _app.exe; nothing is put on the server for
        ' it.
        File.WriteAllBytes(Here("_app.exe"), newApp)

        WaitForExit(Updater("app.exe"))

        ' The log names the full path of the restarted application.
        Dim log As String = WaitForLog("INF_START_PROCESS: " & Here("app.exe"))
        Assert.Contains("INF_UPGRADE_THREAD_COMPLETED", log)
        Assert.Contains("UPGRADE_NOT_FOUND: app.exe", log)
        Assert.Equal(newApp, File.ReadAllBytes(Here("app.exe")))
        Assert.False(File.Exists(Here("_app.exe")))
        WaitForFile(Here("started.txt"))
    End Sub

    <Fact>
    Public Sub UpdateOfAnApplicationThatIsNotThereReplacesNothing()
        ' Only the pending _app.exe exists, so app.exe is missing.
        File.WriteAllBytes(Here("_app.exe"), app)

        WaitForExit(Updater("app.exe"))

        Dim log As String = WaitForLog("INF_UPGRADE_THREAD_COMPLETED")
        Assert.Contains("ERR_INIT_APP_NOT_EXISTS:app.exe", log)
        Assert.DoesNotContain("INF_REPLACE_UPGRADE_APP", log)
        Assert.False(File.Exists(Here("app.exe")))
    End Sub

    <Fact>
    Public Sub RestartStartsTheApplicationAgainAndExits()
        File.WriteAllBytes(Here("app.exe"), app)

        WaitForExit(Updater("app restart"))

        Assert.Contains("INF_INIT_APP_EXISTS:app.exe", WaitForLog("INF_APP_SET_EXE"))
        WaitForFile(Here("started.txt"))
        ' Restart mode leaves the application file as it was.
        Assert.Equal(app, File.ReadAllBytes(Here("app.exe")))
    End Sub

    <Fact>
    Public Sub ClosingTheWindowMovesAPendingFileIntoPlace()
        ServeNewLibrary("1.0.0.0")
        ' A window manager is needed for wmctrl and xdotool to find and close the window; the
        ' Finally kills it even when an assertion fails.
        Using windowManager As Process = Process.Start("openbox")
            Try
                Dim updater As Process = Me.Updater()
                WaitForLog("INF_COMPLETED_DOWNLOAD_FILE")
                File.WriteAllBytes(Here("_belsanialog.dll"), newLibrary)

                ' Closing the window through the window manager, as its close button does.
                Dim window As String = WaitForWindow()
                ' Asks the window manager to close the window with the given id, the same request
                ' a close button makes.
                Process.Start("wmctrl", "-i -c " & window).WaitForExit()

                WaitForExit(updater)
                Assert.Contains("INF_CLOSE_APP_AND_TRY_CHECK_FILES", WaitForLog("INF_REPLACE_UPGRADE_APP"))
                Assert.Equal(newLibrary, File.ReadAllBytes(Here("belsanialog.dll")))
            Finally
                windowManager.Kill()
            End Try
        End Using
    End Sub

    <Fact>
    Public Sub ZamknijButtonEndsTheUpdater()
        Using windowManager As Process = Process.Start("openbox")
            Try
                Dim updater As Process = Me.Updater()
                WaitForLog("INF_COMPLETED_DOWNLOAD_FILE")

                ' Zamknij is the first control in the tab order, so it has the focus.
                Process.Start("xdotool", "key --window " & WaitForWindow() & " Return").WaitForExit()

                WaitForExit(updater)
            Finally
                windowManager.Kill()
            End Try
        End Using
    End Sub

    ''' <summary>The updater's window, as the window manager lists it.</summary>
    Private Function WaitForWindow() As String
        ' The first space-separated token of "wmctrl -l" output is a window id, so this relies on
        ' the updater's window being listed first.
        Dim list As New ProcessStartInfo("wmctrl", "-l") With {.UseShellExecute = False, .RedirectStandardOutput = True}
        Dim windows As String = ""
        If StandInServers.WaitUntil(Function()
                                        ' Each poll starts a new wmctrl and reads its whole
                                        ' output; polling stops once the output is not empty, or
                                        ' after 10 seconds.
                                        windows = Process.Start(list).StandardOutput.ReadToEnd()
                                        Return windows.Length > 0
                                    End Function, 10) Then Return windows.Split(" "c)(0)
        Throw New TimeoutException("no window")
    End Function

    Private Shared Sub WaitForFile(file As String)
        ' Polls for up to 20 seconds, because the started application writes the file after the
        ' updater has gone.
        Assert.True(StandInServers.WaitUntil(Function() IO.File.Exists(file), 20), file & " was not written")
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' Kills only the processes still running, so that the folder they run from can then be
        ' deleted.
        For Each process As Process In started
            If Not process.HasExited Then process.Kill()
        Next
        Directory.Delete(folder, True)
    End Sub
End Class
