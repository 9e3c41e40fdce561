Imports System.IO
Imports Xunit
Imports OcrImageFormat = evlatia.ZalvinorImageInfo.OcrImageFormat

''' <summary> Engine settings: ROIs, rotation, resizing, the direction filter, MMC analytics and the debug file. </summary>
Public Class SettingsTests
    Inherits EngineTest

    ' The stand-in's constants (see the README).
    Private Const ROI_LICENSE_PLATES As Integer = 1
    ''' <summary>
    ''' Passed as the ROI type of add_polygon_roi.
    ''' </summary>
    Private Const ROI_VEHICLE_OUT As Integer = 2
    ''' <summary>
    ''' Compared with Analytics.VehicleDirection.
    ''' </summary>
    Private Const UNKNOWN_DIRECTION As Integer = 0
    Private Const APPROACHING As Integer = 1

    Private ReadOnly _one As Byte() = Decode(Jpeg("one.jpg"), OcrImageFormat.IMAGE_RGB)
    ' one.jpg with the plate 40 rows lower: its centre goes from y 110 to y 150.
    Private ReadOnly _one_lower As Byte() = MoveDown(_one, ONE_WIDTH, 40)

    ''' <summary>
    ''' No time stamp is passed, so every read uses the reader's default.
    ''' </summary>
    Private Function ReadOne(ByVal id As Integer, ByVal frame As Byte()) As Integer
        Return Api.read_plate_rgb(id, ONE_WIDTH, ONE_HEIGHT, frame)
    End Function

    ''' <summary>
    ''' The rectangle (10, 10)-(270, 90) holds only 4729KPT of two.jpg, and the plate carries the
    ''' ROI id 5. After removal both plates return, with RoiID -1 for no ROI. Errors are negative:
    ''' two points, type 9, a repeated id 6, removing id 5 twice, and the unknown instance 99.
    ''' </summary>
    <Fact>
    Public Sub LicensePlateRoi_KeepsThePlatesInside()
        Dim id As Integer = Init()
        Assert.Equal(0, Api.add_polygon_roi(id, 5, {10, 10, 270, 10, 270, 90, 10, 90}, 4, ROI_LICENSE_PLATES))
        Assert.Equal(1, Api.read_plate_jpeg(id, Jpeg("two.jpg")))
        Assert.Equal("4729KPT", Plates(id)(0).Plate.PlateNumber)
        Assert.Equal(5, Plates(id)(0).Plate.RoiID)

        Assert.Equal(0, Api.remove_polygon_roi(id, 5))
        Assert.Equal(2, Api.read_plate_jpeg(id, Jpeg("two.jpg")))
        Assert.Equal(-1, Plates(id)(0).Plate.RoiID)

        Assert.True(Api.add_polygon_roi(id, 6, {10, 10, 270, 10}, 2, ROI_LICENSE_PLATES) < 0)
        Assert.True(Api.add_polygon_roi(id, 6, {10, 10, 270, 10, 270, 90}, 3, 9) < 0)
        Assert.Equal(0, Api.add_polygon_roi(id, 6, {10, 10, 270, 10, 270, 90}, 3, ROI_VEHICLE_OUT))
        Assert.True(Api.add_polygon_roi(id, 6, {10, 10, 270, 10, 270, 90}, 3, ROI_VEHICLE_OUT) < 0)
        Assert.True(Api.remove_polygon_roi(id, 5) < 0)
        Assert.True(Api.add_polygon_roi(99, 7, {10, 10, 270, 10, 270, 90}, 3, ROI_VEHICLE_OUT) < 0)
    End Sub

    ''' <summary>
    ''' The band covers rows 130 to 199 across the full width. The plate's centre is at y 110 in
    ''' _one, outside the band, and at y 150 in _one_lower, inside it. Crossing reads 0 on the first
    ''' sighting, 1 on moving in and -1 on moving back out. This zone never sets RoiID.
    ''' </summary>
    <Fact>
    Public Sub VehicleOutRoi_GivesTheCrossing()
        Dim id As Integer = Init()
        Assert.Equal(0, Api.add_polygon_roi(id, 1, {0, 130, 359, 130, 359, 199, 0, 199}, 4, ROI_VEHICLE_OUT))
        Assert.Equal(1, ReadOne(id, _one))
        Assert.Equal(0, Plates(id)(0).Analytics.RoiCrossing)
        Assert.Equal(1, ReadOne(id, _one_lower))
        Assert.Equal(1, Plates(id)(0).Analytics.RoiCrossing)
        Assert.Equal(-1, Plates(id)(0).Plate.RoiID)
        Assert.Equal(1, ReadOne(id, _one))
        Assert.Equal(-1, Plates(id)(0).Analytics.RoiCrossing)
    End Sub

    ''' <summary>
    ''' The turned frame is 200 wide and 360 tall. Read as it is, it yields no plate. After
    ''' apply_image_rotation with 1 the plate is found, and the value 7 is refused.
    ''' </summary>
    <Fact>
    Public Sub Rotation_UndoesATurnedFrame()
        Dim id As Integer = Init()
        Dim turned As Byte() = TurnCounterClockwise(_one, ONE_WIDTH, ONE_HEIGHT)
        Assert.Equal(0, Api.read_plate_rgb(id, ONE_HEIGHT, ONE_WIDTH, turned))

        Assert.Equal(0, Api.apply_image_rotation(id, 1))
        Assert.Equal(1, Api.read_plate_rgb(id, ONE_HEIGHT, ONE_WIDTH, turned))
        Assert.Equal("4729KPT", Plates(id)(0).Plate.PlateNumber)
        Assert.True(Api.apply_image_rotation(id, 7) < 0)
    End Sub

    ''' <summary>
    ''' The frame is decoded at 720 x 400 and scaled to 360 x 200 before reading, so the box comes
    ''' back in the smaller frame's coordinates and fits the same ranges as the plain read. A size
    ''' of 0 x 0 is refused.
    ''' </summary>
    <Fact>
    Public Sub Resizing_ScalesALargeFrameDown()
        Dim id As Integer = Init()
        Dim large As Byte() = Decode(Jpeg("one.jpg"), OcrImageFormat.IMAGE_RGB, 2 * ONE_WIDTH, 2 * ONE_HEIGHT)
        Assert.Equal(0, Api.apply_image_resizing(id, ONE_WIDTH, ONE_HEIGHT))
        Assert.Equal(1, Api.read_plate_rgb(id, 2 * ONE_WIDTH, 2 * ONE_HEIGHT, large))

        Dim box As Integer() = Plates(id)(0).Plate.PlateBoundingBox
        Assert.Equal("4729KPT", Plates(id)(0).Plate.PlateNumber)
        Assert.InRange(box(0), 60, 90)
        Assert.InRange(box(3), 115, 140)
        Assert.True(Api.apply_image_resizing(id, 0, 0) < 0)
    End Sub

    ''' <summary>
    ''' The first read has no earlier position, so it passes. The move down, reported as APPROACHING
    ''' in the MMC test, is dropped under these flags. The instance 99 is refused.
    ''' </summary>
    <Fact>
    Public Sub DirectionFilter_DropsTheFilteredDirection()
        Dim id As Integer = Init()
        Assert.Equal(0, Api.ocr_filter_plate_result_by_vehicle_direction(id, True, False, True))
        Assert.Equal(1, ReadOne(id, _one))
        Assert.Equal(0, ReadOne(id, _one_lower))
        Assert.True(Api.ocr_filter_plate_result_by_vehicle_direction(99, True, True, True) < 0)
    End Sub

    ''' <summary>
    ''' Until ocr_config_mmc succeeds, VehicleColor stays empty; a missing folder makes it fail with
    ''' a negative value. Once it is set up with an existing folder, the colour becomes "red".
    ''' Direction stays unknown on the first sighting and becomes APPROACHING after the plate moves
    ''' down.
    ''' </summary>
    <Fact>
    Public Sub AnalyticsMMC_GivesColourAndDirection()
        Dim id As Integer = Init()
        Dim settings As New ZalvinorInitMMC With {.AnalyticType = 1, .AnalyticsQuality = 1, .MinGlobalConfidence = 50}
        Assert.True(Api.ocr_config_mmc(id, settings, Path.Combine(Path.GetTempPath(), "no-such-folder")) < 0)
        Assert.Equal(1, ReadOne(id, _one))
        Assert.Equal("", Plates(id)(0).Analytics.VehicleColor)

        Assert.Equal(0, Api.ocr_config_mmc(id, settings, Path.GetTempPath()))
        Assert.Equal(1, ReadOne(id, _one))
        Assert.Equal("red", Plates(id)(0).Analytics.VehicleColor)
        Assert.Equal(UNKNOWN_DIRECTION, Plates(id)(0).Analytics.VehicleDirection)
        Assert.Equal(1, ReadOne(id, _one_lower))
        Assert.Equal(APPROACHING, Plates(id)(0).Analytics.VehicleDirection)
        Assert.Equal(1, Plates(id)(0).Analytics.GrammarStrictMatch)
    End Sub

    ''' <summary>
    ''' Each read while the file is set writes one line, its time stamp followed by the plate.
    ''' Setting "" ends the writing before the file is read. A path inside a missing folder is
    ''' refused with False. Finally deletes the temporary file even when an assert fails.
    ''' </summary>
    <Fact>
    Public Sub DebugFile_GetsALineAPerRead()
        Dim file_name As String = Path.GetTempFileName()
        Dim id As Integer = Init()
        Try
            Assert.True(Api.set_file_name_debug(file_name))
            Api.read_plate_rgb(id, ONE_WIDTH, ONE_HEIGHT, _one, 4321)
            Assert.True(Api.set_file_name_debug(""))
            Assert.Equal("4321 4729KPT", File.ReadAllText(file_name).Trim())
            Assert.False(Api.set_file_name_debug(Path.Combine(file_name & ".missing", "debug.txt")))
        Finally
            File.Delete(file_name)
        End Try
    End Sub

End Class
