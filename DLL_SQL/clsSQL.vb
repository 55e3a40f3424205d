Option Explicit On

Public Class clsSQL
    ''' <summary>
    ''' 取診斷的最大圖片編號
    ''' </summary>
    ''' <param name="psConsultID">診斷編號</param>
    ''' <returns>查詢 MAXID 的 Command</returns>
    Public Function fetchMaxImgID(ByVal psConsultID As String) As MySqlCommand
        Dim cmd As New MySqlCommand("SELECT MAX(img_id) AS MAXID FROM image_data WHERE consult_id = @consult_id")
        cmd.Parameters.AddWithValue("@consult_id", psConsultID)
        Return cmd
    End Function
End Class
