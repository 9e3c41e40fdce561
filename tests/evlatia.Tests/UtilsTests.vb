Imports Xunit
Imports OcrImageFormat = evlatia.ZalvinorImageInfo.OcrImageFormat

''' <summary> The image utilities of ZallaTixUtils. </summary>
Public Class UtilsTests

    ''' <summary>
    ''' Passed as the rotation argument to leave the frame unturned.
    ''' </summary>
    Private Const NO_ROTATION As Integer = -1
    Private ReadOnly _one As Byte() = Decode(Jpeg("one.jpg"), OcrImageFormat.IMAGE_RGB)
    ''' <summary>
    ''' One output buffer for all writes. JpegLength finds the end of the data by the last nonzero
    ''' byte, so the buffer must be all zero before each write, which DecodeOut and Array.Clear
    ''' ensure.
    ''' </summary>
    Private ReadOnly _out(500000) As Byte

    ''' <summary> The length of a JPEG written into a zeroed buffer, checking its FFD8 and FFD9 markers. </summary>
    Private Shared Function JpegLength(ByVal buffer As Byte()) As Integer
        Assert.Equal(New Byte() {&HFF, &HD8}, buffer.Take(2))
        ' A JPEG in bytes 0 to N-1, with zeros after it, ends in the nonzero D9, so the index
        ' found is N-1 and the length is N.
        Dim length As Integer = Array.FindLastIndex(buffer, Function(b) b <> 0) + 1
        Assert.Equal(New Byte() {&HFF, &HD9}, buffer.Skip(length - 2).Take(2))
        Return length
    End Function

    ''' <summary> The RGB bytes of the inclusive area x0..x1, y0..y1 of a 360 x 200 frame. </summary>
    Private Shared Function Region(ByVal rgb As Byte(), ByVal x0 As Integer, ByVal y0 As Integer, ByVal x1 As Integer, ByVal y1 As Integer) As Byte()
        ' Each row y from y0 to y1 skips 3 * (y * 360 + x0) bytes and takes 3 * (x1 - x0 + 1). For
        ' x 10..109 and y 20..69 that is 50 rows of 300 bytes, 15000 in all.
        Return Enumerable.Range(y0, y1 - y0 + 1).SelectMany(Function(y) rgb.Skip(3 * (y * ONE_WIDTH + x0)).Take(3 * (x1 - x0 + 1))).ToArray()
    End Function

    ''' <summary> The JPEG that a util wrote into _out, decoded to RGB; _out is cleared for the next one. </summary>
    Private Function DecodeOut() As Byte()
        Dim rgb As Byte() = Decode(_out.Take(JpegLength(_out)).ToArray(), OcrImageFormat.IMAGE_RGB)
        Array.Clear(_out)
        Return rgb
    End Function

    ''' <summary> The test frame compressed at quality 90 with nothing else done, decoded to RGB. </summary>
    Private Function Plain() As Byte()
        ' Zero for width and height asks for no scaling; in the blur test the same zeros come back
        ' as 360 x 200.
        Dim width As Integer = 0, height As Integer = 0
        Assert.Equal(1, ZallaTixUtils.util_compress_image(OcrImageFormat.IMAGE_RGB, _one, _one.Length, ONE_WIDTH, ONE_HEIGHT, NO_ROTATION, 90, _out, width, height))
        Return DecodeOut()
    End Function

    ''' <summary>
    ''' Asking for 180 x 100 from RGB gives a JPEG that decodes to 180 * 100 * 3 = 54000 bytes. From
    ''' JPEG input with rotation 0, the same request comes back as 100 x 180. Quality 150 is refused
    ''' with 0.
    ''' </summary>
    <Fact>
    Public Sub CompressImage_WritesAJpegOfTheAskedSize()
        Dim width As Integer = 180, height As Integer = 100
        Assert.Equal(1, ZallaTixUtils.util_compress_image(OcrImageFormat.IMAGE_RGB, _one, _one.Length, ONE_WIDTH, ONE_HEIGHT, NO_ROTATION, 80, _out, width, height))
        Assert.Equal({180, 100}, {width, height})
        Dim jpeg_bytes As Byte() = _out.Take(JpegLength(_out)).ToArray()
        Assert.Equal(180 * 100 * 3, Decode(jpeg_bytes, OcrImageFormat.IMAGE_RGB).Length)

        Array.Clear(_out)
        width = 180 : height = 100
        Dim one_jpeg As Byte() = Jpeg("one.jpg")
        Assert.Equal(1, ZallaTixUtils.util_compress_image(OcrImageFormat.IMAGE_JPEG, one_jpeg, one_jpeg.Length, 0, 0, 0, 80, _out, width, height))
        Assert.Equal({100, 180}, {width, height})
        JpegLength(_out)

        Assert.Equal(0, ZallaTixUtils.util_compress_image(OcrImageFormat.IMAGE_RGB, _one, _one.Length, ONE_WIDTH, ONE_HEIGHT, NO_ROTATION, 150, _out, width, height))
    End Sub

    ''' <summary>
    ''' The rectangle is the plate area, (60, 80) to (300, 140), and 8 is passed with it. Inside,
    ''' the mean change per byte must exceed 20. A right edge of 400, past the 360-pixel width, is
    ''' refused with 0.
    ''' </summary>
    <Fact>
    Public Sub BlurImage_ChangesOnlyTheRectangle()
        Dim plain As Byte() = Me.Plain()
        Dim width As Integer = 0, height As Integer = 0
        Assert.Equal(1, ZallaTixUtils.util_blur_image(OcrImageFormat.IMAGE_RGB, _one, _one.Length, ONE_WIDTH, ONE_HEIGHT, NO_ROTATION, 90, {60, 80, 300, 140}, 8, _out, width, height))
        Assert.Equal({ONE_WIDTH, ONE_HEIGHT}, {width, height})
        Dim blurred As Byte() = DecodeOut()

        ' The text inside the rectangle is smeared; rows above it, in other JPEG blocks, are untouched.
        Dim inside_plain As Byte() = Region(plain, 80, 96, 280, 126), inside_blurred As Byte() = Region(blurred, 80, 96, 280, 126)
        Assert.True(inside_plain.Zip(inside_blurred, Function(a, b) Math.Abs(CInt(a) - b)).Sum() > 20 * inside_plain.Length)
        ' Rows 0 to 63 must match byte for byte.
        Assert.Equal(Region(plain, 0, 0, ONE_WIDTH - 1, 63), Region(blurred, 0, 0, ONE_WIDTH - 1, 63))
        Assert.Equal(0, ZallaTixUtils.util_blur_image(OcrImageFormat.IMAGE_RGB, _one, _one.Length, ONE_WIDTH, ONE_HEIGHT, NO_ROTATION, 90, {60, 80, 400, 140}, 8, _out, width, height))
    End Sub

    ''' <summary>
    ''' With 3 passed, only the 40 x 32 top-right patch changes, and the other three corners decode
    ''' exactly as the plain JPEG. Two other calls are refused with 0: one with 40 in place of 20
    ''' and 0 for &amp;HFF, and one with a 40-character text.
    ''' </summary>
    <Fact>
    Public Sub CompressWithWatermark_WritesInTheNamedCorner()
        Dim plain As Byte() = Me.Plain()
        Dim width As Integer = 0, height As Integer = 0
        Assert.Equal(1, ZallaTixUtils.util_compress_image_with_watermark(OcrImageFormat.IMAGE_RGB, _one, _one.Length, ONE_WIDTH, ONE_HEIGHT, NO_ROTATION, 90, "EVL", &HFFFF00, &HFF, 3, 20, _out, width, height))
        Dim marked As Byte() = DecodeOut()

        Assert.NotEqual(Region(plain, 320, 0, 359, 31), Region(marked, 320, 0, 359, 31))
        Assert.Equal(Region(plain, 0, 0, 31, 31), Region(marked, 0, 0, 31, 31))
        Assert.Equal(Region(plain, 0, 168, 31, 199), Region(marked, 0, 168, 31, 199))
        Assert.Equal(Region(plain, 320, 168, 359, 199), Region(marked, 320, 168, 359, 199))

        Assert.Equal(0, ZallaTixUtils.util_compress_image_with_watermark(OcrImageFormat.IMAGE_RGB, _one, _one.Length, ONE_WIDTH, ONE_HEIGHT, NO_ROTATION, 90, "EVL", &HFFFF00, 0, 3, 40, _out, width, height))
        Assert.Equal(0, ZallaTixUtils.util_compress_image_with_watermark(OcrImageFormat.IMAGE_RGB, _one, _one.Length, ONE_WIDTH, ONE_HEIGHT, NO_ROTATION, 90, New String("E"c, 40), &HFFFF00, 0, 3, 20, _out, width, height))
    End Sub

    ''' <summary>
    ''' The JPEG is scaled to 90 x 50, which gives 4500 bytes for GRAY8 and 13500 for RGB.
    ''' dst_format is passed by reference and must come back as the asked format.
    ''' </summary>
    <Theory>
    <InlineData(OcrImageFormat.IMAGE_GRAY8, 1)>
    <InlineData(OcrImageFormat.IMAGE_RGB, 3)>
    Public Sub ResizeImage_WritesTheAskedFormatAndSize(ByVal format As OcrImageFormat, ByVal bytes_per_pixel As Integer)
        Dim jpeg_bytes As Byte() = Jpeg("one.jpg")
        Dim dst_format As Integer = format, dst_length As Integer = 0
        Assert.Equal(1, ZallaTixUtils.util_resize_image(OcrImageFormat.IMAGE_JPEG, jpeg_bytes, jpeg_bytes.Length, 0, 0, dst_format, _out, 90, 50, dst_length))
        Assert.Equal(90 * 50 * bytes_per_pixel, dst_length)
        Assert.Equal(CInt(format), dst_format)
    End Sub

    ''' <summary>
    ''' The rectangle is inclusive: x 10 to 109 and y 20 to 69 give 100 x 50 pixels, 15000 bytes in
    ''' RGB. A rectangle that runs past the right edge gives an empty result, with width 0 and
    ''' ImageData Nothing.
    ''' </summary>
    <Fact>
    Public Sub GetImageRegionRgb_CopiesTheInclusiveRectangle()
        Dim frame As New ZalvinorImageInfo With {.ImageWidth = ONE_WIDTH, .ImageHeight = ONE_HEIGHT, .ImageSize = _one.Length, .ImageFormat = OcrImageFormat.IMAGE_RGB, .ImageData = _one}
        Dim crop As ZalvinorImageInfo = ZallaTixUtils.util_get_image_region_rgb(frame, {10, 20, 109, 69})
        Assert.Equal({100, 50, 15000}, {crop.ImageWidth, crop.ImageHeight, crop.ImageSize})
        Assert.Equal(OcrImageFormat.IMAGE_RGB, crop.ImageFormat)
        Assert.Equal(Region(_one, 10, 20, 109, 69), crop.ImageData)

        Dim outside As ZalvinorImageInfo = ZallaTixUtils.util_get_image_region_rgb(frame, {350, 20, 449, 69})
        Assert.Equal(0, outside.ImageWidth)
        Assert.Null(outside.ImageData)
    End Sub

End Class
