' Dialog that lists saved *.ucs settings files by name, found in the uMark\Settings folder under
' the user's application data. The user can delete one after confirming, or pick one by button or
' double-click, which returns its name in Setting with a true DialogResult. Initialized applies
' translated labels, and Loaded fills the list.
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports System.IO

Public Class LoadSettings

    Public Setting As String

    ''' <summary>
    ''' Ends with a backslash, so appending a name and ".ucs" gives a full file path.
    ''' </summary>
    Dim SettingsDir As String = Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData) & "\uMark\Settings\"

    Private Sub Window_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        ' A missing folder leaves the list empty instead of throwing.
        If Directory.Exists(SettingsDir) Then
            For Each settingsFile In Directory.GetFiles(SettingsDir, "*.ucs")
                ' Entries hold names without the extension, so ".ucs" must be added back to reach
                ' the file.
                lstSettings.Items.Add(Path.GetFileNameWithoutExtension(settingsFile))
            Next
        End If
    End Sub

    Private Sub SetLanguage()
        If Lang <> "en" Then
            Title = Phrases("141")
            lblLoad.Content = Phrases("142")
            lblDelete.Content = Phrases("143")
        End If
    End Sub


    Private Sub btnLoadSettings_Click(sender As Object, e As RoutedEventArgs) Handles btnLoadSettings.Click
        If lstSettings.SelectedIndex <> -1 Then
            Setting = lstSettings.Items(lstSettings.SelectedIndex)
            Me.DialogResult = True
            Me.Close()
        End If
    End Sub

    Private Sub btnDeleteSettings_Click(sender As Object, e As RoutedEventArgs) Handles btnDeleteSettings.Click
        ' AndAlso skips the confirmation box when nothing is selected.
        If lstSettings.SelectedIndex <> -1 AndAlso MsgBox(Phrases("144"), MsgBoxStyle.YesNo) = MsgBoxResult.Yes Then
            Setting = lstSettings.Items(lstSettings.SelectedIndex)
            Dim Document = SettingsDir & Setting & ".ucs"
            If File.Exists(Document) Then
                File.Delete(Document)
            End If
            ' The entry is removed even if the file was already gone, keeping the list in step
            ' with the folder.
            lstSettings.Items.RemoveAt(lstSettings.SelectedIndex)
        End If
    End Sub


    Private Sub lstSettings_MouseDoubleClick(sender As Object, e As MouseButtonEventArgs) Handles lstSettings.MouseDoubleClick
        If lstSettings.SelectedIndex <> -1 Then
            Setting = lstSettings.Items(lstSettings.SelectedIndex)
            Me.DialogResult = True
            Me.Close()
        End If
    End Sub

    Private Sub Window_Initialized(sender As Object, e As EventArgs) Handles Me.Initialized
        SetLanguage()
    End Sub
End Class
