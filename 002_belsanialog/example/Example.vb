Imports belsania.log

''' <summary>
''' Shows the jobs of the belsania.log library, one step each: the logs, the UDP broadcast, the
''' upgrade check, the report to the log server, the mail of the logs and the log console.
''' The settings BELSANIA_UPGRADES_URL, BELSANIA_LOG_SERVER, BELSANIA_SMTP_HOST and
''' BELSANIA_UDP_BROADCAST point it at the servers (README).
''' </summary>
Module Example

    Sub Main()
        ' logi and minilog write in the folder they are given, and SendLogsViaMail mails the logs of
        ' the program's folder: both are this program's folder, made the current one for the reads.
        Environment.CurrentDirectory = AppDomain.CurrentDomain.BaseDirectory

        Dim log As New logi(Environment.CurrentDirectory, "example")
        log.dodaj("plain entry")
        log.dodaj(New Exception("Denied"), "Save")
        Dim xml As New minilog(Environment.CurrentDirectory, "example-xml", minilog.LogTyp.XmlFile)
        xml.dodaj("xml entry")
        Console.WriteLine("logi: " & IO.File.ReadAllText("example.log"))
        Console.WriteLine("minilog: " & IO.File.ReadAllText("example-xml.log"))

        Dim received As String = Nothing
        Dim server As New UDP.Server(50099)
        AddHandler server.MessageReceived, Sub(ByRef client As UDP.Server, data() As Byte) received = New UDP.Client().BytesToString(data)
        server.Start()
        log.WriteSendToUdp = True
        log.dodaj("udp entry")
        log.WriteSendToUdp = False
        Dim waited As Integer = 0
        While received Is Nothing AndAlso waited < 50
            Threading.Thread.Sleep(100)
            waited += 1
        End While
        server.ShutDown()
        Console.WriteLine("UDP received: " & received)

        Dim up As New upgrade()
        Dim table As DataTable = Nothing
        Dim errors As Exception = Nothing
        Console.WriteLine("RunCheckUpgrade: " & up.RunCheckUpgrade("example.exe", "1.0.0.0", table, errors) & " (" & table.Rows.Count & " rows)")
        Console.WriteLine("CheckAppVersion: " & up.CheckAppVersion("example.exe"))

        Console.WriteLine("loginServer.SendInfo: " & New loginServer("example", "1.0.0.0").SendInfo())

        Console.WriteLine("SendLogsViaMail: " & log.SendLogsViaMail())

        Using console As New frmLogConsole()
            console.Show()
            Windows.Forms.Application.DoEvents()
            System.Console.WriteLine("frmLogConsole: " & console.Text & " shown: " & console.Visible)
        End Using
    End Sub
End Module
