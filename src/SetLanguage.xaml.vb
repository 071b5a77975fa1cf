Imports System.IO
Imports System.Windows

''' <summary>
''' Lists the language folders under Languages beside the program and remembers the chosen one as
''' the registry value "Language", which ReadLanguage reads at the next start.
''' </summary>
Public Class SetLanguage

    Private Sub Window_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        Try
            ' A missing folder just leaves the list empty.
            Dim LanguagesDir As String = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Languages")
            If Directory.Exists(LanguagesDir) Then
                For Each LanguageDir In Directory.GetDirectories(LanguagesDir)
                    lstLanguages.Items.Add(Path.GetFileName(LanguageDir))
                Next
            End If
            ' The language in use starts selected.
            lstLanguages.SelectedItem = Lang
        Catch ex As Exception
            LogError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Cancel closes the dialog by itself (IsCancel) and stores nothing.
    ''' </summary>
    Private Sub btnOK_Click(sender As Object, e As RoutedEventArgs) Handles btnOK.Click
        ' With nothing selected the window stays open and nothing is stored.
        If lstLanguages.SelectedIndex <> -1 Then
            SetRegValue(Microsoft.Win32.Registry.CurrentUser, "Software\Landaren\uMark 4", "Language", CStr(lstLanguages.SelectedItem))
            Me.DialogResult = True
            Me.Close()
        End If
    End Sub
End Class
