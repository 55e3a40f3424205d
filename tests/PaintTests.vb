Option Explicit On

''' <summary>
''' Each test loads a 1000x500 white JPEG through clsPaint on a shown form, with a Config
''' (Type 0) whose image folder lies in a fresh temporary folder.
''' </summary>
Public Class PaintTests
    Implements IDisposable

    ''' <summary>
    ''' Used both in the Config written below and by Db, so clsDB and the tests reach the same
    ''' database.
    ''' </summary>
    Private Const Connection As String = "Server=localhost;Database=tcma;User ID=tcma;Password=tcma"
    Private ReadOnly sConfig As String = Environment.GetFolderPath(Environment.SpecialFolder.MyDocuments) + "\.TCMA\Config"
    ''' <summary>
    ''' The same Config path spelled with forward slashes; both spellings are backed up, written and
    ''' restored.
    ''' </summary>
    Private ReadOnly sConfigRead As String = sConfig.Replace("\", "/")
    ''' <summary>
    ''' Holds any Config bytes found before the test, so Dispose can put them back instead of
    ''' deleting.
    ''' </summary>
    Private ReadOnly dicOldConfig As New Dictionary(Of String, Byte())
    ''' <summary>
    ''' A new folder per instance; xUnit builds a fresh class instance for each test, so tests never
    ''' share files.
    ''' </summary>
    Private ReadOnly sDir As String = Path.Combine(Path.GetTempPath(), "paint" & Guid.NewGuid().ToString("N"))
    ''' <summary>
    ''' The tests expect saved images under Image beside the db folder that Source names.
    ''' </summary>
    Private ReadOnly sImgDir As String = sDir & "/data\Image"
    Private ReadOnly sPicture As String = sDir & "/pic.jpg"
    Private ReadOnly sLog As String = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Error.log")
    Private ReadOnly frm As New Form With {.Width = 900, .Height = 650}
    ''' <summary>
    ''' Same size as frmPaint's box, which is why CalRatio gives 86 for the 1000x500 picture.
    ''' </summary>
    Private ReadOnly pb As New DragBox With {.Width = 859, .Height = 588}
    Private ReadOnly dt As New DataTable
    Private ReadOnly paint As New clsPaint("en", 0)

    ''' <summary>A picture box whose mouse events a test can raise.</summary>
    Private Class DragBox
        Inherits PictureBox
        ''' <summary>
        ''' Presses, moves through the integer midpoint, moves to the end, then releases. For
        ''' (20,20)-(80,20) the midpoint is (50,20), which the pencil tests rely on.
        ''' </summary>
        Public Sub Drag(ByVal x1 As Integer, ByVal y1 As Integer, ByVal x2 As Integer, ByVal y2 As Integer)
            OnMouseDown(New MouseEventArgs(MouseButtons.Left, 1, x1, y1, 0))
            OnMouseMove(New MouseEventArgs(MouseButtons.Left, 0, (x1 + x2) \ 2, (y1 + y2) \ 2, 0))
            OnMouseMove(New MouseEventArgs(MouseButtons.Left, 0, x2, y2, 0))
            OnMouseUp(New MouseEventArgs(MouseButtons.Left, 1, x2, y2, 0))
        End Sub
    End Class

    ''' <summary>
    ''' Old Configs are read before the new XML overwrites them.
    ''' </summary>
    Public Sub New()
        Directory.CreateDirectory(sDir)
        For Each sName As String In {sConfig, sConfigRead}
            If File.Exists(sName) Then dicOldConfig(sName) = File.ReadAllBytes(sName)
        Next
        Directory.CreateDirectory(Path.GetDirectoryName(sConfigRead))
        ' Type 0 with a Source and a Connection; clsDB reads the Connection entry from this file.
        Dim sXml As String = "<Config><Setting><name>Type</name><value>0</value></Setting>" &
            "<Setting><name>Source</name><value>" & sDir & "/data\db</value></Setting>" &
            "<Setting><name>Connection</name><value>" & Connection & "</value></Setting></Config>"
        File.WriteAllText(sConfigRead, sXml)
        File.WriteAllText(sConfig, sXml)
        ' A plain white picture, so any red pixel can only come from drawing.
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

    ''' <summary>
    ''' Restores each Config that existed, deletes those that did not, then removes the temporary
    ''' folder with everything saved in it.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        frm.Dispose()
        For Each sName As String In {sConfig, sConfigRead}
            If dicOldConfig.ContainsKey(sName) Then File.WriteAllBytes(sName, dicOldConfig(sName)) Else File.Delete(sName)
        Next
        Directory.Delete(sDir, True)
    End Sub

    ''' <summary>
    ''' Exact ARGB match on the displayed bitmap, which is not JPEG-compressed.
    ''' </summary>
    Private Function IsRed(ByVal x As Integer, ByVal y As Integer) As Boolean
        Return CType(pb.Image, Bitmap).GetPixel(x, y).ToArgb = Color.Red.ToArgb
    End Function

    Private Sub Db(ByVal sSQL As String, ByVal sConsultID As String, Optional ByVal sImgID As String = "")
        Using conn As New MySqlConnection(Connection), cmd As New MySqlCommand(sSQL, conn)
            conn.Open()
            cmd.Parameters.AddWithValue("@consult", sConsultID)
            cmd.Parameters.AddWithValue("@img", sImgID)
            cmd.ExecuteNonQuery()
        End Using
    End Sub

    Private Sub LoadForDrawing(ByVal iMode As Integer)
        Assert.True(paint.loadImg(dt, pb, sPicture, "C1", ""))
        paint.setDrawMode(iMode)
        ' Width 3 makes strokes cover the row below y = 20 as well, which the drawing tests check.
        paint.LineWidth = 3
        paint.DrawColor = Color.Red
    End Sub

    <Fact>
    Public Sub LoadImg_ShowsAnEditCopyAtZoom100()
        Assert.True(paint.loadImg(dt, pb, sPicture, "C1", ""))
        ' Loading makes a working copy named with (EDIT) beside the source, at full size and zoom
        ' 100.
        Assert.True(File.Exists(sDir & "/pic(EDIT).jpg"))
        Assert.Equal(New Size(1000, 500), pb.Image.Size)
        Assert.Equal(100, paint.ZoomValue)
    End Sub

    <Fact>
    Public Sub LoadImg_MissingFileShowsMessageAndPathWithoutDotIsLogged()
        Dim sShown As String = ""
        ' The timer closes every open form except frm after 300 ms and records its caption, so the
        ' error window cannot block loadImg.
        Dim t As New Timer With {.Interval = 300}
        AddHandler t.Tick, Sub()
                               For Each f As Form In Application.OpenForms.Cast(Of Form).ToArray()
                                   If f IsNot frm Then sShown &= f.Text : f.Close()
                               Next
                           End Sub
        t.Start()
        Assert.False(paint.loadImg(dt, pb, sDir & "/none.jpg", "C1", ""))
        t.Dispose()
        Assert.Equal("Error", sShown)
        ' Deleting first means the log holds only this call's entry.
        File.Delete(sLog)
        Assert.False(paint.loadImg(dt, pb, sDir & "/nodot", "C1", ""))
        Assert.Contains("ArgumentOutOfRangeException", File.ReadAllText(sLog))
    End Sub

    <Fact>
    Public Sub CalRatio_FitsThePictureAndLogsWithoutOne()
        File.Delete(sLog)
        ' Without a loaded picture the test expects 100 and a logged NullReferenceException.
        ' Loaded, 859/1000 = 0.859 against 588/500 = 1.176, and the smaller, 85.9, comes back as
        ' 86.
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
        ' 150 is applied to the original 1000x500, not to the 500x250 from zoom 50.
        Assert.Equal(New Size(1500, 750), pb.Image.Size)
    End Sub

    <Theory>
    <InlineData(1, 20, True)>
    <InlineData(2, 20, True)>
    <InlineData(3, 60, True)>
    <InlineData(4, 60, True)>
    <InlineData(0, 20, False)>
    Public Sub Draw_EachToolDrawsItsShapeInColourAndWidth(ByVal iMode As Integer, ByVal y2 As Integer, ByVal bRed As Boolean)
        LoadForDrawing(iMode)
        ' A drag from (20,20) to (80,y2) passes (50,20): on the line, the rectangle's top edge
        ' and the circle's top; (50,40) lies below the line and inside the shapes.
        pb.Drag(20, 20, 80, y2)
        ' y = 21 is also red because the stroke is 3 wide; mode 0 leaves the picture white.
        Assert.Equal(bRed, IsRed(50, 20))
        Assert.Equal(bRed, IsRed(50, 21))
        Assert.False(IsRed(50, 40))
    End Sub

    <Fact>
    Public Sub Undo_TakesOnlyTheLastStrokeAndStrokesSurviveAZoom()
        LoadForDrawing(2)
        pb.Drag(20, 20, 80, 20)
        pb.Drag(20, 60, 80, 60)
        paint.undo()
        Assert.True(IsRed(50, 20))
        ' Only the second line was undone. The zoom below re-renders from the original, and both
        ' strokes must reappear.
        Assert.False(IsRed(50, 60))
        pb.Drag(20, 60, 80, 60)
        paint.zoomImg(100)
        Assert.True(IsRed(50, 20))
        Assert.True(IsRed(50, 60))
    End Sub

    <Theory>
    <InlineData("", "", "C1-I01")>
    <InlineData("", "C1-I07", "C1-I08")>
    <InlineData("C1-I05", "C1-I03", "C1-I06")>
    <InlineData("C1-I02", "C1-I09", "C1-I10")>
    Public Sub SaveImg_NewIDFromDatabaseAndTable(ByVal sDbID As String, ByVal sTableID As String, ByVal sExpected As String)
        ' Clears C1 rows so earlier runs cannot change the next ID.
        Db("DELETE FROM image_data WHERE consult_id = @consult", "C1")
        If sDbID <> "" Then Db("INSERT INTO image_data (consult_id, img_id) VALUES (@consult, @img)", "C1", sDbID)
        If sTableID <> "" Then dt.Rows.Add(sTableID, "old", "old.jpg", "")
        LoadForDrawing(2)
        pb.Drag(20, 20, 80, 20)
        Assert.True(paint.saveImg("new"))
        Dim sSaved As String = sImgDir & "\C1\" & sExpected & "(EDIT).jpg"
        ' The new ID is one above the larger of the database maximum and the table's IDs: I05 vs
        ' I03 gives I06, and I02 vs I09 gives I10.
        Assert.Equal({sExpected, "new", sSaved}, dt.Rows(dt.Rows.Count - 1).ItemArray.Take(3).Cast(Of String))
        Using bm As New Bitmap(sSaved)
            ' A tolerance is used because JPEG compression shifts the pure red.
            Assert.True(bm.GetPixel(50, 20).R > 200 AndAlso bm.GetPixel(50, 20).G < 80)
        End Using
        paint.Dispose()
        ' After saving, Dispose still removes the working copy of the source.
        Assert.False(File.Exists(sDir & "/pic(EDIT).jpg"))
    End Sub

    <Theory>
    <InlineData("C2-I01", True)>
    <InlineData("C2-TEMP01", False)>
    Public Sub SaveImg_OverAnIDKeepsABackupUnlessTemp(ByVal sImgID As String, ByVal bBackup As Boolean)
        Dim sFolder As String = sImgDir & "\C2\"
        Directory.CreateDirectory(sImgDir & "\C2")
        File.Copy(sPicture, sFolder & sImgID & ".jpg")
        dt.Rows.Add(sImgID, "old", sFolder & sImgID & ".jpg", "earlier.jpg")
        dt.Rows.Add("C2-I09", "other", "other.jpg", "")
        Assert.True(paint.loadImg(dt, pb, sFolder & sImgID & ".jpg", "C2", sImgID, True))
        paint.setDrawMode(2)
        ' Drawn at zoom 50, yet the saved file below keeps the original 1000x500 size.
        paint.zoomImg(50)
        pb.Drag(20, 20, 80, 20)
        Assert.True(paint.saveImg("new"))
        Dim row As DataRow = dt.Rows(1)
        Assert.Equal({sImgID, "new", sFolder & sImgID & "(EDIT).jpg"}, row.ItemArray.Take(3).Cast(Of String))
        Using bm As New Bitmap(sFolder & sImgID & "(EDIT).jpg")
            Assert.Equal(New Size(1000, 500), bm.Size)
        End Using
        ' The existing row is updated and moved last rather than a new one added.
        Assert.Equal(2, dt.Rows.Count)
        ' A normal ID has its original moved to a time-stamped backup recorded in img_ori_path. A
        ' TEMP ID keeps its file and its earlier img_ori_path.
        Assert.Equal(Not bBackup, File.Exists(sFolder & sImgID & ".jpg"))
        If bBackup Then
            Assert.Matches("\(\d{4}-\d\d-\d\d-\d\d-\d\d-\d\d\)\.jpg$", row("img_ori_path"))
            Assert.True(File.Exists(row("img_ori_path")))
        Else
            Assert.Equal("earlier.jpg", row("img_ori_path"))
        End If
        paint.Dispose()
        ' The saved (EDIT) file survives Dispose, unlike an unsaved working copy.
        Assert.True(File.Exists(sFolder & sImgID & "(EDIT).jpg"))
    End Sub

    <Fact>
    Public Sub Dispose_DeletesTheUnsavedWorkingCopy()
        Assert.True(paint.loadImg(dt, pb, sPicture, "C1", "C1-I01", True))
        paint.Dispose()
        Assert.False(File.Exists(sDir & "/pic(EDIT).jpg"))
        ' Dispose removes only the working copy, never the source picture.
        Assert.True(File.Exists(sPicture))
    End Sub
End Class
