Imports System.IO
Imports Microsoft.Win32

''' <summary>
''' The language, its phrases and tips, the EXIF values of the photos, and the place of the
''' settings windows. No WPF type is held in a field here.
''' </summary>
Public Module General

    Public Lang As String = "en"
    ''' <summary>
    ''' Phrase id -> text of the current language. A missing id throws.
    ''' </summary>
    Public Phrases As New Dictionary(Of String, String)
    ''' <summary>
    ''' Tip number (as a string) -> tip text; Nums holds the numbers in the order they are shown.
    ''' </summary>
    Public htTips As New Hashtable
    Public Nums As New List(Of Integer)
    Public CurrentTip As Integer
    ''' <summary>
    ''' EXIF tag number -> its name, for the macro list of the text watermark window.
    ''' </summary>
    Public ExifTags As New Dictionary(Of Integer, String)
    Public SettingsWindowLeft As Double
    Public SettingsWindowTop As Double

    Private Function LanguageFile(ByVal FileName As String) As String
        Return Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Languages", Lang, FileName)
    End Function

    ''' <summary>
    ''' Reads "id=text" lines into the table; the text may hold "=" itself, and keeps a trailing
    ''' space that a value joined onto it needs.
    ''' </summary>
    Private Sub ReadPairs(ByVal FileName As String, ByVal Add As Action(Of String, String))
        For Each Line As String In File.ReadAllLines(LanguageFile(FileName), Text.Encoding.UTF8)
            Dim i As Integer = Line.IndexOf("="c)
            If i > 0 Then Add(Line.Substring(0, i).Trim, Line.Substring(i + 1).TrimStart)
        Next
    End Sub

    ''' <summary>
    ''' Loads the phrases of the language remembered under the registry key (English when none is)
    ''' from Languages\&lt;Lang&gt;\Phrases.txt beside the program.
    ''' </summary>
    Public Sub ReadLanguage()
        Try
            Lang = GetRegValue(Registry.CurrentUser, "Software\Landaren\uMark 4", "Language")
            If String.IsNullOrEmpty(Lang) Then Lang = "en"
            Phrases.Clear()
            ReadPairs("Phrases.txt", Sub(Id, Phrase) Phrases(Id) = Phrase)
        Catch ex As Exception
            LogError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Loads the tips of the current language from Languages\&lt;Lang&gt;\Tips.txt.
    ''' </summary>
    Public Sub ReadTips()
        Try
            htTips.Clear()
            Nums.Clear()
            ReadPairs("Tips.txt", Sub(Num, Tip)
                                      htTips(Num) = Tip
                                      Nums.Add(CInt(Num))
                                  End Sub)
        Catch ex As Exception
            LogError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' The EXIF tags whose values can be put into a text watermark.
    ''' </summary>
    Public Sub InitializeExifTags()
        If ExifTags.Count > 0 Then Return
        Dim Tags() As String = {
            "270=Image Description", "271=Camera Make", "272=Camera Model", "274=Orientation",
            "282=X Resolution", "283=Y Resolution", "305=Software", "306=Date Time", "315=Artist",
            "33432=Copyright", "33434=Exposure Time", "33437=F-Number", "34850=Exposure Program",
            "34855=ISO Speed", "36867=Date Taken", "36868=Date Digitized", "37377=Shutter Speed",
            "37378=Aperture", "37380=Exposure Bias", "37381=Max Aperture", "37383=Metering Mode",
            "37384=Light Source", "37385=Flash", "37386=Focal Length", "40962=Pixel Width",
            "40963=Pixel Height", "41986=Exposure Mode", "41987=White Balance",
            "41989=Focal Length in 35mm", "42036=Lens Model"}
        For Each Tag As String In Tags
            Dim Parts() As String = Tag.Split("="c)
            ExifTags(CInt(Parts(0))) = Parts(1)
        Next
    End Sub

    ''' <summary>
    ''' The value of an EXIF tag of the photo as text, "" when the photo lacks it or cannot be
    ''' read. Rational values are reduced, so an exposure reads "1/250".
    ''' </summary>
    Public Function GetEXIFValue(ByVal TagId As Integer, ByVal ImagePath As String) As String
        Try
            Using img As Drawing.Image = Drawing.Image.FromFile(ImagePath)
                If Array.IndexOf(img.PropertyIdList, TagId) = -1 Then Return ""
                Dim Prop As Drawing.Imaging.PropertyItem = img.GetPropertyItem(TagId)
                Dim Values As New List(Of String)
                Select Case Prop.Type
                    Case 2 ' ASCII
                        Return Text.Encoding.ASCII.GetString(Prop.Value).TrimEnd(Chr(0)).Trim
                    Case 3 ' Unsigned short
                        For i As Integer = 0 To Prop.Value.Length - 2 Step 2
                            Values.Add(BitConverter.ToUInt16(Prop.Value, i).ToString)
                        Next
                    Case 4 ' Unsigned long
                        For i As Integer = 0 To Prop.Value.Length - 4 Step 4
                            Values.Add(BitConverter.ToUInt32(Prop.Value, i).ToString)
                        Next
                    Case 5 ' Unsigned rational
                        For i As Integer = 0 To Prop.Value.Length - 8 Step 8
                            Values.Add(New UFraction(BitConverter.ToUInt32(Prop.Value, i), BitConverter.ToUInt32(Prop.Value, i + 4)).ToString)
                        Next
                    Case 10 ' Signed rational
                        For i As Integer = 0 To Prop.Value.Length - 8 Step 8
                            Dim Numer As Integer = BitConverter.ToInt32(Prop.Value, i)
                            Dim Fraction As New UFraction(CUInt(Math.Abs(Numer)), CUInt(Math.Abs(BitConverter.ToInt32(Prop.Value, i + 4))))
                            Values.Add(If(Numer < 0, "-", "") & Fraction.ToString)
                        Next
                    Case Else
                        For Each b As Byte In Prop.Value
                            Values.Add(b.ToString)
                        Next
                End Select
                Return String.Join(" ", Values)
            End Using
        Catch ex As Exception
            Return ""
        End Try
    End Function

    ''' <summary>
    ''' Lets WPF finish the rendering and input that is waiting before the caller goes on.
    ''' </summary>
    Public Sub DoEvents()
        Windows.Threading.Dispatcher.CurrentDispatcher.Invoke(Windows.Threading.DispatcherPriority.Background, New Action(Sub()
                                                                                                                          End Sub))
    End Sub

End Module
