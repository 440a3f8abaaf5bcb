Imports System.Net
Imports System.IO
Imports System.Data
Imports System.Xml

Public Class upgrade
    ''' <summary>
    ''' The logger's file name comes from the assembly name, so update errors go to that
    ''' application's own log.
    ''' </summary>
    Dim _log As New minilog(My.Application.Info.DirectoryPath, My.Application.Info.AssemblyName, minilog.LogTyp.PlainFile)
    Dim urlUpgrades As String = If(Environment.GetEnvironmentVariable("BELSANIA_UPGRADES_URL"), "https://raw.githubusercontent.com/sample-labs/sample-labs.github.io/main/upgrades/")

    Public Function RunCheckUpgrade(ApplictionName As String, ApplicationVersion As String, Optional ByRef XmlDataTable As DataTable = Nothing, Optional ByRef Errors As Exception = Nothing) As Boolean
        ' The URL is the base address plus "_", the name and ".xml". For example, "App" gives
        ' ".../upgrades/_App.xml".
        Dim webSiteUpgrades As String = urlUpgrades & PrepareAppName(ApplictionName) & ".xml"
        Dim XmlDataString As String = String.Empty
        Try
            XmlDataString = HttpGet(webSiteUpgrades)
        Catch ex As Exception
            _log.dodaj("ERR_DOWNLOAD_DATA:" & ex.Message)
        End Try
        XmlDataTable = New DataTable
        ' A failed download leaves an empty string. That yields an empty table, so the method
        ' returns False. An answer that is not XML, or holds no table, goes to Errors.
        Try
            XmlDataTable = DataTableFromXmlString(XmlDataString)
        Catch ex As Exception
            Errors = ex
            Return False
        End Try

        If XmlDataTable.Rows.Count > 0 Then
            Try
                ' The version in the second column of the first row is compared part by part with
                ' the installed one. For example, "1.2.3" is newer than an installed "1.2.2", and
                ' "2.0" newer than "1.10", so the method returns True. If the conversion fails, the
                ' exception goes to Errors and the method returns False.
                Dim LastVer As Version = New Version(XmlDataTable.Rows(0).Item(1).ToString)
                Dim InstallVer As Version = New Version(ApplicationVersion)
                If InstallVer < LastVer Then Return True
            Catch ex As Exception
                Errors = ex
                Return False
            End Try
            Return False
        End If
        Return False
    End Function
    ''' <summary>zwraca fdostepna wersje aplikacji ze stringa pobranego z https</summary>
    Public Function CheckAppVersion(ApplictionName As String) As String
        Dim webSiteUpgrades As String = urlUpgrades & PrepareAppName(ApplictionName) & ".txt"
        Dim newVersion As String = "0.0.0.0"
        Try
            newVersion = HttpGet(webSiteUpgrades)
        Catch ex As Exception
            _log.dodaj("ERR_DOWNLOAD_DATA:" & ex.Message)
        End Try
        Return newVersion
    End Function


    Private Function PrepareAppName(ApplicationName As String) As String
        ApplicationName = "_" & ApplicationName
        Return ApplicationName
    End Function
    Private Function StringToBase64(text As String) As String
        Dim bytesToEncode As Byte() = System.Text.Encoding.UTF8.GetBytes(text)
        Dim encodedText As String = Convert.ToBase64String(bytesToEncode)
        Return encodedText
    End Function
    Public Shared Function HttpGet(url As String) As String
        ' This setting is process-wide, so every later request in the application also uses TLS
        ' 1.2.
        System.Net.ServicePointManager.SecurityProtocol = System.Net.SecurityProtocolType.Tls12
        ServicePointManager.Expect100Continue = True
        Dim req As HttpWebRequest = WebRequest.Create(url)
        Using response As WebResponse = req.GetResponse()
            Dim resp As Stream = response.GetResponseStream()
            Dim sr As New StreamReader(resp)
            Dim readHtmlCode As String = sr.ReadToEnd()
            resp.Close()
            Return readHtmlCode
        End Using
    End Function
    Private Function DataTableFromXmlFile(file_patch As String) As DataTable
        Dim dt As DataTable = Nothing
        Dim ds As New DataSet
        ds.ReadXml(file_patch)
        dt = ds.Tables(0)
        Return dt
    End Function
    Private Function DataTableFromXmlString(xmlString As String) As DataTable
        Dim stream As New StringReader(xmlString)
        Dim xmlFile As XmlReader = XmlReader.Create(stream)
        Dim ds As New DataSet
        Dim dt As New DataTable
        ' ReadXml runs only for a non-empty string. Tables(0) throws if the XML produces no table.
        If xmlString.Length > 0 Then
            ds.ReadXml(xmlFile)
            dt = ds.Tables(0)
        End If
        Return dt
    End Function
End Class
