' Shows the start-up window that either asks for an email to activate a free license or, once
' activated, shows the mode choice with continue, buy and register buttons.
' ShowHideActivatationControls reads an Activated value from the current user's registry to pick
' the visible panel, and it sets the shared IsActivated flag that start-up code reads after this
' dialog closes. Activation sends the email and an MD5 token of the email plus a fixed salt to a
' web service. A failed call only sets ActivationError, so the splash panel still appears.
Imports System
Imports System.Web
Imports System.Diagnostics
Imports System.Windows
Imports System.Windows.Resources
Imports System.ComponentModel
Imports System.Text
Imports System.Net
Imports System.Security.Cryptography


Public Class Splash
    ''' <summary>
    ''' When True, ShowHideActivatationControls shows the splash panel whatever the registry value
    ''' says, so a failed activation does not block the user.
    ''' </summary>
    Public Property ActivationError As Boolean = False

    ''' <summary>
    ''' Initialized fires before Loaded, so every caption is set before the panel choice is made.
    ''' </summary>
    Private Sub Splash_Initialized(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Initialized
        SetLanguage()
    End Sub

    Private Sub Window_Loaded(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles Me.Loaded
        ShowHideActivatationControls()
    End Sub

    Private Sub SetLanguage()
        btnBuyUmark.Content = General.Phrases("217")
        btnRegister.Content = General.Phrases("218")

        ' Only ProTrial and Free set the continue caption and status text; any other Mode leaves
        ' them as defined in the XAML.
        If Mode = "ProTrial" Then
            btnContinue.Content = General.Phrases("215")
            lblCurrentstat.Text = General.Phrases("212")
        ElseIf Mode = "Free" Then
            btnContinue.Content = General.Phrases("216")
            lblCurrentstat.Text = General.Phrases("214")
        End If
        lblContinuity.Text = General.Phrases("213")

        lblProfdesc.Text = General.Phrases("211")
        lblProf.Content = General.Phrases("210")
        lblFreedesc.Text = General.Phrases("209")
        lblFree.Content = General.Phrases("208")
        lblMode.Content = General.Phrases("207")
        lblWelcome.Content = General.Phrases("219")
    End Sub

    Private Sub btnBuyUmark_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles btnBuyUmark.Click
        Process.Start("http://www.landaren.com/Products/uMark/Default.aspx")
    End Sub

    Private Sub btnContinue_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles btnContinue.Click
        Me.Close()
    End Sub

    ''' <summary>
    ''' Shared by both register buttons; the key window is modal, so Main.Mode is checked after it
    ''' closes, and the splash closes only if registration switched the mode to Pro.
    ''' </summary>
    Private Sub btnRegister_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles btnRegister.Click, btnRegisteruMark.Click
        Dim KeyWin As New Key
        KeyWin.ShowDialog()
        If Main.Mode = "Pro" Then
            Me.Close()
        End If
    End Sub


    Private Sub btnActivate_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles btnActivate.Click
        Dim Email As String
        Dim EmailToken As String
        ' Trimmed and lower-cased so the same address always produces the same token.
        Email = txtEmail.Text.Trim.ToLower
        If IsEmail(Email) = True Then
            EmailToken = MD5(Email & "ACTIVATION_SALT_PLACEHOLDER")
            Using WC As New WebClient
                Dim returnString As String = ""
                ' Any download failure is turned into "0", the same reply as a refused activation.
                Try
                    returnString = WC.DownloadString("http://www.landaren.com/WebServices/Activate.ashx?e=" & Email & "&t=" & EmailToken)
                Catch ex As Exception
                    returnString = "0"
                End Try
                ActivationError = False
                ' Written before the reply is checked, so the value is set whether or not the
                ' service accepted the email.
                SetRegValue(Microsoft.Win32.Registry.CurrentUser, "Software\Landaren\uMark 4", "Activated", "1")
                If String.IsNullOrEmpty(returnString) = True Or returnString = "0" Then
                    ActivationError = True
                    MsgBox("There was some error activating your free license. We will activate it next time. For now you can continue without activation.", MsgBoxStyle.Information)
                End If
                ShowHideActivatationControls()
            End Using
        Else
            MsgBox("Please Enter a valid Email", MsgBoxStyle.Information)
            txtEmail.Focus()
        End If
    End Sub

    ''' <summary>
    ''' Hashes the UTF-8 bytes of the input and writes each of the 16 digest bytes as two hex
    ''' digits, giving a 32-character lower-case string.
    ''' </summary>
    Public Function MD5(Input As String) As String
        Dim md5Hasher As New MD5CryptoServiceProvider()
        Dim Bytes As [Byte]() = Encoding.UTF8.GetBytes(Input)
        Bytes = md5Hasher.ComputeHash(Bytes)
        Dim Sb As New StringBuilder()
        For Each B As [Byte] In Bytes
            Sb.Append(B.ToString("x2").ToLower())
        Next
        Return Sb.ToString()
    End Function

    Public Sub ShowHideActivatationControls()
        Dim ActivatedSetting As String = ""
        ActivatedSetting = GetRegValue(Microsoft.Win32.Registry.CurrentUser, "Software\Landaren\uMark 4", "Activated")
        ' The activation panel shows only when the value is missing or "0" and no activation error
        ' happened in this session; for example, a value of "1" or ActivationError True both lead
        ' to the splash panel and IsActivated True.
        If (String.IsNullOrEmpty(ActivatedSetting) = True Or ActivatedSetting = "0") And ActivationError = False Then
            pnlActivate.Visibility = Windows.Visibility.Visible
            pnlSplash.Visibility = Windows.Visibility.Collapsed
            txtEmail.Focus()
            IsActivated = False
        Else
            pnlActivate.Visibility = Windows.Visibility.Collapsed
            pnlSplash.Visibility = Windows.Visibility.Visible
            IsActivated = True
        End If
    End Sub


End Class
