' Drives the main window's image list, preview and watermark-adding commands. Image paths enter
' through the open-file dialog and AddImageToList, which stores each path as the text of a label
' inside a list item. Selecting an item reads that label back, loads the bitmap into the preview
' canvas, sizes the canvas and reapplies effects and watermarks. The add-watermark handlers give a
' fresh or reused Watermark to a shared settings dialog and read it back once the dialog closes.
' SetLanguage swaps menu and label text for localized phrases, and a timer tick can trigger an
' occasional update check.
Imports Microsoft.VisualBasic.FileIO.FileSystem
Imports Microsoft.Win32
Imports System.IO
Imports System.ComponentModel
Imports System.Security.Cryptography
Imports System.Xml.Serialization
Imports System.Windows.Threading
Imports System.Reflection.Assembly
Imports System.Windows.Media.Imaging
Imports System.Windows.Shapes
Imports System.Windows
Imports System.Windows.Input
Imports System.Windows.Controls
Imports System.Windows.Controls.Primitives

Partial Public Class MainWindow
    Inherits Window

    ''' <summary>
    ''' Replaces menu headers, labels and tooltips with entries from Phrases, looked up by string
    ''' key; several controls share a key so paired menu items show the same text.
    ''' </summary>
    Private Sub SetLanguage()

        Try
            ' When Lang is "en" nothing is reassigned, so every control keeps the text it already
            ' has.
            If Lang <> "en" Then
                MenuItem1.Header = Phrases("20")
                MenuItem5.Header = Phrases("46")
                mniOptions.Header = Phrases("49")
                mniHelp.Header = Phrases("23")
                MenuItem3.Header = Phrases("7")
                MenuItem9.Header = Phrases("5")
                mnuStartWatermarking.Header = Phrases("40")
                MenuItem2.Header = Phrases("19")
                mniAddTextWaterMark2.Header = Phrases("9")
                mniAddImageWaterMark2.Header = Phrases("6")
                mniAddSaveWateMarks.Header = Phrases("8")
                MenuItem6.Header = Phrases("35")
                MenuItem4.Header = Phrases("27")
                MenuItem8.Header = Phrases("26")
                MenuItem7.Header = Phrases("36")
                mnuImportSettings.Header = Phrases("25")
                mniExplorerContext.Header = Phrases("39")
                mniLanguage.Header = Phrases("50")
                MenuItem13.Header = Phrases("24")
                MenuItem12.Header = Phrases("43")
                MenuItem11.Header = Phrases("13")
                mnuTips.Header = Phrases("38")
                mniRegister.Header = Phrases("31")
                mnuCheckLatestVersion.Header = Phrases("12")
                MenuItem10.Header = Phrases("3")
                MenuItemFB.Header = Phrases("42")
                MenuItemWT.Header = Phrases("44")
                mniAutoRotateImages.Header = Phrases("227")

                lblActualSize.Content = Phrases("4")
                lblFitScreen.Content = Phrases("21")
                lblZoomIn.Content = Phrases("47")
                lblZoomOut.Content = Phrases("48")
                lblFullScreen.Content = Phrases("22")

                Image4.ToolTip = Phrases("42")
                Image5.ToolTip = Phrases("266")
                Image6.ToolTip = Phrases("264")
                Image7.ToolTip = Phrases("265")

                mniAddBorder.Header = Phrases("263")
                mniAddBorder2.Header = Phrases("263")
                mniAddShape.Header = Phrases("262")
                mniAddShape2.Header = Phrases("262")
                mniAddQRCode.Header = Phrases("276")
                mniAddQRCode2.Header = Phrases("276")

                'Set watermark context menu language
                Dim WaterMarkLangMnu As ContextMenu = Resources("WaterMarkContextMenu")
                ' Context menu items are reached by position, so these indices must match the item
                ' order of the WaterMarkContextMenu resource; positions 6, 9 and 12 are left
                ' alone, and a non-MenuItem at any cast index throws.
                CType(WaterMarkLangMnu.Items(0), MenuItem).Header = Phrases("9")
                CType(WaterMarkLangMnu.Items(1), MenuItem).Header = Phrases("6")
                CType(WaterMarkLangMnu.Items(2), MenuItem).Header = Phrases("262")
                CType(WaterMarkLangMnu.Items(3), MenuItem).Header = Phrases("276")
                CType(WaterMarkLangMnu.Items(5), MenuItem).Header = Phrases("8")
                CType(WaterMarkLangMnu.Items(4), MenuItem).Header = Phrases("263")
                CType(WaterMarkLangMnu.Items(7), MenuItem).Header = Phrases("35")
                CType(WaterMarkLangMnu.Items(8), MenuItem).Header = Phrases("33")
                CType(WaterMarkLangMnu.Items(10), MenuItem).Header = Phrases("27")
                CType(WaterMarkLangMnu.Items(11), MenuItem).Header = Phrases("26")
                CType(WaterMarkLangMnu.Items(13), MenuItem).Header = Phrases("36")
                WaterMarkLangMnu = Nothing

                'Set image context menu language
                Dim ImageLangMnu As ContextMenu = Resources("ImageContextMenu")
                ' Same position-based rule for the first four items of the ImageContextMenu
                ' resource.
                CType(ImageLangMnu.Items(0), MenuItem).Header = Phrases("7")
                CType(ImageLangMnu.Items(1), MenuItem).Header = Phrases("5")
                CType(ImageLangMnu.Items(2), MenuItem).Header = Phrases("34")
                CType(ImageLangMnu.Items(3), MenuItem).Header = Phrases("32")
                ImageLangMnu = Nothing

                'Set image area language
                mniActualSize.Header = Phrases("4")
                mniFitScreen.Header = Phrases("21")
                mniZoomIn.Header = Phrases("47")
                mniZoomout.Header = Phrases("48")
                mniFullScreen.Header = Phrases("22")

                'Set add images labels language
                lblAddImages.Content = Phrases("7")
                lblAddFolder.Content = Phrases("5")
                mniRemoveSelectedImage.Header = Phrases("34")
                mniRemoveAllImages.Header = Phrases("32")

                'Set water mark labels language
                lblAddWatermark.Content = Phrases("10")
                mniAddTextWatermark.Header = Phrases("9")
                mniAddImageWatermark.Header = Phrases("6")
                mniAddSavedWatermark.Header = Phrases("8")
                btnMoveUp.ToolTip = Phrases("27")
                btnMoveDown.ToolTip = Phrases("26")
                btnSaveWatermark.ToolTip = Phrases("36")
                mniRemoveSelectedWaterMark.Header = Phrases("35")
                mniRemoveAllWatermarks.Header = Phrases("33")

                'Set start watermarking button
                lblStart.Content = Phrases("40")


                ' These run after the earlier assignments, so the start label and the start menu
                ' header end up showing phrase 279.
                lblStart.Content = Phrases("279")
                mnuStartWatermarking.Header = Phrases("279")

            End If

        Catch ex As Exception
            ' An exception stops all remaining assignments, leaving those controls with their
            ' previous text, and is only logged.
            LogError(ex)
        End Try

    End Sub

    Private Sub VersionTimer_Tick(ByVal Sender As Object, ByVal e As EventArgs)
        ' Stopping the sending timer first makes each start of the timer lead to a single check.
        CType(Sender, DispatcherTimer).Stop()
        LatestVersionCheck()
    End Sub

    Private Sub LatestVersionCheck()

        ' No check or dialog is shown while watermarking is running.
        If WaterMarkInProgress Then Exit Sub

        ' Any exception from the check or the dialog is swallowed without being logged, unlike the
        ' other handlers in this file.
        Try
            Dim Rnd As New Random
            ' Next(1, 100) returns 1 to 99, so 33 of its 99 values pass and about one call in
            ' three contacts the update service.
            If Rnd.Next(1, 100) <= 33 Then

                Dim Ucheck As New Landaren.CheckUpdates, UpdateVersion As String
                UpdateVersion = Ucheck.GetLatestVersion("uMark Professional")

                ' Both strings go through GetVersionValue so they compare numerically; the dialog
                ' appears only when the reported version is higher than the fixed baseline.
                If GetVersionValue(UpdateVersion) > GetVersionValue("4.0") Then
                    Dim NewVersionB As New NewVersion
                    NewVersionB.ShowDialog()
                    NewVersionB = Nothing
                End If
            End If
            Rnd = Nothing
        Catch

        End Try

    End Sub

    Private Sub Button1_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles Button1.Click
        Try
            ' Resetting this flag lets the image-limit notice in AddImageToList appear once per
            ' file-dialog session instead of once per rejected file.
            ImageAmountMsg = False

            Dim OpenFileDlg As New OpenFileDialog
            OpenFileDlg.Filter = "Images|*.jpg; *.jpeg; *.bmp; *.png; *.gif; *.tif; *.tiff"
            OpenFileDlg.Filter += "|BMP Images|*.bmp"
            OpenFileDlg.Filter += "|GIF Images|*.gif"
            OpenFileDlg.Filter += "|JPG Images|*.jpg; *.jpeg"
            OpenFileDlg.Filter += "|PNG Images|*.png"
            OpenFileDlg.Filter += "|TIFF Images|*.tif; *.tiff"

            OpenFileDlg.Multiselect = True

            ' Starts the dialog in the folder saved from the previous successful selection, if one
            ' was stored.
            Dim LastImagePath As String = GetRegValue(Registry.CurrentUser, "Software\Landaren\uMark 4", "LastImagesPath")
            If Not String.IsNullOrEmpty(LastImagePath) Then
                OpenFileDlg.InitialDirectory = LastImagePath
            End If

            Dim FN As String = ""
            If OpenFileDlg.ShowDialog() = True Then
                'Image Selected
                For Each selectedFileName As String In OpenFileDlg.FileNames
                    AddImageToList(selectedFileName)
                    ' After the loop FN holds the last selected file; ShowDialog returning True
                    ' guarantees at least one, so GetDirectoryName below gets a real path.
                    FN = selectedFileName
                Next

                SetRegValue(Registry.CurrentUser, "Software\Landaren\uMark 4", "LastImagesPath", System.IO.Path.GetDirectoryName(FN))

                ' Selecting the first item raises lstImages_SelectionChanged, which loads the
                ' preview when nothing was selected before.
                If lstImages.HasItems And lstImages.SelectedIndex = -1 Then lstImages.SelectedIndex = 0

            End If
        Catch ex As Exception
            LogError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Appends one path to lstImages unless it is already listed or the free-mode limit is reached;
    ''' each item is a StackPanel holding an icon at child 0 and a label with the full path at child
    ''' 1, a layout lstImages_SelectionChanged relies on.
    ''' </summary>
    Private Sub AddImageToList(ByVal ImgPath As String)

        Dim IsInList As Boolean = False
        Dim i As Integer
        Dim ToolTipString As String

        Try
            ' In unregistered free mode the list stops growing at exactly 50 items; the notice is
            ' shown only while ImageAmountMsg is False, and Exit Sub skips the control refresh at
            ' the end.
            If Not IsRegistered AndAlso Mode = "Free" AndAlso lstImages.Items.Count = 50 Then
                If Not ImageAmountMsg Then
                    ProFeatureLimitation(Phrases("195"))
                    ImageAmountMsg = True
                End If
                Exit Sub
            End If

            If lstImages.Items.Count > 0 Then

                ' Duplicates are found by comparing the new path with each item's label text, so
                ' the same file given as a differently written path is added again.
                For i = 0 To lstImages.Items.Count - 1
                    Dim stkp As StackPanel = lstImages.Items.Item(i).content
                    ToolTipString = CStr(CType(stkp.Children(1), Label).Content)
                    If ToolTipString = ImgPath Then
                        IsInList = True
                        Exit For
                    End If
                Next

            End If

            If Not IsInList Then

                'Canvas Stack
                CanvasPreview.Visibility = Visibility.Visible

                Dim stkp As New StackPanel
                Dim imge As New Image
                Dim lbl As New Label
                Dim lstitm As New ListBoxItem

                stkp.Orientation = Orientation.Horizontal
                Dim Uri2 As New Uri("/uMark4;component/Images/uMark16.png", UriKind.Relative)

                lbl.Content = ImgPath
                imge.Source = New BitmapImage(Uri2)

                imge.Width = 16
                imge.Height = 16
                lbl.Padding = New Thickness(0)
                lbl.Margin = New Thickness(4, 0, 0, 0)

                stkp.Children.Add(imge)
                stkp.Children.Add(lbl)

                lstitm.Content = stkp

                ' Each new item gets its own double-click handler, since these items are built in
                ' code rather than markup.
                AddHandler lstitm.MouseDoubleClick, AddressOf ListBoxItem1_MouseDoubleClick

                lstImages.Items.Add(lstitm)
                'End Canvas Stack

            End If

        Catch ex As Exception
            LogError(ex)
        End Try

        ' Runs after an add, after a duplicate is skipped and after a logged exception, but not
        ' after the limit exit above.
        EnableDisableWaterMarkControls()

    End Sub

    ''' <summary>
    ''' Both shape menu items open the shared ShapeSettings dialog with a new shape Watermark and
    ''' read its WShape back after the modal dialog closes.
    ''' </summary>
    Private Sub mniAddShape_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles mniAddShape.Click, mniAddShape2.Click
        Dim w As New Watermark(WatermarkType.Shape)
        ShapeSettings.Instance.WShape = w
        ShapeSettings.Instance.Owner = Me
        ShapeSettings.Instance.ShowDialog()
        w = ShapeSettings.Instance.WShape
    End Sub

    Private Sub lstImages_KeyDown(ByVal sender As System.Object, ByVal e As System.Windows.Input.KeyEventArgs) Handles lstImages.KeyDown
        ' Delete removes the selected image; other keys fall through to the list's default
        ' handling.
        If e.Key = System.Windows.Input.Key.Delete Then RemoveSelectedImage()
    End Sub

    Private Sub lstImages_SelectionChanged(ByVal sender As System.Object, ByVal e As System.Windows.Controls.SelectionChangedEventArgs) Handles lstImages.SelectionChanged

        ' While watermarking runs, selection changes leave CurrentImage and the preview unchanged.
        If WaterMarkInProgress Then Exit Sub

        Try
            If lstImages.SelectedIndex >= 0 Then

                CurrentImage = lstImages.SelectedIndex

                ' Reads the path back from the label at child 1 of the item built in
                ' AddImageToList.
                Dim stkp As StackPanel = lstImages.SelectedItem.content
                Dim str As String = CType(stkp.Children(1), Label).Content
                PreviewImage = str


                Dim BitPhoto As New BitmapImage
                BitPhoto.BeginInit()
                ' New Uri(str) needs an absolute path, which the open-file dialog supplies.
                BitPhoto.UriSource = New Uri(str)

                'Set image rotation from the EXIF orientation property if mniAutoRotateImages is checked
                Dim orntPropID As Integer = 274, orientObjValue As Object
                ' Property 274 is the EXIF orientation tag, per the comment above; rotation
                ' applies only when the value is not empty and auto-rotate is checked.
                orientObjValue = GetEXIFValue(orntPropID, str)
                If orientObjValue.ToString <> "" Then
                    If mniAutoRotateImages.IsChecked Then BitPhoto.Rotation = GetRotationFromOrientation(CType(orientObjValue, Integer))
                End If

                ' Rotation must be set before EndInit, because BitmapImage applies its settings
                ' when initialization ends.
                BitPhoto.EndInit()

                imgPreview.Source = BitPhoto
                imgPreview.Tag = str

                ' The preview and canvas take the bitmap's pixel size, so zoom later works from
                ' the image's native dimensions.
                imgPreview.Width = BitPhoto.PixelWidth
                imgPreview.Height = BitPhoto.PixelHeight

                CanvasPreview.Width = imgPreview.Width
                CanvasPreview.Height = imgPreview.Height

                ' With watermarks allowed on the border, the working area includes border
                ' thickness: an 800-pixel-wide image with 20-pixel left and right borders gives an
                ' ActualWidth of 840.
                If PhotoEffect.ApplyWatermarkOnBorder Then
                    ActualWidth = imgPreview.Width + PhotoEffect.LeftBorderThickness + PhotoEffect.RightBorderThickness
                    ActualHeight = imgPreview.Height + PhotoEffect.TopBorderThickness + PhotoEffect.BottomBorderThickness
                Else
                    ActualWidth = imgPreview.Width
                    ActualHeight = imgPreview.Height
                End If

                ' Effects are applied before RefreshWatermarks so the watermarks are redrawn
                ' against the freshly sized canvas.
                AddEffects(PhotoEffect, True)

                RefreshWatermarks()

                ' The zoom and view buttons start disabled and are enabled only once, on the first
                ' image that loads.
                If btnFitScreen.IsEnabled = False Then
                    btnFitScreen.IsEnabled = True
                    btnFullSize.IsEnabled = True
                    btnZoomIn.IsEnabled = True
                    btnZoomOut.IsEnabled = True
                    btnFullScreen.IsEnabled = True
                End If

                ' Keeps whichever view mode was last active, fitted or actual size, for the new
                ' image.
                If FitScreenMode Then
                    FitScreen()
                Else
                    FullSize()
                End If

            End If

        Catch ex As Exception
            LogError(ex)
        End Try

    End Sub

    Private Sub MenuItem2_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles MenuItem2.Click
        ' Ends the whole application, not just this window.
        Application.Current.Shutdown()
    End Sub

    Private Sub btnAddWatermark_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles btnAddWatermark.Click
        Try
            ' Opens the add-watermark popup anchored above the button rather than in a separate
            ' window.
            mnuAddWatermark.PlacementTarget = btnAddWatermark
            mnuAddWatermark.Placement = PlacementMode.Top
            mnuAddWatermark.IsOpen = True
        Catch ex As Exception
            LogError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Both text menu items go through this handler; CheckToAddWatermark decides whether another
    ''' watermark is allowed, otherwise the pro-feature notice is shown.
    ''' </summary>
    Private Sub mniAddTextWatermark_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles mniAddTextWatermark.Click, mniAddTextWaterMark2.Click
        Try
            If CheckToAddWatermark() Then
                Dim w As New Watermark(WatermarkType.Text)

                ' When the previous watermark has the same type, it is reused with its label name,
                ' text and image path cleared, so its other settings carry over into the new one;
                ' otherwise the new blank watermark is used.
                If Not PreviousWatermark Is Nothing Then
                    If PreviousWatermark.Type = WatermarkType.Text Then
                        PreviousWatermark.LabelName = Nothing
                        PreviousWatermark.Text = ""
                        PreviousWatermark.ImagePath = ""
                        WatermarkSettingsWindow.Instance.WMark = PreviousWatermark
                    Else
                        WatermarkSettingsWindow.Instance.WMark = w
                    End If
                Else
                    WatermarkSettingsWindow.Instance.WMark = w
                End If

                ' EXIF tags are reloaded only for text watermarks, and before the dialog opens so
                ' the dialog lists values for the current state.
                WatermarkSettingsWindow.Instance.LoadEXIFTags()
                WatermarkSettingsWindow.Instance.Owner = Me
                WatermarkSettingsWindow.Instance.ShowDialog()
                ' The dialog may replace or fill WMark, so the result is read back from the shared
                ' instance after the modal call returns.
                w = WatermarkSettingsWindow.Instance.WMark
                ' RemoveEmptyWaterMarks gets the watermark returned by the dialog, so it also sees
                ' the case where the dialog was closed without content.
                RemoveEmptyWaterMarks(w)
            Else
                ProFeatureLimitation(Phrases("196"))
            End If
        Catch ex As Exception
            LogError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Same flow as the text handler for image watermarks, except no EXIF tags are loaded before
    ''' the dialog opens.
    ''' </summary>
    Private Sub mniAddImageWatermark_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles mniAddImageWaterMark2.Click, mniAddImageWatermark.Click
        Try
            If CheckToAddWatermark() Then
                Dim w As New Watermark(WatermarkType.Image)

                If Not PreviousWatermark Is Nothing Then
                    If PreviousWatermark.Type = WatermarkType.Image Then
                        PreviousWatermark.LabelName = Nothing
                        PreviousWatermark.Text = ""
                        PreviousWatermark.ImagePath = ""
                        WatermarkSettingsWindow.Instance.WMark = PreviousWatermark
                    Else
                        WatermarkSettingsWindow.Instance.WMark = w
                    End If
                Else
                    WatermarkSettingsWindow.Instance.WMark = w
                End If

                WatermarkSettingsWindow.Instance.Owner = Me
                WatermarkSettingsWindow.Instance.ShowDialog()
                w = WatermarkSettingsWindow.Instance.WMark
                RemoveEmptyWaterMarks(w)
            Else
                ProFeatureLimitation(Phrases("196"))
            End If
        Catch ex As Exception
            LogError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' QR code watermarks use the same reuse-or-new rule, but go through the separate
    ''' QRWindowSettings dialog and its WQRMark property.
    ''' </summary>
    Private Sub mniAddQRCode_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles mniAddQRCode.Click, mniAddQRCode2.Click
        Try
            If CheckToAddWatermark() Then
                Dim w As New Watermark(WatermarkType.QRCode)

                If Not PreviousWatermark Is Nothing Then
                    If PreviousWatermark.Type = WatermarkType.QRCode Then
                        PreviousWatermark.LabelName = Nothing
                        PreviousWatermark.Text = ""
                        PreviousWatermark.ImagePath = ""
                        QRWindowSettings.Instance.WQRMark = PreviousWatermark
                    Else
                        QRWindowSettings.Instance.WQRMark = w
                    End If
                Else
                    QRWindowSettings.Instance.WQRMark = w
                End If

                QRWindowSettings.Instance.Owner = Me
                QRWindowSettings.Instance.ShowDialog()

                w = QRWindowSettings.Instance.WQRMark
                RemoveEmptyWaterMarks(w)
            Else
                ProFeatureLimitation(Phrases("196"))
            End If
        Catch ex As Exception
            LogError(ex)
        End Try
    End Sub

End Class
