Imports System
Imports System.IO
Imports System.Xml
Imports System.Security
Imports System.Net
Imports System.Diagnostics
Imports System.Data
Imports System.Threading

''' <summary>
''' Updates a target program, restarts it, or scans a directory for newer program files and
''' downloads them, depending on the command-line arguments. On load, the first argument names the
''' target program and the second picks the mode. "restart" runs the restarter worker, "upgrade" or
''' no arguments runs UpgradeAllFiles directly, and any other value runs the update worker. The
''' update worker kills the target and moves its underscore-prefixed copy over it. When it
''' completes, UpgradeAllFiles queues download URLs for the downloader, RenameUpgradeFiles moves
''' underscore-prefixed .exe and .dll files over their originals, and the target is started again.
''' </summary>
Public Class main
    Dim app_start As DateTime = DateTime.Now
    Dim arg As String
    Dim app As String
    Dim log_info As String
    ''' <summary>
    ''' The log sits next to the updater executable, not next to the target program.
    ''' </summary>
    Dim log_file As String = My.Application.Info.DirectoryPath & "\belsania.upgrade.file.log"
    ''' <summary>
    ''' The target program's file. Only update_DoWork assigns it. While it is Nothing,
    ''' UpgradeAllFiles and RenameUpgradeFiles work in the updater's own directory.
    ''' </summary>
    Dim fi As FileInfo
    ''' <summary>
    ''' Shown in the success message when reading the new file's version fails.
    ''' </summary>
    Dim fileVer As String = "0.0.0.0"
    ''' <summary>
    ''' Set to True only when reading the arguments throws. It is checked at the end of main_Load.
    ''' </summary>
    Dim main_exit As Boolean = False
    Private _NormalHeight As Integer = 200
    ''' <summary>
    ''' Used when there are no arguments, so the list of scanned files is visible during the
    ''' download.
    ''' </summary>
    Private _DownloadHeight As Integer = 400
#Region "Downloader"

    

    'Obiekt pobieracza plików realizujący zadeklarowane zadania
    Private WithEvents downloader As New belsania.net.downloader.FileDownloader(False)   'Deklaracja pobieracza

    'Lista plików do pobrania
    Private _fileList As New List(Of String)                'Kolekcja adresów plików do pobrania


#End Region
    ''' <summary>
    ''' Last attempt to move pending underscore-prefixed files into place, for example ones that
    ''' were locked during an earlier rename.
    ''' </summary>
    Private Sub main_FormClosed(sender As Object, e As FormClosedEventArgs) Handles Me.FormClosed
        dodaj_log("INF_CLOSE_APP_AND_TRY_CHECK_FILES")
        Try
            Me.RenameUpgradeFiles()
        Catch ex As Exception
            dodaj_log("ERR_UPGRADE_RENAME_FILES_AFTER_CLOSE: " & ex.Message)
        End Try

    End Sub

    Private Sub main_Load(sender As Object, e As EventArgs) Handles Me.Load
        ListView1.Items.Clear()
        Me.Size = New Size(Me.Width, _NormalHeight)
        Info.Text = "Proszę czekać..."
        ' The base address comes from the BELSANIA_UPGRADES_URL environment variable, with a
        ' fallback. Nothing is inserted between base and file name, so the base must end with a
        ' slash.
        Dim srv_update As String = If(Environment.GetEnvironmentVariable("BELSANIA_UPGRADES_URL"), "https://updates.example/upgrades/") & "_xFKpcm.exe.xml"
        Dim xmlFromDownload As String = String.Empty

        ' A WebException leaves xmlFromDownload empty, so no table is parsed. Other exceptions are
        ' not caught here.
        Try
            xmlFromDownload = HttpGet(srv_update)
        Catch ex As WebException
        End Try

        Dim dt_main_upgrade As DataTable = Nothing
        ' Only a non-empty response is parsed. A parse error leaves dt_main_upgrade as Nothing.
        Try
            If xmlFromDownload.Length > 0 Then dt_main_upgrade = DataTableFromXmlString(xmlFromDownload)
        Catch ex As Exception
        End Try

        If My.Application.CommandLineArgs.Count > 0 Then
            Try
                app = My.Application.CommandLineArgs.Item(0)
                If My.Application.CommandLineArgs.Count > 1 Then arg = My.Application.CommandLineArgs.Item(1)
            Catch ex As Exception
                dodaj_log("ERR_INIT_" & ex.Message)
                main_exit = True
            End Try

            ' The comparison is case-sensitive. With a single argument, arg stays Nothing and the
            ' update worker runs.
            If arg = "restart" Then
                If Not restarter.IsBusy Then
                    restarter.RunWorkerAsync()
                    Info.Text = "Uruchamiam moduł restartu."
                End If
            ElseIf arg = "upgrade" Then
                ' Runs on the UI thread and returns only after the downloader is no longer busy.
                UpgradeAllFiles()
                main_exit = False
            Else
                If Not update.IsBusy Then
                    dodaj_log("INF_START_UPDATE_THREAD")
                    update.RunWorkerAsync()
                    Info.Text = "Uruchamiam moduł aktualizacji."
                End If
            End If
        Else
            Me.Size = New Size(Me.Width, _DownloadHeight)
            UpgradeAllFiles()
            main_exit = False
        End If

        ' The message loop ends here only when reading the arguments failed. Otherwise the form
        ' stays open until a worker finishes or Cancel is clicked.
        If main_exit Then Application.ExitThread()
    End Sub

    ''' <summary>
    ''' Returns ProductVersion, while UpgradeAllFiles shows FileVersion. FileVersionInfo throws if
    ''' the file does not exist.
    ''' </summary>
    Private Function GetAppVersion(appFile As String) As String

        Dim fileVersion As String
        Dim appVersion As FileVersionInfo = FileVersionInfo.GetVersionInfo(appFile)
        fileVersion = appVersion.ProductVersion

        Return fileVersion

    End Function

    ''' <summary>
    ''' Compares the name exactly and case-sensitively with Process.ProcessName, which has no
    ''' ".exe". The first match returns True, so with kill set only that one process is killed.
    ''' Returns False when nothing matches or enumeration throws.
    ''' </summary>
    Private Function GetProcessList(ByVal name As String, ByVal kill As Boolean) As Boolean
        Try
            Dim xProc() As Process
            xProc = Process.GetProcesses()
            For Each proc In xProc
                If proc.ProcessName = name Then
                    If kill Then
                        proc.Kill()
                        dodaj_log("INFO_PROCESS_FIND_AND_KILL_" & name)
                    End If
                    Return True
                End If
            Next
        Catch ex As Exception
            dodaj_log("ERR_PROCESS_LISTS_" & ex.Message)
            Return False
        End Try
        Return False
    End Function

    ''' <summary>
    ''' Creates the log with a machine-information header when it is missing. That header step is
    ''' outside the Try, so its errors reach the caller, while errors writing the entry are
    ''' swallowed.
    ''' </summary>
    Public Function dodaj_log(ByVal txt As String)

        If IO.File.Exists(Me.log_file) = False Then
            Dim sw As New StreamWriter(Me.log_file, False)
            sw.WriteLine("START LOG ERROR ON " & _
                        "#" & My.Computer.Info.OSFullName.ToString & _
                        "#" & My.Computer.Info.OSVersion.ToString & _
                        "#" & My.Computer.Info.TotalVirtualMemory & _
                        "#" & My.Computer.Name.ToString & _
                        "#" & My.User.CurrentPrincipal.ToString)
            sw.Close()
        End If
        Try
            write_to_file(txt)
        Catch ex As Exception

        End Try

        Return Nothing
    End Function

    ''' <summary>
    ''' Opens the file in append mode for each entry, so nothing stays locked between calls.
    ''' </summary>
    Private Function write_to_file(ByVal txt_log As String)
        Dim sw As New StreamWriter(Me.log_file, True)
        sw.WriteLine(DateTime.Now & " - " & txt_log)
        sw.Close()
        sw.Dispose()
        Return Nothing
    End Function

    ''' <summary>
    ''' Elapsed time from start_date to now, for example app_start.
    ''' </summary>
    Public Function work_date(ByVal start_date As DateTime) As TimeSpan
        Dim TimeSpent As TimeSpan = DateTime.Now.Subtract(start_date)
        Return TimeSpent
    End Function

#Region "Backgound Worker Update"
    ''' <summary>
    ''' Runs on the background thread. Each early Exit Sub still leads to update_RunWorkerCompleted,
    ''' which tries to start fi.
    ''' </summary>
    Private Sub update_DoWork(sender As Object, e As System.ComponentModel.DoWorkEventArgs) Handles update.DoWork
        'sprawdz czy istnieje plik exe
        If app.Contains(".exe") = False Then
            ' Contains, not EndsWith: "prog" becomes "prog.exe", while "prog.exe.bak" is left as
            ' it is.
            app = app & ".exe"
            dodaj_log("INF_APP_SET_EXE")
        End If
        ' First tried relative to the current directory, then in the updater's directory.
        fi = New FileInfo(app)
        If fi.Exists = True Then
            dodaj_log("INF_INIT_APP_EXISTS:" & app)
        Else
            Dim new_file_app As String = My.Application.Info.DirectoryPath & "\" & app
            Dim new_fi As New FileInfo(new_file_app)
            If new_fi.Exists Then
                dodaj_log("ERR_INIT_APP_NOT_EXISTS:" & app & " FIND IN " & new_file_app)
                app = new_file_app
                'ponownie foemujemy plik z exe.
                fi = New FileInfo(app)
            Else
                update.ReportProgress(0, "Brak pliku z aktualizacją programu.")
                Threading.Thread.Sleep(5000)
                dodaj_log("ERR_INIT_APP_NOT_EXISTS:" & app)
                Exit Sub
            End If
        End If
        Application.DoEvents()
        ' The running instance must end before its executable can be deleted. For example,
        ' "prog.exe" is looked up as process "prog".
        If GetProcessList(fi.Name.Replace(".exe", ""), True) Then
            update.ReportProgress(0, "Program został zakończony")
        End If

        'sprawdz czy istnieje plik z aktualizacją
        Threading.Thread.Sleep(2000)
        ' The new version is expected beside the old one with a leading underscore, for example
        ' C:\App\prog.exe and C:\App\_prog.exe.
        If IO.File.Exists(fi.DirectoryName & "\" & "_" & fi.Name) = False Then
            update.ReportProgress(0, "Brak pliku z aktualizacją programu.")
            Threading.Thread.Sleep(5000)
            dodaj_log("ERR_UPGRADE_APP_NOT_EXISTS")
            Exit Sub
        End If

        'kasuj plik starego programu
        If IO.File.Exists(fi.DirectoryName & "\" & fi.Name) Then
            Try
                IO.File.Delete(fi.DirectoryName & "\" & fi.Name)
            Catch ex As Exception
                dodaj_log("ERR_DELETE_APP_" & ex.Message)
            End Try
            update.ReportProgress(0, "Instaluję aktualizacje")
        Else
            dodaj_log("ERR_DEL_APP_NOTFOUND:_" & fi.Name)
        End If
        If IO.File.Exists(fi.DirectoryName & "\" & "_" & fi.Name) Then
            Try
                IO.File.Move(fi.DirectoryName & "\" & "_" & fi.Name, fi.DirectoryName & "\" & fi.Name)
            Catch ex As Exception
                dodaj_log("ERR_MOVE_APP_" & ex.Message)
                Exit Sub
            End Try
        Else
            dodaj_log("ERR_MOVE_APP_NOTFOUND:_" & fi.Name)
        End If

        ' After the pause, the version is read from the file that was just moved into place.
        Threading.Thread.Sleep(7000)
        Try
            fileVer = GetAppVersion(fi.FullName)
        Catch ex As Exception
            dodaj_log("ERR_GET_APP_VERSION_" & ex.Message)
        End Try

        update.ReportProgress(0, "Aktualizacja do wersji " & fileVer & " przebiegła pomyślnie.")
    End Sub

    ''' <summary>
    ''' Runs on the UI thread, so the label can be updated with the message passed to
    ''' ReportProgress.
    ''' </summary>
    Private Sub update_ProgressChanged(sender As Object, e As System.ComponentModel.ProgressChangedEventArgs) Handles update.ProgressChanged
        Info.Text = e.UserState
    End Sub

    ''' <summary>
    ''' Runs on the UI thread however DoWork ended, so the Sleep calls freeze the form.
    ''' UpgradeAllFiles waits for its downloads, so RenameUpgradeFiles runs after they finish, and
    ''' the program starts before the updater exits.
    ''' </summary>
    Private Sub update_RunWorkerCompleted(sender As Object, e As System.ComponentModel.RunWorkerCompletedEventArgs) Handles update.RunWorkerCompleted
        Application.DoEvents()
        Info.Text = "Trwa kończenie aktualizacji"
        Threading.Thread.Sleep(3000)
        dodaj_log("INF_UPGRADE_THREAD_COMPLETED")
        Try
            ' In this path fi is set, so only the target's directory is scanned, and the target
            ' itself is left out of the download list.
            UpgradeAllFiles()
        Catch ex As Exception
            dodaj_log("ERR_UPGRADE_DIR_FILES: " & ex.Message)
        End Try
        dodaj_log("INF_CHECK_FILES: " & _fileList.Count.ToString)
        'ponownie to samo
        Try
            RenameUpgradeFiles()
        Catch ex As Exception
            dodaj_log("ERR_UPGRADE_RENAME_FILES: " & ex.Message)
        End Try
        'uruchom aplikację
        Try
            Process.Start(fi.FullName)
            dodaj_log("INF_START_PROCESS: " & fi.FullName)
        Catch ex As Exception
            dodaj_log("ERR_RUN_APP_" & ex.Message)
        End Try
        Threading.Thread.Sleep(2000)
        Application.ExitThread()
    End Sub

#End Region
    ''' <summary>
    ''' Resolves the target the same way as update_DoWork, but into a local fi, so Me.fi stays
    ''' Nothing in restart mode. No files are swapped: the program is killed, and after 10 seconds
    ''' it is started again.
    ''' </summary>
    Private Sub restarter_DoWork(sender As Object, e As System.ComponentModel.DoWorkEventArgs) Handles restarter.DoWork
        'sprawdz czy istnieje plik exe
        If app.Contains(".exe") = False Then
            app = app & ".exe"
            dodaj_log("INF_APP_SET_EXE")
        End If
        Dim fi As New FileInfo(app)
        If fi.Exists = True Then
            dodaj_log("INF_INIT_APP_EXISTS:" & app)
        Else
            Dim new_file_app As String = My.Application.Info.DirectoryPath & "\" & app
            Dim new_fi As New FileInfo(new_file_app)
            If new_fi.Exists Then
                dodaj_log("ERR_INIT_APP_NOT_EXISTS:" & app & " FIND IN " & new_file_app)
                app = new_file_app
                'ponownie foemujemy plik z exe.
                fi = New FileInfo(app)
            Else
                restarter.ReportProgress(0, "Brak pliku z aktualizacją programu.")
                Threading.Thread.Sleep(5000)
                dodaj_log("ERR_INIT_APP_NOT_EXISTS:" & app)
                Exit Sub
            End If
        End If
        Application.DoEvents()
        If GetProcessList(fi.Name.Replace(".exe", ""), True) Then
            restarter.ReportProgress(0, "Program został zakończony")
        End If

        'zaczekaj i uruchom ponownie program
        Threading.Thread.Sleep(10000)

        'uruchom aplikację
        Try
            Process.Start(fi.FullName)
            restarter.ReportProgress(0, "Uruchamiam program")
            Application.DoEvents()
        Catch ex As Exception
            dodaj_log("ERR_RUN_APP_" & ex.Message)
        End Try
    End Sub

    Private Sub restarter_ProgressChanged(sender As Object, e As System.ComponentModel.ProgressChangedEventArgs) Handles restarter.ProgressChanged
        Info.Text = e.UserState
    End Sub

    ''' <summary>
    ''' Leaves the last message visible for five seconds, then ends the message loop and the
    ''' updater.
    ''' </summary>
    Private Sub restarter_RunWorkerCompleted(sender As Object, e As System.ComponentModel.RunWorkerCompletedEventArgs) Handles restarter.RunWorkerCompleted
        Application.DoEvents()
        Info.Text = "Proszę czekać..."
        Threading.Thread.Sleep(5000)
        Application.ExitThread()
    End Sub

    Private Sub downloader_StateChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles downloader.StateChanged
    End Sub

    Private Sub downloader_CalculationFileSizesStarted(ByVal sender As Object, ByVal e As System.EventArgs) Handles downloader.CalculationFileSizesStarted
        Info.Text = "Obliczam rozmiar plików..."
    End Sub

    Private Sub downloader_CalculationFileSize(ByVal sender As Object, ByVal fileNumber As Integer) Handles downloader.CalculatingFileSize
        ' fileNumber is shown against the total number of queued files.
        Info.Text = String.Format("Obliczam rozmiar - plik {0} z {1}", fileNumber, downloader.Files.Count)
    End Sub

    Private Sub downloader_ProgressChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles downloader.ProgressChanged
        On Error Resume Next
        If downloader.SupportsProgress Then

        Else

        End If
    End Sub

    '* D O W N L O A D E R * E V E N T S

    Private Sub downloader_FileDownloadAttempting(ByVal sender As Object, ByVal e As System.EventArgs) Handles downloader.FileDownloadAttempting
        Info.Text = String.Format("Przygotowuję {0}", downloader.CurrentFile.Path)
    End Sub

    Private Sub downloader_FileDownloadStarted(ByVal sender As Object, ByVal e As System.EventArgs) Handles downloader.FileDownloadStarted
        Info.Text = String.Format("Pobieranie {0}", downloader.CurrentFile.Path)
        dodaj_log("INF_START_DOWNLOAD_FILE: " & downloader.CurrentFile.Name)
    End Sub

    ''' <summary>
    ''' Moves every underscore-prefixed file over its unprefixed name as soon as the downloads
    ''' finish.
    ''' </summary>
    Private Sub downloader_Completed(ByVal sender As Object, ByVal e As System.EventArgs) Handles downloader.Completed
        Info.Text = String.Format("Pobieranie ukończone, pobrano {0} plików.", downloader.Files.Count.ToString)
        dodaj_log("INF_COMPLETED_DOWNLOAD_FILE: " & "TOTAL:" & downloader.Files.Count.ToString)
        Application.DoEvents()
        Try
            RenameUpgradeFiles()
        Catch ex As Exception
            dodaj_log("ERR_UPGRADE_RENAME_FILES_AFTER_DOWNLOAD: " & ex.Message)
        End Try
        Threading.Thread.Sleep(1000)
    End Sub

    Private Sub downloader_CancelRequested(ByVal sender As Object, ByVal e As System.EventArgs) Handles downloader.CancelRequested
        Info.Text = "Zatrzymuję pobieranie..."
        dodaj_log("INF_DOWNLOAD_CANCEL")
    End Sub

    Private Sub downloader_DeletingFilesAfterCancel(ByVal sender As Object, ByVal e As System.EventArgs) Handles downloader.DeletingFilesAfterCancel
        Info.Text = "Zatrzymuję pobieranie... usuwam pliki..."
        dodaj_log("INF_DOWNLOAD_CANCEL_DELETING_FILES")
    End Sub

    Private Sub downloader_Canceled(ByVal sender As Object, ByVal e As System.EventArgs) Handles downloader.Canceled
        Info.Text = "Pobieranie anulowane"
        dodaj_log("INF_DOWNLOAD_CANCELED")
    End Sub

    ''' <summary>
    ''' For each .exe and .dll in the directory, asks upgrade.RunCheckUpgrade about its version and
    ''' queues the returned FileUrl in _fileList. It then hands the list to the downloader and pumps
    ''' messages until it finishes. The return value is never set, so it stays False.
    ''' </summary>
    Private Function UpgradeAllFiles() As Boolean
        Dim app_dir As String
        Dim up As New upgrade
        app_dir = My.Application.Info.DirectoryPath
        If fi Is Nothing Then
            dodaj_log("INF_FILE_INFO_IS_EMPTY")
            app_dir = My.Application.Info.DirectoryPath
        Else
            app_dir = fi.DirectoryName
        End If
        Dim aOFFiles = Directory.GetFiles(app_dir, "*.*")
        dodaj_log("UPGRADE_FIND_FILES_IN: " & app_dir & " TOTAL: " & aOFFiles.Count.ToString)
        For Each filename As String In aOFFiles
            Dim fi As New FileInfo(filename)
            ' Extensions are lowercased, so ".EXE" and ".DLL" are also included.
            If fi.Extension.ToLower = ".exe" Or fi.Extension.ToLower = ".dll" Then
                Dim appVersion As FileVersionInfo = FileVersionInfo.GetVersionInfo(fi.FullName)
                Dim dt_up As New DataTable
                Dim itm As New ListViewItem
                itm.Name = fi.Name
                itm.Checked = True
                itm.SubItems.Add(fi.Name)
                itm.SubItems.Add(appVersion.FileVersion)

                ' Underscore-prefixed files are deleted and not listed, so a later download or
                ' rename starts from a clean state.
                If fi.Name.Substring(0, 1) = "_" Then
                    dodaj_log("INF_SKIP_FILE_CHECK: " & fi.Name)
                    Try
                        fi.Delete()
                    Catch ex As Exception
                        dodaj_log("ERR_SKIP_FILE_REMOVE: " & fi.Name)
                    End Try
                Else
                    Dim _version As String = appVersion.FileVersion
                    Dim _new_file_name As String = fi.Name
                    ' OriginalFilename comes from the version resource, so a renamed copy is
                    ' checked under its build-time name.
                    If appVersion.OriginalFilename = fi.Name Then
                        _new_file_name = fi.Name
                    Else
                        _new_file_name = appVersion.OriginalFilename
                    End If
                    ' A file is queued only when this returns True and also fills dt_up with at
                    ' least one row. Only the first row is read.
                    If up.RunCheckUpgrade(_new_file_name, appVersion.FileVersion, dt_up, Nothing) Then
                        Dim fileUrl As String = "0"
                        If dt_up.Rows.Count > 0 Then
                            Try
                                _version = dt_up.Rows(0).Item("Version").ToString
                                fileUrl = dt_up.Rows(0).Item("FileUrl").ToString
                            Catch ex As Exception
                                dodaj_log("ERR_GET_VERSION: " & ex.Message)
                                ' Skips the list entry for this file and moves on to the next
                                ' file.
                                GoTo next_upgrade_file
                            End Try
                            ' Inside the loop, fi is the local variable and Me.fi is the target
                            ' program. The target is not queued, because the update worker has
                            ' already swapped it.
                            If Me.fi Is Nothing Then
                                _fileList.Add(fileUrl)
                            Else
                                If Me.fi.Name <> fi.Name Then
                                    _fileList.Add(fileUrl)
                                End If
                            End If
                            ' This check is case-sensitive, unlike the one above. Killing the
                            ' program lets its file be replaced later.
                            If fi.Extension = ".exe" Then
                                If GetProcessList(fi.Name.Replace(".exe", ""), True) Then
                                    dodaj_log("INF_KILL_APP: " & fi.Name)
                                End If
                            End If
                        End If
                        dodaj_log("UPGRADE_FOUND: " & fi.Name & " from version " & appVersion.FileVersion & " to " & _version)
                    Else
                        dodaj_log("UPGRADE_NOT_FOUND: " & fi.Name & " version: " & appVersion.FileVersion)
                    End If
                    ' The new version when one was found, otherwise the current one.
                    itm.SubItems.Add(_version)
                    itm.SubItems.Add("OK")
                    Me.ListView1.Items.Add(itm)
                End If
            End If
next_upgrade_file:
        Next
        With downloader
            ' Downloads go into the directory that was scanned.
            .DeleteCompletedFilesAfterCancel = True
            .SupportsProgress = True
            If fi Is Nothing Then
                .LocalDirectory = My.Application.Info.DirectoryPath
            Else
                .LocalDirectory = fi.DirectoryName
            End If

            ' Only the downloader's list is cleared here. _fileList keeps what earlier calls
            ' added.
            .Files.Clear() 'Wyczyszczenie kolekcji plików do pobrania

            For Each _fileUrl In _fileList
                .Files.Add(New belsania.net.downloader.FileDownloader.FileInfo(_fileUrl))
            Next

            .Start() 'Uruchomienie pobierania
        End With
        ' Pumps UI messages so the downloader's events can update the label, and returns only when
        ' the downloader is idle.
        While downloader.IsBusy
            Application.DoEvents()
        End While
    End Function

    ''' <summary>
    ''' Renames underscore-prefixed .exe and .dll files in the working directory, for example
    ''' _lib.dll to lib.dll, deleting the existing lib.dll first. A failure, such as a locked file,
    ''' is logged, and the file is left for a later call.
    ''' </summary>
    Private Function RenameUpgradeFiles()
        Dim app_dir As String
        If fi Is Nothing Then
            app_dir = My.Application.Info.DirectoryPath
        Else
            app_dir = fi.DirectoryName
            ' Falls back to the updater's directory if fi has no directory.
            If app_dir.Length = 0 Then app_dir = My.Application.Info.DirectoryPath
        End If
        Dim aOFFiles = Directory.GetFiles(app_dir, "*.*")
        For Each filename As String In aOFFiles
            Dim fi As New FileInfo(filename)
            ' This comparison is case-sensitive, unlike the one in UpgradeAllFiles.
            If fi.Extension = ".exe" Or fi.Extension = ".dll" Then
                If fi.Name.Substring(0, 1) = "_" Then
                    Try
                        ' Drops only the first character.
                        Dim new_app_name As String = fi.Name.Substring(1, (fi.Name.Length - 1))
                        If IO.File.Exists(app_dir & "\" & new_app_name) Then IO.File.Delete(app_dir & "\" & new_app_name)
                        fi.MoveTo(app_dir & "\" & new_app_name)
                        dodaj_log("INF_REPLACE_UPGRADE_APP: " & fi.Name & " to " & new_app_name)
                    Catch ex As Exception
                        dodaj_log("ERR_REPLACE_UPGRADE_APP: " & fi.Name)
                    End Try
                End If
            End If
        Next
    End Function

    ''' <summary>
    ''' CancelAsync only requests cancellation. The message loop ends right after, without waiting
    ''' for either worker.
    ''' </summary>
    Private Sub ButtonCancel_Click(sender As Object, e As EventArgs) Handles ButtonCancel.Click
        If update.IsBusy Then update.CancelAsync()
        If restarter.IsBusy Then restarter.CancelAsync()
        Application.ExitThread()
    End Sub

    ''' <summary>
    ''' Opens HKCU\Software\BelretorDev for writing. If it is missing, creates BelretorDev\Update
    ''' under Software. Then writes the updater's directory as AppDir to the key held in rk.
    ''' </summary>
    Private Sub CheckRegistryBelretor()
        Dim rk As Microsoft.Win32.RegistryKey
        rk = Microsoft.Win32.Registry.CurrentUser.OpenSubKey("Software\BelretorDev", True)
        If IsNothing(rk) Then
            rk = Microsoft.Win32.Registry.CurrentUser.OpenSubKey("Software", True)
            rk.CreateSubKey("BelretorDev\Update")
        End If
        rk.SetValue("AppDir", My.Application.Info.DirectoryPath)
        rk.Close()
    End Sub
    ''' <summary>
    ''' Same steps and values as CheckRegistryBelretor.
    ''' </summary>
    Private Sub CheckRegistryBelsaNia()
        'zmiana bo trzeba na prace i uruchamianie jako uzytkownik
        Dim rk As Microsoft.Win32.RegistryKey
        rk = Microsoft.Win32.Registry.CurrentUser.OpenSubKey("Software\BelretorDev", True)
        If IsNothing(rk) Then
            rk = Microsoft.Win32.Registry.CurrentUser.OpenSubKey("Software", True)
            rk.CreateSubKey("BelretorDev\Update")
        End If
        rk.SetValue("AppDir", My.Application.Info.DirectoryPath)
        rk.Close()
    End Sub
    ''' <summary>
    ''' Returns the whole response body as text. GetResponse throws WebException on failed
    ''' connections and error status codes, which main_Load catches.
    ''' </summary>
    Shared Function HttpGet(url As String) As String
        ' TLS 1.2, for this and every later request of the process.
        ServicePointManager.SecurityProtocol = SecurityProtocolType.Tls12
        ' Also a process-wide setting, like the protocol above.
        ServicePointManager.Expect100Continue = True
        Dim result As String

        Dim req As HttpWebRequest = WebRequest.Create(url)
        Using response As WebResponse = req.GetResponse()
            Dim stream As System.IO.Stream = response.GetResponseStream()
            Dim reader As New StreamReader(stream)
            result = reader.ReadToEnd
            stream.Close()
        End Using
        Return result
    End Function

    ''' <summary>
    ''' Takes the first table that DataSet.ReadXml built from the file. If the XML yields no table,
    ''' Tables(0) throws.
    ''' </summary>
    Private Function DataTableFromXmlFile(ByVal file_patch As String) As DataTable
        Dim _dt As DataTable = Nothing
        Dim ds = New DataSet()
        ds.ReadXml(file_patch)
        _dt = ds.Tables(0)
        Return _dt
    End Function

    ''' <summary>
    ''' Same as DataTableFromXmlFile, but reads from a string through an XmlReader. An empty string
    ''' throws during ReadXml.
    ''' </summary>
    Private Function DataTableFromXmlString(ByVal xmlString As String) As DataTable

        Dim reader2 As StringReader = New StringReader(xmlString)
        Dim xreader As XmlReader = XmlReader.Create(reader2)

        Dim ds As DataSet = New DataSet()
        ds.ReadXml(xreader)

        Return ds.Tables(0)
    End Function

End Class
