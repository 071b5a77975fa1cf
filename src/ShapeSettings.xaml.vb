' Drives a single reusable dialog that edits a shape watermark. Each control handler copies its
' value into the shared Watermark in _Shape and then calls ReflectWaterMark, which pushes that
' watermark to the owning MainWindow as a new item or as a refresh. The window comes from Instance
' and is hidden instead of closed, so its controls and state last across uses. Assigning WShape
' loads a watermark through LoadWatermark. Handlers return early until the window has loaded, so
' events raised by filling in the controls before Loaded write nothing back. Colour swatches keep
' their WPF Color in Tag, and GenerateGradients reads these to paint the gradient previews.
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Media
Imports System.Windows.Shapes
Imports System.ComponentModel

Public Class ShapeSettings
    ''' <summary>
    ''' The one window, created lazily by Instance and kept alive because closing only hides it.
    ''' </summary>
    Private Shared _Instance As ShapeSettings
    ''' <summary>
    ''' The watermark being edited. Handlers write to this field directly, so it must already hold a
    ''' watermark from WShape before they run.
    ''' </summary>
    Private _Shape As Watermark

    ''' <summary>
    ''' Private, so Instance is the only way to create the window.
    ''' </summary>
    Private Sub New()
        InitializeComponent()
    End Sub

    ''' <summary>
    ''' The getter creates a default shape watermark when none is set. The setter replaces the
    ''' watermark, loads it into the controls, and then copies each swatch's brush colour into Tag,
    ''' because GenerateGradients and the swap button DirectCast Tag to Color. These casts assume
    ''' all three fills are SolidColorBrush.
    ''' </summary>
    Public Property WShape As Watermark
        Get
            If _Shape Is Nothing Then _Shape = New Watermark(WatermarkType.Shape)
            Return _Shape
        End Get
        Set(ByVal value As Watermark)
            _Shape = value
            LoadWatermark()
            recSolidColor.Tag = CType(recSolidColor.Fill, SolidColorBrush).Color
            recFirstColor.Tag = CType(recFirstColor.Fill, SolidColorBrush).Color
            recsecondColor.Tag = CType(recsecondColor.Fill, SolidColorBrush).Color
        End Set
    End Property

    Public Shared ReadOnly Property Instance() As ShapeSettings
        Get
            If _Instance Is Nothing Then _Instance = New ShapeSettings()
            Return _Instance
        End Get
    End Property

    ''' <summary>
    ''' The WinForms dialog returns a System.Drawing.Color. Only R, G and B are carried over, and
    ''' FromRgb makes the result fully opaque. Cancelling the dialog changes nothing.
    ''' </summary>
    Private Sub Button1_Click(sender As Object, e As RoutedEventArgs) Handles Button1.Click
        If Not IsLoaded Then Return
        Dim colorDialog As New System.Windows.Forms.ColorDialog
        If colorDialog.ShowDialog = Forms.DialogResult.OK Then
            recSolidColor.Fill = New System.Windows.Media.SolidColorBrush(System.Windows.Media.Color.FromRgb(colorDialog.Color.R, colorDialog.Color.G, colorDialog.Color.B))
            _Shape.SolidColor = System.Windows.Media.Color.FromRgb(colorDialog.Color.R, colorDialog.Color.G, colorDialog.Color.B)
            ReflectWaterMark()
        End If
    End Sub

    Private Sub rbSolid_Checked(sender As Object, e As RoutedEventArgs) Handles rbSolid.Checked
        If Not IsLoaded Then Return
        ' Control visibility is switched before IsGradient is written and the owner is updated.
        EnableDisableBackgroundControls()
        _Shape.IsGradient = False
        ReflectWaterMark()
    End Sub

    ''' <summary>
    ''' Solid mode shows only the solid swatch and its button. Gradient mode shows the gradient
    ''' panel, both swatches and their buttons, and hides the solid ones. If neither radio is
    ''' checked, nothing changes. Hidden keeps the layout space, unlike Collapsed.
    ''' </summary>
    Private Sub EnableDisableBackgroundControls()
        If Not IsLoaded Then Return
        If rbSolid.IsChecked Then
            pnlGradient.Visibility = Windows.Visibility.Hidden
            recsecondColor.Visibility = Windows.Visibility.Hidden
            recFirstColor.Visibility = Windows.Visibility.Hidden
            btnFirstColor.Visibility = Windows.Visibility.Hidden
            btnSecondColor.Visibility = Windows.Visibility.Hidden
            Button1.Visibility = Windows.Visibility.Visible
            recSolidColor.Visibility = Windows.Visibility.Visible
        ElseIf rbGradient.IsChecked Then
            pnlGradient.Visibility = Windows.Visibility.Visible
            recsecondColor.Visibility = Windows.Visibility.Visible
            recFirstColor.Visibility = Windows.Visibility.Visible
            btnFirstColor.Visibility = Windows.Visibility.Visible
            btnSecondColor.Visibility = Windows.Visibility.Visible
            Button1.Visibility = Windows.Visibility.Hidden
            recSolidColor.Visibility = Windows.Visibility.Hidden
        End If
    End Sub

    Private Sub rbGradient_Checked(sender As Object, e As RoutedEventArgs) Handles rbGradient.Checked
        If Not IsLoaded Then Return
        EnableDisableBackgroundControls()
        _Shape.IsGradient = True
        ReflectWaterMark()
    End Sub

    Private Sub btnFirstColor_Click(sender As Object, e As RoutedEventArgs) Handles btnFirstColor.Click
        If Not IsLoaded Then Return
        Dim colorDialog As New System.Windows.Forms.ColorDialog
        If colorDialog.ShowDialog = Forms.DialogResult.OK Then
            recFirstColor.Fill = New System.Windows.Media.SolidColorBrush(System.Windows.Media.Color.FromRgb(colorDialog.Color.R, colorDialog.Color.G, colorDialog.Color.B))
            ' Tag is updated together with Fill because GenerateGradients reads the colours from
            ' Tag, not from the brush.
            recFirstColor.Tag = System.Windows.Media.Color.FromRgb(colorDialog.Color.R, colorDialog.Color.G, colorDialog.Color.B)
            _Shape.FirstColor = System.Windows.Media.Color.FromRgb(colorDialog.Color.R, colorDialog.Color.G, colorDialog.Color.B)
            ' GenerateGradients ends with its own ReflectWaterMark, so the owner is updated twice
            ' on this path.
            GenerateGradients()
            ReflectWaterMark()
        End If
    End Sub

    Private Sub btnSecondColor_Click(sender As Object, e As RoutedEventArgs) Handles btnSecondColor.Click
        If Not IsLoaded Then Return
        Dim colorDialog As New System.Windows.Forms.ColorDialog
        If colorDialog.ShowDialog = Forms.DialogResult.OK Then
            recsecondColor.Fill = New System.Windows.Media.SolidColorBrush(System.Windows.Media.Color.FromRgb(colorDialog.Color.R, colorDialog.Color.G, colorDialog.Color.B))
            recsecondColor.Tag = System.Windows.Media.Color.FromRgb(colorDialog.Color.R, colorDialog.Color.G, colorDialog.Color.B)
            _Shape.SecondColor = System.Windows.Media.Color.FromRgb(colorDialog.Color.R, colorDialog.Color.G, colorDialog.Color.B)
            GenerateGradients()
            ReflectWaterMark()
        End If
    End Sub

    ''' <summary>
    ''' Swaps the two gradient colours. The first swatch's fill and Tag are saved before it is
    ''' overwritten. For example, red first and blue second become blue first and red second, in
    ''' both the swatches and _Shape.
    ''' </summary>
    Private Sub Button2_Click(sender As Object, e As RoutedEventArgs) Handles Button2.Click
        If Not IsLoaded Then Return
        Dim firstFill As Brush = recFirstColor.Fill
        Dim secondFill As Brush = recsecondColor.Fill
        Dim firstTag As Color = DirectCast(recFirstColor.Tag, Color)

        recFirstColor.Fill = secondFill
        recFirstColor.Tag = recsecondColor.Tag
        ' The new first colour is read from the brush, not from Tag, which relies on the fill
        ' being a SolidColorBrush.
        _Shape.FirstColor = CType(secondFill, SolidColorBrush).Color

        recsecondColor.Fill = firstFill
        recsecondColor.Tag = firstTag
        _Shape.SecondColor = firstTag
        GenerateGradients()
        ReflectWaterMark()
    End Sub

    ''' <summary>
    ''' Rebuilds the five preview rectangles from the colours in the swatch Tags. Each brush puts
    ''' the first colour at offset 0 and the second at offset 1.
    ''' </summary>
    Private Sub GenerateGradients()
        Dim firstColor As Color = DirectCast(recFirstColor.Tag, Color)
        Dim secondColor As Color = DirectCast(recsecondColor.Tag, Color)

        'Vertical
        Dim verticalBrush As New LinearGradientBrush
        ' Runs left to right across the middle. With red first and blue second, the left edge is
        ' red and the right edge is blue, giving vertical bands.
        verticalBrush.StartPoint = New Point(0, 0.5)
        verticalBrush.EndPoint = New Point(1, 0.5)
        verticalBrush.GradientStops.Add(New GradientStop(firstColor, 0))
        verticalBrush.GradientStops.Add(New GradientStop(secondColor, 1))
        recVertical.Fill = verticalBrush

        'Horizontal
        Dim horizontalBrush As New LinearGradientBrush
        ' Runs top to bottom, giving horizontal bands.
        horizontalBrush.StartPoint = New Point(0.5, 0)
        horizontalBrush.EndPoint = New Point(0.5, 1)
        horizontalBrush.GradientStops.Add(New GradientStop(firstColor, 0))
        horizontalBrush.GradientStops.Add(New GradientStop(secondColor, 1))
        recHorizontal.Fill = horizontalBrush

        'First Diagnal
        Dim diagnalBrush As New LinearGradientBrush
        ' Runs from the top-left corner to the bottom-right corner.
        diagnalBrush.StartPoint = New Point(0, 0)
        diagnalBrush.EndPoint = New Point(1, 1)
        diagnalBrush.GradientStops.Add(New GradientStop(firstColor, 0))
        diagnalBrush.GradientStops.Add(New GradientStop(secondColor, 1))
        recDiagonalLeft.Fill = diagnalBrush

        'Second Diagnal
        Dim recDiagonalRightBrush As New LinearGradientBrush
        ' Runs the opposite way, from bottom-right to top-left, so the first colour sits in the
        ' bottom-right corner.
        recDiagonalRightBrush.StartPoint = New Point(1, 1)
        recDiagonalRightBrush.EndPoint = New Point(0, 0)
        recDiagonalRightBrush.GradientStops.Add(New GradientStop(firstColor, 0))
        recDiagonalRightBrush.GradientStops.Add(New GradientStop(secondColor, 1))
        recDiagonalRight.Fill = recDiagonalRightBrush

        'Radial
        Dim recRadialBrush As New RadialGradientBrush
        ' Uses the default centre and radius, so the first colour is at the centre and fades to
        ' the second colour at the rim.
        recRadialBrush.GradientStops.Add(New GradientStop(firstColor, 0))
        recRadialBrush.GradientStops.Add(New GradientStop(secondColor, 1))
        recRadial.Fill = recRadialBrush

        ReflectWaterMark()
    End Sub

    ''' <summary>
    ''' One handler serves all five previews. The clicked rectangle's Name picks the GradientType. A
    ''' name that matches none of them still gets highlighted but leaves the type unchanged.
    ''' </summary>
    Private Sub recVertical_MouseDown(sender As Object, e As System.Windows.Input.MouseButtonEventArgs) Handles recVertical.MouseDown, recHorizontal.MouseDown, recDiagonalLeft.MouseDown, recDiagonalRight.MouseDown, recRadial.MouseDown
        If Not IsLoaded Then Return
        ' Every highlight is cleared first, so only the clicked preview keeps the 2-pixel
        ' CadetBlue stroke.
        DeselectAllGradients()
        Dim rect As Rectangle = CType(sender, Rectangle)
        rect.StrokeThickness = 2
        rect.Stroke = Brushes.CadetBlue
        If rect.Name = "recVertical" Then
            _Shape.GradientType = WatermarkFill.Vertical
        ElseIf rect.Name = "recHorizontal" Then
            _Shape.GradientType = WatermarkFill.Horizontal
        ElseIf rect.Name = "recDiagonalLeft" Then
            _Shape.GradientType = WatermarkFill.DiagonalLeft
        ElseIf rect.Name = "recDiagonalRight" Then
            _Shape.GradientType = WatermarkFill.DiagonalRight
        ElseIf rect.Name = "recRadial" Then
            _Shape.GradientType = WatermarkFill.Radial
        End If
        ReflectWaterMark()
    End Sub

    Private Sub DeselectAllGradients()
        recVertical.Stroke = Brushes.Black
        recVertical.StrokeThickness = 1
        recHorizontal.Stroke = Brushes.Black
        recHorizontal.StrokeThickness = 1
        recDiagonalLeft.Stroke = Brushes.Black
        recDiagonalLeft.StrokeThickness = 1
        recDiagonalRight.Stroke = Brushes.Black
        recDiagonalRight.StrokeThickness = 1
        recRadial.Stroke = Brushes.Black
        recRadial.StrokeThickness = 1
    End Sub

    Private Sub sldTransparency_ValueChanged(ByVal sender As Object, ByVal e As System.Windows.RoutedPropertyChangedEventArgs(Of System.Double)) Handles sldTransparency.ValueChanged
        If Not IsLoaded Then Return
        ' A slider value of 35 shows "35%" and stores 35 as Transparency. The label shows the raw
        ' double with no rounding.
        lblTransparency.Content = CStr(sldTransparency.Value) & "%"
        _Shape.Transparency = sldTransparency.Value
        ReflectWaterMark()
    End Sub

    Private Sub cmbShapeType_SelectionChanged(sender As Object, e As System.Windows.Controls.SelectionChangedEventArgs) Handles cmbShapeType.SelectionChanged
        If Not IsLoaded Then Return
        ' Index 2 is the only choice that shows the sides fields. The stored ShapeType comes from
        ' the selected item's Tag, not from its index.
        If cmbShapeType.SelectedIndex = 2 Then
            lblSides.Visibility = Windows.Visibility.Visible
            txtSides.Visibility = Windows.Visibility.Visible
        Else
            lblSides.Visibility = Windows.Visibility.Hidden
            txtSides.Visibility = Windows.Visibility.Hidden
        End If
        _Shape.ShapeType = Convert.ToInt32(DirectCast(cmbShapeType.SelectedItem, ComboBoxItem).Tag)
        ReflectWaterMark()
    End Sub

    Private Sub cmbPresetRotation_SelectionChanged(sender As System.Object, e As System.Windows.Controls.SelectionChangedEventArgs) Handles cmbPresetRotation.SelectionChanged
        If Not IsLoaded Then Return
        Dim selectedIndex As Integer = cmbPresetRotation.SelectedIndex
        ' SelectedIndex is -1 when the selection is cleared, so there is nothing to apply.
        If selectedIndex = -1 Then Return

        ' _Shape is not touched here. Setting the spinner raises nudRotataion_ValueChanged, which
        ' stores the rotation and updates the owner.
        nudRotataion.Value = CInt(cmbPresetRotation.Items(selectedIndex).Tag.ToString)
    End Sub

    Private Sub txtWidth_TextChanged(sender As Object, e As System.Windows.Controls.TextChangedEventArgs) Handles txtWidth.TextChanged
        If Not IsLoaded Then Return
        ' Blank or non-numeric text is replaced by 0. Assigning Text raises TextChanged again, so
        ' the nested call stores 0 and updates the owner, and then this call continues with "0".
        If txtWidth.Text.Trim = "" Or Not IsNumeric(txtWidth.Text) Then txtWidth.Text = 0
        _Shape.Width = Convert.ToDouble(txtWidth.Text.Trim)
        ' In percent mode, Width keeps the typed number and ResizeWidth gets it as a fraction, so
        ' 150 becomes 1.5. Absolute mode only clears the flag and leaves the last ResizeWidth in
        ' place.
        If cmbResizeWidthType.SelectedIndex = 1 Then
            _Shape.ResizeWidth = Convert.ToDouble(txtWidth.Text.Trim) / 100
            _Shape.ResizeWidthByPercent = True
        Else
            _Shape.ResizeWidthByPercent = False
        End If
        ReflectWaterMark()
    End Sub

    Private Sub txtHeight_TextChanged(sender As Object, e As System.Windows.Controls.TextChangedEventArgs) Handles txtHeight.TextChanged
        If Not IsLoaded Then Return
        ' Same text and unit rules as the width box, applied to height.
        If txtHeight.Text.Trim = "" Or Not IsNumeric(txtHeight.Text) Then txtHeight.Text = 0
        _Shape.Height = Convert.ToDouble(txtHeight.Text.Trim)
        If cmbResizeHeightType.SelectedIndex = 1 Then
            _Shape.ResizeHeight = Convert.ToDouble(txtHeight.Text.Trim) / 100
            _Shape.ResizeHeightByPercent = True
        Else
            _Shape.ResizeHeightByPercent = False
        End If
        ReflectWaterMark()
    End Sub

    Private Sub nudRotataion_ValueChanged(ByVal sender As System.Object, ByVal e As System.Windows.RoutedPropertyChangedEventArgs(Of System.Object)) Handles nudRotataion.ValueChanged
        If Not IsLoaded Then Return
        ' Empty spinner text resets Value to 0, which raises this handler again.
        If String.IsNullOrEmpty(nudRotataion.Text.Trim) Then nudRotataion.Value = CInt(0)
        _Shape.Rotation = nudRotataion.Value
        ReflectWaterMark()
    End Sub

    ''' <summary>
    ''' Cancels the close and hides the window, so the single instance and its control state survive
    ''' for the next time it is shown.
    ''' </summary>
    Private Sub Window_Closing(sender As System.Object, e As System.ComponentModel.CancelEventArgs) Handles Me.Closing
        e.Cancel = True
        Me.Hide()
    End Sub

    Private Sub btnOK_Click(sender As Object, e As RoutedEventArgs) Handles btnOK.Click
        ' The final state is pushed first. Close then passes through Window_Closing, which only
        ' hides the window.
        ReflectWaterMark()
        Me.Close()
    End Sub

    ''' <summary>
    ''' Copies _Shape into the controls. Before load, the handlers ignore the events this raises.
    ''' Once loaded, each assignment runs its handler, which writes the same value back and updates
    ''' the owner. The resize-unit combos are set before the width and height boxes, so their
    ''' TextChanged handlers see the right unit.
    ''' </summary>
    Private Sub LoadWatermark()
        If _Shape Is Nothing Then Return

        For Each shapeItem As ComboBoxItem In cmbShapeType.Items
            ' Tag is compared to ShapeType with a late-bound comparison. If no item matches, the
            ' current selection stays.
            If shapeItem.Tag = _Shape.ShapeType Then
                cmbShapeType.SelectedItem = shapeItem
                Exit For
            End If
        Next

        If _Shape.IsGradient Then
            rbSolid.IsChecked = False
            rbGradient.IsChecked = True
        Else
            rbGradient.IsChecked = False
            rbSolid.IsChecked = True
        End If

        If _Shape.ResizeHeightByPercent Then
            cmbResizeHeightType.SelectedIndex = 1
        Else
            cmbResizeHeightType.SelectedIndex = 0
        End If

        If _Shape.ResizeWidthByPercent Then
            cmbResizeWidthType.SelectedIndex = 1
        Else
            cmbResizeWidthType.SelectedIndex = 0
        End If

        ' Depends on the radios set just above, and does nothing before load.
        EnableDisableBackgroundControls()

        txtWidth.Text = _Shape.Width
        txtHeight.Text = _Shape.Height
        ' The Tags are set from the watermark so that GenerateGradients paints with these colours.
        recSolidColor.Fill = New SolidColorBrush(_Shape.SolidColor)
        recSolidColor.Tag = _Shape.SolidColor
        recFirstColor.Fill = New SolidColorBrush(_Shape.FirstColor)
        recFirstColor.Tag = _Shape.FirstColor
        recsecondColor.Fill = New SolidColorBrush(_Shape.SecondColor)
        recsecondColor.Tag = _Shape.SecondColor
        nudRotataion.Value = _Shape.Rotation
        txtTop.Text = _Shape.CustomPositionTop
        txtLeft.Text = _Shape.CustomPositionLeft
        txtSides.Text = _Shape.Sides

        ' rbCustomPosition_Checked has no IsLoaded guard. In "Free" mode it switches back to the
        ' preset radio even during this load.
        If _Shape.Position = WatermarkPosition.Custom Then
            rbCustomPosition.IsChecked = True
            txtLeft.Text = _Shape.CustomPositionLeft
            txtTop.Text = _Shape.CustomPositionTop
            rbPresetPositionTL.IsChecked = True
            ' Custom Position
        Else
            rbPresetPosition.IsChecked = True
            ' Maps each of the nine preset positions to its radio. Any other value leaves the
            ' radios as they are.
            Select Case _Shape.Position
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
        ' GenerateGradients already updates the owner, and the call after it updates the owner
        ' once more.
        EnableDisablePositionControls()
        SelectGradient()
        GenerateGradients()
        ReflectWaterMark()
    End Sub

    ''' <summary>
    ''' Does nothing until the window is loaded and has an Owner. The Owner must be a MainWindow or
    ''' the cast throws. A watermark with no LabelName goes to AddWaterMarkItem, and one that has a
    ''' LabelName goes to RefreshWaterMark.
    ''' </summary>
    Private Sub ReflectWaterMark()
        If Not IsLoaded Then Return
        If Owner Is Nothing Then Return
        Dim ownerWindow As MainWindow = CType(Owner, MainWindow)
        If _Shape.LabelName Is Nothing Then
            ownerWindow.AddWaterMarkItem(_Shape)
        Else
            ownerWindow.RefreshWaterMark(_Shape)
        End If
    End Sub

    ''' <summary>
    ''' Both mode radios stay enabled. The nine preset radios are enabled only in preset mode, and
    ''' the left and top fields and labels only in custom mode.
    ''' </summary>
    Private Sub EnableDisablePositionControls()
        If Not IsLoaded Then Return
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
    End Sub

    ''' <summary>
    ''' The last preset position chosen, restored when switching back from custom. It starts at
    ''' TopLeft.
    ''' </summary>
    Private PrevPosition As WatermarkPosition = WatermarkPosition.TopLeft

    Private Sub rbPresetPosition_Checked(sender As Object, e As RoutedEventArgs) Handles rbPresetPosition.Checked
        If Not IsLoaded Then Return
        _Shape.Position = PrevPosition
        ReflectWaterMark()
        EnableDisablePositionControls()
    End Sub

    ''' <summary>
    ''' In "Free" mode the custom position is refused. The preset radio is re-checked, and its
    ''' handler restores PrevPosition once the window is loaded. A message is shown through
    ''' Main.ProFeatureLimitation, and Position is not set to Custom.
    ''' </summary>
    Private Sub rbCustomPosition_Checked(sender As Object, e As RoutedEventArgs) Handles rbCustomPosition.Checked
        If Main.Mode = "Free" Then
            rbPresetPosition.IsChecked = True
            Main.ProFeatureLimitation(General.Phrases("203"))
            EnableDisablePositionControls()
            Exit Sub
        End If
        _Shape.Position = WatermarkPosition.Custom
        ReflectWaterMark()
        EnableDisablePositionControls()
    End Sub

    ''' <summary>
    ''' One handler serves all nine preset radios. The sender's Tag is converted to an integer
    ''' position and also stored in PrevPosition, but only while that radio is checked.
    ''' </summary>
    Private Sub rbPresetPositionBR_Checked(sender As Object, e As RoutedEventArgs) Handles rbPresetPositionBL.Checked, rbPresetPositionMR.Checked, rbPresetPositionML.Checked, rbPresetPositionBR.Checked, rbPresetPositionBC.Checked, rbPresetPositionMC.Checked, rbPresetPositionTL.Checked, rbPresetPositionTC.Checked, rbPresetPositionTR.Checked
        If Not IsLoaded Then Return
        Dim rb As RadioButton = sender

        If rb.IsChecked = True Then
            _Shape.Position = Convert.ToInt32(rb.Tag)
            PrevPosition = Convert.ToInt32(rb.Tag)
        End If
        EnableDisableStretchControls()
        ReflectWaterMark()
    End Sub

    Private Sub txtLeft_TextChanged(sender As Object, e As System.Windows.Controls.TextChangedEventArgs) Handles txtLeft.TextChanged
        If Not IsLoaded Then Return
        If IsNumeric(txtLeft.Text) Then
            ' Decimal text is rounded with CInt, which rounds halves to even: "12.5" becomes 12
            ' and "12.6" becomes 13. Assigning the text raises TextChanged again, and the nested
            ' call stores the integer. Non-numeric text becomes "0".
            If txtLeft.Text.Contains(".") Then
                txtLeft.Text = CInt(txtLeft.Text)
            End If
        Else
            txtLeft.Text = 0
        End If
        _Shape.CustomPositionLeft = CInt(txtLeft.Text)
        ReflectWaterMark()
    End Sub

    Private Sub txtTop_TextChanged(sender As Object, e As System.Windows.Controls.TextChangedEventArgs) Handles txtTop.TextChanged
        If Not IsLoaded Then Return
        If IsNumeric(txtTop.Text) Then
            ' Same rounding and reset rules as the left field, applied to the top offset.
            If txtTop.Text.Contains(".") Then
                txtTop.Text = CInt(txtTop.Text)
            End If
        Else
            txtTop.Text = 0
        End If
        _Shape.CustomPositionTop = CInt(txtTop.Text)
        ReflectWaterMark()
    End Sub

    Private Sub txtSides_TextChanged(sender As Object, e As System.Windows.Controls.TextChangedEventArgs) Handles txtSides.TextChanged
        If Not IsLoaded Then Return
        ' Same rules again, applied to the number of sides. The value is stored whenever the text
        ' changes, even while the sides fields are hidden.
        If IsNumeric(txtSides.Text) Then
            If txtSides.Text.Contains(".") Then
                txtSides.Text = CInt(txtSides.Text)
            End If
        Else
            txtSides.Text = 0
        End If
        _Shape.Sides = CInt(txtSides.Text)
        ReflectWaterMark()
    End Sub

    Private Sub EnableDisableStretchControls()
        If Not IsLoaded Then Return
    End Sub

    ''' <summary>
    ''' Initialized fires before Loaded, so the captions are in place before LoadWatermark runs.
    ''' </summary>
    Private Sub ShapeSettings_Initialized(sender As Object, e As System.EventArgs) Handles Me.Initialized
        SetLanguage()
    End Sub

    Private Sub ShapeSettings_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        ' On load, the controls are filled from whatever _Shape holds at that moment.
        LoadWatermark()
        EnableDisableStretchControls()
    End Sub

    ''' <summary>
    ''' Has no IsLoaded guard of its own because EnableDisablePositionControls already has one.
    ''' </summary>
    Private Sub rbPresetPosition_Unchecked(sender As Object, e As RoutedEventArgs) Handles rbPresetPosition.Unchecked
        EnableDisablePositionControls()
    End Sub

    ''' <summary>
    ''' Highlights the preview for the loaded GradientType. Here the other previews get a stroke
    ''' thickness of 0, while a click resets them to a black stroke of thickness 1.
    ''' </summary>
    Private Sub SelectGradient()
        recDiagonalLeft.StrokeThickness = 0
        recDiagonalRight.StrokeThickness = 0
        recHorizontal.StrokeThickness = 0
        recVertical.StrokeThickness = 0
        recRadial.StrokeThickness = 0

        Select Case _Shape.GradientType
            Case WatermarkFill.DiagonalLeft
                recDiagonalLeft.StrokeThickness = 2
                recDiagonalLeft.Stroke = Brushes.CadetBlue
            Case WatermarkFill.DiagonalRight
                recDiagonalRight.StrokeThickness = 2
                recDiagonalRight.Stroke = Brushes.CadetBlue
            Case WatermarkFill.Horizontal
                recHorizontal.StrokeThickness = 2
                recHorizontal.Stroke = Brushes.CadetBlue
            Case WatermarkFill.Vertical
                recVertical.StrokeThickness = 2
                recVertical.Stroke = Brushes.CadetBlue
            Case WatermarkFill.Radial
                recRadial.StrokeThickness = 2
                recRadial.Stroke = Brushes.CadetBlue
        End Select
    End Sub

    ''' <summary>
    ''' Every caption comes from General.Phrases, keyed by string ids.
    ''' </summary>
    Private Sub SetLanguage()
        grpShapeDescription.Header = General.Phrases("231")
        lblShapeType.Content = General.Phrases("232")
        cbiRectangle.Content = General.Phrases("233")
        cbiEllipse.Content = General.Phrases("234")
        cbiPolygon.Content = General.Phrases("235")
        lblWidth.Content = General.Phrases("236")
        lblHeight.Content = General.Phrases("237")
        lblSides.Content = General.Phrases("238")
        lblShapeSize.Content = General.Phrases("250")
        grpBackgound.Header = General.Phrases("239")
        rbSolid.Content = General.Phrases("240")
        rbGradient.Content = General.Phrases("241")
        btnFirstColor.Content = General.Phrases("242")
        btnSecondColor.Content = General.Phrases("243")
        Button2.Content = General.Phrases("244")

        Title = General.Phrases("277")
        gbOptions.Header = General.Phrases("76")
        Label6.Content = General.Phrases("77")
        Label8.Content = General.Phrases("78")
        txtNormal.Text = General.Phrases("79")
        txtDBR.Text = General.Phrases("80")
        txtVD.Text = General.Phrases("81")
        txtDBL.Text = General.Phrases("82")
        txtInv.Text = General.Phrases("83")
        txtDUL.Text = General.Phrases("84")
        txtVU.Text = General.Phrases("85")
        txtDUR.Text = General.Phrases("86")
        gbPosition.Header = General.Phrases("91")
        rbPresetPosition.Content = General.Phrases("92")
        rbCustomPosition.Content = General.Phrases("93")
        lblLeft.Content = General.Phrases("94")
        lblTop.Content = General.Phrases("95")
        btnOK.Content = General.Phrases("99")
        Button1.Content = General.Phrases("73")
    End Sub

    Private Sub cmbResizeHeightType_SelectionChanged(sender As System.Object, e As System.Windows.Controls.SelectionChangedEventArgs) Handles cmbResizeHeightType.SelectionChanged
        If Not IsLoaded Then Return
        ' Switching to percent recomputes ResizeHeight from the current text, so "50" becomes 0.5.
        ' The text is numeric because the height handler forces it to be. Switching back only
        ' clears the flag.
        If cmbResizeHeightType.SelectedIndex = 1 Then
            _Shape.ResizeHeightByPercent = True
            _Shape.ResizeHeight = (Convert.ToDouble(txtHeight.Text.Trim) / 100)
        Else
            _Shape.ResizeHeightByPercent = False
        End If
        ReflectWaterMark()
    End Sub

    Private Sub cmbResizeWidthType_SelectionChanged(sender As System.Object, e As System.Windows.Controls.SelectionChangedEventArgs) Handles cmbResizeWidthType.SelectionChanged
        If Not IsLoaded Then Return
        ' Same unit switch as the height combo, applied to width and txtWidth.
        If cmbResizeWidthType.SelectedIndex = 1 Then
            _Shape.ResizeWidthByPercent = True
            _Shape.ResizeWidth = (Convert.ToDouble(txtWidth.Text.Trim) / 100)
        Else
            _Shape.ResizeWidthByPercent = False
        End If
        ReflectWaterMark()
    End Sub

End Class
