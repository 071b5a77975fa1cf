' Shows a tips dialog that cycles through text held in htTips and lets the user toggle a per-user
' registry value named Tips. Initialized localizes the labels, and Loaded syncs the checkbox from
' the registry, fills the tip table on first use and shows a tip; each Next click advances the
' CurrentTip index.
Imports System.Windows

Public Class Tips
    Private Sub Tips_Initialized(sender As Object, e As EventArgs) Handles Me.Initialized
        SetLanguage()
    End Sub
    Private Sub Window_Loaded(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles Me.Loaded
        ' Only the stored string "1" checks the box; "2", a missing value or anything else leaves
        ' it unchecked.
        If GetRegValue(Microsoft.Win32.Registry.CurrentUser, "Software\Landaren\uMark 4", "Tips") = "1" Then chkStartup.IsChecked = True Else chkStartup.IsChecked = False
        ' Tips are read only while the table is empty, so later openings reuse it.
        If htTips.Count = 0 Then ReadTips()
        ShowNextTip()
    End Sub
    Private Sub SetLanguage()
        If Lang <> "en" Then
            Me.Title = Phrases("38")
            lblTips.Content = Phrases("186")
            chkStartup.Content = Phrases("146")
            lblNextTip.Content = Phrases("147")
            lblOK.Content = Phrases("99")
        End If
    End Sub
    Private Sub ShowNextTip()
        CurrentTip += 1
        ' Wraps the index: with 3 tips, index 2 advances to 3 and resets to 0.
        If CurrentTip = htTips.Count Then CurrentTip = 0

        ' Nums maps the position to the key used in htTips.
        txtTip.Text = htTips(Nums(CurrentTip).ToString)
    End Sub
    Private Sub chkStartup_Checked(sender As Object, e As RoutedEventArgs) Handles chkStartup.Checked
        SetRegValue(Microsoft.Win32.Registry.CurrentUser, "Software\Landaren\uMark 4", "Tips", "1")
    End Sub
    Private Sub chkStartup_Unchecked(sender As Object, e As RoutedEventArgs) Handles chkStartup.Unchecked
        SetRegValue(Microsoft.Win32.Registry.CurrentUser, "Software\Landaren\uMark 4", "Tips", "2")
    End Sub
    Private Sub btnNextTip_Click(sender As Object, e As RoutedEventArgs) Handles btnNextTip.Click
        ShowNextTip()
    End Sub
    Private Sub btnOK_Click(sender As Object, e As RoutedEventArgs) Handles btnOK.Click
        Me.Close()
    End Sub
End Class
