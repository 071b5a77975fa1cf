' Code-behind for the main image window: the Closed handler empties a per-user temp folder and
' ends the application, and the Loaded handler sets up the starting UI. On load it places the
' settings tool windows along the right edge of the primary screen and, while the image list is
' empty, disables the view buttons. It then reads per-user registry values to set a menu check,
' show tips and schedule a version check, and on first run it offers Explorer integration and
' settings import. The fields hold drag, zoom, effect, output and failure-count state shared
' across the class.
Imports System.IO
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Threading
Imports Ionic.Zip
Imports System.Windows.Media.Effects

Partial Public Class MainWindow
    Inherits Window

    Private DragInProgress As Boolean
    Private DoubleClickinProgress As Boolean
    Private DragLabel As Label
    Private OriginalLabelMousePos As Point
    Private WMarkCount As Integer
    Private ShapeCount As Integer
    Public ActualWidth As Integer
    Public ActualHeight As Integer
    Public CurrentImage As Integer
    Private FitScreenMode As Boolean
    Public LoadedSettings As List(Of String) = New List(Of String)
    Private MoveFlag As Boolean
    Private PhotoEffect As PhotoEffects = New PhotoEffects
    Private WaterMarkInProgress As Boolean
    Private OutputFormat As OutputOptions = New OutputOptions
    Private FailedImages As Integer
    Private SuccessiveFailed As Integer
    Private PreviousWatermark As Watermark
    Private SaveError As String
    ''' <summary>
    ''' Built under the roaming application data folder and ending in a backslash, so file names can
    ''' be appended directly.
    ''' </summary>
    Private SettingsDir As String = Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData) & "\uMark\Settings\"
    Private adornerLayer As System.Windows.Documents.AdornerLayer
    Private SaveLastWatermark As Boolean = False
    Private originalWidth As Double
    Private originalHeight As Double
    Private LabelHeight As Double = 0
    Private LabelWidth As Double = 0

    Public Sub New()
        InitializeComponent()
    End Sub

    Private Sub MainWindow_Closed(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Closed
        ' Taken from the "temp" environment variable; only files directly inside this folder are
        ' deleted, and subfolders are left in place.
        Dim TempPath As String = Environment.GetEnvironmentVariable("temp") & "\uMark\"

        If Directory.Exists(TempPath) Then
            Dim FoDelTemp As New IO.DirectoryInfo(TempPath)
            Dim fi As FileInfo

            For Each fi In FoDelTemp.GetFiles
                fi.Delete()
            Next
        End If

        ' Shuts down the whole application, so other open windows such as the settings instances
        ' cannot keep the process running after this window closes.
        Application.Current.Shutdown()

    End Sub

    Private Sub Window_Loaded(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles Me.Loaded

        Try
            If lstImages.Items.Count = 0 Then
                ' The four tool windows are offset 620, 510, 460 and 410 pixels from the right
                ' edge and 50 from the top; on a 1920-pixel-wide screen the first one opens at
                ' left 1300.
                General.SettingsWindowLeft = Windows.SystemParameters.PrimaryScreenWidth - 620
                General.SettingsWindowTop = 50

                'Next block of code to open watermark, shapes, effects, QR code windows to the right
                WatermarkSettingsWindow.Instance.Left = General.SettingsWindowLeft
                WatermarkSettingsWindow.Instance.Top = General.SettingsWindowTop

                ShapeSettings.Instance.Left = Windows.SystemParameters.PrimaryScreenWidth - 510
                ShapeSettings.Instance.Top = 50

                EffectsSettings.Instance.Left = Windows.SystemParameters.PrimaryScreenWidth - 460
                EffectsSettings.Instance.Top = 50

                QRWindowSettings.Instance.Top = 50
                QRWindowSettings.Instance.Left = Windows.SystemParameters.PrimaryScreenWidth - 410

                ' With nothing listed to view, the zoom and size buttons start disabled and
                ' fit-to-screen is the initial mode.
                btnFitScreen.IsEnabled = False
                btnFullSize.IsEnabled = False
                btnZoomIn.IsEnabled = False
                btnZoomOut.IsEnabled = False
                btnFullScreen.IsEnabled = False
                FitScreenMode = True

                EnableDisableWaterMarkControls()
            End If

            EnableDisableWaterMarkControls()
            General.InitializeExifTags()

            ' The menu item is checked only when the "Add" value reads exactly "1"; any other
            ' returned value leaves it unchecked.
            If GetRegValue(Microsoft.Win32.Registry.CurrentUser, "Software\Landaren\uMark 4", "Add") = "1" Then
                mniExplorerContext.IsChecked = True
            Else
                mniExplorerContext.IsChecked = False
            End If

            ' A mode string other than "Pro" or "Free" changes nothing here.
            Select Case Main.Mode
                Case "Pro"
                    mniRegister.Visibility = Windows.Visibility.Collapsed
                Case "Free"
                    Dim TrialLabel As New Label
                    TrialLabel.Name = "TrialWatermark"
                    CanvasPreview.Children.Add(TrialLabel)
            End Select

            ' Lets pending UI work run before any first-run message boxes appear.
            General.DoEvents()

            If Main.FirstRun Then
                If MsgBox(General.Phrases("172"), MsgBoxStyle.YesNo Or MsgBoxStyle.Question) = MsgBoxResult.Yes Then
                    Main.AddToExplorer()
                End If

                ' The settings import is offered only when this folder exists and the user answers
                ' Yes.
                Dim OldInstallPath As String = GetRegValue(Microsoft.Win32.Registry.CurrentUser, "Software\Landaren\uMark Pro", "InstallPath") & "\Settings"

                If Not String.IsNullOrEmpty(OldInstallPath) AndAlso Directory.Exists(OldInstallPath) Then
                    If MsgBox(General.Phrases("171"), MsgBoxStyle.YesNo Or MsgBoxStyle.Question) = MsgBoxResult.Yes Then
                        Main.ImportOldSettings()
                    End If
                End If
            End If

            If Main.Mode = "Free" Then
                lblVersionStatus.Content = General.Phrases("205")
            Else
                lblVersionStatus.Content = General.Phrases("206")
            End If

            If GetRegValue(Microsoft.Win32.Registry.CurrentUser, "Software\Landaren\uMark 4", "Tips") = "1" Then
                Dim TipsWindow As New Tips
                ' Modal, so the rest of the loading steps wait until the tips dialog closes.
                TipsWindow.ShowDialog()
            End If

            Dim AutoVersionCheck As String = GetRegValue(Microsoft.Win32.Registry.CurrentUser, "Software\Landaren\uMark 4", "AutoCheckLatestVersion")

            ' The check is scheduled only when the stored value comes back empty; the timer then
            ' ticks every 30 seconds, and because no field keeps it, it is reachable only through
            ' the sender passed to VersionTimer_Tick.
            If AutoVersionCheck = "" Then
                Dim VersionTimer As New DispatcherTimer
                VersionTimer.Interval = New TimeSpan(0, 0, 30)

                AddHandler VersionTimer.Tick, AddressOf VersionTimer_Tick
                VersionTimer.Start()
            End If

        Catch ex As Exception
            ' Any failure during loading is logged and swallowed, so the window still opens with
            ' whatever steps completed before the error.
            Main.LogError(ex)
        End Try

    End Sub

End Class
