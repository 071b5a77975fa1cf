Imports System.Windows.Controls

Partial Public Class MainWindow


End Class
