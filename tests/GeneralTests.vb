Imports System.IO
Imports Xunit

Public Class GeneralTests

    ''' <summary>
    ''' Writes a small JPEG whose EXIF block holds the camera model "Cam", Orientation 6 and an
    ''' exposure of 2/500 seconds.
    ''' </summary>
    Private Shared Function MakeJpegWithExif() As String
        Dim Jpeg As Byte()
        Using Bmp As New Drawing.Bitmap(8, 8), ms As New MemoryStream
            Bmp.Save(ms, Drawing.Imaging.ImageFormat.Jpeg)
            Jpeg = ms.ToArray
        End Using
        ' Little-endian TIFF: IFD0 (Model "Cam", Orientation, pointer to the Exif IFD at 50), the
        ' Exif IFD (ExposureTime, its value at 68), then the rational.
        Dim Tiff As New List(Of Byte) From {&H49, &H49, &H2A, 0, 8, 0, 0, 0, 3, 0}
        Tiff.AddRange({&H10, &H1, 2, 0, 4, 0, 0, 0, AscW("C"c), AscW("a"c), AscW("m"c), 0})
        Tiff.AddRange({&H12, &H1, 3, 0, 1, 0, 0, 0, 6, 0, 0, 0})
        Tiff.AddRange({&H69, &H87, 4, 0, 1, 0, 0, 0, 50, 0, 0, 0, 0, 0, 0, 0})
        Tiff.AddRange({1, 0, &H9A, &H82, 5, 0, 1, 0, 0, 0, 68, 0, 0, 0, 0, 0, 0, 0})
        Tiff.AddRange(BitConverter.GetBytes(2UI))
        Tiff.AddRange(BitConverter.GetBytes(500UI))
        Dim App1 As New List(Of Byte) From {&HFF, &HE1, 0, 0, AscW("E"c), AscW("x"c), AscW("i"c), AscW("f"c), 0, 0}
        App1.AddRange(Tiff)
        App1(2) = CByte((App1.Count - 2) >> 8)
        App1(3) = CByte((App1.Count - 2) And &HFF)
        Dim FileName As String = Path.Combine(Path.GetTempPath, "uMark4-exif-test.jpg")
        ' The EXIF block follows the JFIF block, which ends at byte 20.
        Dim Data As New List(Of Byte)(Jpeg.Take(20))
        Data.AddRange(App1)
        Data.AddRange(Jpeg.Skip(20))
        File.WriteAllBytes(FileName, Data.ToArray)
        Return FileName
    End Function

    <Fact>
    Public Sub GetEXIFValueReadsTheTagsOfThePhoto()
        Dim FileName As String = MakeJpegWithExif()
        Try
            General.InitializeExifTags()
            Assert.Equal("Orientation", General.ExifTags(274))
            Assert.Equal("Exposure Time", General.ExifTags(33434))
            Assert.Equal("Cam", General.GetEXIFValue(272, FileName))
            Assert.Equal("6", General.GetEXIFValue(274, FileName))
            Assert.Equal("1/250", General.GetEXIFValue(33434, FileName))
            Assert.Equal("", General.GetEXIFValue(315, FileName))
            Assert.Equal("", General.GetEXIFValue(274, FileName & ".missing"))
        Finally
            File.Delete(FileName)
        End Try
    End Sub

    <Fact>
    Public Sub UFractionShowsWholeAndZeroValues()
        Assert.Equal("5", New UFraction(5, 0).ToString)
        Assert.Equal("3", New UFraction(6, 2).ToString)
        Assert.Equal("0", New UFraction(0, 7).ToString)
    End Sub
End Class
