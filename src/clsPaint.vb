' Lets a user view an image and draw pencil strokes, lines, rectangles and circles on it, keep a
' list of those strokes for undo, zoom, and save the result into a per-consultation folder while
' updating a caller-owned DataTable of image rows. loadImg must run first, because it sets the
' picture box, the bitmaps (bmImg, bmOri) and the Graphics g that every other member uses.
' setDrawMode then wires the mouse handlers: MouseMove previews a shape on screen, and MouseUp
' draws it into g and records it in arrDrawAction. undo rebuilds the picture from bmOri by
' replaying arrDrawAction, and zoomImg rescales the shown picture and rebinds g to it. saveImg or
' Dispose ends a session; both dispose the bitmaps, so loadImg must be called again before any
' further drawing.
Option Explicit On

Imports System.IO
Imports System.Drawing
Imports System.Windows.Forms
Public Class clsPaint
    Private EL As New DLL_Error_Log.clsErrorLog
    ''' <summary>
    ''' Its fetchMaxImgID result is the query that saveImg hands to the database reader when a new
    ''' image ID is needed.
    ''' </summary>
    Private clsSQL As New DLL_SQL.clsSQL
    ''' <summary>
    ''' loadImg overwrites this with the configured folder, so the startup-path value is used only
    ''' if saveImg runs without a prior loadImg.
    ''' </summary>
    Private sImgDir As String = Application.StartupPath() & "\Image" '儲存圖片的資料夾
    ''' <summary>
    ''' Targets the bitmap currently shown in the picture box, not bmImg; MouseUp commits strokes
    ''' here, and zoomImg and undo replace it whenever the shown bitmap changes.
    ''' </summary>
    Private g As Graphics '用於實際儲存的圖片
    ''' <summary>
    ''' Copy taken at load before any stroke; undo rebuilds from it, and saveImg uses its Size to
    ''' scale a zoomed, drawn picture back to the loaded size.
    ''' </summary>
    Private bmOri As Bitmap '原始的圖片
    ''' <summary>
    ''' Loaded with Image.FromFile from the working copy, which keeps that file locked until this
    ''' bitmap is disposed.
    ''' </summary>
    Private bmImg As Bitmap '未儲存的圖片
    Private pbImg As PictureBox = Nothing 'Picture Box
    ''' <summary>
    ''' While True, Dispose deletes the working copy; saveImg resets it to False on every exit.
    ''' </summary>
    Private bEditMode As Boolean = False '是否在作圖狀態
    Private sConsultID As String = "" '診斷編號
    Private sImgID As String = "" '圖片編號
    Private sImgPath As String = "" '欲編輯的圖片原始路徑
    ''' <summary>
    ''' The source path with its extension replaced, e.g. "D:\p\C100-I02.png" becomes
    ''' "D:\p\C100-I02(EDIT).jpg".
    ''' </summary>
    Private sEditImgPath As String = "" '編輯中的圖片路徑
    Private ptMouseDown As Point = New Point() '滑鼠按下時的位置
    ''' <summary>
    ''' Percent of the loaded size, 100 meaning unscaled; each recorded stroke stores the value in
    ''' force when it was drawn.
    ''' </summary>
    Private iZoomValue As Integer = 100 '圖片縮放比例
    Private iLineWidth As Integer = 1 '線條粗度
    Private cDrawColor As Color = Color.Black '畫線顏色
    ''' <summary>
    ''' A mode above 0 that is not 1 to 4 still attaches the mouse handlers and records an undo
    ''' entry on mouse-up, but draws nothing.
    ''' </summary>
    Private iDrawMode As Integer = 0 '繪圖模式 0=Default 1=Pencil 2=Line 3=Rectangle 4=Circle
    ''' <summary>
    ''' Collects the points of the pencil stroke in progress; MouseUp and setDrawMode(1) replace it
    ''' with a fresh path.
    ''' </summary>
    Private path As New System.Drawing.Drawing2D.GraphicsPath
    ''' <summary>
    ''' Holds one boxed strucUndo per completed mouse-up; saveImg checks Count to choose between the
    ''' drawn picture and the untouched bmImg.
    ''' </summary>
    Private arrDrawAction As New ArrayList
    ''' <summary>
    ''' Same object the caller passed to loadImg, so rows that saveImg adds or removes show up in
    ''' the caller's table; rows are added by column position.
    ''' </summary>
    Private dtImgData As DataTable = New DataTable '圖檔資料
    Private msLang As String = "tc" '語系
    Private miGuard As String = "0" 'Guard 設定
    ''' <summary>
    ''' Points are in picture-box coordinates at the stored zoom, which is why undo re-applies that
    ''' zoom before replaying a stroke.
    ''' </summary>
    Private Structure strucUndo '紀錄繪圖軌跡的Struc
        Dim size As Size
        Dim iZoomValue As Integer
        Dim ptMouseDown As Point
        Dim ptMouseUp As Point
        Dim iLineWidth As Integer
        Dim cDrawColor As Color
        Dim iDrawMode As Integer
        Dim path As System.Drawing.Drawing2D.GraphicsPath
    End Structure

    ''' <summary>
    ''' msLang picks the message text ("tc", "sc" or "en"); any other value falls back to the same
    ''' text as "tc".
    ''' </summary>
    Public Sub New(ByVal psLang As String, ByVal piGuard As Integer)
        Me.msLang = psLang
        Me.miGuard = piGuard
    End Sub

    Public Property ImgID() As String
        Get
            Return sImgID
        End Get
        Set(ByVal Value As String)
            sImgID = Value
        End Set
    End Property

    Public Property ImgPath() As String
        Get
            Return sImgPath
        End Get
        Set(ByVal Value As String)
            sImgPath = Value
        End Set
    End Property

    ''' <summary>
    ''' Only stores the value; the picture is rescaled by zoomImg, not by this setter.
    ''' </summary>
    Public Property ZoomValue() As Integer
        Get
            Return iZoomValue
        End Get
        Set(ByVal Value As Integer)
            iZoomValue = Value
        End Set
    End Property

    Public Property LineWidth() As Integer
        Get
            Return iLineWidth
        End Get
        Set(ByVal Value As Integer)
            iLineWidth = Value
        End Set
    End Property

    Public Property DrawColor() As Color
        Get
            Return cDrawColor
        End Get
        Set(ByVal Value As Color)
            cDrawColor = Value
        End Set
    End Property

    Public Property DrawMode() As Integer
        Get
            Return iDrawMode
        End Get
        Set(ByVal Value As Integer)
            iDrawMode = Value
        End Set
    End Property

    ''' <summary>
    ''' Load Image
    ''' </summary>
    ''' <param name="pdtImgData">圖片Data Table</param>
    ''' <param name="pbImg">Picture Box</param>
    ''' <param name="psImgPath">圖片原始路徑</param>
    ''' <param name="psConsultID">診斷編號</param>
    ''' <param name="psImgID">圖片編號</param>
    ''' <param name="pbEditMode">是否為作圖狀態</param>
    ''' <returns>True or False</returns>
    Public Function loadImg(ByRef pdtImgData As DataTable,
                            ByVal pbImg As PictureBox,
                            ByVal psImgPath As String,
                            ByVal psConsultID As String,
                            ByVal psImgID As String,
                            Optional ByVal pbEditMode As Boolean = False) As Boolean
        Dim fs As FileStream = Nothing
        Dim bm As Bitmap = Nothing
        Try
            ' The folder is resolved from the config file on every load; an empty result from
            ' sFilePath leaves just "\Image".
            sImgDir = sFilePath() & "\Image"
            Me.dtImgData = pdtImgData
            Me.pbImg = pbImg
            bEditMode = pbEditMode
            sConsultID = psConsultID
            sImgID = psImgID
            sImgPath = psImgPath
            ' A path with no "." makes LastIndexOf return -1 and Substring throw; the catch then
            ' logs it and returns False.
            sEditImgPath = psImgPath.Substring(0, psImgPath.LastIndexOf(".")) & "(EDIT).jpg"
            If Not File.Exists(sImgPath) Then
                '找不到圖片                    
                Select Case msLang
                    Case "tc"
                        MsgBox("找不到檔案", MsgBoxStyle.Critical, "錯誤")
                    Case "sc"
                        MsgBox("找不到档案", MsgBoxStyle.Critical, "错误")
                    Case "en"
                        MsgBox("File cannot be found", MsgBoxStyle.Critical, "Error")
                    Case Else
                        MsgBox("找不到檔案", MsgBoxStyle.Critical, "錯誤")
                End Select
                Return False
            End If
            '複制原圖並載入圖片
            File.Copy(sImgPath, sEditImgPath, True)
            ' The working copy stays locked from here on, so Dispose and saveImg must dispose
            ' bmImg before deleting or renaming it.
            bmImg = System.Drawing.Image.FromFile(sEditImgPath)
            '根據比例重新決定大小
            If bmImg.Width > Me.pbImg.Width Or bmImg.Height > Me.pbImg.Height Then
                ' Image 大於 Picture Box
                bm = New Bitmap(bmImg, bmImg.Width, bmImg.Height)
                ' Both branches build a same-size copy and reset zoom to 100; fitting to the box
                ' is left to CalRatio plus zoomImg.
                ZoomValue = 100
            Else
                ' Image 小於 Picture Box
                bm = New Bitmap(bmImg, bmImg.Width, bmImg.Height)
                ZoomValue = 100
            End If
            'Define New Graphics
            g = System.Drawing.Graphics.FromImage(bm)
            'Clone Image
            bmOri = bm.Clone
            ' Any exception leaves the fields set so far in place and returns False.
            Me.pbImg.Image = bm
            Return True
        Catch ex As Exception
            EL.errLog(ex, "")
            Return False
        End Try
    End Function

    ''' <summary>
    ''' 根據Picture Box大小自動選擇比例
    ''' </summary>
    ''' <returns>縮放比例</returns>
    Public Function CalRatio() As Integer
        Try
            Dim ratio As Double = 0
            ' The fixed 859 by 588 box is used, not the picture box size. For a 1718x1176 image
            ' both ratios are 0.5, so the zoom becomes 50; for 400x300 the ratios are 2.1475 and
            ' 1.96, and the smaller one gives 196.
            Dim iWidth As Integer = 859
            Dim iHeight As Integer = 588
            If iWidth / bmImg.Width < iHeight / bmImg.Height Then
                ratio = iWidth / bmImg.Width
            Else
                ratio = iHeight / bmImg.Height
            End If
            ' Only sets ZoomValue; the caller must pass it to zoomImg. If bmImg is Nothing, the
            ' exception path returns 100.
            ZoomValue = CInt(ratio * 100)
            Return ZoomValue
        Catch ex As Exception
            EL.errLog(ex, "")
            Return 100
        End Try
    End Function

    ''' <summary>
    ''' 釋放記憶體
    ''' </summary>
    Public Sub Dispose()
        Try
            ' Disposing bmImg before the delete releases the FromFile lock on the working copy; an
            ' exception on any earlier line skips the delete.
            g.Dispose()
            bmImg.Dispose()
            bmOri.Dispose()
            pbImg.Image.Dispose()
            GC.Collect()
            '不儲存圖片時刪掉
            If (sImgID = "" Or bEditMode) AndAlso File.Exists(sEditImgPath) Then
                File.Delete(sEditImgPath)
            End If
        Catch ex As Exception
            EL.errLog(ex, "")
        End Try
    End Sub

    ''' <summary>
    ''' 儲存圖片
    ''' </summary>
    ''' <returns>True or False</returns>
    Public Function saveImg(ByVal ptxtImgName As String) As Boolean
        Dim oDB As New DLL_Connection.clsDB
        Dim sOriFileName As String = ""
        Dim sNewImgID As String = ""
        Dim sFolder As String = ""
        Dim bm As Bitmap = Nothing
        Try
            If Not Directory.Exists(sImgDir) Then
                '沒有Image的資料夾就新增
                Directory.CreateDirectory(sImgDir)
            End If
            ' Reaching the Else below means the folder still could not be found after the create
            ' attempt.
            If Directory.Exists(sImgDir) Then
                '資料夾存在
                sFolder = sImgDir & "\" & sConsultID
                If sImgID = "" Then
                    '沒有圖片ID就新增-因為直接儲存檔案所以先手動增加圖片ID
                    sNewImgID = oDB.sExReader(clsSQL.fetchMaxImgID(sConsultID), "MAXID")
                    ' First image of a consultation: consult ID "C100" gives "C100-I01".
                    If sNewImgID = "" And dtImgData.Rows.Count = 0 Then
                        sNewImgID = sConsultID & "-I01"
                    ElseIf sNewImgID = "" And dtImgData.Rows.Count > 0 Then
                        ' The MAX filter compares img_id as text. The increment keeps everything
                        ' before the last "-", skips one character and adds 1, e.g. "C100-I09"
                        ' becomes "C100-I10"; PadLeft only pads to two digits, so 99 becomes
                        ' "100".
                        sNewImgID = dtImgData.Select("img_id = MAX(img_id)")(0).Item("img_id").ToString.Trim()
                        sNewImgID = sNewImgID.Substring(0, sNewImgID.LastIndexOf("-")) & "-I" & (CInt(sNewImgID.Substring(sNewImgID.LastIndexOf("-") + 2)) + 1).ToString.PadLeft(2, "0")
                    Else
                        If dtImgData.Select("img_id = MAX(img_id)").Length > 0 Then
                            ' Takes whichever of the database ID and the table's largest ID has
                            ' the higher number, e.g. I03 against I05 keeps I05, and the next line
                            ' turns it into I06.
                            If iImgIDNumber(sNewImgID) < iImgIDNumber(dtImgData.Select("img_id = MAX(img_id)")(0).Item("img_id").ToString.Trim()) Then
                                sNewImgID = dtImgData.Select("img_id = MAX(img_id)")(0).Item("img_id").ToString
                            End If
                        End If
                        sNewImgID = sNewImgID.Substring(0, sNewImgID.LastIndexOf("-")) & "-I" & (CInt(sNewImgID.Substring(sNewImgID.LastIndexOf("-") + 2)) + 1).ToString.PadLeft(2, "0")
                    End If
                    If Not Directory.Exists(sFolder) Then
                        '沒有病患的資料夾就新增
                        Directory.CreateDirectory(sFolder)
                    End If
                    '沒有編號的情況=編號+.jpg                        
                    If arrDrawAction.Count > 0 Then
                        ' The strokes are on the picture at the current zoom, so a copy at the
                        ' original size is saved.
                        bm = New Bitmap(pbImg.Image, bmOri.Size)
                        bm.Save(sFolder & "\" & sNewImgID & "(EDIT).jpg", Imaging.ImageFormat.Jpeg)
                        bm.Dispose()
                    Else
                        ' With no strokes, the image as loaded from the working copy is saved at
                        ' its own size.
                        bmImg.Save(sFolder & "\" & sNewImgID & "(EDIT).jpg", Imaging.ImageFormat.Jpeg)
                    End If
                    ' Everything is disposed after saving, so this instance cannot draw again
                    ' without another loadImg.
                    g.Dispose()
                    bmImg.Dispose()
                    bmOri.Dispose()
                    pbImg.Image.Dispose()
                    If File.Exists(sFolder & "\" & sNewImgID & "(EDIT).jpg") Then
                        ' A new row gets three values: ID, name and saved path.
                        dtImgData.Rows.Add(sNewImgID, ptxtImgName, sFolder & "\" & sNewImgID & "(EDIT).jpg")
                        Return True
                    Else
                        Select Case msLang
                            Case "tc"
                                MsgBox("沒有檔案", MsgBoxStyle.Critical, "錯誤")
                            Case "sc"
                                MsgBox("没有档案", MsgBoxStyle.Critical, "错误")
                            Case "en"
                                MsgBox("File cannot be found", MsgBoxStyle.Critical, "Error")
                            Case Else
                                MsgBox("沒有檔案", MsgBoxStyle.Critical, "錯誤")
                        End Select
                        Return False
                    End If
                Else
                    '有圖片ID就update
                    If arrDrawAction.Count > 0 Then
                        bm = New Bitmap(pbImg.Image, bmOri.Size)
                        ' Writes to "(NEW)" first so the current "(EDIT)" file can be removed
                        ' before the rename below.
                        bm.Save(sFolder & "\" & sImgID & "(NEW).jpg", Imaging.ImageFormat.Jpeg)
                        bm.Dispose()
                    Else
                        bmImg.Save(sFolder & "\" & sImgID & "(NEW).jpg", Imaging.ImageFormat.Jpeg)
                    End If
                    g.Dispose()
                    bmImg.Dispose()
                    bmOri.Dispose()
                    pbImg.Image.Dispose()
                    ' The Like-free test is case-sensitive; IDs containing "TEMP" skip archiving.
                    ' Otherwise "C100-I02.jpg" is renamed with a yyyy-MM-dd-HH-mm-ss stamp in
                    ' brackets.
                    If sImgID.LastIndexOf("TEMP") = -1 And File.Exists(sFolder & "\" & sImgID & ".jpg") Then
                        sOriFileName = sFolder & "\" & sImgID & "(" & Now.ToString("yyyy-MM-dd-HH-mm-ss") & ").jpg"
                        File.Move(sFolder & "\" & sImgID & ".jpg", sOriFileName)
                    End If
                    'add 2010-06-02 檢查並刪除另一個Edit檔案ex:如果第一次存檔是case1002-T04，刪除case1002-T04(EDIT)(EDIT).jpg檔案
                    If File.Exists(sFolder & "\" & sImgID & "(EDIT)(EDIT).jpg") Then
                        ' That name arises when loadImg opened "C100-I02(EDIT).jpg", whose working
                        ' copy becomes "C100-I02(EDIT)(EDIT).jpg"; bmImg was disposed above, so
                        ' the lock is gone.
                        File.Delete(sFolder & "\" & sImgID & "(EDIT)(EDIT).jpg")
                    End If
                    If File.Exists(sFolder & "\" & sImgID & "(EDIT).jpg") Then
                        ' File.Move throws if the target exists, so the old edit file must go
                        ' before the rename.
                        File.Delete(sFolder & "\" & sImgID & "(EDIT).jpg")
                    End If
                    If File.Exists(sFolder & "\" & sImgID & "(NEW).jpg") Then
                        File.Move(sFolder & "\" & sImgID & "(NEW).jpg", sFolder & "\" & sImgID & "(EDIT).jpg")
                    End If
                    If File.Exists(sFolder & "\" & sImgID & "(EDIT).jpg") Then
                        '刪掉舊row更新資料 更新資料時為程式自行產生的 Image File Path也隨之增加
                        Dim rows As DataRow() = dtImgData.Select("img_id = '" & sImgID.Replace("'", "''") & "'")
                        If rows.Length > 0 Then
                            If sOriFileName = "" Then
                                ' When nothing was archived on this save, the old row's original
                                ' path is carried over.
                                sOriFileName = rows(0).Item("img_ori_path").ToString()
                            End If
                            dtImgData.Rows.RemoveAt(dtImgData.Rows.IndexOf(rows(0)))
                        End If
                        '更新資料時為程式自行產生的 Image File Path也隨之增加
                        dtImgData.Rows.Add(sImgID, ptxtImgName, sFolder & "\" & sImgID & "(EDIT).jpg", sOriFileName)
                        Return True
                    Else
                        Select Case msLang
                            Case "tc"
                                MsgBox("沒有檔案", MsgBoxStyle.Critical, "錯誤")
                            Case "sc"
                                MsgBox("没有档案", MsgBoxStyle.Critical, "错误")
                            Case "en"
                                MsgBox("File cannot be found", MsgBoxStyle.Critical, "Error")
                            Case Else
                                MsgBox("沒有檔案", MsgBoxStyle.Critical, "錯誤")
                        End Select
                        Return False
                    End If
                End If
            Else
                Select Case msLang
                    Case "tc"
                        MsgBox("請先設定共用資料夾", MsgBoxStyle.Critical, "錯誤")
                    Case "sc"
                        MsgBox("请先设定共用资料夹", MsgBoxStyle.Critical, "错误")
                    Case "en"
                        MsgBox("Please set permissions for Shared Folders", MsgBoxStyle.Critical, "Error")
                    Case Else
                        MsgBox("請先設定共用資料夾", MsgBoxStyle.Critical, "錯誤")
                End Select
                Return False
            End If
        Catch ex As Exception
            EL.errLog(ex, "")
            Return False
        Finally
            ' Runs on every return and exception, so a later Dispose deletes the working copy only
            ' when sImgID is empty.
            bEditMode = False
        End Try
    End Function

    ''' <summary>
    ''' 縮放圖片
    ''' </summary>
    ''' <param name="piZoomValue">縮放的值</param>
    Public Sub zoomImg(ByVal piZoomValue As Integer)
        Dim i As Image = Nothing
        Dim bm As Bitmap = Nothing
        Dim g As Graphics = Nothing
        Try
            ' Sets zoom level.
            iZoomValue = piZoomValue
            ' The shown picture holds the strokes drawn so far, so they are scaled with it.
            i = pbImg.Image
            ' Size comes from bmOri, not the current picture: 800x600 at 50 gives 400x300. The
            ' Double result is rounded to Integer, so 801*50/100 = 400.5 becomes 400. A zoom of 0
            ' makes Bitmap throw; the catch logs it, but iZoomValue has already changed.
            bm = New Bitmap(i, bmOri.Width * piZoomValue / 100, bmOri.Height * piZoomValue / 100)
            g = Graphics.FromImage(bm)
            g.InterpolationMode = System.Drawing.Drawing2D.InterpolationMode.HighQualityBicubic
            g.Dispose()
            pbImg.Image = Nothing
            pbImg.Image = bm
            ' The picture shown before is released, except bmImg, which undo shows while it
            ' replays.
            If i IsNot bmImg Then i.Dispose()

            ' The local g shadows the field, so Me. is needed; rebinding makes the next strokes
            ' land on the rescaled bitmap.
            Me.g.Dispose()
            Me.g = Graphics.FromImage(bm)
        Catch ex As Exception
            EL.errLog(ex, "")
        End Try
    End Sub

    ''' <summary>
    ''' 設定繪圖模式
    ''' </summary>
    ''' <param name="piDrawMode">繪圖模式 0=Default 1=Pencil 2=Line 3=Rectangle 4=Circle</param>
    Public Sub setDrawMode(ByVal piDrawMode As Integer)
        Try
            iDrawMode = piDrawMode
            ' Removing first keeps each handler attached at most once; removing one that is not
            ' attached does nothing, and mode 0 leaves them all off.
            RemoveHandler pbImg.MouseDown, AddressOf PictureBox_MouseDown
            RemoveHandler pbImg.MouseMove, AddressOf PictureBox_MouseMove
            RemoveHandler pbImg.MouseUp, AddressOf PictureBox_MouseUp
            If piDrawMode > 0 Then
                If piDrawMode = 1 Then
                    ' Pencil mode starts a new path so points from an earlier stroke are not
                    ' reused.
                    path = New System.Drawing.Drawing2D.GraphicsPath
                    path.StartFigure()
                End If
                AddHandler pbImg.MouseDown, AddressOf PictureBox_MouseDown
                AddHandler pbImg.MouseMove, AddressOf PictureBox_MouseMove
                AddHandler pbImg.MouseUp, AddressOf PictureBox_MouseUp
            End If
        Catch ex As Exception
            EL.errLog(ex, "")
        End Try
    End Sub

    ''' <summary>
    ''' Undo Action
    ''' </summary>
    Public Sub undo()
        Dim pen As Pen = Nothing
        Dim re As New Rectangle
        Dim iRadius As Integer = 0
        ' These locals shadow the fields, so replaying strokes leaves the user's current colour
        ' and width unchanged.
        Dim cDrawColor As New Color
        Dim iLineWidth As Integer = 1
        ' Saved because each zoomImg call in the loop overwrites the field.
        Dim iZoomValue As Integer = Me.iZoomValue
        Try
            ' With no recorded strokes, undo does nothing.
            If arrDrawAction.Count > 0 Then
                bmImg.Dispose()
                bmImg = bmOri.Clone
                ' The replay draws on a fresh clone, and the first zoomImg call scales from this
                ' bitmap.
                g = Graphics.FromImage(bmImg)
                ' Hidden while the picture is rebuilt through repeated zoom changes.
                pbImg.Visible = False
                pbImg.Image = bmImg
                arrDrawAction.RemoveAt(arrDrawAction.Count - 1)
                For index As Integer = 0 To arrDrawAction.Count - 1 Step 1
                    With arrDrawAction(index)
                        ' The late-bound With reads the boxed structure's fields; zoomImg rebinds
                        ' g, so the stroke is drawn at the scale where its points were recorded.
                        zoomImg(.iZoomValue)
                        cDrawColor = .cDrawColor
                        iLineWidth = .iLineWidth
                        pen = New Pen(cDrawColor, iLineWidth)
                        Select Case .iDrawMode
                            Case 1
                                ' Pencil
                                g.DrawPath(pen, .path)
                            Case 2
                                ' Line
                                g.DrawLine(pen, .ptMouseDown.X, .ptMouseDown.Y, .ptMouseUp.X, .ptMouseUp.Y)
                            Case 3
                                ' Rectangle
                                re = New Rectangle(.ptMouseDown.X, .ptMouseDown.Y, Math.Abs(.ptMouseUp.X - .ptMouseDown.X), Math.Abs(.ptMouseUp.Y - .ptMouseDown.Y))
                                g.DrawRectangle(pen, re)
                            Case 4
                                ' Circle
                                iRadius = Math.Abs(.ptMouseUp.X - .ptMouseDown.X) / 2
                                re = New Rectangle(.ptMouseDown.X, .ptMouseDown.Y, 2 * iRadius, 2 * iRadius)
                                g.DrawEllipse(pen, re)
                        End Select
                    End With
                Next
                pbImg.Visible = True
                ' Restores the zoom in force before undo.
                zoomImg(iZoomValue)
            End If
        Catch ex As Exception
            EL.errLog(ex, "")
        End Try
    End Sub

    ''' <summary>
    '''  滑鼠按下的Event
    ''' </summary>
    ''' <param name="sender">物件本身</param>
    ''' <param name="e">滑鼠事件</param>
    Private Sub PictureBox_MouseDown(ByVal sender As Object, ByVal e As MouseEventArgs)
        ' Only a left press sets the start point; pencil strokes do not use it.
        If e.Button = MouseButtons.Left Then
            ptMouseDown = New Point(e.X, e.Y)
        End If
    End Sub

    ''' <summary>
    ''' 滑鼠移動的Event
    ''' </summary>
    ''' <param name="sender">物件本身</param>
    ''' <param name="e">滑鼠事件</param>
    Private Sub PictureBox_MouseMove(ByVal sender As Object, ByVal e As MouseEventArgs)
        Dim pen As Pen = Nothing
        Dim re As New Rectangle
        Dim iRadius As Integer = 0
        Try
            If e.Button = MouseButtons.Left Then
                Dim pb As PictureBox = CType(sender, PictureBox)
                ' Repainting from the Image erases the previous preview; the preview is drawn on
                ' screen with CreateGraphics, not into the bitmap.
                pb.Invalidate()
                pb.Refresh()
                pen = New Pen(cDrawColor, iLineWidth)
                Dim gr As Graphics = pb.CreateGraphics
                Select Case iDrawMode
                    Case 1
                        '鉛筆
                        path.AddLine(e.X, e.Y, e.X, e.Y)
                        gr.DrawPath(pen, path)
                    Case 2
                        '直線
                        gr.DrawLine(pen, ptMouseDown, New Point(e.X, e.Y))
                    Case 3
                        '長方形
                        re = New Rectangle(ptMouseDown.X, ptMouseDown.Y, Math.Abs(e.X - ptMouseDown.X), Math.Abs(e.Y - ptMouseDown.Y))
                        gr.DrawRectangle(pen, re)
                    Case 4
                        '圓形
                        iRadius = Math.Abs(e.X - ptMouseDown.X) / 2
                        re = New Rectangle(ptMouseDown.X, ptMouseDown.Y, 2 * iRadius, 2 * iRadius)
                        gr.DrawEllipse(pen, re)
                End Select
                gr.Dispose()
                pen.Dispose()
                pb = Nothing
            End If
        Catch ex As Exception
            EL.errLog(ex, "")
        End Try
    End Sub

    ''' <summary>
    '''  放開滑鼠時的Event
    ''' </summary>
    ''' <param name="sender">物件本身</param>
    ''' <param name="e">滑鼠事件</param>
    Private Sub PictureBox_MouseUp(ByVal sender As Object, ByVal e As MouseEventArgs)
        Dim pen As Pen = Nothing
        Dim re As New Rectangle
        Dim iRadius As Integer = 0
        Try
            If e.Button = MouseButtons.Left Then
                pen = New Pen(cDrawColor, iLineWidth)
                ' The stroke is recorded before it is drawn; the size comes from bmImg even when a
                ' zoomed copy is shown.
                Dim undo As New strucUndo
                undo.iZoomValue = iZoomValue
                undo.size = bmImg.Size
                undo.ptMouseDown = ptMouseDown
                undo.ptMouseUp = New Point(e.X, e.Y)
                undo.iLineWidth = iLineWidth
                undo.cDrawColor = cDrawColor
                undo.iDrawMode = iDrawMode
                ' The current path object is stored, and the field is replaced below, so the
                ' recorded path is not extended by later strokes.
                undo.path = IIf(iDrawMode = 1, path, Nothing)
                arrDrawAction.Add(undo)
                Dim pb As PictureBox = CType(sender, PictureBox)
                Select Case iDrawMode
                    Case 1
                        '鉛筆
                        g.DrawPath(pen, path)
                        path = New System.Drawing.Drawing2D.GraphicsPath
                        path.StartFigure()
                    Case 2
                        '直線
                        g.DrawLine(pen, ptMouseDown.X, ptMouseDown.Y, e.X, e.Y)
                    Case 3
                        '長方形
                        re = New Rectangle(ptMouseDown.X, ptMouseDown.Y, Math.Abs(e.X - ptMouseDown.X), Math.Abs(e.Y - ptMouseDown.Y))
                        g.DrawRectangle(pen, re)
                    Case 4
                        '圓形
                        iRadius = Math.Abs(e.X - ptMouseDown.X) / 2
                        re = New Rectangle(ptMouseDown.X, ptMouseDown.Y, 2 * iRadius, 2 * iRadius)
                        g.DrawEllipse(pen, re)
                End Select
                pb.Refresh()
                pen.Dispose()
                pb = Nothing
            End If
        Catch ex As Exception
            EL.errLog(ex, "")
        End Try
    End Sub

    ''' <summary>
    ''' 產生圖片ID的數字部份
    ''' </summary>
    ''' <param name="psImgID">圖片ID</param>
    ''' <returns>圖片ID的數字部份</returns>
    Private Function iImgIDNumber(ByVal psImgID As String) As Integer
        Try
            ' Skips the "-" and one character after it: "C100-I07" gives 7. Text that does not
            ' convert returns 0 after logging.
            Return CType(psImgID.Substring(psImgID.LastIndexOf("-") + 2), Integer)
        Catch ex As Exception
            EL.errLog(ex, "")
            Return 0
        End Try
    End Function

    ''' <summary>
    ''' 取影像檔路徑
    ''' </summary>
    Private Function sFilePath() As String
        Dim ds As New DataSet
        ' A per-user config in Documents is tried first, otherwise "Config" beside the assembly
        ' with every "Lib\" removed: "D:\App\Lib\x.dll" gives "D:\App\Config".
        Dim sFileName As String = System.Environment.GetFolderPath(Environment.SpecialFolder.MyDocuments) + "\.TCMA\Config"
        Dim sWorkPath As String = Replace(System.Reflection.Assembly.GetExecutingAssembly().Location, "Lib\", "")
        Dim sPath As String = ""
        If File.Exists(sFileName) Then
            sPath = sFileName
        Else
            sPath = sWorkPath.Substring(0, sWorkPath.LastIndexOf("\")) + "\Config"
        End If
        Dim sType As String = ""
        Dim sSource As String = ""
        Try
            ' Expects rows with name and value columns in the first table; a missing or unreadable
            ' file throws and returns "".
            ds.ReadXml(sPath)
            If ds.Tables.Count = 0 Then
                Return ""
            End If
            With ds.Tables(0)
                If .Select("name = 'Type'").Length > 0 Then
                    sType = .Select("name = 'Type'")(0).Item("value").ToString.Trim
                Else
                    Return ""
                End If
                If .Select("name = 'Source'").Length > 0 Then
                    sSource = .Select("name = 'Source'")(0).Item("value").ToString.Trim
                    Select Case sType
                        Case "0"
                            ' Type "0" keeps the parent of Source: "D:\Data\db.mdb" gives
                            ' "D:\Data"; a Source with no "\" throws and returns "".
                            sSource = sSource.Substring(0, sSource.LastIndexOf("\"))
                            Return sSource
                        Case "1"
                            ' Type "1" treats Source as a share: "server\share" becomes
                            ' "\\server\share".
                            Return "\\" & sSource
                        Case Else
                            Return ""
                    End Select
                Else
                    Return ""
                End If
            End With
        Catch ex As Exception
            EL.errLog(ex, "")
            Return ""
        End Try
    End Function
End Class
