Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports Xunit

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' All tests share the stand-in servers of stubs/ and the process-wide settings, so they run one
''' after another in this collection.
''' </summary>
<CollectionDefinition("stand-in")>
Public Class StandInCollection
    Implements ICollectionFixture(Of StandInServers)
End Class

''' <summary>
''' Starts stubs/standin.exe on this machine (HTTP on a free port, SMTP on 127.0.0.1:587 and :465,
''' and on 127.0.0.2:465 alone) and points the settings of the code at it.
''' </summary>
Public Class StandInServers
    Implements IDisposable

    Public ReadOnly Folder As String = Path.Combine(Path.GetTempPath(), "belsania-standin-" & Guid.NewGuid().ToString("N"))
    Public ReadOnly Url As String
    Private ReadOnly server As Process

    Public Sub New()
        Directory.CreateDirectory(Folder)
        Dim free As New TcpListener(IPAddress.Loopback, 0)
        free.Start()
        Dim port As Integer = CType(free.LocalEndpoint, IPEndPoint).Port
        free.Stop()
        Dim certificate As String = Path.GetFullPath(Path.Combine(Bin(""), "..", "..", "..", "..", "stubs", "cert", "standin.pfx"))
        server = Process.Start("mono", $"""{Bin("standin.exe")}"" ""{Folder}"" {port} ""{certificate}"" 127.0.0.1:587 127.0.0.1:465 127.0.0.2:465")
        Url = $"http://127.0.0.1:{port}/"
        WaitUntil(Function() Answers(port), 10)
        Environment.SetEnvironmentVariable("BELSANIA_UPGRADES_URL", Url)
        Environment.SetEnvironmentVariable("BELSANIA_LOG_SERVER", Url)
        Environment.SetEnvironmentVariable("BELSANIA_SMTP_HOST", "localhost")
        Environment.SetEnvironmentVariable("BELSANIA_UDP_BROADCAST", "127.0.0.1")
    End Sub

    Private Shared Function Answers(port As Integer) As Boolean
        Try
            Using client As New TcpClient("127.0.0.1", port)
                Return True
            End Using
        Catch ex As SocketException
            Return False
        End Try
    End Function

    ''' <summary>Polls the condition every tenth of a second until it holds or the seconds pass.</summary>
    Public Shared Function WaitUntil(condition As Func(Of Boolean), seconds As Integer) As Boolean
        Dim until As DateTime = DateTime.Now.AddSeconds(seconds)
        While Not condition()
            If DateTime.Now > until Then Return False
            Threading.Thread.Sleep(100)
        End While
        Return True
    End Function

    ''' <summary>A file built beside the tests.</summary>
    Public Shared Function Bin(name As String) As String
        Return Path.Combine(AppDomain.CurrentDomain.BaseDirectory, name)
    End Function

    ''' <summary>The update server's answer for a file: _name.xml with its Version and FileUrl.</summary>
    Public Sub Serve(name As String, version As String, Optional fileUrl As String = "")
        File.WriteAllText(Path.Combine(Folder, "_" & name & ".xml"),
            $"<upgrades><upgrade><Name>{name}</Name><Version>{version}</Version><FileUrl>{fileUrl}</FileUrl></upgrade></upgrades>")
    End Sub

    Public Function Mails() As String()
        Return Directory.GetFiles(Path.Combine(Folder, "mail"))
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        server.Kill()
        Directory.Delete(Folder, True)
    End Sub
End Class
