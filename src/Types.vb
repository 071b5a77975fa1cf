Imports System.Windows.Media

''' <summary>
''' The kinds of watermark. Stored as integers in .ucs files, so the order must not change.
''' </summary>
Public Enum WatermarkType
    Text
    Image
    Shape
    QRCode
End Enum

''' <summary>
''' The numbers 1 to 9 are the Tags of the position radio buttons, converted straight to this type.
''' </summary>
Public Enum WatermarkPosition
    Custom
    TopLeft = 1
    TopCenter = 2
    TopRight = 3
    MiddleLeft = 4
    MiddleCenter = 5
    MiddleRight = 6
    BottomLeft = 7
    BottomCenter = 8
    BottomRight = 9
End Enum

Public Enum WatermarkShapeType
    Rectangle = 0
    Ellipse = 1
    Polygon = 2
End Enum

Public Enum WatermarkFill
    Vertical
    Horizontal
    DiagonalLeft
    DiagonalRight
    Radial
End Enum

Public Enum ResizeType
    Precentage
    Absolute
End Enum

''' <summary>
''' Border and shadow of the photo. One border colour, RightBorderColor, paints all four sides.
''' </summary>
Public Class PhotoEffects
    Public RightBorderColor As Color = Colors.White
    Public ShadowColor As Color = Colors.Black
    Public TopBorderThickness, BottomBorderThickness, LeftBorderThickness, RightBorderThickness As Double
    Public ShadowDirection, ShadowSize, ShadowSpread As Double
    Public ApplyWatermarkOnBorder, EnableShadow, SameBorder As Boolean
End Class

''' <summary>
''' What the output options window chose: where, in which format and under which name each photo
''' is saved, and how it is resized.
''' </summary>
Public Class OutputOptions
    Public Enum ResizeType
        Precentage
        Absolute
    End Enum

    Public OutputPath, OutputFormat, jpegQuality, RenameFormat As String
    Public Rename, ResizeImage, AspectRatio, DontEnlargeSmallImage As Boolean
    Public ResizeFormat As ResizeType
    Public ResizeWidth, ResizeHeight As Integer
End Class
