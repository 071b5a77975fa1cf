Imports System.Windows

''' <summary>
''' Says that a newer version exists and offers the downloads page, the one the menu's update
''' check opens.
''' </summary>
Public Class NewVersion

    ''' <summary>
    ''' Later is the Cancel button: it closes the dialog by itself.
    ''' </summary>
    Private Sub btnDownload_Click(sender As Object, e As RoutedEventArgs) Handles btnDownload.Click
        Process.Start("http://www.vendor.example/Downloads.aspx")
        Me.Close()
    End Sub
End Class
