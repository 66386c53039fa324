''' <summary>
''' Drives SouthAustraliaNewsDownloader as a caller does, with the provider stand-in serving
''' SA.mp3 from a folder of the test's own.
''' </summary>
Public Class NewsDownloaderTests
    Implements IDisposable
    ''' <summary>
    ''' Each test instance gets its own fresh temporary folder, which Dispose deletes recursively,
    ''' so bulletin, target and log files never carry over between tests.
    ''' </summary>
    Private ReadOnly _Folder As String = Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString())
    ''' <summary>
    ''' A concurrent queue, so handlers raised off the test thread can enqueue while WaitForEvents
    ''' counts on it.
    ''' </summary>
    Private ReadOnly _Events As New Collections.Concurrent.ConcurrentQueue(Of String)
    Private ReadOnly _Downloader As SouthAustraliaNewsDownloader
    ''' <summary>
    ''' The news subfolder is not created here, so a first download must manage to write into a
    ''' folder that does not exist yet.
    ''' </summary>
    Private ReadOnly _TargetPath As String = Path.Combine(_Folder, "news", "SA.mp3")

    Public Sub New()
        Directory.CreateDirectory(Path.Combine(_Folder, "bulletins"))
        ' NewsAPI reads this process-wide variable on every call, so the downloader fetches SA.mp3
        ' from this instance's bulletins folder.
        Environment.SetEnvironmentVariable("DIGITALCOURIER_NEWS_FOLDER", Path.Combine(_Folder, "bulletins"))
        _Downloader = CreateDownloader()
    End Sub

    Private Function CreateDownloader() As SouthAustraliaNewsDownloader
        Dim downloader As New SouthAustraliaNewsDownloader With {.DownloadTargetPath = _TargetPath}
        AddHandler downloader.DownloadStarting, Sub(sender, e) _Events.Enqueue("Starting")
        AddHandler downloader.DownloadSuccess, Sub(sender, e) _Events.Enqueue("Success")
        AddHandler downloader.DownloadError, Sub(sender, e) _Events.Enqueue("Error " & e.ResultType.ToString())
        Return downloader
    End Function

    Private Sub WriteBulletin(ParamArray bytes As Byte())
        File.WriteAllBytes(Path.Combine(_Folder, "bulletins", "SA.mp3"), bytes)
    End Sub

    ''' <summary>
    ''' Pumps messages, so that the timer ticks, until count events have come or the time is up.
    ''' </summary>
    Private Function WaitForEvents(count As Integer, seconds As Double) As String()
        Dim deadline = Date.UtcNow.AddSeconds(seconds)
        ' Stops as soon as count events have arrived in total, not count new ones;
        ' WaitForEvents(4, 10) after two earlier events waits for two more. On timeout it returns
        ' whatever came, so an empty result shows that nothing started.
        Do While _Events.Count < count AndAlso Date.UtcNow < deadline
            ' Pumping lets a message-based timer tick and posted completions run on this thread.
            Application.DoEvents()
            Threading.Thread.Sleep(20)
        Loop
        Return _Events.ToArray()
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        _Downloader.Dispose()
        Directory.Delete(_Folder, True)
    End Sub

    <Fact>
    Public Sub NewScheduleIsTheNextHalfPastTheHourUtcShownInLocalAndEasternTime()
        Dim nextUtc = _Downloader.NextDownloadTimeUtc
        ' South Australia is at UTC+9:30 or +10:30, so its top of the hour is half past a UTC
        ' hour; 14:00 at UTC+9:30 is 04:30 UTC.
        Assert.InRange(nextUtc, Date.UtcNow, Date.UtcNow.AddHours(1))
        Assert.Equal(New TimeSpan(0, 30, 0), New TimeSpan(0, nextUtc.Minute, nextUtc.Second))
        Assert.Equal(nextUtc, _Downloader.NextDownloadTime.ToUniversalTime())
        ' Eastern Australia is UTC+10, or UTC+11 under daylight saving.
        Assert.Contains((_Downloader.NextDownloadTimeAest - nextUtc).TotalHours, {10.0, 11.0})
    End Sub

    <Fact>
    Public Sub ScheduleCallsMoveTheNextDownloadToTheMomentAsked()
        Dim moment As New Date(2027, 1, 15, 9, 0, 0)
        _Downloader.ScheduleDownloadForLocalTime(moment)
        Assert.Equal(moment, _Downloader.NextDownloadTime)
        _Downloader.ScheduleDownloadForUtcTime(moment)
        Assert.Equal(moment, _Downloader.NextDownloadTimeUtc)
        ' Eastern Australia keeps daylight saving (UTC+11) in January but not in July (UTC+10).
        _Downloader.ScheduleDownloadForAestTime(moment)
        ' 09:00 at UTC+11 on 15 January is 22:00 UTC on 14 January.
        Assert.Equal(moment.AddHours(-11), _Downloader.NextDownloadTimeUtc)
        _Downloader.ScheduleDownloadForAestTime(New Date(2027, 7, 15, 9, 0, 0))
        Assert.Equal(New Date(2027, 7, 14, 23, 0, 0), _Downloader.NextDownloadTimeUtc)
        Dim before = Date.UtcNow
        _Downloader.ScheduleDownloadAfterTimeDelay(90)
        ' The bounds take the clock from before and after the call, because the downloader reads
        ' the clock itself.
        Assert.InRange(_Downloader.NextDownloadTimeUtc, before.AddSeconds(90), Date.UtcNow.AddSeconds(90))
        before = Date.UtcNow
        _Downloader.ScheduleDownloadAfterTimeDelay(TimeSpan.FromMinutes(5))
        Assert.InRange(_Downloader.NextDownloadTimeUtc, before.AddMinutes(5), Date.UtcNow.AddMinutes(5))
    End Sub

    <Fact>
    Public Sub ResetGivesTheEarliestBulletinPlusDelayStillAhead()
        ' Reset subtracts the delay from now, finds the next bulletin after that, then adds the
        ' delay back. At 10:10 UTC, now minus 3599 s is 09:10:01, the next bulletin is 09:30, and
        ' the download falls due at 10:29:59.
        _Downloader.DownloadDelaySeconds = 3599
        Dim before = Date.UtcNow
        _Downloader.ResetDownloadTime()
        Dim bulletin = _Downloader.NextDownloadTimeUtc.AddSeconds(-3599)
        Assert.Equal(New TimeSpan(0, 30, 0), New TimeSpan(0, bulletin.Minute, bulletin.Second))
        Assert.InRange(_Downloader.NextDownloadTimeUtc, before, Date.UtcNow.AddHours(1))
    End Sub

    <Fact>
    Public Sub DueDownloadStartsOnTheTimerAndTheScheduleMovesOn()
        WriteBulletin(1, 2, 3)
        _Downloader.Enabled = True
        _Downloader.ScheduleDownloadAfterTimeDelay(2)
        _Downloader.StartMonitoring()
        ' After a success, the schedule moves to the next half past a UTC hour.
        Assert.Equal({"Starting", "Success"}, WaitForEvents(2, 10))
        Assert.Equal(30, _Downloader.NextDownloadTimeUtc.Minute)
        Assert.InRange(_Downloader.NextDownloadTimeUtc, Date.UtcNow, Date.UtcNow.AddHours(1))
    End Sub

    <Fact>
    Public Sub PausedDisposedOrDisabledDownloaderLetsNoDueDownloadStart()
        WriteBulletin(1, 2, 3)
        Dim paused = CreateDownloader()
        Dim disposed = CreateDownloader()
        ' All three are due at once. _Downloader is never enabled, the second is paused after
        ' being enabled, and the third is disposed after being enabled.
        For Each downloader In {_Downloader, paused, disposed}
            downloader.ScheduleDownloadAfterTimeDelay(0)
            downloader.StartMonitoring()
        Next
        paused.Enabled = True
        paused.PauseMonitoring()
        disposed.Enabled = True
        disposed.Dispose()
        ' 2.5 seconds of pumping with no event shows that none of the three started.
        Assert.Empty(WaitForEvents(1, 2.5))
        ' The fixture's Dispose covers only _Downloader.
        paused.Dispose()
    End Sub

    <Fact>
    Public Sub DownloadWritesTheBulletinToTheTargetReplacingTheOldOne()
        ' As in a Windows Forms program, completion waits for the UI thread's message pump.
        Threading.SynchronizationContext.SetSynchronizationContext(New WindowsFormsSynchronizationContext())
        WriteBulletin(1, 2, 3)
        _Downloader.Download()
        ' A second call while the first download is still running throws.
        Assert.Throws(Of InvalidOperationException)(Sub() _Downloader.Download())
        Assert.Equal({"Starting", "Success"}, WaitForEvents(2, 10))
        Assert.Equal(New Byte() {1, 2, 3}, File.ReadAllBytes(_TargetPath))
        Assert.True(_Downloader.LastDownloaded.HasValue)
        WriteBulletin(4, 5)
        _Downloader.Download()
        ' The queue keeps the first two events, so four means this download's pair has arrived.
        WaitForEvents(4, 10)
        Assert.Equal(New Byte() {4, 5}, File.ReadAllBytes(_TargetPath))
    End Sub

    <Fact>
    Public Sub DownloadToABareFileNameWritesItInTheCurrentFolder()
        WriteBulletin(1, 2, 3)
        Dim folder = Environment.CurrentDirectory
        ' The current directory is process-wide, so the Finally block puts it back even if an
        ' assert fails.
        Environment.CurrentDirectory = _Folder
        Try
            _Downloader.DownloadTargetPath = "SA.mp3"
            _Downloader.Download()
            Assert.Equal({"Starting", "Success"}, WaitForEvents(2, 10))
            Assert.Equal(New Byte() {1, 2, 3}, File.ReadAllBytes(Path.Combine(_Folder, "SA.mp3")))
        Finally
            Environment.CurrentDirectory = folder
        End Try
    End Sub

    <Fact>
    Public Sub MissingBulletinIsAFileAccessErrorRetriedIn15SecondsThatKeepsTheOldTarget()
        Directory.CreateDirectory(Path.GetDirectoryName(_TargetPath))
        File.WriteAllBytes(_TargetPath, {9})
        Dim before = Date.UtcNow
        ' No bulletin was written, so NewsAPI's File.OpenRead fails with FileNotFoundException.
        _Downloader.Download()
        Assert.Equal({"Starting", "Error FileAccessError"}, WaitForEvents(2, 10))
        Assert.True(_Downloader.LastError.HasValue)
        Assert.InRange(_Downloader.NextDownloadTimeUtc, before.AddSeconds(15), Date.UtcNow.AddSeconds(15))
        Assert.Equal(New Byte() {9}, File.ReadAllBytes(_TargetPath))
        ' LogErrors defaults to off, so no log file appears.
        Assert.False(File.Exists(_TargetPath & ".log"))
    End Sub

    <Fact>
    Public Sub EmptyTargetPathThrowsBeforeAnythingStarts()
        _Downloader.DownloadTargetPath = ""
        ' xUnit's Assert.Throws matches the exact type, so the call must throw System.Exception
        ' itself.
        Assert.Throws(Of Exception)(Sub() _Downloader.Download())
        Assert.Empty(_Events)
    End Sub

    <Fact>
    Public Sub EachFailureWithLogErrorsAddsAnEntryToTheLogBesideTheTarget()
        _Downloader.LogErrors = True
        ' No bulletin exists, so both downloads fail, and each failure should append one entry.
        _Downloader.Download()
        WaitForEvents(2, 10)
        _Downloader.Download()
        WaitForEvents(4, 10)
        Dim log = File.ReadAllText(_TargetPath & ".log")
        Assert.Equal(2, Text.RegularExpressions.Regex.Matches(log, "File access error").Count)
        ' The provider's FileNotFoundException appears in the logged exception text.
        Assert.Contains("FileNotFoundException", log)
    End Sub
End Class
