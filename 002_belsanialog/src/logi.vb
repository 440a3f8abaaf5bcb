' Writes application log entries to a file beside the program, either as timestamped text lines or
' as small XML fragments, and can mail the collected logs. Both dodaj overloads choose the format
' from the LogTyp given to the constructor. In plain mode they first call CheckLogSize, which
' creates the file with a system header or moves it aside once it passes the size limit.
' writeToPlainFile then appends the line and can broadcast it over UDP through UDP.Client.
' SendLogsViaMail attaches log and XML files from the application folder, tries two SMTP ports,
' and deletes the log files only after a successful send.
Imports System
Imports System.Diagnostics
Imports System.IO
Imports System.Net
Imports System.Net.Mail
Imports System.Text
Imports System.Xml



Public Class logi

    ''' <summary>
    ''' dodaj acts only on PlainFile and XmlFile, so with HttpUpload or UDP as the type both
    ''' overloads write nothing.
    ''' </summary>
    Public Enum LogTyp
        PlainFile = 0
        XmlFile = 1
        HttpUpload = 2
        UDP = 3
    End Enum

    ''' <summary>
    ''' The constructor overwrites this and _log_file before any write, so these initial values are
    ''' never used for logging.
    ''' </summary>
    Dim patch As String = My.Application.Info.DirectoryPath

    Dim _log_file As String = patch & "\belsania.log"
    ''' <summary>
    ''' The constructor overwrites this with MaxLogSizeInBytes, whose own default is 512 KiB.
    ''' </summary>
    Dim _logSizeLimit As Long = 2 * 1024 * 1024
    Dim _logType As LogTyp
    Dim _logUseXml As Boolean = False
    ''' <summary>
    ''' CheckLogSize loops from 0 to this value inclusive, so the default of 50 allows 51 rotated
    ''' file names.
    ''' </summary>
    Dim _logMaxFiles As Integer = 50
    Dim _logUdpSend As Boolean = False
    ''' <summary>
    ''' Destination port for the UDP copies sent by writeToPlainFile.
    ''' </summary>
    Dim _logUdpPort As Integer = 50099
    Dim _logWriteToOutput As Boolean = False
    Dim _appName As String = String.Empty

    ''' <summary>
    ''' AppName sets the file name, so "Tool.exe" becomes "Tool.log" and "Tool" becomes "Tool.log".
    ''' The properties can be set at any time, because each write reads the fields again.
    ''' </summary>
    Public Sub New(AppPatch As String, AppName As String, Optional LogType As LogTyp = LogTyp.PlainFile, Optional MaxLogSizeInBytes As Long = (512 * 1024))
        _appName = AppName
        patch = AppPatch
        _log_file = AppName
        _logType = LogType
        ' Replace changes every ".exe" in the name, not only a trailing one, and a name that
        ' already contains ".log" anywhere gets no suffix.
        If _log_file.Contains(".exe") Then _log_file = _log_file.Replace(".exe", ".log")
        If Not _log_file.Contains(".log") Then _log_file = _log_file & ".log"
        ' The log lies in the application's folder, AppPatch.
        _log_file = Path.Combine(patch, _log_file)

        _logSizeLimit = MaxLogSizeInBytes

    End Sub

    Public Property LogMaxFiles() As Integer
        Get
            Return _logMaxFiles
        End Get
        Set(ByVal Value As Integer)
            _logMaxFiles = Value
        End Set
    End Property

    Public Property WriteToDebug() As Boolean
        Get
            Return _logWriteToOutput
        End Get
        Set(ByVal Value As Boolean)
            _logWriteToOutput = Value
        End Set
    End Property

    Public Property WriteSendToUdp() As Boolean
        Get
            Return _logUdpSend
        End Get
        Set(ByVal Value As Boolean)
            _logUdpSend = Value
        End Set
    End Property


    ''' <summary>
    ''' Runs before every plain-file write. For example, with a 512 KiB limit, a 600 KiB App.log,
    ''' and App.log.0.log already present, the file is moved to App.log.1.log. The next append then
    ''' creates a new App.log without the header, because the header is written only when the file
    ''' is missing here. If every index up to _logMaxFiles is taken, nothing is moved. It always
    ''' returns True.
    ''' </summary>
    Private Function CheckLogSize() As Boolean
        Dim bFile As System.IO.FileInfo = New System.IO.FileInfo(_log_file)

        If (bFile.Exists) Then
            ' The comparison is strictly greater, so a file exactly at the limit is not rotated.
            If bFile.Length > _logSizeLimit Then

                For i = 0 To _logMaxFiles
                    If (Not File.Exists(_log_file & "." & i.ToString & ".log")) Then
                        bFile.MoveTo(_log_file & "." & i.ToString & ".log")
                        Exit For
                    End If

                Next


            End If
        Else
            Dim log As StreamWriter
            log = New StreamWriter(_log_file, False)
            ' The header fields are separated by '#': OS name, OS version, total virtual memory,
            ' computer name and current principal.
            log.WriteLine("START LOG ERROR ON #" & My.Computer.Info.OSFullName.ToString & "#" _
                          & My.Computer.Info.OSVersion.ToString & "#" & My.Computer.Info.TotalVirtualMemory & "#" _
                          & My.Computer.Name.ToString & "#" & My.User.CurrentPrincipal.ToString())
            log.Close()
        End If

        Return True
    End Function



    ''' <summary>
    ''' With ex.Message "Disk full" and txtInfo "Save", the line is "Save [Disk full] ". With no
    ''' exception only txtInfo is written, and with neither an empty entry is still written. It
    ''' returns Nothing in every case.
    ''' </summary>
    Public Function dodaj(ex As Exception, Optional txtInfo As String = "")
        If _logType = LogTyp.PlainFile Then
            ' A failure to rotate or create the file goes to the console too. XML logging never
            ' rotates.
            Try
                Call CheckLogSize()
                Dim txt_log As String = String.Empty
                If Not IsNothing(ex) Then txt_log = txt_log & ex.Message
                If txtInfo.Length > 0 Then
                    If IsNothing(ex) Then
                        txt_log = txtInfo
                    Else
                        txt_log = txtInfo & " [" & txt_log & "] "
                    End If

                End If


                Call writeToPlainFile(txt_log)

            Catch e As Exception
                Console.WriteLine(e)
            End Try


        ElseIf _logType = LogTyp.XmlFile Then
            Try
                ' writeToXmlFile reads err.Message, so an exception with the message NO_DATA is
                ' supplied when none is given.
                If IsNothing(ex) Then ex = New Exception("NO_DATA")
                Call writeToXmlFile(txtInfo, ex)
            Catch e As Exception
                Console.WriteLine(e)
            End Try
        End If
        Return Nothing
    End Function

    ''' <summary>
    ''' Uses the same routing as the exception overload, and the XML entry gets NO_DATA as its
    ''' exMessage.
    ''' </summary>
    Public Function dodaj(txtInfo As String)
        If _logType = LogTyp.PlainFile Then

            Try
                Call CheckLogSize()
                Call writeToPlainFile(txtInfo)

            Catch e As Exception
                Console.WriteLine(e)
            End Try
        ElseIf _logType = LogTyp.XmlFile Then
            Try
                Call writeToXmlFile(txtInfo, New Exception("NO_DATA"))

            Catch e As Exception
                Console.WriteLine(e)
            End Try
        End If
        Return Nothing
    End Function

    ''' <summary>
    ''' Opens the file in append mode for each entry, so nothing stays open between calls. When UDP
    ''' sending is on, debug output is skipped even if WriteToDebug is set.
    ''' </summary>
    Private Function writeToPlainFile(ByVal txt_log As String)
        Dim log As StreamWriter
        log = New StreamWriter(_log_file, True)
        log.WriteLine(DateTime.Now.ToString & " - " & txt_log)

        log.Close()
        log.Dispose()
        If (_logUdpSend) Then
            Try
                Dim C = New UDP.Client()
                C.Broadcast(If(Environment.GetEnvironmentVariable("BELSANIA_UDP_BROADCAST"), System.Net.IPAddress.Broadcast.ToString), _logUdpPort, My.Computer.Name & "-" & DateTime.Now.ToString & "-" & txt_log)
            Catch ex As Exception
                log = New StreamWriter(_log_file, True)
                log.WriteLine(DateTime.Now.ToString & " - ERR_SEND_LOG_UDP")
                log.Close()
                log.Dispose()
            End Try
        Else
            If _logWriteToOutput Then
                Debug.WriteLine(txt_log)
            End If
        End If
        Return Nothing
    End Function

    ''' <summary>
    ''' Each entry is one LogInfo element with Time, txt and exMessage children, appended as its own
    ''' line. The file therefore holds a series of top-level fragments rather than a single XML
    ''' document.
    ''' </summary>
    Private Function writeToXmlFile(ByVal txt_log As String, err As Exception)

        Dim sb As StringBuilder = New StringBuilder
        Using stringWriter As New StringWriter(sb)
            Using xmlTextWriter As New XmlTextWriter(stringWriter)
                xmlTextWriter.WriteStartElement("LogInfo")
                xmlTextWriter.WriteElementString("Time", DateTime.Now.ToString)
                xmlTextWriter.WriteElementString("txt", txt_log)
                xmlTextWriter.WriteElementString("exMessage", err.Message)
                xmlTextWriter.WriteEndElement()
            End Using
        End Using


        ' Encoding.Default is used here, while writeToPlainFile relies on StreamWriter's UTF-8
        ' default, so non-ASCII text can be encoded differently in the two modes.
        Using sw As StreamWriter = New StreamWriter(_log_file, True, System.Text.Encoding.Default)
            sw.WriteLine(sb.ToString())

        End Using
        Return True
    End Function

    ''' <summary>
    ''' Reads the running application's folder, not the AppPatch passed to the constructor. It
    ''' returns False when both sends fail and leaves the logs in place, and True after a send once
    ''' deletion has been tried. SpecialFileList is never read.
    ''' </summary>
    Public Function SendLogsViaMail(Optional SpecialFileList As List(Of String) = Nothing) As Boolean
        Dim mail As New Net.Mail.MailMessage()

        mail.From = New System.Net.Mail.MailAddress("app_reports@mail.example", "Dev Studio - Info")
        mail.To.Add("admin@devstudio.example")
        mail.Subject = "Log error from app " & _appName & " user " & My.Computer.Name & " " & My.User.Name
        mail.IsBodyHtml = True
        Dim Body As String = String.Empty
        Body = "<b>This is a mail from: " & My.Computer.Name.ToString & "</b><br>" & vbCrLf
        Body = Body & "<b>OS Version: " & My.Computer.Info.OSFullName & " " & My.Computer.Info.OSVersion & "</b><br>" & vbCrLf
        Body = Body & "<b>DIR:</b>" & My.Application.Info.DirectoryPath & "<br>" & vbCrLf

        Body = Body & "<table border=0px>"
        ' Every file in the folder is listed in the body. Only .exe and .dll files get their file
        ' version, and all others, along with any lookup that fails, show 0.0.0.0.
        For Each file As String In Directory.GetFiles(My.Application.Info.DirectoryPath, "*")
            Body = Body & "<tr>"
            Dim bFile As System.IO.FileInfo = New System.IO.FileInfo(file)
            Dim ver As String = "0.0.0.0"
            Try
                If bFile.Extension.Contains(".exe") Or bFile.Extension.Contains(".dll") Then

                    Dim myInfo As System.Diagnostics.FileVersionInfo = System.Diagnostics.FileVersionInfo.GetVersionInfo(file)
                    ver = myInfo.FileVersion.ToString()
                End If
            Catch ex As Exception

            End Try

            Body = Body & vbCrLf & "<td>" & bFile.Name & "</td><td>" & ver & "</td>"
            Body = Body & "</tr>"
        Next
        Body = Body & "</table>"

        mail.Body = Body

        mail.Priority = Net.Mail.MailPriority.High
        mail.DeliveryNotificationOptions = Net.Mail.DeliveryNotificationOptions.None

        ' Uses the host from BELSANIA_SMTP_HOST when it is set, and otherwise a fixed default
        ' host.
        Dim client As New Net.Mail.SmtpClient(If(Environment.GetEnvironmentVariable("BELSANIA_SMTP_HOST"), "smtp.wp.pl"))
        client.EnableSsl = True
        client.Port = 587
        client.Credentials = New System.Net.NetworkCredential("SMTP_USER", "SMTP_PASSWORD")
        Try
            For Each file As String In Directory.GetFiles(My.Application.Info.DirectoryPath, "*.log")

                Dim data As New System.Net.Mail.Attachment(file)
                mail.Attachments.Add(data)
            Next
        Catch ex As Exception
            Console.WriteLine("LogSendMailAttachmentsLogError:" & ex.Message)
        End Try
        Try
            ' Rotated files such as "App.log.0.log" also match *.log and are attached above already.
            For Each file As String In Directory.GetFiles(My.Application.Info.DirectoryPath, _appName & ".log.*")
                If file.EndsWith(".log") Then Continue For

                Dim data As New System.Net.Mail.Attachment(file)
                mail.Attachments.Add(data)
            Next
        Catch ex As Exception
            Console.WriteLine("LogSendMailAttachmentsLogEnhError:" & ex.Message)
        End Try
        Try
            ' Unlike the log searches, this one also descends into subfolders.
            For Each file As String In Directory.GetFiles(My.Application.Info.DirectoryPath, "*.xml", SearchOption.AllDirectories)

                Dim data As New System.Net.Mail.Attachment(file)
                mail.Attachments.Add(data)
            Next
        Catch ex As Exception
            Console.WriteLine("LogSendMailAttachmentsXmlError:" & ex.Message)
        End Try
        Console.WriteLine("LogSendMailAttachmentsXmlCound:" & mail.Attachments.Count.ToString)
        Dim err As Boolean = False
        Try
            client.Send(mail)
            Console.WriteLine("LogSendMailUsingSslOK")
            err = False
        Catch ex As SmtpException
            err = True
            ' The failure is logged through dodaj, so it lands in the log file that stays on disk
            ' when sending fails.
            Call dodaj(ex, "ERR_SEND_LOGS")
            Console.WriteLine("LogSendMailUsingSslError:" & ex.Message)
        End Try
        ' The fallback reuses the same message and credentials on port 465, with TLS too.
        If (err) Then
            'try plain auth
            Try
                Console.WriteLine("LogSendMailUsingPlainAuth")
                client.EnableSsl = True
                client.Port = 465
                client.Send(mail)
                err = False
            Catch ex As SmtpException
                err = True
                Call dodaj(ex, "ERR_SEND_LOGS_465")
                Console.WriteLine("LogSendMailUsingPlainAuthError: " & ex.Message)

            End Try
        End If
        ' The attachments hold the mailed files open until they are disposed.
        mail.Attachments.Dispose()
        If (err) Then
            Return False
        Else

            Try
                ' In plain mode each dodaj call here writes to the current log and recreates it
                ' with a header if it was just deleted. The log file can therefore reappear,
                ' holding these deletion notes.
                For Each fileName As String In Directory.GetFiles(My.Application.Info.DirectoryPath, "*.log")

                    File.Delete(fileName)
                    Call dodaj("INF_DEL_LOG_" & fileName)
                Next
            Catch ex As Exception
                Console.WriteLine("LogSendMailErrorFileDelete:" & ex.Message)
            End Try
            Try
                ' GetFiles runs again here, so files already removed by the previous loop are not
                ' listed a second time.
                For Each fileName As String In Directory.GetFiles(My.Application.Info.DirectoryPath, _appName & ".log.*")

                    File.Delete(fileName)
                Next
            Catch ex As Exception
                Console.WriteLine("LogSendMailErrorFileDelete:" & ex.Message)
            End Try
            Return True
        End If

    End Function

End Class
