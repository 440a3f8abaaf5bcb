Namespace belsania.net.downloader

    ''' <summary>
    ''' Pobieracz plików: downloads every file of Files in turn over HTTP into LocalDirectory, under
    ''' the name taken from its URL. The work runs on a thread of its own, so Start does not block;
    ''' the events come on the thread that called Start (the form's) when it has a
    ''' SynchronizationContext, otherwise on the download thread.
    ''' </summary>
    Public Class FileDownloader

        ''' <summary>
        ''' A file to download, made from its URL.
        ''' </summary>
        Public Class FileInfo

            Public Sub New(url As String)
                Path = url
            End Sub

            ''' <summary>The file's URL.</summary>
            Public ReadOnly Property Path As String

            ''' <summary>The file's name taken from its URL: ".../upgrades/_app.exe" gives "_app.exe".</summary>
            Public ReadOnly Property Name As String
                Get
                    Return IO.Path.GetFileName(New Uri(Path).LocalPath)
                End Get
            End Property
        End Class

        Public Event StateChanged(sender As Object, e As EventArgs)
        Public Event CalculationFileSizesStarted(sender As Object, e As EventArgs)
        Public Event CalculatingFileSize(sender As Object, fileNumber As Integer)
        Public Event ProgressChanged(sender As Object, e As EventArgs)
        Public Event FileDownloadAttempting(sender As Object, e As EventArgs)
        Public Event FileDownloadStarted(sender As Object, e As EventArgs)
        Public Event Completed(sender As Object, e As EventArgs)
        ' Nothing in the program cancels a download: these three are declared for main's handlers.
        Public Event CancelRequested(sender As Object, e As EventArgs)
        Public Event DeletingFilesAfterCancel(sender As Object, e As EventArgs)
        Public Event Canceled(sender As Object, e As EventArgs)

        Public ReadOnly Property Files As New List(Of FileInfo)
        Public Property LocalDirectory As String = String.Empty
        Public Property SupportsProgress As Boolean
        Public Property DeleteCompletedFilesAfterCancel As Boolean
        Public ReadOnly Property IsBusy As Boolean
        Public ReadOnly Property CurrentFile As FileInfo

        Private _context As Threading.SynchronizationContext

        Public Sub New(supportsProgress As Boolean)
            Me.SupportsProgress = supportsProgress
        End Sub

        Public Sub Start()
            If _IsBusy Then Return
            _IsBusy = True
            _context = Threading.SynchronizationContext.Current
            Dim worker As New Threading.Thread(AddressOf Download)
            worker.IsBackground = True
            worker.Start()
        End Sub

        Private Sub Download()
            ' With SupportsProgress the sizes are worked out first, so that ProgressChanged can
            ' follow each whole percent of the total.
            Dim total As Long = 0
            If SupportsProgress Then
                Raise(Sub()
                          RaiseEvent CalculationFileSizesStarted(Me, EventArgs.Empty)
                          RaiseEvent StateChanged(Me, EventArgs.Empty)
                      End Sub)
                For i As Integer = 0 To Files.Count - 1
                    Dim fileNumber As Integer = i + 1
                    Raise(Sub() RaiseEvent CalculatingFileSize(Me, fileNumber))
                    total += FileSize(Files(i))
                Next
            End If

            Dim received As Long = 0
            Dim percent As Long = 0
            For Each file As FileInfo In Files
                Dim attempted As FileInfo = file
                Raise(Sub()
                          _CurrentFile = attempted
                          RaiseEvent FileDownloadAttempting(Me, EventArgs.Empty)
                      End Sub)
                Dim target As String = IO.Path.Combine(LocalDirectory, file.Name)
                Try
                    Using response As System.Net.WebResponse = System.Net.WebRequest.Create(file.Path).GetResponse(),
                          input As IO.Stream = response.GetResponseStream(),
                          output As IO.Stream = IO.File.Create(target)
                        Raise(Sub()
                                  RaiseEvent FileDownloadStarted(Me, EventArgs.Empty)
                                  RaiseEvent StateChanged(Me, EventArgs.Empty)
                              End Sub)
                        Dim buffer(65535) As Byte
                        Dim count As Integer = input.Read(buffer, 0, buffer.Length)
                        While count > 0
                            output.Write(buffer, 0, count)
                            received += count
                            If SupportsProgress AndAlso total > 0 AndAlso received * 100 \ total > percent Then
                                percent = received * 100 \ total
                                Raise(Sub() RaiseEvent ProgressChanged(Me, EventArgs.Empty))
                            End If
                            count = input.Read(buffer, 0, buffer.Length)
                        End While
                    End Using
                Catch ex As Exception
                    ' A file that fails is not left half written; the next file follows.
                    Console.WriteLine("FileDownloaderError:" & file.Path & " " & ex.Message)
                    If IO.File.Exists(target) Then IO.File.Delete(target)
                End Try
            Next

            Raise(Sub()
                      RaiseEvent StateChanged(Me, EventArgs.Empty)
                      RaiseEvent Completed(Me, EventArgs.Empty)
                      _IsBusy = False
                  End Sub)
        End Sub

        Private Function FileSize(file As FileInfo) As Long
            Try
                Dim request As System.Net.WebRequest = System.Net.WebRequest.Create(file.Path)
                request.Method = "HEAD"
                Using response As System.Net.WebResponse = request.GetResponse()
                    Return Math.Max(response.ContentLength, 0)
                End Using
            Catch ex As Exception
                Return 0
            End Try
        End Function

        Private Sub Raise(handler As Action)
            If _context Is Nothing Then
                handler()
            Else
                _context.Post(Sub(state) handler(), Nothing)
            End If
        End Sub
    End Class
End Namespace
