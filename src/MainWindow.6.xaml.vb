' Drives much of the main window: it switches toolbar and menu controls on or off by whether
' images are loaded, removes images and watermarks, builds padding text from a watermark position,
' opens dialogs and external pages, lets the user drag watermark labels on the preview canvas, and
' reapplies EXIF rotation. The methods share the lists lstImages and lvWatermarks, the preview
' image whose Tag holds the shown file's path, and the Mode string that sets the free-mode limits.
' Dragging needs its calls in order: MouseDown records the grab point and captures the mouse,
' MouseMove sets the label's margin and switches the watermark to a custom position, and MouseUp
' releases the capture.
#If Not DEBUG Then
Imports System.Runtime.InteropServices
#End If
Imports System.Windows.Markup
Imports System.Text.RegularExpressions
Imports System.Drawing
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports System.Windows.Media
Imports System.Windows.Shapes
Imports System.Windows.Controls.Primitives
Imports System.Windows.Media.Effects
Imports WPFToolkit.Extended
Imports System.Printing
Imports System.Windows.Xps
Imports System.Windows.Xps.Packaging
Imports System.Drawing.Imaging
Imports System.Windows.Media.Imaging
Imports System.Xml.Serialization




Partial Public Class MainWindow
    Inherits Window

#Region "Methods"

    ''' <summary>
    ''' Enables the watermark editing buttons, menu items and context menu, and shows CanvasOuter,
    ''' only while lstImages holds at least one item. It runs after images are removed, so the
    ''' editing tools disappear once the list is empty.
    ''' </summary>
    Private Sub EnableDisableWaterMarkControls()
        If lstImages.Items.Count < 1 Then
            btnAddWatermark.IsEnabled = False
            btnDelete.IsEnabled = False
            btnSaveWatermark.IsEnabled = False
            btnMoveUp.IsEnabled = False
            btnMoveDown.IsEnabled = False
            Button3.IsEnabled = False
            MenuItem5.IsEnabled = False
            lvWatermarks.ContextMenu.IsEnabled = False
            CanvasOuter.Visibility = Windows.Visibility.Hidden

        Else
            btnSaveWatermark.IsEnabled = True
            btnAddWatermark.IsEnabled = True
            btnDelete.IsEnabled = True
            btnMoveUp.IsEnabled = True
            btnMoveDown.IsEnabled = True
            Button3.IsEnabled = True
            MenuItem5.IsEnabled = True
            lvWatermarks.ContextMenu.IsEnabled = True
            CanvasOuter.Visibility = Windows.Visibility.Visible

        End If

    End Sub

    ''' <summary>
    ''' Does not delete anything itself; it pops the mnuRemoveImage menu up above the button, and
    ''' removal is left to whichever item the user picks there.
    ''' </summary>
    Private Sub btnDeleteWaterMark_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles btnDeleteWaterMark.Click


        mnuRemoveImage.PlacementTarget = btnDeleteWaterMark
        mnuRemoveImage.Placement = Primitives.PlacementMode.Top
        mnuRemoveImage.IsOpen = True

    End Sub
    ''' <summary>
    ''' Removes the selected image and picks the next selection. Removing index 3 selects index 2.
    ''' Removing index 0 while items remain keeps index 0, which is now the former second item.
    ''' Removing the only item clears the preview and disables the view controls.
    ''' </summary>
    Private Sub RemoveSelectedImage()
        If lstImages.SelectedIndex <> -1 Then

            Dim Index As Integer = lstImages.SelectedIndex
            lstImages.Items.RemoveAt(Index)
            If Index > 0 Then
                lstImages.SelectedIndex = Index - 1
            Else


                ' Only reached with Index = 0, so this is true exactly when the list is now empty;
                ' VB's And evaluates both sides, which is harmless here.
                If Index = lstImages.Items.Count And lstImages.Items.Count = 0 Then

                    lstImages.SelectedIndex = -1
                    imgPreview.Source = Nothing
                    imgPreview.Tag = Nothing

                    CanvasPreview.Visibility = Windows.Visibility.Hidden

                    DisableViewControls()
                Else
                    If Index = 0 Then
                        lstImages.SelectedIndex = Index
                    End If

                End If
            End If

            ' Runs after every removal so the editing controls follow the new item count.
            EnableDisableWaterMarkControls()
        End If

    End Sub

    ''' <summary>
    ''' Builds four newline-separated padding elements from the position. Top, middle, left and
    ''' center placements use padTop and padleft as given. Right-side placements put the negated
    ''' left value in PaddingRight, and bottom placements move the top value into PaddingBottom. For
    ''' example, BottomRight with padleft "10" and padTop "5" gives PaddingBottom -5 and
    ''' PaddingRight -10. Any position not listed, such as Custom, returns an empty string. The
    ''' negated cases go through CInt, so non-numeric input throws there but is copied unchanged
    ''' elsewhere.
    ''' </summary>
    Private Function GetPadding(ByVal Position As WatermarkPosition, ByVal padleft As String, ByVal padTop As String) As String
        Dim WMPadding As String = ""
        Select Case Position
            Case WatermarkPosition.TopLeft, WatermarkPosition.TopCenter, WatermarkPosition.MiddleLeft, _
                WatermarkPosition.MiddleCenter
                WMPadding = "<PaddingTop>" & padTop & "</PaddingTop>" & vbCrLf & "<PaddingBottom>0</PaddingBottom>" & vbCrLf & "<PaddingLeft>" & padleft & "</PaddingLeft>" & vbCrLf & "<PaddingRight>0</PaddingRight>"
            Case WatermarkPosition.TopRight, WatermarkPosition.MiddleRight
                WMPadding = "<PaddingTop>" & padTop & "</PaddingTop>" & vbCrLf & "<PaddingBottom>0</PaddingBottom>" & vbCrLf & "<PaddingLeft>0</PaddingLeft>" & vbCrLf & "<PaddingRight>" & -1 * CInt(padleft) & "</PaddingRight>"
            Case WatermarkPosition.BottomLeft, WatermarkPosition.BottomCenter
                WMPadding = "<PaddingTop>0</PaddingTop>" & vbCrLf & "<PaddingBottom>" & padTop & "</PaddingBottom>" & vbCrLf & "<PaddingLeft>" & padleft & "</PaddingLeft>" & vbCrLf & "<PaddingRight>0</PaddingRight>"
            Case WatermarkPosition.BottomRight
                WMPadding = "<PaddingTop>0</PaddingTop>" & vbCrLf & "<PaddingBottom>" & -1 * CInt(padTop) & "</PaddingBottom>" & vbCrLf & "<PaddingLeft>0</PaddingLeft>" & vbCrLf & "<PaddingRight>" & -1 * CInt(padleft) & "</PaddingRight>"
        End Select

        Return WMPadding
    End Function

    ''' <summary>
    ''' Uses a different mapping from GetPadding. Top and middle rows negate the values, and the
    ''' center column and middle row double them. For example, MiddleCenter with padleft "10" and
    ''' PadTop "4" gives PaddingTop -8 and PaddingLeft -20. Bottom rows copy PadTop unchanged into
    ''' PaddingBottom, while MiddleRight and BottomRight copy padleft unchanged into PaddingRight.
    ''' Unlisted positions return an empty string.
    ''' </summary>
    Private Function GetWaterMarkPadding(ByVal Position As WatermarkPosition, ByVal padleft As String, ByVal PadTop As String) As String
        Dim WMPadding As String = ""
        Select Case Position
            Case WatermarkPosition.TopLeft
                WMPadding = "<PaddingTop>" & -1 * CInt(PadTop) & "</PaddingTop>" & vbCrLf & "<PaddingBottom>0</PaddingBottom>" & vbCrLf & "<PaddingLeft>" & -1 * CInt(padleft) & "</PaddingLeft>" & vbCrLf & "<PaddingRight>0</PaddingRight>"
            Case WatermarkPosition.TopCenter
                WMPadding = "<PaddingTop>" & -1 * CInt(PadTop) & "</PaddingTop>" & vbCrLf & "<PaddingBottom>0</PaddingBottom>" & vbCrLf & "<PaddingLeft>" & -2 * CInt(padleft) & "</PaddingLeft>" & vbCrLf & "<PaddingRight>0</PaddingRight>"
            Case WatermarkPosition.TopRight
                WMPadding = "<PaddingTop>" & -1 * CInt(PadTop) & "</PaddingTop>" & vbCrLf & "<PaddingBottom>0</PaddingBottom>" & vbCrLf & "<PaddingLeft>0</PaddingLeft>" & vbCrLf & "<PaddingRight>" & -1 * CInt(padleft) & "</PaddingRight>"

            Case WatermarkPosition.MiddleLeft
                WMPadding = "<PaddingTop>" & -2 * CInt(PadTop) & "</PaddingTop>" & vbCrLf & "<PaddingBottom>0</PaddingBottom>" & vbCrLf & "<PaddingLeft>" & -1 * CInt(padleft) & "</PaddingLeft>" & vbCrLf & "<PaddingRight>0</PaddingRight>"
            Case WatermarkPosition.MiddleCenter
                WMPadding = "<PaddingTop>" & -2 * CInt(PadTop) & "</PaddingTop>" & vbCrLf & "<PaddingBottom>0</PaddingBottom>" & vbCrLf & "<PaddingLeft>" & -2 * CInt(padleft) & "</PaddingLeft>" & vbCrLf & "<PaddingRight>0</PaddingRight>"
            Case WatermarkPosition.MiddleRight
                WMPadding = "<PaddingTop>" & -2 * CInt(PadTop) & "</PaddingTop>" & vbCrLf & "<PaddingBottom>0</PaddingBottom>" & vbCrLf & "<PaddingLeft>0</PaddingLeft>" & vbCrLf & "<PaddingRight>" & padleft & "</PaddingRight>"

            Case WatermarkPosition.BottomLeft
                WMPadding = "<PaddingTop>0</PaddingTop>" & vbCrLf & "<PaddingBottom>" & PadTop & "</PaddingBottom>" & vbCrLf & "<PaddingLeft>" & -1 * CInt(padleft) & "</PaddingLeft>" & vbCrLf & "<PaddingRight>0</PaddingRight>"
            Case WatermarkPosition.BottomCenter
                WMPadding = "<PaddingTop>0</PaddingTop>" & vbCrLf & "<PaddingBottom>" & PadTop & "</PaddingBottom>" & vbCrLf & "<PaddingLeft>" & -1 * CInt(padleft) & "</PaddingLeft>" & vbCrLf & "<PaddingRight>0</PaddingRight>"
            Case WatermarkPosition.BottomRight
                WMPadding = "<PaddingTop>0</PaddingTop>" & vbCrLf & "<PaddingBottom>" & PadTop & "</PaddingBottom>" & vbCrLf & "<PaddingLeft>0</PaddingLeft>" & vbCrLf & "<PaddingRight>" & padleft & "</PaddingRight>"

        End Select

        Return WMPadding
    End Function

    ''' <summary>
    ''' Renders CanvasOuter, the image together with its watermarks, into a bitmap the size of
    ''' CanvasPreview and shows it in a modal full-screen window. Afterwards it restores the zoom
    ''' mode chosen by FitScreenMode.
    ''' </summary>
    Private Sub btnFullScreen_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles btnFullScreen.Click, mniFullScreen.Click

        Dim fs As New FullScreen
        Try
            General.DoEvents()
            ' The helper returns a multi-frame result, and only its first frame is displayed.
            fs.FullScreenImage.Source = getImageFromControl(CanvasOuter, ".bmp", 90, "", CInt(CanvasPreview.ActualWidth), CInt(CanvasPreview.ActualHeight)).Frames(0)
            fs.ShowDialog()
            If FitScreenMode = False Then
                FullSize()

            Else
                FitScreen()

            End If
        Catch ex As Exception
            ' On any failure it closes the window if it is still active, shows localized phrase
            ' 18, and restores the same zoom mode as the success path.
            If fs.IsActive Then
                fs.Close()
            End If
            MsgBox(General.Phrases("18"))
            If FitScreenMode = False Then
                FullSize()

            Else
                FitScreen()
            End If
        End Try


    End Sub

    ''' <summary>
    ''' Sizes Viewbox1 to the preview image and shrinks it to fit the primary screen while keeping
    ''' the aspect ratio. For a 4000x2000 image on a 1920x1080 screen, the ratio 2.0 exceeds 1.78,
    ''' so the width becomes 1920 and the height 1920*2000/4000 = 960. imgPreview.Source must be set
    ''' before this is called.
    ''' </summary>
    Private Sub SetHeightAndWidth()

        If imgPreview.Source.Width > Forms.Screen.PrimaryScreen.Bounds.Width Or imgPreview.Source.Height > Forms.Screen.PrimaryScreen.Bounds.Height Then

            If (imgPreview.Source.Width / imgPreview.Source.Height) > (Forms.Screen.PrimaryScreen.Bounds.Width / Forms.Screen.PrimaryScreen.Bounds.Height) Then
                Viewbox1.Width = Forms.Screen.PrimaryScreen.Bounds.Width
                Viewbox1.Height = (Viewbox1.Width * imgPreview.Source.Height) / imgPreview.Source.Width

            Else

                Viewbox1.Height = Forms.Screen.PrimaryScreen.Bounds.Height
                Viewbox1.Width = (Viewbox1.Height * imgPreview.Source.Width) / imgPreview.Source.Height

            End If

            ' Fill does not distort the image here, because the box already has the image's aspect
            ' ratio.
            Viewbox1.Stretch = Stretch.Fill

        Else
            Viewbox1.Width = imgPreview.Source.Width
            Viewbox1.Height = imgPreview.Source.Height
            ' Images that fit on screen are shown at their native size.
            Viewbox1.Stretch = Stretch.None

        End If

    End Sub

    ''' <summary>
    ''' Removes a Text or QRCode watermark whose text is empty or only whitespace; other types are
    ''' never removed. wmrk.Text must not be Nothing, because Trim is called on it.
    ''' </summary>
    Private Sub RemoveEmptyWaterMarks(ByVal wmrk As Watermark)

        If wmrk.LabelName IsNot Nothing Then
            If wmrk.Type = WatermarkType.Text Or wmrk.Type = WatermarkType.QRCode Then
                If String.IsNullOrEmpty(wmrk.Text.Trim) Then
                    RemoveWaterMark(wmrk)

                End If

            End If

        End If

    End Sub


    ''' <summary>
    ''' Checking and unchecking this menu item call the matching add and remove routines, so its
    ''' checked state decides which one runs.
    ''' </summary>
    Private Sub mniExplorerContext_Checked(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles mniExplorerContext.Checked

        AddToExplorer()

    End Sub


    Private Sub mniExplorerContext_Unchecked(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles mniExplorerContext.Unchecked

        RemoveFromExplorer()

    End Sub

    ''' <summary>
    ''' Public entry point for a batch of file paths. It restores the window if minimized and shows
    ''' it, adds each path, selects the first item if nothing is selected, and fits the image to the
    ''' screen. Any exception is logged and skips the paths left in the batch.
    ''' </summary>
    Public Sub AddImages(ByVal Images() As String)
        Try

            ImageAmountMsg = False
            If Me.WindowState = windows.WindowState.Minimized Then
                WindowState = windows.WindowState.Normal
            End If
            Me.Show()

            For I As Integer = 0 To Images.Length - 1
                AddImageToList(Images(I))
            Next

            ' An existing selection is kept; only an unselected, non-empty list gets index 0.
            If lstImages.HasItems And lstImages.SelectedIndex = -1 Then
                lstImages.SelectedIndex = 0
            End If

            FitScreen()

        Catch ex As Exception
            LogError(ex)
        End Try

    End Sub

    Private Sub mnuImportSettings_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles mnuImportSettings.Click

        ImportOldSettings()

    End Sub

    Private Sub MenuItem10_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles MenuItem10.Click
        Dim frmAbout As New About
        frmAbout.ShowDialog()
    End Sub

    ''' <summary>
    ''' Mode is read again after the key dialog closes, so the status label changes as soon as the
    ''' dialog leaves Mode set to "Pro".
    ''' </summary>
    Private Sub mniRegister_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles mniRegister.Click
        Dim keyentry As New Key

        keyentry.ShowDialog()

        If Mode = "Pro" Then
            lblVersionStatus.Content = General.Phrases("206")
        End If

        Return

    End Sub

    Private Sub MenuItem11_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles MenuItem11.Click

        Process.Start("http://www.vendor.example/Contact.aspx?s=uMark")

    End Sub

    Private Sub mnuTips_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles mnuTips.Click
        Dim tips As New Tips
        tips.ShowDialog()
    End Sub

    Private Sub MenuItem12_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles MenuItem12.Click

        Process.Start("http://www.vendor.example/Products/umark/Videos.aspx")

    End Sub

    ''' <summary>
    ''' EnableControls reverses every change made here, the wait cursor included, so the two lists
    ''' must be kept in step when controls are added.
    ''' </summary>
    Private Sub DisableControls()
        btnAddFolder.IsEnabled = False
        btnAddWatermark.IsEnabled = False
        btnDelete.IsEnabled = False
        Button1.IsEnabled = False
        btnDeleteWaterMark.IsEnabled = False
        btnFullSize.IsEnabled = False
        btnFitScreen.IsEnabled = False
        btnZoomIn.IsEnabled = False
        btnZoomOut.IsEnabled = False
        btnFullScreen.IsEnabled = False

        btnMoveUp.IsEnabled = False
        btnMoveDown.IsEnabled = False
        btnDelete.IsEnabled = False
        Button3.IsEnabled = False
        btnSaveWatermark.IsEnabled = False
        Me.Cursor = Input.Cursors.Wait

        MenuItem5.IsEnabled = False
        MenuItem1.IsEnabled = False
        lvWatermarks.IsEnabled = False
        lstImages.ContextMenu.IsEnabled = False
        lvWatermarks.ContextMenu.IsEnabled = False

    End Sub
    Private Sub EnableControls()
        btnAddFolder.IsEnabled = True
        btnAddWatermark.IsEnabled = True
        btnDelete.IsEnabled = True
        Button1.IsEnabled = True
        btnDeleteWaterMark.IsEnabled = True
        btnFullSize.IsEnabled = True
        btnFitScreen.IsEnabled = True
        btnZoomIn.IsEnabled = True
        btnZoomOut.IsEnabled = True
        btnFullScreen.IsEnabled = True

        btnMoveUp.IsEnabled = True
        btnMoveDown.IsEnabled = True
        btnDelete.IsEnabled = True
        Button3.IsEnabled = True
        btnSaveWatermark.IsEnabled = True
        Me.Cursor = Input.Cursors.Arrow

        MenuItem5.IsEnabled = True
        MenuItem1.IsEnabled = True
        lvWatermarks.IsEnabled = True
        lstImages.ContextMenu.IsEnabled = True
        lvWatermarks.ContextMenu.IsEnabled = True

    End Sub

    Private Sub mniRemoveAllWatermarks_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles mniRemoveAllWatermarks.Click

        RemoveAllWateMarks()

    End Sub

    Private Sub mniRemoveSelectedWaterMark_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles mniRemoveSelectedWaterMark.Click

        RemoveSelectedWatermark()


    End Sub

    Private Sub mniRemoveSelectedImage_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles mniRemoveSelectedImage.Click

        RemoveSelectedImage()


    End Sub

    Private Sub mniRemoveAllImages_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles mniRemoveAllImages.Click

        RemoveAllImages()

    End Sub

    ''' <summary>
    ''' Clears the list and the preview, including the Tag path that auto-rotation reloads from,
    ''' hides the canvas, and then updates the editing and view controls.
    ''' </summary>
    Private Sub RemoveAllImages()
        lstImages.Items.Clear()
        imgPreview.Source = Nothing
        imgPreview.Tag = Nothing
        CanvasPreview.Visibility = Windows.Visibility.Hidden
        EnableDisableWaterMarkControls()
        DisableViewControls()

    End Sub
    ''' <summary>
    ''' Disables only the zoom and full-screen buttons; nothing in this method turns them back on.
    ''' </summary>
    Private Sub DisableViewControls()
        btnFitScreen.IsEnabled = False
        btnFullSize.IsEnabled = False

        btnZoomIn.IsEnabled = False
        btnZoomOut.IsEnabled = False
        btnFullScreen.IsEnabled = False
    End Sub

    Private Sub mniRemoveSelectedWaterMarks_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs)


        RemoveSelectedWatermark()

    End Sub

    Private Sub MenuItem13_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles MenuItem13.Click

        ' The help file path comes from the application folder, the Languages folder and the
        ' current Lang code; for example, Lang "en" opens the file in Languages\en.
        Process.Start(AppDomain.CurrentDomain.BaseDirectory & "Languages\" & Lang & "\uMark.chm")

    End Sub

    ''' <summary>
    ''' Asks the update service for the latest version string and compares it with the hard-coded
    ''' "4.0". Any exception, including a failed request or a string that cannot be parsed, shows
    ''' phrase 11.
    ''' </summary>
    Private Sub mnuCheckLatestVersion_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles mnuCheckLatestVersion.Click

        Dim UpdateControl As New Landaren.CheckUpdates

        Try
            Dim strLatestVersion As String = UpdateControl.GetLatestVersion("uMark Professional")

            ' For example, "4.1" gives 401, which is above 400, so the user is offered the
            ' download page.
            If (GetVersionValue(strLatestVersion) > GetVersionValue("4.0")) Then

                If MsgBox(General.Phrases("1"), MsgBoxStyle.YesNo + MsgBoxStyle.Question) = MsgBoxResult.Yes Then
                    Process.Start("http://www.vendor.example/Downloads.aspx")
                End If

            Else
                MsgBox(General.Phrases("28"), MsgBoxStyle.Information + MsgBoxStyle.OkOnly)
            End If
        Catch ex As Exception
            MsgBox(General.Phrases("11"), MsgBoxStyle.Exclamation)
        End Try

    End Sub

    ''' <summary>
    ''' Turns "major.minor" into major*100 + minor: "4.0" gives 400, "4.12" gives 412 and "5" gives
    ''' 500. Parts after the second are ignored, so "4.1.7" gives 401. Minor numbers must stay below
    ''' 100 for the order to hold, and non-numeric parts make CInt throw.
    ''' </summary>
    Private Function GetVersionValue(ByVal Str As String) As Integer
        Dim Values As String() = Str.Split("."c)

        If Values.Length = 1 Then
            Return CInt(Values(0)) * 100
        Else
            Return CInt(Values(0)) * 100 + CInt(Values(1))
        End If
    End Function

    Private Sub MenuItemFB_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles MenuItemFB.Click

        Process.Start("http://social.example/watermark-page")

    End Sub

    Private Sub Image4_MouseDown(ByVal sender As System.Object, ByVal e As System.Windows.Input.MouseButtonEventArgs) Handles Image4.MouseDown

        Process.Start("http://social.example/watermark-page")


    End Sub

    Private Sub Image5_MouseDown(ByVal sender As System.Object, ByVal e As System.Windows.Input.MouseButtonEventArgs) Handles Image5.MouseDown

        Process.Start("http://www.vendor.example/Products/uMark/Blog/")


    End Sub

    Private Sub Image6_MouseDown(ByVal sender As System.Object, ByVal e As System.Windows.Input.MouseButtonEventArgs) Handles Image6.MouseDown

        Process.Start("https://microblog.example/watermark-page")


    End Sub

    Private Sub Image7_MouseDown(ByVal sender As System.Object, ByVal e As System.Windows.Input.MouseButtonEventArgs) Handles Image7.MouseDown

        Process.Start("https://community.example/watermark-page/posts")


    End Sub

    Private Sub MenuItemWT_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles MenuItemWT.Click

        Process.Start("http://www.vendor.example/Products/uMark/Blog/")


    End Sub

    ''' <summary>
    ''' Shows the Tag text of the double-clicked list item as a warning message, and only when that
    ''' text is not empty.
    ''' </summary>
    Private Sub ListBoxItem1_MouseDoubleClick(ByVal sender As System.Object, ByVal e As System.Windows.Input.MouseButtonEventArgs)

        Dim Val As String = CStr(CType(sender, ListBoxItem).Tag)
        If Not String.IsNullOrEmpty(Val) Then

            MsgBox(Val, MsgBoxStyle.Exclamation)

        End If

    End Sub

    ''' <summary>
    ''' Sets the language first, then reads the AutoRotate setting for the current user. A missing
    ''' value or "1" counts as on, and "1" is written back so the setting exists afterwards.
    ''' </summary>
    Private Sub MainWindow_Initialized(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Me.Initialized

        SetLanguage()
        Dim AutoRotateStr As String = GetRegValue(Microsoft.Win32.Registry.CurrentUser, "Software\Landaren\uMark 4", "AutoRotate")
        If String.IsNullOrEmpty(AutoRotateStr) Or AutoRotateStr = "1" Then
            ' This raises the Checked handler, but that handler returns at once because the window
            ' has not loaded yet.
            mniAutoRotateImages.IsChecked = True
            SetRegValue(Microsoft.Win32.Registry.CurrentUser, "Software\Landaren\uMark 4", "AutoRotate", "1")
        Else
            mniAutoRotateImages.IsChecked = False
        End If

    End Sub

    Private Sub mniLanguage_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles mniLanguage.Click

        ' The language dialog is blocked only when Mode is exactly "Free".
        If Mode <> "Free" Then

            Dim frmLanguage = New SetLanguage

            frmLanguage.ShowDialog()

        Else
            ProFeatureLimitation("Language Selection is available only for Pro mode of uMark")
        End If

    End Sub
    ''' <summary>
    ''' The label's Tag carries its Watermark. The type chooses the shared settings dialog: shapes
    ''' and QR codes get their own dialogs, and every other type uses the general window, which
    ''' loads EXIF tags only for text. DoubleClickinProgress is set before the dialog opens and is
    ''' not cleared here.
    ''' </summary>
    Private Sub Handle_DoubleClick(ByVal sender As Object, ByVal e As System.Windows.Input.MouseButtonEventArgs)

        Dim lbl As Label = CType(sender, Label)


        DoubleClickinProgress = True
        Dim wmrk As Watermark = CType(lbl.Tag, Watermark)

        If wmrk.Type = WatermarkType.Shape Then
            ShapeSettings.Instance.WShape = wmrk
            ShapeSettings.Instance.Owner = Me
            ShapeSettings.Instance.ShowDialog()

        ElseIf wmrk.Type = WatermarkType.QRCode Then
            QRWindowSettings.Instance.WQRMark = wmrk
            QRWindowSettings.Instance.Owner = Me
            QRWindowSettings.Instance.ShowDialog()
        Else

            WatermarkSettingsWindow.Instance.WMark = wmrk
            If wmrk.Type = WatermarkType.Text Then
                WatermarkSettingsWindow.Instance.LoadEXIFTags()

            End If
            WatermarkSettingsWindow.Instance.Owner = Me
            WatermarkSettingsWindow.Instance.ShowDialog()

        End If

        ' Marks the double-click handled so parent elements do not also react to it.
        e.Handled = True

    End Sub

    ''' <summary>
    ''' Starts a drag only for watermarks tiled in neither direction. It stores where inside the
    ''' label the mouse was grabbed and captures the mouse, so move and up events keep reaching the
    ''' label even when the pointer leaves it.
    ''' </summary>
    Private Sub Handle_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Input.MouseButtonEventArgs)

        Dim lbl As Label = CType(sender, Label)


        Dim wmrk As Watermark = CType(lbl.Tag, Watermark)

        If Not wmrk.HorizontalTiling And Not wmrk.VerticalTiling Then

            OriginalLabelMousePos = e.GetPosition(lbl)

            DragLabel = lbl

            DragInProgress = True

            Mouse.Capture(lbl)

        End If

    End Sub

    ''' <summary>
    ''' The effects dialog is seeded with the current PhotoEffect, and AddEffects applies the
    ''' dialog's PhotoEffect however the dialog was closed.
    ''' </summary>
    Private Sub mniAddBorder_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles mniAddBorder.Click, mniAddBorder2.Click
        EffectsSettings.Instance.PhotoEffect = PhotoEffect
        EffectsSettings.Instance.Owner = Me
        EffectsSettings.Instance.ShowDialog()
        AddEffects(EffectsSettings.Instance.PhotoEffect, True)

    End Sub

    Private Sub RemoveAdorners()

        For I As Integer = 1 To CanvasPreview.Children.Count - 1
            Dim lbl As Label = CType(CanvasPreview.Children(I), Label)
            Dim wmrk As Watermark = CType(lbl.Tag, Watermark)

            If wmrk IsNot Nothing Then
                If wmrk.Type <> WatermarkType.Text Then

                End If
            End If

        Next

    End Sub

    ''' <summary>
    ''' Ends a drag started in Handle_MouseDown by releasing the capture and clearing the drag
    ''' state.
    ''' </summary>
    Private Sub Handle_MouseUp(ByVal sender As Object, ByVal e As System.Windows.Input.MouseButtonEventArgs)

        If DragInProgress = True Then
            DragLabel.ReleaseMouseCapture()
            DragInProgress = False
            DragLabel = Nothing
        End If

    End Sub

    ''' <summary>
    ''' Places the label so the grabbed point stays under the cursor. If the label was grabbed at
    ''' (10,5) and the cursor is at (200,120) on the canvas, the margin becomes (190,115).
    ''' </summary>
    Private Sub Handle_MouseMove(ByVal sender As Object, ByVal e As System.Windows.Input.MouseEventArgs)

        If DragInProgress = True Then

            ' Retrieve the coordinates of the mouse position.
            Dim Pos As System.Windows.Point = e.GetPosition(CanvasPreview)
            Dim pos1 As System.Windows.Point = e.GetPosition(CType(sender, UIElement))

            ' Move the Label to the mouse position during the drag operation.
            Dim leftOffset As Double = (Pos.X - OriginalLabelMousePos.X)
            Dim topOffset As Double = (Pos.Y - OriginalLabelMousePos.Y)


            ' Both coordinates must differ from the grab point inside the label; a move that
            ' leaves either coordinate unchanged is skipped.
            If pos1.X <> OriginalLabelMousePos.X And pos1.Y <> OriginalLabelMousePos.Y Then

                ' Top-left alignment makes the margin measure from the canvas's top-left corner,
                ' which matches how the offsets are computed.
                DragLabel.HorizontalAlignment = Windows.HorizontalAlignment.Left
                DragLabel.VerticalAlignment = Windows.VerticalAlignment.Top
                DragLabel.Margin = New Thickness(leftOffset, topOffset, 0, 0)

                Dim WMark As Watermark = CType(DragLabel.Tag, Watermark)
                ' Dragging turns any preset position into Custom, storing offsets rounded by CInt
                ' (halves round to even).
                WMark.Position = WatermarkPosition.Custom
                WMark.CustomPositionLeft = CInt(leftOffset)
                WMark.CustomPositionTop = CInt(topOffset)
                WMark = Nothing
            End If
        End If

    End Sub

    ''' <summary>
    ''' Returns False only in Free mode when exactly 50 images are listed, and True in every other
    ''' case.
    ''' </summary>
    Public Function CheckToAddImage() As Boolean
        Dim bShowMessage As Boolean = True
        If Mode = "Free" Then

            If lstImages.Items.Count = 50 Then
                bShowMessage = False

            End If

        End If

        Return bShowMessage

    End Function

    ''' <summary>
    ''' Returns False only in Free mode when exactly 2 watermarks are listed, and True in every
    ''' other case.
    ''' </summary>
    Public Function CheckToAddWatermark() As Boolean
        Dim bShowMessage As Boolean = True
        If Mode = "Free" Then

            If lvWatermarks.Items.Count = 2 Then
                bShowMessage = False

            End If

        End If

        Return bShowMessage

    End Function


    ''' <summary>
    ''' Maps the EXIF orientation value to a rotation: 3 gives 180, 6 gives 90 and 8 gives 270
    ''' degrees. Every other value, including the mirrored orientations, gives no rotation.
    ''' </summary>
    Public Function GetRotationFromOrientation(ByVal orientation As Integer) As Rotation

        Select Case orientation

            Case 3
                GetRotationFromOrientation = Rotation.Rotate180
            Case 6
                GetRotationFromOrientation = Rotation.Rotate90
            Case 8
                GetRotationFromOrientation = Rotation.Rotate270
            Case Else
                GetRotationFromOrientation = Rotation.Rotate0
        End Select

    End Function


#End Region

    Private Sub mniAutoRotateImages_Checked(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles mniAutoRotateImages.Checked

        ' Returns early while the window is still initializing, because MainWindow_Initialized
        ' sets IsChecked before loading.
        If Not IsLoaded Then
            Return
        End If

        Try
            SetRegValue(Microsoft.Win32.Registry.CurrentUser, "Software\Landaren\uMark 4", "AutoRotate", "1")

            If imgPreview.Tag IsNot Nothing Then


                ' Reloads the previewed file from its stored path so the rotation can be applied
                ' while it decodes.
                Dim strImageToRotate As String = CStr(imgPreview.Tag)
                Dim bmp As New BitmapImage
                bmp.BeginInit()
                ' Tag 274 is the EXIF Orientation tag of the file.
                Dim Orientation As Object = GetEXIFValue(274, strImageToRotate)

                bmp.UriSource = New Uri(strImageToRotate)

                ' An empty value means the file has no orientation, so the image is loaded
                ' unrotated.
                If Orientation.ToString <> "" Then

                    ' Rotation only takes effect because it is set between BeginInit and EndInit.
                    bmp.Rotation = GetRotationFromOrientation(CInt(Orientation))

                End If

                bmp.EndInit()
                imgPreview.Source = bmp

            End If
        Catch ex As Exception
            ' Any error is logged, and the preview keeps its previous image.
            LogError(ex)
        End Try

    End Sub
End Class
