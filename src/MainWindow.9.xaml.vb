' Declares two private delegate types inside the partial MainWindow window class:
' EnableDisableControls, a parameterless Sub, and GetListBoxItem, which takes an Integer and
' returns a Boolean.
Imports System.Windows.Threading
Imports System.Windows
Imports System.Windows.Controls
Imports System.Runtime.Serialization.Formatters.Binary
Imports System.Drawing.Printing
Imports System.Windows.Markup
Imports System.Windows.Xps
Imports System.Drawing.Imaging
Imports System.Net.Mail
Imports Gma.QrCodeNet.Encoding
Imports System.Windows.Controls.Primitives
Imports Microsoft.Win32

Partial Public Class MainWindow
    Inherits Window

    Private Delegate Sub EnableDisableControls()
    Private Delegate Function GetListBoxItem(ByVal i As Integer) As Boolean

End Class
