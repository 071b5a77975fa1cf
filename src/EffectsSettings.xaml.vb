' Provides one reusable settings window that edits a PhotoEffects object: border thickness and
' colour, the watermark-on-border flag, and drop-shadow size, spread, colour and direction. Each
' control event writes the new value into the shared _Effect field and at once passes it to the
' owning MainWindow through AddEffects, so the owner receives every edit. Many handlers set other
' controls, which raises those controls' own events, so one click often runs a chain of handlers.
' Handlers act only once the window is loaded. LoadEffects copies the effect into the controls on
' Loaded or when PhotoEffect is assigned, and closing only hides the window so the instance can be
' shown again.
Imports System.ComponentModel
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Media
Imports System.Windows.Controls.Primitives
Imports uMark4.General

''' <summary>
''' Owner must be a MainWindow, because every handler casts Owner to MainWindow before calling
''' AddEffects.
''' </summary>
Public Class EffectsSettings
    Private Shared _Instance As EffectsSettings

    ''' <summary>
    ''' The effect being edited. Event handlers read and write this field directly, so it must be
    ''' set through PhotoEffect, by get or set, before the user works with the window.
    ''' </summary>
    Private _Effect As PhotoEffects

    ''' <summary>
    ''' Creates the window on the first read and returns the same object on later reads. The Closing
    ''' handler hides rather than closes, so that object stays usable.
    ''' </summary>
    Public Shared ReadOnly Property Instance() As EffectsSettings
        Get
            If _Instance Is Nothing Then
                _Instance = New EffectsSettings()

            End If
            Return _Instance
        End Get
    End Property
    ''' <summary>
    ''' Reading creates a default PhotoEffects when none is set. Assigning replaces the effect and
    ''' refreshes the controls, which LoadEffects skips until the window is loaded.
    ''' </summary>
    Public Property PhotoEffect() As PhotoEffects
        Get
            If _Effect Is Nothing Then _Effect = New PhotoEffects()
            Return _Effect
        End Get
        Set(ByVal value As PhotoEffects)
            _Effect = value
            LoadEffects()
        End Set
    End Property

    ''' <summary>
    ''' Picks the single border colour. Only RightBorderColor receives it, and LoadEffects also
    ''' reads the swatch back from RightBorderColor. The WinForms colour is rebuilt through FromRgb
    ''' from its R, G and B bytes, so the result is always fully opaque.
    ''' </summary>
    Private Sub Button1_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles Button1.Click
        If Me.IsLoaded And Me.IsLoaded Then
            Dim MyDlg As New System.Windows.Forms.ColorDialog
            If MyDlg.ShowDialog() = Forms.DialogResult.OK Then
                recAllBorderColor.Fill = New SolidColorBrush(System.Windows.Media.Color.FromRgb(MyDlg.Color.R, MyDlg.Color.G, MyDlg.Color.B))
                _Effect.RightBorderColor = System.Windows.Media.Color.FromRgb(MyDlg.Color.R, MyDlg.Color.G, MyDlg.Color.B)
                DirectCast(Owner, MainWindow).AddEffects(_Effect, True)
            End If
        End If

    End Sub

    ''' <summary>
    ''' Turning on "all sides" ticks the four side boxes. Each side's Checked handler fills a blank
    ''' or zero size with 10, and that text change stores the thickness. The shared box also gets 10
    ''' when it is blank or zero, which raises txtAllSize_TextChanged and copies the value to every
    ''' side.
    ''' </summary>
    Private Sub chkAllSize_Checked(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles chkAllSize.Checked
        If Me.IsLoaded Then
            _Effect.SameBorder = True

            chkDownSide.IsChecked = True
            chkLeftSide.IsChecked = True
            chkRightSide.IsChecked = True
            chkTopSide.IsChecked = True
            If Not IsNumeric(txtAllSize.Text.Trim) Or txtAllSize.Text.Trim = "0" Then txtAllSize.Text = 10
            DirectCast(Owner, MainWindow).AddEffects(_Effect, True)
        End If
    End Sub

    ''' <summary>
    ''' Reverses the checked case. Unticking each side makes its handler write 0, and writing 0 to
    ''' the shared box makes txtAllSize_TextChanged turn SameBorder off.
    ''' </summary>
    Private Sub chkAllSize_Unchecked(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles chkAllSize.Unchecked
        If Me.IsLoaded Then
            _Effect.SameBorder = False
            chkDownSide.IsChecked = False
            chkLeftSide.IsChecked = False
            chkRightSide.IsChecked = False
            chkTopSide.IsChecked = False
            txtAllSize.Text = 0
            DirectCast(Owner, MainWindow).AddEffects(_Effect, True)
        End If
    End Sub

    ''' <summary>
    ''' Keeps the shared size box an integer. When it holds a non-zero number, copies that number
    ''' into all four thicknesses and into each ticked side box.
    ''' </summary>
    Private Sub txtAllSize_TextChanged(ByVal sender As System.Object, ByVal e As System.Windows.Controls.TextChangedEventArgs) Handles txtAllSize.TextChanged
        If Me.IsLoaded Then
            ' Non-numeric text or exactly "0" resets to 0 and turns SameBorder off. Text such as
            ' "00" passes IsNumeric and is not equal to "0", so it takes the else branch.
            If Not IsNumeric(txtAllSize.Text) Or txtAllSize.Text = "0" Then
                txtAllSize.Text = 0
                _Effect.SameBorder = False
            Else

                ' Decimal text is replaced by its rounded integer. CInt rounds halves to even, so
                ' "12.5" becomes "12" and "13.5" becomes "14". That assignment raises this handler
                ' again with the integer text, and the outer call continues afterwards.
                If txtAllSize.Text.Contains(".") Then txtAllSize.Text = CInt(txtAllSize.Text)
                ' If the all-sides box was unticked, this raises chkAllSize_Checked, which ticks
                ' all four side boxes before the values below are copied.
                chkAllSize.IsChecked = True
                _Effect.SameBorder = True


                Dim Value As Integer = Convert.ToInt32(txtAllSize.Text)
                ' The thicknesses take the text through implicit conversion; it is the same value
                ' already parsed into Value.
                _Effect.LeftBorderThickness = txtAllSize.Text
                _Effect.RightBorderThickness = txtAllSize.Text
                _Effect.TopBorderThickness = txtAllSize.Text
                _Effect.BottomBorderThickness = txtAllSize.Text


                ' Each side box assignment raises that box's TextChanged handler, which stores the
                ' thickness again and notifies the owner. One edit here therefore calls AddEffects
                ' several times.
                If chkLeftSide.IsChecked Then txtleftSize.Text = Value
                If chkTopSide.IsChecked Then txtTopSize.Text = Value
                If chkRightSide.IsChecked Then txtRightSize.Text = Value
                If chkDownSide.IsChecked Then txtDownSize.Text = Value

            End If
        End If
        ' Unlike the other handlers, this call sits outside the IsLoaded test, so it runs for
        ' every text change, including any before loading.
        DirectCast(Owner, MainWindow).AddEffects(_Effect, True)


    End Sub

    Private Sub chkApplyWatermarkOnBorder_Checked(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles chkApplyWatermarkOnBorder.Checked
        If Me.IsLoaded Then
            _Effect.ApplyWatermarkOnBorder = True
            DirectCast(Owner, MainWindow).AddEffects(_Effect, True)
        End If
    End Sub

    Private Sub chkApplyWatermarkOnBorder_Unchecked(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles chkApplyWatermarkOnBorder.Unchecked
        If Me.IsLoaded Then
            _Effect.ApplyWatermarkOnBorder = False
            DirectCast(Owner, MainWindow).AddEffects(_Effect, True)
        End If
    End Sub

    ''' <summary>
    ''' Cancelling and hiding keeps the window object alive. Instance therefore keeps returning the
    ''' same window, and Button2's Close only hides it.
    ''' </summary>
    Private Sub EffectsSettings_Closing(ByVal sender As Object, ByVal e As System.ComponentModel.CancelEventArgs) Handles Me.Closing
        e.Cancel = True
        Me.Hide()
    End Sub

    ''' <summary>
    ''' All four side boxes follow the same pattern. A non-zero number is forced to integer text and
    ''' ticks the side's check box; anything else becomes 0. The text is then stored as the
    ''' thickness and sent to the owner.
    ''' </summary>
    Private Sub txtTopSize_TextChanged(ByVal sender As System.Object, ByVal e As System.Windows.Controls.TextChangedEventArgs) Handles txtTopSize.TextChanged
        If Me.IsLoaded Then
            If IsNumeric(txtTopSize.Text) And Not txtTopSize.Text.Trim = "0" Then
                ' Rounding rewrites the text and re-enters this handler. The conversion that
                ' follows leaves integer text unchanged, so "7.6" ends as "8".
                If txtTopSize.Text.Contains(".") Then txtTopSize.Text = CInt(txtTopSize.Text)
                txtTopSize.Text = CInt(txtTopSize.Text)
                chkTopSide.IsChecked = True
            Else
                ' Zero, blank and non-numeric input all end as "0", and the side's check box keeps
                ' whatever state it had.
                txtTopSize.Text = 0
            End If
            _Effect.TopBorderThickness = txtTopSize.Text
            DirectCast(Owner, MainWindow).AddEffects(_Effect, True)
        End If
    End Sub


    ''' <summary>
    ''' Left-side counterpart of txtTopSize_TextChanged; it writes LeftBorderThickness.
    ''' </summary>
    Private Sub txtleftSize_TextChanged(ByVal sender As System.Object, ByVal e As System.Windows.Controls.TextChangedEventArgs) Handles txtleftSize.TextChanged
        If Me.IsLoaded Then
            If IsNumeric(txtleftSize.Text) And Not txtleftSize.Text.Trim = "0" Then
                If txtleftSize.Text.Contains(".") Then txtleftSize.Text = CInt(txtleftSize.Text)
                txtleftSize.Text = CInt(txtleftSize.Text)
                chkLeftSide.IsChecked = True
            Else
                txtleftSize.Text = 0
            End If
            _Effect.LeftBorderThickness = txtleftSize.Text
            DirectCast(Owner, MainWindow).AddEffects(_Effect, True)
        End If
    End Sub

    ''' <summary>
    ''' Right-side counterpart; it writes RightBorderThickness.
    ''' </summary>
    Private Sub txtRightSize_TextChanged(ByVal sender As System.Object, ByVal e As System.Windows.Controls.TextChangedEventArgs) Handles txtRightSize.TextChanged
        If Me.IsLoaded Then
            If IsNumeric(txtRightSize.Text) And Not txtRightSize.Text.Trim = "0" Then
                If txtRightSize.Text.Contains(".") Then txtRightSize.Text = CInt(txtRightSize.Text)
                txtRightSize.Text = CInt(txtRightSize.Text)
                chkRightSide.IsChecked = True
            Else
                txtRightSize.Text = 0
            End If
            _Effect.RightBorderThickness = txtRightSize.Text
            DirectCast(Owner, MainWindow).AddEffects(_Effect, True)
        End If

    End Sub

    ''' <summary>
    ''' Bottom-side counterpart; it writes BottomBorderThickness.
    ''' </summary>
    Private Sub txtDownSize_TextChanged(ByVal sender As System.Object, ByVal e As System.Windows.Controls.TextChangedEventArgs) Handles txtDownSize.TextChanged
        If Me.IsLoaded Then
            If IsNumeric(txtDownSize.Text) And Not txtDownSize.Text.Trim = "0" Then
                If txtDownSize.Text.Contains(".") Then txtDownSize.Text = CInt(txtDownSize.Text)
                txtDownSize.Text = CInt(txtDownSize.Text)
                chkDownSide.IsChecked = True
            Else
                txtDownSize.Text = 0
            End If
            _Effect.BottomBorderThickness = txtDownSize.Text
            DirectCast(Owner, MainWindow).AddEffects(_Effect, True)
        End If
    End Sub

    ''' <summary>
    ''' Sends the current effect to the owner once more, then closes, which the Closing handler
    ''' turns into a hide.
    ''' </summary>
    Private Sub Button2_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles Button2.Click

        DirectCast(Owner, MainWindow).AddEffects(_Effect, True)
        Me.Close()
    End Sub


    ''' <summary>
    ''' Unlike the border sizes, 0 is accepted here. Only decimals are rounded, and non-numeric text
    ''' becomes 0. Rewriting the text re-enters this handler before the value is stored.
    ''' </summary>
    Private Sub txtShadowSize_TextChanged(ByVal sender As System.Object, ByVal e As System.Windows.Controls.TextChangedEventArgs) Handles txtShadowSize.TextChanged
        If Me.IsLoaded Then
            If IsNumeric(txtShadowSize.Text) Then
                If txtShadowSize.Text.Contains(".") Then txtShadowSize.Text = CInt(txtShadowSize.Text)
            Else
                txtShadowSize.Text = 0
            End If
            _Effect.ShadowSize = txtShadowSize.Text
            DirectCast(Owner, MainWindow).AddEffects(_Effect, True)
        End If
    End Sub

    Private Sub btnChangeShadowColor_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles btnChangeShadowColor.Click
        If Me.IsLoaded Then
            Dim MyDlg As New System.Windows.Forms.ColorDialog
            If MyDlg.ShowDialog() = Forms.DialogResult.OK Then
                recShadowColor.Fill = New SolidColorBrush(System.Windows.Media.Color.FromRgb(MyDlg.Color.R, MyDlg.Color.G, MyDlg.Color.B))
                _Effect.ShadowColor = System.Windows.Media.Color.FromRgb(MyDlg.Color.R, MyDlg.Color.G, MyDlg.Color.B)
                DirectCast(Owner, MainWindow).AddEffects(_Effect, True)
            End If
        End If

    End Sub

    ''' <summary>
    ''' Follows the same rule as the shadow size; the value is stored as ShadowSpread.
    ''' </summary>
    Private Sub txtHorizontalSpred_TextChanged(ByVal sender As System.Object, ByVal e As System.Windows.Controls.TextChangedEventArgs) Handles txtHorizontalSpred.TextChanged
        If Me.IsLoaded Then
            If IsNumeric(txtHorizontalSpred.Text) Then
                If txtHorizontalSpred.Text.Contains(".") Then txtHorizontalSpred.Text = CInt(txtHorizontalSpred.Text)
            Else
                txtHorizontalSpred.Text = 0
            End If
            _Effect.ShadowSpread = txtHorizontalSpred.Text
            DirectCast(Owner, MainWindow).AddEffects(_Effect, True)
        End If
    End Sub

    ''' <summary>
    ''' Maps the four direction toggles to a shadow angle stored in ShadowDirection, and sets
    ''' EnableShadow. Pairs are tested before single sides and the first match wins. With Top, Left
    ''' and Right ticked together, the Top-and-Left test gives 135.
    ''' </summary>
    Private Function GetDirection() As Integer
        _Effect.EnableShadow = True
        ' All four ticked and none ticked both store 0. Only EnableShadow tells them apart, and
        ' SelectShadowDirection relies on that flag.
        If tglTop.IsChecked = True AndAlso tglBottom.IsChecked = True AndAlso tglLeft.IsChecked = True AndAlso tglRight.IsChecked = True Then
            _Effect.ShadowDirection = 0
        ElseIf tglTop.IsChecked = True AndAlso tglLeft.IsChecked = True Then
            _Effect.ShadowDirection = 135
        ElseIf tglTop.IsChecked = True AndAlso tglRight.IsChecked = True Then
            _Effect.ShadowDirection = 45
        ElseIf tglBottom.IsChecked = True AndAlso tglRight.IsChecked = True Then
            _Effect.ShadowDirection = 315
        ElseIf tglBottom.IsChecked = True AndAlso tglLeft.IsChecked = True Then
            _Effect.ShadowDirection = 225
        ElseIf tglTop.IsChecked = True Then
            _Effect.ShadowDirection = 90
        ElseIf tglBottom.IsChecked = True Then
            _Effect.ShadowDirection = 270
        ElseIf tglLeft.IsChecked = True Then
            _Effect.ShadowDirection = 180
        ElseIf tglRight.IsChecked = True Then
            ' Right alone gives 360 rather than 0, so 0 never stands for a single side.
            _Effect.ShadowDirection = 360
        ElseIf tglTop.IsChecked <> True AndAlso tglBottom.IsChecked <> True AndAlso tglLeft.IsChecked <> True AndAlso tglRight.IsChecked <> True Then
            _Effect.ShadowDirection = 0
            _Effect.EnableShadow = False

        End If

        Return _Effect.ShadowDirection
    End Function

    ''' <summary>
    ''' Ticking Top unticks Bottom unless tglAll is on or the other three sides are already ticked.
    ''' This keeps opposite sides exclusive in single-direction mode. Unticking Bottom raises
    ''' tglBottom_Unchecked, which also recomputes and notifies.
    ''' </summary>
    Private Sub tglTop_Checked(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles tglTop.Checked
        If Me.IsLoaded Then
            If tglAll.IsChecked <> True Then
                If Not (tglBottom.IsChecked AndAlso tglLeft.IsChecked AndAlso tglRight.IsChecked) Then
                    tglBottom.IsChecked = False
                End If

            End If
            GetDirection()

            ' Val reads the leading number and gives 0 for text that does not start with one. Size
            ' and spread are therefore refreshed from the boxes on every direction change.
            _Effect.ShadowSize = Val(txtShadowSize.Text)
            _Effect.ShadowSpread = Val(txtHorizontalSpred.Text)

            DirectCast(Owner, MainWindow).AddEffects(_Effect, True)
        End If

    End Sub

    ''' <summary>
    ''' Ticking Left unticks Right under the same rule as tglTop_Checked.
    ''' </summary>
    Private Sub tglLeft_Checked(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles tglLeft.Checked
        If Me.IsLoaded Then
            If tglAll.IsChecked <> True Then
                If Not (tglBottom.IsChecked AndAlso tglTop.IsChecked AndAlso tglRight.IsChecked) Then tglRight.IsChecked = False

            End If
            GetDirection()

            _Effect.ShadowSize = Val(txtShadowSize.Text)
            _Effect.ShadowSpread = Val(txtHorizontalSpred.Text)

            DirectCast(Owner, MainWindow).AddEffects(_Effect, True)
        End If
    End Sub

    ''' <summary>
    ''' Ticking Right unticks Left under the same rule.
    ''' </summary>
    Private Sub tglRight_Checked(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles tglRight.Checked
        If Me.IsLoaded Then
            If tglAll.IsChecked <> True Then
                If Not (tglBottom.IsChecked AndAlso tglTop.IsChecked AndAlso tglLeft.IsChecked) Then tglLeft.IsChecked = False

            End If
            GetDirection()

            _Effect.ShadowSize = Val(txtShadowSize.Text)
            _Effect.ShadowSpread = Val(txtHorizontalSpred.Text)

            DirectCast(Owner, MainWindow).AddEffects(_Effect, True)
        End If
    End Sub

    Private Sub tglBottom_Checked(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles tglBottom.Checked
        If Me.IsLoaded Then
            If tglAll.IsChecked <> True Then
                ' Top is kept only when Left and Right are both ticked; this test does not look at
                ' Top itself.
                If Not (tglRight.IsChecked AndAlso tglLeft.IsChecked) Then tglTop.IsChecked = False
            End If
            GetDirection()

            _Effect.ShadowSize = Val(txtShadowSize.Text)
            _Effect.ShadowSpread = Val(txtHorizontalSpred.Text)

            DirectCast(Owner, MainWindow).AddEffects(_Effect, True)
        End If
    End Sub

    ''' <summary>
    ''' Ticking a side fills a blank, non-numeric or zero size with 10, and the side's TextChanged
    ''' handler then stores that thickness. A size that is already set is kept.
    ''' </summary>
    Private Sub chkDownSide_Checked(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles chkDownSide.Checked
        If Me.IsLoaded AndAlso (Not IsNumeric(txtDownSize.Text.Trim) Or txtDownSize.Text.Trim = "0") Then txtDownSize.Text = 10
    End Sub

    ''' <summary>
    ''' Unticking writes 0, which the side's TextChanged handler stores as its thickness.
    ''' </summary>
    Private Sub chkDownSide_Unchecked(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles chkDownSide.Unchecked
        If Me.IsLoaded Then txtDownSize.Text = 0
    End Sub

    Private Sub chkLeftSide_Checked(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles chkLeftSide.Checked
        If Me.IsLoaded AndAlso (Not IsNumeric(txtleftSize.Text.Trim) Or txtleftSize.Text.Trim = "0") Then txtleftSize.Text = 10
    End Sub

    Private Sub chkLeftSide_Unchecked(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles chkLeftSide.Unchecked
        If Me.IsLoaded Then txtleftSize.Text = 0
    End Sub

    Private Sub chkRightSide_Checked(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles chkRightSide.Checked
        If Me.IsLoaded AndAlso (Not IsNumeric(txtRightSize.Text.Trim) Or txtRightSize.Text.Trim = "0") Then txtRightSize.Text = 10
    End Sub

    Private Sub chkRightSide_Unchecked(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles chkRightSide.Unchecked
        If Me.IsLoaded Then txtRightSize.Text = 0
    End Sub

    Private Sub chkTopSide_Checked(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles chkTopSide.Checked
        If Me.IsLoaded AndAlso (Not IsNumeric(txtTopSize.Text.Trim) Or txtTopSize.Text.Trim = "0") Then txtTopSize.Text = 10
    End Sub

    Private Sub chkTopSide_Unchecked(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles chkTopSide.Unchecked
        If Me.IsLoaded Then txtTopSize.Text = 0
    End Sub


    ''' <summary>
    ''' Unticking any direction recomputes the angle, refreshes size and spread and notifies the
    ''' owner. Once no side is left ticked, it also unticks tglAll.
    ''' </summary>
    Private Sub tglBottom_Unchecked(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles tglBottom.Unchecked
        If Me.IsLoaded Then
            GetDirection()

            _Effect.ShadowSize = Val(txtShadowSize.Text)
            _Effect.ShadowSpread = Val(txtHorizontalSpred.Text)

            DirectCast(Owner, MainWindow).AddEffects(_Effect, True)
            ' Clearing tglAll raises tglAll_Unchecked, which turns EnableShadow off and notifies
            ' the owner again.
            If tglTop.IsChecked <> True AndAlso tglBottom.IsChecked <> True AndAlso tglLeft.IsChecked <> True AndAlso tglRight.IsChecked <> True Then tglAll.IsChecked = False
        End If
    End Sub

    Private Sub tglLeft_Unchecked(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles tglLeft.Unchecked
        If Me.IsLoaded Then
            GetDirection()

            _Effect.ShadowSize = Val(txtShadowSize.Text)
            _Effect.ShadowSpread = Val(txtHorizontalSpred.Text)

            DirectCast(Owner, MainWindow).AddEffects(_Effect, True)
            If tglTop.IsChecked <> True AndAlso tglBottom.IsChecked <> True AndAlso tglLeft.IsChecked <> True AndAlso tglRight.IsChecked <> True Then tglAll.IsChecked = False
        End If
    End Sub

    Private Sub tglRight_Unchecked(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles tglRight.Unchecked
        If Me.IsLoaded Then
            GetDirection()

            _Effect.ShadowSize = Val(txtShadowSize.Text)
            _Effect.ShadowSpread = Val(txtHorizontalSpred.Text)

            DirectCast(Owner, MainWindow).AddEffects(_Effect, True)
            If tglTop.IsChecked <> True AndAlso tglBottom.IsChecked <> True AndAlso tglLeft.IsChecked <> True AndAlso tglRight.IsChecked <> True Then tglAll.IsChecked = False
        End If
    End Sub

    Private Sub tglTop_Unchecked(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles tglTop.Unchecked
        If Me.IsLoaded Then
            GetDirection()

            _Effect.ShadowSize = Val(txtShadowSize.Text)
            _Effect.ShadowSpread = Val(txtHorizontalSpred.Text)

            DirectCast(Owner, MainWindow).AddEffects(_Effect, True)
            If tglTop.IsChecked <> True AndAlso tglBottom.IsChecked <> True AndAlso tglLeft.IsChecked <> True AndAlso tglRight.IsChecked <> True Then tglAll.IsChecked = False
        End If
    End Sub

    ''' <summary>
    ''' Ticks all four toggles. Each newly ticked toggle runs its Checked handler, which skips the
    ''' exclusivity rule because tglAll is on and recomputes the angle, ending at 0 with the shadow
    ''' enabled.
    ''' </summary>
    Private Sub tglAll_Checked(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles tglAll.Checked
        If Me.IsLoaded Then
            tglTop.IsChecked = True
            tglBottom.IsChecked = True
            tglLeft.IsChecked = True
            tglRight.IsChecked = True

            _Effect.EnableShadow = True
            _Effect.ShadowSize = Val(txtShadowSize.Text)
            _Effect.ShadowSpread = Val(txtHorizontalSpred.Text)

            DirectCast(Owner, MainWindow).AddEffects(_Effect, True)

        End If
    End Sub

    ''' <summary>
    ''' Unticking the four toggles runs their Unchecked handlers. The last one finds no side ticked,
    ''' so GetDirection stores 0 with the shadow off.
    ''' </summary>
    Private Sub tglAll_Unchecked(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles tglAll.Unchecked
        If Me.IsLoaded Then
            tglTop.IsChecked = False
            tglBottom.IsChecked = False
            tglLeft.IsChecked = False
            tglRight.IsChecked = False
            _Effect.EnableShadow = False

            DirectCast(Owner, MainWindow).AddEffects(_Effect, True)
        End If
    End Sub

    ''' <summary>
    ''' Copies the stored effect into the controls. It does nothing before Loaded, which is why the
    ''' Loaded handler calls it again. Because IsLoaded is true here, every control it sets fires
    ''' its usual handler, so the chains described above also run during loading.
    ''' </summary>
    Private Sub LoadEffects()
        If IsLoaded Then
            recAllBorderColor.Fill = New SolidColorBrush(_Effect.RightBorderColor)
            ' Ticking the side boxes runs their Checked handlers, which replace a zero or blank
            ' size box with 10 before the stored thicknesses are written below.
            chkTopSide.IsChecked = True
            chkDownSide.IsChecked = True
            chkLeftSide.IsChecked = True
            chkRightSide.IsChecked = True
            txtDownSize.Text = _Effect.BottomBorderThickness
            txtleftSize.Text = _Effect.LeftBorderThickness
            txtRightSize.Text = _Effect.RightBorderThickness
            txtTopSize.Text = _Effect.TopBorderThickness
            ' The all-sides box is ticked only when the four stored thicknesses are equal;
            ' otherwise it is left as it is, not unticked.
            If _Effect.BottomBorderThickness = _Effect.LeftBorderThickness And _Effect.BottomBorderThickness = _Effect.RightBorderThickness And _Effect.BottomBorderThickness = _Effect.TopBorderThickness Then
                txtAllSize.Text = _Effect.BottomBorderThickness
                chkAllSize.IsChecked = True
            End If
            ' SelectShadowDirection only ticks toggles. It never unticks toggles that are already
            ' on, except tglAll in the angle 0 case.
            SelectShadowDirection()
            chkApplyWatermarkOnBorder.IsChecked = _Effect.ApplyWatermarkOnBorder
            recShadowColor.Fill = New SolidColorBrush(_Effect.ShadowColor)
            txtShadowSize.Text = _Effect.ShadowSize
            txtHorizontalSpred.Text = _Effect.ShadowSpread
        End If
    End Sub

    ''' <summary>
    ''' Labels are set at Initialized, before Loaded, so the first display already uses the phrase
    ''' texts.
    ''' </summary>
    Private Sub EffectsSettings_Initialized(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Initialized
        SetLanguage()
    End Sub

    Private Sub EffectsSettings_Loaded(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles Me.Loaded
        LoadEffects()
    End Sub

    ''' <summary>
    ''' Reverses GetDirection by ticking the toggles for a stored angle. Select Case reads the angle
    ''' once, so the Checked handlers that rewrite ShadowDirection along the way do not change the
    ''' case taken. For 45, ticking Top first stores 90 and unticks Bottom, then ticking Right
    ''' stores 45 again. An angle that matches no case leaves the toggles unchanged.
    ''' </summary>
    Private Sub SelectShadowDirection()
        Select Case _Effect.ShadowDirection
            ' Angle 0 is shared by "all sides" and "no shadow", and EnableShadow decides which.
            ' Ticking tglAll then ticks all four sides through tglAll_Checked.
            Case 0
                If _Effect.EnableShadow Then
                    tglAll.IsChecked = True
                Else
                    tglAll.IsChecked = False
                End If
            Case 45
                tglTop.IsChecked = True
                tglRight.IsChecked = True
            Case 90
                tglTop.IsChecked = True
            Case 135
                tglTop.IsChecked = True
                tglLeft.IsChecked = True
            Case 180
                tglLeft.IsChecked = True
            Case 225
                tglLeft.IsChecked = True
                tglBottom.IsChecked = True
            Case 270
                tglBottom.IsChecked = True
            Case 315
                tglBottom.IsChecked = True
                tglRight.IsChecked = True
            Case 360
                tglRight.IsChecked = True
        End Select

    End Sub


    ''' <summary>
    ''' Fills group headers, labels, buttons and the title from Phrases by key; the two colour
    ''' buttons share one key.
    ''' </summary>
    Private Sub SetLanguage()
        grpBorderSettings.Header = Phrases("246")
        grpShadow.Header = Phrases("247")
        Button1.Content = Phrases("73")
        chkApplyWatermarkOnBorder.Content = Phrases("257")
        chkAllSize.Content = Phrases("252")
        chkTopSide.Content = Phrases("253")
        chkLeftSide.Content = Phrases("254")
        chkDownSide.Content = Phrases("255")
        chkRightSide.Content = Phrases("256")
        lblColor.Content = Phrases("258")
        lblSize.Content = Phrases("260")
        lblSpread.Content = Phrases("259")

        lblDirection.Content = Phrases("261")

        Button2.Content = Phrases("99")
        btnChangeShadowColor.Content = Phrases("73")
        Me.Title = Phrases("278")
    End Sub
End Class
