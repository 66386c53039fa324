''' <summary>
''' Stand-in for the news provider's API, which this project does not hold and cannot reach. It
''' serves a region's current bulletin as the file "region.mp3" in the folder that the environment
''' variable DIGITALCOURIER_NEWS_FOLDER names.
''' </summary>
Public Class NewsAPI
    Public Shared Function GetNewsAudio(region As String) As Stream
        Return File.OpenRead(Path.Combine(Environment.GetEnvironmentVariable("DIGITALCOURIER_NEWS_FOLDER"), region & ".mp3"))
    End Function
End Class
