' Writes log entries to a file in the folder given to the constructor, either as timestamped text
' lines or as one LogInfo XML element per entry, and can mail the logs together with a listing of
' the application directory. The constructor derives the file path from the application name. Each
' dodaj call branches on the log type fixed at construction, and for plain text it first runs
' CheckLogSize, which moves an oversized file to a numbered name or creates a missing file with a
' header line. Every write opens, appends and closes the file, so no stream stays open between
' calls. SendLogsViaMail attaches the log and XML files, tries port 587 and then 465, and deletes
' the logs only after a send succeeds.
Imports System.IO
Imports System.Xml
Imports System.Text
Imports System.Net.Mail
Imports System.Net

Public Class minilog


    ''' <summary>
    ''' The constructor stores the chosen value once, and both dodaj overloads branch on it for
    ''' every entry.
    ''' </summary>
    Enum LogTyp
        PlainFile
        XmlFile
        HttpUpload
        UDP
    End Enum

    ''' <summary>
    ''' These defaults last only until the constructor body runs, which replaces both with the
    ''' caller's folder and a name derived from AppName.
    ''' </summary>
    Dim patch As String = My.Application.Info.DirectoryPath
    Dim _log_file As String = patch + "\debug.log"
    ''' <summary>
    ''' The constructor always overwrites this value with MaxLogSizeInBytes, whose own default is
    ''' 512 KiB.
    ''' </summary>
    Private _logSizeLimit As Long = 1024 * 1024 * 2
    ''' <summary>
    ''' Menadżer logów
    ''' =2.0.4 Change modul
    ''' </summary>
    ''' <param name="AppPatch">Katalog bieżacej aplikacji - automatypcznie</param>
    ''' <param name="AppName">Nazwa programu</param>
    ''' <param name="LogType">Typ loga:
    ''' 0 - plik tekst
    ''' 1 - plik XML
    ''' 2 - UPLOAD http
    ''' 3 - wysłanie na UDP
    ''' </param>
    ''' <param name="MaxLogSizeInBytes">maksymalny rozmiar pliku log / default 524288, czyli 512kb</param>
    Public Sub New(AppPatch As String, AppName As String, Optional LogType As LogTyp = LogTyp.PlainFile, Optional ByVal MaxLogSizeInBytes As Long = 512 * 1024)
        _appName = AppName
        patch = AppPatch
        ' The name is derived from AppName, so "App.exe" gives "App.log" and "App" gives
        ' "App.log", while a name that already contains ".log" anywhere is kept as it is.
        _log_file = AppName
        _logType = LogType
        If _log_file.Contains(".exe") Then _log_file = _log_file.Replace(".exe", ".log")
        If Not _log_file.Contains(".log") Then _log_file += ".log"
        ' The log lies in the application's folder, AppPatch.
        _log_file = Path.Combine(patch, _log_file)
        _logSizeLimit = MaxLogSizeInBytes
    End Sub

    Private _logUseXml As Boolean = False

    Private _logMaxFiles As Integer = 50
    Private _logType As LogTyp
    Private _logUdpSend As Boolean = False 'UDP SEND
    Private _logUdpPort As Integer = 50099 'UDP SEND
    Private _logWriteToOutput As Boolean = False

    ''' <summary>
    ''' This name is also used for the mail subject and for the "App.log.*" file pattern in
    ''' SendLogsViaMail.
    ''' </summary>
    Private _appName As String = String.Empty

    ''' <summary>
    ''' CheckLogSize uses this as an inclusive upper bound, so the default of 50 allows rotated
    ''' names numbered 0 through 50.
    ''' </summary>
    Public Property LogMaxFiles As Integer
        Get
            Return _logMaxFiles
        End Get
        Set(value As Integer)
            _logMaxFiles = value
        End Set
    End Property

    Public Property WriteToDebug As Boolean
        Get
            Return _logWriteToOutput
        End Get
        Set(value As Boolean)
            _logWriteToOutput = value
        End Set
    End Property

    Public Property WriteSendToUdp As Boolean
        Get
            Return _logUdpSend
        End Get
        Set(value As Boolean)
            _logUdpSend = value
        End Set
    End Property

    ''' <summary>
    ''' Only a file that is missing at check time gets the header line. After a rotation, the write
    ''' that follows creates the new file without one.
    ''' </summary>
    Private Function CheckLogSize() As Boolean
        Dim log_file_info As FileInfo = New FileInfo(_log_file)
        If log_file_info.Exists Then
            If log_file_info.Length > _logSizeLimit Then
                ' This takes the first free slot. With a 512 KiB limit, a 600000-byte App.log and
                ' an existing App.log.0.log, the file moves to App.log.1.log. If no slot is free,
                ' the loop ends and the file is not moved.
                For i = 0 To _logMaxFiles
                    If Not File.Exists(_log_file + "." + i.ToString() + ".log") Then
                        log_file_info.MoveTo(_log_file + "." + i.ToString() + ".log")
                        Exit For
                    End If
                Next
            End If
        Else
            ' Because noappend is False, the writer creates the file fresh. The header fields are
            ' separated by "#".
            Dim Errlog As StreamWriter = New StreamWriter(_log_file, noappend)
            Errlog.WriteLine("START LOG ERROR ON #" + My.Computer.Info.OSFullName.ToString() + "#" + My.Computer.Info.OSVersion.ToString() + "#" + CStr(My.Computer.Info.TotalVirtualMemory) + "#" + My.Computer.Name.ToString() + "#" + My.User.CurrentPrincipal.ToString())
            Errlog.Close()
        End If
        Return True
    End Function

    Private Const noappend As Boolean = False

    ''' <summary>
    ''' Funkcja loguje do pliku metodą otwórz-zapisz-zamknij (do CLOSE), pomijając błędy.
    ''' Od wersji 6xx automatycznie sprawdza i limituje rozmiar pliku oraz automatyczne tworzenie pliku do logowania. 
    ''' </summary>
    ''' <param name="ex">Obiekt klasy exception</param>
    ''' <param name="txtInfo">Dodatkowy komunikat informacyjny</param>
    ''' <returns></returns>
    Public Function dodaj(ex As Exception, Optional txtInfo As String = "")
        If _logType = LogTyp.PlainFile Then
            Try
                Call CheckLogSize()
                Dim txt_log As String = String.Empty
                If Not IsNothing(ex) Then
                    txt_log += ex.Message
                End If
                ' This builds the message text. With ex "Boom" and txtInfo "Save" the text is
                ' "Save [Boom] ", with ex only it is "Boom", and with txtInfo only it is "Save".
                If txtInfo.Length > 0 Then
                    If IsNothing(ex) Then
                        txt_log = txtInfo
                    Else
                        txt_log = txtInfo + " [" + txt_log + "] "
                    End If
                End If
                Call writeToPlainFile(txt_log)
            Catch e As Exception
                Console.WriteLine(e)
            End Try
        ElseIf _logType = LogTyp.XmlFile Then
            ' The XML branch does not call CheckLogSize, so XML logs are never rotated and never
            ' get the header line.
            Try
                If IsNothing(ex) Then
                    ex = New Exception("NO_DATA")
                End If

                Call writeToXmlFile(txtInfo, ex)
            Catch e As Exception
                Console.WriteLine(e)
            End Try


        End If

        ' The function has no declared type and always returns Nothing. Write failures reach only
        ' the console through the Catch blocks.
        Return Nothing
    End Function
    ''' <summary>
    ''' Funkcja loguje do pliku metodą otwórz-zapisz-zamknij (do CLOSE), pomijając błędy.
    ''' Od wersji 6xx automatycznie sprawdza i limituje rozmiar pliku oraz automatyczne tworzenie pliku do logowania. 
    ''' </summary>
    '''<param name = "txtInfo" > Zawartość logu</param>
    ''' <returns></returns>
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
                ' "NO_DATA" fills the exMessage element whenever only text is logged.
                Call writeToXmlFile(txtInfo, New Exception("NO_DATA"))
            Catch e As Exception
                Console.WriteLine(e)
            End Try
        End If

        Return Nothing
    End Function

    Private Function writeToPlainFile(txt_log As String)
        Dim log_file_stream As StreamWriter = New StreamWriter(_log_file, True)
        ' The timestamp uses the current culture's default date and time format.
        log_file_stream.WriteLine(DateTime.Now.ToString() + " - " + txt_log)
        log_file_stream.Close()
        log_file_stream.Dispose()

        Return Nothing
    End Function

    ''' <summary>
    ''' Each call appends a separate LogInfo element with no root element or XML declaration, so the
    ''' file is a series of fragments rather than one document.
    ''' </summary>
    Private Function writeToXmlFile(txt_log As String, err As Exception)
        Dim sb = New StringBuilder
        Using sw = New StringWriter(sb)
            Using xmlWriter = New XmlTextWriter(sw)
                xmlWriter.WriteStartElement("LogInfo")
                xmlWriter.WriteElementString("Time", DateTime.Now.ToString())
                xmlWriter.WriteElementString("txt", txt_log)
                xmlWriter.WriteElementString("exMessage", err.Message)
                xmlWriter.WriteEndElement()
            End Using
        End Using

        ' The XML text is built completely in memory first, so the file is open only for this
        ' single append, using the system's default encoding.
        Using log_stream_xml As StreamWriter = New StreamWriter(_log_file, True, System.Text.Encoding.Default)
            log_stream_xml.WriteLine(sb.ToString())
        End Using

        Return True
    End Function

    ''' <summary>
    ''' wysyła logi błędu pocztą e-mail
    ''' </summary>
    Public Function SendLogsViaMail(Optional SpecialFileList As List(Of String) = Nothing) As Boolean

        Dim Mail As MailMessage = New MailMessage()

        ' From: name, email
        Mail.From = New MailAddress("logs@mail.example", "Support Team - Info")

        ' To
        Mail.[To].Add("admin@support.example")

        ' Title
        Mail.Subject = "Log error from app " + _appName + " user " + My.Computer.Name + " " + My.User.Name

        ' Body
        Mail.IsBodyHtml = True

        Dim _body As String = String.Empty
        _body = "<b>This is a mail from: " + My.Computer.Name.ToString() + "</b><br>" + ControlChars.NewLine
        _body = _body + "<b>OS Version: " + My.Computer.Info.OSFullName + " " + My.Computer.Info.OSVersion + "</b><br>" + ControlChars.NewLine
        _body = _body + "<b>DIR:<b>" + My.Application.Info.DirectoryPath + "<br>" + ControlChars.NewLine
        _body = _body + "<table border=0px>"
        ' This scans My.Application.Info.DirectoryPath, not the folder given to the constructor,
        ' and lists every file in it.
        For Each _File As String In Directory.GetFiles(My.Application.Info.DirectoryPath, "*")
            _body = _body + "<tr>"
            Dim fInfo As New FileInfo(_File)
            Dim _fileVersion As String = "0.0.0.0"
            Try
                If fInfo.Extension.Contains(".exe") Or fInfo.Extension.Contains(".dll") Then
                    _fileVersion = FileVersionInfo.GetVersionInfo(_File).FileVersion.ToString
                End If
            Catch ex As Exception
            End Try

            _body = _body + ControlChars.NewLine + "<td>" + fInfo.Name + "</td><td>" + _fileVersion + "</td>"
            _body = _body + "</tr>"
        Next
        _body = _body + "</table>"

        Mail.Body = _body
        Mail.Priority = MailPriority.High
        Mail.DeliveryNotificationOptions = DeliveryNotificationOptions.None
        ' The SMTP host comes from the BELSANIA_SMTP_HOST environment variable when it is set, and
        ' otherwise falls back to the built-in host.
        Dim Smtp = New SmtpClient(If(Environment.GetEnvironmentVariable("BELSANIA_SMTP_HOST"), "smtp.wp.pl"))
        Smtp.EnableSsl = True
        Smtp.Port = 587
        Smtp.Credentials = New NetworkCredential("SMTP_USER", "SMTP_PASSWORD")

        'attach files
        Try
            ' "*.log" also matches rotated files such as App.log.0.log, which is why the next loop
            ' skips names ending in ".log".
            For Each _File As String In Directory.GetFiles(My.Application.Info.DirectoryPath, "*.log")
                Dim attachment As System.Net.Mail.Attachment
                attachment = New System.Net.Mail.Attachment(_File)
                Mail.Attachments.Add(attachment)
            Next
        Catch ex As Exception
            Console.WriteLine("LogSendMailAttachmentsLogError:" + ex.Message)
        End Try

        Try
            ' Rotated files such as "App.log.0.log" are attached above already.
            For Each _File As String In Directory.GetFiles(My.Application.Info.DirectoryPath, _appName + ".log.*")
                If _File.EndsWith(".log") Then Continue For
                Dim attachment As System.Net.Mail.Attachment
                attachment = New System.Net.Mail.Attachment(_File)
                Mail.Attachments.Add(attachment)
            Next
        Catch ex As Exception
            Console.WriteLine("LogSendMailAttachmentsLogEnhError:" + ex.Message)
        End Try

        Try
            ' Unlike the log searches, this one also descends into subdirectories.
            For Each _File As String In Directory.GetFiles(My.Application.Info.DirectoryPath, "*.xml", SearchOption.AllDirectories)
                Dim attachment As System.Net.Mail.Attachment
                attachment = New System.Net.Mail.Attachment(_File)
                Mail.Attachments.Add(attachment)
            Next
        Catch ex As Exception
            Console.WriteLine("LogSendMailAttachmentsXmlError:" + ex.Message)
        End Try

        Console.WriteLine("LogSendMailAttachmentsXmlCound:" + Mail.Attachments.Count.ToString())

        ' errorFlag is True after a failed send. Only an SmtpException sets it; any other exception
        ' leaves the method.
        Dim errorFlag As Boolean = False


        Try
            'Send mail
            Smtp.Send(Mail)
            Console.WriteLine("LogSendMailUsingSslOK")
            errorFlag = False
        Catch ex As SmtpException
            errorFlag = True
            ' A failed send is written to the log through dodaj before the retry, so it may appear
            ' in a later mail.
            Me.dodaj(ex, "ERR_SEND_LOGS")
            Console.WriteLine("LogSendMailUsingSslError:" + ex.Message)
        End Try

        ' The retry reuses the same message and attachments and changes only the port to 465. SSL
        ' stays enabled.
        If errorFlag Then
            Try
                'Send mail
                Console.WriteLine("LogSendMailUsingPlainAuth")

                Smtp.EnableSsl = True
                Smtp.Port = 465

                Smtp.Send(Mail)
                errorFlag = False
            Catch ex As SmtpException
                errorFlag = True
                Me.dodaj(ex, "ERR_SEND_LOGS_465")
                Console.WriteLine("LogSendMailUsingPlainAuthError: " + ex.Message)
            End Try
        End If
        ' The attachments hold the mailed files open until they are disposed.
        Mail.Attachments.Dispose()
        ' A failure on both ports leaves every log file in place for a later attempt.
        If errorFlag Then
            Return False
        End If

        'delete log files
        Try
            ' GetFiles returns a snapshot. Each dodaj call after a deletion can recreate the
            ' current log, starting with its header, so when the log lives in this directory it
            ' survives the loop holding the INF_DEL_LOG lines.
            For Each _File As String In Directory.GetFiles(My.Application.Info.DirectoryPath, "*.log")
                File.Delete(_File)
                Me.dodaj("INF_DEL_LOG_" + _File)
            Next
        Catch ex As Exception
            Console.WriteLine("LogSendMailErrorFileDelete:" + ex.Message)
        End Try

        'delete log files
        Try
            ' This removes any remaining "App.log.*" files whose names do not end in ".log", since
            ' those were already deleted by the loop above.
            For Each _File As String In Directory.GetFiles(My.Application.Info.DirectoryPath, _appName + ".log.*")
                File.Delete(_File)
            Next
        Catch ex As Exception
            Console.WriteLine("LogSendMailErrorFileDelete:" + ex.Message)
        End Try


        ' True is returned once the send has succeeded, even if some deletions failed, because
        ' those failures are only written to the console.
        Return True
    End Function
End Class
