' Edits a QR-code watermark in a WPF settings window. Its position, size format, background and
' text are loaded into the controls, and each edit is written back into the same Watermark object
' and sent to the owning MainWindow through ReflectWaterMark. The window is a single shared
' instance reached through Instance, and assigning WQRMark is what fills the controls. Closing
' only hides the window, so its state survives between uses. Most handlers return early until the
' window has loaded, so values set in code before Loaded are not written back, and custom
' positioning is refused when Mode is "Free".
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Media
Imports System.ComponentModel
Imports uMark4.Main
Imports System.Windows.Media.Animation
Imports System.Windows.Media.Effects.DropShadowEffect

Class QRWindowSettings

    ''' <summary>
    ''' Single window instance, created on first use by Instance.
    ''' </summary>
    Private Shared _Instance As QRWindowSettings
    ''' <summary>
    ''' The watermark being edited; this same object is handed to the main window on every change.
    ''' </summary>
    Private _QRMark As Watermark
    ''' <summary>
    ''' Last preset position chosen, restored when the user switches from custom back to preset
    ''' placement; starts as TopLeft.
    ''' </summary>
    Private PrevPosition As WatermarkPosition = WatermarkPosition.TopLeft

    ' ######################################################################
    Private Sub New()
        ' Private, so the window is only obtained through the shared Instance property.
        MyBase.New()
        InitializeComponent()
    End Sub
    ' ######################################################################
    Public Property WQRMark() As Watermark
        ' ##################################################################
        Get
            ' If nothing was assigned, a default QR-code watermark is created on first read; only
            ' the setter copies values into the controls.
            If _QRMark Is Nothing Then
                _QRMark = New Watermark(WatermarkType.QRCode)
            End If

            Return _QRMark
        End Get
        Set(ByVal value As Watermark)
            _QRMark = value
            ' Assigning a watermark immediately copies its values into the controls.
            LoadWatermark()
        End Set
    End Property
    ' ######################################################################
    Private Sub LoadWatermark()
        ' ##################################################################

        ' Position
        If _QRMark.Position = WatermarkPosition.Custom Then
            ' Custom placement shows its stored offsets in the Left and Top boxes, which are
            ' editable only in this mode.
            rbCustomPosition.IsChecked = True
            txtLeft.Text = _QRMark.CustomPositionLeft
            txtTop.Text = _QRMark.CustomPositionTop
            rbPresetPositionTL.IsChecked = True
        Else
            rbPresetPosition.IsChecked = True
            ' Checks the preset radio matching the stored position; once the window is loaded,
            ' that radio's Checked handler writes its Tag back into Position and PrevPosition.
            Select Case _QRMark.Position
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

        ' Resize Width Format
        If _QRMark.ResizeFormat = ResizeType.Precentage Then
            ' Combo index 1 means percentage and 0 means pixels; txtWidth_TextChanged and
            ' cmbResizeWidthType_SelectionChanged use the same mapping.
            cmbResizeWidthType.SelectedIndex = 1
        Else
            cmbResizeWidthType.SelectedIndex = 0
        End If


        ' QR Background
        If _QRMark.ShadowColor = Colors.Transparent Then
            ' The QR background choice is kept in ShadowColor: transparent selects index 1, and
            ' any other colour selects index 0 (white).
            cmbQRBackground.SelectedIndex = 1
        Else
            cmbQRBackground.SelectedIndex = 0
        End If


        ' Width / Text
        If _QRMark.ResizeFormat = ResizeType.Precentage Then
            ' ResizeWidth is the fraction of the preview that MakeQRWatermark applies: 0.25 shows 25.
            txtWidth.Text = _QRMark.ResizeWidth * 100.0
        Else
            ' In px mode Width is shown as stored.
            txtWidth.Text = _QRMark.Width
        End If
        ' Setting control text raises TextChanged, so once loaded, the handlers write these values
        ' straight back into the watermark.
        txtWatermark.Text = _QRMark.Text


        ' Has no effect before Loaded; the Loaded handler applies the enabled states later.
        EnableDisablePositionControls()

    End Sub
    ' ######################################################################
    Public Shared ReadOnly Property Instance() As QRWindowSettings
        Get
            ' Created once and reused, because Closing hides the window instead of closing it.
            If _Instance Is Nothing Then _Instance = New QRWindowSettings()
            Return _Instance
        End Get
    End Property
    ' ######################################################################
    Private Sub SetLanguage()
        ' ##################################################################
        If Lang = "en" Then Return

        ' English captions come from the XAML; for other languages each caption is replaced by the
        ' Phrases entry under its key.
        gbPosition.Header = Phrases.Item("91")
        rbPresetPosition.Content = Phrases.Item("92")
        rbCustomPosition.Content = Phrases.Item("93")
        lblLeft.Content = Phrases.Item("94")
        lblTop.Content = Phrases.Item("95")
        lblQRBackground.Content = Phrases.Item("239")

        grpQRSize.Header = Phrases.Item("272")
        grpQRText.Header = Phrases.Item("271")
        Me.Title = Phrases.Item("270")

        lblQRSize.Content = Phrases.Item("273")
        cmbQRWhite.Content = Phrases.Item("274")
        cmbQRTransparent.Content = Phrases.Item("275")

        btnOK.Content = Phrases.Item("99")

    End Sub
    ' ######################################################################
    Private Sub ReflectWaterMark()
        ' Sends the edited watermark to the owner, which is converted to MainWindow. A watermark
        ' that has a LabelName is refreshed, and one without a LabelName is added as a new item.
        ' Nothing happens before Loaded or when the window has no owner.
        Dim wind As MainWindow
        ' ##################################################################
        If IsLoaded Then
            If Not Owner Is Nothing Then
                wind = Owner
                If Not _QRMark.LabelName Is Nothing Then
                    wind.RefreshWaterMark(_QRMark)
                Else
                    wind.AddWaterMarkItem(_QRMark)
                End If
            End If
        End If

    End Sub
    ' ######################################################################
    Private Sub txtWatermark_TextChanged(ByVal sender As System.Object, ByVal e As System.Windows.Controls.TextChangedEventArgs) Handles txtWatermark.TextChanged
        ' ##################################################################
        If Not IsLoaded Then Exit Sub

        ' Copied on every keystroke, so the main window redraws once per character typed.
        _QRMark.Text = txtWatermark.Text
        ReflectWaterMark()

    End Sub
    ' ######################################################################
    Private Sub QRWindowSettings_Closing(ByVal sender As Object, ByVal e As System.ComponentModel.CancelEventArgs) Handles Me.Closing
        ' ##################################################################
        e.Cancel = True
        ' A closed WPF window cannot be shown again, so the close is cancelled and the window
        ' hidden to keep the shared instance usable.
        Me.Hide()
    End Sub
    ' ######################################################################
    Private Sub EnableDisablePositionControls()
        ' ##################################################################
        If Not IsLoaded Then Exit Sub

        ' Both mode radios stay enabled; only the controls under them follow the selected mode.
        rbPresetPosition.IsEnabled = True
        rbCustomPosition.IsEnabled = True

        ' The nine preset radios are usable only while preset placement is selected.
        rbPresetPositionTL.IsEnabled = rbPresetPosition.IsChecked
        rbPresetPositionTC.IsEnabled = rbPresetPosition.IsChecked
        rbPresetPositionTR.IsEnabled = rbPresetPosition.IsChecked
        rbPresetPositionML.IsEnabled = rbPresetPosition.IsChecked
        rbPresetPositionMC.IsEnabled = rbPresetPosition.IsChecked
        rbPresetPositionMR.IsEnabled = rbPresetPosition.IsChecked
        rbPresetPositionBL.IsEnabled = rbPresetPosition.IsChecked
        rbPresetPositionBC.IsEnabled = rbPresetPosition.IsChecked
        rbPresetPositionBR.IsEnabled = rbPresetPosition.IsChecked

        ' Custom offset boxes and their labels are usable only in custom mode.
        txtLeft.IsEnabled = rbCustomPosition.IsChecked
        txtTop.IsEnabled = rbCustomPosition.IsChecked
        lblLeft.IsEnabled = rbCustomPosition.IsChecked
        lblTop.IsEnabled = rbCustomPosition.IsChecked

    End Sub
    ' ######################################################################
    Private Sub rbPresetPosition_Checked(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles rbPresetPosition.Checked
        ' ##################################################################
        If Not IsLoaded Then Exit Sub

        ' Restores the last preset chosen, not the default. Example: pick BottomRight, switch to
        ' Custom, then back to Preset, and Position becomes BottomRight again.
        _QRMark.Position = PrevPosition
        ReflectWaterMark()
        EnableDisablePositionControls()
    End Sub
    ' ######################################################################
    Private Sub rbCustomPosition_Checked(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles rbCustomPosition.Checked
        ' ##################################################################
        If Mode <> "Free" Then
            _QRMark.Position = WatermarkPosition.Custom
            ReflectWaterMark()
            EnableDisablePositionControls()
        Else
            rbPresetPosition.IsChecked = True
            ProFeatureLimitation(Phrases.Item("203"))
            EnableDisablePositionControls()
        End If
    End Sub
    ' ######################################################################
    Private Sub rbPresetPositionBR_Checked(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles rbPresetPositionBR.Checked, rbPresetPositionBC.Checked, rbPresetPositionBL.Checked, _
  rbPresetPositionMR.Checked, _
  rbPresetPositionMC.Checked, _
  rbPresetPositionML.Checked, _
  rbPresetPositionTR.Checked, _
  rbPresetPositionTC.Checked, _
  rbPresetPositionTL.Checked
        Dim rb As RadioButton
        ' ##################################################################
        If Not IsLoaded Then Exit Sub

        ' All nine preset radios share this handler; each radio's Tag holds its position as an
        ' integer, which is converted and assigned to the enum properties.
        rb = sender
        If rb.IsChecked = True Then
            ' The last preset is also recorded so a later custom-to-preset switch can restore it.
            _QRMark.Position = Convert.ToInt32(rb.Tag)
            PrevPosition = Convert.ToInt32(rb.Tag)
        End If

        ' Runs even when the sender is not checked, so the main window is refreshed either way.
        ReflectWaterMark()

    End Sub
    ' ######################################################################
    Private Sub txtLeft_TextChanged(ByVal sender As System.Object, ByVal e As System.Windows.Controls.TextChangedEventArgs) Handles txtLeft.TextChanged
        ' ##################################################################
        If Not IsLoaded Then Exit Sub

        ' Cleans the Left offset text. Non-numeric text becomes "0", and a decimal is rounded by
        ' CInt, so "12.6" becomes "13". Assigning Text raises TextChanged again, so this handler
        ' reruns on the cleaned value before the outer call continues.
        If IsNumeric(txtLeft.Text) Then
            If txtLeft.Text.Contains(".") Then
                txtLeft.Text = CInt(txtLeft.Text)
            End If
        Else
            txtLeft.Text = 0
        End If

        ' The text is converted implicitly to the offset's type; after the cleaning above it is a
        ' whole number.
        _QRMark.CustomPositionLeft = txtLeft.Text

        ReflectWaterMark()

    End Sub
    ' ######################################################################
    Private Sub txtTop_TextChanged(ByVal sender As System.Object, ByVal e As System.Windows.Controls.TextChangedEventArgs) Handles txtTop.TextChanged
        ' ##################################################################
        If Not IsLoaded Then Exit Sub

        ' Same cleaning as for the Left offset: non-numeric text becomes "0", and decimals are
        ' rounded by CInt.
        If IsNumeric(txtTop.Text) Then
            If txtTop.Text.Contains(".") Then
                txtTop.Text = CInt(txtTop.Text)
            End If
        Else
            txtTop.Text = 0
        End If

        _QRMark.CustomPositionTop = txtTop.Text

        ReflectWaterMark()

    End Sub
    ' ######################################################################
    Private Sub QRWindowSettings_Initialized(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Initialized
        ' ##################################################################
        SetLanguage()
    End Sub
    ' ######################################################################
    Private Sub QRWindowSettings_Loaded(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles Me.Loaded
        ' Enabled states are applied here because EnableDisablePositionControls does nothing
        ' before load, even if LoadWatermark already ran.
        EnableDisablePositionControls()
    End Sub
    ' ######################################################################
    Private Sub btnOK_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles btnOK.Click
        ' ##################################################################
        Me.Hide()
    End Sub
    ' ######################################################################
    Private Sub txtWidth_TextChanged(ByVal sender As System.Object, ByVal e As System.Windows.Controls.TextChangedEventArgs) Handles txtWidth.TextChanged
        ' ##################################################################
        If Not IsLoaded Then Exit Sub

        ' Blank or non-numeric text becomes "0"; the reassignment raises TextChanged again, so the
        ' handler reruns with the valid value.
        If txtWidth.Text.Trim = "" Or IsNumeric(txtWidth.Text) = False Then
            txtWidth.Text = 0
        End If
        ' Width always follows the box. In percentage mode ResizeWidth is the box value divided by
        ' 100, so 25 gives 0.25.
        _QRMark.Width = Convert.ToDouble(txtWidth.Text.Trim)
        If cmbResizeWidthType.SelectedIndex = 1 Then
            ' Resize Format Precentage
            _QRMark.ResizeWidth = Convert.ToDouble(txtWidth.Text.Trim) / 100.0
            _QRMark.ResizeFormat = ResizeType.Precentage
        Else
            ' Resize Format Absolute
            _QRMark.Width = Convert.ToDouble(txtWidth.Text.Trim)
            _QRMark.ResizeFormat = ResizeType.Absolute
        End If

        ReflectWaterMark()

    End Sub
    ' ######################################################################
    Private Sub cmbResizeWidthType_SelectionChanged(ByVal sender As System.Object, ByVal e As System.Windows.Controls.SelectionChangedEventArgs) Handles cmbResizeWidthType.SelectionChanged
        ' ##################################################################
        If Not IsLoaded Then Exit Sub

        ' Switching to percentage reinterprets the number already in the box, so 200 typed as
        ' pixels becomes a ResizeWidth of 2.0. Switching to pixels keeps the Width set by the last
        ' edit.
        If cmbResizeWidthType.SelectedIndex = 1 Then
            _QRMark.ResizeFormat = ResizeType.Precentage
            _QRMark.ResizeWidth = Convert.ToDouble(txtWidth.Text.Trim) / 100.0
        Else
            _QRMark.ResizeFormat = ResizeType.Absolute
        End If

        ReflectWaterMark()

    End Sub
    ' ######################################################################
    Private Sub cmbQRBackground_SelectionChanged(ByVal sender As System.Object, ByVal e As System.Windows.Controls.SelectionChangedEventArgs) Handles cmbQRBackground.SelectionChanged
        ' ##################################################################
        If Not IsLoaded Then Exit Sub

        ' Index 1 stores Transparent and index 0 stores White in ShadowColor, the same mapping
        ' LoadWatermark reads.
        If cmbQRBackground.SelectedIndex = 1 Then
            _QRMark.ShadowColor = Colors.Transparent
        Else
            _QRMark.ShadowColor = Colors.White
        End If

        ReflectWaterMark()

    End Sub
End Class
