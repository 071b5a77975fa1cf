' Keeps one shared WPF window that edits a single Watermark object and mirrors each edit onto the
' owning MainWindow. Assigning WMark copies the watermark's values into the controls through
' LoadWatermark. After that, each control handler writes its value back into _WMark and calls
' ReflectWaterMark, which asks the owner to refresh or add the watermark. Many handlers, and
' ReflectWaterMark itself, do nothing until IsLoaded is true, so control values set before the
' window loads do not reach the owner. When Mode is "Free", tiling, custom positions, macros and
' non-zero padding are refused through Main.ProFeatureLimitation. LoadEXIFTags adds EXIF macro
' entries read from PreviewImage.
Imports System.IO
Imports System.Text
Imports System.Windows.Threading
Imports System.ComponentModel
Imports System.Windows.Controls.Primitives
Imports System.Windows.Media.Imaging
Imports System.Windows.Media
Imports System.Windows.Controls
Imports System.Windows.Input
Imports System.Windows

Public Class WatermarkSettingsWindow
    ''' <summary>
    ''' Watermark being edited. Handlers use this field directly rather than the WMark getter, so
    ''' WMark must be assigned or read once before any control event writes to it; only the getter
    ''' creates a default text watermark when it is Nothing.
    ''' </summary>
    Private _WMark As Watermark
    ''' <summary>
    ''' Single shared instance, created lazily by Instance; the constructor is private, so Instance
    ''' is the only way to obtain the window.
    ''' </summary>
    Private Shared _Instance As WatermarkSettingsWindow
    ''' <summary>
    ''' Flat list of every metadata path and value found under the preview image's IFD block,
    ''' refilled by LoadEXIFTags through the recursive CaptureMetadata.
    ''' </summary>
    Private AllMetadataItems As List(Of RawMetadataItem)
    ''' <summary>
    ''' Ticks every 50 ms, as set in the constructor, into ChangeFontSize, which steps the font size
    ''' by 2 in the direction held in FontSizeMode.
    ''' </summary>
    Private WithEvents FontSizeTimer As DispatcherTimer
    ''' <summary>
    ''' Pixel size of the last image chosen through btnBrowse while resizing was off. Both stay 0
    ''' until then, and the absolute-resize handlers do nothing while either is 0.
    ''' </summary>
    Dim ImageWidth As Double
    Dim ImageHeight As Double
    ''' <summary>
    ''' "+" makes ChangeFontSize grow the size; any other value shrinks it.
    ''' </summary>
    Dim FontSizeMode As String
    ''' <summary>
    ''' Character picked in the special-character grid, already trimmed; btnInsertSpecialChar_Click
    ''' inserts it.
    ''' </summary>
    Dim Special As String
    ''' <summary>
    ''' Label currently highlighted in the character grid, kept so the next pick can set it back to
    ''' white.
    ''' </summary>
    Dim PrevLabel As Label
    ''' <summary>
    ''' Last preset position picked. rbPresetPosition_Checked restores it after Custom has
    ''' overwritten _WMark.Position, and it starts at TopLeft.
    ''' </summary>
    Dim PrevPosition As WatermarkPosition = WatermarkPosition.TopLeft
    ''' <summary>
    ''' Re-entrancy flags for the absolute width and height boxes. While one handler rewrites the
    ''' other box to keep the aspect ratio, its flag stops the other handler from writing back.
    ''' </summary>
    Dim HeightUpdating As Boolean
    Dim WidthUpdating As Boolean
    Dim Change As Boolean = True

    ''' <summary>
    ''' Private so that windows come only from Instance.
    ''' </summary>
    Private Sub New()

        ' This call is required by the designer.
        InitializeComponent()

        AllMetadataItems = New List(Of RawMetadataItem)
        Me.FontSizeTimer = New DispatcherTimer
        Me.FontSizeTimer.Interval = TimeSpan.FromMilliseconds(50)

    End Sub

    ''' <summary>
    ''' Setting the property repaints every relevant control from the new watermark through
    ''' LoadWatermark, which in turn raises the controls' change handlers.
    ''' </summary>
    Public Property WMark As Watermark
        Set(value As Watermark)

            _WMark = value
            LoadWatermark()

        End Set
        Get
            ' Reading before any assignment gives a fresh text watermark, so callers of the getter
            ' never get Nothing.
            If _WMark Is Nothing Then
                _WMark = New Watermark(WatermarkType.Text)
            End If

            Return _WMark
        End Get
    End Property

    Public Shared ReadOnly Property Instance() As WatermarkSettingsWindow
        Get
            ' Created on first access and reused on every later call.
            If _Instance Is Nothing Then
                _Instance = New WatermarkSettingsWindow
            End If
            Return _Instance
        End Get
    End Property

    Private Sub WatermarkSettingsWindow_Closing(sender As Object, e As CancelEventArgs) Handles Me.Closing

        ' Cancelling the close and hiding instead keeps the shared instance usable, because a WPF
        ' window that has been closed cannot be shown again.
        e.Cancel = True

        Me.Hide()

    End Sub

    Private Sub WatermarkSettingsWindow_Initialized(sender As Object, e As EventArgs) Handles Me.Initialized

        ' Initialized is raised from InitializeComponent in the constructor, so the font list and
        ' translated captions exist before WMark can be assigned.
        LoadFonts()

        SetLanguage()

    End Sub

    Private Sub Window_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded

        ' The colour swatches act as buttons through their MouseDown handlers, so they get a hand
        ' cursor.
        recFontColor.Cursor = Cursors.Hand
        recShadowColor.Cursor = Cursors.Hand

        ' IsLoaded is already true while Loaded is raised, so these IsLoaded-guarded helpers now
        ' set the visibility and enabled states that LoadWatermark skipped if it ran earlier.
        ShowHideShadowControls()
        ShowHideHSpacingControls()
        ShowHideVSpacingControls()
        EnableDisablePositionControls()
        ' Cleared first so that a repeated Loaded does not duplicate the grid.
        wpChars.Children.Clear()

        ' Builds 129 labels, one for each character code from 127 to 255. Chr maps codes above 127
        ' through the current ANSI code page, so the glyphs shown depend on the system culture.
        For i As Integer = 127 To 255
            Dim lbl As New Label
            lbl.IsTabStop = True
            lbl.Content = Chr(i)
            lbl.FontSize = 12
            lbl.FontFamily = New FontFamily("Verdana")
            lbl.FontWeight = FontWeights.Bold
            lbl.Cursor = Cursors.Hand
            lbl.Background = Brushes.White
            ' Hover, click and double-click handlers provide the highlight, the selection and
            ' direct insertion.
            AddHandler lbl.MouseEnter, AddressOf Label_MouseEnter
            AddHandler lbl.MouseLeave, AddressOf Label_MouseLeave
            AddHandler lbl.MouseDown, AddressOf Label_MouseDown
            AddHandler lbl.MouseDoubleClick, AddressOf Label_MouseDoubleclick
            wpChars.Children.Add(lbl)
        Next

    End Sub

    Private Sub Label_MouseDown(sender As Object, e As MouseButtonEventArgs)

        Dim lbl As Label = CType(sender, Label)

        ' Only one label is highlighted at a time: the previous pick goes back to white before the
        ' new one turns blue.
        If PrevLabel IsNot Nothing Then
            PrevLabel.Background = Brushes.White
        End If

        lbl.Background = Brushes.LightSkyBlue

        PrevLabel = lbl
        ' Because of Trim, a character that counts as white space becomes an empty Special, which
        ' the insert button ignores.
        Special = lbl.Content.ToString.Trim

    End Sub

    Private Sub Label_MouseEnter(sender As Object, e As MouseEventArgs)

        Dim lbl As Label = CType(sender, Label)

        ' The selected label keeps its blue. The test compares by reference with the brush set in
        ' Label_MouseDown, relying on Brushes.LightSkyBlue returning the same object each time.
        If lbl.Background IsNot Brushes.LightSkyBlue Then
            lbl.Background = Brushes.Yellow
        End If

    End Sub

    Private Sub Label_MouseLeave(sender As Object, e As MouseEventArgs)

        Dim lbl As Label = CType(sender, Label)

        ' Same reference test as on enter, so leaving the selected label does not clear its blue.
        If lbl.Background IsNot Brushes.LightSkyBlue Then
            lbl.Background = Brushes.White
        End If

    End Sub

    Private Sub Label_MouseDoubleclick(sender As Object, e As MouseEventArgs)

        Dim lbl As Label = CType(sender, Label)
        ' Double-clicking inserts straight at the caret and bypasses Special. Selected text is not
        ' replaced; the character goes in front of it and the caret moves past it. The new Text
        ' raises txtWatermark_TextChanged, which copies it into the watermark.
        Dim CaretIndex As Integer = txtWatermark.SelectionStart

        txtWatermark.Text = txtWatermark.Text.Insert(CaretIndex, lbl.Content)
        txtWatermark.SelectionStart = CaretIndex + lbl.Content.ToString.Length

    End Sub

    ''' <summary>
    ''' Only Checked is handled: picking one alignment unchecks the other two, and their Unchecked
    ''' events change nothing. The preset position handlers check these buttons too, and that also
    ''' lands here.
    ''' </summary>
    Private Sub btnAlignLeft_Click(sender As Object, e As RoutedEventArgs) Handles btnAlignLeft.Checked

        If Me.IsLoaded Then
            _WMark.TextAlign = TextAlignment.Left
            btnAlignLeft.IsChecked = True
            btnAlignCenter.IsChecked = False
            btnAlignRight.IsChecked = False
        End If
        ' Outside the IsLoaded block, but ReflectWaterMark checks IsLoaded itself.
        ReflectWaterMark()

    End Sub

    Private Sub btnAlignRight_Click(sender As Object, e As RoutedEventArgs) Handles btnAlignRight.Checked

        If Me.IsLoaded Then
            _WMark.TextAlign = TextAlignment.Right
            btnAlignLeft.IsChecked = False
            btnAlignCenter.IsChecked = False
            btnAlignRight.IsChecked = True
        End If
        ReflectWaterMark()

    End Sub

    Private Sub btnAlignCenter_Click(sender As Object, e As RoutedEventArgs) Handles btnAlignCenter.Checked

        If Me.IsLoaded Then
            _WMark.TextAlign = TextAlignment.Center
            btnAlignLeft.IsChecked = False
            btnAlignCenter.IsChecked = True
            btnAlignRight.IsChecked = False
        End If
        ReflectWaterMark()

    End Sub

    Private Sub SetLanguage()

        ' For "en" the captions written in the XAML stay. For any other language each caption is
        ' replaced by the Phrases entry with the given key, and some keys are shared, such as 90
        ' for both spacing labels and 94 and 95 for both the custom position and the padding
        ' fields.
        If Lang = "en" Then
            'Nothing to do
        Else
            Title = CStr(Phrases.Item("51"))
            gbWatermarkText.Header = Phrases.Item("52")
            lbiAuto.Content = Phrases.Item("280")
            lbiImageWidth.Content = Phrases.Item("281")
            lbiImageHeight.Content = Phrases.Item("282")
            lbiImageDPIX.Content = Phrases.Item("283")
            lbiImageDPIY.Content = Phrases.Item("284")
            gbResize.Header = Phrases.Item("118")
            chkResize.Content = Phrases.Item("118")
            gbWatermarkImage.Header = Phrases.Item("53")
            Label1.Content = Phrases.Item("55")
            btnBrowse.Content = Phrases.Item("54")
            chkPreserveAspectRatio.Content = Phrases.Item("120")
            rbResizePercentage.Content = Phrases.Item("285")
            rbResizeAbsolute.Content = Phrases.Item("122")
            cbiWidth.Content = Phrases.Item("236")
            cbiHeight.Content = Phrases.Item("237")
            gbMoreText.Header = Phrases.Item("56")
            lbiImageNameWOExt.Content = Phrases.Item("58")
            lbiImageNameWExt.Content = Phrases.Item("59")
            lbiFolderName.Content = Phrases.Item("60")
            lbiFullPath.Content = Phrases.Item("61")
            lbiCreateDate.Content = Phrases.Item("62")
            lbiModDate.Content = Phrases.Item("63")
            btnInsertMacro.Content = Phrases.Item("64")
            btnInsertSpecialChar.Content = Phrases.Item("65")
            gbFontOptions.Header = Phrases.Item("66")
            btnBold.Content = Phrases.Item("69")
            btnItalic.Content = Phrases.Item("70")
            txtUnderline.Text = Phrases.Item("71")
            txtStrikethrough.Text = Phrases.Item("72")
            btnChangeTransparentColor.Content = Phrases.Item("73")
            chkAddShadow.Content = Phrases.Item("74")
            chk_TransparentColor.Content = Phrases.Item("221")
            lblSize.Content = Phrases.Item("224")
            ProportionalFont.Content = Phrases.Item("222")
            FixedFont.Content = Phrases.Item("223")
            recFontColor.ToolTip = Phrases.Item("67")
            recShadowColor.ToolTip = Phrases.Item("75")
            gbOptions.Header = Phrases.Item("76")
            Label6.Content = Phrases.Item("77")
            Label8.Content = Phrases.Item("78")
            txtNormal.Text = Phrases.Item("79")
            txtDBR.Text = Phrases.Item("80")
            txtVD.Text = Phrases.Item("81")
            txtDBL.Text = Phrases.Item("82")
            txtInv.Text = Phrases.Item("83")
            txtDUL.Text = Phrases.Item("84")
            txtVU.Text = Phrases.Item("85")
            txtDUR.Text = Phrases.Item("86")
            gbTiling.Header = Phrases.Item("87")
            chkHorizontalTiling.Content = Phrases.Item("88")
            chkVerticalTiling.Content = Phrases.Item("89")
            lblHSpacing.Content = Phrases.Item("90")
            lblVSpacing.Content = Phrases.Item("90")
            gbPosition.Header = Phrases.Item("91")
            rbPresetPosition.Content = Phrases.Item("92")
            rbCustomPosition.Content = Phrases.Item("93")
            lblLeft.Content = Phrases.Item("94")
            lblTop.Content = Phrases.Item("95")
            gbPadding.Header = Phrases.Item("96")
            lblPaddingLeft.Content = Phrases.Item("94")
            lblPaddingTop.Content = Phrases.Item("95")
            lblPaddingRight.Content = Phrases.Item("97")
            lblPaddingBottom.Content = Phrases.Item("98")
            btnOK.Content = Phrases.Item("99")
        End If

    End Sub

    Private Sub LoadFonts()

        cmbFont.Items.Clear()

        ' InstalledFontCollection is a GDI+ object, disposed by Using once the names are copied.
        ' Only family names go into the combo box, and LoadWatermark and cmbFont_SelectionChanged
        ' work with fonts by that name.
        Using collection As New System.Drawing.Text.InstalledFontCollection
            For Each fontfamily As System.Drawing.FontFamily In collection.Families
                cmbFont.Items.Add(fontfamily.Name)
            Next
        End Using

    End Sub

    Private Sub LoadWatermark()

        ' Fills the controls in two parts: the type-specific group boxes, text or image, come
        ' first, then the settings every watermark has. Setting IsChecked, Text or Value here
        ' raises the control handlers; those that test IsLoaded do nothing before the window
        ' loads, and after it loads they also write to _WMark and call ReflectWaterMark.
        If _WMark.Type = WatermarkType.Text Then
            ' If TextAlign is none of the three, the alignment buttons keep their previous state.
            If _WMark.TextAlign = TextAlignment.Left Then
                btnAlignLeft.IsChecked = True
                btnAlignCenter.IsChecked = False
                btnAlignRight.IsChecked = False
            ElseIf _WMark.TextAlign = TextAlignment.Center Then
                btnAlignCenter.IsChecked = True
                btnAlignRight.IsChecked = False
                btnAlignLeft.IsChecked = False
            ElseIf _WMark.TextAlign = TextAlignment.Right Then
                btnAlignRight.IsChecked = True
                btnAlignLeft.IsChecked = False
                btnAlignCenter.IsChecked = False
            End If
            cmbPresetRotation.SelectedValue = WMark.Rotation
            txtWatermark.Text = _WMark.Text
            cmbFont.Text = _WMark.FontFamily
            txtFontSize.Text = _WMark.FontSize
            btnBold.IsChecked = _WMark.FontBold
            btnItalic.IsChecked = _WMark.FontItalic
            btnUnderline.IsChecked = _WMark.FontUnderline
            btnStrikeThrough.IsChecked = _WMark.FontStrikethrough
            recFontColor.Fill = New SolidColorBrush(_WMark.TextColor)
            chkAddShadow.IsChecked = _WMark.Shadow
            recShadowColor.Fill = New SolidColorBrush(_WMark.ShadowColor)
            gbWatermarkText.Visibility = Windows.Visibility.Visible
            gbWatermarkImage.Visibility = Windows.Visibility.Collapsed
            gbMoreText.Visibility = Windows.Visibility.Visible
            gbFontOptions.Visibility = Windows.Visibility.Visible
            ' Relative sizes use combo item 0, show lblFontSymbol and cap the spin box at 100.
            ' Absolute sizes use item 1, hide the symbol and raise the cap to Integer.MaxValue.
            If _WMark.IsRelative Then
                cmbFontSize.SelectedIndex = 0
                lblFontSymbol.Visibility = Visibility.Visible
                txtFontSize.Maximum = 100
            Else
                cmbFontSize.SelectedIndex = 1
                lblFontSymbol.Visibility = Visibility.Hidden
                txtFontSize.Maximum = Integer.MaxValue
            End If
            gbResize.Visibility = Windows.Visibility.Collapsed
        ElseIf _WMark.Type = WatermarkType.Image Then
            gbResize.Visibility = Windows.Visibility.Visible
            txtImage.Text = _WMark.ImagePath
            gbWatermarkText.Visibility = Windows.Visibility.Collapsed
            gbWatermarkImage.Visibility = Windows.Visibility.Visible
            gbMoreText.Visibility = Windows.Visibility.Collapsed
            gbFontOptions.Visibility = Windows.Visibility.Collapsed
            chk_TransparentColor.IsChecked = _WMark.IsTransparent
            recTransparentColor.Fill = New SolidColorBrush(_WMark.TransparentColor)
            ' ResizeWidth is held as a fraction and shown times 100, so 0.25 shows as 25;
            ' txtResizePercentW_TextChanged divides by 100 on the way back.
            txtResizePercentW.Text = _WMark.ResizeWidth * 100
            chkResize.IsChecked = _WMark.ResizeImage
            txtResizeAbsoluteW.Text = _WMark.Width
            txtResizeAbsoluteH.Text = _WMark.Height
            If _WMark.ResizeFormat = ResizeType.Precentage Then
                rbResizePercentage.IsChecked = True
            ElseIf _WMark.ResizeFormat = ResizeType.Absolute Then
                rbResizeAbsolute.IsChecked = True
            End If
            ' ResizeByWidth True selects combo item 0, False selects item 1.
            If _WMark.ResizeByWidth Then
                cmbResizePercentType.SelectedIndex = 0
            Else
                cmbResizePercentType.SelectedIndex = 1
            End If
        End If
        ' From here on, the settings apply to text and image watermarks alike.
        sldTransparency.Value = _WMark.Transparency
        lblTransparency.Content = _WMark.Transparency & "%"
        nudRotataion.Value = _WMark.Rotation
        chkHorizontalTiling.IsChecked = _WMark.HorizontalTiling
        txtHSpacing.Text = _WMark.HorizontalSpacing
        chkVerticalTiling.IsChecked = _WMark.VerticalTiling
        txtVSpacing.Text = _WMark.VerticalSpacing
        ' A custom position also checks the top-left preset, so the preset grid is never left
        ' without a selection.
        If _WMark.Position = WatermarkPosition.Custom Then
            rbCustomPosition.IsChecked = True
            txtLeft.Text = _WMark.CustomPositionLeft
            txtTop.Text = _WMark.CustomPositionTop
            rbPresetPositionTL.IsChecked = True
        Else
            rbPresetPosition.IsChecked = True
            Select Case _WMark.Position
                Case WatermarkPosition.TopLeft
                    rbPresetPositionTL.IsChecked = True
                Case WatermarkPosition.TopCenter
                    rbPresetPositionTC.IsChecked = True
                Case WatermarkPosition.TopRight
                    rbPresetPositionTR.IsChecked = True
                Case WatermarkPosition.MiddleLeft
                    rbPresetPositionML.IsChecked = True
                Case WatermarkPosition.MiddleCenter
                    rbPresetPositionMC.IsChecked = True
                Case WatermarkPosition.MiddleRight
                    rbPresetPositionMR.IsChecked = True
                Case WatermarkPosition.BottomLeft
                    rbPresetPositionBL.IsChecked = True
                Case WatermarkPosition.BottomCenter
                    rbPresetPositionBC.IsChecked = True
                Case WatermarkPosition.BottomRight
                    rbPresetPositionBR.IsChecked = True
            End Select
        End If
        txtPaddingLeft.Text = _WMark.PaddingLeft
        txtPaddingRight.Text = _WMark.PaddingRight
        txtPaddingTop.Text = _WMark.PaddingTop
        txtPaddingBottom.Text = _WMark.PaddingBottom
        ' The helpers run last so that visibility and enabled states follow the values just
        ' loaded; before the window has loaded they do nothing.
        ShowHideShadowControls()
        ShowHideHSpacingControls()
        ShowHideVSpacingControls()
        EnableDisablePositionControls()

    End Sub

    Private Sub chkAddShadow_Checked(sender As Object, e As RoutedEventArgs) Handles chkAddShadow.Checked

        ' Guarded because LoadWatermark sets chkAddShadow before load. The shadow colour swatch is
        ' visible only while the box is checked.
        If Me.IsLoaded Then
            _WMark.Shadow = True
            ShowHideShadowControls()
            ReflectWaterMark()
        End If

    End Sub

    Private Sub chkAddShadow_Unchecked(sender As Object, e As RoutedEventArgs) Handles chkAddShadow.Unchecked

        If Me.IsLoaded Then
            _WMark.Shadow = False
            ShowHideShadowControls()
            ReflectWaterMark()
        End If

    End Sub

    Private Sub btnInsertMacro_Click(sender As Object, e As RoutedEventArgs) Handles btnInsertMacro.Click

        InsertMacro()

    End Sub

    ''' <summary>
    ''' Not available in the free edition. Item 0, Auto number, has no Tag and builds its macro
    ''' through the AutoNumber dialog. Every other item carries its macro token in Tag, for example
    ''' &lt;&lt;FULLPATH&gt;&gt; or, for the EXIF entries added later, &lt;&lt;EXIF:key&gt;&gt;.
    ''' </summary>
    Private Sub InsertMacro()

        ' Free mode stops here, before the selection is read, and shows the message for phrase
        ' 201.
        If Mode = "Free" Then
            Main.ProFeatureLimitation(CStr(Phrases.Item("201")))
            Exit Sub
        End If

        If lbMacros.SelectedItems.Count > 0 Then
            Dim Macro As String = ""
            If lbMacros.SelectedIndex = 0 Then 'Autonumber
                Dim AutoNumberDialog As New AutoNumber
                ' Centres the dialog on the primary screen for an assumed size of 300 by 200; on a
                ' 1920 by 1080 screen that gives Left 810 and Top 440.
                AutoNumberDialog.Left = (SystemParameters.PrimaryScreenWidth - 300) / 2
                AutoNumberDialog.Top = (SystemParameters.PrimaryScreenHeight - 200) / 2
                AutoNumberDialog.HorizontalAlignment = HorizontalAlignment.Center
                AutoNumberDialog.VerticalAlignment = VerticalAlignment.Center
                ' If the dialog is cancelled or returns an empty macro, Macro stays empty, so
                ' nothing is inserted but the watermark is still pushed to the owner.
                If AutoNumberDialog.ShowDialog Then
                    If Not String.IsNullOrEmpty(AutoNumberDialog.AutoNumberMacro) Then
                        Macro = AutoNumberDialog.AutoNumberMacro
                    End If
                End If
            Else
                ' Every other entry, including those added by LoadEXIFTags, carries its token in
                ' Tag.
                Macro = CType(lbMacros.SelectedItem, ListBoxItem).Tag.ToString
            End If
            ' Inserted at the caret like the special characters, and the caret then moves past the
            ' token.
            Dim CaretIndex As Integer = txtWatermark.SelectionStart
            txtWatermark.Text = txtWatermark.Text.Insert(CaretIndex, Macro)
            txtWatermark.SelectionStart = CaretIndex + Macro.Length
            ReflectWaterMark()
        End If

    End Sub

    Private Sub sldTransparency_ValueChanged(sender As Object, e As RoutedPropertyChangedEventArgs(Of Double)) Handles sldTransparency.ValueChanged

        If Me.IsLoaded Then
            ' The label and the watermark follow the slider only once the window has loaded;
            ' LoadWatermark sets the label itself.
            lblTransparency.Content = sldTransparency.Value & "%"
            _WMark.Transparency = sldTransparency.Value
            ReflectWaterMark()
        End If

    End Sub

    Private Sub cmbPresetRotation_SelectionChanged(sender As Object, e As SelectionChangedEventArgs) Handles cmbPresetRotation.SelectionChanged

        If Me.IsLoaded Then
            Dim i As Integer = cmbPresetRotation.SelectedIndex
            If Not i = -1 Then
                ' The preset's Tag holds its angle. Writing it to nudRotataion lets
                ' nudRotataion_ValueChanged update the watermark, so every rotation change flows
                ' through that one handler. Index -1 means no preset is selected.
                nudRotataion.Value = CInt(cmbPresetRotation.Items(i).Tag.ToString)
            End If
        End If

    End Sub

    Private Sub chkHorizontalTiling_Checked(sender As Object, e As RoutedEventArgs) Handles chkHorizontalTiling.Checked
        ' In free mode the box is unchecked again, which raises chkHorizontalTiling_Unchecked and
        ' stores False, and then the limitation message for phrase 202 is shown.
        If Not Mode = "Free" Then
            _WMark.HorizontalTiling = chkHorizontalTiling.IsChecked
            ShowHideHSpacingControls()
            ReflectWaterMark()
        Else
            chkHorizontalTiling.IsChecked = False
            Main.ProFeatureLimitation(CStr(Phrases.Item("202")))
            ShowHideHSpacingControls()
        End If

    End Sub

    Private Sub chkHorizontalTiling_Unchecked(sender As Object, e As RoutedEventArgs) Handles chkHorizontalTiling.Unchecked

        ' Not guarded by IsLoaded, so it also writes during LoadWatermark; IsChecked is False
        ' whenever this runs.
        _WMark.HorizontalTiling = chkHorizontalTiling.IsChecked
        ShowHideHSpacingControls()
        ReflectWaterMark()

    End Sub

    Private Sub chkVerticalTiling_Checked(sender As Object, e As RoutedEventArgs) Handles chkVerticalTiling.Checked
        If Not Mode = "Free" Then
            _WMark.VerticalTiling = chkVerticalTiling.IsChecked
            ShowHideVSpacingControls()
            ReflectWaterMark()
        Else
            chkVerticalTiling.IsChecked = False
            Main.ProFeatureLimitation(CStr(Phrases.Item("202")))
            ShowHideHSpacingControls()
        End If

    End Sub

    Private Sub chkVerticalTiling_Unchecked(sender As Object, e As RoutedEventArgs) Handles chkVerticalTiling.Unchecked

        ' Same pattern as horizontal tiling: it stores the unchecked state even before load, while
        ' the helpers wait for IsLoaded.
        _WMark.VerticalTiling = chkVerticalTiling.IsChecked
        ShowHideVSpacingControls()
        ReflectWaterMark()

    End Sub

    ''' <summary>
    ''' Hidden rather than Collapsed keeps the layout from shifting when the swatch toggles.
    ''' </summary>
    Private Sub ShowHideShadowControls()

        If Me.IsLoaded Then
            If chkAddShadow.IsChecked Then
                recShadowColor.Visibility = Visibility.Visible
            Else
                recShadowColor.Visibility = Visibility.Hidden
            End If
        End If

    End Sub

    ''' <summary>
    ''' Both spacing helpers end by refreshing the position controls, since tiling in either
    ''' direction disables positioning; that call in turn refreshes the padding controls.
    ''' </summary>
    Private Sub ShowHideHSpacingControls()

        If Me.IsLoaded Then
            If chkHorizontalTiling.IsChecked Then
                lblHSpacing.Visibility = Windows.Visibility.Visible
                txtHSpacing.Visibility = Windows.Visibility.Visible
            Else
                lblHSpacing.Visibility = Windows.Visibility.Hidden
                txtHSpacing.Visibility = Windows.Visibility.Hidden
            End If
            EnableDisablePositionControls()
        End If

    End Sub

    Private Sub ShowHideVSpacingControls()

        If Me.IsLoaded Then
            If chkVerticalTiling.IsChecked Then
                lblVSpacing.Visibility = Visibility.Visible
                txtVSpacing.Visibility = Visibility.Visible
            Else
                lblVSpacing.Visibility = Visibility.Hidden
                txtVSpacing.Visibility = Visibility.Hidden
            End If
            EnableDisablePositionControls()
        End If

    End Sub

    ''' <summary>
    ''' Starts with all padding disabled, then enables sides. Any tiling enables all four. A preset
    ''' enables the sides the watermark is anchored against: left for the left and centre columns,
    ''' right only for the right column, top for the top and middle rows, bottom only for the bottom
    ''' row. MiddleCenter, for example, enables left and top. A custom position without tiling
    ''' leaves all four disabled.
    ''' </summary>
    Private Sub ShowHidePaddingControls()

        If Me.IsLoaded Then
            lblPaddingTop.IsEnabled = False
            lblPaddingBottom.IsEnabled = False
            lblPaddingLeft.IsEnabled = False
            lblPaddingRight.IsEnabled = False
            If ((chkHorizontalTiling.IsChecked = True) Or (chkVerticalTiling.IsChecked = True)) Then
                lblPaddingTop.IsEnabled = True
                lblPaddingLeft.IsEnabled = True
                lblPaddingBottom.IsEnabled = True
                lblPaddingRight.IsEnabled = True
            ElseIf (rbPresetPosition.IsChecked = True) Then
                lblPaddingLeft.IsEnabled = rbPresetPositionTL.IsChecked Or rbPresetPositionML.IsChecked Or rbPresetPositionBL.IsChecked Or rbPresetPositionTC.IsChecked Or rbPresetPositionMC.IsChecked Or rbPresetPositionBC.IsChecked
                lblPaddingRight.IsEnabled = rbPresetPositionTR.IsChecked Or rbPresetPositionMR.IsChecked Or rbPresetPositionBR.IsChecked
                lblPaddingTop.IsEnabled = rbPresetPositionTL.IsChecked Or rbPresetPositionTC.IsChecked Or rbPresetPositionTR.IsChecked Or rbPresetPositionML.IsChecked Or rbPresetPositionMC.IsChecked Or rbPresetPositionMR.IsChecked
                lblPaddingBottom.IsEnabled = rbPresetPositionBL.IsChecked Or rbPresetPositionBC.IsChecked Or rbPresetPositionBR.IsChecked
            End If
            ' Each text box follows its label's enabled state.
            txtPaddingTop.IsEnabled = lblPaddingTop.IsEnabled
            txtPaddingBottom.IsEnabled = lblPaddingBottom.IsEnabled
            txtPaddingLeft.IsEnabled = lblPaddingLeft.IsEnabled
            txtPaddingRight.IsEnabled = lblPaddingRight.IsEnabled
        End If

    End Sub

    Private Sub btnChangeFontColor_Click(sender As Object, e As MouseButtonEventArgs) Handles recFontColor.MouseDown

        ' The WinForms colour dialog returns a System.Drawing colour; only its RGB parts are kept,
        ' so the stored colour is always opaque.
        Dim dlg As New Forms.ColorDialog

        If dlg.ShowDialog = Forms.DialogResult.OK Then
            recFontColor.Fill = New SolidColorBrush(Color.FromRgb(dlg.Color.R, dlg.Color.G, dlg.Color.B))
            _WMark.TextColor = Color.FromRgb(dlg.Color.R, dlg.Color.G, dlg.Color.B)
            ReflectWaterMark()
        End If

    End Sub

    Private Sub btnChangeShadowColor_Click(sender As Object, e As MouseButtonEventArgs) Handles recShadowColor.MouseDown

        Dim dlg As New Forms.ColorDialog

        If dlg.ShowDialog = Forms.DialogResult.OK Then
            recShadowColor.Fill = New SolidColorBrush(Color.FromRgb(dlg.Color.R, dlg.Color.G, dlg.Color.B))
            _WMark.ShadowColor = Color.FromRgb(dlg.Color.R, dlg.Color.G, dlg.Color.B)
            ReflectWaterMark()
        End If

    End Sub

    ''' <summary>
    ''' Tiling overrides positioning, so with tiling on every position control is disabled.
    ''' Otherwise both mode radios are enabled and only the inputs of the checked mode are: the nine
    ''' presets for preset mode, the Left and Top boxes for custom mode.
    ''' </summary>
    Private Sub EnableDisablePositionControls()

        If Me.IsLoaded Then
            If chkHorizontalTiling.IsChecked = True Or chkVerticalTiling.IsChecked = True Then
                rbPresetPosition.IsEnabled = False
                rbCustomPosition.IsEnabled = False
                rbPresetPositionTL.IsEnabled = False
                rbPresetPositionTC.IsEnabled = False
                rbPresetPositionTR.IsEnabled = False
                rbPresetPositionML.IsEnabled = False
                rbPresetPositionMC.IsEnabled = False
                rbPresetPositionMR.IsEnabled = False
                rbPresetPositionBL.IsEnabled = False
                rbPresetPositionBC.IsEnabled = False
                rbPresetPositionBR.IsEnabled = False
                txtLeft.IsEnabled = False
                txtTop.IsEnabled = False
                lblLeft.IsEnabled = False
                lblTop.IsEnabled = False
            Else
                rbPresetPosition.IsEnabled = True
                rbCustomPosition.IsEnabled = True
                rbPresetPositionTL.IsEnabled = rbPresetPosition.IsChecked
                rbPresetPositionTC.IsEnabled = rbPresetPosition.IsChecked
                rbPresetPositionTR.IsEnabled = rbPresetPosition.IsChecked
                rbPresetPositionML.IsEnabled = rbPresetPosition.IsChecked
                rbPresetPositionMC.IsEnabled = rbPresetPosition.IsChecked
                rbPresetPositionMR.IsEnabled = rbPresetPosition.IsChecked
                rbPresetPositionBL.IsEnabled = rbPresetPosition.IsChecked
                rbPresetPositionBC.IsEnabled = rbPresetPosition.IsChecked
                rbPresetPositionBR.IsEnabled = rbPresetPosition.IsChecked
                txtLeft.IsEnabled = rbCustomPosition.IsChecked
                txtTop.IsEnabled = rbCustomPosition.IsChecked
                lblLeft.IsEnabled = rbCustomPosition.IsChecked
                lblTop.IsEnabled = rbCustomPosition.IsChecked
            End If
            ShowHidePaddingControls()
        End If

    End Sub

    Private Sub rbPresetPosition_Checked(sender As Object, e As RoutedEventArgs) Handles rbPresetPosition.Checked

        If Me.IsLoaded Then
            ' Coming back from Custom restores the last preset chosen, because Custom overwrote
            ' Position; PrevPosition is TopLeft if no preset has been picked yet.
            _WMark.Position = PrevPosition
            ReflectWaterMark()
            EnableDisablePositionControls()
        End If

    End Sub

    Private Sub rbCustomPosition_Checked(sender As Object, e As RoutedEventArgs) Handles rbCustomPosition.Checked
        ' Free mode checks the preset radio again, which raises rbPresetPosition_Checked and
        ' restores the previous preset, and then shows the message for phrase 203.
        If Not Mode = "Free" Then
            _WMark.Position = WatermarkPosition.Custom
            ReflectWaterMark()
            EnableDisablePositionControls()
        Else
            rbPresetPosition.IsChecked = True
            Main.ProFeatureLimitation(CStr(Phrases.Item("203")))
            EnableDisablePositionControls()
        End If

    End Sub

    Private Sub btnInsertSpecialChar_Click(sender As Object, e As RoutedEventArgs) Handles btnInsertSpecialChar.Click

        ' Nothing happens until a character has been picked in the grid.
        If Not String.IsNullOrEmpty(Special) Then
            Dim CaretIndex As Integer = txtWatermark.SelectionStart
            txtWatermark.Text = txtWatermark.Text.Insert(CaretIndex, Special)
            txtWatermark.SelectionStart = CaretIndex + Special.Length
        End If

    End Sub

    Private Sub txtWatermark_TextChanged(sender As Object, e As TextChangedEventArgs) Handles txtWatermark.TextChanged

        ' Every text change, including the programmatic inserts, copies the whole text into the
        ' watermark.
        _WMark.Text = txtWatermark.Text
        ReflectWaterMark()

    End Sub

    Private Sub cmbFont_SelectionChanged(sender As Object, e As SelectionChangedEventArgs) Handles cmbFont.SelectionChanged

        ' SelectedItem is the family name string added by LoadFonts, and it is Nothing when no
        ' item is selected.
        _WMark.FontFamily = cmbFont.SelectedItem
        ReflectWaterMark()

    End Sub

    Private Sub btnBold_Checked(sender As Object, e As RoutedEventArgs) Handles btnBold.Checked

        ' The Checked and Unchecked pair both copy the toggle's current state, so FontBold always
        ' matches the button.
        _WMark.FontBold = btnBold.IsChecked
        ReflectWaterMark()

    End Sub

    Private Sub btnBold_Unchecked(sender As Object, e As RoutedEventArgs) Handles btnBold.Unchecked

        _WMark.FontBold = btnBold.IsChecked
        ReflectWaterMark()

    End Sub

    Private Sub btnItalic_Checked(sender As Object, e As RoutedEventArgs) Handles btnItalic.Checked

        _WMark.FontItalic = btnItalic.IsChecked
        ReflectWaterMark()

    End Sub

    Private Sub btnItalic_Unchecked(sender As Object, e As RoutedEventArgs) Handles btnItalic.Unchecked

        _WMark.FontItalic = btnItalic.IsChecked
        ReflectWaterMark()

    End Sub

    Private Sub chkUnderline_Checked(sender As Object, e As RoutedEventArgs) Handles btnUnderline.Checked

        _WMark.FontUnderline = btnUnderline.IsChecked
        ReflectWaterMark()

    End Sub

    Private Sub chkUnderline_ContextMenuOpening(sender As Object, e As ContextMenuEventArgs) Handles btnUnderline.ContextMenuOpening

        _WMark.FontUnderline = btnUnderline.IsChecked
        ReflectWaterMark()

    End Sub

    Private Sub btnStrikethrough_Checked(sender As Object, e As RoutedEventArgs) Handles btnStrikeThrough.Checked

        _WMark.FontStrikethrough = btnStrikeThrough.IsChecked
        ReflectWaterMark()

    End Sub

    Private Sub btnStrikethrough_Unchecked(sender As Object, e As RoutedEventArgs) Handles btnStrikeThrough.Unchecked

        _WMark.FontStrikethrough = btnStrikeThrough.IsChecked
        ReflectWaterMark()

    End Sub

    Private Sub nudRotataion_ValueChanged(sender As Object, e As RoutedPropertyChangedEventArgs(Of Object)) Handles nudRotataion.ValueChanged

        If Me.IsLoaded Then
            ' A cleared spin box is set back to 0 before its Value is read; that Value change may
            ' raise this handler again.
            If String.IsNullOrEmpty(nudRotataion.Text.Trim) Then
                nudRotataion.Value = 0
            End If
            _WMark.Rotation = CInt(nudRotataion.Value)
            ReflectWaterMark()
        End If

    End Sub

    Private Sub txtHSpacing_TextChanged(sender As Object, e As TextChangedEventArgs) Handles txtHSpacing.TextChanged

        If Me.IsLoaded Then
            ' Empty, non-numeric or negative text is replaced by "0". Assigning Text raises this
            ' handler again, which sees "0" and stores 0 before the outer call finishes. Numeric
            ' text goes through CInt, which rounds half to even, so "2.5" stores 2, and a number
            ' outside Integer range passes IsNumeric but makes CInt throw.
            If txtHSpacing.Text.Trim = "" Then
                txtHSpacing.Text = 0
            ElseIf Not IsNumeric(txtHSpacing.Text) Then
                txtHSpacing.Text = 0
            Else
                If CInt(txtHSpacing.Text) < 0 Then
                    txtHSpacing.Text = 0
                End If
            End If
            _WMark.HorizontalSpacing = CInt(txtHSpacing.Text)
            ReflectWaterMark()
        End If

    End Sub

    Private Sub txtVSpacing_TextChanged(sender As Object, e As TextChangedEventArgs) Handles txtVSpacing.TextChanged

        If Me.IsLoaded Then
            ' Same normalisation as the horizontal spacing box: empty, non-numeric or negative
            ' text becomes "0".
            If txtVSpacing.Text.Trim = "" Then
                txtVSpacing.Text = 0
            ElseIf Not IsNumeric(txtVSpacing.Text) Then
                txtVSpacing.Text = 0
            Else
                If CInt(txtVSpacing.Text) < 0 Then
                    txtVSpacing.Text = 0
                End If
            End If
            _WMark.VerticalSpacing = CInt(txtVSpacing.Text)
            ReflectWaterMark()
        End If

    End Sub

    Private Sub rbPresetPositionTL_Checked(sender As Object, e As RoutedEventArgs) Handles rbPresetPositionTL.Checked

        ' Each preset sets the position, records it in PrevPosition for the later return from
        ' Custom, and aligns the text to the matching side: the left column gives Left, the centre
        ' column Center, the right column Right. Checking the alignment button runs its handler,
        ' which unchecks the other two.
        If Not Me.IsLoaded Then Exit Sub
        _WMark.Position = WatermarkPosition.TopLeft
        PrevPosition = _WMark.Position
        _WMark.TextAlign = TextAlignment.Left
        btnAlignLeft.IsChecked = True
        ShowHidePaddingControls()
        ReflectWaterMark()

    End Sub

    Private Sub rbPresetPositionTC_Checked(sender As Object, e As RoutedEventArgs) Handles rbPresetPositionTC.Checked

        If Not Me.IsLoaded Then Exit Sub
        _WMark.Position = WatermarkPosition.TopCenter
        PrevPosition = _WMark.Position
        _WMark.TextAlign = TextAlignment.Center
        btnAlignCenter.IsChecked = True
        ShowHidePaddingControls()
        ReflectWaterMark()

    End Sub

    Private Sub rbPresetPositionTR_Checked(sender As Object, e As RoutedEventArgs) Handles rbPresetPositionTR.Checked

        If Not Me.IsLoaded Then Exit Sub
        _WMark.Position = WatermarkPosition.TopRight
        PrevPosition = _WMark.Position
        _WMark.TextAlign = TextAlignment.Right
        btnAlignRight.IsChecked = True
        ShowHidePaddingControls()
        ReflectWaterMark()

    End Sub

    Private Sub rbPresetPositionML_Checked(sender As Object, e As RoutedEventArgs) Handles rbPresetPositionML.Checked

        If Not Me.IsLoaded Then Exit Sub
        _WMark.Position = WatermarkPosition.MiddleLeft
        PrevPosition = _WMark.Position
        _WMark.TextAlign = TextAlignment.Left
        btnAlignLeft.IsChecked = True
        ShowHidePaddingControls()
        ReflectWaterMark()

    End Sub

    Private Sub rbPresetPositionMC_Checked(sender As Object, e As RoutedEventArgs) Handles rbPresetPositionMC.Checked

        If Not Me.IsLoaded Then Exit Sub
        _WMark.Position = WatermarkPosition.MiddleCenter
        PrevPosition = _WMark.Position
        _WMark.TextAlign = TextAlignment.Center
        btnAlignCenter.IsChecked = True
        ShowHidePaddingControls()
        ReflectWaterMark()

    End Sub

    Private Sub rbPresetPositionMR_Checked(sender As Object, e As RoutedEventArgs) Handles rbPresetPositionMR.Checked

        If Not Me.IsLoaded Then Exit Sub
        _WMark.Position = WatermarkPosition.MiddleRight
        PrevPosition = _WMark.Position
        _WMark.TextAlign = TextAlignment.Right
        btnAlignRight.IsChecked = True
        ShowHidePaddingControls()
        ReflectWaterMark()

    End Sub

    Private Sub rbPresetPositionBL_Checked(sender As Object, e As RoutedEventArgs) Handles rbPresetPositionBL.Checked

        If Not Me.IsLoaded Then Exit Sub
        _WMark.Position = WatermarkPosition.BottomLeft
        PrevPosition = _WMark.Position
        _WMark.TextAlign = TextAlignment.Left
        btnAlignLeft.IsChecked = True
        ShowHidePaddingControls()
        ReflectWaterMark()

    End Sub

    Private Sub rbPresetPositionBC_Checked(sender As Object, e As RoutedEventArgs) Handles rbPresetPositionBC.Checked

        If Not Me.IsLoaded Then Exit Sub
        _WMark.Position = WatermarkPosition.BottomCenter
        PrevPosition = _WMark.Position
        _WMark.TextAlign = TextAlignment.Center
        btnAlignCenter.IsChecked = True
        ShowHidePaddingControls()
        ReflectWaterMark()

    End Sub

    Private Sub rbPresetPositionBR_Checked(sender As Object, e As RoutedEventArgs) Handles rbPresetPositionBR.Checked

        If Not Me.IsLoaded Then Exit Sub
        _WMark.Position = WatermarkPosition.BottomRight
        PrevPosition = _WMark.Position
        _WMark.TextAlign = TextAlignment.Right
        btnAlignRight.IsChecked = True
        ShowHidePaddingControls()
        ReflectWaterMark()

    End Sub

    Private Sub txtLeft_TextChanged(sender As Object, e As TextChangedEventArgs) Handles txtLeft.TextChanged

        If Me.IsLoaded Then
            ' Decimals are rounded and written back, so "12.7" becomes "13", and that assignment
            ' raises this handler again with the integer text. Non-numeric text becomes 0.
            ' Negative numbers are kept, unlike in the spacing boxes.
            If IsNumeric(txtLeft.Text) Then
                If txtLeft.Text.Contains(".") Then
                    txtLeft.Text = CInt(txtLeft.Text)
                End If
            Else
                txtLeft.Text = 0
            End If
            _WMark.CustomPositionLeft = CInt(txtLeft.Text)
            ReflectWaterMark()
        End If

    End Sub

    Private Sub txtTop_TextChanged(sender As Object, e As TextChangedEventArgs) Handles txtTop.TextChanged

        If Me.IsLoaded Then
            ' Same rules as txtLeft: decimals are rounded into the box and non-numeric text
            ' becomes 0.
            If IsNumeric(txtTop.Text) Then
                If txtTop.Text.Contains(".") Then
                    txtTop.Text = CInt(txtTop.Text)
                End If
            Else
                txtTop.Text = 0
            End If
            _WMark.CustomPositionTop = CInt(txtTop.Text)
            ReflectWaterMark()
        End If

    End Sub

    ''' <summary>
    ''' One handler serves the four padding boxes, which it tells apart by control Name; a box with
    ''' any other name stores nothing but still triggers ReflectWaterMark.
    ''' </summary>
    Private Sub txt_TextChanged(sender As Object, e As TextChangedEventArgs)

        If Me.IsLoaded Then
            Dim txt As TextBox = CType(sender, TextBox)
            If IsNumeric(txt.Text) Then
                If txt.Text.Contains(".") Then
                    txt.Text = CInt(txt.Text)
                End If
            Else
                txt.Text = 0
            End If
            ' In free mode any non-zero padding is reset to 0 with the message for phrase 204, and
            ' the watermark's padding is never written.
            If Mode = "Free" Then
                If CDbl(txt.Text) <> 0 Then
                    Main.ProFeatureLimitation(CStr(Phrases.Item("204")))
                    txt.Text = 0
                End If
            Else
                Select Case txt.Name
                    Case "txtPaddingLeft"
                        _WMark.PaddingLeft = CInt(txt.Text)
                    Case "txtPaddingRight"
                        _WMark.PaddingRight = CInt(txt.Text)
                    Case "txtPaddingTop"
                        _WMark.PaddingTop = CInt(txt.Text)
                    Case "txtPaddingBottom"
                        _WMark.PaddingBottom = CInt(txt.Text)
                End Select
                ReflectWaterMark()
            End If
        End If

    End Sub

    Private Sub btnBrowse_Click(sender As Object, e As RoutedEventArgs) Handles btnBrowse.Click

        Dim openfile As New Microsoft.Win32.OpenFileDialog
        Dim img As BitmapImage
        ' Filter entries are label and pattern pairs joined by bars; the first entry, which lists
        ' every extension, is the default.
        openfile.Filter = "Images|*.jpg; *.jpeg; *.bmp; *.png; *.gif; *.tif; *.tiff"
        openfile.Filter &= "|BMP Images|*.bmp"
        openfile.Filter &= "|GIF Images|*.gif"
        openfile.Filter &= "|JPG Images|*.jpg; *.jpeg"
        openfile.Filter &= "|PNG Images|*.png"
        openfile.Filter &= "|TIFF Images|*.tif; *.tiff"
        openfile.Multiselect = False

        If openfile.ShowDialog = True Then
            txtImage.Text = openfile.FileName
            img = New BitmapImage(New Uri(txtImage.Text))
            ' The image is measured only while resizing is off. Its pixel size feeds the
            ' aspect-ratio handlers, and ResizeWidth becomes the image width divided by the owner
            ' window's width, so a 400 pixel image in a 1000 pixel wide owner gives 0.4, shown as
            ' 40. The owner must be a MainWindow for this cast. With resizing on, the earlier
            ' resize values are kept.
            If Not _WMark.ResizeImage Then
                ImageWidth = img.PixelWidth
                ImageHeight = img.PixelHeight
                _WMark.ResizeWidth = img.PixelWidth / CType(Owner, MainWindow).ActualWidth
                ' ImageWidth and ImageHeight are set before these boxes, so their TextChanged
                ' handlers already work with the new ratio.
                txtResizeAbsoluteW.Text = img.PixelWidth
                txtResizeAbsoluteH.Text = img.PixelHeight
                txtResizePercentW.Text = Math.Round(_WMark.ResizeWidth * 100)
            End If
            ' The path is stored last, so ReflectWaterMark sees the new image.
            _WMark.ImagePath = txtImage.Text
            ReflectWaterMark()
        End If

    End Sub

    Private Sub btnOK_Click(sender As Object, e As RoutedEventArgs) Handles btnOK.Click

        Me.Hide()

    End Sub

    Public Sub LoadEXIFTags()

        Dim i As Integer, j As Integer, M As String, key As String
        ' Keeps the first 11 fixed entries and drops the EXIF entries from an earlier image, so
        ' calling this again for another preview does not stack them.
        While lbMacros.Items.Count > 11
            lbMacros.Items.RemoveAt(11)
        End While
        Dim fstream As FileStream
        Dim decoder As BitmapDecoder, frame As BitmapFrame
        Dim metadata As BitmapMetadata

        ' With no PreviewImage the list keeps only the fixed entries.
        If Not String.IsNullOrEmpty(PreviewImage) Then
            fstream = New FileStream(PreviewImage, FileMode.Open, FileAccess.Read, FileShare.Read)
            ' Only the first frame's metadata is read, and BitmapCacheOption.None decodes on
            ' demand from the open stream.
            decoder = BitmapDecoder.Create(fstream, BitmapCreateOptions.PreservePixelFormat, BitmapCacheOption.None)
            frame = decoder.Frames(0)
            metadata = CType(frame.Metadata, BitmapMetadata)
            AllMetadataItems.Clear()
            ' Collection starts at the APP1 IFD block and descends into nested blocks, leaving
            ' full query paths in AllMetadataItems.
            CaptureMetadata(DirectCast(metadata.GetQuery("/app1/ifd"), ImageMetadata), "/app1/ifd")
            For i = 0 To AllMetadataItems.Count - 1
                ' Paths end in a segment like {ushort=1234}; the text between the last = and the
                ' final character is the tag key, so "/app1/ifd/{ushort=1234}" gives "1234". Paths
                ' without = are skipped.
                j = AllMetadataItems.Item(i).location.LastIndexOf("=")
                If j > -1 Then
                    key = AllMetadataItems.Item(i).location.Substring(j + 1, AllMetadataItems.Item(i).location.Length - (j + 2))
                    If IsNumeric(key) Then
                        ' Only numeric keys found in ExifTags get an entry, labelled with phrase
                        ' 100 followed by the tag's name from ExifTags.
                        If ExifTags.ContainsKey(CInt(key)) Then
                            M = ExifTags.Item(CInt(key))
                            ' Entries whose value is itself a nested metadata block are skipped,
                            ' tested by the type name that ToString returns. A key met under more
                            ' than one path gives one entry per path.
                            If Not AllMetadataItems.Item(i).value.ToString.StartsWith("System.Windows.Media.Imaging.BitmapMetadata") Then
                                Dim item As New ListBoxItem
                                item.Content = Phrases.Item("100") & " - " & M
                                ' The Tag holds the token that InsertMacro inserts, and
                                ' double-clicking the entry inserts it directly.
                                item.Tag = "<<EXIF:" & key & ">>"
                                AddHandler item.MouseDoubleClick, AddressOf ListBoxItem_DoubleClick
                                lbMacros.Items.Add(item)
                            End If
                        End If
                    End If

                End If
            Next
        End If

    End Sub

    ''' <summary>
    ''' Depth-first walk: every name in the block is recorded with its full path, the parent query
    ''' followed by the relative name. Values that are themselves BitmapMetadata are both recorded
    ''' and walked, with their path as the new prefix. Input that is not BitmapMetadata, including
    ''' Nothing, adds nothing.
    ''' </summary>
    Private Sub CaptureMetadata(ByVal imageMetadata As ImageMetadata, ByVal query As String)

        Dim bm2 As BitmapMetadata
        Dim location As String
        Dim objvalue As Object
        Dim Item As RawMetadataItem
        Dim metadata As BitmapMetadata = TryCast(imageMetadata, BitmapMetadata)

        If metadata IsNot Nothing Then
            For Each name As String In metadata
                location = query & name
                objvalue = metadata.GetQuery(name)
                Item = New RawMetadataItem
                Item.location = location
                Item.value = objvalue
                AllMetadataItems.Add(Item)
                bm2 = TryCast(objvalue, BitmapMetadata)
                If bm2 IsNot Nothing Then
                    CaptureMetadata(bm2, location)
                End If
            Next
        End If

    End Sub

    ''' <summary>
    ''' The single route from the window to the owner. Nothing happens before load, without an
    ''' Owner, or when the watermark has neither text nor an image path. A watermark with a
    ''' LabelName is refreshed in place; one without is handed to AddWaterMarkItem.
    ''' </summary>
    Private Sub ReflectWaterMark()

        If Me.IsLoaded AndAlso Owner IsNot Nothing Then
            Dim Window As MainWindow = CType(Owner, MainWindow)
            ' Or evaluates both sides, and either value being set is enough.
            If _WMark.Text IsNot Nothing Or _WMark.ImagePath IsNot Nothing Then
                If _WMark.LabelName IsNot Nothing Then
                    Window.RefreshWaterMark(_WMark)
                Else
                    Window.AddWaterMarkItem(_WMark)
                End If
            End If
        End If

    End Sub

    Private Sub chkUnderline_Unchecked(sender As Object, e As RoutedEventArgs) Handles btnUnderline.Unchecked

        _WMark.FontUnderline = btnUnderline.IsChecked
        ReflectWaterMark()

    End Sub

    Private Sub ListBoxItem_DoubleClick(ByVal sender As Object, ByVal e As RoutedEventArgs)

        InsertMacro()

    End Sub

    ''' <summary>
    ''' Steps by 2 per tick: "+" adds 2, and anything else subtracts 2 but never goes below 1, so 5
    ''' becomes 3, 3 becomes 1, 2 becomes 1 and 1 stays put. The early exit at 1 also skips
    ''' ReflectWaterMark.
    ''' </summary>
    Private Sub ChangeFontSize() Handles FontSizeTimer.Tick

        If FontSizeMode = "+" Then
            txtFontSize.Text = CInt(txtFontSize.Text) + 2
        Else
            If CInt(txtFontSize.Text) = 1 Then
                Exit Sub
            ElseIf CInt(txtFontSize.Text) = 2 Then
                txtFontSize.Text = 1
            Else
                txtFontSize.Text = CInt(txtFontSize.Text) - 2
            End If
        End If
        ' The box changes on every tick, but the watermark's size is written only once the window
        ' has loaded.
        If Me.IsLoaded Then
            _WMark.FontSize = CInt(txtFontSize.Text)
        End If
        ReflectWaterMark()

    End Sub

    Private Sub btnChangeTransparentColor_Click(sender As Object, e As RoutedEventArgs) Handles btnChangeTransparentColor.Click

        Dim dlg As New Forms.ColorDialog

        ' This dialog starts from the current swatch colour, alpha included; the chosen colour
        ' keeps only RGB, so it is opaque.
        Dim x As Color = CType(recTransparentColor.Fill, SolidColorBrush).Color
        dlg.Color = System.Drawing.Color.FromArgb(x.A, x.R, x.G, x.B)
        If dlg.ShowDialog = Forms.DialogResult.OK Then
            recTransparentColor.Fill = New SolidColorBrush(Color.FromRgb(dlg.Color.R, dlg.Color.G, dlg.Color.B))
            _WMark.TransparentColor = Color.FromRgb(dlg.Color.R, dlg.Color.G, dlg.Color.B)
            ReflectWaterMark()
        End If

    End Sub

    Private Sub chk_TransparentColor_Checked(sender As Object, e As RoutedEventArgs) Handles chk_TransparentColor.Checked

        ' The colour button and swatch are visible only while the transparent-colour option is on.
        _WMark.IsTransparent = True
        btnChangeTransparentColor.Visibility = Visibility.Visible
        recTransparentColor.Visibility = Visibility.Visible
        ReflectWaterMark()

    End Sub

    Private Sub chk_TransparentColor_Unchecked(sender As Object, e As RoutedEventArgs) Handles chk_TransparentColor.Unchecked

        _WMark.IsTransparent = False
        btnChangeTransparentColor.Visibility = Visibility.Hidden
        recTransparentColor.Visibility = Visibility.Hidden
        ReflectWaterMark()

    End Sub

    Private Sub txtFontSize_ValueChanged(sender As Object, e As RoutedPropertyChangedEventArgs(Of Object)) Handles txtFontSize.ValueChanged

        If Me.IsLoaded Then
            ' A cleared box becomes 1 before Value is read, so FontSize is never taken from empty
            ' text.
            If String.IsNullOrEmpty(txtFontSize.Text.Trim) Then
                txtFontSize.Value = 1
            End If
            _WMark.FontSize = CInt(txtFontSize.Value)
            ReflectWaterMark()
        End If

    End Sub

    Private Sub cmbFontSize_SelectionChanged(sender As Object, e As SelectionChangedEventArgs) Handles cmbFontSize.SelectionChanged

        If Me.IsLoaded Then
            ' Switching to relative caps the spin box at 100 and lowers any larger value, so 150
            ' becomes 100; that change raises txtFontSize_ValueChanged, which stores the new size.
            If cmbFontSize.SelectedIndex = 0 Then
                _WMark.IsRelative = True
                lblFontSymbol.Visibility = Visibility.Visible
                txtFontSize.Maximum = 100
                If txtFontSize.Value > 100 Then
                    txtFontSize.Value = 100
                End If
            Else
                _WMark.IsRelative = False
                lblFontSymbol.Visibility = Visibility.Hidden
                txtFontSize.Maximum = Integer.MaxValue
            End If
            ReflectWaterMark()
        End If

    End Sub

    Private Sub chkResize_Checked(sender As Object, e As RoutedEventArgs) Handles chkResize.Checked

        If Not Me.IsLoaded Then Exit Sub
        _WMark.ResizeImage = True
        ReflectWaterMark()
        ' Order matters: the first call enables every resize control, then the two mode helpers
        ' disable the inputs of whichever mode is not checked.
        EnableDisableResizeControls()
        EnableDisableAbsoluteResizeControls()
        EnableDisablePercentageResizeControls()

    End Sub

    Private Sub chkResize_Unchecked(sender As Object, e As RoutedEventArgs) Handles chkResize.Unchecked

        If Not Me.IsLoaded Then Exit Sub
        _WMark.ResizeImage = False
        ReflectWaterMark()
        ' Unchecking needs only the general helper, which disables every resize input.
        EnableDisableResizeControls()

    End Sub

    Private Sub EnableDisableResizeControls()

        ' CBool turns the nullable IsChecked into the Boolean that IsEnabled needs.
        If Me.IsLoaded Then
            txtResizeAbsoluteH.IsEnabled = CBool(chkResize.IsChecked)
            txtResizeAbsoluteW.IsEnabled = CBool(chkResize.IsChecked)
            txtResizePercentW.IsEnabled = CBool(chkResize.IsChecked)
            cmbResizePercentType.IsEnabled = CBool(chkResize.IsChecked)
            rbResizeAbsolute.IsEnabled = CBool(chkResize.IsChecked)
            rbResizePercentage.IsEnabled = CBool(chkResize.IsChecked)
        End If

    End Sub

    Private Sub EnableDisablePercentageResizeControls()

        If Me.IsLoaded Then
            label31.IsEnabled = CBool(rbResizePercentage.IsChecked)
            txtResizePercentW.IsEnabled = CBool(rbResizePercentage.IsChecked)
            cmbResizePercentType.IsEnabled = CBool(rbResizePercentage.IsChecked)
        End If

    End Sub

    Private Sub EnableDisableAbsoluteResizeControls()

        If Me.IsLoaded Then
            Label6.IsEnabled = CBool(rbResizeAbsolute.IsChecked)
            Label8.IsEnabled = CBool(rbResizeAbsolute.IsChecked)
            label9.IsEnabled = CBool(rbResizeAbsolute.IsChecked)
            label61.IsEnabled = CBool(rbResizeAbsolute.IsChecked)
            label71.IsEnabled = CBool(rbResizeAbsolute.IsChecked)
            label81.IsEnabled = CBool(rbResizeAbsolute.IsChecked)
            label9.IsEnabled = CBool(rbResizeAbsolute.IsChecked)
            txtResizeAbsoluteW.IsEnabled = CBool(rbResizeAbsolute.IsChecked)
            txtResizeAbsoluteH.IsEnabled = CBool(rbResizeAbsolute.IsChecked)
            chkPreserveAspectRatio.IsEnabled = CBool(rbResizeAbsolute.IsChecked)
        End If

    End Sub

    Private Sub rbResizePercentage_Unchecked(sender As Object, e As RoutedEventArgs) Handles rbResizePercentage.Unchecked

        ' Each resize radio's Checked and Unchecked events toggle its own inputs, so switching
        ' modes updates both sides.
        EnableDisablePercentageResizeControls()

    End Sub

    Private Sub rbResizeAbsolute_Checked(sender As Object, e As RoutedEventArgs) Handles rbResizeAbsolute.Checked

        EnableDisableAbsoluteResizeControls()
        ' Unlike the percentage radio, this handler has no IsLoaded check, so LoadWatermark's
        ' selection of absolute mode also writes ResizeFormat.
        _WMark.ResizeFormat = ResizeType.Absolute
        ReflectWaterMark()

    End Sub

    Private Sub rbResizeAbsolute_Unchecked(sender As Object, e As RoutedEventArgs) Handles rbResizeAbsolute.Unchecked

        EnableDisableAbsoluteResizeControls()

    End Sub

    Private Sub rbResizePercentage_Checked(sender As Object, e As RoutedEventArgs) Handles rbResizePercentage.Checked

        If Not Me.IsLoaded Then Exit Sub
        _WMark.ResizeFormat = ResizeType.Precentage
        EnableDisablePercentageResizeControls()
        ReflectWaterMark()

    End Sub

    Private Sub cmbResizePercentType_SelectionChanged(sender As Object, e As SelectionChangedEventArgs) Handles cmbResizePercentType.SelectionChanged

        If Not Me.IsLoaded Then Exit Sub
        Dim tag = CType(cmbResizePercentType.SelectedItem, ComboBoxItem).Tag
        ' The selected item's Tag decides: 1 sets ResizeByWidth True, and anything else sets it
        ' False. The Object comparison is loose, so a string "1" also matches.
        If tag = 1 Then
            _WMark.ResizeByWidth = True
        Else
            _WMark.ResizeByWidth = False
        End If
        ReflectWaterMark()

    End Sub

    Private Sub txtResizePercentW_TextChanged(sender As Object, e As TextChangedEventArgs) Handles txtResizePercentW.TextChanged

        If Not Me.IsLoaded Then Exit Sub
        ' Non-numeric text is ignored and the last ratio stays; "25" stores 0.25.
        If IsNumeric(txtResizePercentW.Text.Trim) Then
            _WMark.ResizeWidth = CDbl(txtResizePercentW.Text) / 100
            ReflectWaterMark()
        End If

    End Sub

    Private Sub txtResizeAbsoluteH_TextChanged(sender As Object, e As TextChangedEventArgs) Handles txtResizeAbsoluteH.TextChanged

        ' Does nothing until an image has been measured in btnBrowse_Click, since both ratios
        ' below need its size.
        If Not Me.IsLoaded Or ImageWidth = 0 Or ImageHeight = 0 Then Exit Sub
        Dim autoHeight As Double
        If IsNumeric(txtResizeAbsoluteW.Text.Trim) Then
            ' Fallback height from the width box and the image ratio: an 800 by 600 image with
            ' width 400 gives 300. With a non-numeric width, the image's own height is used.
            autoHeight = Math.Round((ImageHeight / ImageWidth) * CInt(txtResizeAbsoluteW.Text))
        Else
            autoHeight = ImageHeight
        End If
        ' Empty, non-numeric or non-positive heights are replaced by the fallback, and that
        ' assignment raises this handler again with the new text.
        If txtResizeAbsoluteH.Text.Trim = "" Then
            txtResizeAbsoluteH.Text = autoHeight
        ElseIf Not IsNumeric(txtResizeAbsoluteH.Text) Then
            txtResizeAbsoluteH.Text = autoHeight
        Else
            If CInt(txtResizeAbsoluteH.Text) <= 0 Then
                txtResizeAbsoluteH.Text = autoHeight
            Else
                ' With the ratio preserved, the width follows, so height 150 on an 800 by 600
                ' image sets width 200. HeightUpdating stops the width handler, which runs inside
                ' this assignment, from rewriting the height.
                If chkPreserveAspectRatio.IsChecked Then
                    If WidthUpdating = False Then
                        HeightUpdating = True
                        txtResizeAbsoluteW.Text = Math.Round((ImageWidth / ImageHeight) * CInt(txtResizeAbsoluteH.Text))
                    End If
                End If
            End If
        End If
        ' Cleared on every path so that later width edits can update the height again.
        HeightUpdating = False
        ' The text is converted implicitly for the Height property.
        _WMark.Height = txtResizeAbsoluteH.Text
        ReflectWaterMark()

    End Sub

    Private Sub txtResizeAbsoluteW_TextChanged(sender As Object, e As TextChangedEventArgs) Handles txtResizeAbsoluteW.TextChanged

        If Not Me.IsLoaded Or ImageWidth = 0 Or ImageHeight = 0 Then Exit Sub
        Dim autoWidth As Double
        If IsNumeric(txtResizeAbsoluteW.Text.Trim) Then
            ' Fallback width from the height box: an 800 by 600 image with height 300 gives 400.
            ' Otherwise the image's own width is used.
            autoWidth = Math.Round((ImageWidth / ImageHeight) * CInt(txtResizeAbsoluteH.Text))
        Else
            autoWidth = ImageWidth
        End If
        If txtResizeAbsoluteW.Text.Trim = "" Then
            txtResizeAbsoluteW.Text = autoWidth
        ElseIf Not IsNumeric(txtResizeAbsoluteW.Text) Then
            txtResizeAbsoluteW.Text = autoWidth
        Else
            If CInt(txtResizeAbsoluteW.Text) <= 0 Then
                txtResizeAbsoluteW.Text = autoWidth
            Else
                ' Mirror of the height handler: width 400 on an 800 by 600 image sets height 300,
                ' and WidthUpdating keeps the height handler from writing the width back.
                If chkPreserveAspectRatio.IsChecked Then
                    If HeightUpdating = False Then
                        WidthUpdating = True
                        txtResizeAbsoluteH.Text = Math.Round((ImageHeight / ImageWidth) * CInt(txtResizeAbsoluteW.Text))
                    End If
                End If
            End If
        End If
        WidthUpdating = False
        _WMark.Width = txtResizeAbsoluteW.Text
        ReflectWaterMark()

    End Sub

End Class
