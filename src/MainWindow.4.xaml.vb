' Code-behind for the main window's batch watermarking: it renders each listed image with its
' effects and watermarks, saves the result and marks the item as done or failed. Clicking start
' copies the options from OutputOptionsWindow into OutputFormat and starts ProcessWaterMarks on a
' background thread. That thread marshals each GetListItem call to the UI thread through the
' dispatcher, and GetListItem loads the image, sizes the canvas, works out the output size and
' name, and calls SaveImageOfControl. The counters FailedImages and SuccessiveFailed and the text
' SaveError are shared between these methods. The remaining handlers add images from files or
' folders, reorder or remove watermark entries together with their labels on CanvasPreview, and
' save the watermark set under a name.
Imports System.Drawing.Imaging
Imports System.IO
Imports System.Threading
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Media
Imports System.Windows.Media.Imaging
Imports System.Windows.Threading
Imports System.Linq
Imports System.Windows.Markup
Partial Public Class MainWindow
    Inherits System.Windows.Window

    ''' <summary>
    ''' Renders the Viewbox at its current ActualWidth and ActualHeight at 96 DPI into a bitmap
    ''' frame. Measure and Arrange run first so the control is laid out at exactly the size of the
    ''' target bitmap before Render captures it.
    ''' </summary>
    Private Function getFullScreenImage(ByVal controlToConvert As Viewbox) As BitmapEncoder
        Dim controlTransform As System.Windows.Media.Transform = controlToConvert.LayoutTransform

        Dim pngEncoder As BitmapEncoder = Nothing
        Dim bitmapSize As New Size(controlToConvert.ActualWidth, controlToConvert.ActualHeight)
        controlToConvert.Measure(bitmapSize)
        controlToConvert.Arrange(New Rect(bitmapSize))

        Dim renderTargetBitmap As New RenderTargetBitmap(CType(bitmapSize.Width, Integer), CType(bitmapSize.Height, Integer), 96, 96, PixelFormats.[Default])

        renderTargetBitmap.Render(controlToConvert)
        pngEncoder.Frames.Add(BitmapFrame.Create(renderTargetBitmap))

        Return pngEncoder
    End Function

    ''' <summary>
    ''' Writes the rendered grid to fileName and returns True on success; on any exception it stores
    ''' the message in SaveError and returns False, so callers read SaveError only after a failure.
    ''' SaveError is cleared at the start so a success leaves no stale text.
    ''' </summary>
    Private Function SaveImageOfControl(ByVal controlToConvert As Grid, ByVal fileName As String, ByVal Quality As Integer, ByVal OriginalFileName As String, ByVal Width As Integer, ByVal Height As Integer) As Boolean
        Try
            SaveError = ""
            If IO.File.Exists(fileName) Then IO.File.Delete(fileName)
            Using outStream As New System.IO.FileStream(fileName, IO.FileMode.Create)
                ' The encoder is chosen from the target extension and built at the requested Width
                ' and Height from OriginalFileName. It is written while the stream is open, and
                ' the stream is closed by Using before the file is touched again below.
                Dim pngEncoder As BitmapEncoder = getImageFromControl(controlToConvert, IO.Path.GetExtension(fileName), Quality, OriginalFileName, Width, Height)

                pngEncoder.Save(outStream)
                pngEncoder = Nothing
                GC.Collect()

            End Using

            Dim originalExtension As String = IO.Path.GetExtension(OriginalFileName).Trim.ToLower
            Dim targetExtension As String = IO.Path.GetExtension(fileName).Trim.ToLower

            ' Metadata is copied only when both the source and the target are JPEG. For example,
            ' source ".JPG" and target ".jpeg" qualify because both are trimmed and lowercased
            ' first.
            If (originalExtension = ".jpg" Or originalExtension = ".jpeg") And _
                (targetExtension = ".jpg" Or targetExtension = ".jpeg") Then


                Dim exiftool As String = System.AppDomain.CurrentDomain.BaseDirectory & "exift.x"
                Dim ouput, errorText As String

                Using CommandLineProcess As New System.Diagnostics.Process()
                    CommandLineProcess.StartInfo.FileName = exiftool
                    ' The arguments copy the tags from the original file into the new one in
                    ' place, set Orientation to the numeric value 1 and clear the embedded
                    ' thumbnail. Orientation is reset because the pixels were already rendered
                    ' from the loaded bitmap, so a viewer should not rotate them again.
                    CommandLineProcess.StartInfo.Arguments = "-overwrite_original -tagsFromFile  """ & OriginalFileName & """ -Orientation=1 -thumbnailimage= -n """ & fileName & """"
                    CommandLineProcess.StartInfo.CreateNoWindow = True
                    CommandLineProcess.StartInfo.UseShellExecute = False
                    CommandLineProcess.StartInfo.RedirectStandardOutput = True
                    CommandLineProcess.StartInfo.RedirectStandardError = True
                    CommandLineProcess.Start()
                    ' Both output streams are read to the end, so control returns only after the
                    ' tool has finished writing, and only then is the backup file checked.
                    ouput = CommandLineProcess.StandardOutput.ReadToEnd()
                    errorText = CommandLineProcess.StandardError.ReadToEnd()

                End Using
                ' Removes a leftover backup copy named after the target plus "_original" so that
                ' it does not end up in the output folder.
                If IO.File.Exists(fileName & "_original") Then IO.File.Delete(fileName & "_original")

            End If

            GC.Collect()
            GC.Collect()

        Catch ex As Exception
            SaveError = ex.Message
            Return False
        End Try
        Return True
    End Function

    ''' <summary>
    ''' Processes list item i: it loads the image, applies the effects and watermarks, and saves the
    ''' result when an output path is set. The return value tells ProcessWaterMarks whether the item
    ''' was saved. The call must run on the UI thread because it reads and changes controls.
    ''' CurrentImage is set to i before anything else.
    ''' </summary>
    Private Function GetListItem(ByVal i As Integer) As Boolean
        Try
            Dim FullScreenFile As String = ""
            Dim SmallFile As String = ""
            Dim li As ListBoxItem = lstImages.Items.Item(i)
            CurrentImage = i
            Dim st As StackPanel = li.Content
            lstImages.ScrollIntoView(li)
            ' The second child of the item's StackPanel is the Label that holds the full path; the
            ' first child is the status icon Image that is changed further down.
            Dim FileName As String = CStr(CType(st.Children(1), Label).Content)
            If String.IsNullOrEmpty(FileName.ToString) = False Then

                ' i becomes 1-based here, so the first item is numbered 1 in the rename tokens
                ' below.
                i = i + 1
                Dim myBitmapImage1 = New BitmapImage()
                myBitmapImage1.BeginInit()
                myBitmapImage1.UriSource = New Uri(FileName)
                ' EXIF tag 274 is read from the file, and rotation is applied to the bitmap only
                ' when the value is non-empty and auto-rotate is checked in the menu. The rotation
                ' must be set between BeginInit and EndInit to take effect.
                Dim Orientation As Object = uMark4.General.GetEXIFValue(274, FileName)
                If Not Orientation.ToString = "" AndAlso mniAutoRotateImages.IsChecked Then
                    myBitmapImage1.Rotation = GetRotationFromOrientation(CInt(Orientation))
                End If
                myBitmapImage1.EndInit()

                Dim newHeight As Integer
                Dim newWidth As Integer
                Dim folder As String = ""
                Dim Extension As String
                ' With "Same" the source extension is kept, including its case; any other format
                ' name gets a dot in front, so "png" becomes ".png".
                If OutputFormat.OutputFormat = "Same" Then
                    Extension = IO.Path.GetExtension(FileName)
                Else
                    Extension = "." & OutputFormat.OutputFormat
                End If
                imgPreview.Source = myBitmapImage1
                imgPreview.Tag = FileName
                imgPreview.Width = myBitmapImage1.PixelWidth
                imgPreview.Height = myBitmapImage1.PixelHeight
                ' With the watermark on the border the canvas matches the image; otherwise the
                ' border thicknesses are added. For example, a 1000-pixel-wide image with left and
                ' right borders of 20 each gives a canvas 1040 wide.
                If PhotoEffect.ApplyWatermarkOnBorder Then
                    CanvasPreview.Width = myBitmapImage1.PixelWidth
                    CanvasPreview.Height = myBitmapImage1.PixelHeight
                Else
                    CanvasPreview.Width = myBitmapImage1.PixelWidth + PhotoEffect.LeftBorderThickness + PhotoEffect.RightBorderThickness
                    CanvasPreview.Height = myBitmapImage1.PixelHeight + PhotoEffect.TopBorderThickness + PhotoEffect.BottomBorderThickness
                End If
                ActualWidth = imgPreview.Width
                ActualHeight = imgPreview.Height


                ' Output size rules: with Percentage, 4000x3000 at 50 and 50 gives 2000x1500. With
                ' Absolute and aspect ratio kept, a zero in one field derives it from the other.
                ' When both fields are set, the side that limits the fit wins: 4000x3000 into
                ' 800x800 has a ratio of 1.33, which is above 1, so the width becomes 800 and the
                ' height 600. Results are rounded to Integer on assignment.
                If OutputFormat.ResizeImage Then
                    If OutputFormat.ResizeFormat = OutputOptions.ResizeType.Precentage Then
                        newWidth = myBitmapImage1.PixelWidth * OutputFormat.ResizeWidth / 100
                        newHeight = myBitmapImage1.PixelHeight * OutputFormat.ResizeHeight / 100
                    ElseIf OutputFormat.ResizeFormat = OutputOptions.ResizeType.Absolute Then
                        If OutputFormat.AspectRatio = True Then
                            If OutputFormat.ResizeHeight = 0 And OutputFormat.ResizeWidth <> 0 Then
                                newWidth = OutputFormat.ResizeWidth
                                newHeight = (newWidth * myBitmapImage1.PixelHeight) / myBitmapImage1.PixelWidth
                            ElseIf OutputFormat.ResizeHeight <> 0 And OutputFormat.ResizeWidth = 0 Then
                                newHeight = OutputFormat.ResizeHeight
                                newWidth = (newHeight * myBitmapImage1.PixelWidth) / myBitmapImage1.PixelHeight
                            ElseIf OutputFormat.ResizeWidth <> 0 And OutputFormat.ResizeHeight <> 0 Then
                                ' if the ratio is wide (only want to resize by width)
                                If myBitmapImage1.PixelWidth / myBitmapImage1.PixelHeight > OutputFormat.ResizeWidth / OutputFormat.ResizeHeight Then
                                    newWidth = OutputFormat.ResizeWidth
                                    newHeight = (newWidth * myBitmapImage1.PixelHeight) / myBitmapImage1.PixelWidth
                                Else
                                    newHeight = OutputFormat.ResizeHeight
                                    newWidth = (newHeight * myBitmapImage1.PixelWidth) / myBitmapImage1.PixelHeight
                                End If
                            End If
                        Else
                            newWidth = OutputFormat.ResizeWidth
                            newHeight = OutputFormat.ResizeHeight
                        End If
                    End If
                    ' Applies only to Absolute resizing. If either computed side exceeds the
                    ' source, both sides fall back to the original size, not a clamped one.
                    If OutputFormat.DontEnlargeSmallImage = True And OutputFormat.ResizeFormat = OutputOptions.ResizeType.Absolute Then
                        If newWidth > myBitmapImage1.PixelWidth Or newHeight > myBitmapImage1.PixelHeight Then
                            newWidth = myBitmapImage1.PixelWidth
                            newHeight = myBitmapImage1.PixelHeight
                        End If
                    End If


                Else
                    newHeight = myBitmapImage1.PixelHeight
                    newWidth = myBitmapImage1.PixelWidth
                End If

                ' Effects, watermarks and the pending UI work run before SaveImageOfControl
                ' captures CanvasOuter, so the saved image reflects this item's own settings.
                AddEffects(PhotoEffect, True)
                RefreshWatermarks()
                DoEvents()

                If String.IsNullOrEmpty(SmallFile) = False And String.IsNullOrEmpty(FullScreenFile) = False Then

                    If IO.File.Exists(SmallFile) Then IO.File.Delete(SmallFile)

                End If

                Dim t As String = ""
                FullScreenFile = ""
                SmallFile = ""
                ' Tokens are replaced in sequence: [O] becomes the source name without its
                ' extension, and [#] through [####] become the 1-based index left-padded with
                ' zeros, so for item 7 [###] gives "007". [D] becomes today's month and day, each
                ' two digits, then the year; [DD] gives day, month, year. Without renaming, the
                ' source name is kept.
                If String.IsNullOrEmpty(OutputFormat.RenameFormat) = False And OutputFormat.Rename = True Then

                    t = OutputFormat.RenameFormat.Trim

                    t = t.Replace("[O]", IO.Path.GetFileNameWithoutExtension(FileName))
                    t = t.Replace("[#]", i.ToString)
                    t = t.Replace("[##]", AdjustLength(i.ToString, 2))
                    t = t.Replace("[###]", AdjustLength(i.ToString, 3))
                    t = t.Replace("[####]", AdjustLength(i.ToString, 4))
                    t = t.Replace("[D]", AdjustLength(DateTime.Today.Month.ToString, 2) & AdjustLength(DateTime.Today.Day.ToString, 2) & DateTime.Today.Year.ToString)
                    t = t.Replace("[DD]", AdjustLength(DateTime.Today.Day.ToString, 2) & AdjustLength(DateTime.Today.Month.ToString, 2) & DateTime.Today.Year.ToString)
                Else
                    t = IO.Path.GetFileNameWithoutExtension(FileName)
                End If

                ' Nothing is saved and no status icon changes when OutputPath is empty; in that
                ' case the function returns its default of False.
                If String.IsNullOrEmpty(OutputFormat.OutputPath) = False Then
                    Dim fi As Integer = lstImages.Items.IndexOf(FileName)
                    folder = OutputFormat.OutputPath


                    ' The extension comes from the chosen output format, or from the source file
                    ' when the format is "Same" (Same as source).
                    SmallFile = folder & "\" & t & Extension

                    Dim iconUri As Uri
                    ' A success resets SuccessiveFailed, and a failure increases both the total
                    ' count and the run of failures in a row, which ProcessWaterMarks checks after
                    ' each item. The item's icon shows a check mark or a cross.
                    If SaveImageOfControl(CanvasOuter, SmallFile, OutputFormat.jpegQuality, FileName, newWidth, newHeight) Then
                        GetListItem = True
                        iconUri = New Uri("/uMark4;component/Images/Checkmark1.gif", UriKind.Relative)
                        SuccessiveFailed = 0

                    Else
                        GetListItem = False
                        iconUri = New Uri("/uMark4;component/Images/x1.gif", UriKind.Relative)
                        FailedImages += 1
                        SuccessiveFailed += 1

                    End If

                    ' The item's Tag keeps the last save error text, which is empty after a
                    ' success.
                    li.Tag = SaveError
                    CType(st.Children(0), Image).Source = New BitmapImage(iconUri)

                End If


            End If

            Return GetListItem
        Catch ex As Exception
            LogError(ex)
            GetListItem = False
        End Try
    End Function

    ''' <summary>
    ''' Background worker for the whole list. It resets the counters, processes the items in order
    ''' through the dispatcher and then reports the result. WaterMarkInProgress is true while the
    ''' run is active and is cleared on both the normal path and the error path.
    ''' </summary>
    Private Sub ProcessWaterMarks()
        Try
            WaterMarkInProgress = True

            FailedImages = 0
            SuccessiveFailed = 0

            Dim done As Integer
            For i As Integer = 0 To lstImages.Items.Count - 1
                ' Invoke blocks this thread until GetListItem has finished on the UI thread, so
                ' the items are saved one at a time and the counters are current when they are
                ' checked below.
                If lstImages.Dispatcher.Invoke(New GetListBoxItem(AddressOf GetListItem), i) Then
                    done = done + 1
                End If

                ' The question is asked when the run of failures reaches exactly 3. If the user
                ' chooses to continue, the fourth and later failures in a row do not ask again
                ' until a success resets the count to 0. Choosing No stops the loop.
                If SuccessiveFailed = 3 Then
                    If MsgBox(Phrases("187") & Environment.NewLine & Environment.NewLine & Phrases("188") & Environment.NewLine & Environment.NewLine & Phrases("189"), MsgBoxStyle.YesNo) = MsgBoxResult.No Then
                        Exit For
                    End If
                End If

            Next


            ' Only a run with no failures shows the success message and opens Explorer on the
            ' output folder.
            If FailedImages = 0 Then
                MsgBox(Phrases("15"), MsgBoxStyle.Information)
                Process.Start("explorer.exe", OutputFormat.OutputPath)
            Else
                Dim Message As String
                Message = Phrases("14") & Environment.NewLine & Environment.NewLine
                Message += Phrases("190") & Environment.NewLine & Environment.NewLine
                Message += Phrases("191") & Environment.NewLine & Environment.NewLine
                Message += Phrases("192")

                MsgBox(Message, MsgBoxStyle.Exclamation)
            End If
            Me.Dispatcher.Invoke(New EnableDisableControls(AddressOf EnableControls))
            WaterMarkInProgress = False

        Catch ex As Exception
            MsgBox(Phrases("41") + ex.ToString)

            WaterMarkInProgress = False
        End Try
    End Sub

    ''' <summary>
    ''' Starts a run from the menu or the button. It requires at least one image, and it proceeds
    ''' only if the options dialog sets Proceed, which is reset to False before the dialog is shown.
    ''' </summary>
    Private Sub Button3_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles mnuStartWatermarking.Click, Button3.Click
        If lstImages.Items.Count < 1 Then
            MsgBox(Phrases("30"))
            Exit Sub
        End If

        OutputOptionsWindow.Instance.Proceed = False
        OutputOptionsWindow.Instance.ShowDialog()

        If OutputOptionsWindow.Instance.Proceed Then


            Try
                Dim iconUri As New Uri("/uMark4;component/Images/uMark16.png", UriKind.Relative)
                ' Every item's status icon is reset to the neutral image, so the check marks and
                ' crosses from an earlier run are cleared.
                For i As Integer = 0 To lstImages.Items.Count - 1
                    Dim li As ListBoxItem = lstImages.Items.Item(i)
                    Dim st As StackPanel = li.Content

                    CType(st.Children(0), Image).Source = New BitmapImage(iconUri)
                Next

                DisableControls()

                If SaveLastWatermark = True Then SaveLastWatermarkSettings()

                ' OutputFormat has to be assigned before the thread starts, because
                ' ProcessWaterMarks and GetListItem read it throughout the run.
                OutputFormat = OutputOptionsWindow.Instance.OutputFormat
                Dim T As New Thread(AddressOf ProcessWaterMarks)
                T.SetApartmentState(ApartmentState.STA)
                ' As a background thread it does not keep the application alive if the window
                ' closes during a run.
                T.IsBackground = True
                T.Start()


            Catch ex As Exception
                LogError(ex)
            End Try

        End If

    End Sub

    ''' <summary>
    ''' Left-pads a numeric string with zeros up to Len characters; a longer string is returned
    ''' unchanged, so "12345" with a Len of 4 stays "12345".
    ''' </summary>
    Private Function AdjustLength(ByVal Num As String, ByVal Len As Integer) As String


        If Num.ToString.Length < Len Then
            Do While Num.ToString.Length < Len
                Num = "0" & Num
            Loop
        End If

        Return Num
    End Function

    ''' <summary>
    ''' Joins the list entries with a semicolon after each one, so two entries a and b give "a;b;",
    ''' and an empty list gives an empty string.
    ''' </summary>
    Public Function GetImageList() As String
        GetImageList = ""
        Dim im As String
        For Each im In lstImages.Items
            GetImageList = GetImageList & im & ";"
        Next

    End Function

    Private Sub btnAddFolder_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles MenuItem9.Click, btnAddFolder.Click
        Try
            Main.ImageAmountMsg = False
            Dim AddFolder As New AddFolder

            If AddFolder.ShowDialog Then
                ' The dialog's extension text is split on semicolons, and each piece must match a
                ' lowercased extension including its dot, such as ".jpg", to be accepted.
                Dim ExtensionList = AddFolder.ExtensionList.Split(";")

                AddImagesfromFolder(AddFolder.Directory, ExtensionList, AddFolder.IncludeSubdirectories)

                ' The first image is selected only when nothing is selected yet, so an existing
                ' selection is kept.
                If lstImages.HasItems And lstImages.SelectedIndex = -1 Then
                    lstImages.SelectedIndex = 0
                End If
            End If
        Catch ex As Exception
            LogError(ex)
        End Try
    End Sub
    ''' <summary>
    ''' Adds the files in FolderName whose lowercased extension is in the list, then recurses into
    ''' the subfolders when asked. An error is logged and ends the scan of that folder only, because
    ''' each recursive call catches its own exceptions and its caller goes on with the next
    ''' subfolder.
    ''' </summary>
    Private Sub AddImagesfromFolder(ByVal FolderName As String, ByVal Extenstions() As String, ByVal IncludeSubdirectories As Boolean)
        Try
            For Each fileName In IO.Directory.GetFiles(FolderName)
                If Extenstions.Contains(IO.Path.GetExtension(fileName).ToLower) Then
                    AddImageToList(fileName)
                End If
            Next
            If IncludeSubdirectories Then
                For Each SubFolder In IO.Directory.GetDirectories(FolderName)
                    AddImagesfromFolder(SubFolder, Extenstions, IncludeSubdirectories)
                Next
            End If
        Catch ex As Exception
            LogError(ex)
        End Try
    End Sub

    Private Sub SaveLastWatermarkSettings()
        SaveSetting("LastWatermark", True)

    End Sub

    Private Sub MenuItem3_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles MenuItem3.Click
        Main.ImageAmountMsg = False


        Dim dlg As New Microsoft.Win32.OpenFileDialog
        dlg.Filter = "Images|*.jpg; *.jpeg; *.bmp; *.png; *.gif; *.tif; *.tiff"
        dlg.Filter += "|BMP Images|*.bmp"
        dlg.Filter += "|GIF Images|*.gif"
        dlg.Filter += "|JPG Images|*.jpg; *.jpeg"
        dlg.Filter += "|PNG Images|*.png"
        dlg.Filter += "|TIFF Images|*.tif; *.tiff"
        dlg.Multiselect = True


        If dlg.ShowDialog = True Then

            ' Every file chosen in the dialog is added in the order the dialog returns them, and
            ' the first item is selected only if nothing was selected before.
            For Each fileName In dlg.FileNames
                AddImageToList(fileName)
            Next


            If lstImages.HasItems And lstImages.SelectedIndex = -1 Then
                lstImages.SelectedIndex = 0
            End If
        End If
    End Sub

    Private Sub MenuItem4_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles MenuItem4.Click
        MoveUp()
    End Sub

    Private Sub MenuItem6_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles MenuItem6.Click
        RemoveSelectedWatermark()
    End Sub

    ''' <summary>
    ''' Swaps two watermark entries. It collects every Watermark from the item tags, takes each
    ''' one's label off CanvasPreview and clears the list, then re-adds all of them through
    ''' AddWaterMarkItem in the swapped order. Both indexes must be valid positions in the list.
    ''' </summary>
    Private Sub MoveWaterMarks(ByVal FirstIndex As Integer, ByVal SecondIndex As Integer)

        Try
            Dim wms As New List(Of Watermark)
            Dim i As Integer

            For i = 0 To lvWatermarks.Items.Count - 1
                Dim W As Watermark = lvWatermarks.Items.Item(i).tag


                wms.Add(W)
                CanvasPreview.Children.Remove(FindLabel(W.LabelName))
            Next
            ' Clearing the items also clears the selection, which is why MoveUp and MoveDown set
            ' SelectedIndex again afterwards.
            lvWatermarks.Items.Clear()
            Dim S As Watermark = wms.Item(FirstIndex)
            wms.Item(FirstIndex) = wms.Item(SecondIndex)
            wms.Item(SecondIndex) = S

            For Each wm In wms
                AddWaterMarkItem(wm)
            Next

        Catch ex As Exception
            LogError(ex)
        End Try
    End Sub

    Private Sub MoveUp()
        ' Moves the selected entry one place up; the first entry cannot move. The move marks the
        ' settings so that the last watermark is saved on the next run.
        If lvWatermarks.SelectedIndex <> -1 AndAlso lvWatermarks.SelectedIndex > 0 Then
            SaveLastWatermark = True
            Dim Index As Integer = lvWatermarks.SelectedIndex

            MoveWaterMarks(lvWatermarks.SelectedIndex, lvWatermarks.SelectedIndex - 1)


            lvWatermarks.SelectedIndex = Index - 1
        End If


    End Sub

    Private Sub MoveDown()
        ' Moves the selected entry one place down; the last entry cannot move.
        If lvWatermarks.SelectedIndex <> -1 AndAlso lvWatermarks.SelectedIndex < lvWatermarks.Items.Count - 1 Then
            SaveLastWatermark = True

            Dim Index As Integer = lvWatermarks.SelectedIndex
            MoveWaterMarks(lvWatermarks.SelectedIndex + 1, lvWatermarks.SelectedIndex)
            lvWatermarks.SelectedIndex = lvWatermarks.SelectedIndex + 1

            lvWatermarks.SelectedIndex = Index + 1
        End If


    End Sub


    ''' <summary>
    ''' Removes the selected watermark's label from the canvas and its list entry, then selects the
    ''' entry above. If the first entry was removed, index 0 stays selected and now points to the
    ''' entry that moved up into its place.
    ''' </summary>
    Private Sub RemoveSelectedWatermark()
        If lvWatermarks.SelectedIndex <> -1 Then
            Dim Index As Integer = lvWatermarks.SelectedIndex
            Dim W As Watermark = lvWatermarks.Items.Item(lvWatermarks.SelectedIndex).tag
            Dim L As Label = FindLabel(W.LabelName)
            CanvasPreview.Children.Remove(L)
            lvWatermarks.Items.RemoveAt(lvWatermarks.SelectedIndex)

            If Index > 0 Then
                lvWatermarks.SelectedIndex = Index - 1
            ElseIf Index = lstImages.Items.Count And lstImages.Items.Count = 0 Then
                lvWatermarks.SelectedIndex = -1
            ElseIf Index = 0 Then
                lvWatermarks.SelectedIndex = Index
            End If
        End If

    End Sub

    ''' <summary>
    ''' Each label is taken off CanvasPreview before the list is cleared, because the labels are
    ''' found through the Watermark stored in each item's Tag.
    ''' </summary>
    Private Sub RemoveAllWateMarks()
        For i As Integer = 0 To lvWatermarks.Items.Count - 1
            Dim W As Watermark = lvWatermarks.Items.Item(i).tag


            Dim L As Label = FindLabel(W.LabelName)
            CanvasPreview.Children.Remove(L)

        Next
        lvWatermarks.Items.Clear()
    End Sub

    ''' <summary>
    ''' Saves the current watermark set under a name. This needs at least one watermark and a mode
    ''' other than "Free"; in "Free" mode the pro-feature message is shown instead.
    ''' </summary>
    Private Sub MenuItem7_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles MenuItem7.Click, btnSaveWatermark.Click
        Try
            If lvWatermarks.Items.Count > 0 Then

                If Main.Mode <> "Free" Then


                    Dim Save As Boolean
                    Dim Name As String
                    ' When exactly one setting is loaded, the user can overwrite it under its own
                    ' name, with Save set to False; otherwise, or after declining, a new name is
                    ' asked for and Save is True.
                    If LoadedSettings.Count <> 1 Then
                        Name = InputBox(Phrases("17"), Phrases("37"))
                        Save = True
                    Else

                        If MsgBox(Phrases("29") & LoadedSettings.Item(0) & "?", MsgBoxStyle.Question + MsgBoxStyle.YesNo) = MsgBoxResult.Yes Then
                            Name = LoadedSettings.Item(0)
                            Save = False
                        Else
                            Name = InputBox(Phrases("17"), Phrases("37"))
                            Save = True
                        End If
                    End If

                    If IO.Directory.Exists(SettingsDir) = False Then

                        Try
                            IO.Directory.CreateDirectory(SettingsDir)
                        Catch ex As Exception
                            MsgBox(Phrases("193") & Environment.NewLine & Phrases("192"), MsgBoxStyle.Exclamation)
                            Exit Sub
                        End Try
                    End If


                    ' SettingsDir is joined to the name directly, so it must already end with a
                    ' path separator.
                    Dim path As String = SettingsDir & Name & ".ucs"

                    ' A new name that matches an existing file needs confirmation, and No cancels
                    ' the save. Confirming also clears SaveLastWatermark.
                    If IO.File.Exists(path) = True And Save = True Then
                        If MsgBox(Phrases("2"), MsgBoxStyle.YesNo + MsgBoxStyle.Question) = MsgBoxResult.No Then Exit Sub
                        SaveLastWatermark = False
                    End If



                    SaveSetting(Name, Save)
                Else
                    ProFeatureLimitation(Phrases("197"))
                End If
            End If
        Catch ex As Exception
            LogError(ex)
        End Try
    End Sub


End Class
