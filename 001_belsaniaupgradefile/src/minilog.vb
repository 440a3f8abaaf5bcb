' Writes an application's diagnostic log next to the program and can mail the logs out. The
' constructor fixes the log path and the size limit, and each dodaj overload then branches on the
' log type chosen there. Plain mode rotates the file by size and appends one timestamped line,
' while XML mode appends one LogInfo fragment per call with no rotation. SendLogsViaMail builds an
' HTML list of the program directory's files and versions, attaches log and XML files, tries two
' SMTP ports, and deletes the logs only after a send succeeds.
Imports System.Net.Mail
Imports System.Runtime.Serialization.Formatters.Binary
Imports System.Xml
Imports System.Xml.Serialization
Imports System.IO
Imports System.Text
Public Class minilog
    Dim patch As String = My.Application.Info.DirectoryPath
    Dim _log_file As String = patch & "\" & "debug.log"
    ''' <summary>
    ''' The only constructor replaces this and _log_file, so these initial values never take effect.
    ''' </summary>
    Dim _logSizeLimit As Long = 2 * 1024 * 1024
    ''' <summary>
    ''' Set once in the constructor. In dodaj, only PlainFile and XmlFile have a branch, so
    ''' HttpUpload and UDP make it write nothing.
    ''' </summary>
    Dim _logType As LogTyp
    Dim _logUseXml As Boolean = False
    Dim _logMaxFiles As Integer = 50
    Dim _logUdpSend As Boolean = False
    Dim _logUdpPort As Integer = 50099
    Dim _logWriteToOutput As Boolean = False
    Dim _appName As String = String.Empty


    Enum LogTyp
        PlainFile = 0
        XmlFile = 1
        HttpUpload = 2
        UDP = 3
    End Enum

    ''' <summary>
    ''' The default limit is 512 * 1024 = 524,288 bytes, which CheckLogSize compares with the
    ''' current file length.
    ''' </summary>
    Public Sub New(AppPatch As String, AppName As String, Optional LogType As LogTyp = LogTyp.PlainFile, Optional MaxLogSizeInBytes As Long = 512 * 1024)
        _appName = AppName
        patch = AppPatch
        ' The log lies in AppPatch, named after AppName. For example, "App.exe" becomes "App.log",
        ' and "App" also becomes "App.log".
        _log_file = AppName
        _logType = LogType
        ' Replace changes every ".exe" in the name, so "App.exe" becomes "App.log" before the
        ' check below.
        If _log_file.Contains(".exe") Then _log_file = _log_file.Replace(".exe", ".log")
        If Not _log_file.Contains(".log") Then _log_file = _log_file & ".log"
        _log_file = Path.Combine(patch, _log_file)
        _logSizeLimit = MaxLogSizeInBytes
    End Sub

    Public Property LogMaxFiles As Integer
        Set(value As Integer)
            _logMaxFiles = value
        End Set
        Get
            Return _logMaxFiles
        End Get
    End Property
    Public Property WriteToDebug As Boolean
        Set(value As Boolean)
            _logWriteToOutput = value
        End Set
        Get
            Return _logWriteToOutput
        End Get
    End Property
    Public Property WriteSendToUdp As Boolean
        Set(value As Boolean)
            _logUdpSend = value
        End Set
        Get
            Return _logUdpSend
        End Get
    End Property
    ''' <summary>
    ''' Returns True in every case, and callers ignore the value. A file over the limit is renamed
    ''' to the first free "&lt;log&gt;.N.log", with N from 0 through _logMaxFiles inclusive. For
    ''' example, a 600,000-byte "App.log" with "App.log.0.log" already present becomes
    ''' "App.log.1.log". If every slot is taken, nothing is renamed and appending goes on in the
    ''' same file.
    ''' </summary>
    Private Function CheckLogSize() As Boolean
        Dim info As New FileInfo(_log_file)
        If info.Exists Then
            If info.Length > _logSizeLimit Then
                For i As Integer = 0 To _logMaxFiles
                    If Not IO.File.Exists(_log_file & "." & i.ToString & ".log") Then
                        info.MoveTo(_log_file & "." & i.ToString & ".log")
                        Exit For
                    End If
                Next
            End If
        Else
            ' The header is written only when the file is missing at check time. After a rotation,
            ' writeToPlainFile recreates the file in the same call without a header.
            Dim sw As IO.StreamWriter
            sw = New IO.StreamWriter(_log_file, False)
            sw.WriteLine("START LOG ERROR ON #" & My.Computer.Info.OSFullName.ToString & "#" & My.Computer.Info.OSVersion.ToString & "#" & My.Computer.Info.TotalVirtualMemory & "#" & My.Computer.Name.ToString & "#" & My.User.CurrentPrincipal.ToString)
            sw.Close()
        End If
        Return True
    End Function
    ''' <summary>
    ''' Builds the plain text from both inputs. Exception "Timeout" with txtInfo "ERR" gives "ERR
    ''' [Timeout] ", and an exception with no text gives just its message. Every failure is printed
    ''' to the console, so logging never throws to the caller.
    ''' </summary>
    Public Function dodaj(ex As Exception, Optional txtInfo As String = "")
        If _logType = LogTyp.PlainFile Then
            Try
                CheckLogSize()
                Dim str As String = String.Empty
                If Not IsNothing(ex) Then str = str & ex.Message
                If txtInfo.Length > 0 Then
                    If IsNothing(ex) Then
                        str = txtInfo
                    Else
                        str = txtInfo & " [" & str & "] "
                    End If
                End If
                writeToPlainFile(str)
            Catch e As Exception
                Console.WriteLine(e)
            End Try
        ElseIf _logType = LogTyp.XmlFile Then
            Try
                ' XML mode needs an exception message, so a missing exception is recorded as
                ' "NO_DATA".
                If IsNothing(ex) Then ex = New Exception("NO_DATA")
                writeToXmlFile(txtInfo, ex)
            Catch e As Exception
                Console.WriteLine(e)
            End Try
        End If
        Return Nothing
    End Function
    ''' <summary>
    ''' Text-only overload. In XML mode the exMessage element always holds "NO_DATA".
    ''' </summary>
    Public Function dodaj(txtInfo As String)
        If _logType = LogTyp.PlainFile Then
            Try
                CheckLogSize()
                writeToPlainFile(txtInfo)
            Catch e As Exception
                Console.WriteLine(e)
            End Try
        ElseIf _logType = LogTyp.XmlFile Then
            Try
                writeToXmlFile(txtInfo, New Exception("NO_DATA"))
            Catch e As Exception
                Console.WriteLine(e)
            End Try
        End If
        Return Nothing
    End Function
    ''' <summary>
    ''' Opens in append mode on every call, creating the file if needed. The timestamp uses the
    ''' current culture's date format.
    ''' </summary>
    Private Function writeToPlainFile(txt_log As String)
        Dim sw As IO.StreamWriter
        sw = New IO.StreamWriter(_log_file, True)
        sw.WriteLine(DateTime.Now.ToString & " - " & txt_log)
        sw.Close()
        sw.Dispose()
        Return Nothing
    End Function
    ''' <summary>
    ''' Builds one element, &lt;LogInfo&gt; holding Time, txt and exMessage, in memory and appends
    ''' it as a line. The file therefore holds a sequence of separate root elements rather than a
    ''' single XML document.
    ''' </summary>
    Private Function writeToXmlFile(txt_log As String, err As Exception)
        Dim sb As StringBuilder = New StringBuilder()
        Using writer As New StringWriter(sb)
            Using xmlWriter As New XmlTextWriter(writer)
                xmlWriter.WriteStartElement("LogInfo")
                xmlWriter.WriteElementString("Time", DateTime.Now.ToString)
                xmlWriter.WriteElementString("txt", txt_log)
                xmlWriter.WriteElementString("exMessage", err.Message)
                xmlWriter.WriteEndElement()
            End Using
        End Using
        Using fileWriter As System.IO.StreamWriter = New IO.StreamWriter(_log_file, True, Encoding.Default)
            fileWriter.WriteLine(sb.ToString())
        End Using
        Return True
    End Function
    Public Function SendLogsViaMail(Optional ByVal SpecialFileList As List(Of String) = Nothing) As Boolean
        Dim mm As New MailMessage()
        mm.From = New MailAddress("logs@samplelabs.example", "Sample Labs - Info")
        mm.To.Add("admin@samplelabs.example")
        mm.Subject = "Log error from app " & _appName & " user " & My.Computer.Name & " " & My.User.Name
        mm.IsBodyHtml = True
        Dim body_err As String = String.Empty
        body_err = "<b>This is a mail from: " & My.Computer.Name.ToString & "</b><br>" & vbCrLf
        body_err = body_err & "<b>OS Version: " & My.Computer.Info.OSFullName & " " & My.Computer.Info.OSVersion & "</b><br>" & vbCrLf
        body_err = body_err & "<b>DIR:</b>" & My.Application.Info.DirectoryPath & "<br>" & vbCrLf
        body_err = body_err & "<table border=0px>"
        For Each _file As String In Directory.GetFiles(My.Application.Info.DirectoryPath, "*")
            body_err = body_err & "<tr>"
            Dim fInfo As New IO.FileInfo(_file)
            Dim ver As String = "0.0.0.0"
            Try
                If fInfo.Extension.Contains(".exe") Or fInfo.Extension.Contains(".dll") Then
                    ver = FileVersionInfo.GetVersionInfo(_file).FileVersion.ToString
                End If
            Catch ex As Exception

            End Try
            body_err = body_err & vbCrLf & "<td>" & fInfo.Name & "</td><td>" & ver & "</td>"
            body_err = body_err & "</tr>"
        Next
        body_err = body_err & "</table>"

        mm.Body = body_err
        mm.Priority = MailPriority.High
        mm.DeliveryNotificationOptions = System.Net.Mail.DeliveryNotificationOptions.None
        ' The host comes from an environment variable, with a built-in default when the variable
        ' is unset.
        Dim smtp As New SmtpClient(If(Environment.GetEnvironmentVariable("BELSANIA_SMTP_HOST"), "smtp.wp.pl"))
        smtp.EnableSsl = True
        smtp.Port = 587
        smtp.Credentials = New System.Net.NetworkCredential("SMTP_USER", "SMTP_PASSWORD")
        Try
            ' Each file matched here is attached, including rotated "App.log.N.log" files. A
            ' failure stops only this loop, and attachments already added stay.
            For Each _file As String In Directory.GetFiles(My.Application.Info.DirectoryPath, "*.log")
                Dim attachment As System.Net.Mail.Attachment
                attachment = New System.Net.Mail.Attachment(_file)
                mm.Attachments.Add(attachment)
            Next
        Catch ex As Exception
            Console.WriteLine("LogSendMailAttachmentsLogError:" & ex.Message)
        End Try
        Try
            ' Rotated files such as "App.log.0.log" are attached above already.
            For Each _file As String In Directory.GetFiles(My.Application.Info.DirectoryPath, _appName & ".log.*")
                If _file.EndsWith(".log") Then Continue For
                Dim attachment As System.Net.Mail.Attachment
                attachment = New System.Net.Mail.Attachment(_file)
                mm.Attachments.Add(attachment)
            Next
        Catch ex As Exception
            Console.WriteLine("LogSendMailAttachmentsLogEnhError:" & ex.Message)
        End Try
        Try
            ' Searches subdirectories too, so XML-mode logs and any other .xml file under the
            ' program directory are mailed.
            For Each _file As String In Directory.GetFiles(My.Application.Info.DirectoryPath, "*.xml", SearchOption.AllDirectories)
                Dim attachment As System.Net.Mail.Attachment
                attachment = New System.Net.Mail.Attachment(_file)
                mm.Attachments.Add(attachment)
            Next
        Catch ex As Exception
            Console.WriteLine("LogSendMailAttachmentsXmlError:" & ex.Message)
        End Try
        Console.WriteLine("LogSendMailAttachmentsXmlCound:" & mm.Attachments.Count.ToString)
        ' The first attempt uses port 587. Only SmtpException is caught, so any other exception
        ' from Send leaves the method.
        Dim errorFlag As Boolean = False
        Try
            smtp.Send(mm)
            Console.WriteLine("LogSendMailUsingSslOK")
            errorFlag = False
        Catch ex2 As SmtpException
            errorFlag = True
            dodaj(ex2, "ERR_SEND_LOGS")
            Console.WriteLine("LogSendMailUsingSslError:" & ex2.Message)
        End Try
        ' The retry reuses the same message on port 465, with SSL still enabled.
        If errorFlag Then
            Try
                Console.WriteLine("LogSendMailUsingPlainAuth")
                smtp.EnableSsl = True
                smtp.Port = 465
                smtp.Send(mm)
                errorFlag = False
            Catch ex2 As SmtpException
                errorFlag = True
                dodaj(ex2, "ERR_SEND_LOGS_465")
                Console.WriteLine("LogSendMailUsingPlainAuthError: " & ex2.Message)
            End Try
        End If
        ' The attachments hold the mailed files open until they are disposed. After a failed send,
        ' no logs are deleted, so they can be sent again later.
        mm.Attachments.Dispose()
        ' False leaves every log file in place.
        If errorFlag = True Then
            Return False
        Else
            mm.Dispose()
            Try
                ' GetFiles takes its list before the loop. Each dodaj call here recreates the
                ' deleted plain log, with a fresh header, and adds a deletion line to it; that new
                ' file is not revisited by this loop.
                For Each _file As String In Directory.GetFiles(My.Application.Info.DirectoryPath, "*.log")
                    IO.File.Delete(_file)
                    dodaj("INF_DEL_LOG_" & _file)
                Next
            Catch ex As Exception
                Console.WriteLine("LogSendMailErrorFileDelete:" & ex.Message)

            End Try
            Try
                ' Removes leftover "App.log.*" files that do not end in ".log", since the loop
                ' above already deleted those that do.
                For Each _file As String In Directory.GetFiles(My.Application.Info.DirectoryPath, _appName & ".log.*")
                    IO.File.Delete(_file)
                Next
            Catch ex As Exception
                Console.WriteLine("LogSendMailErrorFileDelete:" & ex.Message)
            End Try
            Return True
        End If
    End Function
End Class
