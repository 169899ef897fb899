' Appends error and trace entries to the log file named by the LogFilePath setting.
Public Class clsWriteErrorLog

    Private Shared ReadOnly objLogLock As New Object

    ''' <summary>
    ''' Appends one timestamped entry; callers on several threads write whole entries one at a time.
    ''' </summary>
    Public Shared Sub WriteLogFilethrd(ByVal strErrSource As String, ByVal strErrStackTrace As String, ByVal strErrNumber As String, ByVal strErrDesc As String, ByVal strErrVendor As String, ByVal strErrAction As String, ByVal strErrObjectName As String)
        Dim strEntry As String = DateTime.Now.ToString("yyyy-MM-dd HH:mm:ss.fff") & " | " & strErrSource & " | " & strErrNumber & " | " & strErrDesc & " | " & strErrVendor & " | " & strErrAction & " | " & strErrObjectName & Environment.NewLine
        If strErrStackTrace <> "" Then strEntry &= strErrStackTrace & Environment.NewLine
        Dim strLogFile As String = clsStaticParameter.LogFilePath
        SyncLock objLogLock
            Directory.CreateDirectory(Path.GetDirectoryName(strLogFile))
            File.AppendAllText(strLogFile, strEntry)
        End SyncLock
    End Sub

End Class
