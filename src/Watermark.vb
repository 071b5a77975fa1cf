' Holds the settings for one watermark as public fields. The constructor fills defaults shared by
' every WatermarkType, then overrides some of them for shapes, images and QR codes. Clone produces
' a field-by-field copy. Which fields matter depends on Type; the rest keep their defaults or
' zero.
Imports System.Windows.Media

Public Class Watermark
    Public Type As WatermarkType
    Public ImagePath As String
    Public TransparentColor As Color
    Public Text, FontFamily As String, FontSize As Integer, FontBold As Boolean, FontItalic As Boolean, FontUnderline As Boolean, FontStrikethrough As Boolean
    Public Shadow As Boolean, TextColor As Color, ShadowColor As Color
    Public Transparency As Integer
    Public Rotation As Integer
    Public Position As WatermarkPosition
    Public CustomPositionLeft As Integer, CustomPositionTop As Integer
    Public HorizontalTiling As Boolean, HorizontalSpacing As Integer, VerticalTiling As Boolean, VerticalSpacing As Integer
    Public PaddingLeft As Integer, PaddingTop As Integer, PaddingRight As Integer, PaddingBottom As Integer
    Public LabelName, SettingName As String
    Public TextAlign As System.Windows.TextAlignment
    Public ShapeType As WatermarkShapeType
    Public Width, Height As Double
    Public Sides As Integer
    Public IsGradient As Boolean, FirstColor, SecondColor, SolidColor As Color, GradientType As WatermarkFill
    Public StretchTop As Boolean, StretchLeft As Boolean, StretchDown As Boolean, StretchRight As Boolean
    Public ResizeFormat As ResizeType
    Public ResizeHeight, ResizeWidth As Double
    Public AspectRatio As Boolean, DontEnlargeSmallImage As Boolean, ResizeImage As Boolean, IsTransparent As Boolean
    Public IsRelative As Boolean
    Public ResizeByWidth As Boolean, ResizeWidthByPercent As Boolean, ResizeHeightByPercent As Boolean
    Public IsEnabled As Boolean
    ''' <summary>
    ''' Common defaults come first, so the type branches below only change what differs; a type with
    ''' no branch keeps only these values.
    ''' </summary>
    Public Sub New(t As WatermarkType)
        Type = t
        FontFamily = "Arial"
        FontSize = 7
        IsRelative = True
        FontBold = True
        Shadow = True
        TextColor = System.Windows.Media.Colors.White
        ShadowColor = System.Windows.Media.Colors.Black
        Transparency = 50
        Position = WatermarkPosition.TopLeft
        TextAlign = System.Windows.TextAlignment.Left
        ShapeType = WatermarkShapeType.Rectangle
        IsGradient = False
        SolidColor = Colors.White
        FirstColor = Colors.White
        SecondColor = Colors.Black
        GradientType = WatermarkFill.Vertical
        Sides = 3
        IsEnabled = True
        ' Shapes start at 200 by 200, while images reset Width and Height to 0, which is also the
        ' default for any other type.
        If t = WatermarkType.Shape Then
            Width = 200
            Height = 200
        ElseIf t = WatermarkType.Image Then
            Width = 0
            Height = 0
            ResizeByWidth = True
            TransparentColor = Colors.White
        ElseIf t = WatermarkType.QRCode Then
            ' QR codes resize by width with the value 0.2 under the percentage format and start
            ' with empty Text. ShadowColor switches to white, overriding the black set above.
            ResizeWidth = 0.2
            ResizeByWidth = True
            ResizeFormat = ResizeType.Precentage
            Text = ""
            ShadowColor = Colors.White
        End If
    End Sub
    ''' <summary>
    ''' MemberwiseClone copies each field's value. Strings are immutable and Color is a structure,
    ''' so later edits to those fields on the copy leave the original unchanged.
    ''' </summary>
    Public Function Clone() As Watermark
        Return DirectCast(MemberwiseClone(), Watermark)
    End Function

End Class
