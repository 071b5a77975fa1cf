' Stands in for the QrCodeGeoControl of the Gma.QrCodeNet.Encoding library (its WPF control that
' draws the QR code of a text), which no package registry serves. Only the members uMark4 calls
' are here; the encoding is done by the QRCoder package.
Imports System.Windows
Imports System.Windows.Media
Imports QRCoder

Namespace Windows.WPF

    ''' <summary>
    ''' Draws the QR code of Text (error correction level M, with QRCoder's quiet zone of 4 modules)
    ''' as the largest square that fits the control: LightBrush behind, DarkBrush for the dark
    ''' modules. An empty Text draws only the light square.
    ''' </summary>
    Public Class QrCodeGeoControl
        Inherits FrameworkElement

        Private _Text As String = ""
        Private _Matrix As List(Of BitArray)
        Private _LightBrush As Brush = Brushes.White
        Private _DarkBrush As Brush = Brushes.Black

        Public Sub New()
            ' Modules are drawn without anti-aliasing, so that no seams show between them.
            RenderOptions.SetEdgeMode(Me, EdgeMode.Aliased)
        End Sub

        Public Property Text() As String
            Get
                Return _Text
            End Get
            Set(ByVal value As String)
                _Text = If(value, "")
                _Matrix = Nothing
                If _Text <> "" Then
                    Using generator As New QRCodeGenerator()
                        _Matrix = generator.CreateQrCode(_Text, QRCodeGenerator.ECCLevel.M).ModuleMatrix
                    End Using
                End If
                InvalidateVisual()
            End Set
        End Property

        Public Property LightBrush() As Brush
            Get
                Return _LightBrush
            End Get
            Set(ByVal value As Brush)
                _LightBrush = value
                InvalidateVisual()
            End Set
        End Property

        Public Property DarkBrush() As Brush
            Get
                Return _DarkBrush
            End Get
            Set(ByVal value As Brush)
                _DarkBrush = value
                InvalidateVisual()
            End Set
        End Property

        Protected Overrides Sub OnRender(ByVal dc As DrawingContext)
            Dim side As Double = Math.Min(ActualWidth, ActualHeight)
            If side <= 0 Then Exit Sub
            dc.DrawRectangle(_LightBrush, Nothing, New Rect(0, 0, side, side))
            If _Matrix Is Nothing Then Exit Sub
            Dim count As Integer = _Matrix.Count
            Dim unit As Double = side / count
            ' Each run of dark modules in a row becomes one rectangle of the geometry.
            Dim geometry As New StreamGeometry()
            Using ctx As StreamGeometryContext = geometry.Open()
                For row As Integer = 0 To count - 1
                    Dim col As Integer = 0
                    While col < count
                        If _Matrix(row)(col) Then
                            Dim first As Integer = col
                            While col < count AndAlso _Matrix(row)(col)
                                col += 1
                            End While
                            Dim top As Double = row * unit
                            Dim bottom As Double = (row + 1) * unit
                            ctx.BeginFigure(New Point(first * unit, top), True, True)
                            ctx.PolyLineTo(New Point() {New Point(col * unit, top), New Point(col * unit, bottom), New Point(first * unit, bottom)}, False, False)
                        Else
                            col += 1
                        End If
                    End While
                Next
            End Using
            geometry.Freeze()
            dc.DrawGeometry(_DarkBrush, Nothing, geometry)
        End Sub
    End Class

End Namespace
