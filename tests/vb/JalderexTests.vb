Imports System.IO
Imports System.Net
Imports System.Threading
Imports jalderex

Public Class JalderexTests

    <Fact>
    Public Sub FileDownloaderFetchesAFileFromAnHttpServer()
        ' Next(1000) gives 0..999, so the port lies in 18000..18999; the test takes it as free
        ' without checking.
        Dim port As Integer = 18000 + New Random().Next(1000)
        Dim payload(99999) As Byte
        ' A fixed seed gives the same 100000 pseudo-random bytes on every run (payload(99999) has
        ' 100000 elements), so a mismatch points at the download and not at the data.
        Call New Random(7).NextBytes(payload)

        Using listener As New HttpListener()
            listener.Prefixes.Add("http://127.0.0.1:" & port & "/")
            listener.Start()
            ' The server thread answers exactly one request with the whole payload and a matching
            ' Content-Length, whatever path the request names.
            Dim server As New Thread(Sub()
                                         Dim context = listener.GetContext()
                                         context.Response.ContentLength64 = payload.Length
                                         context.Response.OutputStream.Write(payload, 0, payload.Length)
                                         context.Response.Close()
                                     End Sub)
            server.Start()

            Dim target As String = Path.Combine(Path.GetTempPath(), "download-" & port & ".bin")
            Dim result As Integer = 1
            Dim finished As New ManualResetEvent(False)
            Dim downloader As New FileDownloader("http://127.0.0.1:" & port & "/update.msi", target)
            ' The handler stores the result code and releases the bounded wait below. result
            ' starts at 1, so a missing callback cannot pass as success 0.
            AddHandler downloader.Downloaded, Sub(r As Integer)
                                                  result = r
                                                  finished.Set()
                                              End Sub
            downloader.Start()
            Assert.True(finished.WaitOne(20000))
            downloader.Close()

            Assert.Equal(0, result)
            Assert.Equal(CLng(payload.Length), downloader.DownloadedBytes)
            Assert.Equal(payload, File.ReadAllBytes(target))
            File.Delete(target)
        End Using
    End Sub

End Class
