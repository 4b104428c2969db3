Public Class CLog
    ' Appends one line a message to <appName>.log in the application data folder.
    Public Sub SaveMessage(ByVal appName As String, ByVal functionName As String, ByVal msg As String, ByVal isError As Boolean)
        Dim sFolder As String = YSUtil_GetAppDataFolder()
        System.IO.Directory.CreateDirectory(sFolder)
        System.IO.File.AppendAllText(sFolder + appName + ".log", Now.ToString("yyyy-MM-dd HH:mm:ss") + vbTab + functionName + vbTab + IIf(isError, "ERROR", "") + vbTab + msg + vbCrLf)
    End Sub
End Class
