Option Explicit On

''' <summary>
''' Each test loads a 1000x500 white JPEG through clsPaint on a shown form, with a Config
''' (Type 0) whose image folder lies in a fresh temporary folder.
''' </summary>
Public Class PaintTests
    Implements IDisposable

    Private Const Connection As String = "Server=localhost;Database=tcma;User ID=tcma;Password=tcma"
    Private ReadOnly sConfig As String = Environment.GetFolderPath(Environment.SpecialFolder.MyDocuments) + "\.TCMA\Config"
    Private ReadOnly sConfigRead As String = sConfig.Replace("\", "/")
    Private ReadOnly sSaved As New Dictionary(Of String, Byte())
    Private ReadOnly sDir As String = Path.Combine(Path.GetTempPath(), "paint" & Guid.NewGuid().ToString("N"))
    Private ReadOnly sImgDir As String = sDir & "/data\Image"
    Private ReadOnly sPicture As String = sDir & "/pic.jpg"
    Private ReadOnly frm As New Form With {.Width = 900, .Height = 650}
    Private ReadOnly pb As New DragBox With {.Width = 859, .Height = 588}
    Private ReadOnly dt As New DataTable
    Private ReadOnly paint As New clsPaint("en", 0)

    ''' <summary>A picture box whose mouse events a test can raise.</summary>
    Private Class DragBox
        Inherits PictureBox
        Public Sub Drag(ByVal x1 As Integer, ByVal y1 As Integer, ByVal x2 As Integer, ByVal y2 As Integer)
            OnMouseDown(New MouseEventArgs(MouseButtons.Left, 1, x1, y1, 0))
            OnMouseMove(New MouseEventArgs(MouseButtons.Left, 0, (x1 + x2) \ 2, (y1 + y2) \ 2, 0))
            OnMouseMove(New MouseEventArgs(MouseButtons.Left, 0, x2, y2, 0))
            OnMouseUp(New MouseEventArgs(MouseButtons.Left, 1, x2, y2, 0))
        End Sub
    End Class

    Public Sub New()
        Directory.CreateDirectory(sDir)
        For Each sName As String In {sConfig, sConfigRead}
            If File.Exists(sName) AndAlso Not sSaved.ContainsKey(sName) Then sSaved(sName) = File.ReadAllBytes(sName)
        Next
        Directory.CreateDirectory(Path.GetDirectoryName(sConfigRead))
        Dim sXml As String = "<Config><Setting><name>Type</name><value>0</value></Setting>" &
            "<Setting><name>Source</name><value>" & sDir & "/data\db</value></Setting>" &
            "<Setting><name>Connection</name><value>" & Connection & "</value></Setting></Config>"
        File.WriteAllText(sConfigRead, sXml)
        File.WriteAllText(sConfig, sXml)
        Using bm As New Bitmap(1000, 500)
            Graphics.FromImage(bm).Clear(Color.White)
            bm.Save(sPicture, Imaging.ImageFormat.Jpeg)
        End Using
        For Each sColumn As String In {"img_id", "img_name", "img_path", "img_ori_path"}
            dt.Columns.Add(sColumn)
        Next
        frm.Controls.Add(pb)
        frm.Show()
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        frm.Dispose()
        For Each sName As String In {sConfig, sConfigRead}
            If sSaved.ContainsKey(sName) Then File.WriteAllBytes(sName, sSaved(sName)) Else File.Delete(sName)
        Next
        Directory.Delete(sDir, True)
    End Sub

    Private Function Pixel(ByVal x As Integer, ByVal y As Integer) As Color
        Return CType(pb.Image, Bitmap).GetPixel(x, y)
    End Function

    Private Function IsRed(ByVal x As Integer, ByVal y As Integer) As Boolean
        Return Pixel(x, y).ToArgb = Color.Red.ToArgb
    End Function

    Private Sub Db(ByVal sSQL As String, ByVal sConsultID As String, Optional ByVal sImgID As String = "")
        Using conn As New MySqlConnection(Connection), cmd As New MySqlCommand(sSQL, conn)
            conn.Open()
            cmd.Parameters.AddWithValue("@consult", sConsultID)
            cmd.Parameters.AddWithValue("@img", sImgID)
            cmd.ExecuteNonQuery()
        End Using
    End Sub

    Private Sub LoadLine(ByVal iMode As Integer)
        Assert.True(paint.loadImg(dt, pb, sPicture, "C1", ""))
        paint.setDrawMode(iMode)
        paint.LineWidth = 3
        paint.DrawColor = Color.Red
    End Sub

    <Fact>
    Public Sub LoadImg_ShowsAnEditCopyAtZoom100()
        Assert.True(paint.loadImg(dt, pb, sPicture, "C1", ""))
        Assert.True(File.Exists(sDir & "/pic(EDIT).jpg"))
        Assert.Equal(New Size(1000, 500), pb.Image.Size)
        Assert.Equal(100, paint.ZoomValue)
    End Sub

    <Fact>
    Public Sub LoadImg_MissingFileShowsMessageAndPathWithoutDotIsLogged()
        Dim sLog As String = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Error.log")
        Dim iShown As Integer = 0
        Dim t As New Timer With {.Interval = 300}
        AddHandler t.Tick, Sub()
                               For Each f As Form In Application.OpenForms.Cast(Of Form).ToArray()
                                   If f IsNot frm Then iShown += 1 : f.Close()
                               Next
                           End Sub
        t.Start()
        Assert.False(paint.loadImg(dt, pb, sDir & "/none.jpg", "C1", ""))
        t.Dispose()
        Assert.Equal(1, iShown)
        File.Delete(sLog)
        Assert.False(paint.loadImg(dt, pb, sDir & "/nodot", "C1", ""))
        Assert.Contains("ArgumentOutOfRangeException", File.ReadAllText(sLog))
    End Sub

    <Fact>
    Public Sub CalRatio_FitsThePictureAndLogsWithoutOne()
        Dim sLog As String = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Error.log")
        File.Delete(sLog)
        Assert.Equal(100, paint.CalRatio())
        Assert.Contains("NullReferenceException", File.ReadAllText(sLog))
        Assert.True(paint.loadImg(dt, pb, sPicture, "C1", ""))
        Assert.Equal(86, paint.CalRatio())
    End Sub

    <Fact>
    Public Sub ZoomImg_ScalesFromTheOriginal()
        Assert.True(paint.loadImg(dt, pb, sPicture, "C1", ""))
        paint.zoomImg(50)
        paint.zoomImg(150)
        Assert.Equal(New Size(1500, 750), pb.Image.Size)
    End Sub

    <Theory>
    <InlineData(1, 20, True)>
    <InlineData(2, 20, True)>
    <InlineData(3, 60, True)>
    <InlineData(4, 60, True)>
    <InlineData(0, 20, False)>
    Public Sub Draw_EachToolDrawsItsShapeInColourAndWidth(ByVal iMode As Integer, ByVal y2 As Integer, ByVal bRed As Boolean)
        LoadLine(iMode)
        ' A drag from (20,20) to (80,y2) passes (50,20): on the line, the rectangle's top edge
        ' and the circle's top; (50,40) lies below the line and inside the shapes.
        pb.Drag(20, 20, 80, y2)
        Assert.Equal(bRed, IsRed(50, 20))
        Assert.Equal(bRed, IsRed(50, 21))
        Assert.False(IsRed(50, 40))
    End Sub
End Class
