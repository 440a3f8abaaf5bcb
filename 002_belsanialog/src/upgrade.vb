Imports System
Imports System.IO
Imports System.Text
Imports System.Net.Mail
Imports System.Net

''' <summary>
''' Queries the update server for the newest version of an application. Download failures are
''' written to a log named after the assembly, and the result is then "no update".
''' </summary>
Public Class upgrade
    Private _log As minilog = New minilog(My.Application.Info.DirectoryPath, My.Application.Info.AssemblyName)
    Private urlUpgrades As String = If(Environment.GetEnvironmentVariable("BELSANIA_UPGRADES_URL"), "https://updates.example/upgrades/")

    ''' <summary>
    ''' Sprawdza, czy jest dostępna aktualizacja dla aplikacji
    ''' </summary>
    ''' <param name="ApplictionName">Nazwa aplikacji (musi być unikalna, tożsama z nazwą na serwerze) - repozytorium git</param>
    ''' <param name="ApplicationVersion">Wersja aktualna aplikacji</param>
    ''' <param name="XmlDataTable">[Option] Dataset z danymi historii update'a</param>
    ''' <param name="Errors">[Option] Błędy</param>
    ''' <returns></returns>
    Public Function RunCheckUpgrade(ApplictionName As String, ApplicationVersion As String, Optional ByRef XmlDataTable As DataTable = Nothing, Optional ByRef Errors As Exception = Nothing) As Boolean
        ' The file is named after the application with a leading underscore, e.g. "App" gives
        ' "_App.xml".
        Dim _url As String = urlUpgrades & PrepareAppName(ApplictionName) & ".xml"
        Dim _text As String = String.Empty
        Try
            _text = HttpGet(_url)
        Catch ex As Exception
            _log.dodaj("ERR_DOWNLOAD_DATA:" + ex.Message())
        End Try

        ' When the download failed, _text is still empty, which yields a table without rows and a
        ' False result. An answer that is not XML, or holds no table, goes to Errors.
        XmlDataTable = New DataTable()
        Try
            XmlDataTable = DataTableFromXmlString(_text)
        Catch ex As Exception
            Errors = ex
            Return False
        End Try

        If XmlDataTable.Rows.Count > 0 Then
            ' Both versions compare part by part, e.g. "1.10" is older than "2.0", so an update is
            ' reported. Text that is not a version throws here; the method then returns False with
            ' the exception in Errors.
            Try
                ' The server version is taken from the second column of the first row of the
                ' downloaded table.
                Dim ServerVersion As Version = New Version(XmlDataTable.Rows(0).Item(1).ToString)
                Dim LocalVersion As Version = New Version(ApplicationVersion)

                If LocalVersion < ServerVersion Then
                    Return True
                End If
            Catch ex As Exception
                Errors = ex
                Return False
            End Try
            Return False
        End If
        Return False
    End Function
    ''' <summary>
    ''' sprawdza aktualną wersję aplikacji (z serwera)
    ''' </summary>
    ''' <param name="ApplictionName">Nazwa Apllication</param>
    ''' <returns>(string) wersja serwera</returns>
    Public Function CheckAppVersion(ApplictionName As String) As String
        Dim _url As String = urlUpgrades & PrepareAppName(ApplictionName) & ".txt"
        ' This is returned when the download fails; otherwise the raw response body is returned
        ' without trimming or validation.
        Dim _text As String = "0.0.0.0"
        Try
            _text = HttpGet(_url)
        Catch ex As Exception
            _log.dodaj("ERR_DOWNLOAD_DATA:" + ex.Message())
        End Try
        Return _text
    End Function

    Private Function PrepareAppName(ApplicationName As String) As String
        ApplicationName = "_" + ApplicationName
        Return ApplicationName
    End Function

    Private Function StringToBase64(Text As String) As String
        Dim arr As Byte() = System.Text.Encoding.UTF8.GetBytes(Text)
        Return Convert.ToBase64String(arr)
    End Function


    Public Shared Function HttpGet(url As String) As String

        ' These ServicePointManager settings apply to the whole process and stay in force for
        ' every later request.
        System.Net.ServicePointManager.SecurityProtocol = Net.SecurityProtocolType.Tls12
        System.Net.ServicePointManager.Expect100Continue = True


        Dim req As System.Net.HttpWebRequest = System.Net.WebRequest.Create(url)
        ' GetResponse throws on connection errors and on non-success HTTP statuses; the callers in
        ' this class catch that and log it.
        Using resp As System.Net.WebResponse = req.GetResponse()
            Dim stream As System.IO.Stream = resp.GetResponseStream()
            Dim sr As System.IO.StreamReader = New System.IO.StreamReader(stream)
            Dim s As String = sr.ReadToEnd()
            stream.Close()
            Return s
        End Using
    End Function

    Private Function DataTableFromXmlFile(file_patch As string) As DataTable
        Dim result As DataTable = Nothing

        Dim ds As DataSet = New DataSet()

        ds.ReadXml(file_patch)
        ' Only the first table of the file is returned.
        result = ds.Tables(0)
        Return result
    End Function


    Private Function DataTableFromXmlString(xmlString As string) As DataTable

        Dim stringReader As StringReader = New StringReader(xmlString)
        Dim xmlReader As Xml.XmlReader = Xml.XmlReader.Create(stringReader)
        Dim ds As DataSet = New DataSet()
        Dim result As DataTable = New DataTable()

        ' Empty input skips parsing and returns an empty table instead of reading a document with
        ' no root element.
        If xmlString.Length > 0 Then
            ds.ReadXml(xmlReader)
            result = ds.Tables(0)
        End If
        Return result
    End Function
End Class
