Imports System.Windows
Imports System.Windows.Input

''' <summary>
''' Shows the preview that the opener puts into FullScreenImage over the whole screen, until a
''' click or Esc closes it.
''' </summary>
Public Class FullScreen

    Private Sub FullScreen_MouseLeftButtonDown(sender As Object, e As MouseButtonEventArgs) Handles Me.MouseLeftButtonDown
        Me.Close()
    End Sub

    Private Sub FullScreen_KeyDown(sender As Object, e As KeyEventArgs) Handles Me.KeyDown
        If e.Key = System.Windows.Input.Key.Escape Then Me.Close()
    End Sub
End Class
