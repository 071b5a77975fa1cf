' Persists the watermark list and the photo effects as an XML settings file and loads them back,
' alongside a few button and menu handlers for the watermark list. SaveSetting walks the list view
' items and writes each item's Watermark tag as a Watermark element, then one Effects element, all
' under a Watermarklist root in a file named SettingsDir plus the setting name plus .ucs.
' LoadSetting reads such a file. It first drops every list item and canvas label that came from
' the same setting name, then rebuilds each watermark through AddWaterMarkItem and applies the
' effects through AddEffects. The element names SaveSetting writes must match the Select Case
' labels in LoadSetting, and the Font and Effects children are read back by position, so their
' write order is part of the file format.
Imports System.IO
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Media
Imports System.Xml
Imports Microsoft.Win32
Imports uMark4.Main
Imports uMark4.BatchProcess

Partial Public Class MainWindow
    Inherits System.Windows.Window

#Region "Settings"

    ''' <summary>
    ''' Writes the current watermark list and PhotoEffect to the named settings file, replacing any
    ''' file already there. An empty or null name writes nothing. The Check argument plays no part
    ''' in what is written.
    ''' </summary>
    Private Sub SaveSetting(ByVal SettingsName As String, ByVal Check As Boolean)
        If Not String.IsNullOrEmpty(SettingsName) Then
            Dim strSettingsFile As String = SettingsDir & SettingsName & ".ucs"
            ' Indented UTF-8 output keeps the file readable by hand; LoadSetting does not depend
            ' on the whitespace.
            Dim xmlSetting = New XmlWriterSettings()
            xmlSetting.Indent = True
            xmlSetting.Encoding = System.Text.Encoding.UTF8

            Dim xmlWriter As XmlWriter
            Try

                xmlWriter = XmlWriter.Create(strSettingsFile, xmlSetting)
                xmlWriter.WriteStartDocument()
                xmlWriter.WriteStartElement("Watermarklist")

                ' Each list view item's Tag holds its Watermark, so the order of the list becomes
                ' the order of Watermark elements, and LoadSetting re-adds them in that same
                ' order.
                For lvIndex As Integer = 0 To lvWatermarks.Items.Count - 1

                    Dim currWatermark = CType(lvWatermarks.Items(lvIndex).tag, Watermark)
                    xmlWriter.WriteStartElement("Watermark")
                    ' The attribute order matters. LoadSetting reads the type through
                    ' Attributes.Item(1), the second attribute, so type must stay after name. The
                    ' name attribute itself is not read back.
                    xmlWriter.WriteAttributeString("name", currWatermark.LabelName)
                    ' Enums are stored as their integer values. LoadSetting converts the numeric
                    ' string straight back with CType, so reordering enum members would change
                    ' what old files mean.
                    xmlWriter.WriteAttributeString("type", CType(currWatermark.Type, Int32))

                    ' Text is written only when it is non-empty. The loader reads ChildNodes(0) of
                    ' each element, and an empty element would have no text node to read.
                    If Not String.IsNullOrEmpty(currWatermark.Text) Then
                        xmlWriter.WriteElementString("Text", currWatermark.Text)
                    End If

                    If currWatermark.Type = WatermarkType.Text Then
                        ' The loader reads these Font children by index: 0 Name, 1 Bold, 2 Italic,
                        ' 3 Underline, 4 Strike, 5 Size, 6 IsRelative. Any new child must go at
                        ' the end. Files with only six children simply leave IsRelative at its
                        ' default.
                        xmlWriter.WriteStartElement("Font")
                        xmlWriter.WriteElementString("Name", currWatermark.FontFamily)
                        ' Boolean and numeric properties go through implicit string conversion, so
                        ' a bold font is stored as True and read back by the implicit conversion
                        ' in the loader.
                        xmlWriter.WriteElementString("Bold", currWatermark.FontBold)
                        xmlWriter.WriteElementString("Italic", currWatermark.FontItalic)
                        xmlWriter.WriteElementString("Underline", currWatermark.FontUnderline)
                        xmlWriter.WriteElementString("Strike", currWatermark.FontStrikethrough)
                        xmlWriter.WriteElementString("Size", currWatermark.FontSize)
                        xmlWriter.WriteElementString("IsRelative", currWatermark.IsRelative)
                        xmlWriter.WriteEndElement()
                        xmlWriter.WriteElementString("TextAlign", CType(currWatermark.TextAlign, Int32))
                    ElseIf currWatermark.Type = WatermarkType.Image Then
                        xmlWriter.WriteElementString("LogoPath", currWatermark.ImagePath)
                        xmlWriter.WriteElementString("IsTransparent", currWatermark.IsTransparent)
                        ' Color.ToString gives the #AARRGGBB form, such as #FF0000FF, which
                        ' ColorConverter.ConvertFromString parses back into the same Color on
                        ' load.
                        xmlWriter.WriteElementString("TransparentColor", currWatermark.TransparentColor.ToString)
                        xmlWriter.WriteElementString("DontEnlargeSmallImage", currWatermark.DontEnlargeSmallImage)
                    ElseIf currWatermark.Type = WatermarkType.Shape Then
                        ' Shape watermarks write ResizeHeight, ResizeWidth, Height and Width here
                        ' and again in the common section below. Both copies hold the same values,
                        ' and the loader assigns in document order, so the later copy is the one
                        ' that sticks.
                        xmlWriter.WriteElementString("ResizeWidthByPercent", currWatermark.ResizeWidthByPercent.ToString)
                        xmlWriter.WriteElementString("ResizeHeightByPercent", currWatermark.ResizeHeightByPercent.ToString)
                        xmlWriter.WriteElementString("ResizeHeight", currWatermark.ResizeHeight)
                        xmlWriter.WriteElementString("ResizeWidth", currWatermark.ResizeWidth)
                        xmlWriter.WriteElementString("Height", currWatermark.Height)
                        xmlWriter.WriteElementString("Width", currWatermark.Width)
                        xmlWriter.WriteElementString("Sides", currWatermark.Sides)
                        xmlWriter.WriteElementString("SolidColor", currWatermark.SolidColor.ToString)
                        xmlWriter.WriteElementString("FirstColor", currWatermark.FirstColor.ToString)
                        xmlWriter.WriteElementString("SecondColor", currWatermark.SecondColor.ToString)
                        xmlWriter.WriteElementString("ShapeType", CType(currWatermark.ShapeType, Int32))
                        xmlWriter.WriteElementString("GradientType", CType(currWatermark.GradientType, Int32))
                        xmlWriter.WriteElementString("IsGradient", currWatermark.IsGradient)
                    End If

                    ' The common section is written for every watermark type. The loader matches
                    ' these elements by name rather than by position, so their order here does not
                    ' matter.
                    xmlWriter.WriteElementString("Shadow", currWatermark.Shadow)
                    xmlWriter.WriteElementString("ShadowColor", currWatermark.ShadowColor.ToString)
                    xmlWriter.WriteElementString("Color", currWatermark.TextColor.ToString)
                    xmlWriter.WriteElementString("ResizeImage", currWatermark.ResizeImage)
                    xmlWriter.WriteElementString("ResizeFormat", CType(currWatermark.ResizeFormat, Int32))
                    xmlWriter.WriteElementString("ResizeHeight", currWatermark.ResizeHeight)
                    xmlWriter.WriteElementString("ResizeWidth", currWatermark.ResizeWidth)
                    xmlWriter.WriteElementString("AspectRatio", currWatermark.AspectRatio)
                    xmlWriter.WriteElementString("ResizeByWidth", currWatermark.ResizeByWidth)
                    xmlWriter.WriteElementString("Width", currWatermark.Width)
                    xmlWriter.WriteElementString("Height", currWatermark.Height)
                    xmlWriter.WriteElementString("Transparency", currWatermark.Transparency)
                    xmlWriter.WriteElementString("Rotation", currWatermark.Rotation)
                    xmlWriter.WriteElementString("Position", CType(currWatermark.Position, Int32))
                    xmlWriter.WriteElementString("PaddingTop", currWatermark.PaddingTop)
                    xmlWriter.WriteElementString("PaddingBottom", currWatermark.PaddingBottom)
                    xmlWriter.WriteElementString("PaddingLeft", currWatermark.PaddingLeft)
                    xmlWriter.WriteElementString("PaddingRight", currWatermark.PaddingRight)
                    xmlWriter.WriteElementString("CustomPositionLeft", currWatermark.CustomPositionLeft)
                    xmlWriter.WriteElementString("CustomPositionTop", currWatermark.CustomPositionTop)
                    xmlWriter.WriteElementString("HTiling", currWatermark.HorizontalTiling)
                    xmlWriter.WriteElementString("HSpacing", currWatermark.HorizontalSpacing)
                    xmlWriter.WriteElementString("VTiling", currWatermark.VerticalTiling)
                    xmlWriter.WriteElementString("VSpacing", currWatermark.VerticalSpacing)
                    xmlWriter.WriteElementString("IsEnabled", currWatermark.IsEnabled)

                    ' Closes this Watermark element, so the next item's element becomes a sibling
                    ' under the Watermarklist root.
                    xmlWriter.WriteEndElement()
                Next
                ' Effects is written inside Watermarklist, after the last Watermark. LoadSetting
                ' treats any child that is not named Watermark as this element.
                xmlWriter.WriteStartElement("Effects")
                ' LoadSetting expects Border as the first child of Effects and Shadow as the
                ' second, so these two blocks must keep this order.
                xmlWriter.WriteStartElement("Border")
                ' Only RightBorderColor is stored, as the single BorderColor value, and the loader
                ' assigns it back to RightBorderColor.
                xmlWriter.WriteElementString("BorderColor", PhotoEffect.RightBorderColor.ToString)
                xmlWriter.WriteElementString("TopBorderThickness", PhotoEffect.TopBorderThickness)
                xmlWriter.WriteElementString("BottomBorderThickness", PhotoEffect.BottomBorderThickness)
                xmlWriter.WriteElementString("LeftBorderThickness", PhotoEffect.LeftBorderThickness)
                xmlWriter.WriteElementString("RightBorderThickness", PhotoEffect.RightBorderThickness)
                xmlWriter.WriteElementString("ApplyWatermarkOnBorder", PhotoEffect.ApplyWatermarkOnBorder)
                xmlWriter.WriteEndElement()
                xmlWriter.WriteStartElement("Shadow")
                xmlWriter.WriteElementString("ShadowColor", PhotoEffect.ShadowColor.ToString)
                xmlWriter.WriteElementString("ShadowDirection", PhotoEffect.ShadowDirection)
                xmlWriter.WriteElementString("ShadowSize", PhotoEffect.ShadowSize)
                xmlWriter.WriteElementString("ShadowSpread", PhotoEffect.ShadowSpread)
                xmlWriter.WriteElementString("EnableShadow", PhotoEffect.EnableShadow)
                xmlWriter.WriteEndElement()
                ' The first call closes Effects, the second closes the Watermarklist root.
                xmlWriter.WriteEndElement()
                xmlWriter.WriteEndElement()
                xmlWriter.WriteEndDocument()
                xmlWriter.Close()
            Catch ex As Exception
                MsgBox(General.Phrases("193") & Environment.NewLine & General.Phrases("192"), MsgBoxStyle.Exclamation)
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Routes to the same MoveDown routine as btnMoveDown.
    ''' </summary>
    Private Sub MenuItem8_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles MenuItem8.Click
        MoveDown()
    End Sub

    Private Sub btnMoveUp_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles btnMoveUp.Click
        MoveUp()
    End Sub

    Private Sub btnMoveDown_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles btnMoveDown.Click
        MoveDown()
    End Sub

    Private Sub btnDelete_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles btnDelete.Click
        ' Deleting is not done here. The button only opens the mnuRemoveWatermark context menu
        ' above itself, and the choice is made from that menu.
        mnuRemoveWatermark.PlacementTarget = btnDelete
        mnuRemoveWatermark.Placement = Controls.Primitives.PlacementMode.Top
        mnuRemoveWatermark.IsOpen = True
    End Sub

    ''' <summary>
    ''' Two menu items share this handler. In Free mode it only shows the pro-feature notice.
    ''' </summary>
    Private Sub mniAddSavedWatermark_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles mniAddSaveWateMarks.Click, mniAddSavedWatermark.Click

        If Not Mode = "Free" Then
            Dim LoadWindow As New LoadSettings
            ' ShowDialog returns a nullable Boolean. Only an explicit True, meaning the dialog was
            ' accepted, loads the chosen setting; False or Nothing does nothing.
            If LoadWindow.ShowDialog Then
                Dim SettingsName As String = LoadWindow.Setting
                LoadSetting(SettingsName)
            End If
        Else
            ProFeatureLimitation(General.Phrases("197"))
        End If
    End Sub

    ''' <summary>
    ''' Loads the named settings file into the list and canvas. Watermarks from an earlier load of
    ''' the same name are replaced, not duplicated. For example, loading a two-watermark set twice
    ''' leaves two items, not four.
    ''' </summary>
    Private Sub LoadSetting(ByVal Setting As String)

        ' Saving later offers to write back into the one set that was loaded.
        If Not LoadedSettings.Contains(Setting) Then LoadedSettings.Add(Setting)
        ' Loading a saved set always leaves SaveLastWatermark False.
        If SaveLastWatermark Then
            SaveLastWatermark = False
        End If

        ' Matching items are collected first and removed in a second loop. Removing them inside
        ' the index loop would shift later items down, so some would be skipped, and the loop
        ' would run past the shrinking Count.
        Dim CurrWatermarkItems As New List(Of ListViewItem)
        For watermakIndex As Integer = 0 To lvWatermarks.Items.Count - 1
            Dim currWatermark = CType(lvWatermarks.Items(watermakIndex), ListViewItem)

            If CType(currWatermark.Tag, Watermark).SettingName = Setting Then
                CurrWatermarkItems.Add(currWatermark)
                ' Each watermark also has a label on CanvasPreview, found by its LabelName, which
                ' has to go together with its list item.
                CanvasPreview.Children.Remove(FindLabel(CType(currWatermark.Tag, Watermark).LabelName))

            End If
        Next

        For i As Integer = 0 To CurrWatermarkItems.Count - 1
            lvWatermarks.Items.Remove(CurrWatermarkItems(i))
        Next

        Dim strSettingsFile As String = SettingsDir & Setting & ".ucs"
        Dim docSetting As XmlDocument = New XmlDocument()
        ' With no resolver, Load does not fetch external resources such as DTDs or entities that
        ' the file might point to.
        docSetting.XmlResolver = Nothing
        docSetting.Load(strSettingsFile)
        'Loop throug list of watermarks

        Dim nodesList As XmlNode = docSetting.SelectSingleNode("Watermarklist")
        ' The root's children are the Watermark elements followed by a single Effects element, in
        ' the order SaveSetting wrote them.
        Dim Watermarks As XmlNodeList = nodesList.ChildNodes
        For Each node As XmlNode In Watermarks
            Dim currNode As XmlNode
            Dim ListOfChildren As XmlNodeList
            If node.Name = "Watermark" Then

                'Create watermark
                Dim watermarkTypeValue As String = node.Attributes.Item(1).Value
                ' The type attribute holds the enum's integer as text, and CType turns it back
                ' into a WatermarkType before the Watermark is built.
                Dim NewWatermark As New Watermark(CType(watermarkTypeValue, WatermarkType))

                ' Tagging each new watermark with its setting name lets a later load of the same
                ' setting find and replace it.
                NewWatermark.SettingName = Setting
                For childnodeindex As Integer = 0 To node.ChildNodes.Count - 1

                    ' Each childnode is a named element whose text is its first child node, so
                    ' ChildNodes(0).Value is the stored string.
                    Dim childnode = CType(node.ChildNodes(childnodeindex), XmlElement)

                    Select Case childnode.Name
                        Case "Text"
                            NewWatermark.Text = childnode.ChildNodes(0).Value
                        Case "Font"
                            ' Font values are taken by position, not by name, which matches the
                            ' fixed order SaveSetting writes.
                            NewWatermark.FontFamily = childnode.ChildNodes(0).ChildNodes(0).Value
                            NewWatermark.FontBold = childnode.ChildNodes(1).ChildNodes(0).Value
                            NewWatermark.FontItalic = childnode.ChildNodes(2).ChildNodes(0).Value
                            NewWatermark.FontUnderline = childnode.ChildNodes(3).ChildNodes(0).Value
                            NewWatermark.FontStrikethrough = childnode.ChildNodes(4).ChildNodes(0).Value
                            NewWatermark.FontSize = childnode.ChildNodes(5).ChildNodes(0).Value
                            ' Older files have only six Font children, so IsRelative is read only
                            ' when a seventh child exists.
                            If childnode.ChildNodes.Count = 7 Then 'for compatibility with old versions
                                NewWatermark.IsRelative = childnode.ChildNodes(6).ChildNodes(0).Value
                            End If

                        Case "Shadow"
                            NewWatermark.Shadow = childnode.ChildNodes(0).Value
                        Case "TextAlign"
                            NewWatermark.TextAlign = CType(childnode.ChildNodes(0).Value, TextAlignment)
                        Case "ShadowColor"
                            NewWatermark.ShadowColor = CType(ColorConverter.ConvertFromString(childnode.ChildNodes(0).Value), Color)
                        Case "Color"
                            NewWatermark.TextColor = CType(ColorConverter.ConvertFromString(childnode.ChildNodes(0).Value), Color)
                        Case "Transparency"
                            NewWatermark.Transparency = childnode.ChildNodes(0).Value
                        Case "Rotation"
                            NewWatermark.Rotation = childnode.ChildNodes(0).Value
                        Case "Position"
                            NewWatermark.Position = CType(childnode.ChildNodes(0).Value, WatermarkPosition)
                        Case "PaddingTop"
                            NewWatermark.PaddingTop = childnode.ChildNodes(0).Value
                        Case "PaddingBottom"
                            NewWatermark.PaddingBottom = childnode.ChildNodes(0).Value
                        Case "PaddingLeft"
                            NewWatermark.PaddingLeft = childnode.ChildNodes(0).Value
                        Case "PaddingRight"
                            NewWatermark.PaddingRight = childnode.ChildNodes(0).Value
                        Case "CustomPositionLeft"
                            NewWatermark.CustomPositionLeft = childnode.ChildNodes(0).Value
                        Case "CustomPositionTop"
                            NewWatermark.CustomPositionTop = childnode.ChildNodes(0).Value
                        Case "HTiling"
                            NewWatermark.HorizontalTiling = childnode.ChildNodes(0).Value
                        Case "HSpacing"
                            NewWatermark.HorizontalSpacing = childnode.ChildNodes(0).Value
                        Case "VTiling"
                            NewWatermark.VerticalTiling = childnode.ChildNodes(0).Value
                        Case "VSpacing"
                            NewWatermark.VerticalSpacing = childnode.ChildNodes(0).Value
                        Case "LogoPath"
                            NewWatermark.ImagePath = childnode.ChildNodes(0).Value
                        Case "IsTransparent"
                            NewWatermark.IsTransparent = childnode.ChildNodes(0).Value
                        Case "TransparentColor"
                            NewWatermark.TransparentColor = CType(ColorConverter.ConvertFromString(childnode.ChildNodes(0).Value), Color)
                        Case "ResizeWidthByPercent"

                            ' Convert.ToBoolean accepts the True and False text that SaveSetting
                            ' writes for Boolean values.
                            NewWatermark.ResizeWidthByPercent = Convert.ToBoolean(childnode.ChildNodes(0).Value)
                        Case "ResizeHeightByPercent"

                            NewWatermark.ResizeHeightByPercent = Convert.ToBoolean(childnode.ChildNodes(0).Value)
                        ' For Shape watermarks, Height, Width, ResizeHeight and ResizeWidth appear
                        ' twice in the file. Each occurrence is assigned in turn, and since both
                        ' hold the same value the result is unchanged.
                        Case "Height"

                            NewWatermark.Height = childnode.ChildNodes(0).Value
                        Case "Width"

                            NewWatermark.Width = childnode.ChildNodes(0).Value
                        Case "Sides"

                            NewWatermark.Sides = childnode.ChildNodes(0).Value
                        Case "ShapeType"

                            NewWatermark.ShapeType = CType(childnode.ChildNodes(0).Value, WatermarkShapeType)
                        Case "GradientType"
                            NewWatermark.GradientType = CType(childnode.ChildNodes(0).Value, WatermarkFill)
                        Case "IsGradient"

                            NewWatermark.IsGradient = CType(childnode.ChildNodes(0).Value, Boolean)
                        Case "ResizeByWidth"
                            NewWatermark.ResizeByWidth = CType(childnode.ChildNodes(0).Value, Boolean)
                        Case "ResizeImage"
                            NewWatermark.ResizeImage = CType(childnode.ChildNodes(0).Value, Boolean)
                        Case "ResizeFormat"
                            NewWatermark.ResizeFormat = CType(childnode.ChildNodes(0).Value, ResizeType)
                        Case "ResizeHeight"
                            NewWatermark.ResizeHeight = childnode.ChildNodes(0).Value
                        Case "ResizeWidth"
                            NewWatermark.ResizeWidth = childnode.ChildNodes(0).Value
                        Case "AspectRatio"
                            NewWatermark.AspectRatio = CType(childnode.ChildNodes(0).Value, Boolean)
                        Case "DontEnlargeSmallImage"
                            NewWatermark.DontEnlargeSmallImage = CType(childnode.ChildNodes(0).Value, Boolean)
                        Case "SolidColor"
                            NewWatermark.SolidColor = CType(ColorConverter.ConvertFromString(childnode.ChildNodes(0).Value), Color)
                        Case "FirstColor"
                            NewWatermark.FirstColor = CType(ColorConverter.ConvertFromString(childnode.ChildNodes(0).Value), Color)
                        Case "SecondColor"
                            NewWatermark.SecondColor = CType(ColorConverter.ConvertFromString(childnode.ChildNodes(0).Value), Color)
                        Case "IsEnabled"
                            NewWatermark.IsEnabled = CType(childnode.ChildNodes(0).Value, Boolean)

                    End Select
                Next

                ' AddWaterMarkItem receives the fully populated watermark. Elements with no
                ' matching case are ignored, so the Watermark's defaults remain for them.
                AddWaterMarkItem(NewWatermark)

            Else
                ' Any child of the root not named Watermark is handled as the Effects element. Its
                ' first child is Border and its second is Shadow, matching SaveSetting's write
                ' order.
                currNode = node
                ListOfChildren = node.ChildNodes

                For i As Integer = 0 To ListOfChildren(0).ChildNodes.Count - 1

                    Dim childnode = CType(ListOfChildren(0).ChildNodes(i), XmlElement)

                    Select Case childnode.Name
                        Case "BorderColor"
                            ' The single stored border color is restored into RightBorderColor,
                            ' the same property SaveSetting read it from.
                            PhotoEffect.RightBorderColor = CType(ColorConverter.ConvertFromString(childnode.ChildNodes(0).Value), Color)
                        Case "TopBorderThickness"
                            PhotoEffect.TopBorderThickness = childnode.ChildNodes(0).Value
                        Case "BottomBorderThickness"

                            PhotoEffect.BottomBorderThickness = childnode.ChildNodes(0).Value

                        Case "LeftBorderThickness"

                            PhotoEffect.LeftBorderThickness = childnode.ChildNodes(0).Value

                        Case "RightBorderThickness"

                            PhotoEffect.RightBorderThickness = childnode.ChildNodes(0).Value

                        Case "ApplyWatermarkOnBorder"
                            PhotoEffect.ApplyWatermarkOnBorder = childnode.ChildNodes(0).Value
                    End Select
                Next

                ' The second Effects child supplies the drop-shadow settings for PhotoEffect.
                For i As Integer = 0 To ListOfChildren(1).ChildNodes.Count - 1
                    Dim childnode = CType(ListOfChildren(1).ChildNodes(i), XmlElement)

                    Select Case childnode.Name
                        Case "ShadowColor"
                            PhotoEffect.ShadowColor = CType(ColorConverter.ConvertFromString(childnode.ChildNodes(0).Value), Color)
                        Case "ShadowDirection"
                            PhotoEffect.ShadowDirection = childnode.ChildNodes(0).Value
                        Case "ShadowSize"

                            PhotoEffect.ShadowSize = childnode.ChildNodes(0).Value

                        Case "ShadowSpread"
                            PhotoEffect.ShadowSpread = childnode.ChildNodes(0).Value
                        Case "EnableShadow"
                            PhotoEffect.EnableShadow = Convert.ToBoolean(childnode.ChildNodes(0).Value)
                    End Select

                Next

                ' The shared PhotoEffect is updated field by field above and only then passed to
                ' AddEffects, so the effects take hold after both Border and Shadow have been
                ' read.
                AddEffects(PhotoEffect, True)
            End If
        Next

    End Sub

#End Region

End Class
