''' <summary>
''' Keeps a downloader's schedule as one UTC time. A region supplies its bulletin times by
''' overriding GetNextBulletinTimeUtc.
''' </summary>
Public MustInherit Class DownloadTimeManager
    Private Shared ReadOnly AestTimeZone As TimeZoneInfo = FindTimeZone("AUS Eastern Standard Time", "Australia/Sydney")
    Public Property NextDownloadTimeUtc As Date
    ''' <summary>
    ''' How many seconds after a bulletin's time its download falls due.
    ''' </summary>
    Public Property DownloadDelaySeconds As Integer = 0
    Public ReadOnly Property TimeNowUtc As Date
        Get
            Return Date.UtcNow
        End Get
    End Property
    Public Property NextDownloadTimeLocal As Date
        Get
            Return Me.NextDownloadTimeUtc.ToLocalTime()
        End Get
        Set(value As Date)
            Me.NextDownloadTimeUtc = value.ToUniversalTime()
        End Set
    End Property
    Public Property NextDownloadTimeAest As Date
        Get
            Return TimeZoneInfo.ConvertTimeFromUtc(Me.NextDownloadTimeUtc, AestTimeZone)
        End Get
        Set(value As Date)
            Me.NextDownloadTimeUtc = TimeZoneInfo.ConvertTimeToUtc(value, AestTimeZone)
        End Set
    End Property
    Public ReadOnly Property NextDownloadIsDue As Boolean
        Get
            Return Me.TimeNowUtc >= Me.NextDownloadTimeUtc
        End Get
    End Property
    ''' <summary>
    ''' Sets the next download to the earliest bulletin time plus DownloadDelaySeconds that is still
    ''' ahead of now.
    ''' </summary>
    Public Sub ResetToNextDownloadTime()
        Dim delay = TimeSpan.FromSeconds(Me.DownloadDelaySeconds)
        Me.NextDownloadTimeUtc = Me.GetNextBulletinTimeUtc(Me.TimeNowUtc - delay) + delay
    End Sub
    ''' <summary>
    ''' Returns the region's first bulletin time later than afterUtc, in UTC.
    ''' </summary>
    Protected MustOverride Function GetNextBulletinTimeUtc(afterUtc As Date) As Date
    ''' <summary>
    ''' Windows knows time zones only by their Windows ids, Mono on Linux only by their IANA ids.
    ''' </summary>
    Protected Shared Function FindTimeZone(windowsId As String, ianaId As String) As TimeZoneInfo
        Try
            Return TimeZoneInfo.FindSystemTimeZoneById(windowsId)
        Catch ex As TimeZoneNotFoundException
            Return TimeZoneInfo.FindSystemTimeZoneById(ianaId)
        End Try
    End Function
End Class
