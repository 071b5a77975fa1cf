''' <summary>
''' Pairs a location string with a value of any type.
''' </summary>
Public Class RawMetadataItem
    Public location As String
    Public value As Object
End Class
