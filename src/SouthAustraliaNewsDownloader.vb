' Supplies NewsDownloader with a SouthAustraliaNewsDownloadTimeManager as its schedule, created in
' Initialise during base construction, and fetches the audio by calling GetNewsAudio with the code
' "SA".
Imports System.IO
Public Class SouthAustraliaNewsDownloader
    Inherits NewsDownloader
    Private _TimeMgr As DownloadTimeManager
    Protected Overrides ReadOnly Property DownloadTimeManager As DownloadTimeManager
        Get
            Return Me._TimeMgr
        End Get
    End Property
    Protected Overrides Sub Initialise()
        Me._TimeMgr = New SouthAustraliaNewsDownloadTimeManager()
    End Sub
    Protected Overrides Function GetNewsAudioFromAPI() As Stream
        Return DigitalCourier.NewsAPI.GetNewsAudio("SA")
    End Function
End Class
