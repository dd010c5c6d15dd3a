' Converts badge layouts in both directions between a sectioned key=value text file and an
' indented JSON document describing front and back canvas objects. IniToJson reads the text file
' through INIFile, scales every size and position by 9.6/254, turns colour integers into rgb
' strings, embeds image files as base64 data URIs and serializes a Badge. JsonToIni reverses this,
' calling ParseSideObjects once per side to append numbered object sections and writing decoded
' images back into the image folder. ParseJsonColor and BuildColorString are inverse colour
' mappings, and IsInImageFolder gates every image read or write on the image folder. An exception
' that reaches either converter ends it before its output file is written, and is only printed to
' the console.
Imports System.Drawing
Imports System.Drawing.Imaging
Imports System.Text
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq

''' <summary>
''' Holds the two public conversion entry points and their private helpers; the helpers keep no
''' shared state, so each call to IniToJson or JsonToIni is independent.
''' </summary>
Module BadgeConverter

    ''' <summary>
    ''' Convert .ini badge file to working json export file
    ''' </summary>
    ''' <param name="badgeSourcePath">source ini file location</param>
    ''' <param name="badgeSavePath">target file path to save json</param>
    ''' <param name="imagePath">source file folder for images</param>
    Public Sub IniToJson(badgeSourcePath As String, badgeSavePath As String, imagePath As String)
        ' All work runs inside one Try, so a missing required key (Height on an object section, or
        ' Caption on a text section) or an unparsable number stops the whole conversion and
        ' nothing is written to badgeSavePath.
        Try
            Dim iniBadge As New INIFile(badgeSourcePath)
            Dim outputBadge As New Badge()

            ' counters for unnamed objects
            Dim imageCount = 0
            ' Each counter rises once per object of its type, named or not, so a default name such
            ' as "Square (2)" gives that object's position among the shapes read so far, counting
            ' from zero.
            Dim textCount = 0
            Dim squareCount = 0

            ' Sections arrive in file order, including the unnamed leading section INIFile always
            ' adds, which the empty-name test below skips; sections that are neither "Badge" nor
            ' carry a Type key are ignored.
            For Each section In iniBadge.Sections					' loop through sections trying to find object groups
                If section.SectionName.Equals("Badge") Then     ' handle badge "super" group to get badge info
                    ' Only the value "0" means portrait; any other value, including an empty one,
                    ' gives "Landscape". A Badge section without an Orientation key throws and
                    ' ends the conversion.
                    Dim orientation = If(section.Entries("Orientation").Equals("0"), "Portrait", "Landscape")
                    outputBadge.FrontSide.Orientation = orientation
                    outputBadge.BackSide.Orientation = orientation

                    ' Sizes are multiplied by 9.6/254 and rounded to two places: Height=8560 gives
                    ' 8560 × 9.6 / 254 = 323.527… → 323.53, and JsonToIni's inverse 323.53 × 254 /
                    ' 9.6 = 8560.06 rounds back to 8560.
                    Dim height = Math.Round(Convert.ToDouble(section.Entries("Height")) * 9.6 / 254, 2)
                    Dim width = Math.Round(Convert.ToDouble(section.Entries("Width")) * 9.6 / 254, 2)

                    ' Print offsets are optional and default to 0; they are stored only on the
                    ' front side because Side has no offset properties.
                    Dim offsetX = If(section.Entries.ContainsKey("PrintOffsetX"), Math.Round(Convert.ToDouble(section.Entries("PrintOffsetX")) * 9.6 / 254, 2), 0)
                    Dim offsetY = If(section.Entries.ContainsKey("PrintOffsetY"), Math.Round(Convert.ToDouble(section.Entries("PrintOffsetY")) * 9.6 / 254, 2), 0)

                    ' An encoding value of "(None)" in any letter case becomes Nothing, and
                    ' FrontSide's NullValueHandling.Ignore then leaves that mag key out of the
                    ' JSON entirely.
                    Dim mag1 = If(section.Entries.ContainsKey("Encode1") AndAlso Not section.Entries("Encode1").Equals("(None)", StringComparison.InvariantCultureIgnoreCase),
                        section.Entries("Encode1"), Nothing)
                    Dim mag2 = If(section.Entries.ContainsKey("Encode2") AndAlso Not section.Entries("Encode2").Equals("(None)", StringComparison.InvariantCultureIgnoreCase),
                        section.Entries("Encode2"), Nothing)
                    Dim mag3 = If(section.Entries.ContainsKey("Encode3") AndAlso Not section.Entries("Encode3").Equals("(None)", StringComparison.InvariantCultureIgnoreCase),
                        section.Entries("Encode3"), Nothing)

                    ' assign badge level attributes to front and back
                    outputBadge.FrontSide.Height = height
                    outputBadge.FrontSide.RealHeight = height
                    outputBadge.BackSide.Height = height
                    outputBadge.BackSide.RealHeight = height

                    outputBadge.FrontSide.Width = width
                    outputBadge.FrontSide.RealWidth = width
                    outputBadge.BackSide.Width = width
                    outputBadge.BackSide.RealWidth = width

                    outputBadge.FrontSide.OffsetX = offsetX
                    outputBadge.FrontSide.OffsetY = offsetY
                    outputBadge.FrontSide.Magstripe1 = mag1
                    outputBadge.FrontSide.Magstripe2 = mag2
                    outputBadge.FrontSide.Magstripe3 = mag3
                ElseIf Not String.IsNullOrEmpty(section.SectionName) And section.Entries.ContainsKey("Type") Then
                    ' Only names starting with "S1" go to the front; every other object section,
                    ' whatever its prefix, goes to the back, which matches the S1 and S2 headers
                    ' ParseSideObjects writes.
                    Dim curSide = If(section.SectionName.StartsWith("S1"), outputBadge.FrontSide, outputBadge.BackSide) ' set output side S1 = Front S2 = Back
                    Dim tagName = If(section.Entries.ContainsKey("Tag"), section.Entries("Tag"), Nothing)

                    ' Height, Width, Left and Top are mandatory for every object and use the same
                    ' 9.6/254 scaling as the badge size.
                    Dim height = Math.Round(Convert.ToDouble(section.Entries("Height")) * 9.6 / 254, 2)
                    Dim width = Math.Round(Convert.ToDouble(section.Entries("Width")) * 9.6 / 254, 2)
                    Dim left = Math.Round(Convert.ToDouble(section.Entries("Left")) * 9.6 / 254, 2)
                    Dim top = Math.Round(Convert.ToDouble(section.Entries("Top")) * 9.6 / 254, 2)

                    ' -1 marks a missing colour, which BuildColorString turns into white; a
                    ' present value such as ForeColor=255 becomes rgb(255,0,0) because its lowest
                    ' byte is read as red.
                    Dim foreColor = If(section.Entries.ContainsKey("ForeColor"), Integer.Parse(section.Entries("ForeColor")), -1)
                    Dim backColor = If(section.Entries.ContainsKey("BackColor"), Integer.Parse(section.Entries("BackColor")), -1)

                    Dim dataLink = If(section.Entries.ContainsKey("DataLink"), section.Entries("DataLink"), String.Empty)

                    ' Backstyle is later passed to BuildColorString as the opacity of text
                    ' backgrounds: 0, also the default when the key is missing, yields a fully
                    ' transparent rgba colour, and any other value a solid rgb colour.
                    Dim backstyle = If(section.Entries.ContainsKey("Backstyle"), Integer.Parse(section.Entries("Backstyle")), 0)
                    Dim tooltipText = If(section.Entries.ContainsKey("ToolTipText"), section.Entries("ToolTipText"), String.Empty)

                    ' Rotation is read as whole degrees; only the text branch maps 0, 90, 180 and
                    ' 270 to origins.
                    Dim rotation = If(section.Entries.ContainsKey("Rotation"), Integer.Parse(section.Entries("Rotation")), 0)

                    Select Case section.Entries("Type")
                        Case "Shape"
                            Dim newRect As New CanavsRect()
                            newRect.Width = width
                            newRect.Height = height
                            newRect.Left = left
                            newRect.Top = top
                            ' A Tag value wins over the counter-based default name.
                            newRect.Name = If(String.IsNullOrEmpty(tagName), $"Square ({squareCount})", tagName)
                            newRect.Opacity = 1
                            newRect.Angle = rotation

                            ' Shapes get a fixed opacity of 1, so their fill is always a solid rgb
                            ' string, and the same string is copied to BackgroundColor.
                            newRect.Fill = BuildColorString(backColor, newRect.Opacity)
                            newRect.BackgroundColor = newRect.Fill
                            curSide.Objects.Add(newRect)
                            squareCount += 1
                        Case "Image"
                            Dim newImage As New CanvasImage()
                            newImage.Left = left
                            newImage.Top = top
                            newImage.Name = If(String.IsNullOrEmpty(tagName), $"image ({imageCount})", tagName)
                            newImage.Opacity = 1
                            newImage.Fill = BuildColorString(foreColor, newImage.Opacity)
                            ' The ToolTipText value serves as the image id and as the file name
                            ' under imagePath; JsonToIni writes the id back as ToolTipText and
                            ' uses it to locate the file.
                            newImage.Id = tooltipText
                            newImage.DataLink = dataLink
                            newImage.Angle = rotation

                            ' tooltipText defaults to String.Empty, so an empty value makes the
                            ' source the folder path itself, which fails File.Exists; "Database
                            ' Image" in any case falls back to Default.jpg. imagePath is joined by
                            ' plain concatenation, so it must end with a directory separator for
                            ' the file to sit inside the folder.
                            Dim source = If(tooltipText IsNot Nothing AndAlso Not tooltipText.Equals("Database Image", StringComparison.InvariantCultureIgnoreCase),
                                imagePath + tooltipText, imagePath + "Default.jpg")

                            ' When the file lies outside the image folder or is absent, the image
                            ' object is still added, but without Src, scale factors or pixel size.
                            If (IsInImageFolder(imagePath, source) AndAlso IO.File.Exists(source)) Then
                                Dim imageFromFile = Bitmap.FromFile(source)

                                Using ms = New IO.MemoryStream()
                                    ' Re-saving in the image's RawFormat keeps its original
                                    ' encoding, so the embedded bytes match the MIME type found
                                    ' below.
                                    imageFromFile.Save(ms, imageFromFile.RawFormat)

                                    Dim imageData As Byte() = ms.ToArray()
                                    Dim mimeType = "image/unknown"
                                    ' The decoder whose FormatID equals the image's RawFormat GUID
                                    ' supplies the MIME type, for instance image/png for a PNG
                                    ' file; if none matches, the data URI says image/unknown.
                                    Dim codecs = ImageCodecInfo.GetImageDecoders()
                                    For Each codec In codecs
                                        If codec.FormatID = imageFromFile.RawFormat.Guid Then
                                            mimeType = codec.MimeType
                                        End If
                                    Next
                                    ' <data:image/{format};base64,{base64-data}>
                                    Dim newSrc = "data:" + mimeType + ";base64," + Convert.ToBase64String(imageData)
                                    newImage.Src = newSrc
                                    ' The canvas keeps the bitmap's natural pixel size and fits it
                                    ' to the section's frame through scale factors: a 100 × 50
                                    ' frame over a 400 × 200 bitmap gives ScaleX 0.25 and ScaleY
                                    ' 0.25.
                                    newImage.ScaleY = Math.Round(height / imageFromFile.Height, 2)
                                    newImage.ScaleX = Math.Round(width / imageFromFile.Width, 2)
                                    newImage.Width = imageFromFile.Width
                                    newImage.Height = imageFromFile.Height
                                End Using
                            End If

                            curSide.Objects.Add(newImage)
                            imageCount += 1
                        Case "Text"
                            Dim newText As New CanvasTextbox()

                            ' Alignment 0, 1 and 2 map to left, right and center; any other number
                            ' leaves TextAlign as CanvasTextbox sets it.
                            Dim alignment = If(section.Entries.ContainsKey("Alignment"), Convert.ToInt32(section.Entries("Alignment")), 0)
                            Select Case alignment
                                Case 0
                                    newText.TextAlign = "left"
                                Case 1
                                    newText.TextAlign = "right"
                                Case 2
                                    newText.TextAlign = "center"
                            End Select

                            Dim fontName = section.Entries("Fontname")
                            Dim fontSize = Convert.ToDouble(section.Entries("FontSize"))
                            ' Bold is recognized only from the value "1" and underline only from
                            ' "true" in any case; every other value means off. Both keys, like
                            ' Fontname, FontSize and Caption, must be present or the conversion
                            ' stops.
                            Dim fontBold = section.Entries("FontBold").Equals("1", StringComparison.InvariantCultureIgnoreCase)
                            Dim fontUnderline = section.Entries("FontUnderline").Equals("true", StringComparison.InvariantCultureIgnoreCase)

                            Dim caption = section.Entries("Caption")

                            ' The text colour is always opaque, while the background uses
                            ' Backstyle as its opacity, so Backstyle=0 gives a transparent rgba
                            ' background that JsonToIni later turns back into BackStyle=0.
                            newText.Fill = BuildColorString(foreColor, 1)
                            newText.BackgroundColor = BuildColorString(backColor, CInt(backstyle))
                            newText.Opacity = 1
                            newText.StrokeWidth = 1
                            newText.Width = width
                            newText.Height = height
                            newText.Left = left
                            newText.Top = top
                            newText.CenteredRotation = True

                            ' Each quarter-turn angle picks a different anchoring corner; any
                            ' other angle leaves OriginX and OriginY as CanvasTextbox sets them.
                            Select Case rotation
                                Case 0
                                    newText.OriginX = "left"
                                    newText.OriginY = "top"
                                Case 90
                                    newText.OriginX = "left"
                                    newText.OriginY = "bottom"
                                Case 180
                                    newText.OriginX = "right"
                                    newText.OriginY = "bottom"
                                Case 270
                                    newText.OriginX = "right"
                                    newText.OriginY = "top"
                            End Select

                            newText.Name = If(String.IsNullOrEmpty(tagName), $"Textbox ({textCount})", tagName)
                            ' A text section without a BarCode key gets "0".
                            newText.Barcode = If(section.Entries.ContainsKey("BarCode"), section.Entries("BarCode"), "0")
                            ' Data-bound text shows its caption in angle brackets, so Caption=Name
                            ' with a DataLink gives "<Name>"; unbound text keeps the caption
                            ' unchanged.
                            newText.Text = If(String.IsNullOrEmpty(dataLink), caption, $"<{caption}>")
                            newText.FontFamily = fontName
                            newText.FontWeight = If(fontBold, "Bold", "Normal")
                            newText.Underline = fontUnderline
                            newText.FontSize = fontSize
                            newText.DataLink = dataLink
                            newText.Angle = rotation

                            curSide.Objects.Add(newText)
                            textCount += 1
                    End Select
                End If
            Next

            ' Json.NET writes the Friend members because they carry JsonProperty attributes,
            ' producing the "front" and "back" objects with the keys JsonToIni reads.
            Dim output = JsonConvert.SerializeObject(outputBadge, Formatting.Indented)
            IO.File.WriteAllText(badgeSavePath, output)
        Catch ex As Exception
            Console.WriteLine("Error : {0}", ex.Message)
            Console.WriteLine("Stack : {0}", ex.StackTrace)
        End Try
    End Sub

    ''' <summary>
    ''' Convert .Json badge file to .ini file
    ''' we check to see if any images are present in the source folder, if there are we assume that we have already
    ''' exported the .iis for a image only badge
    ''' </summary>
    ''' <param name="badgeSourcePath">url to badge json</param>
    ''' <param name="badgeSavePath">target url for the exported .ini file</param>
    ''' <param name="imagePath">images located in the same url as the json, these images will be encoded to assigned to their objects</param>
    Public Sub JsonToIni(badgeSourcePath As String, badgeSavePath As String, imagePath As String)
        ' An exception here ends the conversion before the file is written, but failures inside
        ' ParseSideObjects are caught there and do not reach this handler.
        Try
            Dim outputBadge = JObject.Parse(IO.File.ReadAllText(badgeSourcePath))
            Dim outputBuilder As New StringBuilder()

            ' Only the front side supplies orientation and size; the back side's values are never
            ' read. realWidth and realHeight are scaled by 254/9.6 and rounded to whole numbers,
            ' the inverse of IniToJson's scaling.
            Dim orientation = outputBadge("front")("orientation").ToString().ToLower()
            Dim realWidth = Math.Round(Convert.ToDouble(outputBadge("front")("realWidth")) * 254 / 9.6)
            Dim realHeight = Math.Round(Convert.ToDouble(outputBadge("front")("realHeight")) * 254 / 9.6)

            outputBuilder.AppendLine("[Badge]")
            outputBuilder.AppendLine("Max_Objects1=255")
            outputBuilder.AppendLine("Sides=2")
            ' The lower-cased orientation "portrait" becomes 0 and anything else 1, matching
            ' IniToJson's rule that only "0" means portrait.
            outputBuilder.AppendLine($"Orientation={If(String.Equals(orientation, "portrait"), 0, 1)}")
            outputBuilder.AppendLine($"Height={realHeight}")
            outputBuilder.AppendLine($"Width={realWidth}")
            ' The print offsets are always written as 1, whatever offsetX and offsetY the JSON
            ' holds.
            outputBuilder.AppendLine($"PrintOffsetX={1}")
            outputBuilder.AppendLine($"PrintOffsetY={1}")
            outputBuilder.AppendLine()

            ' Each side's objects are appended in array order with side numbers 1 and 2, giving
            ' the S1 and S2 prefixes that IniToJson maps back to front and back.
            Dim frontObjects As JArray = outputBadge("front")("objects")
            ParseSideObjects(outputBuilder, frontObjects, imagePath, 1)
            Dim backObjects As JArray = outputBadge("back")("objects")
            ParseSideObjects(outputBuilder, backObjects, imagePath, 2)

            IO.File.WriteAllText(badgeSavePath, outputBuilder.ToString)
        Catch ex As Exception
            Console.WriteLine("Error : {0}", ex.Message)
            Console.WriteLine("Stack : {0}", ex.StackTrace)
        End Try
    End Sub

    ''' <summary>
    ''' Appends one [S{side}Object{n}] section per JSON object to the shared builder, numbering from
    ''' 0 on each side. The loop sits inside the Try, so the first failing object ends the side: its
    ''' header and any keys already appended stay in the builder, earlier objects stay complete, and
    ''' the caller still writes the file.
    ''' </summary>
    Public Sub ParseSideObjects(sb As StringBuilder, objects As JArray, imagePath As String, side As Integer)
        Try
            Dim curObject = 0
            For Each curobj As JObject In objects
                ' objHeight is taken from the JSON width and objWidth from the height, and they
                ' are written as Width and Height respectively, so each dimension lands under its
                ' own key. Rounding with no digits gives whole numbers, with halves going to the
                ' even neighbour.
                Dim objHeight = Math.Round(Convert.ToDouble(curobj("width")) * 254 / 9.6)
                Dim objWidth = Math.Round(Convert.ToDouble(curobj("height")) * 254 / 9.6)
                Dim objType = Convert.ToString(curobj("type")).ToLower()
                Dim left = Math.Round(Convert.ToDouble(curobj("left")) * 254 / 9.6)
                Dim top = Math.Round(Convert.ToDouble(curobj("top")) * 254 / 9.6)
                Dim fill = Convert.ToString(curobj("fill"))
                Dim backgroundColor = Convert.ToString(curobj("backgroundColor"))
                Dim tagName = Convert.ToString(curobj("name"))

                ' Both colours are parsed before the type is checked, so an unparsable fill or
                ' background colour ends the side even for object types that do not write it.
                Dim foreColor = ParseJsonColor(fill)
                Dim backColor = ParseJsonColor(backgroundColor)

                ' The header and the trailing blank line are written for every object, so an
                ' unrecognized type still produces an empty numbered section, which IniToJson
                ' skips because it has no Type key.
                sb.AppendLine($"[S{side}Object{curObject}]")

                Select Case objType
                    Case "rect"
                        sb.AppendLine($"Width={objHeight}")
                        sb.AppendLine($"Height={objWidth}")
                        sb.AppendLine($"Left={left}")
                        sb.AppendLine($"Top={top}")
                        sb.AppendLine($"BackColor={backColor}")
                        sb.AppendLine($"ForeColor={foreColor}")
                        sb.AppendLine("BorderStyle=0")
                        ' The object's name goes out as ToolTipText, and Rotation is always
                        ' written as 0 whatever the object's angle.
                        sb.AppendLine($"ToolTipText={curobj("name").ToString}")
                        sb.AppendLine("Rotation=0")
                        sb.AppendLine("Type=Shape")
                    Case "textbox"
                        Dim bold = curobj("fontWeight").ToString().ToLower().Equals("bold")
                        Dim underline = Convert.ToBoolean(curobj("underline"))
                        Dim datalink = Convert.ToString(curobj("dataLink"))

                        Dim alignment = 0
                        ' Alignment names map back to the numbers IniToJson reads; an unknown name
                        ' keeps 0, left.
                        Select Case curobj("textAlign").ToString().ToLower()
                            Case "left"
                                alignment = 0
                            Case "right"
                                alignment = 1
                            Case "center"
                                alignment = 2
                        End Select

                        sb.AppendLine($"Caption={curobj("text").ToString}")
                        sb.AppendLine($"Width={objHeight}")
                        sb.AppendLine($"Height={objWidth}")
                        sb.AppendLine($"Left={left}")
                        sb.AppendLine($"Top={top}")
                        sb.AppendLine($"BackColor={backColor}")
                        sb.AppendLine($"ForeColor={foreColor}")
                        ' BackStyle is 0 when the background is an rgba string, which is how
                        ' BuildColorString marks a transparent background, and 1 otherwise.
                        sb.AppendLine($"BackStyle={If(backgroundColor.StartsWith("rgba"), 0, 1)}")
                        sb.AppendLine($"Fontname={curobj("fontFamily").ToString()}")
                        sb.AppendLine($"FontSize={curobj("fontSize").ToString()}")
                        sb.AppendLine($"FontBold={If(bold, "True", "False")}")
                        sb.AppendLine($"FontUnderline={If(underline, "True", "False")}")
                        sb.AppendLine($"Alignment={alignment}")
                        sb.AppendLine($"ToolTipText={curobj("name").ToString}")
                        sb.AppendLine("Rotation=0")
                        sb.AppendLine("AutoFit=0")
                        sb.AppendLine($"DataLink={datalink}")
                        sb.AppendLine($"BarCode={curobj("barcode").ToString}")
                        sb.AppendLine($"Tag={tagName}")
                        sb.AppendLine("Type=Text")
                    Case "image"
                        Dim datalink = Convert.ToString(curobj("dataLink"))
                        Dim src = curobj("src").ToString()
                        Dim id = curobj("id").ToString()
                        ' The id is joined directly to imagePath, so it is both the name of the
                        ' file to write and the ToolTipText that IniToJson later reads to find
                        ' that file again.
                        Dim expectedFile = imagePath + id

                        ' only export image if it does not exist
                        If IsInImageFolder(imagePath, expectedFile) AndAlso Not (IO.File.Exists(expectedFile)) Then
                            ' For "data:image/png;base64,…" the marker sits at index 15, the
                            ' prefix "data:image/png;" loses "data:" and the trailing ";" to leave
                            ' "image/png", and decoding starts 7 characters later, past "base64,".
                            ' A src without the marker makes IndexOf return -1 and Substring
                            ' throw, which ends this side.
                            Dim base64AttachmentIndex = src.IndexOf("base64,", startIndex:=0)
                            Dim type = src.Substring(0, base64AttachmentIndex).Remove(0, 5).TrimEnd(";"c) ' remove the "data:" and the ";" from 'data:image/png;'

                            ' A MIME type that matches no decoder keeps JPEG as the format the
                            ' file is saved in.
                            Dim format = ImageFormat.Jpeg
                            For Each codec As ImageCodecInfo In ImageCodecInfo.GetImageDecoders()
                                If (codec.MimeType.Equals(type, StringComparison.InvariantCultureIgnoreCase)) Then
                                    format = New ImageFormat(codec.FormatID)
                                End If
                            Next

                            Dim stream As New IO.MemoryStream(Convert.FromBase64String(src.Substring(base64AttachmentIndex + 7)))
                            Dim image = Bitmap.FromStream(stream)
                            image.Save(expectedFile, format)
                        End If

                        ' The frame size is recovered by multiplying the natural size by the scale
                        ' factors, reversing IniToJson: a width of 400 at scaleX 0.25 becomes
                        ' round(400 × 254 / 9.6) = 10583, then 10583 × 0.25 = 2645.75.
                        Dim scaleX = Convert.ToDouble(curobj("scaleX"))
                        Dim scaley = Convert.ToDouble(curobj("scaleY"))

                        objHeight = Math.Round(objHeight * scaleX, 2)
                        objWidth = Math.Round(objWidth * scaley, 2)

                        sb.AppendLine($"Width={objHeight}")
                        sb.AppendLine($"Height={objWidth}")
                        sb.AppendLine($"Left={left}")
                        sb.AppendLine($"Top={top}")
                        sb.AppendLine($"Tag={tagName}")
                        sb.AppendLine($"ToolTipText={id}")
                        sb.AppendLine("AutoFit=0")
                        ' DataLink is written only when non-empty; without the key IniToJson uses
                        ' an empty link.
                        If (Not String.IsNullOrEmpty(datalink)) Then sb.AppendLine($"DataLink={datalink}")
                        sb.AppendLine("Rotation=0")
                        sb.AppendLine("Type=Image")
                End Select
                curObject += 1
                sb.AppendLine()
            Next
        Catch ex As Exception
            Console.WriteLine("Error : {0}", ex.Message)
            Console.WriteLine("Stack : {0}", ex.StackTrace)
        End Try
    End Sub

    ' checks that a file path built from the image folder resolves to a location within that folder
    Private Function IsInImageFolder(imagePath As String, filePath As String) As Boolean
        Try
            ' Appending "_" before GetDirectoryName turns an imagePath that ends in a separator
            ' into that folder itself, so "C:\imgs\" gives "C:\imgs", while a path without the
            ' trailing separator resolves to its parent. The separator is then added back so that
            ' "C:\imgs2\a.jpg" does not pass as inside "C:\imgs".
            Dim baseFolder = IO.Path.GetDirectoryName(IO.Path.GetFullPath(imagePath + "_"))
            If Not baseFolder.EndsWith(IO.Path.DirectorySeparatorChar) Then baseFolder += IO.Path.DirectorySeparatorChar
            Dim fullPath = IO.Path.GetFullPath(filePath)
            ' GetFullPath resolves segments such as "..\a.jpg" before the ordinal,
            ' case-insensitive prefix test, so such a name lands outside the prefix; any exception
            ' during resolution counts as outside.
            Return fullPath.StartsWith(baseFolder, StringComparison.OrdinalIgnoreCase)
        Catch ex As Exception
            Return False
        End Try
    End Function

    ' re-format the json colors to integer values for ini export
    Private Function ParseJsonColor(jsonColor As String) As String
        ' The bytes are laid out as red, green, blue and a zero high byte, so BitConverter.ToInt32
        ' on a little-endian machine yields R + G×256 + B×65536: "#102030" gives 16 + 8192 +
        ' 3145728 = 3153936, which BuildColorString turns back into rgb(16,32,48).
        Dim convertedValue = 0

        Dim colors(3) As Byte
        colors(3) = &H0

        If jsonColor.StartsWith("#") Then
            ' hex formatted color #ffffff
            ' Hex colours need the full "#rrggbb" form, because shorter strings make Substring
            ' throw.
            colors(2) = Convert.ToByte(jsonColor.Substring(5, 2), 16)
            colors(1) = Convert.ToByte(jsonColor.Substring(3, 2), 16)
            colors(0) = Convert.ToByte(jsonColor.Substring(1, 2), 16)
            convertedValue = BitConverter.ToInt32(colors, 0)
        ElseIf jsonColor.StartsWith("rgb") Then
            ' rgb or rgba formatted color rgb(255,255,255) rgba(255,255,255,1)
            Dim offset = jsonColor.IndexOf("(")
            ' For "rgba(1,2,3,0.5)" the bracket is at index 4 and the text up to the last
            ' character is "1,2,3,0.5"; only the first three numbers are used, so alpha is dropped
            ' and transparency survives only through the BackStyle key.
            Dim substring = jsonColor.Substring(offset + 1, jsonColor.Length - offset - 2)
            Dim rgba = substring.Split(","c)
            colors(2) = Convert.ToByte(rgba(2))
            colors(1) = Convert.ToByte(rgba(1))
            colors(0) = Convert.ToByte(rgba(0))
            convertedValue = BitConverter.ToInt32(colors, 0)
        Else
            ' html attribute color (white)
            Dim convertedColor = Color.FromName(jsonColor)
            colors(2) = convertedColor.B
            colors(1) = convertedColor.G
            colors(0) = convertedColor.R
            convertedValue = BitConverter.ToInt32(colors, 0)
        End If

        Return convertedValue.ToString()
    End Function

    ''' <summary>
    ''' -1, the missing-colour marker from IniToJson, becomes white; otherwise the integer's low
    ''' three bytes are read as red, green and blue, so 255 gives rgb(255,0,0). Only an opacity of
    ''' exactly 0 produces a transparent rgba string, and the high byte is never used.
    ''' </summary>
    Private Function BuildColorString(color As Integer, opacity As Integer) As String
        Dim intrgb = If(color <> -1, BitConverter.GetBytes(color), New Byte() {255, 255, 255, 0})

        Dim result As String = Nothing
        If opacity = 0 Then
            result = $"rgba({intrgb(0)},{intrgb(1)},{intrgb(2)},0)"
        Else
            result = $"rgb({intrgb(0)},{intrgb(1)},{intrgb(2)})"
        End If

        Return result
    End Function
End Module

''' <summary>
''' Parses a text file into an ordered list of named sections of key=value entries; the constructor
''' does all the work, and a missing file leaves Sections empty.
''' </summary>
Class INIFile

    Public Property Sections As List(Of IniSection)

    Private Shared ReadOnly SECTION_DELIMITER() As Char = New Char() {"["c, "]"c}

    ' ReSharper disable once IdentifierTypo
    Public Sub New(iniPath As String)
        Sections = New List(Of IniSection)

        If (IO.File.Exists(iniPath)) Then
            ' Splitting on both LF and CR turns each CRLF into an extra empty line, which the
            ' empty-line check below skips.
            Dim lines = IO.File.ReadAllText(iniPath).Split(New Char() {ControlChars.Lf, ControlChars.Cr})

            ' Keys that come before the first header collect in an unnamed section, which is added
            ' to Sections first even when it is empty.
            Dim currentSection As New IniSection
            For Each line In lines
                Try
                    Dim trimmedLine = line.Trim()
                    If Not String.IsNullOrEmpty(trimmedLine) Then
                        If trimmedLine.StartsWith("[") AndAlso trimmedLine.EndsWith("]") Then
                            ' A new header closes the current section by adding it, so each
                            ' section is stored only once the next header is seen; the last one is
                            ' added after the loop.
                            Sections.Add(currentSection)
                            currentSection = New IniSection(trimmedLine.Trim(SECTION_DELIMITER))
                        ElseIf trimmedLine.Contains("=") AndAlso Not trimmedLine.StartsWith(";") AndAlso Not trimmedLine.StartsWith("#") Then
                            Dim split = trimmedLine.Split("="c)
                            ' Only the text between the first and second '=' becomes the value. A
                            ' repeated key in one section makes Add throw, and the per-line catch
                            ' swallows it, so the first value stays.
                            currentSection.Entries.Add(key:=split(0), value:=If(split.Length > 1, split(1), String.Empty))
                        End If
                    End If
                Catch ex As Exception

                End Try
            Next line
            Sections.Add(currentSection)
        End If
    End Sub

End Class

''' <summary>
''' Holds one header's name, with its brackets removed, and its entries; keys compare
''' case-sensitively under the dictionary's default comparer.
''' </summary>
Class IniSection

    ''' <summary>
    ''' Name of this section, Typically within [] brackets
    ''' </summary>
    Friend Property SectionName As String = String.Empty

    ''' <summary>
    ''' List of Key-Value pair items within this section
    ''' </summary>
    Friend Property Entries As New Dictionary(Of String, String)

    Public Sub New(Optional name As String = "")
        SectionName = name
    End Sub

End Class

''' <summary>
''' The canvas document for one face of a badge; its JsonProperty names are the keys JsonToIni
''' reads, such as "objects", "orientation" and "realWidth". These defaults stay in the output when
''' IniToJson finds no Badge section.
''' </summary>
Class Side
    <JsonProperty("version")>
    Friend Version As String = "3.2.0"
    <JsonProperty("objects")>
    Friend Property Objects As New List(Of CanvasObject)
    <JsonProperty("background")>
    Friend Background As String = "rgb(255, 255, 255)"
    <JsonProperty("orientation")>
    Friend Property Orientation As String = "Portrait"
    <JsonProperty("PPI")>
    Friend Property PPI As Integer = 96
    <JsonProperty("height")>
    Friend Property Height As Double = 321.25984251968504
    <JsonProperty("width")>
    Friend Property Width As Double = 204.0944881889764
    <JsonProperty("realHeight")>
    Friend Property RealHeight As Double = 321.25984251968504
    <JsonProperty("realWidth")>
    Friend Property RealWidth As Double = 204.0944881889764
    <JsonProperty("zoomLevel")>
    Friend ZoomLevel As Integer = 1
End Class

''' <summary>
''' Front-only settings: print offsets, and three optional magstripe values that are left out of the
''' JSON when Nothing.
''' </summary>
Class FrontSide
    Inherits Side

    <JsonProperty("offsetX")>
    Friend Property OffsetX As Double = 0
    <JsonProperty("offsetY")>
    Friend Property OffsetY As Double = 0
    <JsonProperty("mag1", NullValueHandling:=NullValueHandling.Ignore)>
    Friend Property Magstripe1 As String = Nothing
    <JsonProperty("mag2", NullValueHandling:=NullValueHandling.Ignore)>
    Friend Property Magstripe2 As String = Nothing
    <JsonProperty("mag3", NullValueHandling:=NullValueHandling.Ignore)>
    Friend Property Magstripe3 As String = Nothing
End Class

''' <summary>
''' Root of the JSON document: "front" is a FrontSide and "back" a plain Side, so only the front
''' carries offsets and magstripes.
''' </summary>
Class Badge
    <JsonProperty("front")>
    Friend Property FrontSide As New FrontSide
    <JsonProperty("back")>
    Friend Property BackSide As New Side
End Class
