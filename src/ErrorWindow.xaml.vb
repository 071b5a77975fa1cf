Imports System.Windows

''' <summary>
''' Shows an error text that the opener puts into txtError.
''' </summary>
Public Class ErrorWindow

    Private Sub btnOK_Click(sender As Object, e As RoutedEventArgs) Handles btnOK.Click
        Me.Close()
    End Sub
End Class
