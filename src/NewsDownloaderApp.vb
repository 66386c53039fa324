''' <summary>
''' Defines the result codes a download can end with, plus the event args and exception that carry
''' one. NewsDownloader stores failures as a NewsDownloaderException and reports its ResultType
''' through DownloadError.
''' </summary>
Public Enum NewsDownloaderUrlResultType
    Success = 0
    Unknown = 1
    NotAuthorised = 2
    InvalidMacAddress = 3
    InvalidCredentials = 4
    FileAccessError = 5
    APIError = 6
End Enum
Public Class NewsDownloaderEventArgs
    Inherits EventArgs
    Public ReadOnly Property ResultType As NewsDownloaderUrlResultType
    Public Sub New(resultType As NewsDownloaderUrlResultType)
        _ResultType = resultType
    End Sub
End Class
''' <summary>
''' Each constructor sets ResultType, and the two- and three-argument forms also pass the message
''' and inner exception to Exception.
''' </summary>
Public Class NewsDownloaderException
    Inherits Exception
    Public ReadOnly Property ResultType As NewsDownloaderUrlResultType
    Public Sub New(resultType As NewsDownloaderUrlResultType)
        _ResultType = resultType
    End Sub
    Public Sub New(resultType As NewsDownloaderUrlResultType, message As String)
        MyBase.New(message)
        _ResultType = resultType
    End Sub
    Public Sub New(resultType As NewsDownloaderUrlResultType, message As String, innerException As Exception)
        MyBase.New(message, innerException)
        _ResultType = resultType
    End Sub
End Class
