Imports System.Windows

''' <summary>
''' Registration. The typed key goes to the vendor's licence service; only its confirmation makes
''' the copy Pro and keeps the key as the registry value "LicenseKey" for CheckLicense. The callers
''' read Mode once the window closes. Cancel closes it by itself (IsCancel) and changes nothing.
''' </summary>
Public Class Key

    Private Sub Window_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        txtKey.Focus()
    End Sub

    Private Sub btnRegister_Click(sender As Object, e As RoutedEventArgs) Handles btnRegister.Click
        Dim LicenseKey As String = txtKey.Text.Trim
        If LicenseKey = "" Then
            MsgBox("Please enter your license key.", MsgBoxStyle.Information)
            txtKey.Focus()
            Exit Sub
        End If
        ' The web call blocks until the service answers; an unreachable service refuses the key.
        If ConfirmLicense(LicenseKey) Then
            SetRegValue(Microsoft.Win32.Registry.CurrentUser, "Software\Landaren\uMark 4", "LicenseKey", LicenseKey)
            Mode = "Pro"
            IsRegistered = True
            IsActivated = True
            MsgBox("Thank you for registering uMark Pro.", MsgBoxStyle.Information)
            Me.DialogResult = True
            Me.Close()
        Else
            ' Refused: nothing is stored and the window stays open for another try.
            MsgBox("The license key could not be confirmed. Check the key and your Internet connection, then try again.", MsgBoxStyle.Exclamation)
            txtKey.Focus()
        End If
    End Sub
End Class
