''' <summary>
''' Tests the ZallaTixApi image utilities: JPEG compression with rotation, blurring inside a region,
''' a watermark band with text, region cuts including Bayer demosaicing, and the licence status
''' records. Each JPEG output is decoded back through ReadJpeg from Frames and checked pixel by
''' pixel, with tolerances wherever JPEG loss can shift colours.
''' </summary>
Public Class UtilityTests

    ' Left half red, right half blue.
    Private Shared ReadOnly Halves As Byte() = MakeRgb(64, 32, Function(x, y) If(x < 32, New Byte() {255, 0, 0}, New Byte() {0, 0, 255}))

    <Fact>
    Public Sub CompressTurnsAndEncodesJpeg()
        Dim dest(100000) As Byte, w, h As Integer
        ' The arguments are format, data, length, width, height, rotation code, quality,
        ' destination, and output width and height. The call returns the JPEG byte count. Rotation
        ' code 1 swaps the size to 32 by 64.
        Dim n = ZallaTixApi.util_compress_image(RGB_FORMAT, Halves, Halves.Length, 64, 32, 1, 90, dest, w, h)
        Assert.True(n > 0)
        Assert.Equal({32, 64}, {w, h})
        ' FF D8 is the JPEG start-of-image marker.
        Assert.Equal({&HFF, &HD8}, {dest(0), dest(1)})
        ' A quarter turn clockwise puts the left half on top.
        Dim img = ReadJpeg(dest, n, w, h)
        ' After the turn, (16, 10) lies in the top half and must be red, and (16, 54) lies in the
        ' bottom half and must be blue. Both allow 40 per channel for JPEG loss.
        Assert.True(Near(Pixel(img, 16, 10), {255, 0, 0}, 40))
        Assert.True(Near(Pixel(img, 16, 54), {0, 0, 255}, 40))
    End Sub

    <Fact>
    Public Sub CompressRefusesBadInput()
        Dim dest(100000) As Byte, w, h As Integer
        ' Each call is refused: a length one byte short, an unknown format of 42, RGB bytes
        ' declared as JPEG, and a rotation code of 4.
        Assert.True(ZallaTixApi.util_compress_image(RGB_FORMAT, Halves, Halves.Length - 1, 64, 32, 0, 90, dest, w, h) <= 0)
        Assert.True(ZallaTixApi.util_compress_image(42, Halves, Halves.Length, 64, 32, 0, 90, dest, w, h) <= 0)
        Assert.True(ZallaTixApi.util_compress_image(JPEG_FORMAT, Halves, Halves.Length, 64, 32, 0, 90, dest, w, h) <= 0)
        Assert.True(ZallaTixApi.util_compress_image(RGB_FORMAT, Halves, Halves.Length, 64, 32, 4, 90, dest, w, h) <= 0)
    End Sub

    <Fact>
    Public Sub BlurChangesOnlyTheRegion()
        ' Black and white columns alternate, so a blur averages them toward 127.5, checked as 128
        ' within 40.
        Dim stripes = MakeRgb(64, 32, Function(x, y) If(x Mod 2 = 0, New Byte() {0, 0, 0}, New Byte() {255, 255, 255}))
        Dim plain(100000) As Byte, blurred(100000) As Byte, w, h As Integer
        Dim np = ZallaTixApi.util_compress_image(RGB_FORMAT, stripes, stripes.Length, 64, 32, 0, 100, plain, w, h)
        ' The region {0, 0, 31, 31} is the left half. Both images use quality 100 with no
        ' rotation, so the right half must decode identically.
        Dim nb = ZallaTixApi.util_blur_image(RGB_FORMAT, stripes, stripes.Length, 64, 32, 0, 100, {0, 0, 31, 31}, 3, blurred, w, h)
        Dim a = ReadJpeg(plain, np, 64, 32), b = ReadJpeg(blurred, nb, 64, 32)
        For y = 0 To 31
            For x = 0 To 63
                If x < 32 Then
                    ' Columns 0 and 31, at the region's edges, are not checked.
                    If x > 0 AndAlso x < 31 Then Assert.True(Near(Pixel(b, x, y), {128, 128, 128}, 40))
                Else
                    Assert.Equal(Pixel(a, x, y), Pixel(b, x, y))
                End If
            Next
        Next
    End Sub

    <Fact>
    Public Sub WatermarkDrawsBandAndText()
        Dim gray = MakeRgb(120, 60, Function(x, y) New Byte() {100, 100, 100})
        For Each position In {0, 1}
            Dim dest(100000) As Byte, w, h As Integer
            ' The text is "HH" in colour &H0 on a band of &HFFFF00, which decodes as yellow (255,
            ' 255, 0). The band is 20 rows high. Position 0 places it at the top and position 1 at
            ' the bottom of the 60-row frame, starting at row 40.
            Dim n = ZallaTixApi.util_compress_image_with_watermark(RGB_FORMAT, gray, gray.Length, 120, 60, 0, 95, "HH",
                                                                     &H0, &HFFFF00, position, 20, dest, w, h)
            Dim img = ReadJpeg(dest, n, w, h)
            Dim band = If(position = 0, 0, 40), other = If(position = 0, 40, 0)
            ' Column 110 is clear of the short text, so it shows the band colour there and the
            ' original gray 100 outside the band.
            Assert.True(Near(Pixel(img, 110, band + 10), {255, 255, 0}, 30))
            Assert.True(Near(Pixel(img, 110, other + 10), {100, 100, 100}, 30))
            Dim dark = 0
            For y = band To band + 19
                For x = 0 To 40
                    ' A red value below 80 marks text pixels in the band's left 41 columns, which
                    ' must contain more than 30 of them.
                    If Pixel(img, x, y)(0) < 80 Then dark += 1
                Next
            Next
            Assert.True(dark > 30)
        Next
    End Sub

    <Fact>
    Public Sub RegionCutCopiesPixelsAndRefusesOutside()
        Dim frame = MakeRgb(40, 30, Function(x, y) New Byte() {CByte(x), CByte(y), 7})
        ' The corners are inclusive, so 10 to 19 by 5 to 14 gives 10 by 10 pixels and 300 bytes.
        ' Since each pixel stores its own x and y, the cut's (0, 0) reads as (10, 5, 7).
        Dim cut = ZallaTixApi.util_get_image_region_rgb(Image(RGB_FORMAT, frame, 40, 30), {10, 5, 19, 14})
        Assert.Equal({10, 10, 300, RGB_FORMAT}, {cut.ImageWidth, cut.ImageHeight, cut.ImageSize, CInt(cut.ImageFormat)})
        Assert.Equal(300, cut.ImageData.Length)
        Assert.Equal({10, 5, 7}, Pixel(cut, 0, 0))
        Assert.Equal({19, 14, 7}, Pixel(cut, 9, 9))
        ' x = 40 lies past the last column, 39, so the cut comes back empty, with size 0 and no
        ' data.
        Dim outside = ZallaTixApi.util_get_image_region_rgb(Image(RGB_FORMAT, frame, 40, 30), {30, 20, 40, 29})
        Assert.Equal(0, outside.ImageSize)
        Assert.Null(outside.ImageData)
        ' A Bayer frame, 200 left of column 3 and 0 from it: beside the edge, each colour is the mean of its neighbours.
        Dim bayer = Enumerable.Range(0, 32).Select(Function(i) CByte(If(i Mod 8 < 3, 200, 0))).ToArray()
        Dim decoded = ZallaTixApi.util_get_image_region_rgb(Image(ZalvinorImageInfo.OcrImageFormat.IMAVE_BAYER_RGGB, bayer, 8, 4), {0, 0, 7, 3})
        Assert.Equal({100, 50, 0}, Pixel(decoded, 3, 1))
    End Sub

    <Fact>
    Public Sub LicenseStatusReportsBothEnginesUnlicensed()
        Dim records = ZallaTixApi.get_license_status()
        ' Exactly two records are expected. Their status arrays are {1, 0, 0, 0} and {2, 0, 0, 0}.
        Assert.Equal(2, records.Length)
        Assert.Equal({1, 0, 0, 0}, records(0).Status)
        Assert.Equal({2, 0, 0, 0}, records(1).Status)
    End Sub

End Class
