' Dialog where the user picks a folder to import from and confirms it. The chosen path is kept in
' txtDirectory, and Button1 closes the window with a true DialogResult.
Imports System.Windows
Imports System.Windows.Controls

Public Class ImportSettings

    Private Sub ImportSettings_Initialized(sender As Object, e As EventArgs) Handles Me.Initialized
        SetLanguage()
    End Sub
    Private Sub SetLanguage()
        ' Labels are replaced from Phrases only when Lang is not "en"; otherwise the markup's own
        ' text stays.
        If Lang <> "en" Then
            gbSettings.Header = Phrases("167")
            txtNote.Text = Phrases("168")
            btnSelectFolder.Content = Phrases("54")
            lblImport.Content = Phrases("169")
        End If
    End Sub


    Private Sub btnSelectFolder_Click(sender As Object, e As RoutedEventArgs) Handles btnSelectFolder.Click
        Dim FBD As New System.Windows.Forms.FolderBrowserDialog
        ' A cancelled dialog leaves txtDirectory as it was.
        If FBD.ShowDialog = Windows.Forms.DialogResult.OK Then
            txtDirectory.Text = FBD.SelectedPath
        End If
    End Sub

    Private Sub Button1_Click(sender As Object, e As RoutedEventArgs) Handles Button1.Click
        Me.DialogResult = True
        Me.Close()
    End Sub
End Class
