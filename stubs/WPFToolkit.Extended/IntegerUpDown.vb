' Stands in for IntegerUpDown of the Extended WPF Toolkit (assembly WPFToolkit.Extended, namespace
' Microsoft.Windows.Controls), which no package registry serves in the version the program was
' written for. Only the members the program uses: Value, Minimum, Maximum, Text and ValueChanged;
' a text box with up and down buttons.
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Controls.Primitives

Public Class IntegerUpDown
    Inherits UserControl

    Private WithEvents Box As New TextBox With {.VerticalContentAlignment = VerticalAlignment.Center}
    Private WithEvents UpButton As New RepeatButton With {.Content = ChrW(&H25B2), .FontSize = 6, .Padding = New Thickness(3, 0, 3, 0)}
    Private WithEvents DownButton As New RepeatButton With {.Content = ChrW(&H25BC), .FontSize = 6, .Padding = New Thickness(3, 0, 3, 0)}
    Private _Value As Integer?

    ''' <summary>
    ''' Raised whenever Value changes, whether it was typed, set or stepped by the buttons.
    ''' </summary>
    Public Event ValueChanged As RoutedPropertyChangedEventHandler(Of Object)

    Public Property Minimum As Integer = Integer.MinValue
    Public Property Maximum As Integer = Integer.MaxValue

    Public Sub New()
        Dim Buttons As New UniformGrid With {.Rows = 2}
        Buttons.Children.Add(UpButton)
        Buttons.Children.Add(DownButton)
        Dim Panel As New DockPanel
        DockPanel.SetDock(Buttons, Dock.Right)
        Panel.Children.Add(Buttons)
        Panel.Children.Add(Box)
        Content = Panel
    End Sub

    ''' <summary>
    ''' Nothing while the box is empty. A value set outside Minimum..Maximum is brought to the
    ''' nearer bound. Setting Maximum or Minimum later leaves Value as it is.
    ''' </summary>
    Public Property Value As Integer?
        Get
            Return _Value
        End Get
        Set(value As Integer?)
            If value.HasValue Then value = Math.Max(Minimum, Math.Min(Maximum, value.Value))
            ' The box's TextChanged takes the new text into _Value and raises ValueChanged.
            Box.Text = If(value.HasValue, value.Value.ToString, "")
        End Set
    End Property

    Public Property Text As String
        Get
            Return Box.Text
        End Get
        Set(value As String)
            Box.Text = value
        End Set
    End Property

    ''' <summary>
    ''' An empty box makes Value Nothing; a whole number within Minimum..Maximum becomes Value.
    ''' Anything else (a number being typed, such as "-", or one out of range) leaves Value as it
    ''' is, and the box shows Value again when it loses the focus.
    ''' </summary>
    Private Sub Box_TextChanged(sender As Object, e As TextChangedEventArgs) Handles Box.TextChanged
        Dim NewValue As Integer?
        Dim Typed As Integer
        If Box.Text.Trim = "" Then
            NewValue = Nothing
        ElseIf Integer.TryParse(Box.Text.Trim, Typed) AndAlso Typed >= Minimum AndAlso Typed <= Maximum Then
            NewValue = Typed
        Else
            Exit Sub
        End If
        If Not Nullable.Equals(NewValue, _Value) Then
            Dim OldValue As Integer? = _Value
            _Value = NewValue
            RaiseEvent ValueChanged(Me, New RoutedPropertyChangedEventArgs(Of Object)(OldValue, NewValue))
        End If
    End Sub

    Private Sub Box_LostFocus(sender As Object, e As RoutedEventArgs) Handles Box.LostFocus
        Box.Text = If(_Value.HasValue, _Value.Value.ToString, "")
    End Sub

    ''' <summary>
    ''' An empty box steps from 0.
    ''' </summary>
    Private Sub UpButton_Click(sender As Object, e As RoutedEventArgs) Handles UpButton.Click
        If _Value.GetValueOrDefault < Maximum Then Value = _Value.GetValueOrDefault + 1
    End Sub

    Private Sub DownButton_Click(sender As Object, e As RoutedEventArgs) Handles DownButton.Click
        If _Value.GetValueOrDefault > Minimum Then Value = _Value.GetValueOrDefault - 1
    End Sub
End Class
