Imports System
Imports System.IO
Imports System.Net
Imports System.Text
Imports System.Security.Cryptography
Imports System.Security.Cryptography.X509Certificates
Imports System.Net.Security
Imports System.Threading


''' <summary>
''' Reports the application, machine and OS to a web endpoint as a form POST, with every value
''' Base64-encoded.
''' </summary>
Public Class loginServer
    Dim log_server = If(Environment.GetEnvironmentVariable("BELSANIA_LOG_SERVER"), "http://www.devstudio.example/") & "log_app2.php"
    Dim ip_server = If(Environment.GetEnvironmentVariable("BELSANIA_LOG_SERVER"), "http://www.devstudio.example/") & "ip"
    Dim ApplicationName As String
    Dim ApplicationVersion As String
    Public Sub New(ByVal AppName As String, AppVersion As String)
        Me.ApplicationName = AppName
        Me.ApplicationVersion = AppVersion
    End Sub


    Private Function CertificateValidation(ByVal sender As Object, ByVal cert As X509Certificate, ByVal chain As X509Chain, ByVal [error] As SslPolicyErrors) As Boolean
        Return [error] = SslPolicyErrors.None
    End Function


    Public Function SendInfo() As String
        Dim ip As String = String.Empty ' IPAddress
        Dim app, app_ver, comp, work, os_ver As String

        Try
            ip = get_http(ip_server)


        Catch ex As Exception
            ip = "0.0.0.0"
        End Try

        work = ""
        ' The computer name fills both user and domain.
        app = Me.ApplicationName
        app_ver = Me.ApplicationVersion

        os_ver = My.Computer.Info.OSFullName & " - " & My.Computer.Info.OSVersion
        comp = My.Computer.Name
        Dim domain As String = My.Computer.Name

        ' get a .NET web requestObject which can be used to make web connection
        ServicePointManager.SecurityProtocol = SecurityProtocolType.Tls12
        ' Each value is UTF-8 encoded and then Base64, so "abc" becomes "YWJj".
        Dim post_data As String = "&ip=" & Uri.EscapeDataString(StringToBase64(ip)) _
            & "&work=" & Uri.EscapeDataString(StringToBase64(work)) _
            & "&app=" & Uri.EscapeDataString(StringToBase64(app)) _
            & "&app_ver=" & Uri.EscapeDataString(StringToBase64(app_ver)) _
            & "&os_ver=" & Uri.EscapeDataString(StringToBase64(os_ver)) _
            & "&user=" & Uri.EscapeDataString(StringToBase64(comp)) _
            & "&domain=" & Uri.EscapeDataString(StringToBase64(domain))

        ' convert the query string passed to a byte array
        Dim byteQueryString As Byte() = System.Text.Encoding.ASCII.GetBytes(post_data)

        ' define some settings

        ' we are using an http POST
        ' General Settings
        ServicePointManager.Expect100Continue = False
        ' Network errors, the 5-second timeout and non-success statuses all throw out of SendInfo,
        ' because nothing here catches them.
        Dim request As HttpWebRequest = System.Net.WebRequest.Create(Me.log_server)
        request.UserAgent = "BelsaNia-Logs"
        request.Method = "POST"
        request.Timeout = 5000
        ' we are using form-encoded since this is a name/value list
        request.ContentType = "application/x-www-form-urlencoded"

        ' setup the content length of our byte array
        request.ContentLength = byteQueryString.Length

        ' obtain the stream used to send data into
        Dim dataStream As Stream = request.GetRequestStream()

        ' send our byte array, i.e. write the byte array to the stream
        dataStream.Write(byteQueryString, 0, byteQueryString.Length)

        dataStream.Close()

        ' obtain the response
        Dim response As HttpWebResponse = request.GetResponse()
        Dim sr As New StreamReader(response.GetResponseStream())
        Dim result As String = ""

        ' read the result
        result = sr.ReadToEnd().Trim()
        response.Close()

        ' clear the byte array just to be nice
        byteQueryString = Nothing

        ' Returns the trimmed response body.
        Return result
    End Function


    Private Function StringToBase64(ByVal text As String) As String
        Dim plainTextBytes As Byte() = System.Text.Encoding.UTF8.GetBytes(text)
        Return System.Convert.ToBase64String(plainTextBytes)
    End Function

    ''' <summary>
    ''' Sends a GET with a fresh cookie container and returns the trimmed body. A failed request or
    ''' read throws, so that the caller falls back on its own value.
    ''' </summary>
    Private Function get_http(urlString As String, Optional USER_AGENT_NAME As String = "belsania_sys_EF", Optional timeout As Integer = 10000) As String
        Dim cookieContainer As New Net.CookieContainer()
        Dim webRequest As Net.HttpWebRequest
        Dim webResponse As Net.HttpWebResponse = Nothing
        Dim reader As IO.StreamReader = Nothing
        Dim respData As String = ""
        ' This setting is process-wide and applies to every later ServicePointManager connection.
        ServicePointManager.SecurityProtocol = SecurityProtocolType.Tls12
        webRequest = Net.WebRequest.Create(New Uri(urlString))
        webRequest.CookieContainer = cookieContainer
        webRequest.Credentials = Net.CredentialCache.DefaultCredentials
        webRequest.UserAgent = USER_AGENT_NAME
        webRequest.KeepAlive = True
        webRequest.Headers.Set("Pragma", "no-cache")
        webRequest.Timeout = timeout
        webRequest.Method = Net.WebRequestMethods.Http.Get
        Try
            webResponse = webRequest.GetResponse
            reader = New IO.StreamReader(webResponse.GetResponseStream)
            respData = reader.ReadToEnd.Trim()
            reader.Close()
            webResponse.Close()
        Catch ex As Exception
            If ex.Message = "The operation has timed out" Then

            End If
            Throw
        End Try
        Return respData
    End Function

End Class
