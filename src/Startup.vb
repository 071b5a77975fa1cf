''' <summary>
''' Starts the program through a single-instance Visual Basic application host that runs a WPF
''' application inside it. Main logs unhandled exceptions for the whole run. A second launch
''' forwards its command line to the running instance, which adds the images if the image check
''' allows. WPF start-up reads language and settings, checks the license, shows the splash to
''' unregistered users and ends the process if activation did not happen. It then shows the main
''' window and adds command-line images, with a 50-image cap in Free mode.
''' </summary>
Public Class Startup

    <STAThread()>
    Public Shared Sub Main(ByVal args As String())
        AddHandler AppDomain.CurrentDomain.UnhandledException, AddressOf DomainExceptionHandler
        Try
            Dim application As New ApplicationEvents()
            application.Run(args)
        Catch ex As Exception
            uMark4.Main.LogError(ex)
        Finally
            ' Detached in Finally so the handler is removed whether Run returns or throws.
            RemoveHandler AppDomain.CurrentDomain.UnhandledException, AddressOf DomainExceptionHandler
        End Try
    End Sub

    Public Shared Sub DomainExceptionHandler(ByVal sender As Object, ByVal e As UnhandledExceptionEventArgs)
        Dim exception As Exception = DirectCast(e.ExceptionObject, Exception)
        uMark4.Main.LogError(exception)
    End Sub

End Class

Public Class ApplicationEvents
    Inherits Microsoft.VisualBasic.ApplicationServices.WindowsFormsApplicationBase

    Private app As WpfApp

    Public Sub New()
        MyBase.New()
        ' Later launches raise StartupNextInstance in the first process instead of running a
        ' second copy.
        Me.IsSingleInstance = True
    End Sub

    Protected Overrides Function OnStartup(ByVal eventArgs As Microsoft.VisualBasic.ApplicationServices.StartupEventArgs) As Boolean
        Me.app = New WpfApp()
        ' Run blocks until the WPF application exits; returning False then stops the base host
        ' from running its own startup form.
        Me.app.Run()
        Return False
    End Function

    Private Sub ApplicationEvents_StartupNextInstance(ByVal sender As Object, ByVal e As Microsoft.VisualBasic.ApplicationServices.StartupNextInstanceEventArgs) Handles Me.StartupNextInstance
        If e.CommandLine.Count > 0 Then
            e.BringToForeground = True
            Dim imgpaths(e.CommandLine.Count - 1) As String
            For i As Integer = 0 To e.CommandLine.Count - 1
                imgpaths(i) = e.CommandLine(i)
            Next
            Dim MainWin As New MainWindow
            ' A new MainWindow is used only when the WPF application has no main window yet.
            If Windows.Application.Current.MainWindow IsNot Nothing Then
                MainWin = Windows.Application.Current.MainWindow
            End If
            If MainWin.CheckToAddImage = True Then
                MainWin.AddImages(imgpaths)
            Else
                ' The limitation message is shown once per process, tracked by the shared
                ' ExplorerImageAmountMsg flag.
                If ExplorerImageAmountMsg = False Then
                    ProFeatureLimitation(General.Phrases("195"))
                    ExplorerImageAmountMsg = True
                    Exit Sub
                End If
            End If

        End If
    End Sub
End Class

Public Class WpfApp
    Inherits Windows.Application

    Private Sub WpfApp_Startup(ByVal sender As Object, ByVal e As Windows.StartupEventArgs) Handles Me.Startup
        General.ReadLanguage()
        SetFirstRunRegistry()
        CheckLicense()
        MoveSettings()
        Dim MainWin As New MainWindow
        Dim Splash As New Splash()
        ' Splash is modal, so IsActivated is read only after it closes.
        If IsRegistered = False Then
            Splash.ShowDialog()
        End If
        ' End terminates the process at once without showing the main window.
        If IsActivated = False Then
            End
        End If
        MainWin.Show()
        ' Lets the main window render before images are added.
        General.DoEvents()
        If e.Args.Length > 0 Then
            If Mode <> "Free" Then
                MainWin.AddImages(e.Args)
            Else
                ' Free mode adds command-line images only while the list holds fewer than 50; with
                ' 49 items, all new images are added even if they push the count past 50.
                If MainWin.lstImages.Items.Count < 50 Then
                    MainWin.AddImages(e.Args)
                Else
                    If ExplorerImageAmountMsg = False Then
                        ProFeatureLimitation(General.Phrases("195"))
                        ExplorerImageAmountMsg = True
                        Exit Sub
                    End If
                End If
            End If
        End If
    End Sub
End Class
