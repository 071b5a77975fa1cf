Imports System.Reflection
Imports System.Windows

''' <summary>
''' Shows the program's name and version as the assembly records them.
''' </summary>
Public Class About

    Private Sub Window_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        Dim ThisAssembly As Assembly = Assembly.GetExecutingAssembly()
        Dim Product As AssemblyProductAttribute = ThisAssembly.GetCustomAttribute(Of AssemblyProductAttribute)()
        ' Without a product attribute the assembly's own name stands in.
        lblProduct.Content = If(Product Is Nothing, ThisAssembly.GetName().Name, Product.Product)
        lblVersion.Content = "Version " & ThisAssembly.GetName().Version.ToString
    End Sub

    Private Sub btnOK_Click(sender As Object, e As RoutedEventArgs) Handles btnOK.Click
        Me.Close()
    End Sub
End Class
