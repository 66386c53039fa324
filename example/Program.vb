''' <summary>
''' Downloads South Australia's news bulletin to the path in the first argument whenever it falls
''' due; an optional second argument schedules the first download that many seconds ahead.
''' </summary>
Module Program
    Sub Main(args As String())
        Dim downloader As New SouthAustraliaNewsDownloader With {.DownloadTargetPath = args(0), .LogErrors = True}
        AddHandler downloader.DownloadStarting, Sub(sender, e) Console.WriteLine("{0:T} DownloadStarting", Date.Now)
        AddHandler downloader.DownloadSuccess, Sub(sender, e) Console.WriteLine("{0:T} DownloadSuccess, next download at {1}", Date.Now, downloader.NextDownloadTime)
        AddHandler downloader.DownloadError, Sub(sender, e) Console.WriteLine("{0:T} DownloadError {1}, next download at {2}", Date.Now, e.ResultType, downloader.NextDownloadTime)
        If args.Length > 1 Then
            downloader.ScheduleDownloadAfterTimeDelay(CInt(args(1)))
        End If
        Console.WriteLine("Next download at {0}", downloader.NextDownloadTime)
        downloader.Enabled = True
        downloader.StartMonitoring()
        Application.Run()
    End Sub
End Module
