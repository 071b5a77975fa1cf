''' <summary>
''' Holds two public directory path strings, both Nothing until assigned, with no validation.
''' </summary>
Public Class InputImage

    Public OutputDirectory As String

    Public ImageDirectory As String

End Class
