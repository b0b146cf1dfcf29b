' Test helpers: frames made in the test, and JPEG output read back through the library.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Helpers shared by every test class. The assembly attribute above runs the classes one at a time,
''' because they share the singleton engines from GetOcrInstance, the plate engine allows only four
''' live instances, and the container engine has a single global started state.
''' </summary>
Friend Module Frames

    Public Const RGB_FORMAT As Integer = ZalvinorImageInfo.OcrImageFormat.IMAGE_RGB
    Public Const JPEG_FORMAT As Integer = ZalvinorImageInfo.OcrImageFormat.IMAGE_JPEG

    ' An RGB frame whose pixel (x, y) is paint(x, y).
    Public Function MakeRgb(width As Integer, height As Integer, paint As Func(Of Integer, Integer, Byte())) As Byte()
        ' The frame is 3 bytes per pixel in row-major order. paint must return at least 3 bytes,
        ' and only the first 3 are copied.
        Dim frame(3 * width * height - 1) As Byte
        For y = 0 To height - 1
            For x = 0 To width - 1
                Array.Copy(paint(x, y), 0, frame, 3 * (y * width + x), 3)
            Next
        Next
        Return frame
    End Function

    ''' <summary>
    ''' Fills only the fields the library functions here read. ImageSize is always the full buffer
    ''' length.
    ''' </summary>
    Public Function Image(format As Integer, data As Byte(), width As Integer, height As Integer) As ZalvinorImageInfo
        Return New ZalvinorImageInfo() With {.ImageFormat = format, .ImageData = data, .ImageSize = data.Length,
                                             .ImageWidth = width, .ImageHeight = height}
    End Function

    ' Decodes the first `length` bytes of a JPEG to an RGB image through util_get_image_region_rgb.
    Public Function ReadJpeg(jpeg As Byte(), length As Integer, width As Integer, height As Integer) As ZalvinorImageInfo
        ' Only the first length bytes are copied, because the compress utilities write into
        ' oversized buffers and return the used length.
        Dim encoded(length - 1) As Byte
        Array.Copy(jpeg, encoded, length)
        ' The region corners are inclusive, so {0, 0, width - 1, height - 1} covers the whole
        ' frame and the result is width*height*3 RGB bytes.
        Return ZallaTixApi.util_get_image_region_rgb(Image(JPEG_FORMAT, encoded, width, height), {0, 0, width - 1, height - 1})
    End Function

    Public Function Data(name As String) As Byte()
        Return IO.File.ReadAllBytes(IO.Path.Combine(AppContext.BaseDirectory, "data", name))
    End Function

    ' The RGB pixels of a JPEG file under data/.
    Public Function RgbOf(name As String, width As Integer, height As Integer) As Byte()
        Dim jpeg = Data(name)
        Return ReadJpeg(jpeg, jpeg.Length, width, height).ImageData
    End Function

    ' An RGB frame in another raw format (full-range YUV; chroma from each cell's first pixel).
    Public Function ToFormat(rgb As Byte(), w As Integer, h As Integer, format As ZalvinorImageInfo.OcrImageFormat) As Byte()
        ' Full-range BT.601 luma and chroma are computed for every pixel. For pure red (255,0,0),
        ' Y = 76.2 rounds to 76, U = 85.0 rounds to 85, and V = 255.5 is capped to 255 by
        ' Math.Min, because CByte would throw above 255. U and V cannot fall below 0.5, so no
        ' lower cap is needed.
        Dim Y(w * h - 1) As Byte, U(w * h - 1) As Byte, V(w * h - 1) As Byte
        For i = 0 To w * h - 1
            Dim r = CDbl(rgb(3 * i)), g = CDbl(rgb(3 * i + 1)), b = CDbl(rgb(3 * i + 2))
            Y(i) = CByte(0.299 * r + 0.587 * g + 0.114 * b)
            U(i) = CByte(Math.Min(255, -0.168736 * r - 0.331264 * g + 0.5 * b + 128))
            V(i) = CByte(Math.Min(255, 0.5 * r - 0.418688 * g - 0.081312 * b + 128))
        Next
        Dim outp As New List(Of Byte)
        Select Case format
            Case ZalvinorImageInfo.OcrImageFormat.IMAGE_GRAY8
                outp.AddRange(Y)
            Case ZalvinorImageInfo.OcrImageFormat.IMAGE_YUY2, ZalvinorImageInfo.OcrImageFormat.IMAGE_UYVY
                ' Each pair of pixels becomes 4 bytes, two lumas sharing the first pixel's U and
                ' V, so the output is 2*w*h bytes and w*h must be even.
                For i = 0 To w * h - 1 Step 2
                    If format = ZalvinorImageInfo.OcrImageFormat.IMAGE_YUY2 Then
                        outp.AddRange({Y(i), U(i), Y(i + 1), V(i)})
                    Else
                        outp.AddRange({U(i), Y(i), V(i), Y(i + 1)})
                    End If
                Next
            Case ZalvinorImageInfo.OcrImageFormat.IMAVE_BAYER_RGGB
                For i = 0 To w * h - 1
                    ' RGGB layout: even rows alternate R,G and odd rows alternate G,B. With the
                    ' even widths used here, i Mod 2 gives the column parity.
                    Dim channel = If((i \ w) Mod 2 = 0, If(i Mod 2 = 0, 0, 1), If(i Mod 2 = 0, 1, 2))
                    outp.Add(rgb(3 * i + channel))
                Next
            ' Any format not matched above, not only I420 and NV12, takes this branch and produces
            ' the NV12 interleaving.
            Case Else ' I420 and NV12
                outp.AddRange(Y)
                ' These are the top-left indexes of the 2x2 cells. For w = 4 and h = 4 they are 0,
                ' 2, 8 and 10, giving one chroma pair per cell and w*h*3/2 bytes in all.
                Dim cells = From cy In Enumerable.Range(0, h \ 2) From cx In Enumerable.Range(0, w \ 2) Select 2 * cy * w + 2 * cx
                If format = ZalvinorImageInfo.OcrImageFormat.IMAVE_I420 Then
                    outp.AddRange(cells.Select(Function(i) U(i)))
                    outp.AddRange(cells.Select(Function(i) V(i)))
                Else
                    For Each i In cells
                        outp.AddRange({U(i), V(i)})
                    Next
                End If
        End Select
        Return outp.ToArray()
    End Function

    Public Function Pixel(img As ZalvinorImageInfo, x As Integer, y As Integer) As Integer()
        ' Assumes 3-byte RGB data laid out row by row.
        Dim i = 3 * (y * img.ImageWidth + x)
        Return {img.ImageData(i), img.ImageData(i + 1), img.ImageData(i + 2)}
    End Function

    Public Function Near(actual As Integer(), expected As Integer(), tolerance As Integer) As Boolean
        For c = 0 To 2
            ' Each of the three channels must lie within tolerance on its own. Extra elements in
            ' either array are ignored.
            If Math.Abs(actual(c) - expected(c)) > tolerance Then Return False
        Next
        Return True
    End Function

End Module
