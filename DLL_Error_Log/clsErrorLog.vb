Option Explicit On

Public Class clsErrorLog
    ''' <summary>
    ''' 記錄錯誤: 時間, 例外及說明寫入程式資料夾的 Error.log
    ''' </summary>
    ''' <param name="ex">例外</param>
    ''' <param name="psText">說明</param>
    Public Sub errLog(ByVal ex As Exception, ByVal psText As String)
        Dim sLogPath As String = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Error.log")
        File.AppendAllText(sLogPath, Now.ToString("yyyy-MM-dd HH:mm:ss") & " " & ex.ToString() & " " & psText & vbCrLf)
    End Sub
End Class
