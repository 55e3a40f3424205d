Option Explicit On

''' <summary>
''' 範例: PaintExample.exe 圖片路徑 診斷編號 [圖片編號] [tc|sc|en]
''' </summary>
Public Class frmPaint
    Inherits Form

    Private ReadOnly oPaint As clsPaint
    Private ReadOnly dtImgData As New DataTable '圖檔資料
    Private ReadOnly pbImg As New PictureBox With {.Size = New Size(859, 588), .Top = 64}
    Private ReadOnly bar As New FlowLayoutPanel With {.Dock = DockStyle.Top, .Height = 64}
    Private ReadOnly nudWidth As New NumericUpDown With {.Minimum = 1, .Maximum = 50, .Width = 50}
    Private ReadOnly nudZoom As New NumericUpDown With {.Minimum = 1, .Maximum = 1000, .Value = 100, .Width = 60}
    Private ReadOnly txtName As New TextBox
    Private ReadOnly lblSaved As New Label With {.AutoSize = True}
    Private ReadOnly bLoaded As Boolean

    ''' <summary>
    ''' The form is run only when loadImg succeeded in the constructor; otherwise Main returns
    ''' without showing anything.
    ''' </summary>
    Public Shared Sub Main(ByVal args As String())
        Dim frm As New frmPaint(args)
        If frm.bLoaded Then Application.Run(frm)
    End Sub

    ''' <summary>
    ''' Arguments are image path, consult ID, optional image ID, and language (default tc). args(0)
    ''' and args(1) are indexed without a check, so both are required.
    ''' </summary>
    Public Sub New(ByVal args As String())
        Dim sImgID As String = If(args.Length > 2, args(2), "")
        oPaint = New clsPaint(If(args.Length > 3, args(3), "tc"), 0)
        For Each sColumn As String In {"img_id", "img_name", "img_path", "img_ori_path"}
            dtImgData.Columns.Add(sColumn)
        Next
        ' With an image ID, a row for it is added (name = ID, path = image), and loadImg's last
        ' argument becomes True.
        If sImgID <> "" Then dtImgData.Rows.Add(sImgID, sImgID, args(0), "")
        Dim sModes As String() = {"None", "Pencil", "Line", "Rectangle", "Circle"}
        For i As Integer = 0 To 4
            ' VB lambdas share the For variable, so without this copy every button would set mode
            ' 5, the loop's final value.
            Dim iMode As Integer = i
            AddButton(sModes(i), Sub() oPaint.setDrawMode(iMode))
        Next
        AddButton("Colour", AddressOf PickColor)
        bar.Controls.Add(nudWidth)
        AddHandler nudWidth.ValueChanged, Sub() oPaint.LineWidth = nudWidth.Value
        bar.Controls.Add(nudZoom)
        AddHandler nudZoom.ValueChanged, Sub() oPaint.zoomImg(nudZoom.Value)
        ' Setting nudZoom raises ValueChanged, which calls zoomImg. For a 1000x500 picture in this
        ' 859x588 box, CalRatio gives 86.
        AddButton("Fit", Sub() nudZoom.Value = oPaint.CalRatio())
        AddButton("Undo", Sub() oPaint.undo())
        bar.Controls.Add(txtName)
        AddButton("Save", AddressOf Save)
        bar.Controls.Add(lblSaved)
        Controls.Add(pbImg)
        Controls.Add(bar)
        ' The bar is 64 px docked at top and the box starts at Top = 64, so 588 + 64 = 652.
        ClientSize = New Size(859, 652)
        ' The tests show Dispose deletes the unsaved (EDIT) working copy.
        AddHandler FormClosed, Sub() oPaint.Dispose()
        ' Called last so every handler is already wired.
        bLoaded = oPaint.loadImg(dtImgData, pbImg, args(0), args(1), sImgID, sImgID <> "")
    End Sub

    Private Sub AddButton(ByVal sText As String, ByVal onClick As Action)
        Dim btn As New Button With {.Text = sText, .AutoSize = True}
        AddHandler btn.Click, Sub() onClick()
        bar.Controls.Add(btn)
    End Sub

    Private Sub PickColor()
        Using dlg As New ColorDialog
            If dlg.ShowDialog() = DialogResult.OK Then oPaint.DrawColor = dlg.Color
        End Using
    End Sub

    Private Sub Save()
        If oPaint.saveImg(txtName.Text) Then
            ' The tests show saveImg leaves the saved image's row last, both for a new ID and when
            ' overwriting an existing one.
            Dim row As DataRow = dtImgData.Rows(dtImgData.Rows.Count - 1)
            lblSaved.Text = row("img_id") & "  " & row("img_path")
        End If
    End Sub
End Class
