' Builds the live watermark preview on the main window and handles the window's zoom, watermark
' editing, drag-and-drop and image export. MakeWatermark finds a watermark's preview label through
' FindLabel and fills it from the Watermark settings: text goes through ParseMacros, and images
' become an image brush. It then either wraps that content in a tiling VisualBrush or places the
' label at its position and lets it be dragged. Both paths rely on state held by the window, such
' as imgPreview and its Tag path, CurrentImage, WaterMarkInProgress, FitScreenMode and
' PreviousWatermark. getImageFromControl renders a grid to a bitmap and rescales it through
' CreateResizedImage when the requested size differs, then returns an encoder chosen by file
' extension.
Imports System.IO
Imports System.Text.RegularExpressions
Imports Microsoft.Win32
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports System.Windows.Media
Imports System.Windows.Media.Effects
Imports System.Windows.Media.Imaging
Imports System.Windows.Shapes

Partial Public Class MainWindow
    Inherits System.Windows.Window

#Region "Properties"


#End Region



#Region "WaterMark Processing"

    ''' <summary>
    ''' Rebuilds one preview label from w each time settings change, and writes the computed Width,
    ''' Height and ResizeWidth back into w. Inside the With block, unqualified ActualWidth and
    ''' ActualHeight refer to the window, not the label, so relative font sizes and percentage
    ''' resizing are measured against the window's current size.
    ''' </summary>
    Public Sub MakeWatermark(w As Watermark)
        Dim lbl As Label = FindLabel(w.LabelName)
        Dim actualWeidth As Double
        Dim finalheight As Double
        Dim finalwidth As Double
        Dim newWidth As Double
        Dim bmpSize As Size

        ' A watermark whose label is not found on the canvas is ignored. The Tag keeps the
        ' settings object so the label can be traced back to its Watermark.
        If lbl Is Nothing Then Exit Sub
        lbl.Tag = w
        With lbl
            '==============Make Padding
            .Padding = New Thickness(0)

            '===========Actions For Text Watermarks
            If w.Type = WatermarkType.Text Then

                Dim fntSize As Integer = w.FontSize

                ' A relative font is recomputed from the window's height through
                ' GetFontFromHeight, so the same setting gives a larger font in a taller window.
                If w.IsRelative = True Then
                    fntSize = GetFontFromHeight(ActualHeight, w.FontSize)
                End If

                Dim wTxt As New TextBlock
                ' Macros are expanded against the path held in imgPreview.Tag, so that Tag must be
                ' set before this call, because ToString on Nothing throws.
                wTxt.Text = ParseMacros(w.Text, imgPreview.Tag.ToString)
                wTxt.FontFamily = New FontFamily(w.FontFamily)
                wTxt.Foreground = New SolidColorBrush(w.TextColor)
                wTxt.FontSize = fntSize
                wTxt.TextAlignment = w.TextAlign

                If w.FontBold Then
                    wTxt.FontWeight = FontWeights.Bold
                End If

                If w.FontItalic Then
                    wTxt.FontStyle = FontStyles.Italic
                End If

                If w.FontUnderline Then
                    Dim myUnder As New TextDecoration
                    myUnder.Location = TextDecorationLocation.Underline
                    wTxt.TextDecorations.Add(myUnder)
                End If
                If w.FontStrikethrough Then
                    Dim myUnder As New TextDecoration
                    myUnder.Location = TextDecorationLocation.Strikethrough
                    wTxt.TextDecorations.Add(myUnder)
                End If

                'Add Shadow
                If w.Shadow Then

                    Dim sha As New DropShadowEffect
                    sha.BlurRadius = 2
                    sha.ShadowDepth = 2
                    sha.Color = w.ShadowColor
                    wTxt.Effect = sha
                End If

                ' The text is measured with unlimited space before the rotation is attached, so
                ' bmpSize is the unrotated text size that the tiling maths below rotates by
                ' itself.
                wTxt.Measure(New Size(Double.PositiveInfinity, Double.PositiveInfinity))
                bmpSize = wTxt.DesiredSize
                If w.Rotation > 0 Then wTxt.LayoutTransform = New System.Windows.Media.RotateTransform(w.Rotation)

                ' NaN clears any fixed size left over from an earlier image watermark, so the
                ' label sizes to its text.
                .Width = Double.NaN
                .Height = Double.NaN
                .Content = wTxt

                '=========Image Watermake
            ElseIf File.Exists(w.ImagePath) Then
                'Get the resolution
                Dim imgControl As New Image
                ' This branch is reached only for non-text watermarks whose image file exists. Any
                ' other case leaves the label content unchanged and bmpSize at its default of 0 by
                ' 0.
                Dim bmp As New BitmapImage(New Uri(w.ImagePath))

                ' The GDI+ remap table redraws the file into a bitmap of the decoded pixel size,
                ' turning every pixel whose ARGB equals TransparentColor exactly into fully
                ' transparent black.
                If w.IsTransparent Then
                    Dim iaAttr As New System.Drawing.Imaging.ImageAttributes()
                    Dim bmpOri As System.Drawing.Bitmap
                    Dim myGraph As System.Drawing.Graphics
                    Dim cmp As System.Drawing.Imaging.ColorMap
                    Dim mapList() As System.Drawing.Imaging.ColorMap
                    Dim imgOrigin As System.Drawing.Image
                    Dim imgDest As System.Drawing.Rectangle

                    imgOrigin = System.Drawing.Image.FromFile(w.ImagePath)
                    bmpOri = New System.Drawing.Bitmap(bmp.PixelWidth, bmp.PixelHeight)

                    myGraph = System.Drawing.Graphics.FromImage(bmpOri)

                    cmp = New System.Drawing.Imaging.ColorMap
                    cmp.OldColor = System.Drawing.Color.FromArgb(w.TransparentColor.A, _
                    w.TransparentColor.R, w.TransparentColor.G, w.TransparentColor.B)
                    cmp.NewColor = System.Drawing.Color.FromArgb(0, 0, 0, 0)

                    mapList = New System.Drawing.Imaging.ColorMap() {cmp}

                    iaAttr.SetRemapTable(mapList)

                    imgDest = New System.Drawing.Rectangle(0, 0, bmpOri.Width, bmpOri.Height)

                    myGraph.DrawImage(imgOrigin, imgDest, 0, 0, imgOrigin.Width, imgOrigin.Height, _
                                      System.Drawing.GraphicsUnit.Pixel, iaAttr)

                    Try
                        Using ms As New System.IO.MemoryStream()
                            bmpOri.Save(ms, System.Drawing.Imaging.ImageFormat.Png)
                            Dim bmpImage As New BitmapImage()
                            bmpImage.BeginInit()
                            bmpImage.StreamSource = ms
                            ' OnLoad makes the BitmapImage read the whole stream during EndInit,
                            ' which is what allows the MemoryStream to be disposed at End Using.
                            ' Errors are swallowed, and Finally releases the four GDI+ objects
                            ' either way.
                            bmpImage.CacheOption = BitmapCacheOption.OnLoad
                            bmpImage.EndInit()
                            imgControl.Source = bmpImage
                        End Using
                    Catch ex As Exception
                    Finally
                        bmpOri.Dispose()
                        myGraph.Dispose()
                        iaAttr.Dispose()
                        imgOrigin.Dispose()
                    End Try
                End If

                Dim myLabel As New Label

                ' originalHeight and originalWidth are window fields and are left holding this
                ' image's pixel size.
                originalHeight = bmp.PixelHeight
                originalWidth = bmp.PixelWidth

                If w.ResizeImage = True Then
                    ' In percentage mode ResizeWidth is a fraction of the window. For example,
                    ' 0.25 of an 800-wide window gives Width 200, and a 400x300 image then gets
                    ' Height 0.75 × 200 = 150. When ResizeByWidth is off, the fraction applies to
                    ' the window height instead, and the width follows the same ratio.
                    If w.ResizeFormat = ResizeType.Precentage AndAlso w.ResizeWidth > 0 Then
                        If w.ResizeByWidth = True Then
                            w.Width = w.ResizeWidth * (ActualWidth)
                            w.Height = (originalHeight / originalWidth) * (w.Width)

                        Else
                            w.Height = w.ResizeWidth * (ActualHeight)
                            w.Width = (originalWidth / originalHeight) * (w.Height)
                        End If
                    End If


                    ' A zero Width or Height, meaning not set or not computed, falls back to the
                    ' image's own pixel dimension on each axis separately.
                    If w.Width = 0 Then
                        myLabel.Width = bmp.PixelWidth
                        lbl.Width = bmp.PixelWidth
                    Else
                        myLabel.Width = w.Width
                        lbl.Width = w.Width
                    End If

                    If w.Height = 0 Then
                        myLabel.Height = bmp.PixelHeight
                        lbl.Height = bmp.PixelHeight
                    Else
                        myLabel.Height = w.Height
                        lbl.Height = w.Height
                    End If

                Else


                    myLabel.Height = bmp.PixelHeight
                    myLabel.Width = bmp.PixelWidth

                    lbl.Height = bmp.PixelHeight
                    lbl.Width = bmp.PixelWidth
                    ' Without resizing, the label takes the native pixel size and ResizeWidth
                    ' records that size as a fraction of the window. For example, 400 / 800 gives
                    ' 0.5, so switching resizing on later starts from the current size.
                    w.ResizeWidth = (bmp.PixelWidth / (ActualWidth))
                End If

                ' The rotation sits on the outer label for a positioned image. The tiling branch
                ' moves it to the inner label.
                lbl.LayoutTransform = New System.Windows.Media.RotateTransform(w.Rotation)

                ' The drawn picture comes from bmp, the file as decoded. The inner label's Width
                ' and Height set the size it is stretched to.
                Dim impBrush As New ImageBrush(bmp)
                myLabel.Background = impBrush
                lbl.Content = myLabel
                ' bmpSize is the unrotated image size that feeds the tiling calculation.
                bmpSize = New Size(myLabel.Width, myLabel.Height)
            End If

        End With
        '=================
        lbl.Opacity = ((100 - w.Transparency) / 100)
        ' Opacity comes from Transparency on a 0–100 scale, so 25 gives 0.75. The padding margin
        ' set here is replaced only for the Custom position further down.
        lbl.Margin = New Thickness(w.PaddingLeft, w.PaddingTop, w.PaddingRight, w.PaddingBottom)

        '==================If Tiling is selected or custom position=================
        If Not ((w.HorizontalTiling = False) And (w.VerticalTiling = False)) Then

            ' The tiling branch runs when either direction tiles. For images the rotation moves to
            ' the inner label, because that label becomes the brush visual and must carry its own
            ' rotation, while the outer label stays upright to fill the picture.
            If w.Type = WatermarkType.Image Then
                lbl.LayoutTransform = New System.Windows.Media.RotateTransform(0)
                CType(lbl.Content, Label).LayoutTransform = New System.Windows.Media.RotateTransform(w.Rotation)
            End If

            '=====Calculate New Size of content
            If w.Rotation > 90 Then 'Reset angle to avoid overflow

                ' Rotations above 90 are folded into 0–90 so that sin and cos stay non-negative.
                ' The quadrant is restored by the swap below, and exactly 90 keeps its value.
                actualWeidth = w.Rotation Mod 90
            Else
                actualWeidth = w.Rotation
            End If

            ' finalheight actually holds the horizontal extent of the rotated content and
            ' finalwidth the vertical one. For example, 100x40 at 30° gives round(0.866×100 +
            ' 0.5×40) = 107 across and round(0.866×40 + 0.5×100) = 85 down.
            finalheight = Math.Round((Math.Cos(DegToRad(actualWeidth)) * bmpSize.Width) + (Math.Sin(DegToRad(actualWeidth)) * bmpSize.Height))
            finalwidth = Math.Round((Math.Cos(DegToRad(actualWeidth)) * bmpSize.Height + (Math.Sin(DegToRad(actualWeidth)) * bmpSize.Width)))

            ' In the second and fourth quadrants the folded angle describes the box turned by 90°,
            ' so the extents swap. For example, 120° folds to 30°, and the swap gives 0.5×W +
            ' 0.866×H across, which matches |cos 120°|·W + |sin 120°|·H.
            If (w.Rotation >= 91 And w.Rotation <= 179) _
          Or (w.Rotation >= 270 And w.Rotation <= 359) Then
                Dim minValue As Integer = finalheight
                finalheight = finalwidth
                finalwidth = minValue
            End If

            '=========Create New Rectangle with Visual Brush
            Dim myRec As New Rectangle()

            ' The tiled layer covers the whole preview, and also the photo border when the effect
            ' applies watermarks onto it.
            If PhotoEffect.ApplyWatermarkOnBorder Then
                myRec.Height = imgPreview.Height + PhotoEffect.TopBorderThickness + PhotoEffect.BottomBorderThickness
                myRec.Width = imgPreview.Width + PhotoEffect.LeftBorderThickness + PhotoEffect.RightBorderThickness
            Else
                myRec.Height = imgPreview.Height
                myRec.Width = imgPreview.Width
            End If

            Dim myVisui As New VisualBrush()

            ' Viewbox and Viewport are the same absolute rectangle, so each tile shows one
            ' unscaled cell and the brush repeats that cell across the fill.
            myVisui.TileMode = TileMode.Tile

            myVisui.ViewboxUnits = BrushMappingMode.Absolute
            myVisui.ViewportUnits = BrushMappingMode.Absolute

            ' Along a tiled axis a cell is the rotated extent plus spacing, for example 107 + 20
            ' gives 127-pixel columns. Along an untiled axis the cell spans the whole rectangle,
            ' so only one copy appears in that direction.
            If Not w.HorizontalTiling = True Then
                If PhotoEffect.ApplyWatermarkOnBorder Then
                    newWidth = imgPreview.Width + PhotoEffect.LeftBorderThickness + PhotoEffect.RightBorderThickness
                Else
                    newWidth = imgPreview.Width
                End If
            Else
                newWidth = finalheight + w.HorizontalSpacing
            End If
            Dim newHeight As Double
            If w.VerticalTiling = True Then
                newHeight = finalwidth + w.VerticalSpacing
            Else
                If PhotoEffect.ApplyWatermarkOnBorder Then
                    newHeight = imgPreview.Height + PhotoEffect.TopBorderThickness + PhotoEffect.BottomBorderThickness
                Else
                    newHeight = imgPreview.Height
                End If
            End If

            myVisui.Viewbox = New Rect(0, 0, newWidth, newHeight)
            myVisui.Viewport = New Rect(0, 0, newWidth, newHeight)

            ' lbl.Content must be read into the brush before it is replaced by the rectangle, or
            ' the brush would have nothing to draw.
            myVisui.Visual = lbl.Content
            myRec.Fill = myVisui
            lbl.Content = myRec

            lbl.Width = myRec.Width
            lbl.Height = myRec.Height

            lbl.Cursor = Cursors.Arrow

            ' A tiled layer fills the picture, so its resize adorner and drag handlers are
            ' removed. The double-click handler is attached again at the end of the method.
            RemoveAdorners() 'Remove Resize Adorner
            RemoveHandler lbl.MouseDown, AddressOf Handle_MouseDown
            RemoveHandler lbl.MouseUp, AddressOf Handle_MouseUp
            RemoveHandler lbl.MouseMove, AddressOf Handle_MouseMove
            RemoveHandler lbl.MouseDoubleClick, AddressOf Handle_DoubleClick

        Else

            ' Outside "Free" mode a positioned watermark can be dragged with the mouse handlers.
            If Not Main.Mode = "Free" Then

                With lbl
                    .Cursor = Cursors.SizeAll
                    AddHandler lbl.MouseDown, AddressOf Handle_MouseDown
                    AddHandler lbl.MouseUp, AddressOf Handle_MouseUp
                    AddHandler lbl.MouseMove, AddressOf Handle_MouseMove
                End With

            End If

            ' Custom pins the label's top-left corner through its margin and replaces the padding
            ' margin. Every other position sets only the alignments and keeps the padding margin
            ' set above.
            If w.Position = WatermarkPosition.Custom Then
                With lbl
                    .HorizontalAlignment = Windows.HorizontalAlignment.Left
                    .VerticalAlignment = Windows.VerticalAlignment.Top
                    .Margin = New Thickness(w.CustomPositionLeft, w.CustomPositionTop, 0, 0)
                End With
            ElseIf w.Position = WatermarkPosition.TopLeft Then
                With lbl
                    .HorizontalAlignment = Windows.HorizontalAlignment.Left
                    .VerticalAlignment = Windows.VerticalAlignment.Top
                End With


            ElseIf w.Position = WatermarkPosition.TopCenter Then
                With lbl
                    .HorizontalAlignment = Windows.HorizontalAlignment.Center
                    .VerticalAlignment = Windows.VerticalAlignment.Top

                End With


            ElseIf w.Position = WatermarkPosition.TopRight Then
                With lbl
                    .HorizontalAlignment = Windows.HorizontalAlignment.Right
                    .VerticalAlignment = Windows.VerticalAlignment.Top
                End With

            ElseIf w.Position = WatermarkPosition.MiddleLeft Then
                With lbl
                    .HorizontalAlignment = Windows.HorizontalAlignment.Left
                    .VerticalAlignment = Windows.VerticalAlignment.Center
                End With

            ElseIf w.Position = WatermarkPosition.MiddleCenter Then
                With lbl
                    .HorizontalAlignment = Windows.HorizontalAlignment.Center
                    .VerticalAlignment = Windows.VerticalAlignment.Center
                End With

            ElseIf w.Position = WatermarkPosition.MiddleRight Then
                With lbl
                    .HorizontalAlignment = Windows.HorizontalAlignment.Right
                    .VerticalAlignment = Windows.VerticalAlignment.Center
                End With

            ElseIf w.Position = WatermarkPosition.BottomLeft Then
                With lbl
                    .HorizontalAlignment = Windows.HorizontalAlignment.Left
                    .VerticalAlignment = Windows.VerticalAlignment.Bottom
                End With


            ElseIf w.Position = WatermarkPosition.BottomCenter Then
                With lbl
                    .HorizontalAlignment = Windows.HorizontalAlignment.Center
                    .VerticalAlignment = Windows.VerticalAlignment.Bottom
                End With

            ElseIf w.Position = WatermarkPosition.BottomRight Then
                With lbl
                    .HorizontalAlignment = Windows.HorizontalAlignment.Right
                    .VerticalAlignment = Windows.VerticalAlignment.Bottom
                End With

            End If
        End If


        ' Hidden keeps the label in layout while not drawing it, unlike Collapsed.
        If w.IsEnabled Then
            lbl.Visibility = Windows.Visibility.Visible
        Else
            lbl.Visibility = Windows.Visibility.Hidden
        End If


        ' The shared PreviousWatermark field is set from w after the resize step above has already
        ' written its computed sizes into w.
        PreviousWatermark = w.Clone

        ' This runs on both the tiled and positioned paths, which is why the tiling branch can
        ' remove the handler earlier.
        AddHandler lbl.MouseDoubleClick, AddressOf Handle_DoubleClick

    End Sub


    ''' <summary>
    ''' Converts degrees to radians for Math.Sin and Math.Cos, for example 30 gives about 0.5236.
    ''' </summary>
    Private Function DegToRad(degrees As Double) As Double
        Return (degrees * Math.PI) / 180.0F
    End Function


    ''' <summary>
    ''' The search starts at child index 1, so child 0 is never matched. Each child is cast to
    ''' Label, so a child of another type throws; the catch logs it and the method returns Nothing,
    ''' as it does when no name matches.
    ''' </summary>
    Private Function FindLabel(lblName As String) As Label
        Try
            For i = 1 To CanvasPreview.Children.Count - 1
                If CType(CanvasPreview.Children(i), Label).Name = lblName Then
                    Return CanvasPreview.Children(i)
                End If
            Next
        Catch ex As Exception
            LogError(ex)
        End Try
        Return Nothing
    End Function

    ''' <summary>
    ''' Expands the placeholders in a text watermark for one image in a fixed order: path parts,
    ''' file dates and preview dimensions, then EXIF tags, then auto-numbers. Each Replace changes
    ''' every occurrence of a token at once.
    ''' </summary>
    Private Function ParseMacros(Text As String, ImgPath As String) As String

        Dim imgMatchColl As MatchCollection
        Dim imgRegex As Regex

        Dim tagMatchColl As MatchCollection
        Dim tagregex As Regex
        Dim tagIndex As Integer
        Dim tagValue As String
        Dim currImgNumber As Integer

        ' For a path such as photos\cat.jpg, IMGNAME gives cat, IMGNAMEEXT gives cat.jpg, and
        ' FOLDER gives photos.
        Text = Text.Replace("<<IMGNAME>>", IO.Path.GetFileNameWithoutExtension(ImgPath))
        Text = Text.Replace("<<IMGNAMEEXT>>", IO.Path.GetFileName(ImgPath))
        Text = Text.Replace("<<FOLDER>>", IO.Path.GetDirectoryName(ImgPath))
        Text = Text.Replace("<<IMGNAME>>", IO.Path.GetFileNameWithoutExtension(ImgPath))
        Text = Text.Replace("<<FULLPATH>>", ImgPath)

        'Image Info
        Dim imgInfo As FileInfo = New IO.FileInfo(ImgPath)
        ' The dates use the current culture's short date format. Width, height and DPI come from
        ' the preview source, which must be a BitmapImage for the cast to succeed.
        Text = Text.Replace("<<CREATEDATE>>", imgInfo.CreationTime.ToShortDateString)
        Text = Text.Replace("<<MODDATE>>", imgInfo.LastWriteTime.ToShortDateString)
        Text = Text.Replace("<<IMGWIDTH>>", CType(imgPreview.Source, BitmapImage).PixelWidth)
        Text = Text.Replace("<<IMGHEIGHT>>", CType(imgPreview.Source, BitmapImage).PixelHeight)
        Text = Text.Replace("<<IMGDPIX>>", CType(imgPreview.Source, BitmapImage).DpiX)
        Text = Text.Replace("<<IMGDPIY>>", CType(imgPreview.Source, BitmapImage).DpiY)
        imgInfo = Nothing

        'Extract EXIF tag values

        imgRegex = New Regex("<<EXIF:\d*>>")
        imgMatchColl = imgRegex.Matches(Text)

        If imgMatchColl.Count > 0 Then

            For Each mat As Match In imgMatchColl
                ' For "<<EXIF:271>>", splitting on ":" leaves "271>>", and stripping ">>" leaves
                ' 271. That number is passed with the image path to GetEXIFValue, and every copy
                ' of the token gets the result.
                tagIndex = mat.Value.Split(":")(1).Replace(">>", "")
                Text = Text.Replace(mat.Value, GetEXIFValue(tagIndex, ImgPath))

            Next

        End If

        tagregex = New Regex("<<AUTO:\#*\d*>>")
        tagMatchColl = tagregex.Matches(Text)

        For Each mat As Match In tagMatchColl
            ' Each # becomes a 0 and the number is offset by the list position. For example,
            ' "<<AUTO:##5>>" on CurrentImage 3 gives "005", so 5 + 3 = 8, which AdjustLength
            ' receives with length 3.
            tagValue = mat.Value.Split(":")(1).Replace(">>", "")
            tagValue = tagValue.Replace("#", "0")
            currImgNumber = CType(tagValue, Integer) + CurrentImage
            Text = Text.Replace(mat.Value, AdjustLength(CStr(currImgNumber), tagValue.Length))
            ' Only while a watermarking run processes the last image in the list is the final
            ' number stored in a per-user registry value.
            If CurrentImage = lstImages.Items.Count - 1 AndAlso WaterMarkInProgress Then
                SetRegValue(Registry.CurrentUser, "Software\Landaren\uMark 4", "LastAutoNumber", CStr(currImgNumber))
            End If
        Next

        Return Text
    End Function

#End Region

    'Zoom
#Region "Zoom"
    ''' <summary>
    ''' Delete removes the selected watermark and Enter opens it for editing.
    ''' </summary>
    Private Sub lvWatermarks_KeyDown(sender As Object, e As System.Windows.Input.KeyEventArgs) Handles lvWatermarks.KeyDown
        If e.Key = Input.Key.Delete Then
            RemoveSelectedWatermark()
        ElseIf e.Key = Input.Key.Enter Then
            EditWatermark()
        End If
    End Sub


    Private Sub lvWatermarks_MouseDoubleClick(sender As Object, e As System.Windows.Input.MouseButtonEventArgs) Handles lvWatermarks.MouseDoubleClick
        EditWatermark()
    End Sub

    ''' <summary>
    ''' With no argument, the selected list item's Tag supplies the watermark, and nothing happens
    ''' if nothing is selected. Shapes and QR codes open their own shared dialog instances, and text
    ''' and image watermarks share one dialog.
    ''' </summary>
    Private Sub EditWatermark(Optional wmrk As Watermark = Nothing)
        If wmrk Is Nothing AndAlso lvWatermarks.SelectedIndex > -1 Then
            wmrk = CType(CType(lvWatermarks.SelectedItem, ListViewItem).Tag, Watermark)
        End If

        If wmrk IsNot Nothing Then

            If wmrk.Type = WatermarkType.Shape Then
                ShapeSettings.Instance.WShape = wmrk
                ShapeSettings.Instance.Owner = Me
                ShapeSettings.Instance.ShowDialog()
            ElseIf wmrk.Type = WatermarkType.QRCode Then
                QRWindowSettings.Instance.WQRMark = wmrk
                QRWindowSettings.Instance.Owner = Me
                QRWindowSettings.Instance.ShowDialog()
            Else 'Text or Image
                WatermarkSettingsWindow.Instance.WMark = wmrk
                ' Only text watermarks need the EXIF tag list that the dialog offers for macros.
                If wmrk.Type = WatermarkType.Text Then WatermarkSettingsWindow.Instance.LoadEXIFTags()
                WatermarkSettingsWindow.Instance.Owner = Me
                WatermarkSettingsWindow.Instance.ShowDialog()

            End If
            ' ShowDialog blocks until the dialog closes, so this runs on the settings as the
            ' dialog left them.
            RemoveEmptyWaterMarks(wmrk)
        End If
    End Sub


    ''' <summary>
    ''' Shows the image at its natural size. Clearing Width and Height lets the Viewbox size to its
    ''' content, and the scrollbars reach the parts that do not fit. Ignored while watermarking is
    ''' in progress.
    ''' </summary>
    Private Sub FullSize()
        If WaterMarkInProgress Then Exit Sub
        FitScreenMode = False
        Viewbox1.Width = Double.NaN
        Viewbox1.Height = Double.NaN
        Viewbox1.Stretch = Stretch.None

        ScrollViewer1.HorizontalScrollBarVisibility = Controls.ScrollBarVisibility.Auto
        ScrollViewer1.VerticalScrollBarVisibility = Controls.ScrollBarVisibility.Auto
    End Sub

    Private Sub btnFullSize_Click(sender As Object, e As RoutedEventArgs) Handles btnFullSize.Click, mniActualSize.Click
        FullSize()
    End Sub
    ''' <summary>
    ''' Uniform stretch scales the image to the available space. The scrollbars are disabled so the
    ''' ScrollViewer passes a bounded size to the Viewbox instead of unlimited room.
    ''' </summary>
    Private Sub FitScreen()
        If WaterMarkInProgress Then Exit Sub
        FitScreenMode = True
        Viewbox1.Width = Double.NaN
        Viewbox1.Height = Double.NaN
        Viewbox1.Stretch = Stretch.Uniform

        ScrollViewer1.HorizontalScrollBarVisibility = Controls.ScrollBarVisibility.Disabled
        ScrollViewer1.VerticalScrollBarVisibility = System.Windows.Controls.ScrollBarVisibility.Disabled
    End Sub

    Private Sub btnFitScreen_Click(sender As Object, e As RoutedEventArgs) Handles btnFitScreen.Click, mniFitScreen.Click
        FitScreen()
    End Sub

    Private Sub btnZoomIn_Click(sender As Object, e As RoutedEventArgs) Handles btnZoomIn.Click, mniZoomIn.Click
        ' ActualWidth is converted to Integer, then grown by 10%, so 800 becomes 880. Uniform
        ' stretch scales the height to match. Zooming back out from 880 gives 792, not 800.
        Dim zoominWidth As Integer = Viewbox1.ActualWidth
        zoominWidth = zoominWidth + ((zoominWidth * 10) / 100)
        Viewbox1.Stretch = Stretch.Uniform
        Viewbox1.Width = zoominWidth

        ScrollViewer1.HorizontalScrollBarVisibility = Controls.ScrollBarVisibility.Auto
        ScrollViewer1.VerticalScrollBarVisibility = Controls.ScrollBarVisibility.Auto
    End Sub

    Private Sub btnZoomOut_Click(sender As Object, e As RoutedEventArgs) Handles btnZoomOut.Click, mniZoomout.Click
        ' Shrinks by 10% of the current width, so 800 becomes 720.
        Dim zoomoutWidth As Integer = Viewbox1.ActualWidth
        zoomoutWidth = zoomoutWidth - ((zoomoutWidth * 10) / 100)
        Viewbox1.Stretch = Stretch.Uniform
        Viewbox1.Width = zoomoutWidth

        ScrollViewer1.HorizontalScrollBarVisibility = Controls.ScrollBarVisibility.Auto
        ScrollViewer1.VerticalScrollBarVisibility = Controls.ScrollBarVisibility.Auto
    End Sub

#End Region

    '====================Drag et Drop===================================

    Private Sub Window_Drop(sender As Object, e As DragEventArgs) Handles Me.Drop
        Dim arrFileName() As String
        Try

            ' Only file-list drops are handled. Each file is filtered by extension, and the first
            ' image is selected when the list has items but no selection.
            If e.Data.GetDataPresent(DataFormats.FileDrop, True) Then

                Main.ImageAmountMsg = False 'Allows the program to display the warning message if more 5 images are added to the list
                arrFileName = CType(e.Data.GetData(DataFormats.FileDrop, True), String())

                For Each fName In arrFileName
                    If IsValidImage(fName) Then AddImageToList(fName)
                Next
                If lstImages.HasItems And lstImages.SelectedIndex = -1 Then lstImages.SelectedIndex = 0
            End If

        Catch ex As Exception
            LogError(ex)
        End Try

    End Sub


    ''' <summary>
    ''' The check is by extension only, case-insensitive through ToUpper. A missing file returns
    ''' False. A name without an extension makes Remove(0, 1) throw on the empty string, which is
    ''' logged, and the method returns False.
    ''' </summary>
    Private Function IsValidImage(FileName As String) As Boolean
        Try
            If File.Exists(FileName) Then
                'Make sure only acceptable files are dropped
                Dim fileType As String
                Dim lstValidTypes As New List(Of String)
                lstValidTypes.Add("JPG")
                lstValidTypes.Add("JPEG")
                lstValidTypes.Add("PNG")
                lstValidTypes.Add("BMP")
                lstValidTypes.Add("GIF")
                lstValidTypes.Add("TIF")
                lstValidTypes.Add("TIFF")
                fileType = IO.Path.GetExtension(FileName).Remove(0, 1).ToUpper
                If lstValidTypes.Contains(fileType) Then Return True

            End If

        Catch ex As Exception
            LogError(ex)
        End Try
        Return False

    End Function

    '==============================Acquire image from a control=================================
    Private Function getImageFromControl(controlToConvert As Grid, Extension As String, Quality As Integer,
                                         OriginalFile As String, Width As Integer, Height As Integer) As BitmapEncoder
        ' Returns an encoder holding one rendered frame, or Nothing for an unlisted extension or
        ' on any error. The caller still has to save it.
        Try
            '=====Make sure the image fits the size================
            Dim bmpSize As Windows.Size = New Windows.Size(controlToConvert.ActualWidth, controlToConvert.ActualHeight)

            ' Measure and Arrange at the grid's current size bring its layout up to date before
            ' rendering.
            controlToConvert.Measure(bmpSize)
            controlToConvert.Arrange(New Rect(bmpSize))

            ' At 96 DPI one device-independent unit is one pixel, so the bitmap has the grid's
            ' on-screen size in pixels.
            Dim renderTargetBitmap As RenderTargetBitmap = New RenderTargetBitmap(CType(bmpSize.Width, Integer), CType(bmpSize.Height, Integer), 96.0R, 96.0R, PixelFormats.Default)
            renderTargetBitmap.Render(controlToConvert)

            ' When the requested size differs from the grid's actual size, the render is stretched
            ' to exactly Width by Height, and the aspect ratio is not kept.
            If Not (controlToConvert.ActualWidth = Width And controlToConvert.ActualHeight = Height) Then
                renderTargetBitmap = CreateResizedImage(renderTargetBitmap, Width, Height)
            End If

            Dim bmpEncoder As BitmapEncoder = Nothing

            Select Case Extension.ToLower
                Case ".jpeg", ".jpg" : Dim jpgEncoder As JpegBitmapEncoder = New JpegBitmapEncoder
                    ' JPEG QualityLevel takes values from 1 to 100.
                    jpgEncoder.QualityLevel = Quality
                    bmpEncoder = jpgEncoder
                    bmpEncoder.Frames.Add(BitmapFrame.Create(renderTargetBitmap))


                Case ".png" : bmpEncoder = New PngBitmapEncoder
                    bmpEncoder.Frames.Add(BitmapFrame.Create(renderTargetBitmap))

                Case ".gif" : bmpEncoder = New GifBitmapEncoder
                    ' GIF output uses the fixed web palette with transparency, so colours are
                    ' reduced to that palette.
                    bmpEncoder.Palette = BitmapPalettes.WebPaletteTransparent
                    bmpEncoder.Frames.Add(BitmapFrame.Create(renderTargetBitmap))

                Case ".bmp" : bmpEncoder = New BmpBitmapEncoder
                    bmpEncoder.Frames.Add(BitmapFrame.Create(renderTargetBitmap))

                Case ".tif" : bmpEncoder = New TiffBitmapEncoder
                    bmpEncoder.Frames.Add(BitmapFrame.Create(renderTargetBitmap))

                Case ".tiff" : bmpEncoder = New TiffBitmapEncoder
                    bmpEncoder.Frames.Add(BitmapFrame.Create(renderTargetBitmap))

            End Select

            Return bmpEncoder
        Catch ex As Exception
            LogError(ex)
            Return Nothing
        End Try

    End Function


    ''' <summary>
    ''' Resize Image
    ''' </summary>
    Private Function CreateResizedImage(ByVal source As ImageSource, ByVal width As Integer, ByVal height As Integer) As ImageSource
        Try


            ' Drawing the source into a rectangle of the target size stretches it to fit, and
            ' rendering the DrawingVisual produces the resized 96 DPI bitmap. A zero width or
            ' height makes RenderTargetBitmap throw, which is logged, and the method returns
            ' Nothing.
            Dim rect = New Rect(0, 0, width, height)
            ' Create a DrawingVisual/Context to render with
            Dim drawingVisual = New DrawingVisual
            Using drawingContext = drawingVisual.RenderOpen()
                drawingContext.DrawImage(source, rect)
            End Using

            ' Use RenderTargetBitmap to resize the original image
            Dim resizedImage = New RenderTargetBitmap(CType(rect.Width, Integer), CType(rect.Height, Integer), 96, 96, Windows.Media.PixelFormats.[Default])

            resizedImage.Render(drawingVisual)

            ' Return the resulting bitmap
            Return resizedImage
        Catch ex As Exception
            LogError(ex)
            Return Nothing
        End Try


    End Function
End Class
