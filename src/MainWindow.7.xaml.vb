' Two handlers sit behind the image preview. Turning off auto-rotation saves that choice for the
' current user and reloads the previewed file from its path. AddEffects applies a photo effect's
' border and drop shadow. It resizes the preview canvas and its outer canvas so the border and
' shadow fit, then redraws the watermarks last, after every size and border is set.
Imports Microsoft.Win32
Imports System.Windows
Imports System.Windows.Media
Imports System.Windows.Media.Effects
Imports System.Windows.Media.Imaging
Imports uMark4.General
Imports uMark4.PhotoEffect

Partial Public Class MainWindow
    Inherits System.Windows.Window

#Region "changed codes"
    Private Sub mniAutoRotateImages_Unchecked(sender As Object, e As RoutedEventArgs) Handles mniAutoRotateImages.Unchecked
        ' The Unchecked event can fire while the window is still being built from XAML, so the
        ' guard keeps start-up from writing the setting or touching the preview.
        If Not IsLoaded Then Exit Sub
        Try
            ' Writes AutoRotate as the string "0" under the current user's registry key.
            SetRegValue(Registry.CurrentUser, "Software\Landaren\uMark 4", "AutoRotate", "0")


            ' Tag holds the file path of the previewed image; with no path there is nothing to
            ' reload.
            If imgPreview.Tag IsNot Nothing Then
                Dim imagepath As String = CStr(imgPreview.Tag)

                ' Builds a fresh BitmapImage straight from the file path. The preview then shows
                ' the file as it is on disk, in place of whatever source was shown before.
                Dim bi As New BitmapImage(New Uri(imagepath))

                imgPreview.Source = bi
            End If
        Catch ex As Exception
            ' Failures are logged and swallowed, so the menu item stays unchecked even if the
            ' registry write or the reload fails.
            LogError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Effect supplies the border and shadow values. DefaultEffect decides whether Effect also
    ''' becomes the stored PhotoEffect.
    ''' </summary>
    Sub AddEffects(Effect As PhotoEffects, DefaultEffect As Boolean)

        ' One Thickness serves whichever border carries the frame; all four sides take
        ' RightBorderColor as their color.
        Dim borderthickness As New Thickness(Effect.LeftBorderThickness, Effect.TopBorderThickness, Effect.RightBorderThickness, Effect.BottomBorderThickness)

        ' With the watermark on the border, the inner ImageBorder carries the frame and the canvas
        ' grows by it. For example, a 400x300 image with 10 left and right and 20 top and bottom
        ' gives a 420x340 canvas. Otherwise the outer CanvasBorder carries the frame and the
        ' canvas matches the image.
        If Effect.ApplyWatermarkOnBorder Then
            ImageBorder.BorderThickness = borderthickness
            ImageBorder.BorderBrush = New SolidColorBrush(Effect.RightBorderColor)
            CanvasBorder.BorderThickness = New Thickness(0)
            CanvasPreview.Width = imgPreview.Width + Effect.LeftBorderThickness + Effect.RightBorderThickness
            CanvasPreview.Height = imgPreview.Height + Effect.TopBorderThickness + Effect.BottomBorderThickness

            Me.ActualWidth = CInt(imgPreview.Width + PhotoEffect.LeftBorderThickness + PhotoEffect.RightBorderThickness)
            Me.ActualHeight = CInt(imgPreview.Height + PhotoEffect.TopBorderThickness + PhotoEffect.BottomBorderThickness)
        Else

            ImageBorder.BorderThickness = New Thickness(0)
            CanvasBorder.BorderThickness = borderthickness
            CanvasBorder.BorderBrush = New SolidColorBrush(Effect.RightBorderColor)
            CanvasPreview.Width = imgPreview.Width
            CanvasPreview.Height = imgPreview.Height
            Me.ActualWidth = CInt(imgPreview.Width)
            Me.ActualHeight = CInt(imgPreview.Height)
        End If

        If DefaultEffect Then
            PhotoEffect = Effect
        End If

        ' A shadow object is always created and assigned. With shadows off it has zero depth, blur
        ' and direction, rather than the effect being removed.
        Dim glow As New DropShadowEffect

        If Effect.EnableShadow Then

            glow.Color = Effect.ShadowColor
            glow.Direction = Effect.ShadowDirection
            glow.BlurRadius = Effect.ShadowSize
            ' Direction 0 is treated as an even glow around the image, so the spread is ignored
            ' and the shadow gets no offset.
            If Effect.ShadowDirection = 0 Then
                glow.ShadowDepth = 0
            Else
                glow.ShadowDepth = Effect.ShadowSpread
            End If
        Else
            glow.ShadowDepth = 0
            glow.BlurRadius = 0
            glow.Direction = 0
        End If
        ' Each direction anchors CanvasBorder on the side away from the shadow and enlarges
        ' CanvasOuter on the shadow's side. Straight directions add blur plus depth to one axis;
        ' diagonals add half of it to both. For example, at 45 with blur 10 and depth 6, each axis
        ' gains 8 plus the borders. Any value not listed leaves the alignment and outer size as
        ' they were.
        Select Case Effect.ShadowDirection
            Case 0
                CanvasBorder.HorizontalAlignment = Windows.HorizontalAlignment.Center
                CanvasBorder.VerticalAlignment = Windows.VerticalAlignment.Center
                CanvasOuter.Height = imgPreview.Height + glow.BlurRadius + Effect.TopBorderThickness + Effect.BottomBorderThickness
                CanvasOuter.Width = imgPreview.Width + glow.BlurRadius + Effect.LeftBorderThickness + Effect.RightBorderThickness
            Case 45
                CanvasBorder.HorizontalAlignment = Windows.HorizontalAlignment.Left
                CanvasBorder.VerticalAlignment = Windows.VerticalAlignment.Bottom
                CanvasOuter.Height = imgPreview.Height + (glow.BlurRadius + glow.ShadowDepth) / 2 + Effect.TopBorderThickness + Effect.BottomBorderThickness
                CanvasOuter.Width = imgPreview.Width + (glow.BlurRadius + glow.ShadowDepth) / 2 + Effect.LeftBorderThickness + Effect.RightBorderThickness

            Case 90
                CanvasBorder.HorizontalAlignment = Windows.HorizontalAlignment.Center
                CanvasBorder.VerticalAlignment = Windows.VerticalAlignment.Bottom
                CanvasOuter.Height = imgPreview.Height + glow.BlurRadius + glow.ShadowDepth + Effect.TopBorderThickness + Effect.BottomBorderThickness
                CanvasOuter.Width = imgPreview.Width + Effect.LeftBorderThickness + Effect.RightBorderThickness
            Case 135
                CanvasBorder.HorizontalAlignment = Windows.HorizontalAlignment.Right
                CanvasBorder.VerticalAlignment = Windows.VerticalAlignment.Bottom
                CanvasOuter.Height = imgPreview.Height + (glow.BlurRadius + glow.ShadowDepth) / 2 + Effect.TopBorderThickness + Effect.BottomBorderThickness
                CanvasOuter.Width = imgPreview.Width + (glow.BlurRadius + glow.ShadowDepth) / 2 + Effect.LeftBorderThickness + Effect.RightBorderThickness
            Case 180
                CanvasBorder.HorizontalAlignment = Windows.HorizontalAlignment.Right
                CanvasBorder.VerticalAlignment = Windows.VerticalAlignment.Center
                CanvasOuter.Height = imgPreview.Height + Effect.TopBorderThickness + Effect.BottomBorderThickness
                CanvasOuter.Width = imgPreview.Width + (glow.BlurRadius + glow.ShadowDepth) + Effect.LeftBorderThickness + Effect.RightBorderThickness
            Case 225
                CanvasBorder.HorizontalAlignment = Windows.HorizontalAlignment.Right
                CanvasBorder.VerticalAlignment = Windows.VerticalAlignment.Top
                CanvasOuter.Height = imgPreview.Height + (glow.BlurRadius + glow.ShadowDepth) / 2 + Effect.TopBorderThickness + Effect.BottomBorderThickness
                CanvasOuter.Width = imgPreview.Width + (glow.BlurRadius + glow.ShadowDepth) / 2 + Effect.LeftBorderThickness + Effect.RightBorderThickness
            Case 270
                CanvasBorder.HorizontalAlignment = Windows.HorizontalAlignment.Center
                CanvasBorder.VerticalAlignment = Windows.VerticalAlignment.Top
                CanvasOuter.Height = imgPreview.Height + (glow.BlurRadius + glow.ShadowDepth) + Effect.TopBorderThickness + Effect.BottomBorderThickness
                CanvasOuter.Width = imgPreview.Width + Effect.LeftBorderThickness + Effect.RightBorderThickness
            Case 315
                CanvasBorder.HorizontalAlignment = Windows.HorizontalAlignment.Left
                CanvasBorder.VerticalAlignment = Windows.VerticalAlignment.Top
                CanvasOuter.Height = imgPreview.Height + (glow.BlurRadius + glow.ShadowDepth) / 2 + Effect.TopBorderThickness + Effect.BottomBorderThickness
                CanvasOuter.Width = imgPreview.Width + (glow.BlurRadius + glow.ShadowDepth) / 2 + Effect.LeftBorderThickness + Effect.RightBorderThickness
            ' 360 is handled apart from 0: it anchors left with a real offset, whereas 0 centres a
            ' glow with no depth.
            Case 360
                CanvasBorder.HorizontalAlignment = Windows.HorizontalAlignment.Left
                CanvasBorder.VerticalAlignment = Windows.VerticalAlignment.Center
                CanvasOuter.Height = imgPreview.Height + Effect.TopBorderThickness + Effect.BottomBorderThickness
                CanvasOuter.Width = imgPreview.Width + (glow.BlurRadius + glow.ShadowDepth) + Effect.LeftBorderThickness + Effect.RightBorderThickness
        End Select
        ' The shadow is set on CanvasBorder, so it falls around the whole frame and not just the
        ' image.
        CanvasBorder.Effect = glow
        RefreshWatermarks()
    End Sub

#End Region
End Class
