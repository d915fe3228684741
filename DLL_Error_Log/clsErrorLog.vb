''' <summary>
''' Appends each error it is given to DLL_Error_Log.txt in the program's own folder: the time,
''' the remark, the message and the stack trace.
''' </summary>
Public Class clsErrorLog

    Public Sub errLog(ByVal ex As Exception, ByVal psRemark As String)

        SyncLock GetType(clsErrorLog)
            File.AppendAllText(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "DLL_Error_Log.txt"), Now.ToString("yyyy/MM/dd HH:mm:ss") & " " & psRemark & vbCrLf & ex.ToString & vbCrLf & vbCrLf)
        End SyncLock

    End Sub

End Class
