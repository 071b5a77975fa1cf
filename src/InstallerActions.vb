Imports System.ComponentModel
Imports System.Configuration.Install
Imports System.Diagnostics
Imports System.IO

''' <summary>
''' Lets the install tools find this class and run its event handlers.
''' </summary>
<RunInstaller(True)> _
Public Class InstallerActions
    Inherits Installer

    'Installer overrides Dispose to clean up the component list.
    <DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        ' Finally makes sure the base installer is disposed even if the container throws.
        Try
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    'Required by the Component Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Component Designer
    'It can be modified using the Component Designer.  
    'Do not modify it using the code editor.
    <DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        components = New System.ComponentModel.Container()
    End Sub

    Public Sub New()
        MyBase.New()

        'This call is required by the Component Designer.
        InitializeComponent()

        'Add initialization code after the call to InitializeComponent

    End Sub

    Private Sub InstallerActions_AfterInstall(sender As Object, e As InstallEventArgs) Handles MyBase.AfterInstall
        ' Opens the page in the default browser once installation has finished.
        Process.Start("http://www.landaren.com/Products/uMark/AfterInstall.aspx")
    End Sub

    Private Sub InstallerActions_AfterUninstall(sender As Object, e As InstallEventArgs) Handles MyBase.AfterUninstall
        Process.Start("http://www.landaren.com/Products/uMark/Uninstall.aspx")
    End Sub

    Private Sub InstallerActions_BeforeUninstall(sender As Object, e As InstallEventArgs) Handles MyBase.BeforeUninstall
        ' AssemblyPath is the full path of the installed assembly; cutting at the last backslash
        ' leaves its folder, e.g. "C:\App\tool.exe" gives "C:\App".
        Dim installationDirectory = Context.Parameters("AssemblyPath")
        installationDirectory = installationDirectory.Substring(0, installationDirectory.LastIndexOf("\"))
        ' A missing settings file is skipped, so uninstall goes on without it.
        If File.Exists(installationDirectory & "\OutputSettings.xml") Then
            File.Delete(installationDirectory & "\OutputSettings.xml")
        End If
    End Sub

End Class
