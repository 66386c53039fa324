''' <summary>
''' Appends dated error entries to the log file beside the download target, "target.log".
''' </summary>
Friend Module NewsLog
    Public Sub LogError(downloadTargetPath As String, ex As NewsDownloaderException)
        LogError(downloadTargetPath, ex.ResultType.ToString(), ex)
    End Sub
    Public Sub LogError(downloadTargetPath As String, message As String, ex As Exception)
        Dim logFilePath As String = downloadTargetPath & ".log"
        ' A first download can fail before the target's folder exists.
        Directory.CreateDirectory(Path.GetDirectoryName(Path.GetFullPath(logFilePath)))
        File.AppendAllText(logFilePath, String.Format("{0:yyyy-MM-dd HH:mm:ss} {1}{2}{3}{2}", Date.Now, message, Environment.NewLine, ex))
    End Sub
End Module
