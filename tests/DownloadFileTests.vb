''' <summary>
''' Starts fastcgi-mono-server4 and nginx from the repository root for each test instance and kills
''' that process tree on dispose. The test expects the error text for a missing file and for a ..
''' folder. It then downloads a random file written under src/App_Data/t and checks its bytes, its
''' file name and a minimum duration.
''' </summary>
Public Class DownloadFileTests
    Implements IDisposable

    Private ReadOnly Root As String = AppContext.BaseDirectory & "../../../.."
    Private ReadOnly Hosts As Process = Process.Start("bash", {"-c", "cd '" & Root & "'; fastcgi-mono-server4 /socket=tcp:127.0.0.1:9000 /applications=/:src & nginx -c ""$PWD/nginx.conf"""})

    Public Sub Dispose() Implements IDisposable.Dispose
        Hosts.Kill(True)
    End Sub

    ' nginx answers 502 until the FastCGI server is up.
    Private Function Ask(ByVal query As String) As Net.Http.HttpResponseMessage
        For attempt = 1 To 60
            Threading.Thread.Sleep(500)
            Ask = New Net.Http.HttpClient().GetAsync("http://localhost:8080/downloadfile.aspx?" & query).Result
            ' Ask is the return variable, so after 60 answers of 502 the last one is returned.
            If Ask.StatusCode <> 502 Then Exit For
        Next
    End Function

    <Fact>
    Public Sub DownloadsFilesInAppDataOnlyAtCappedSpeed()
        ' These also wait for the hosts.
        For Each query In {"file_folder=t&file_name=none", "file_folder=..&file_name=App.vbproj"}
            Assert.Equal("Downloading Error!", Ask(query).Content.ReadAsStringAsync().Result)
        Next
        Dim data(3100000) As Byte
        Random.Shared.NextBytes(data)
        IO.File.WriteAllBytes(IO.Directory.CreateDirectory(Root & "/src/App_Data/t").FullName & "/big.bin", data)
        Dim clock = Stopwatch.StartNew()
        Dim answer = Ask("file_folder=t&file_name=big.bin")
        ' data holds 3100001 bytes, about 3.03 s at 1024000 a second, so at least 2.72 s must
        ' pass.
        Assert.True(clock.Elapsed.TotalSeconds >= 0.9 * data.Length / 1024000)
        Assert.Equal(data, answer.Content.ReadAsByteArrayAsync().Result)
        Assert.Equal("attachment; filename=big.bin", answer.Content.Headers.ContentDisposition.ToString())
    End Sub
End Class
