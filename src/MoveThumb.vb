' Defines MoveThumb, a Thumb subclass that adds no members of its own.
Imports System.Windows.Controls.Primitives

Public Class MoveThumb
    Inherits Thumb
End Class
