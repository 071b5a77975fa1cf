' Builds and maintains the on-screen watermark layers of the main window. AddWaterMarkItem gives
' each Watermark a unique label name, adds a row to lvWatermarks whose Tag holds the watermark,
' and adds a same-named Label to CanvasPreview. MakeShapeWatermark, MakeQRWatermark or
' MakeWatermark then fills that label, using PositionWatermarks for placement. The list row and
' the canvas label are linked only through LabelName: every later handler finds one from the other
' by that name or by walking up from the row's checkbox. Resizing, refreshing and removal all keep
' the row, the label and the Watermark object in step.
Imports System.ComponentModel
Imports System.Windows.Threading
Imports System
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports System.Windows.Media
Imports System.Windows.Shapes
Partial Public Class MainWindow
    Inherits System.Windows.Window

    ''' <summary>
    ''' Registers a new watermark in both the list and the preview. The row layout is fixed as
    ''' checkbox, icon, then text label, because RefreshWaterMark reads the text label as
    ''' Children(2).
    ''' </summary>
    Public Sub AddWaterMarkItem(ByVal w As Watermark)
        ' WMarkCount only ever grows, so names stay unique even after removals; the third
        ' watermark added is named "WMark3".
        WMarkCount += 1
        w.LabelName = "WMark" & WMarkCount
        Dim cb As System.Windows.Controls.CheckBox
        Dim l As System.Windows.Controls.Label
        Dim mWmarkItem As New System.Windows.Controls.ListViewItem
        mWmarkItem.Tag = w
        Dim newImage As New System.Windows.Controls.Image
        Dim lText As New Label
        Dim sp As New StackPanel
        Dim ImageURI As Uri
        sp.Orientation = Orientation.Horizontal
        If w.Type = WatermarkType.Text Then
            ImageURI = New Uri("/uMark4;component/Images/Normal.png", UriKind.Relative)
            lText.Content = w.Text.Replace(Environment.NewLine, " ")
        ElseIf w.Type = WatermarkType.Shape Then
            ' ShapeCount is raised only for shape watermarks.
            ShapeCount += 1
            ImageURI = New Uri("/uMark4;component/Images/addShape.png", UriKind.Relative)
            lText.Content = "Shape - " & w.ShapeType.ToString
        ElseIf w.Type = WatermarkType.QRCode Then
            ImageURI = New Uri("/uMark4;component/Images/qr_icon.png", UriKind.Relative)
            lText.Content = w.Text.Replace(Environment.NewLine, " ")
        Else
            ImageURI = New Uri("/uMark4;component/Images/image.png", UriKind.Relative)
            lText.Content = IO.Path.GetFileName(w.ImagePath)
        End If
        Dim src As New System.Windows.Media.Imaging.BitmapImage(ImageURI)
        newImage.Source = src
        newImage.Width = 16
        newImage.Height = 16
        lText.Padding = New Thickness(0)
        lText.Margin = New Thickness(4, 0, 0, 0)
        cb = New CheckBox()
        cb.Margin = New Thickness(2)
        ' IsChecked is set before the Checked/Unchecked handlers are attached, so this initial
        ' state does not run them.
        If w.IsEnabled Then
            cb.IsChecked = True
        Else
            cb.IsChecked = False
        End If
        AddHandler cb.Checked, AddressOf WatermarkCheck_Checked
        AddHandler cb.Unchecked, AddressOf WatermarkCheck_UnChecked
        sp.Children.Add(cb)
        sp.Children.Add(newImage)
        sp.Children.Add(lText)
        mWmarkItem.Content = sp
        lvWatermarks.Items.Add(mWmarkItem)
        ' The canvas label is created empty and given the watermark's LabelName. It must be on
        ' CanvasPreview before the Make call below, because those methods look it up with
        ' FindLabel and return early when it is Nothing.
        l = New Label
        l.Name = w.LabelName
        CanvasPreview.Children.Add(l)
        ' Flags the watermark set as changed so it is saved.
        SaveLastWatermark = True  'We want to save this
        If w.Type = WatermarkType.Shape Then
            MakeShapeWatermark(w)
        ElseIf w.Type = WatermarkType.QRCode Then
            MakeQRWatermark(w)
        Else
            MakeWatermark(w)
        End If

    End Sub

    ''' <summary>
    ''' Renders the watermark as a square QR code inside its canvas label. An empty Text clears the
    ''' label's content instead. Any exception is logged rather than raised.
    ''' </summary>
    Private Sub MakeQRWatermark(ByVal w As Watermark)
        Try
            Dim l As System.Windows.Controls.Label = FindLabel(w.LabelName)
            If l Is Nothing Then Exit Sub
            If String.IsNullOrEmpty(w.Text) = False Then
                l.Tag = w
                l.Padding = New Thickness(0)
                Dim qr As New Gma.QrCodeNet.Encoding.Windows.WPF.QrCodeGeoControl
                qr.Text = w.Text
                ' The light modules are drawn in the watermark's ShadowColor; the dark modules are
                ' always black.
                qr.LightBrush = New System.Windows.Media.SolidColorBrush(w.ShadowColor)
                qr.DarkBrush = System.Windows.Media.Brushes.Black
                Dim iWidth As Integer
                ' In percentage mode the side length is a fraction of the window's current size.
                ' For example, ResizeWidth 0.2 with an ActualWidth of 800 gives 160. The result is
                ' converted to a whole number, and the same value is used for both width and
                ' height.
                If w.ResizeFormat = ResizeType.Precentage Then
                    If w.ResizeByWidth Then
                        iWidth = w.ResizeWidth * ActualWidth
                    Else
                        iWidth = w.ResizeHeight * ActualHeight
                    End If
                Else
                    iWidth = w.Width
                End If
                qr.Width = iWidth
                qr.Height = iWidth
                Dim lText As New Label
                l.Content = qr
                ' The label is positioned after its content is set. PositionWatermarks only
                ' changes the label's alignment and margin.
                PositionWatermarks(w)
                l.Cursor = Cursors.SizeAll
                AddHandler l.MouseDown, AddressOf Handle_MouseDown
                AddHandler l.MouseDoubleClick, AddressOf Handle_DoubleClick
                AddHandler l.MouseUp, AddressOf Handle_MouseUp
                AddHandler l.MouseMove, AddressOf Handle_MouseMove
                If w.IsEnabled Then
                    l.Visibility = Windows.Visibility.Visible
                Else
                    l.Visibility = Windows.Visibility.Hidden
                End If
            Else
                l.Content = Nothing
            End If
        Catch ex As Exception
            LogError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' The Watermark is reached by walking up from the checkbox through its StackPanel to the
    ''' ListViewItem whose Tag holds it. This depends on the row structure built in
    ''' AddWaterMarkItem.
    ''' </summary>
    Private Sub WatermarkCheck_Checked(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs)
        'WatermarkCheck_Checked/UnChecked handle the enabling or disabling of the watermark upon check/uncheck.
        Dim chk As CheckBox = CType(sender, CheckBox)
        Dim wmThis As Watermark = CType(CType(CType(chk.Parent, StackPanel).Parent, ListViewItem).Tag, Watermark)
        ' The canvas label is matched by LabelName. Hidden, rather than Collapsed, is used for
        ' disabled watermarks here and in the Make methods.
        Dim lbl As Label = FindLabel(wmThis.LabelName)
        wmThis.IsEnabled = True
        lbl.Visibility = Windows.Visibility.Visible
    End Sub
    ''' <summary>
    ''' Mirror of WatermarkCheck_Checked: it marks the watermark disabled and hides its canvas
    ''' label.
    ''' </summary>
    Private Sub WatermarkCheck_UnChecked(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs)
        'WatermarkCheck_Checked/UnChecked handle the enabling or disabling of the watermark upon check/uncheck.
        Dim chk As CheckBox = CType(sender, CheckBox)
        Dim wmThis As Watermark = CType(CType(CType(chk.Parent, StackPanel).Parent, ListViewItem).Tag, Watermark)
        Dim lbl As Label = FindLabel(wmThis.LabelName)
        wmThis.IsEnabled = False
        lbl.Visibility = Windows.Visibility.Hidden
    End Sub

    ''' <summary>
    ''' Replaces the label's content with a Rectangle, Ellipse or Polygon sized from the watermark.
    ''' The label gets the same size as the shape.
    ''' </summary>
    Private Sub MakeShapeWatermark(ByVal wShape As Watermark)
        Dim l As System.Windows.Controls.Label = FindLabel(wShape.LabelName)
        If l Is Nothing Then Exit Sub

        l.Tag = wShape
        l.Content = ""
        l.Padding = New Thickness(0)
        Dim iWidth As Integer
        Dim iHeight As Integer
        ' Each dimension can independently be a fraction of the window size or a fixed value. For
        ' example, a ResizeWidth of 0.5 on an 800-wide window gives 400 while the height stays at
        ' Height.
        If wShape.ResizeWidthByPercent Then
            iWidth = wShape.ResizeWidth * ActualWidth
        Else
            iWidth = wShape.Width
        End If
        If wShape.ResizeHeightByPercent Then
            iHeight = wShape.ResizeHeight * ActualHeight
        Else
            iHeight = wShape.Height
        End If
        Dim sh As Shape
        If wShape.ShapeType = WatermarkShapeType.Rectangle Then
            sh = New System.Windows.Shapes.Rectangle
        ElseIf wShape.ShapeType = WatermarkShapeType.Ellipse Then
            sh = New System.Windows.Shapes.Ellipse
        Else
            ' Any other shape type becomes a regular polygon with Sides corners, inscribed in the
            ' width by height box.
            sh = New System.Windows.Shapes.Polygon
            Dim pColl As PointCollection = poly(wShape.Sides, iHeight, iWidth)
            CType(sh, Polygon).Points = pColl
        End If
        sh.Height = iHeight
        sh.Width = iWidth
        l.Height = iHeight
        l.Width = iWidth
        ' Fill is either a two-stop gradient from FirstColor to SecondColor or a solid SolidColor.
        ' If GradientType matches none of the cases, br stays Nothing and the shape has no fill.
        If wShape.IsGradient Then
            Dim br As GradientBrush = Nothing
            Select Case wShape.GradientType
                ' Horizontal runs the colours from top to bottom, forming horizontal bands.
                ' Vertical, in the next case, runs them left to right.
                Case WatermarkFill.Horizontal
                    br = New LinearGradientBrush
                    CType(br, LinearGradientBrush).StartPoint = New Point(0.5, 0)
                    CType(br, LinearGradientBrush).EndPoint = New Point(0.5, 1)
                    br.GradientStops.Add(New GradientStop(wShape.FirstColor, 0))
                    br.GradientStops.Add(New GradientStop(wShape.SecondColor, 1))
                Case WatermarkFill.Vertical
                    br = New LinearGradientBrush
                    CType(br, LinearGradientBrush).StartPoint = New Point(0, 0.5)
                    CType(br, LinearGradientBrush).EndPoint = New Point(1, 0.5)
                    br.GradientStops.Add(New GradientStop(wShape.FirstColor, 0))
                    br.GradientStops.Add(New GradientStop(wShape.SecondColor, 1))
                Case WatermarkFill.DiagonalLeft
                    br = New LinearGradientBrush
                    CType(br, LinearGradientBrush).StartPoint = New Point(0, 0)
                    CType(br, LinearGradientBrush).EndPoint = New Point(1, 1)
                    br.GradientStops.Add(New GradientStop(wShape.FirstColor, 0))
                    br.GradientStops.Add(New GradientStop(wShape.SecondColor, 1))
                ' DiagonalRight runs the same diagonal as DiagonalLeft in reverse, so SecondColor
                ' sits at the top-left.
                Case WatermarkFill.DiagonalRight
                    br = New LinearGradientBrush
                    CType(br, LinearGradientBrush).StartPoint = New Point(1, 1)
                    CType(br, LinearGradientBrush).EndPoint = New Point(0, 0)
                    br.GradientStops.Add(New GradientStop(wShape.FirstColor, 0))
                    br.GradientStops.Add(New GradientStop(wShape.SecondColor, 1))
                ' The radial brush uses its default centre, so FirstColor is in the middle and
                ' SecondColor at the edge.
                Case WatermarkFill.Radial
                    br = New RadialGradientBrush
                    br.GradientStops.Add(New GradientStop(wShape.FirstColor, 0))
                    br.GradientStops.Add(New GradientStop(wShape.SecondColor, 1))
            End Select
            sh.Fill = br
        Else
            sh.Fill = New SolidColorBrush(wShape.SolidColor)
        End If
        ' LayoutTransform is used instead of RenderTransform, so the rotated bounds take part in
        ' layout and alignment.
        l.LayoutTransform = New System.Windows.Media.RotateTransform(wShape.Rotation)
        l.Content = sh
        ' Transparency is a percentage turned into opacity; 25 gives 0.75 and 100 makes the shape
        ' invisible.
        l.Opacity = (100 - wShape.Transparency) / 100
        PositionWatermarks(wShape)
        l.Cursor = Cursors.SizeAll
        AddHandler l.MouseDown, AddressOf Handle_MouseDown
        AddHandler l.MouseDoubleClick, AddressOf Handle_DoubleClick
        AddHandler l.MouseUp, AddressOf Handle_MouseUp
        AddHandler l.MouseMove, AddressOf Handle_MouseMove
        If wShape.IsEnabled Then
            l.Visibility = Windows.Visibility.Visible
        Else
            l.Visibility = Windows.Visibility.Hidden
        End If
    End Sub

    ''' <summary>
    ''' Places the label by alignment for the nine preset positions. For Custom it uses a top-left
    ''' offset set through the margin.
    ''' </summary>
    Private Sub PositionWatermarks(ByVal w As Watermark)
        Dim l As System.Windows.Controls.Label = FindLabel(w.LabelName)
        If l Is Nothing Then Exit Sub
        ' These defaults are reset first so that a label moved from Custom to a preset does not
        ' keep its old margin offset.
        l.HorizontalAlignment = HorizontalAlignment.Left
        l.VerticalAlignment = VerticalAlignment.Top
        l.Margin = New Thickness(0, 0, 0, 0)
        Select Case w.Position
            Case WatermarkPosition.Custom
                l.HorizontalAlignment = HorizontalAlignment.Left
                l.VerticalAlignment = VerticalAlignment.Top
                l.Margin = New Thickness(w.CustomPositionLeft, w.CustomPositionTop, 0, 0)
            Case WatermarkPosition.TopLeft
                l.HorizontalAlignment = HorizontalAlignment.Left
                l.VerticalAlignment = VerticalAlignment.Top
            Case WatermarkPosition.TopCenter
                l.HorizontalAlignment = HorizontalAlignment.Center
                l.VerticalAlignment = VerticalAlignment.Top
            Case WatermarkPosition.TopRight
                l.HorizontalAlignment = HorizontalAlignment.Right
                l.VerticalAlignment = VerticalAlignment.Top
            Case WatermarkPosition.MiddleLeft
                l.HorizontalAlignment = HorizontalAlignment.Left
                l.VerticalAlignment = VerticalAlignment.Center
            Case WatermarkPosition.MiddleCenter
                l.HorizontalAlignment = HorizontalAlignment.Center
                l.VerticalAlignment = VerticalAlignment.Center
            Case WatermarkPosition.MiddleRight
                l.HorizontalAlignment = HorizontalAlignment.Right
                l.VerticalAlignment = VerticalAlignment.Center
            Case WatermarkPosition.BottomLeft
                l.HorizontalAlignment = HorizontalAlignment.Left
                l.VerticalAlignment = VerticalAlignment.Bottom
            Case WatermarkPosition.BottomCenter
                l.HorizontalAlignment = HorizontalAlignment.Center
                l.VerticalAlignment = VerticalAlignment.Bottom
            Case WatermarkPosition.BottomRight
                l.HorizontalAlignment = HorizontalAlignment.Right
                l.VerticalAlignment = VerticalAlignment.Bottom
        End Select
    End Sub

    ''' <summary>
    ''' Handles a size change of a watermark label by writing the new size back into its Watermark.
    ''' Tiled watermarks and empty labels are left alone.
    ''' </summary>
    Private Sub WatermarkSizeChanged(ByVal sender As Object, ByVal e As System.Windows.SizeChangedEventArgs)
        Dim wmThis As Watermark
        'Resize a watermark:
        Dim lParent As System.Windows.Controls.Label = CType(sender, Label)
        If lParent.Content Is Nothing Then Exit Sub 'nothing to size
        wmThis = CType(lParent.Tag, Watermark)
        If wmThis.HorizontalTiling = True Or wmThis.VerticalTiling = True Then Exit Sub
        ' For shapes the new size is copied to both the Watermark and the shape. A polygon's
        ' points are recomputed because they are absolute coordinates, not scaled with the shape.
        If wmThis.Type = WatermarkType.Shape Then
            SaveLastWatermark = True
            wmThis.Height = e.NewSize.Height
            wmThis.Width = e.NewSize.Width
            Dim shpThis As System.Windows.Shapes.Shape = CType(lParent.Content, System.Windows.Shapes.Shape)
            shpThis.Height = e.NewSize.Height
            shpThis.Width = e.NewSize.Width
            If wmThis.ShapeType = WatermarkShapeType.Polygon Then
                Dim p As PointCollection = poly(wmThis.Sides, wmThis.Height, wmThis.Width)
                CType(shpThis, System.Windows.Shapes.Polygon).Points = p
            End If
        ElseIf wmThis.Type = WatermarkType.Image Then
            Dim l As Label = CType(lParent.Content, Label)
            If Not (lParent.Height = l.Height) Or Not (lParent.Width = l.Width) Then
                If e.NewSize.Width > 0 And e.NewSize.Height > 0 Then
                    SaveLastWatermark = True
                    ' When a size already exists, the image is switched to percentage resizing and
                    ' the original aspect ratio is kept along the ResizeByWidth axis. For example,
                    ' with a 400x200 original, a new width of 100 gives a height of 50.
                    If wmThis.Height > 0 And wmThis.Width > 0 Then
                        wmThis.ResizeImage = True
                        wmThis.ResizeFormat = uMark4.ResizeType.Precentage
                        Dim scale As Double = originalWidth / originalHeight
                        Dim scaleInvert As Double = originalHeight / originalWidth
                        wmThis.Width = e.NewSize.Width
                        wmThis.Height = ((originalHeight / originalWidth) * e.NewSize.Width)
                        If wmThis.ResizeByWidth = False Then
                            wmThis.Height = e.NewSize.Height
                            wmThis.Width = scale * e.NewSize.Height
                        Else
                            wmThis.Width = e.NewSize.Width
                            wmThis.Height = scaleInvert * e.NewSize.Width
                        End If
                    Else
                        wmThis.Width = e.NewSize.Width
                        wmThis.Height = e.NewSize.Height
                    End If
                    ' The inner and outer labels both take the computed size so they match again
                    ' on the next size change.
                    l.Width = wmThis.Width
                    l.Height = wmThis.Height
                    lParent.Width = wmThis.Width
                    lParent.Height = wmThis.Height
                    ' The stored ResizeWidth becomes a fraction of the window size; a width of 100
                    ' in an 800-wide window stores 0.125.
                    If wmThis.ResizeImage Then
                        Dim newWidthPercent As Double = (wmThis.Width / ActualWidth)
                        Dim newHeightPercent As Double = (wmThis.Height / ActualHeight)
                        If wmThis.ResizeByWidth Then
                            wmThis.ResizeWidth = newWidthPercent
                        Else
                            wmThis.ResizeWidth = newHeightPercent
                        End If
                    End If
                End If
            End If
        End If
        ' A copy of the watermark's state after this resize is kept.
        PreviousWatermark = wmThis.Clone 'Store Previous watermark in case the save is lost.
    End Sub

    ''' <summary>
    ''' Returns nSides points evenly spaced around the ellipse inscribed in a Width by Height box,
    ''' starting at the right-middle point and going clockwise on screen. Coordinates are rounded to
    ''' whole numbers. For example, 4 sides in a 200x100 box give (200,50), (100,100), (0,50),
    ''' (100,0).
    ''' </summary>
    Private Function poly(ByVal nSides As Integer, ByVal Height As Integer, ByVal Width As Integer) As PointCollection
        Dim pc As New PointCollection
        Dim x As Integer
        Dim y As Integer

        Dim horizontal_radius As Integer = Width \ 2
        Dim vertical_radius As Integer = Height \ 2

        ' Make the points.
        ' Make one point for each side.
        Dim theta As Double = 0
        ' nSides must be non-zero. With 0 the division gives infinity and the loop adds no points.
        Dim dtheta As Double = 2 * Math.PI _
            / nSides
        For i As Integer = 0 To nSides - 1
            x = horizontal_radius +
                horizontal_radius *
                Math.Cos(theta)
            y = vertical_radius +
                vertical_radius *
                Math.Sin(theta)
            pc.Add(New Point(x, y))
            theta += dtheta
        Next i
        Return pc
    End Function

    ''' <summary>
    ''' Rebuilds every watermark's visual in list order, dispatching by type just as
    ''' AddWaterMarkItem does.
    ''' </summary>
    Private Sub RefreshWatermarks()
        For Each item As System.Windows.Controls.ListViewItem In lvWatermarks.Items
            Dim w As Watermark = CType(item.Tag, Watermark)
            If w.Type = WatermarkType.Shape Then
                MakeShapeWatermark(w)
            ElseIf w.Type = WatermarkType.QRCode Then
                MakeQRWatermark(w)
            Else
                MakeWatermark(w)
            End If
        Next
    End Sub

    ''' <summary>
    ''' Updates the list text and re-renders every row whose watermark has the same LabelName as w.
    ''' Errors are logged, not raised.
    ''' </summary>
    Public Sub RefreshWaterMark(ByVal w As Watermark)
        Try
            For Each lvItem As System.Windows.Controls.ListViewItem In lvWatermarks.Items
                If CType(lvItem.Tag, Watermark).LabelName = w.LabelName Then
                    Dim sp As StackPanel = CType(lvItem.Content, StackPanel)
                    If w.Type = WatermarkType.Text Then
                        CType(sp.Children(2), Label).Content = w.Text.Replace(Environment.NewLine, " ")
                        MakeWatermark(w)
                    ElseIf w.Type = WatermarkType.Image Then
                        CType(sp.Children(2), Label).Content = IO.Path.GetFileName(w.ImagePath)
                        MakeWatermark(w)
                    ElseIf w.Type = WatermarkType.QRCode Then
                        CType(sp.Children(2), Label).Content = w.Text.Replace(Environment.NewLine, " ")
                        MakeQRWatermark(w)
                    ElseIf w.Type = WatermarkType.Shape Then
                        ' Shape rows keep the text before the first hyphen and swap the shape
                        ' name, so "Shape - Rectangle" becomes "Shape - Ellipse".
                        Dim k As String = CType(sp.Children(2), Label).Content
                        k = k.Split("-"c)(0) & "- " & w.ShapeType.ToString
                        CType(sp.Children(2), Label).Content = k
                        MakeShapeWatermark(w)
                    End If
                End If
            Next
        Catch ex As Exception
            LogError(ex)
        End Try
    End Sub


    ''' <summary>
    ''' Removes the first list row matching w's LabelName, along with its canvas label.
    ''' </summary>
    Public Sub RemoveWaterMark(ByVal w As Watermark)
        Try
            For x As Integer = 0 To lvWatermarks.Items.Count - 1
                If CType(lvWatermarks.Items(x).Tag, Watermark).LabelName = w.LabelName Then
                    lvWatermarks.Items.RemoveAt(x)
                    Dim lbl As Label = FindLabel(w.LabelName)
                    CanvasPreview.Children.Remove(lbl)
                    SaveLastWatermark = True
                    ' Leaving straight after RemoveAt means the loop never continues over indices
                    ' of the shortened collection.
                    Exit Sub
                End If
            Next
        Catch ex As Exception
            LogError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Converts a percentage of a height into a point size, using the screen's horizontal DPI (72
    ''' points per inch). For example, 10 percent of 960 at 96 DPI gives 0.1 * 960 * 72 / 96 = 72.
    ''' On any error it logs and returns 1.
    ''' </summary>
    Private Function GetFontFromHeight(ByVal Height As Double, ByVal Percent As Double) As Integer
        Try
            Dim m As System.Drawing.Graphics = System.Drawing.Graphics.FromHwnd(IntPtr.Zero)
            Dim iFont As Integer = (Percent / 100) * Height * 72 / m.DpiX
            Return iFont
        Catch ex As Exception
            LogError(ex)
            Return 1
        End Try
    End Function

End Class
