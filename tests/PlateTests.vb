''' <summary>
''' Exercises the plate engine through its instance ids. Start calls initialize with fixed tuning
''' values, WithEngine brackets a test with Start and shutdown, and Plates and ReadOne collect the
''' results of the last read through get_num_plates_read and get_plate_info. Most tests read
''' data/plate.jpg (Far), which is 320 by 200 pixels, or plate_near.jpg (Near). Several features —
''' motion, direction, speed and the multiplate reader — depend on earlier reads on the same
''' instance, so the order of reads inside a test matters.
''' </summary>
Public Class PlateTests

    Private Const W As Integer = 320, H As Integer = 200
    Private Shared ReadOnly Api As ZalvinorAlprApi = ZalvinorAlprApi.GetOcrInstance()
    Private Shared ReadOnly Far As Byte() = Data("plate.jpg"), Near As Byte() = Data("plate_near.jpg")

    ''' <summary>
    ''' Nothing for countries or states becomes an empty array, so the matching count passed is 0.
    ''' The return is a positive instance id, or a negative value on refusal.
    ''' </summary>
    Private Shared Function Start(Optional mode As ZalvinorAlprApi.enumOperMode = ZalvinorAlprApi.enumOperMode.MODE_SYNCHRONOUS,
                                  Optional countries As Integer() = Nothing, Optional states As Integer() = Nothing) As Integer
        countries = If(countries, New Integer() {})
        states = If(states, New Integer() {})
        Return Api.initialize(mode, countries, countries.Length, states, states.Length, 0, 0, 10, 60, 50, 0, False, 4, 10,
                              0, 0, 0, 0, False, False)
    End Function

    ' Runs body on a new synchronous instance and shuts it down afterwards.
    Private Shared Sub WithEngine(body As Action(Of Integer), Optional countries As Integer() = Nothing, Optional states As Integer() = Nothing)
        Dim id = Start(countries:=countries, states:=states)
        Assert.True(id > 0)
        Try
            body(id)
        Finally
            ' Runs in Finally so a failing test does not keep one of the four instance slots in
            ' use.
            Api.shutdown(id)
        End Try
    End Sub

    ''' <summary>
    ''' Returns the plates of the last read in index order. A negative count from a dead id leaves
    ''' the list empty.
    ''' </summary>
    Private Shared Function Plates(id As Integer) As List(Of (Plate As ZalvinorPlateInfo, Analytics As ZalvinorAnalytics))
        Dim found As New List(Of (ZalvinorPlateInfo, ZalvinorAnalytics))
        For i = 0 To Api.get_num_plates_read(id) - 1
            Dim p As New ZalvinorPlateInfo(), a As New ZalvinorAnalytics()
            Assert.True(Api.get_plate_info(id, i, p, a))
            found.Add((p, a))
        Next
        Return found
    End Function

    ''' <summary>
    ''' Asserts that the read found exactly one plate and returns it. stamp is passed as the frame's
    ''' timestamp, which the speed test relies on.
    ''' </summary>
    Private Shared Function ReadOne(id As Integer, jpeg As Byte(), Optional stamp As Long = 0) As (Plate As ZalvinorPlateInfo, Analytics As ZalvinorAnalytics)
        Assert.Equal(1, Api.read_plate_jpeg(id, jpeg, stamp))
        Return Plates(id).Single()
    End Function

    <Fact>
    Public Sub InstancesStartStopAndKeepTheirLimit()
        Assert.Same(Api, ZalvinorAlprApi.GetOcrInstance())
        ' Four instances may be live at once: a fifth Start is refused, and the four ids must all
        ' differ.
        Assert.Equal(4, Api.get_max_num_instances())
        Dim ids = Enumerable.Range(0, 4).Select(Function(i) Start()).ToList()
        Assert.All(ids, Sub(id) Assert.True(Api.is_initialized(id)))
        Assert.Equal(4, ids.Distinct().Count())
        Assert.True(Start() < 0)
        ' Each shutdown of a live id returns 1.
        ids.ForEach(Sub(id) Assert.Equal(1, Api.shutdown(id)))
        Assert.False(Api.is_initialized(ids(0)))
        ' An operation mode of 3 is refused with a negative id.
        Assert.True(Start(CType(3, ZalvinorAlprApi.enumOperMode)) < 0)
        ' Calls with an id that isn't live are refused.
        Assert.True(Api.read_plate_jpeg(ids(0), Far) < 0)
        Assert.True(Api.get_num_plates_read(ids(0)) < 0)
        Assert.True(Api.shutdown(ids(0)) < 0)
        Assert.True(Api.enable_motion_detection(ids(0), True) < 0)
    End Sub

    <Fact>
    Public Sub RawFramesOfEveryFormatAreRead()
        Dim rgb = RgbOf("plate.jpg", W, H)
        WithEngine(Sub(id)
                       ' Each raw format is paired with its reader. The RGB frame is passed as
                       ' decoded, while every other format is converted by ToFormat, so all
                       ' readers see the same picture.
                       Dim readers As New Dictionary(Of ZalvinorImageInfo.OcrImageFormat, Func(Of Byte(), Integer)) From {
                           {ZalvinorImageInfo.OcrImageFormat.IMAGE_RGB, Function(b) Api.read_plate_rgb(id, W, H, b)},
                           {ZalvinorImageInfo.OcrImageFormat.IMAGE_GRAY8, Function(b) Api.read_plate_gray8(id, W, H, b)},
                           {ZalvinorImageInfo.OcrImageFormat.IMAGE_YUY2, Function(b) Api.read_plate_yuy2(id, W, H, b)},
                           {ZalvinorImageInfo.OcrImageFormat.IMAGE_UYVY, Function(b) Api.read_plate_uyvy(id, W, H, b)},
                           {ZalvinorImageInfo.OcrImageFormat.IMAVE_I420, Function(b) Api.read_plate_i420(id, W, H, b)},
                           {ZalvinorImageInfo.OcrImageFormat.IMAVE_NV12, Function(b) Api.read_plate_nv12(id, W, H, b)},
                           {ZalvinorImageInfo.OcrImageFormat.IMAVE_BAYER_RGGB, Function(b) Api.read_plate_bayer_rggb(id, W, H, b)}}
                       For Each reader In readers
                           Dim frame = If(reader.Key = ZalvinorImageInfo.OcrImageFormat.IMAGE_RGB, rgb, ToFormat(rgb, W, H, reader.Key))
                           Assert.Equal(1, reader.Value(frame))
                           Assert.Equal(1, Api.get_num_plates_read(id))
                           Dim p As New ZalvinorPlateInfo(), a As New ZalvinorAnalytics()
                           Assert.True(Api.get_plate_info(id, 0, p, a))
                           Assert.Equal({"AB123CD", "AB123CD"}, {p.PlateNumber, p.PlateNumberAscii})
                           ' The plate has 7 characters on 1 row. RoiID is -1 when no region of
                           ' interest is set.
                           Assert.Equal({7, 1, -1}, {p.PlateNumChars, p.PlateNumRows, p.RoiID})
                           ' The character confidences have a slot beyond the 7 characters read,
                           ' and that slot is 0.
                           Assert.True(p.PlateConfidence >= 50 AndAlso p.PlateCharsConfidence(6) > 0 AndAlso p.PlateCharsConfidence(7) = 0)
                           Assert.InRange(p.AverageCharsHeight, 15, 30)
                           Dim box = p.PlateBoundingBox
                           Assert.True(box(0) >= 70 AndAlso box(1) >= 120 AndAlso box(2) <= 250 AndAlso box(3) <= 160 AndAlso box(2) - box(0) > 100)
                           ' An index past the last plate returns False.
                           Assert.False(Api.get_plate_info(id, 1, p, a))
                           Assert.True(Api.get_ocr_proc_time(id) >= 0)
                       Next
                   End Sub)
    End Sub

    <Fact>
    Public Sub EncodedImagesAreRead()
        WithEngine(Sub(id)
                       Assert.Equal("AB123CD", ReadOne(id, Far).Plate.PlateNumber)
                       Assert.Equal(1, Api.read_plate_BMP24(id, Data("plate.bmp")))
                       Assert.Equal("AB123CD", Plates(id).Single().Plate.PlateNumber)
                   End Sub)
    End Sub

    <Fact>
    Public Sub AsynchronousModeSendsEachPlateToTheHandler()
        Dim events As New List(Of ZalvinorEventPlateInfo)
        ' The handler is registered before Start, and events is only inspected after shutdown.
        Api.ocr_set_new_plate_results_callback(Sub(e) events.Add(e))
        Dim id = Start(ZalvinorAlprApi.enumOperMode.MODE_ASYNCHRONOUS)
        Try
            ' In asynchronous mode the read still returns 1. The timestamp 1234 and counter 7 come
            ' back unchanged in the event.
            Assert.Equal(1, Api.read_plate_jpeg(id, Far, 1234, 7))
        Finally
            Api.shutdown(id)
        End Try
        Dim e0 = events.Single()
        Assert.Equal({CLng(id), 1234, 7}, {e0.OcrId, e0.TimeStamp, e0.TimeCounter})
        Assert.Equal("AB123CD", e0.PlateInfo.PlateNumber)
        Assert.Equal(0, e0.AnalyticsInfo.VehicleDirection)
        With e0.ImageInfo
            ' The event carries the submitted JPEG bytes with format, size and dimensions filled
            ' in.
            Assert.Equal({JPEG_FORMAT, W, H, Far.Length}, {CInt(.ImageFormat), .ImageWidth, .ImageHeight, .ImageSize})
            Assert.Equal(Far, .ImageData)
        End With
    End Sub

    <Fact>
    Public Sub PlateExceptionsReplaceWhileEnabled()
        WithEngine(Sub(id)
                       ' While the exception is enabled, a read of AB123CD is reported as ZZ9 in
                       ' both number fields, with PlateNumChars recounted to 3. Calling again with
                       ' False restores the plain reading.
                       Assert.Equal(1, Api.add_plate_exception(id, "AB123CD", "ZZ9", True))
                       Dim p = ReadOne(id, Far).Plate
                       Assert.Equal({"ZZ9", "ZZ9"}, {p.PlateNumber, p.PlateNumberAscii})
                       Assert.Equal(3, p.PlateNumChars)
                       Api.add_plate_exception(id, "AB123CD", "ZZ9", False)
                       Assert.Equal("AB123CD", ReadOne(id, Far).Plate.PlateNumber)
                   End Sub)
    End Sub

    <Fact>
    Public Sub RegionsOfInterestLimitWhereAndTagPlates()
        WithEngine(Sub(id)
                       ' Region 5 covers rows 100 to 199 and holds the plate, whose box lies
                       ' within rows 120 to 160, so the plate is tagged with RoiID 5. The triangle
                       ' of region 6 spans rows 0 to 90 and misses the plate, so the read finds
                       ' nothing. After region 6 is removed, the tag is -1 again.
                       Assert.Equal(1, Api.add_polygon_roi(id, 5, {0, 100, 319, 100, 319, 199, 0, 199}, 4, 0))
                       Assert.Equal(5, ReadOne(id, Far).Plate.RoiID)
                       Api.remove_polygon_roi(id, 5)
                       Api.add_polygon_roi(id, 6, {0, 0, 319, 0, 160, 90}, 3, 0)
                       Assert.Equal(0, Api.read_plate_jpeg(id, Far))
                       Api.remove_polygon_roi(id, 6)
                       Assert.Equal(-1, ReadOne(id, Far).Plate.RoiID)
                   End Sub)
    End Sub

    <Fact>
    Public Sub RotationTurnsTheFrameBeforeReading()
        ' The frame turned a quarter counter-clockwise (code 3), read with a quarter clockwise (code 1).
        Dim turned(200000) As Byte, tw, th As Integer
        ' n is the size of the turned JPEG, and tw and th receive its dimensions.
        Dim n = ZallaTixApi.util_compress_image(JPEG_FORMAT, Far, Far.Length, 0, 0, 3, 95, turned, tw, th)
        Array.Resize(turned, n)
        WithEngine(Sub(id)
                       Assert.Equal(0, Api.read_plate_jpeg(id, turned))
                       Assert.Equal(1, Api.apply_image_rotation(id, 1))
                       Assert.Equal("AB123CD", ReadOne(id, turned).Plate.PlateNumber)
                       ' Rotation code 4 is refused.
                       Assert.True(Api.apply_image_rotation(id, 4) < 0)
                   End Sub)
    End Sub

    <Fact>
    Public Sub MultiplateReaderWaitsForOccurrences()
        WithEngine(Sub(id)
                       ' With these settings the first sighting is withheld (0 plates). The second
                       ' and third sightings are reported, and MultiplateRate counts sightings: 2,
                       ' then 3.
                       Assert.Equal(1, Api.configure_multiplate_reader(id, 2, 5, 1000, 0))
                       Assert.Equal(0, Api.read_plate_jpeg(id, Far))
                       Assert.Equal(2, ReadOne(id, Far).Plate.MultiplateRate)
                       Assert.Equal(3, ReadOne(id, Far).Plate.MultiplateRate)
                   End Sub)
    End Sub

    <Fact>
    Public Sub MotionDetectionSkipsStillFrames()
        WithEngine(Sub(id)
                       ' With motion detection on, an identical repeated frame reads 0 plates,
                       ' while a changed frame (Near) reads 1. Once detection is off, a repeated
                       ' Near frame is read again.
                       Assert.Equal(1, Api.enable_motion_detection(id, True))
                       Assert.Equal(1, Api.read_plate_jpeg(id, Far))
                       Assert.Equal(0, Api.read_plate_jpeg(id, Far))
                       Assert.Equal(1, Api.read_plate_jpeg(id, Near))
                       Api.enable_motion_detection(id, False)
                       Assert.Equal(1, Api.read_plate_jpeg(id, Near))
                   End Sub)
    End Sub

    <Fact>
    Public Sub MultipleCountriesBalanceIsAccepted()
        WithEngine(Sub(id) Assert.Equal(1, Api.enable_multiple_countries_balance(id, True)))
    End Sub

    <Fact>
    Public Sub SceneLightIntensityIsTheMeanBrightness()
        WithEngine(Sub(id)
                       For Each level In {90, 200}
                           ' A uniform 64 by 64 frame at a single level holds no plate. Its
                           ' reported intensity equals the level exactly, as the mean of identical
                           ' pixels.
                           Api.read_plate_gray8(id, 64, 64, Enumerable.Repeat(CByte(level), 64 * 64).ToArray())
                           Assert.Equal(level, Api.get_scene_light_intensity(id))
                       Next
                   End Sub)
    End Sub

    <Fact>
    Public Sub CountriesAndStatesNameThePlates()
        ' The instance and static lookups give the same kind of code: "spain" maps to 724 and
        ' "Texas" to 48, and an unknown name gives a negative value.
        Assert.Equal(724, Api.get_world_country_state_code("spain"))
        Assert.Equal(48, ZalvinorAlprApi.ocrGetWorldCountryStateCode("Texas"))
        Assert.True(Api.get_world_country_state_code("Atlantis") < 0)
        WithEngine(Sub(id)
                       Dim p = ReadOne(id, Far).Plate
                       ' With country 724 and state 48 configured, the plate is named Spain and
                       ' Texas. Without any configured, both names are empty strings.
                       Assert.Equal({"Spain", "Texas"}, {p.PlateCountry, p.PlateState})
                   End Sub, {724, 250}, {48})
        WithEngine(Sub(id) Assert.Equal({"", ""}, {ReadOne(id, Far).Plate.PlateCountry, Plates(id)(0).Plate.PlateState}))
    End Sub

    <Fact>
    Public Sub DirectionFollowsTheBoxAndFilters()
        WithEngine(Sub(id)
                       ' The first read has no earlier box and reports 0. Near after Far reports
                       ' 1, and Far after Near reports 2, so the direction follows the box change
                       ' between consecutive reads.
                       Assert.Equal(0, ReadOne(id, Far).Analytics.VehicleDirection)
                       Assert.Equal(1, ReadOne(id, Near).Analytics.VehicleDirection)
                       Assert.Equal(2, ReadOne(id, Far).Analytics.VehicleDirection)
                       ' With these flags a direction-1 read is kept, while a direction-2 read is
                       ' dropped and the read returns 0.
                       Assert.Equal(1, Api.ocr_filter_plate_result_by_vehicle_direction(id, False, True, True))
                       Assert.Equal(1, ReadOne(id, Near).Analytics.VehicleDirection)
                       Assert.Equal(0, Api.read_plate_jpeg(id, Far))
                   End Sub)
    End Sub

    <Fact>
    Public Sub SpeedComesFromTheGroundDistanceOverTime()
        WithEngine(Sub(id)
                       ReadOne(id, Far, 0)
                       ' Before ocr_config_ispeed is called, speed stays 0.0 even though the box
                       ' moves.
                       Assert.Equal(0.0, ReadOne(id, Near, 100).Analytics.VehicleSpeed)
                       ' A 3x3 matrix with 0.01 on the first two diagonal entries and 1 on the
                       ' last scales pixel coordinates by 0.01, so each pixel counts as 0.01
                       ' metres. The same matrix is given for all three arguments.
                       Dim toGround = {0.01, 0, 0, 0, 0.01, 0, 0, 0, 1.0}
                       Assert.Equal(1, Api.ocr_config_ispeed(id, 0, 0, 0, toGround, toGround, toGround))
                       Dim a = ReadOne(id, Far, 200).Plate.PlateBoundingBox.ToArray()
                       Dim b = ReadOne(id, Near, 300)
                       Dim c = b.Plate.PlateBoundingBox
                       ' The distance is taken between the two box centres. For example, centres
                       ' 50 pixels apart give 0.5 metres, and over the 100-unit stamp gap the
                       ' expected speed is 0.5 / 100 * 3600 = 18.
                       Dim metres = 0.01 * Math.Sqrt(((c(0) + c(2)) / 2 - (a(0) + a(2)) / 2) ^ 2 + ((c(1) + c(3)) / 2 - (a(1) + a(3)) / 2) ^ 2)
                       Assert.True(metres > 0)
                       Assert.Equal(metres / 100 * 3600, b.Analytics.VehicleSpeed, 6)
                   End Sub)
    End Sub

    <Fact>
    Public Sub VehicleColourOnReadsAndAlone()
        WithEngine(Sub(id)
                       ' Colour stays empty until ocr_config_mmc is called. After that the read
                       ' reports "red", with make and model empty.
                       Assert.Equal("", ReadOne(id, Far).Analytics.VehicleColor)
                       Assert.Equal(1, Api.ocr_config_mmc(id, 0, 0))
                       Dim a = ReadOne(id, Far).Analytics
                       Assert.Equal({"red", "", ""}, {a.VehicleColor, a.VehicleMake, a.VehicleModel})
                       Dim alone As New ZalvinorAnalytics()
                       ' Analyses only the given box of the JPEG, without reading the plate. It
                       ' fills direction 2 and the colour red into the supplied analytics.
                       Assert.True(Api.ocr_analyze_mmc_alone(id, Image(JPEG_FORMAT, Far, W, H), {80, 125, 230, 155}, 25, 2, alone))
                       Assert.Equal(2, alone.VehicleDirection)
                       Assert.Equal("red", alone.VehicleColor)
                   End Sub)
    End Sub

End Class
