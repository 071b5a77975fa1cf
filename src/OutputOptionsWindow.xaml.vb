' Collects image output settings (save folder, format, JPEG quality, renaming pattern and
' resizing) and copies them into the public OutputOptions object when the user confirms. Callers
' reach the window through the shared Instance property, show it, then read Proceed and
' OutputFormat. Closing only hides the window, so the one instance and its control values carry
' over between uses. On load it restores the folder from the current-user registry and then
' defaults from an OutputSettings.xml file beside the executable, which the Set Default button
' rewrites. When Mode is "Free", renaming, resizing and any format other than the first are
' blocked: the control is reverted and ProFeatureLimitation is called.
Imports System.ComponentModel
Imports System.IO
Imports Microsoft.Win32
Imports Microsoft.Windows.Controls
Imports System.Windows
Imports System.Windows.Media
Imports System.Windows.Media.Imaging
Imports System.Windows.Media.Effects
Imports System.Windows.Controls
Imports System.Text
Imports System.Xml
Imports System.Windows.Input

Public Class OutputOptionsWindow
    ''' <summary>
    ''' Creates the window on first access and hands back that same object on every later access.
    ''' </summary>
    Public Shared ReadOnly Property Instance As OutputOptionsWindow
        Get
            If _Instance Is Nothing Then
                _Instance = New OutputOptionsWindow
            End If
            Return _Instance
        End Get
    End Property
    Private Shared _Instance As OutputOptionsWindow
    ''' <summary>
    ''' Filled in by btnOK_Click and kept across shows, so fields that a given OK does not touch
    ''' keep their earlier values. For example, the resize sizes are left alone when resizing is
    ''' unchecked.
    ''' </summary>
    Public OutputFormat As New OutputOptions
    ''' <summary>
    ''' Becomes True only when btnOK_Click passes all its checks, and the close handler resets it to
    ''' False. Callers read it after the window hides.
    ''' </summary>
    Public Proceed As Boolean
    ''' <summary>
    ''' For "en" the captions from the markup are left as they are. Otherwise each caption is
    ''' replaced by a Phrases entry looked up by its numeric string key. Window_Initialized calls
    ''' this, which runs before Loaded.
    ''' </summary>
    Private Sub SetLanguage()
        If Lang = "en" Then Exit Sub
        Me.Title = Phrases.Item("101")
        gbOutputLocation.Header = Phrases.Item("102")
        lblSaveInFolder.Content = Phrases.Item("104")
        btnSelectFolder.Content = Phrases.Item("103")
        gbOutputFormat.Header = Phrases.Item("105")
        lblOutputFormat.Content = Phrases.Item("105")
        lblJpegQuality.Content = Phrases.Item("107")
        cbiSameasSource.Content = Phrases.Item("106")

        gbRename.Header = Phrases.Item("108")
        chkRename.Content = Phrases.Item("109")
        lblRenameFormat.Content = Phrases.Item("110")
        btnRenameMacro.Content = Phrases.Item("111")
        ' The literal macro token stays in front of the translated text, so the header shows
        ' exactly what the matching MenuItem click handler inserts.
        MenuItem1.Header = "[O] = " & Phrases.Item("112")
        MenuItem2.Header = "[#] = " & Phrases.Item("113") & " (1,2,3...)"
        MenuItem3.Header = "[##] = " & Phrases.Item("114") & " (01,02,03...)"
        MenuItem4.Header = "[###] = " & Phrases.Item("115") & " (001,002,003...)"
        MenuItem5.Header = "[####] = " & Phrases.Item("116") & " (0001,0002,0003...)"
        ' Both date entries share phrase 117, and only the format hint in parentheses tells them
        ' apart.
        MenuItem6.Header = "[D] = " & Phrases.Item("117") & " (MMDDYYYY)"
        MenuItem7.Header = "[DD] = " & Phrases.Item("117") & " (DDMMYYYY)"
        gbResize.Header = Phrases.Item("118")
        chkResize.Content = Phrases.Item("119")
        chkPreserveAspectRatio.Content = Phrases.Item("120")
        rbResizePercentage.Content = Phrases.Item("121")
        rbResizeAbsolute.Content = Phrases.Item("122")
        chkDontEnlarge.Content = Phrases.Item("125")
        label2.Content = Phrases.Item("123")
        label6.Content = Phrases.Item("123")
        label4.Content = Phrases.Item("124")
        label8.Content = Phrases.Item("124")

        btnSetDefault.Content = Phrases.Item("126")
        btnOK.Content = Phrases.Item("127")
    End Sub

    ''' <summary>
    ''' Checks run in this order: folder text, folder existence, then resize sizes. After that the
    ''' control values are copied. Any failed check exits before Proceed is set, so the dialog stays
    ''' open for correction.
    ''' </summary>
    Private Sub btnOK_Click(sender As Object, e As RoutedEventArgs) Handles btnOK.Click

        Dim x As Integer = 0
        ' The path is copied before the blank check below, so text of only spaces is stored and
        ' then rejected.
        If Not String.IsNullOrEmpty(txtSaveLocation.Text) Then OutputFormat.OutputPath = txtSaveLocation.Text
        ' Falls back to the first format entry when nothing is selected, so the format read
        ' further down comes from a selected item.
        If cmbOutputFormat.SelectedIndex = -1 Then cmbOutputFormat.SelectedIndex = 0

        If txtSaveLocation.Text.Trim = "" Then
            MsgBox(Phrases("128"))
            Exit Sub
        End If

        If txtSaveLocation.Text.Trim <> "" Then
            ' A missing folder is created only if the user agrees. Declining leaves the dialog
            ' open without confirming.
            If Not Directory.Exists(txtSaveLocation.Text) Then
                Dim z As MsgBoxResult = MsgBox(Phrases("129"), MsgBoxStyle.YesNo)
                If z = MsgBoxResult.Yes Then
                    Directory.CreateDirectory(txtSaveLocation.Text)
                Else
                    Exit Sub
                End If
            End If
        End If

        '''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
        ''' Test Waters for resize
        '''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''

        If chkResize.IsChecked And rbResizeAbsolute.IsChecked Then
            ' With aspect ratio kept, one absolute dimension is enough, and the blank one is
            ' stored as 0 below. Without it, a blank width or a blank height is rejected.
            If chkPreserveAspectRatio.IsChecked Then
                If txtResizeAbsoluteH.Text.Trim = "" And txtResizeAbsoluteW.Text.Trim = "" Then
                    MsgBox(Phrases("130"), MsgBoxStyle.Information)
                    Exit Sub
                End If
            Else
                If txtResizeAbsoluteH.Text.Trim = "" Or txtResizeAbsoluteW.Text.Trim = "" Then
                    MsgBox(Phrases("131"), MsgBoxStyle.Information)
                    Exit Sub
                End If
            End If
        End If

        OutputFormat.OutputFormat = cmbOutputFormat.SelectedValue.ToString
        OutputFormat.Rename = chkRename.IsChecked
        OutputFormat.RenameFormat = txtRenameFormat.Text

        ' IsChecked is a nullable Boolean. Comparing it with True turns an indeterminate (Nothing)
        ' state into False.
        If chkPreserveAspectRatio.IsChecked = True Then
            OutputFormat.AspectRatio = True
        Else
            OutputFormat.AspectRatio = False
        End If

        ' Size fields are written only while resizing is checked. Otherwise OutputFormat keeps
        ' whatever sizes an earlier confirmation stored.
        If chkResize.IsChecked Then

            If rbResizeAbsolute.IsChecked = True Then
                OutputFormat.ResizeFormat = OutputOptions.ResizeType.Absolute
                ' A blank box becomes 0. For example, width "800" and height "" with aspect ratio
                ' kept store 800 and 0.
                If String.IsNullOrEmpty(txtResizeAbsoluteW.Text) Then
                    OutputFormat.ResizeWidth = 0
                Else
                    OutputFormat.ResizeWidth = CInt(txtResizeAbsoluteW.Text)
                End If
                If String.IsNullOrEmpty(txtResizeAbsoluteH.Text) Then
                    OutputFormat.ResizeHeight = 0
                Else
                    OutputFormat.ResizeHeight = CInt(txtResizeAbsoluteH.Text)
                End If
            Else
                ' Percentages are stored as whole numbers, so "50" in both boxes stores 50 and 50.
                OutputFormat.ResizeFormat = OutputOptions.ResizeType.Precentage
                If String.IsNullOrEmpty(txtResizePercentW.Text) Then
                    OutputFormat.ResizeWidth = 0
                Else
                    OutputFormat.ResizeWidth = CInt(txtResizePercentW.Text)
                End If
                If String.IsNullOrEmpty(txtResizePercentH.Text) Then
                    OutputFormat.ResizeHeight = 0
                Else
                    OutputFormat.ResizeHeight = CInt(txtResizePercentH.Text)
                End If
            End If
        End If

        OutputFormat.ResizeImage = chkResize.IsChecked
        OutputFormat.DontEnlargeSmallImage = CBool(chkDontEnlarge.IsChecked)

        ' The spinner's text is taken as the quality only when the second format entry is
        ' selected. Any other choice stores "90".
        If cmbOutputFormat.SelectedIndex = 1 Then
            OutputFormat.jpegQuality = nudJpegQuality.Text
        Else
            OutputFormat.jpegQuality = "90"
        End If
        ' Hiding instead of closing keeps the shared instance, and all its control values, ready
        ' for the next show.
        Proceed = True
        Me.Hide()
    End Sub

    Private Sub btnRenameMacro_Click(sender As Object, e As RoutedEventArgs) Handles btnRenameMacro.Click
        ' Opens the macro menu at the button's position. The chosen item then inserts its token
        ' into the rename format.
        mnuRenameMacros.PlacementTarget = btnRenameMacro
        mnuRenameMacros.Placement = System.Windows.Controls.Primitives.PlacementMode.Relative
        mnuRenameMacros.IsOpen = True
    End Sub

    ''' <summary>
    ''' Every close request is cancelled and turned into a hide. Proceed is set to False so the
    ''' caller can tell a dismissal from a confirmation.
    ''' </summary>
    Private Sub OutputOptionsWindow_Closing(sender As Object, e As CancelEventArgs) Handles Me.Closing
        Proceed = False
        e.Cancel = True
        Me.Hide()
    End Sub

    Private Sub Window_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        ''''''''''''''''''''''''''''''
        ''' Set Folder Path
        ''''''''''''''''''''''''''''''
        On Error Resume Next
        ' The registry folder is applied first, and a SavePath element in the XML, when present,
        ' overrides it.
        Dim x As String = Main.GetRegValue(Registry.CurrentUser, "Software\Landaren\uMark 4", "OutputPath")
        If Not String.IsNullOrEmpty(x) Then txtSaveLocation.Text = x
        If File.Exists(AppDomain.CurrentDomain.BaseDirectory & "\OutputSettings.xml") Then
            Dim xDoc As New XmlDocument
            ' With no resolver, the document loads without fetching any external resources it
            ' refers to.
            xDoc.XmlResolver = Nothing
            xDoc.Load(AppDomain.CurrentDomain.BaseDirectory & "\OutputSettings.xml")
            Dim xNode As XmlNode = xDoc.SelectSingleNode("OutputSettings")
            ' Each setting is the text of its element's first child node, and element names not
            ' listed are ignored. In "Free" mode only SavePath and JpegQuality are applied.
            For Each node As XmlNode In xNode.ChildNodes
                Select Case node.Name
                    Case "SavePath"
                        txtSaveLocation.Text = node.ChildNodes(0).Value
                    Case "OutputFormat"
                        If Mode <> "Free" Then cmbOutputFormat.SelectedValue = node.ChildNodes(0).Value
                    Case "JpegQuality"
                        nudJpegQuality.Value = CInt(node.ChildNodes(0).Value)
                    Case "Rename"
                        If Mode <> "Free" Then chkRename.IsChecked = CBool(node.ChildNodes(0).Value)
                    Case "RenameFormat"
                        If Mode <> "Free" Then txtRenameFormat.Text = node.ChildNodes(0).Value
                    Case "Resize"
                        If Mode <> "Free" Then chkResize.IsChecked = CBool(node.ChildNodes(0).Value)
                    Case "PreserveAspect"
                        If Mode <> "Free" Then chkPreserveAspectRatio.IsChecked = CBool(node.ChildNodes(0).Value)
                    Case "ResizeMode"
                        If Mode <> "Free" Then
                            ' Any other ResizeMode text leaves both radio buttons as they are.
                            If node.ChildNodes(0).Value = "Absolute" Then
                                rbResizeAbsolute.IsChecked = True
                            ElseIf node.ChildNodes(0).Value = "Percentage" Then
                                rbResizePercentage.IsChecked = True
                            End If
                        End If
                    Case "PercentageW"
                        If Mode <> "Free" Then txtResizePercentW.Text = node.ChildNodes(0).Value
                    Case "PercentageH"
                        If Mode <> "Free" Then txtResizePercentH.Text = node.ChildNodes(0).Value
                    Case "AbsoluteW"
                        If Mode <> "Free" Then txtResizeAbsoluteW.Text = node.ChildNodes(0).Value
                    Case "AbsoluteH"
                        If Mode <> "Free" Then txtResizeAbsoluteH.Text = node.ChildNodes(0).Value
                    Case "DontEnlarge"
                        If Mode <> "Free" Then chkDontEnlarge.IsChecked = CBool(node.ChildNodes(0).Value)
                End Select
            Next

        End If

        ' Sets the JPEG quality visibility to match the restored format, because the
        ' SelectionChanged handler skips its work until the window has loaded.
        If cmbOutputFormat.SelectedValue = "jpg" Then
            lblJpegQuality.Visibility = Windows.Visibility.Visible
            nudJpegQuality.Visibility = Windows.Visibility.Visible
        Else
            lblJpegQuality.Visibility = Windows.Visibility.Hidden
            nudJpegQuality.Visibility = Windows.Visibility.Hidden
        End If
        ' Unchecking here raises the Unchecked handlers, which run the matching enable/disable
        ' helpers.
        If Mode = "Free" Then
            chkRename.IsChecked = False
            chkResize.IsChecked = False
        End If

        ' The helpers do nothing until IsLoaded is set. They are called here so the dependent
        ' controls match the checkbox states restored above.
        EnableDisableRenameControls()
        EnableDisableResizeControls()

    End Sub

    Private Sub btnSelectFolder_Click(sender As Object, e As RoutedEventArgs) Handles btnSelectFolder.Click
        Dim y As New System.Windows.Forms.FolderBrowserDialog
        ' The current folder is preselected only when it exists on disk.
        If Not String.IsNullOrEmpty(txtSaveLocation.Text) And Directory.Exists(txtSaveLocation.Text) Then y.SelectedPath = txtSaveLocation.Text
        If y.ShowDialog = Forms.DialogResult.OK Then
            txtSaveLocation.Text = y.SelectedPath
            ' The chosen folder is stored under the current user's registry key, which
            ' Window_Loaded reads on the next load.
            Main.SetRegValue(Registry.CurrentUser, "Software\Landaren\uMark 4", "OutputPath", y.SelectedPath)
            ''''''''''''''''''''''''''''''''''''''''''''''''
            ''' SET REGISTRY VALUE
            ''''''''''''''''''''''''''''''''''''''''''''''''
        End If
    End Sub

    ''' <summary>
    ''' In "Free" mode the box is reverted, which also raises Unchecked. The three helpers then run
    ''' in order: the blanket toggle first, then the absolute and percentage helpers. The later
    ''' helpers override it, so with Percentage selected the absolute boxes end up disabled.
    ''' </summary>
    Private Sub chkResize_Checked(sender As Object, e As RoutedEventArgs) Handles chkResize.Checked
        If Mode = "Free" Then
            ProFeatureLimitation(Phrases.Item("198"))
            chkResize.IsChecked = False
        End If
        EnableDisableResizeControls()
        EnableDisableAbsoluteResizeControls()
        EnableDisablePercentageResizeControls()
    End Sub

    Private Sub chkResize_Unchecked(sender As Object, e As RoutedEventArgs) Handles chkResize.Unchecked
        EnableDisableResizeControls()
    End Sub

    Private Sub cmbOutputFormat_SelectionChanged(sender As Object, e As SelectionChangedEventArgs) Handles cmbOutputFormat.SelectionChanged
        ' Before load this does nothing, and Window_Loaded sets the initial visibility instead.
        If Me.IsLoaded Then
            If Mode <> "Free" Then
                If cmbOutputFormat.SelectedValue = "jpg" Then
                    lblJpegQuality.Visibility = Windows.Visibility.Visible
                    nudJpegQuality.Visibility = Windows.Visibility.Visible
                Else
                    lblJpegQuality.Visibility = Windows.Visibility.Hidden
                    nudJpegQuality.Visibility = Windows.Visibility.Hidden
                End If
            Else
                ' Resetting to index 0 raises this handler again. On that second pass the index is
                ' 0, so it stops there.
                If cmbOutputFormat.SelectedIndex <> 0 Then
                    ProFeatureLimitation(Phrases.Item("199"))
                    cmbOutputFormat.SelectedIndex = 0
                End If
            End If
        End If

    End Sub

    Private Sub chkRename_Checked(sender As Object, e As RoutedEventArgs) Handles chkRename.Checked
        If Mode = "Free" Then
            ProFeatureLimitation(Phrases.Item("200"))
            chkRename.IsChecked = False
        End If
        EnableDisableRenameControls()
    End Sub

    ''' <summary>
    ''' The format box and macro button are enabled only while renaming is checked. Before load the
    ''' call does nothing.
    ''' </summary>
    Private Sub EnableDisableRenameControls()
        If Me.IsLoaded Then
            txtRenameFormat.IsEnabled = chkRename.IsChecked
            btnRenameMacro.IsEnabled = chkRename.IsChecked
        End If
    End Sub

    Private Sub chkRename_Unchecked(sender As Object, e As RoutedEventArgs) Handles chkRename.Unchecked
        EnableDisableRenameControls()
    End Sub

    ''' <summary>
    ''' Enables or disables every resize control on the checkbox alone, without looking at the radio
    ''' buttons. Unchecking therefore disables everything, and only chkResize_Checked refines the
    ''' result with the mode helpers.
    ''' </summary>
    Private Sub EnableDisableResizeControls()
        If Me.IsLoaded Then
            txtResizeAbsoluteH.IsEnabled = chkResize.IsChecked
            txtResizeAbsoluteW.IsEnabled = chkResize.IsChecked
            txtResizePercentH.IsEnabled = chkResize.IsChecked
            txtResizePercentW.IsEnabled = chkResize.IsChecked
            rbResizeAbsolute.IsEnabled = chkResize.IsChecked
            rbResizePercentage.IsEnabled = chkResize.IsChecked
            chkPreserveAspectRatio.IsEnabled = chkResize.IsChecked
            chkDontEnlarge.IsEnabled = chkResize.IsChecked
        End If
    End Sub
    ''' <summary>
    ''' Measures and arranges the grid at its current actual size so its layout is up to date. It
    ''' then renders the grid into a 96-dpi bitmap and wraps that bitmap as a single PNG frame.
    ''' </summary>
    Private Function getImageFromControl(ByVal controlToConvert As Grid) As PngBitmapEncoder
        Dim orgLayoutTransform As Transform = controlToConvert.LayoutTransform
        Dim controlSize As Size = New Size(controlToConvert.ActualWidth, controlToConvert.ActualHeight)
        controlToConvert.Measure(controlSize)
        Dim toImage As New Rect(controlSize)
        controlToConvert.Arrange(toImage)
        ' Fractional sizes are rounded by CInt, so a width of 200.6 gives a bitmap 201 pixels
        ' wide.
        Dim renderTarget As New RenderTargetBitmap(CInt(controlSize.Width), CInt(controlSize.Height), 96, 96, PixelFormats.Pbgra32)
        renderTarget.Render(controlToConvert)
        Dim imageEncoder As New PngBitmapEncoder
        imageEncoder.Frames.Add(BitmapFrame.Create(renderTarget))
        Return imageEncoder
    End Function

    Private Function GetImageOfControl(ByVal controlToConvert As Grid) As ImageSource
        ' The first frame is a BitmapFrame, which can be used directly as an ImageSource.
        Return getImageFromControl(controlToConvert).Frames(0)
    End Function

    'name: get an image of a control to save as its own file
    'description: returns a rendered image of a control
    'parameters: Grid and string; the control and a file name to save as
    Private Function SaveImageOfControl(ByVal controlToConvert As Grid, ByVal fileName As String) As Boolean
        ' Any exception, from opening the file or from encoding, returns False. FileMode.Create
        ' overwrites an existing file.
        Try
            Const createMode As FileMode = FileMode.Create
            Using stream As FileStream = New FileStream(fileName, createMode)
                getImageFromControl(controlToConvert).Save(stream)
            End Using
        Catch ex As Exception
            Return False
        End Try
        Return True
    End Function

    Private Sub MenuItem1_Click(sender As Object, e As RoutedEventArgs) Handles MenuItem1.Click
        ' The token goes in at the caret (SelectionStart). Any selected text is kept, and the
        ' token lands before it.
        txtRenameFormat.Text = txtRenameFormat.Text.Insert(txtRenameFormat.SelectionStart, "[O]")
    End Sub

    Private Sub MenuItem2_Click(sender As Object, e As RoutedEventArgs) Handles MenuItem2.Click
        txtRenameFormat.Text = txtRenameFormat.Text.Insert(txtRenameFormat.SelectionStart, "[#]")
    End Sub

    Private Sub MenuItem3_Click(sender As Object, e As RoutedEventArgs) Handles MenuItem3.Click
        txtRenameFormat.Text = txtRenameFormat.Text.Insert(txtRenameFormat.SelectionStart, "[##]")
    End Sub

    Private Sub MenuItem4_Click(sender As Object, e As RoutedEventArgs) Handles MenuItem4.Click
        txtRenameFormat.Text = txtRenameFormat.Text.Insert(txtRenameFormat.SelectionStart, "[###]")
    End Sub

    Private Sub MenuItem5_Click(sender As Object, e As RoutedEventArgs) Handles MenuItem5.Click
        txtRenameFormat.Text = txtRenameFormat.Text.Insert(txtRenameFormat.SelectionStart, "[####]")
    End Sub

    Private Sub MenuItem6_Click(sender As Object, e As RoutedEventArgs) Handles MenuItem6.Click
        txtRenameFormat.Text = txtRenameFormat.Text.Insert(txtRenameFormat.SelectionStart, "[D]")
    End Sub

    Private Sub MenuItem7_Click(sender As Object, e As RoutedEventArgs) Handles MenuItem7.Click
        txtRenameFormat.Text = txtRenameFormat.Text.Insert(txtRenameFormat.SelectionStart, "[DD]")
    End Sub

    Private Sub txtResizePercentH_KeyDown(sender As Object, e As Input.KeyEventArgs)
        ' With aspect ratio kept, this copies the width percentage into the height box.
        If chkPreserveAspectRatio.IsChecked = True Then txtResizePercentH.Text = txtResizePercentW.Text
    End Sub

    Private Sub txtResizePercentW_KeyDown(sender As Object, e As KeyEventArgs)
        ' With aspect ratio kept, this copies the height percentage into the width box.
        If chkPreserveAspectRatio.IsChecked = True Then txtResizePercentW.Text = txtResizePercentH.Text
    End Sub

    Private Sub txtResizePercentW_TextChanged(sender As Object, e As TextChangedEventArgs) Handles txtResizePercentW.TextChanged
        ' Blank, non-numeric or negative text is replaced with 100, and that assignment raises
        ' this handler again with valid text. Valid text is mirrored into the height box when
        ' aspect ratio is kept. For example, typing "x" gives "100", then the height becomes
        ' "100".
        If Not Me.IsLoaded Then Exit Sub
        If txtResizePercentW.Text.Trim = "" Then
            txtResizePercentW.Text = 100
        ElseIf Not IsNumeric(txtResizePercentW.Text) Then
            txtResizePercentW.Text = 100
        ElseIf CInt(txtResizePercentW.Text) < 0 Then
            txtResizePercentW.Text = 100
        ElseIf chkPreserveAspectRatio.IsChecked Then
            txtResizePercentH.Text = txtResizePercentW.Text
        End If
    End Sub

    Private Sub txtResizePercentH_TextChanged(sender As Object, e As TextChangedEventArgs) Handles txtResizePercentH.TextChanged
        ' Mirror of the width handler. A valid height is copied back into the width box when
        ' aspect ratio is kept.
        If Not Me.IsLoaded Then Exit Sub
        If txtResizePercentH.Text.Trim = "" Then
            txtResizePercentH.Text = 100
        ElseIf Not IsNumeric(txtResizePercentH.Text) Then
            txtResizePercentH.Text = 100
        ElseIf CInt(txtResizePercentH.Text) < 0 Then
            txtResizePercentH.Text = 100
        ElseIf chkPreserveAspectRatio.IsChecked Then
            txtResizePercentW.Text = txtResizePercentH.Text
        End If

    End Sub

    Private Sub txtResizeAbsoluteW_TextChanged(sender As Object, e As TextChangedEventArgs) Handles txtResizeAbsoluteW.TextChanged
        ' A blank absolute size is allowed and becomes 0 in btnOK_Click. Non-numeric or negative
        ' text becomes 100, and the two absolute sizes are never mirrored.
        If Me.IsLoaded Then
            If Not txtResizeAbsoluteW.Text.Trim = "" Then
                If Not IsNumeric(txtResizeAbsoluteW.Text) Then
                    txtResizeAbsoluteW.Text = 100
                ElseIf CInt(txtResizeAbsoluteW.Text) < 0 Then
                    txtResizeAbsoluteW.Text = 100
                End If
            End If
        End If
    End Sub

    Private Sub txtResizeAbsoluteH_TextChanged(sender As Object, e As TextChangedEventArgs) Handles txtResizeAbsoluteH.TextChanged
        If Me.IsLoaded Then
            If Not txtResizeAbsoluteH.Text.Trim = "" Then
                If Not IsNumeric(txtResizeAbsoluteH.Text) Then
                    txtResizeAbsoluteH.Text = 100
                ElseIf CInt(txtResizeAbsoluteH.Text) < 0 Then
                    txtResizeAbsoluteH.Text = 100
                End If
            End If
        End If
    End Sub

    Private Sub chkPreserveAspectRatio_Checked(sender As Object, e As RoutedEventArgs) Handles chkPreserveAspectRatio.Checked
        ' Checking aspect ratio makes the height percentage equal to the width percentage. The
        ' absolute sizes are not synced.
        If Me.IsInitialized Then txtResizePercentH.Text = txtResizePercentW.Text
    End Sub

    Private Sub rbResizePercentage_Checked(sender As Object, e As RoutedEventArgs) Handles rbResizePercentage.Checked
        EnableDisablePercentageResizeControls()
    End Sub


    ''' <summary>
    ''' The percentage labels and boxes follow the percentage radio button. Before load this does
    ''' nothing.
    ''' </summary>
    Private Sub EnableDisablePercentageResizeControls()
        If Me.IsLoaded Then
            label2.IsEnabled = rbResizePercentage.IsChecked
            label3.IsEnabled = rbResizePercentage.IsChecked
            label4.IsEnabled = rbResizePercentage.IsChecked
            label5.IsEnabled = rbResizePercentage.IsChecked
            txtResizePercentW.IsEnabled = rbResizePercentage.IsChecked
            txtResizePercentH.IsEnabled = rbResizePercentage.IsChecked
        End If
    End Sub

    ''' <summary>
    ''' Don't Enlarge is included here, so once these helpers run it is enabled only in absolute
    ''' mode.
    ''' </summary>
    Private Sub EnableDisableAbsoluteResizeControls()
        If Me.IsLoaded Then
            label6.IsEnabled = rbResizeAbsolute.IsChecked
            label7.IsEnabled = rbResizeAbsolute.IsChecked
            label8.IsEnabled = rbResizeAbsolute.IsChecked
            label9.IsEnabled = rbResizeAbsolute.IsChecked
            txtResizeAbsoluteW.IsEnabled = rbResizeAbsolute.IsChecked
            txtResizeAbsoluteH.IsEnabled = rbResizeAbsolute.IsChecked
            chkDontEnlarge.IsEnabled = rbResizeAbsolute.IsChecked
        End If
    End Sub

    Private Sub rbResizePercentage_Unchecked(sender As Object, e As RoutedEventArgs) Handles rbResizePercentage.Unchecked
        EnableDisablePercentageResizeControls()
    End Sub

    Private Sub rbResizeAbsolute_Checked(sender As Object, e As RoutedEventArgs) Handles rbResizeAbsolute.Checked
        EnableDisableAbsoluteResizeControls()
    End Sub

    Private Sub rbResizeAbsolute_Unchecked(sender As Object, e As RoutedEventArgs) Handles rbResizeAbsolute.Unchecked
        EnableDisableAbsoluteResizeControls()
    End Sub

    ''' <summary>
    ''' Saves the current control values to OutputSettings.xml beside the executable, using the
    ''' element names Window_Loaded reads. Any failure, such as a folder that cannot be written to,
    ''' shows phrase 133 instead.
    ''' </summary>
    Private Sub btnSetDefault_Click(sender As System.Object, e As RoutedEventArgs) Handles btnSetDefault.Click
        Try
            Dim set1 As New XmlWriterSettings()
            set1.Indent = True
            set1.Encoding = Text.Encoding.UTF8
            Using wr As XmlWriter = XmlWriter.Create(AppDomain.CurrentDomain.BaseDirectory & "\OutputSettings.xml", set1)
                wr.WriteStartDocument()
                wr.WriteStartElement("OutputSettings")
                wr.WriteElementString("SavePath", txtSaveLocation.Text.Trim)
                wr.WriteElementString("OutputFormat", cmbOutputFormat.SelectedValue)
                wr.WriteElementString("JpegQuality", nudJpegQuality.Value)
                wr.WriteElementString("Rename", chkRename.IsChecked.ToString)
                wr.WriteElementString("RenameFormat", txtRenameFormat.Text.Trim)
                wr.WriteElementString("Resize", chkResize.IsChecked.ToString)
                wr.WriteElementString("PreserveAspect", chkPreserveAspectRatio.IsChecked.ToString)
                ' ResizeMode is written only for a checked radio button. If neither is checked the
                ' element is left out, and loading then leaves the radios unchanged.
                If rbResizeAbsolute.IsChecked Then wr.WriteElementString("ResizeMode", "Absolute")
                If rbResizePercentage.IsChecked Then wr.WriteElementString("ResizeMode", "Percentage")
                wr.WriteElementString("PercentageW", txtResizePercentW.Text.Trim)
                wr.WriteElementString("PercentageH", txtResizePercentH.Text.Trim)
                wr.WriteElementString("AbsoluteW", txtResizeAbsoluteW.Text.Trim)
                wr.WriteElementString("AbsoluteH", txtResizeAbsoluteH.Text.Trim)
                wr.WriteElementString("DontEnlarge", chkDontEnlarge.IsChecked.ToString)
                wr.WriteEndElement()
                wr.WriteEndDocument()
                wr.Close()
                MsgBox(Phrases("132"), MsgBoxStyle.Information)
            End Using
        Catch ex As Exception
            MsgBox(Phrases("133"), MsgBoxStyle.Exclamation)
        End Try

    End Sub

    Private Sub Window_Initialized(sender As Object, e As EventArgs) Handles Me.Initialized
        ' Initialized fires before Loaded, so the translated captions are in place before the load
        ' logic runs.
        SetLanguage()
    End Sub

    Private Sub nudJpegQuality_ValueChanged(sender As Object, e As RoutedPropertyChangedEventArgs(Of Object)) Handles nudJpegQuality.ValueChanged
        ' An empty spinner is reset to 90, the same quality btnOK_Click stores for formats other
        ' than the second entry.
        If String.IsNullOrEmpty(nudJpegQuality.Text) Then nudJpegQuality.Value = CInt(90)
    End Sub
End Class
