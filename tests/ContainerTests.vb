''' <summary>
''' Exercises the container-code engine, which has no instance id: initialize_containers starts one
''' global engine and shutdown_containers stops it. WithEngine brackets every test body with that
''' pair, and each body reads a frame and then queries the result of the last read through
''' get_container_info and get_container_num_codes_read. The tests cover refusal while stopped,
''' every raw and encoded input format, the control-digit check, the size-type flag, the minimum
''' height, rotation and a polygon region of interest. Most checks use data/container.jpg, which is
''' 360 by 160 pixels.
''' </summary>
Public Class ContainerTests

    ''' <summary>
    ''' These must match the size of container.jpg, because RgbOf decodes the whole frame and the
    ''' raw readers are given these dimensions.
    ''' </summary>
    Private Const W As Integer = 360, H As Integer = 160
    Private Shared ReadOnly Api As ZalvinorContainerApi = ZalvinorContainerApi.GetOcrInstance()
    Private Shared ReadOnly Code As Byte() = Data("container.jpg")

    ' Runs body on a started engine and shuts it down afterwards.
    Private Shared Sub WithEngine(body As Action, Optional sizeType As Boolean = True, Optional minHeight As Integer = 10)
        ' minHeight is the third argument: at 40 the sample yields no code, since its digits
        ' average 15 to 30 pixels high. With sizeType False, SizeTypeCode comes back empty. A
        ' successful start returns 1.
        Assert.Equal(1, Api.initialize_containers(0, 0, minHeight, 60, 0, sizeType, 0))
        Try
            body()
        Finally
            ' Runs in Finally so a failed assertion in the body does not leave the engine started
            ' for the next test, which EngineStartsAndStops expects to find stopped.
            Api.shutdown_containers()
        End Try
    End Sub

    <Fact>
    Public Sub EngineStartsAndStops()
        Assert.Same(Api, ZalvinorContainerApi.GetOcrInstance())
        ' While stopped, the engine reports not initialized, and both reads and queries return
        ' negative values.
        Assert.False(Api.is_container_initialized())
        Assert.True(Api.read_container_jpeg(Code) < 0)
        Assert.True(Api.get_container_num_codes_read() < 0)
        WithEngine(Sub() Assert.True(Api.is_container_initialized()))
        Assert.False(Api.is_container_initialized())
        ' A second shutdown is refused with a negative value.
        Assert.True(Api.shutdown_containers() < 0)
    End Sub

    <Fact>
    Public Sub CodesAreReadFromEveryFormat()
        Dim rgb = RgbOf("container.jpg", W, H)
        WithEngine(Sub()
                       ' The return value is the number of codes read from the frame.
                       Assert.Equal(1, Api.read_container_jpeg(Code))
                       Dim info = Api.get_container_info()
                       ' The 11-character code splits into a 4-letter owner, a 6-digit serial and
                       ' a final control digit of 3. The size-type code 22G1 is reported
                       ' separately, and OwnerCompany is empty.
                       Assert.Equal({"CSQU3054383", "CSQU", "305438", "22G1", ""},
                                    {info.ContainerCode, info.OwnerCode, info.SerialCode, info.SizeTypeCode, info.OwnerCompany})
                       Assert.Equal({3, 1, 11}, {info.ControlDigit, info.ConfidenceCorrectCode, info.NumDigits})
                       Assert.True(info.ReadConfidence > 50)
                       Assert.InRange(info.AverageDigitsHeight, 15, 30)
                       Dim box = info.CodesBoundingBox
                       ' box(0) and box(2) bound the code horizontally, and their difference is
                       ' its width of more than 200 pixels.
                       Assert.True(box(0) >= 25 AndAlso box(1) >= 30 AndAlso box(2) < 320 AndAlso box(3) <= 70 AndAlso box(2) - box(0) > 200)
                       Assert.True(Api.get_container_ocr_proc_time() >= 0)
                       ' Every raw frame is derived from the same decoded RGB, so all five reads
                       ' see identical pixels. The gray and YUV variants come from ToFormat.
                       Dim raw = {Api.read_containers_rgb(W, H, rgb),
                                  Api.read_container_gray8(W, H, ToFormat(rgb, W, H, ZalvinorImageInfo.OcrImageFormat.IMAGE_GRAY8)),
                                  Api.read_container_yuy2(W, H, ToFormat(rgb, W, H, ZalvinorImageInfo.OcrImageFormat.IMAGE_YUY2)),
                                  Api.read_container_uyvy(W, H, ToFormat(rgb, W, H, ZalvinorImageInfo.OcrImageFormat.IMAGE_UYVY)),
                                  Api.read_container_nv12(W, H, ToFormat(rgb, W, H, ZalvinorImageInfo.OcrImageFormat.IMAVE_NV12))}
                       Assert.Equal({1, 1, 1, 1, 1}, raw)
                       Assert.Equal("CSQU3054383", Api.get_container_info().ContainerCode)
                       ' The count and the info reflect the last read only, which here is the NV12
                       ' frame.
                       Assert.Equal(1, Api.get_container_num_codes_read())
                       ' The negative frame: a light code on a dark container.
                       Assert.Equal(1, Api.read_containers_rgb(W, H, rgb.Select(Function(v) CByte(255 - v)).ToArray()))
                       info = Api.get_container_info()
                       Assert.Equal({"CSQU3054383", "22G1"}, {info.ContainerCode, info.SizeTypeCode})
                       Assert.Equal(1, info.ConfidenceCorrectCode)
                       Assert.Equal(box, info.CodesBoundingBox)
                   End Sub)
    End Sub

    <Fact>
    Public Sub CodeRulesAndMisses()
        WithEngine(Sub()
                       Assert.Equal(1, Api.read_container_jpeg(Data("container_bad.jpg")))
                       Dim info = Api.get_container_info()
                       ' container_bad.jpg is still read with a return of 1, but it reports
                       ' control digit 4 with ConfidenceCorrectCode 0, so a failed check marks the
                       ' result rather than dropping it.
                       Assert.Equal({4, 0}, {info.ControlDigit, info.ConfidenceCorrectCode})
                       ' A blank 64 by 64 gray frame reads 0 codes and replaces the previous
                       ' result, so the info becomes Nothing and the count becomes 0.
                       Assert.Equal(0, Api.read_container_gray8(64, 64, New Byte(64 * 64 - 1) {}))
                       Assert.Null(Api.get_container_info())
                       Assert.Equal(0, Api.get_container_num_codes_read())
                   End Sub)
        WithEngine(Sub()
                       Api.read_container_jpeg(Code)
                       Assert.Equal("", Api.get_container_info().SizeTypeCode)
                   End Sub, sizeType:=False)
        ' A minimum height of 40 is above the 15 to 30 pixel digit height of the sample, so
        ' nothing is read.
        WithEngine(Sub() Assert.Equal(0, Api.read_container_jpeg(Code)), minHeight:=40)
    End Sub

    <Fact>
    Public Sub SlantCorrectionIsAccepted()
        ' The test checks only that the call is accepted with a return of 1.
        WithEngine(Sub() Assert.Equal(1, Api.enable_container_slant_correction(True)))
    End Sub

    <Fact>
    Public Sub RotationTurnsTheFrameBeforeReading()
        Dim turned(200000) As Byte, tw, th As Integer
        ' Rotation code 3 turns the sample a quarter counter-clockwise into a new JPEG. The
        ' oversized buffer is then trimmed to the returned byte count, and tw and th receive the
        ' turned size.
        Array.Resize(turned, ZallaTixApi.util_compress_image(JPEG_FORMAT, Code, Code.Length, 0, 0, 3, 95, turned, tw, th))
        WithEngine(Sub()
                       ' The turned frame reads nothing until rotation code 1 turns it back. A
                       ' code of 4 lies outside the accepted codes and is refused.
                       Assert.Equal(0, Api.read_container_jpeg(turned))
                       Assert.Equal(1, Api.apply_container_image_rotation(1))
                       Assert.Equal(1, Api.read_container_jpeg(turned))
                       Assert.True(Api.apply_container_image_rotation(4) < 0)
                   End Sub)
    End Sub

    <Fact>
    Public Sub RegionOfInterestLimitsWhereCodesAreRead()
        WithEngine(Sub()
                       ' The ROI is given as flat x,y pairs with a point count: this rectangle
                       ' spans rows 0 to 80 and holds the code, whose top is at most 70. The next
                       ' triangle starts at row 90 and leaves the code out. An empty array with a
                       ' count of 0 removes the restriction.
                       Assert.Equal(1, Api.set_container_polygon_roi({0, 0, 359, 0, 359, 80, 0, 80}, 4, 0))
                       Assert.Equal(1, Api.read_container_jpeg(Code))
                       Api.set_container_polygon_roi({0, 90, 359, 90, 180, 159}, 3, 0)
                       Assert.Equal(0, Api.read_container_jpeg(Code))
                       Assert.Equal(1, Api.set_container_polygon_roi({}, 0, 0))
                       Assert.Equal(1, Api.read_container_jpeg(Code))
                   End Sub)
    End Sub

End Class
