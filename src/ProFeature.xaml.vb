Imports System.Windows

''' <summary>
''' Says that a feature is limited in the free mode, and offers the way to buy Pro.
''' </summary>
Public Class ProFeature

    Private Sub btnBuy_Click(sender As Object, e As RoutedEventArgs) Handles btnBuy.Click
        Process.Start("http://www.landaren.com/Products/uMark/Default.aspx")
    End Sub

    Private Sub btnOK_Click(sender As Object, e As RoutedEventArgs) Handles btnOK.Click
        Me.Close()
    End Sub
End Class
