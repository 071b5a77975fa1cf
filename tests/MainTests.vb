' Exercises Main's start-up and registry helpers against the real current-user key named by RegKey
' and the real application-data folder. They cover the license check, the first-run flag, the
' Explorer menu entry, moving old settings out of the program folder, the error log and the e-mail
' check. Each test clears the values it relies on before it starts, and most remove what they
' wrote in a Finally block, so a failed run does not change the next one.
Imports System.IO
Imports Microsoft.Win32
Imports Xunit

Public Class MainTests
    Private Const RegKey As String = "Software\Landaren\uMark 4"

    Private Shared Sub ClearValue(ByVal Name As String)
        Using Key As RegistryKey = Registry.CurrentUser.CreateSubKey(RegKey)
            Key.DeleteValue(Name, False)
        End Using
    End Sub

    <Fact>
    Public Sub CheckLicenseWithoutConfirmedKeyStaysFree()
        ' Mode is set to "Pro" first so the test shows CheckLicense resetting it to "Free" when no
        ' license key is stored.
        ClearValue("LicenseKey")
        Main.Mode = "Pro"
        Main.CheckLicense()
        Assert.Equal("Free", Main.Mode)
        Assert.False(Main.IsRegistered)
        Assert.False(Main.IsActivated)
    End Sub

    <Fact>
    Public Sub FirstRunIsSetOnTheFirstStartOnly()
        ClearValue("FirstRun")
        Try
            ' The value is absent here, so FirstRun becomes True and the value is stored; the
            ' second call finds it and gives False.
            Main.SetFirstRunRegistry()
            Assert.True(Main.FirstRun)
            Main.SetFirstRunRegistry()
            Assert.False(Main.FirstRun)
        Finally
            ClearValue("FirstRun")
        End Try
    End Sub

    <Fact>
    Public Sub ExplorerEntryIsAddedAndRemoved()
        ' Command key under the per-user classes key that adds an entry to the shell menu of every
        ' image type.
        Const ExplorerKey As String = "Software\Classes\SystemFileAssociations\image\shell\uMark\command"
        Try
            Main.AddToExplorer()
            Assert.Equal("1", Main.GetRegValue(Registry.CurrentUser, RegKey, "Add"))
            ' The command line ends with a quoted "%1", which Explorer replaces with the clicked
            ' file's path.
            Assert.EndsWith(""" ""%1""", Main.GetRegValue(Registry.CurrentUser, ExplorerKey, ""))
            Main.RemoveFromExplorer()
            Assert.Equal("0", Main.GetRegValue(Registry.CurrentUser, RegKey, "Add"))
            Assert.Null(Registry.CurrentUser.OpenSubKey(ExplorerKey))
        Finally
            ' Runs again even after a successful removal, so RemoveFromExplorer must not fail when
            ' the entry is already gone.
            Main.RemoveFromExplorer()
            ClearValue("Add")
        End Try
        ' Callers compare with = "", which also holds for Nothing.
        Assert.True(Main.GetRegValue(Registry.CurrentUser, RegKey, "NeverSet") = "")
    End Sub

    <Fact>
    Public Sub MoveSettingsMovesOldSettingsIntoTheUsersFolder()
        Dim OldDir As String = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Settings")
        Dim Target As String = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData), "uMark", "Settings", "MovedByTest.ucs")
        Directory.CreateDirectory(OldDir)
        File.WriteAllText(Path.Combine(OldDir, "MovedByTest.ucs"), "<Watermarklist />")
        Try
            Main.MoveSettings()
            Assert.False(File.Exists(Path.Combine(OldDir, "MovedByTest.ucs")))
            Assert.Equal("<Watermarklist />", File.ReadAllText(Target))
        Finally
            File.Delete(Target)
            ' Recursive delete, since MoveSettings moves the file but leaves the old Settings
            ' folder in place.
            Directory.Delete(OldDir, True)
        End Try
    End Sub

    <Fact>
    Public Sub LogErrorAppendsToItsLog()
        Dim LogFile As String = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData), "uMark", "ErrorLog.txt")
        ' Length before the calls, so only what the two calls add is searched; a missing log
        ' counts as 0.
        Dim Before As Long = If(File.Exists(LogFile), New FileInfo(LogFile).Length, 0)
        Main.LogError(New InvalidOperationException("first logged"))
        Main.LogError(New InvalidOperationException("second logged"))
        Dim Added As String = File.ReadAllText(LogFile).Substring(CInt(Before))
        Assert.Contains("first logged", Added)
        Assert.Contains("second logged", Added)
    End Sub

    <Fact>
    Public Sub IsEmailTakesOnlyAnAddressWithADomain()
        ' Both an @ and a dotted domain are needed.
        Assert.True(Main.IsEmail("someone@example.com"))
        Assert.False(Main.IsEmail("someone@example"))
        Assert.False(Main.IsEmail("someone.example.com"))
        Assert.False(Main.IsEmail(""))
    End Sub
End Class
