Option Explicit On

Public Class clsDB
    ''' <summary>
    ''' 執行查詢, 取第一列的欄位值
    ''' </summary>
    ''' <param name="cmd">查詢</param>
    ''' <param name="psColumn">欄位名稱</param>
    ''' <returns>欄位值, 沒有資料或 NULL 時為 ""</returns>
    Public Function sExReader(ByVal cmd As MySqlCommand, ByVal psColumn As String) As String
        ' A fresh connection is opened and closed on every call, with the connection string reread
        ' from Config; the caller's command is pointed at it before running.
        Using conn As New MySqlConnection(sConnection())
            conn.Open()
            cmd.Connection = conn
            Using dr As MySqlDataReader = cmd.ExecuteReader()
                ' Only the first row is read. An empty result and a NULL field both come back as
                ' "".
                If dr.Read() AndAlso Not IsDBNull(dr(psColumn)) Then
                    Return dr(psColumn).ToString.Trim
                End If
                Return ""
            End Using
        End Using
    End Function

    ''' <summary>
    ''' 取連線字串: Config 的 Connection, 與 clsPaint 找同一個 Config
    ''' </summary>
    Private Function sConnection() As String
        Dim ds As New DataSet
        Dim sPath As String = System.Environment.GetFolderPath(Environment.SpecialFolder.MyDocuments) + "\.TCMA\Config"
        ' Falls back to a Config beside the assembly, with "Lib\" cut from its path:
        ' C:\App\Lib\x.dll becomes C:\App\x.dll, giving C:\App\Config.
        Dim sWorkPath As String = Replace(System.Reflection.Assembly.GetExecutingAssembly().Location, "Lib\", "")
        If Not File.Exists(sPath) Then
            sPath = sWorkPath.Substring(0, sWorkPath.LastIndexOf("\")) + "\Config"
        End If
        ds.ReadXml(sPath)
        ' Takes the first table of the XML and its first row named Connection; with no such row
        ' the index throws.
        Return ds.Tables(0).Select("name = 'Connection'")(0).Item("value").ToString.Trim
    End Function
End Class
