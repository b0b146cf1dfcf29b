' Test helpers: frames made in the test, and JPEG output read back through the library.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

Friend Module Frames

    Public Const RGB_FORMAT As Integer = ZalvinorImageInfo.OcrImageFormat.IMAGE_RGB
    Public Const JPEG_FORMAT As Integer = ZalvinorImageInfo.OcrImageFormat.IMAGE_JPEG

    ' An RGB frame whose pixel (x, y) is paint(x, y).
    Public Function MakeRgb(width As Integer, height As Integer, paint As Func(Of Integer, Integer, Byte())) As Byte()
        Dim frame(3 * width * height - 1) As Byte
        For y = 0 To height - 1
            For x = 0 To width - 1
                Array.Copy(paint(x, y), 0, frame, 3 * (y * width + x), 3)
            Next
        Next
        Return frame
    End Function

    Public Function Image(format As Integer, data As Byte(), width As Integer, height As Integer) As ZalvinorImageInfo
        Return New ZalvinorImageInfo() With {.ImageFormat = format, .ImageData = data, .ImageSize = data.Length,
                                             .ImageWidth = width, .ImageHeight = height}
    End Function

    ' Decodes the first `length` bytes of a JPEG to an RGB image through util_get_image_region_rgb.
    Public Function ReadJpeg(jpeg As Byte(), length As Integer, width As Integer, height As Integer) As ZalvinorImageInfo
        Dim encoded(length - 1) As Byte
        Array.Copy(jpeg, encoded, length)
        Return ZallaTixApi.util_get_image_region_rgb(Image(JPEG_FORMAT, encoded, width, height), {0, 0, width - 1, height - 1})
    End Function

    Public Function Pixel(img As ZalvinorImageInfo, x As Integer, y As Integer) As Integer()
        Dim i = 3 * (y * img.ImageWidth + x)
        Return {img.ImageData(i), img.ImageData(i + 1), img.ImageData(i + 2)}
    End Function

    Public Function Near(actual As Integer(), expected As Integer(), tolerance As Integer) As Boolean
        For c = 0 To 2
            If Math.Abs(actual(c) - expected(c)) > tolerance Then Return False
        Next
        Return True
    End Function

End Module
