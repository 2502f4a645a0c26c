' Runs a sequence of image commands against one image held in the img field, reading each
' command's options through ParameterParser. doIt pulls names from CommandParser in order: open
' loads the image, and save, save2 and rendersave write it out in a chosen format, so open has to
' come before them. version returns 1 at once, an unknown name returns -102, any exception is
' caught and turned into -101, and running out of commands returns 101. save2 and rendersave draw
' the image into an in-memory metafile of a computed size and turn that into the output file.
Imports System.Drawing
Imports System.Drawing.Imaging
Imports System.IO


Public Class ImageProcessor

    Private Const MODULE_NAME = "imageprocessor"
    ''' <summary>
    ''' These are the return codes of doIt: 101 when every command ran, -101 when a command threw,
    ''' and -102 for an unknown command name.
    ''' </summary>
    Private Const success01 = 101
    Private Const error01 = -101
    Private Const error02 = -102

    ''' <summary>
    ''' Holds the image loaded by the last open command and stays Nothing until then, so save, save2
    ''' or rendersave before any open throw and doIt returns -101.
    ''' </summary>
    Private img As System.Drawing.Image

    Public Function doIt(commandParser As CommandParser) As Integer

        Try
            ' Each iteration handles the command just returned. Parameters fetched inside a branch
            ' belong to that command because the cursor only moves at the end of the loop.
            Dim nextCommand = commandParser.getNextCommandName()


            While Not nextCommand = ""


                If nextCommand = "version" Then

                    ' Returns immediately, so any commands after version are never run.
                    Return 1

                ElseIf nextCommand = "open" Then

                    Dim parameters = commandParser.getCurrentCommandParameters()
                    Dim paramparser = New ParameterParser()
                    paramparser.parseParameters(parameters)

                    ' Several values are joined with spaces into one path. A missing filename
                    ' yields "", and Image.FromFile then throws, which ends the run with -101.
                    Dim filename As String = paramparser.getAsSingleParameterValue(paramparser.getParameterValues("filename"))

                    ' The image stays in the field and every later command uses it until the next
                    ' "open" replaces it and releases the previous one.
                    If (Not IsNothing(img)) Then img.Dispose()
                    ' The second argument tells GDI+ to apply colour management information
                    ' embedded in the file.
                    img = Image.FromFile(filename, True)

                    messageInfo("image '" & filename & "' successfully loaded. Properties:")

                    messageData(MODULE_NAME, nextCommand, _
                                nameValuePair("filename", filename) & _
                                nameValuePair("hres_ppi", img.HorizontalResolution.ToString()) & _
                                nameValuePair("vres_ppi", img.VerticalResolution.ToString()) & _
                                nameValuePair("width_px", img.Width.ToString()) & _
                                nameValuePair("height_px", img.Height.ToString()) & _
                                nameValuePair("physdim", img.PhysicalDimension.ToString()) & _
                                nameValuePair("pixelformat", img.PixelFormat.ToString()) _
                    )


                ElseIf nextCommand = "save" Then

                    Dim parameters = commandParser.getCurrentCommandParameters()
                    Dim paramparser = New ParameterParser()
                    paramparser.parseParameters(parameters)

                    Dim filename As String = paramparser.getAsSingleParameterValue(paramparser.getParameterValues("filename"))
                    Dim format As String = paramparser.getAsSingleParameterValue(paramparser.getParameterValues("imageformat"))

                    ' An unrecognized or missing imageformat falls back to PNG. Matching is
                    ' case-insensitive, so JPG and jpeg both select JPEG.
                    Dim saveformat = ImageFormat.Png
                    If (format.ToLower() = "jpg") Or (format.ToLower() = "jpeg") Then
                        saveformat = ImageFormat.Jpeg
                    ElseIf (format.ToLower() = "tif") Or (format.ToLower() = "tiff") Then
                        saveformat = ImageFormat.Tiff
                    ElseIf format.ToLower() = "png" Then
                        saveformat = ImageFormat.Png
                    ElseIf format.ToLower() = "gif" Then
                        saveformat = ImageFormat.Gif
                    ElseIf format.ToLower() = "wmf" Then
                        saveformat = ImageFormat.Wmf
                    ElseIf format.ToLower() = "emf" Then
                        saveformat = ImageFormat.Emf
                    ElseIf format.ToLower() = "bmp" Then
                        saveformat = ImageFormat.Bmp
                    End If

                    img.Save(filename, saveformat)

                    messageInfo("image saved as " & saveformat.ToString() & " in '" & filename & "'")
                    messageData(MODULE_NAME, nextCommand, _
                                nameValuePair("filename", filename) & _
                                nameValuePair("format", saveformat.ToString()) _
                    )

                ElseIf nextCommand = "save2" Then

                    Dim parameters = commandParser.getCurrentCommandParameters()
                    Dim paramparser = New ParameterParser()
                    paramparser.parseParameters(parameters)

                    Dim filename As String = paramparser.getAsSingleParameterValue(paramparser.getParameterValues("filename"))
                    Dim format As String = paramparser.getAsSingleParameterValue(paramparser.getParameterValues("imageformat"))

                    ' Every one of these is optional: a missing one comes back as "" and selects a
                    ' default below.
                    Dim widthpv As String = paramparser.getAsSingleParameterValue(paramparser.getParameterValues("width"))
                    Dim heightpv As String = paramparser.getAsSingleParameterValue(paramparser.getParameterValues("height"))
                    Dim dpixpv As String = paramparser.getAsSingleParameterValue(paramparser.getParameterValues("dpix"))
                    Dim dpiypv As String = paramparser.getAsSingleParameterValue(paramparser.getParameterValues("dpiy"))
                    Dim paddingpv As String = paramparser.getAsSingleParameterValue(paramparser.getParameterValues("padding"))


                    Dim saveformat = ImageFormat.Png
                    If (format.ToLower() = "jpg") Or (format.ToLower() = "jpeg") Then
                        saveformat = ImageFormat.Jpeg
                    ElseIf (format.ToLower() = "tif") Or (format.ToLower() = "tiff") Then
                        saveformat = ImageFormat.Tiff
                    ElseIf format.ToLower() = "png" Then
                        saveformat = ImageFormat.Png
                    ElseIf format.ToLower() = "gif" Then
                        saveformat = ImageFormat.Gif
                    ElseIf format.ToLower() = "wmf" Then
                        saveformat = ImageFormat.Wmf
                    ElseIf format.ToLower() = "emf" Then
                        saveformat = ImageFormat.Emf
                    ElseIf format.ToLower() = "bmp" Then
                        saveformat = ImageFormat.Bmp
                    End If


                    Dim offScreenGraphics As Graphics
                    ' The desktop device context serves only as the reference device for creating
                    ' the metafile; it is released and disposed right after.
                    offScreenGraphics = Graphics.FromHwnd(IntPtr.Zero)

                    Dim m1 As New MemoryStream()
                    Dim m2 As New MemoryStream()

                    Dim newImgWidth As Single = 0.0
                    Dim newImgHeight As Single = 0.0

                    ' With only width, the height keeps the aspect ratio: an 800x600 image with
                    ' width 400 gives height 400 * 600/800 = 300. With only height, the width
                    ' follows the same way. With both, both are used as given and the shape may
                    ' stretch. With neither, the image's pixel size is kept.
                    If Not widthpv = "" Or Not heightpv = "" Then

                        If Not widthpv = "" Then
                            ' Single.Parse follows the current culture and throws on text that is
                            ' not a number, which ends the run with -101.
                            newImgWidth = Single.Parse(widthpv)
                            If heightpv = "" Then
                                newImgHeight = newImgWidth * (img.Height / img.Width)
                            End If
                        End If

                        If Not heightpv = "" Then
                            newImgHeight = Single.Parse(heightpv)
                            If widthpv = "" Then
                                newImgWidth = newImgHeight * (img.Width / img.Height)
                            End If
                        End If

                    Else
                        newImgWidth = img.Width
                        newImgHeight = img.Height
                    End If

                    Dim padding As Single = 0.0
                    ' Padding is added on every side, so width 400, height 300 and padding 10 give
                    ' a 420x320 frame with the image drawn at (10,10).
                    If Not paddingpv = "" Then
                        padding = Single.Parse(paddingpv)
                    Else
                        padding = 0.0
                    End If

                    ' Records into the memory stream m1. The frame is measured in pixels, and
                    ' EmfPlusDual stores both EMF+ and plain EMF records.
                    Dim m As New Imaging.Metafile(m1, offScreenGraphics.GetHdc(), New RectangleF(0, 0, newImgWidth + 2 * padding, newImgHeight + 2 * padding), System.Drawing.Imaging.MetafileFrameUnit.Pixel, EmfType.EmfPlusDual)
                    offScreenGraphics.ReleaseHdc()
                    offScreenGraphics.Dispose()
                    ' Drawing through this Graphics records into the metafile rather than painting
                    ' pixels.
                    Dim g As Graphics = Graphics.FromImage(m)

                    g.SmoothingMode = Drawing2D.SmoothingMode.HighQuality
                    g.CompositingQuality = Drawing2D.CompositingQuality.HighQuality
                    g.DrawImage(img, padding, padding, newImgWidth, newImgHeight)

                    g.Flush(Drawing2D.FlushIntention.Flush)
                    ' Disposing g ends the recording; the metafile can only be saved once that has
                    ' happened.
                    g.Dispose()

                    ' Encodes the recorded metafile into m2 in the chosen format, and that encoded
                    ' data is read back as a Bitmap.
                    m.Save(m2, saveformat)
                    m.Dispose()


                    ' need the rotations, otherwise the full width gets cut off.
                    Dim imgOut As Bitmap
                    imgOut = Bitmap.FromStream(m2)

                    ' The bitmap is given a resolution and written to filename only when dpix or
                    ' dpiy is given. If just one of them is given, the other keeps the rendered
                    ' bitmap's own value.
                    If Not dpixpv = "" Or Not dpiypv = "" Then
                        Dim dpix As Single
                        Dim dpiy As Single

                        If Not dpixpv = "" Then
                            dpix = Single.Parse(dpixpv)
                        Else
                            dpix = imgOut.HorizontalResolution
                        End If

                        If Not dpiypv = "" Then
                            dpiy = Single.Parse(dpiypv)
                        Else
                            dpiy = imgOut.VerticalResolution
                        End If

                        ' Resolution changes only the stored dpi, not the pixel count, so a
                        ' 420x320 bitmap at 300 dpi describes 1.4 x 1.07 inches.
                        imgOut.SetResolution(dpix, dpiy)
                        ' Two half turns leave the orientation unchanged.
                        imgOut.RotateFlip(RotateFlipType.Rotate180FlipNone)
                        imgOut.RotateFlip(RotateFlipType.Rotate180FlipNone)
                        imgOut.Save(filename, saveformat)

                    End If
                    imgOut.Dispose()


                ElseIf nextCommand = "rendersave" Then

                    Dim parameters = commandParser.getCurrentCommandParameters()
                    Dim paramparser = New ParameterParser()
                    paramparser.parseParameters(parameters)

                    Dim filename As String = paramparser.getAsSingleParameterValue(paramparser.getParameterValues("filename"))
                    ' rendersave reads its format from the format parameter, while save and save2
                    ' read imageformat.
                    Dim format As String = paramparser.getAsSingleParameterValue(paramparser.getParameterValues("format"))

                    ' dpi is required: an empty value makes Single.Parse throw and the run ends
                    ' with -101.
                    Dim dpi As String = paramparser.getAsSingleParameterValue(paramparser.getParameterValues("dpi"))

                    Dim saveformat = ImageFormat.Png
                    If (format.ToLower() = "jpg") Or (format.ToLower() = "jpeg") Then
                        saveformat = ImageFormat.Jpeg
                    ElseIf (format.ToLower() = "tif") Or (format.ToLower() = "tiff") Then
                        saveformat = ImageFormat.Tiff
                    ElseIf format.ToLower() = "png" Then
                        saveformat = ImageFormat.Png
                    ElseIf format.ToLower() = "gif" Then
                        saveformat = ImageFormat.Gif
                    ElseIf format.ToLower() = "wmf" Then
                        saveformat = ImageFormat.Wmf
                    ElseIf format.ToLower() = "emf" Then
                        saveformat = ImageFormat.Emf
                    ElseIf format.ToLower() = "bmp" Then
                        saveformat = ImageFormat.Bmp
                    End If

                    ' img is passed as the Metafile parameter, so the opened file has to be a
                    ' metafile for the conversion to succeed. Otherwise the conversion throws and
                    ' doIt returns -101.
                    saveMetafileAtResolution(img, Single.Parse(dpi), saveformat, filename)


                    messageInfo("image rendered and saved as " & saveformat.ToString() & " in '" & filename & "' with resolution " & dpi & "dpi")
                    messageData(MODULE_NAME, nextCommand, _
                                nameValuePair("filename", filename) & _
                                nameValuePair("format", saveformat.ToString()) & _
                                nameValuePair("dpi", dpi) _
                    )

                Else
                    ' Any name not handled above, including targetclass, stops processing with
                    ' -102.
                    Console.Error.WriteLine("unexpected command '" & nextCommand & "' in ImageProcessor")
                    Return error02
                End If

                nextCommand = commandParser.getNextCommandName()

            End While

        Catch ex As Exception
            Console.Error.WriteLine("error '" & ex.ToString() & "' in ImageProcessor")
            Return error01
        End Try

        Return success01
    End Function

    ''' <summary>
    ''' Returns the first installed GDI+ encoder whose MIME type equals mimeType exactly, or Nothing
    ''' when none matches.
    ''' </summary>
    Private Shared Function GetEncoderInfo(ByVal mimeType As String) As ImageCodecInfo
        Dim j As Integer
        Dim encoders As ImageCodecInfo()
        encoders = ImageCodecInfo.GetImageEncoders()
        For j = 0 To encoders.Length - 1
            If encoders(j).MimeType = mimeType Then _
                Return encoders(j)
        Next j
        Return Nothing
    End Function

    ''' <summary>
    ''' Renders the image at a given dpi while keeping its physical size. The pixel size is the
    ''' physical size in inches times the dpi, and that dpi is then written into the output file.
    ''' </summary>
    Private Sub saveMetafileAtResolution(ByRef metafile As Imaging.Metafile, resolution As Single, imgFormat As ImageFormat, targetFile As String)
        Dim offScreenGraphics As Graphics
        offScreenGraphics = Graphics.FromHwnd(IntPtr.Zero)
        Dim bitmap As Bitmap

        Dim m1 As New MemoryStream()
        Dim m2 As New MemoryStream()

        Dim physIntrinsicWidth As Single = 0.0
        Dim physIntrinsicHeight As Single = 0.0

        Dim physIntrinsicWidthIN As Single = 0.0
        Dim physIntrinsicHeightIN As Single = 0.0

        ' For a metafile, PhysicalDimension is given in hundredths of a millimetre.
        physIntrinsicWidth = metafile.PhysicalDimension.Width
        physIntrinsicHeight = metafile.PhysicalDimension.Height

        ' Dividing by 100 gives millimetres, by 10 centimetres and by 2.54 inches, so 29700
        ' becomes 297 mm, 29.7 cm and about 11.69 in.
        physIntrinsicWidthIN = physIntrinsicWidth / 100.0 / 10.0 / 2.54
        physIntrinsicHeightIN = physIntrinsicHeight / 100.0 / 10.0 / 2.54

        Dim targetWidth As Integer = 0
        Dim targetHeight As Integer = 0

        ' Assigning to Integer rounds. For example, 8.27 in at 300 dpi gives 2480.3, stored as 2480.
        targetWidth = physIntrinsicWidthIN * resolution
        targetHeight = physIntrinsicHeightIN * resolution

        Console.Out.WriteLine("rendersave.INFO physIntrinsicSize=" & physIntrinsicWidth.ToString() & "x" & physIntrinsicHeight.ToString() & " = " & physIntrinsicWidthIN.ToString() & "in x " & physIntrinsicHeightIN.ToString() & "in ;; desiredResolution=" & resolution.ToString() & " ;; targetSize=" & targetWidth.ToString() & "x" & targetHeight.ToString())

        ' Uses the same recording setup as save2, with a frame of exactly targetWidth x
        ' targetHeight pixels and no padding.
        Dim m = New Imaging.Metafile(m1, offScreenGraphics.GetHdc(), New RectangleF(0, 0, targetWidth, targetHeight), System.Drawing.Imaging.MetafileFrameUnit.Pixel, EmfType.EmfPlusDual)
        offScreenGraphics.ReleaseHdc()
        offScreenGraphics.Dispose()
        Dim g As Graphics = Graphics.FromImage(m)

        g.SmoothingMode = Drawing2D.SmoothingMode.HighQuality
        g.CompositingQuality = Drawing2D.CompositingQuality.HighQuality
        ' Draws the field img rather than the metafile parameter. doIt passes img in, so both
        ' refer to the image being rendered.
        g.DrawImage(img, 0, 0, targetWidth, targetHeight)

        g.Flush(Drawing2D.FlushIntention.Flush)
        g.Dispose()

        m.Save(m2, imgFormat)
        m.Dispose()

        bitmap = Bitmap.FromStream(m2)

        ' Stores the requested dpi so a viewer recovers the physical size: 3508 pixels at 300 dpi
        ' gives about 11.69 in again.
        bitmap.SetResolution(resolution, resolution)
        bitmap.RotateFlip(RotateFlipType.Rotate180FlipNone)
        bitmap.RotateFlip(RotateFlipType.Rotate180FlipNone)
        ' The file is always written here, unlike save2, which writes only when a dpi is given.
        bitmap.Save(targetFile, imgFormat)
        bitmap.Dispose()


    End Sub

End Class
