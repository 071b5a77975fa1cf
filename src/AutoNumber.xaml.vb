Imports System.Windows

''' <summary>
''' Builds the auto-number macro that ParseMacros replaces with the start number plus the photo's
''' place in the list, padded with zeros: start 5 with 3 digits gives &lt;&lt;AUTO:##5&gt;&gt;
''' (005, 006, ...). Cancel closes the window by itself (IsCancel) and leaves AutoNumberMacro "".
''' </summary>
Public Class AutoNumber

    Public Property AutoNumberMacro As String = ""
    ''' <summary>
    ''' The number after the last one ParseMacros stored at the end of a run; Nothing before any run.
    ''' </summary>
    Private NextNumber As Integer?

    Private Sub Window_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        Dim LastNumber As Integer
        If Integer.TryParse(GetRegValue(Microsoft.Win32.Registry.CurrentUser, "Software\Landaren\uMark 4", "LastAutoNumber"), LastNumber) Then
            NextNumber = LastNumber + 1
        Else
            chkContinue.IsEnabled = False
        End If
    End Sub

    Private Sub chkContinue_Checked(sender As Object, e As RoutedEventArgs) Handles chkContinue.Checked
        nudStart.Value = NextNumber
        nudStart.IsEnabled = False
    End Sub

    Private Sub chkContinue_Unchecked(sender As Object, e As RoutedEventArgs) Handles chkContinue.Unchecked
        nudStart.IsEnabled = True
    End Sub

    ''' <summary>
    ''' The # signs fill the start number up to the digits; a start longer than the digits is
    ''' written whole, as ParseMacros then pads nothing.
    ''' </summary>
    Private Sub btnOK_Click(sender As Object, e As RoutedEventArgs) Handles btnOK.Click
        If nudStart.Value Is Nothing OrElse nudDigits.Value Is Nothing Then
            MsgBox("Please enter the start number and the number of digits.", MsgBoxStyle.Information)
            Exit Sub
        End If
        Dim Start As String = nudStart.Value.ToString
        AutoNumberMacro = "<<AUTO:" & New String("#"c, Math.Max(0, nudDigits.Value.Value - Start.Length)) & Start & ">>"
        Me.DialogResult = True
        Me.Close()
    End Sub
End Class
