Imports System.IO
Imports System.Net
Imports System.Text.RegularExpressions
Imports Microsoft.Win32

''' <summary>
''' The program's state and the services every window shares: the registry, the error log, the
''' licence, the Explorer entry and the settings folder. No WPF type is held in a field here.
''' </summary>
Public Module Main

    ''' <summary>
    ''' "Pro" only after the licence service has confirmed the key; "Free" otherwise.
    ''' </summary>
    Public Mode As String = "Free"
    Public IsRegistered As Boolean
    Public IsActivated As Boolean
    Public FirstRun As Boolean
    ''' <summary>
    ''' Set once the free image limit message has been shown for a batch, or for a second start.
    ''' </summary>
    Public ImageAmountMsg As Boolean
    Public ExplorerImageAmountMsg As Boolean
    ''' <summary>
    ''' Full path of the photo shown in the preview.
    ''' </summary>
    Public PreviewImage As String

    Private Const RegKey As String = "Software\Landaren\uMark 4"
    Private Const ExplorerKey As String = "Software\Classes\SystemFileAssociations\image\shell\uMark"

    ''' <summary>
    ''' CreateSubKey opens the key or creates it if missing, so a read can leave an empty key
    ''' behind. Any failure, such as denied access, returns "" instead of throwing.
    ''' </summary>
    Public Function GetRegValue(ByVal HKey As Microsoft.Win32.RegistryKey, ByVal SubKey As String, ByVal ValueName As String) As String
        Try
            Dim RegKey As Microsoft.Win32.RegistryKey = HKey.CreateSubKey(SubKey)
            Return CStr(RegKey.GetValue(ValueName))
        Catch ex As Exception
            Return ""
        End Try
    End Function

    Public Sub SetRegValue(ByVal HKey As RegistryKey, ByVal SubKey As String, ByVal ValueName As String, ByVal Value As String)
        Try
            Using Key As RegistryKey = HKey.CreateSubKey(SubKey)
                Key.SetValue(ValueName, Value)
            End Using
        Catch ex As Exception
            LogError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Appends the error to uMark\ErrorLog.txt in the user's application-data folder. Nothing is
    ''' shown to the user, and a failure to write is ignored.
    ''' </summary>
    Public Sub LogError(ByVal ex As Exception)
        Try
            Dim LogDir As String = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData), "uMark")
            Directory.CreateDirectory(LogDir)
            File.AppendAllText(Path.Combine(LogDir, "ErrorLog.txt"), Now.ToString & " " & ex.ToString & Environment.NewLine)
        Catch
        End Try
    End Sub

    Public Sub ProFeatureLimitation(ByVal Message As String)
        Dim frmProFeature As New ProFeature
        frmProFeature.txtMessage.Text = Message
        frmProFeature.ShowDialog()
    End Sub

    ''' <summary>
    ''' Asks the licence service about the key that the Key window kept. Only its confirmation
    ''' makes the copy Pro; no key, no answer or any other answer leaves it Free.
    ''' </summary>
    Public Sub CheckLicense()
        Mode = "Free"
        IsRegistered = False
        IsActivated = False
        Dim LicenseKey As String = GetRegValue(Registry.CurrentUser, RegKey, "LicenseKey")
        If Not String.IsNullOrEmpty(LicenseKey) AndAlso ConfirmLicense(LicenseKey) Then
            Mode = "Pro"
            IsRegistered = True
            IsActivated = True
        End If
    End Sub

    ''' <summary>
    ''' True only when the vendor's licence service answers "1" for the key. An unreachable service
    ''' refuses.
    ''' </summary>
    Public Function ConfirmLicense(ByVal LicenseKey As String) As Boolean
        Using WC As New WebClient
            Try
                Return WC.DownloadString("http://www.landaren.com/WebServices/License.ashx?k=" & Uri.EscapeDataString(LicenseKey)) = "1"
            Catch ex As Exception
                Return False
            End Try
        End Using
    End Function

    ''' <summary>
    ''' FirstRun is True only on the first start; the start is remembered under the registry key.
    ''' </summary>
    Public Sub SetFirstRunRegistry()
        FirstRun = GetRegValue(Registry.CurrentUser, RegKey, "FirstRun") = ""
        If FirstRun Then SetRegValue(Registry.CurrentUser, RegKey, "FirstRun", "0")
    End Sub

    ''' <summary>
    ''' Adds "Open with uMark" to the Explorer menu of image files. The files of a second start
    ''' reach the running program through ApplicationEvents.
    ''' </summary>
    Public Sub AddToExplorer()
        Try
            Dim ExePath As String = Reflection.Assembly.GetExecutingAssembly().Location
            SetRegValue(Registry.CurrentUser, ExplorerKey, "", "Open with uMark")
            SetRegValue(Registry.CurrentUser, ExplorerKey & "\command", "", """" & ExePath & """ ""%1""")
            SetRegValue(Registry.CurrentUser, RegKey, "Add", "1")
        Catch ex As Exception
            LogError(ex)
        End Try
    End Sub

    Public Sub RemoveFromExplorer()
        Try
            Registry.CurrentUser.DeleteSubKeyTree(ExplorerKey, False)
            SetRegValue(Registry.CurrentUser, RegKey, "Add", "0")
        Catch ex As Exception
            LogError(ex)
        End Try
    End Sub

    Private Function SettingsFolder() As String
        Return Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData), "uMark", "Settings")
    End Function

    ''' <summary>
    ''' Makes sure the user's settings folder exists, and moves into it the .ucs files that earlier
    ''' versions kept in the program's Settings folder. A file of the same name already there is
    ''' left as it is.
    ''' </summary>
    Public Sub MoveSettings()
        Try
            Dim OldDir As String = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Settings")
            Directory.CreateDirectory(SettingsFolder)
            If Directory.Exists(OldDir) Then
                For Each SettingsFile In Directory.GetFiles(OldDir, "*.ucs")
                    Dim Target As String = Path.Combine(SettingsFolder, Path.GetFileName(SettingsFile))
                    If Not File.Exists(Target) Then File.Move(SettingsFile, Target)
                Next
            End If
        Catch ex As Exception
            LogError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Copies the .ucs files of a folder the user picks into the settings folder. The box starts at
    ''' the Settings folder of an older install, when there is one.
    ''' </summary>
    Public Sub ImportOldSettings()
        Try
            Dim frmImport As New ImportSettings
            Dim OldInstallPath As String = GetRegValue(Registry.CurrentUser, "Software\Landaren\uMark Pro", "InstallPath")
            If Not String.IsNullOrEmpty(OldInstallPath) Then frmImport.txtDirectory.Text = Path.Combine(OldInstallPath, "Settings")
            If frmImport.ShowDialog() = True AndAlso Directory.Exists(frmImport.txtDirectory.Text) Then
                Directory.CreateDirectory(SettingsFolder)
                For Each SettingsFile In Directory.GetFiles(frmImport.txtDirectory.Text, "*.ucs")
                    File.Copy(SettingsFile, Path.Combine(SettingsFolder, Path.GetFileName(SettingsFile)), True)
                Next
            End If
        Catch ex As Exception
            LogError(ex)
        End Try
    End Sub

    Public Function IsEmail(ByVal Text As String) As Boolean
        Return Regex.IsMatch(Text, "^[^@\s]+@[^@\s]+\.[^@\s]+$")
    End Function

End Module
