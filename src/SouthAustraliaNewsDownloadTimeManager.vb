''' <summary>
''' South Australia's bulletins are at the top of each hour in South Australian time.
''' </summary>
Public Class SouthAustraliaNewsDownloadTimeManager
    Inherits DownloadTimeManager
    Private Shared ReadOnly SouthAustraliaTimeZone As TimeZoneInfo = FindTimeZone("Cen. Australia Standard Time", "Australia/Adelaide")
    Protected Overrides Function GetNextBulletinTimeUtc(afterUtc As Date) As Date
        Dim offset = SouthAustraliaTimeZone.GetUtcOffset(afterUtc)
        Dim localTime = afterUtc + offset
        Dim topOfHour As New Date(localTime.Year, localTime.Month, localTime.Day, localTime.Hour, 0, 0, DateTimeKind.Utc)
        Return topOfHour.AddHours(1) - offset
    End Function
End Class
