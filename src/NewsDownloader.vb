' Runs a check once a second that downloads a news audio file in the background and saves it to
' DownloadTargetPath. A derived class supplies the schedule through DownloadTimeManager, which it
' must create in Initialise, and supplies the audio stream through GetNewsAudioFromAPI. Each
' download passes through Download, then a BackgroundWorker that writes a unique temporary file
' and moves it over the target, then DownloadAsyncCompleted. That last step clears IsBusy, records
' the time and raises DownloadSuccess or DownloadError. Timed downloads happen only after
' StartMonitoring has been called and Enabled is True.
Imports System.IO
Public MustInherit Class NewsDownloader
    Implements IDisposable
    Public Event DownloadStarting(sender As Object, e As EventArgs)
    Public Event DownloadSuccess(sender As Object, e As EventArgs)
    Public Event DownloadError(sender As Object, e As NewsDownloaderEventArgs)
    Public Property DownloadTargetPath As String = Nothing
    ''' <summary>
    ''' Both timestamps are local Date.Now values set only in DownloadAsyncCompleted, and they stay
    ''' Nothing until the first success or failure.
    ''' </summary>
    Public Property LastDownloaded As Date? = Nothing
    Public Property LastError As Date? = Nothing
    Public Property LogErrors As Boolean = False
    Protected MustOverride ReadOnly Property DownloadTimeManager As DownloadTimeManager
    Public ReadOnly Property IsBusy As Boolean
        Get
            Return _IsBusy
        End Get
    End Property
    Private _IsBusy As Boolean = False
    ''' <summary>
    ''' True from construction until StartMonitoring, since the timer is created disabled, and also
    ''' while a tick is starting a download.
    ''' </summary>
    Public ReadOnly Property Paused As Boolean
        Get
            Return Not Me._DownloadTimer.Enabled
        End Get
    End Property
    ''' <summary>
    ''' Returns TimeSpan.Zero when nothing has been downloaded yet, so zero means either never or
    ''' just now.
    ''' </summary>
    Public ReadOnly Property TimeSinceLastDownloaded As TimeSpan
        Get
            If LastDownloaded.HasValue Then
                Return Date.Now - LastDownloaded.Value
            Else
                Return TimeSpan.Zero
            End If
        End Get
    End Property
    Public ReadOnly Property TimeSinceLastError As TimeSpan
        Get
            If LastError.HasValue Then
                Return Date.Now - LastError.Value
            Else
                Return TimeSpan.Zero
            End If
        End Get
    End Property
    Public ReadOnly Property NextDownloadTime As Date
        Get
            Return Me.DownloadTimeManager.NextDownloadTimeLocal
        End Get
    End Property
    Public ReadOnly Property NextDownloadTimeUtc As Date
        Get
            Return Me.DownloadTimeManager.NextDownloadTimeUtc
        End Get
    End Property
    Public ReadOnly Property NextDownloadTimeAest As Date
        Get
            Return Me.DownloadTimeManager.NextDownloadTimeAest
        End Get
    End Property
    Public Property DownloadDelaySeconds As Integer
        Get
            Return Me.DownloadTimeManager.DownloadDelaySeconds
        End Get
        Set(value As Integer)
            Me.DownloadTimeManager.DownloadDelaySeconds = value
        End Set
    End Property
    Private _DownloadTimer As Timer
    ''' <summary>
    ''' All four must hold: the timer is running, no download is in flight, the schedule is due, and
    ''' Enabled is set, which defaults to False.
    ''' </summary>
    Private ReadOnly Property CanDownload As Boolean
        Get
            Return Not Me.Paused AndAlso Not Me.IsBusy AndAlso Me.DownloadTimeManager.NextDownloadIsDue AndAlso Me.Enabled
        End Get
    End Property
    Public Sub New()
        ' Sets the process-wide default proxy to use the current user's network credentials each
        ' time an instance is created.
        Net.WebRequest.DefaultWebProxy.Credentials = System.Net.CredentialCache.DefaultNetworkCredentials
        ' Initialise must create the DownloadTimeManager, because the next line and every schedule
        ' property read it.
        Me.Initialise()
        Me.DownloadTimeManager.ResetToNextDownloadTime()
        Me._DownloadTimer = CreateDownloadTimer()
    End Sub
    Protected MustOverride Sub Initialise()
    Private Function CreateDownloadTimer() As Timer
        Dim timer As New Timer With {.Interval = 1000, .Enabled = False}
        AddHandler timer.Tick, AddressOf DownloadTimer_Tick
        Return timer
    End Function
    Public Sub StartMonitoring()
        Me._DownloadTimer.Start()
    End Sub
    Public Sub PauseMonitoring()
        Me._DownloadTimer.Stop()
    End Sub
    Public Sub ResetDownloadTime()
        Me.DownloadTimeManager.ResetToNextDownloadTime()
    End Sub
    Public Sub ScheduleDownloadForLocalTime(desiredTime As DateTime)
        Me.DownloadTimeManager.NextDownloadTimeLocal = desiredTime
    End Sub
    Public Sub ScheduleDownloadForUtcTime(desiredTime As DateTime)
        Me.DownloadTimeManager.NextDownloadTimeUtc = desiredTime
    End Sub
    Public Sub ScheduleDownloadForAestTime(desiredTime As DateTime)
        Me.DownloadTimeManager.NextDownloadTimeAest = desiredTime
    End Sub
    ''' <summary>
    ''' The delay counts from the manager's TimeNowUtc, not from Date.Now.
    ''' </summary>
    Public Sub ScheduleDownloadAfterTimeDelay(seconds As Integer)
        Me.DownloadTimeManager.NextDownloadTimeUtc = Me.DownloadTimeManager.TimeNowUtc.AddSeconds(seconds)
    End Sub
    Public Sub ScheduleDownloadAfterTimeDelay(delay As TimeSpan)
        Me.DownloadTimeManager.NextDownloadTimeUtc = Me.DownloadTimeManager.TimeNowUtc.Add(delay)
    End Sub
    Public Sub Download()
        ' Checked here so that a missing target fails on the caller's thread instead of inside the
        ' worker.
        If String.IsNullOrEmpty(Me.DownloadTargetPath) Then
            Throw New Exception("The target file to download to has not been specified. ")
        End If
        If Me.IsBusy Then
            Throw New InvalidOperationException("The object is currently busy downloading please wait until finished and try again. ")
        End If
        Me._IsBusy = True
        ' Returns once the worker is queued. The result arrives later through DownloadSuccess or
        ' DownloadError, and IsBusy stays True until then.
        Me.DownloadAsync()
    End Sub
    Private Sub DownloadAsync()
        RaiseEvent DownloadStarting(Me, New EventArgs())
        Dim backgroundWorker As New System.ComponentModel.BackgroundWorker()
        AddHandler backgroundWorker.DoWork, AddressOf DownloadAsyncDoWork
        AddHandler backgroundWorker.RunWorkerCompleted, AddressOf DownloadAsyncCompleted
        backgroundWorker.RunWorkerAsync()
    End Sub
    ''' <summary>
    ''' Failures are not rethrown. Each one becomes a NewsDownloaderException stored in e.Result,
    ''' which DownloadAsyncCompleted reads, and Nothing there means success.
    ''' </summary>
    Private Sub DownloadAsyncDoWork(sender As Object, e As System.ComponentModel.DoWorkEventArgs)
        Dim tempFilePath As String = Nothing
        Try
            tempFilePath = GetTemporaryDownloadFilePath()
            Me.DownloadNewsMP3(tempFilePath)
            ReplaceExistingNewsMP3(Me.DownloadTargetPath, tempFilePath)
        Catch ex As NewsDownloaderException
            If LogErrors Then
                NewsLog.LogError(Me.DownloadTargetPath, ex)
            End If
            e.Result = ex
        Catch ex As IOException
            If LogErrors Then
                NewsLog.LogError(Me.DownloadTargetPath, "File access error", ex)
            End If
            e.Result = New NewsDownloaderException(NewsDownloaderUrlResultType.FileAccessError, "File access error.", ex)
        Catch ex As Exception
            If LogErrors Then
                NewsLog.LogError(Me.DownloadTargetPath, "Unable to update news", ex)
            End If
            e.Result = New NewsDownloaderException(NewsDownloaderUrlResultType.Unknown, "Unable to update news.", ex)
        Finally
            ' A failed attempt leaves no partial temporary file behind.
            If tempFilePath IsNot Nothing Then File.Delete(tempFilePath)
        End Try
    End Sub
    Private Sub DownloadAsyncCompleted(sender As Object, e As System.ComponentModel.RunWorkerCompletedEventArgs)
        ' Cleared before the events are raised so that a handler can start another Download
        ' straight away.
        Me._IsBusy = False
        If e.Result Is Nothing Then
            Me.LastDownloaded = Date.Now
            RaiseEvent DownloadSuccess(Me, New EventArgs())
        ElseIf e.Result.GetType.Equals(GetType(NewsDownloaderException)) Then
            Me.LastError = Date.Now
            Dim ex = CType(e.Result, NewsDownloaderException)
            ' Replaces whatever next download time is set with one 15 seconds from now, so a
            ' failure at 10:00:00 UTC retries at 10:00:15 UTC.
            If ex.ResultType = NewsDownloaderUrlResultType.FileAccessError Then
                ScheduleDownloadAfterTimeDelay(15)
            End If
            RaiseEvent DownloadError(Me, New NewsDownloaderEventArgs(ex.ResultType))
        End If
    End Sub
    Private Sub DownloadNewsMP3(filePath As String)
        ' Opens both streams together and closes both even if the copy fails; FileMode.Create
        ' truncates any file already at that path.
        Using newsStream As Stream = GetNewsAudioFromAPI(), fileStream As New FileStream(filePath, FileMode.Create)
            newsStream.CopyTo(fileStream)
            fileStream.Flush()
        End Using
    End Sub
    Private Shared Function GetTemporaryDownloadFilePath() As String
        ' Temp files go under a folder named after the application's company and title, and the
        ' folder is created on first use.
        Dim tempFolderPath = Path.Combine(Path.GetTempPath(), My.Application.Info.CompanyName, My.Application.Info.Title)
        If Not Directory.Exists(tempFolderPath) Then
            Directory.CreateDirectory(tempFolderPath)
        End If
        Dim tempFilePath As String = Path.Combine(tempFolderPath, String.Format("{0}.mp3", Guid.NewGuid()))
        Do While File.Exists(tempFilePath)
            tempFilePath = Path.Combine(tempFolderPath, String.Format("{0}.mp3", Guid.NewGuid()))
        Loop
        Return tempFilePath
    End Function
    Protected Overridable Function GetNewsAudioFromAPI() As Stream
        Return Nothing
    End Function
    Private Shared Sub ReplaceExistingNewsMP3(finalOutputFile As String, temporaryFile As String)
        If Not Directory.Exists(Path.GetDirectoryName(Path.GetFullPath(finalOutputFile))) Then
            Directory.CreateDirectory(Path.GetDirectoryName(Path.GetFullPath(finalOutputFile)))
        End If
        ' The existing target is deleted first because File.Move throws when the destination
        ' already exists.
        If File.Exists(finalOutputFile) Then
            File.Delete(finalOutputFile)
        End If
        File.Move(temporaryFile, finalOutputFile)
        If File.Exists(temporaryFile) Then
            File.Delete(temporaryFile)
        End If
    End Sub
    Public Property Enabled As Boolean = False
    ''' <summary>
    ''' Runs every second while monitoring. The timer is stopped during the download call, then the
    ''' schedule is reset to the next regular time and the timer restarted. Download only queues the
    ''' work, so IsBusy stops later ticks from starting another download before it finishes.
    ''' </summary>
    Private Sub DownloadTimer_Tick(sender As Object, e As EventArgs)
        If Me.CanDownload Then
            Me.PauseMonitoring()
            Me.Download()
            Me.DownloadTimeManager.ResetToNextDownloadTime()
            Me.StartMonitoring()
        End If
    End Sub
#Region " IDisposable Support "
    Private disposedValue As Boolean
    ''' <summary>
    ''' Standard dispose pattern: the timer is stopped and disposed only when called from Dispose,
    ''' and repeated calls do nothing more.
    ''' </summary>
    Protected Overridable Sub Dispose(ByVal disposing As Boolean)
        If Not Me.disposedValue Then
            If disposing Then
                Me.PauseMonitoring()
                Me._DownloadTimer.Dispose()
            End If
            Me._DownloadTimer = Nothing
        End If
        Me.disposedValue = True
    End Sub
    Public Sub Dispose() Implements IDisposable.Dispose
        Me.Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub

#End Region
End Class
