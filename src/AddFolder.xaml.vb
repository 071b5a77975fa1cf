Imports System.Windows
Imports System.Windows.Controls

''' <summary>
''' Picks a folder of photos and the image types to take from it. The caller reads Directory,
''' ExtensionList and IncludeSubdirectories once ShowDialog returns True; Cancel closes the window
''' by itself (IsCancel).
''' </summary>
Public Class AddFolder

    Public Property Directory As String
    ''' <summary>
    ''' The chosen extensions, lower case with the dot and joined by ";", for example ".jpg;.png".
    ''' </summary>
    Public Property ExtensionList As String
    Public Property IncludeSubdirectories As Boolean

    Private Sub btnSelectFolder_Click(sender As Object, e As RoutedEventArgs) Handles btnSelectFolder.Click
        Dim FBD As New System.Windows.Forms.FolderBrowserDialog
        ' Cancel leaves any earlier or hand-typed path in the box unchanged.
        If FBD.ShowDialog = Windows.Forms.DialogResult.OK Then
            txtDirectory.Text = FBD.SelectedPath
        End If
    End Sub

    Private Sub btnOK_Click(sender As Object, e As RoutedEventArgs) Handles btnOK.Click
        If Not IO.Directory.Exists(txtDirectory.Text.Trim) Then
            MsgBox("Please select a folder that exists.", MsgBoxStyle.Information)
            Exit Sub
        End If
        Dim Extensions As New List(Of String)
        For Each TypeBox As CheckBox In pnlTypes.Children
            If TypeBox.IsChecked Then Extensions.Add(CStr(TypeBox.Tag))
        Next
        If Extensions.Count = 0 Then
            MsgBox("Please choose at least one image type.", MsgBoxStyle.Information)
            Exit Sub
        End If
        ' The members are set before DialogResult so the caller can read them once ShowDialog
        ' returns True.
        Directory = txtDirectory.Text.Trim
        ExtensionList = String.Join(";", Extensions)
        IncludeSubdirectories = CBool(chkIncludeSubdirectories.IsChecked)
        Me.DialogResult = True
        Me.Close()
    End Sub
End Class
