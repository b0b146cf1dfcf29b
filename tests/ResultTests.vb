''' <summary>
''' Checks the result classes without the engine. Plates and plate events sort and compare by plate
''' number, images by format and shape, and containers by code, while Clone yields copies whose
''' arrays, strings and nested objects can be changed without touching the original. It also checks
''' how FormatArabicPlateNumber orders Arabic-Indic digits against Latin letters.
''' </summary>
Public Class ResultTests

    Private Shared Function Plate(number As String) As ZalvinorPlateInfo
        ' Box and confidences are fixed, so two plates built here differ only in their number.
        Return New ZalvinorPlateInfo() With {.PlateNumber = number, .PlateBoundingBox = {1, 2, 3, 4}, .PlateCharsConfidence = {90.0, 80.0}}
    End Function

    Private Shared Function PlateEvent(number As String) As ZalvinorEventPlateInfo
        Return New ZalvinorEventPlateInfo() With {.PlateInfo = Plate(number), .AnalyticsInfo = New ZalvinorAnalytics(),
            .ImageInfo = Image(RGB_FORMAT, {1, 2, 3}, 1, 1)}
    End Function

    <Fact>
    Public Sub PlatesSortCompareAndCloneByNumber()
        Dim plates As New List(Of ZalvinorPlateInfo) From {Plate("XY999"), Plate("AB123"), Plate("MN456")}
        ' Sort goes through CompareTo, which orders by plate number.
        plates.Sort()
        Assert.Equal({"AB123", "MN456", "XY999"}, plates.Select(Function(p) p.PlateNumber))
        Dim other = Plate("AB123")
        other.RoiID = 3
        ' Equality ignores RoiID: other has RoiID 3 but the same number, so it still equals the
        ' first plate.
        Assert.True(plates(0).Equals(other))
        Assert.False(plates(1).Equals(other))

        ' The clone has its own box and confidence arrays, so writes to the copy leave the
        ' original's values of 1 and 90.0.
        Dim copy = CType(plates(0).Clone(), ZalvinorPlateInfo)
        copy.PlateBoundingBox(0) = 50
        copy.PlateCharsConfidence(0) = 1.0
        Assert.Equal({1, 2, 3, 4}, plates(0).PlateBoundingBox.Take(4))
        Assert.Equal(90.0, plates(0).PlateCharsConfidence(0))

        Dim events As New List(Of ZalvinorEventPlateInfo) From {PlateEvent("XY999"), PlateEvent("AB123")}
        events.Sort()
        Assert.Equal("AB123", events(0).PlateInfo.PlateNumber)
        ' Events compare and match by their plate number, so a freshly built event with the same
        ' number is equal.
        Assert.True(events(0).Equals(PlateEvent("AB123")))
        Dim eventCopy = CType(events(0).Clone(), ZalvinorEventPlateInfo)
        ' Event cloning reaches the nested plate, image and analytics. The original's colour
        ' remains Nothing, because it was never set.
        eventCopy.PlateInfo.PlateBoundingBox(0) = 50
        eventCopy.ImageInfo.ImageData(0) = 9
        eventCopy.AnalyticsInfo.VehicleColor = "red"
        Assert.Equal(1, events(0).PlateInfo.PlateBoundingBox(0))
        Assert.Equal(1, events(0).ImageInfo.ImageData(0))
        Assert.Null(events(0).AnalyticsInfo.VehicleColor)
    End Sub

    <Fact>
    Public Sub ArabicPlateNumbersSplitDigitsFromLetters()
        Dim digits = ChrW(&H661) & ChrW(&H662)
        ' For U+0661 U+0662 followed by AB: True keeps the digits first and reverses the letters
        ' to BA, while False puts the letters first as AB and the digits after. Digits alone are
        ' returned unchanged.
        Assert.Equal(digits & "BA", ZalvinorPlateInfo.FormatArabicPlateNumber(digits & "AB", True))
        Assert.Equal("AB" & digits, ZalvinorPlateInfo.FormatArabicPlateNumber(digits & "AB", False))
        Assert.Equal(digits, ZalvinorPlateInfo.FormatArabicPlateNumber(digits, True))
    End Sub

    <Fact>
    Public Sub ImagesCompareBySizeAndShapeAndCloneTheirBuffer()
        Dim small = Image(RGB_FORMAT, {1, 2, 3}, 1, 1), large = Image(RGB_FORMAT, {1, 2, 3, 4, 5, 6}, 2, 1)
        ' The 1x1 image with 3 bytes orders before the 2x1 image with 6 bytes.
        Assert.True(small.CompareTo(large) < 0)
        ' The pixel bytes do not affect equality, but the format and the width do.
        Assert.True(small.Equals(Image(RGB_FORMAT, {7, 8, 9}, 1, 1)))
        Assert.False(small.Equals(Image(JPEG_FORMAT, {1, 2, 3}, 1, 1)))
        Assert.False(small.Equals(Image(RGB_FORMAT, {1, 2, 3}, 3, 1)))
        Dim copy = CType(small.Clone(), ZalvinorImageInfo)
        Assert.True(copy.Equals(small))
        ' The copy holds the same bytes in its own buffer.
        Assert.Equal(New Byte() {1, 2, 3}, copy.ImageData)
        copy.ImageData(0) = 9
        Assert.Equal(1, small.ImageData(0))
    End Sub

    <Fact>
    Public Sub ContainersSortCompareAndCloneAndAnalyticsClone()
        ' The containers are built in reverse order so that sorting by ContainerCode has to move
        ' them.
        Dim codes = {"MSCU1234566", "CSQU3054383"}.Select(
            Function(c) New ZalvinorContainer6346Info() With {.ContainerCode = c, .CodesBoundingBox = {1, 2, 3, 4}}).ToList()
        codes.Sort()
        Assert.Equal("CSQU3054383", codes(0).ContainerCode)
        ' Equality goes by code alone, so a container without a box still matches.
        Assert.True(codes(0).Equals(New ZalvinorContainer6346Info() With {.ContainerCode = "CSQU3054383"}))
        Assert.False(codes(0).Equals(codes(1)))
        Dim copy = CType(codes(0).Clone(), ZalvinorContainer6346Info)
        Assert.Equal("CSQU3054383", copy.ContainerCode)
        copy.CodesBoundingBox(0) = 50
        Assert.Equal(1, codes(0).CodesBoundingBox(0))

        Dim analytics As New ZalvinorAnalytics() With {.VehicleDirection = 1, .VehicleSpeed = 42.5, .VehicleColor = "red"}
        ' The analytics clone carries direction, speed and colour. Reassigning the copy's colour
        ' leaves the original at "red".
        Dim analyticsCopy = CType(analytics.Clone(), ZalvinorAnalytics)
        Assert.Equal({1.0, 42.5}, {analyticsCopy.VehicleDirection, analyticsCopy.VehicleSpeed})
        Assert.Equal("red", analyticsCopy.VehicleColor)
        analyticsCopy.VehicleColor = "blue"
        Assert.Equal("red", analytics.VehicleColor)
    End Sub

End Class
