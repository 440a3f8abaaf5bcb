' Keeps an application log file beside the program, written either as timestamped text lines or as
' one XML fragment per entry, and can mail the logs and related files. The constructor fixes the
' log path, type and size limit, and every entry then goes through a dodaj overload to
' writeToPlainFile or writeToXmlFile. In plain mode each write first calls CheckLogSize, which
' creates the file with a machine header or moves an oversized file aside. Errors while logging go
' to the console instead of being thrown. SendLogsViaMail attaches the logs and XML files, tries
' port 587 and then 465, and deletes the logs only after a send succeeds.
Imports System.IO
Imports System.Text
Imports System.Xml

Public Class logi

    Private patch As String = My.Application.Info.DirectoryPath
    Private _log_file As String = patch & "\belsania.log"
    ''' <summary>
    ''' Replaced by MaxLogSizeInBytes in the constructor, whose default is 512 KB (524288 bytes).
    ''' </summary>
    Private _logSizeLimit As Long = (1024 * 1024 * 2)
    Private _logType As LogTyp
    Private _logUseXml As Boolean = False
    Private _logMaxFiles As Integer = 50
    Private _logUdpSend As Boolean = False
    Private _logUdpPort As Integer = 50099
    Private _logWriteToOutput As Boolean = False
    Private _appName As String = ""

    Sub New(ByVal AppPatch As String, ByVal AppName As String, Optional ByVal LogType As LogTyp = LogTyp.PlainFile, Optional ByVal MaxLogSizeInBytes As Long = 1024 * 512)
        _appName = AppName
        patch = AppPatch
        ' The path is built from the bare name first and joined with the directory in AppPatch
        ' afterwards.
        _log_file = AppName
        _logType = LogType
        ' The log lies in AppPatch, named after AppName. For example, "tool.exe" becomes "tool.log"
        ' and "tool" becomes "tool.log"; a name that already contains ".log" gets no suffix.
        If _log_file.Contains(".exe") Then _log_file = _log_file.Replace(".exe", ".log")
        If Not _log_file.Contains(".log") Then _log_file += ".log"
        _log_file = Path.Combine(patch, _log_file)
        _logSizeLimit = MaxLogSizeInBytes
    End Sub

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
    ''' Runs before each plain-text write. With the 512 KB default, a 600000-byte log is renamed to
    ''' "&lt;log&gt;.0.log", or to ".1.log" if that name is taken, and so on. Indexes run from 0
    ''' through _logMaxFiles inclusive, so there are 51 slots by default. If every slot is taken,
    ''' the file stays where it is. Always returns True.
    ''' </summary>
    Private Function CheckLogSize() As Boolean
        Dim f As New FileInfo(_log_file)
        If f.Exists Then
            If f.Length > _logSizeLimit Then
                For i As Integer = 0 To _logMaxFiles Step 1
                    If Not IO.File.Exists(_log_file & "." & i.ToString & ".log") Then
                        f.MoveTo(_log_file & "." & i.ToString & ".log")
                        Exit For
                    End If
                Next
            End If
        Else
            ' A missing log gets a header line holding the OS name and version, total virtual
            ' memory, machine name and current principal. The caller's line then follows it.
            Dim sw As New StreamWriter(_log_file, False)
            sw.WriteLine("START LOG ERROR ON #" & My.Computer.Info.OSFullName.ToString & "#" & My.Computer.Info.OSVersion.ToString & "#" & My.Computer.Info.TotalVirtualMemory & "#" & My.Computer.Name.ToString & "#" & My.User.CurrentPrincipal.ToString)
            sw.Close()
        End If
        Return True
    End Function

#Region "Auto"

    Public Function dodaj(ByVal ex As Exception, Optional ByVal txtInfo As String = "")
        'log
        If _logType = LogTyp.PlainFile Then
            'plain file
            Try
                CheckLogSize()
                Dim tmp As String = String.Empty
                ' Builds the line from the parts given. A message alone is used as it is, txtInfo
                ' alone is used as it is, and both give for example "Save [Disk full] ".
                If Not IsNothing(ex) Then tmp += ex.Message
                If txtInfo.Length > 0 Then
                    If IsNothing(ex) Then
                        tmp = txtInfo
                    Else
                        tmp = txtInfo & " [" & tmp & "] "
                    End If
                End If
                writeToPlainFile(tmp)
            Catch err As Exception
                Console.WriteLine(err)
            End Try
        ElseIf _logType = LogTyp.XmlFile Then
            'xml-log file
            Try
                ' The XML writer reads err.Message, so a missing exception is replaced by one
                ' whose message is "NO_DATA".
                If IsNothing(ex) Then ex = New Exception("NO_DATA")
                writeToXmlFile(txtInfo, ex)
            Catch err As Exception
                Console.WriteLine(err)
            End Try
        End If
        Return Nothing
    End Function
    ''' <summary>
    ''' Text-only entry. For LogTyp.HttpUpload or LogTyp.UDP neither overload writes anything.
    ''' </summary>
    Public Function dodaj(ByVal txtInfo As String)
        If _logType = LogTyp.PlainFile Then
            'plain file
            Try
                CheckLogSize()
                writeToPlainFile(txtInfo)
            Catch err As Exception
                Console.WriteLine(err)
            End Try
        ElseIf _logType = LogTyp.XmlFile Then
            'xml-log file
            Try
                writeToXmlFile(txtInfo, New Exception("NO_DATA"))
            Catch err As Exception
                Console.WriteLine(err)
            End Try
        End If
        Return Nothing
    End Function
#End Region

    Private Function writeToPlainFile(ByVal txt_log As String)
        ' Opens in append mode and closes after each line, so no handle stays open between
        ' entries.
        Dim sw As New StreamWriter(_log_file, True)
        sw.WriteLine(DateTime.Now.ToString & " - " & txt_log)
        sw.Close()
        sw.Dispose()
        Return Nothing
    End Function

    ''' <summary>
    ''' Each call appends one standalone LogInfo element on its own line. The file is therefore a
    ''' series of fragments, not a single XML document. XmlTextWriter escapes the text and message
    ''' values.
    ''' </summary>
    Private Function writeToXmlFile(ByVal txt_log As String, ByVal err As Exception)

        ' Create a string builder.
        Dim sb As StringBuilder = New StringBuilder()
        ' Wrap an XmlTextWriter around the StringWriter.
        Using writer As StringWriter = New StringWriter(sb)
            Using xmlWriter As XmlTextWriter = New XmlTextWriter(writer)
                xmlWriter.WriteStartElement("LogInfo")
                xmlWriter.WriteElementString("Time", DateTime.Now.ToString)
                xmlWriter.WriteElementString("txt", txt_log)
                xmlWriter.WriteElementString("exMessage", err.Message)
                xmlWriter.WriteEndElement()
            End Using
        End Using
        ' Add to the file.
        Using sw As StreamWriter = New StreamWriter(_log_file, True, System.Text.Encoding.Default)
            sw.WriteLine(sb.ToString())
        End Using

        Return True
    End Function


    ''' <summary>
    ''' dodaj handles only PlainFile and XmlFile.
    ''' </summary>
    Enum LogTyp
        PlainFile = 0
        XmlFile = 1
        HttpUpload = 2
        UDP = 3
    End Enum

    ''' <summary>
    ''' SpecialFileList is not read. Attachments always come from the program directory.
    ''' </summary>
    Public Function SendLogsViaMail(Optional SpecialFileList As List(Of String) = Nothing) As Boolean

        Dim mail As New System.Net.Mail.MailMessage
        mail.From = New System.Net.Mail.MailAddress("sender@mail.example", "Log Reporter - Info")
        mail.To.Add("support@helpdesk.example")
        mail.Subject = "Log error from app " & _appName & " user " & My.Computer.Name & " " & My.User.Name
        mail.IsBodyHtml = True

        Dim body As String = String.Empty
        body = "<b>This is a mail from: " & My.Computer.Name.ToString & "</b><br>" & vbNewLine
        body &= "<b>OS Version: " & My.Computer.Info.OSFullName & " " & My.Computer.Info.OSVersion & "</b><br>" & vbNewLine
        body &= "<b>DIR:<b>" & My.Application.Info.DirectoryPath & "<br>" & vbNewLine

        body &= "<table border=0px>"
        ' Lists every file in the program directory in an HTML table. Only names whose extension
        ' contains ".exe" or ".dll" get a real file version.
        For Each Str As String In IO.Directory.GetFiles(My.Application.Info.DirectoryPath, "*")
            body &= "<tr>"
            Dim F As New FileInfo(Str)
            Dim Fv As String = "0.0.0.0"
            Try
                If F.Extension.Contains(".exe") Or F.Extension.Contains(".dll") Then
                    Fv = FileVersionInfo.GetVersionInfo(Str).FileVersion.ToString
                End If
            Catch ex As Exception
            End Try
            body &= vbNewLine & "<td>" & F.Name & "</td><td>" & Fv & "</td>"
            body &= "</tr>"
        Next
        body &= "</table>"

        mail.Body = body
        mail.Priority = Net.Mail.MailPriority.High
        mail.DeliveryNotificationOptions = Net.Mail.DeliveryNotificationOptions.None

        ' The host comes from the BELSANIA_SMTP_HOST environment variable when it is set, and from
        ' a fixed host otherwise.
        Dim SmtpMail As New System.Net.Mail.SmtpClient(If(Environment.GetEnvironmentVariable("BELSANIA_SMTP_HOST"), "smtp.wp.pl"))
        SmtpMail.EnableSsl = True
        SmtpMail.Port = 587
        SmtpMail.Credentials = New Net.NetworkCredential("SMTP_USER", "SMTP_PASSWORD")

        'attach log files

        Try
            'logi
            For Each a As String In IO.Directory.GetFiles(My.Application.Info.DirectoryPath, "*.log")
                Dim data As New System.Net.Mail.Attachment(a)
                mail.Attachments.Add(data)
            Next
        Catch ex As Exception
            Console.WriteLine("LogSendMailAttachmentsLogError:" & ex.Message)
        End Try

        Try
            'logi .log.x
            For Each a As String In IO.Directory.GetFiles(My.Application.Info.DirectoryPath, _appName & ".log.*")
                If a.EndsWith(".log") Then Continue For
                Dim data As New System.Net.Mail.Attachment(a)
                mail.Attachments.Add(data)
            Next
        Catch ex As Exception
            Console.WriteLine("LogSendMailAttachmentsLogEnhError:" & ex.Message)
        End Try


        Try
            'files
            For Each a As String In IO.Directory.GetFiles(My.Application.Info.DirectoryPath, "*.xml", SearchOption.AllDirectories)
                Dim data As New System.Net.Mail.Attachment(a)
                mail.Attachments.Add(data)
            Next
        Catch ex As Exception
            Console.WriteLine("LogSendMailAttachmentsXmlError:" & ex.Message)
        End Try

        Console.WriteLine("LogSendMailAttachmentsXmlCound:" & mail.Attachments.Count.ToString)


        ' SslEr records whether the last attempt failed. It decides both whether the second
        ' attempt runs and what the method returns.
        Dim SslEr As Boolean = False
        Try
            SmtpMail.Send(mail)
            Console.WriteLine("LogSendMailUsingSslOK")
            SslEr = False
        Catch ex1 As Net.Mail.SmtpException
            SslEr = True
            ' The failure is recorded through the normal logging path before the retry.
            Me.dodaj(ex1, "ERR_SEND_LOGS")
            Console.WriteLine("LogSendMailUsingSslError:" & ex1.Message)
        End Try

        If SslEr Then
            Try
                Console.WriteLine("LogSendMailUsingPlainAuth")
                SmtpMail.EnableSsl = True
                ' The second attempt keeps SSL on and sends the same message through port 465.
                SmtpMail.Port = 465
                SmtpMail.Send(mail)
                SslEr = False
            Catch ex1 As Net.Mail.SmtpException
                SslEr = True
                Me.dodaj(ex1, "ERR_SEND_LOGS_465")
                Console.WriteLine("LogSendMailUsingPlainAuthError: " & ex1.Message)
            End Try
        End If
        ' The attachments hold the mailed files open until they are disposed.
        mail.Attachments.Dispose()

        ' When both attempts fail, the log files are kept so that a later call can send them
        ' again.
        If SslEr Then
            Return False
        Else
            'usdone remove 
            mail.Dispose()
            Try
                'logi
                For Each a As String In IO.Directory.GetFiles(My.Application.Info.DirectoryPath, "*.log")
                    IO.File.Delete(a)
                    dodaj("INF_DEL_LOG_" & a)
                Next
            Catch ex As Exception
                Console.WriteLine("LogSendMailErrorFileDelete:" & ex.Message)
            End Try

            Try
                'logi
                For Each a As String In IO.Directory.GetFiles(My.Application.Info.DirectoryPath, _appName & ".log.*")
                    IO.File.Delete(a)
                Next
            Catch ex As Exception
                Console.WriteLine("LogSendMailErrorFileDelete:" & ex.Message)
            End Try

            Return True
        End If


    End Function

End Class
