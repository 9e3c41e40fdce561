Imports System.Threading
Imports Xunit
Imports OcrImageFormat = evlatia.ZalvinorImageInfo.OcrImageFormat

''' <summary> Reading plates: the ten frame formats, results by call and by callback, the reading settings. </summary>
Public Class ReadingTests
    Inherits EngineTest

    ''' <summary>
    ''' xUnit builds a new class instance for each test, so this 360 x 200 x 3 RGB decode runs once
    ''' per test.
    ''' </summary>
    Private ReadOnly _one As Byte() = Decode(Jpeg("one.jpg"), OcrImageFormat.IMAGE_RGB)

    ''' <summary>
    ''' Raw formats are built from _one by Convert and passed with their size. The JPEG reader gets
    ''' the file bytes as they are. The BMP reader gets a BMP24 made by util_resize_image. In either
    ''' case the frame carries its own size. The return value is the count of plates read.
    ''' </summary>
    Private Function Read(ByVal id As Integer, ByVal format As OcrImageFormat, Optional ByVal time_stamp As Long = 0) As Integer
        Dim frame As Byte() = Convert(_one, ONE_WIDTH, ONE_HEIGHT, format)
        Select Case format
            Case OcrImageFormat.IMAGE_GRAY8 : Return Api.read_plate_gray8(id, ONE_WIDTH, ONE_HEIGHT, frame, time_stamp)
            Case OcrImageFormat.IMAGE_RGB : Return Api.read_plate_rgb(id, ONE_WIDTH, ONE_HEIGHT, frame, time_stamp)
            Case OcrImageFormat.IMAGE_UYVY : Return Api.read_plate_uyvy(id, ONE_WIDTH, ONE_HEIGHT, frame, time_stamp)
            Case OcrImageFormat.IMAGE_YUY2 : Return Api.read_plate_yuy2(id, ONE_WIDTH, ONE_HEIGHT, frame, time_stamp)
            Case OcrImageFormat.IMAVE_I420 : Return Api.read_plate_i420(id, ONE_WIDTH, ONE_HEIGHT, frame, time_stamp)
            Case OcrImageFormat.IMAVE_NV12 : Return Api.read_plate_nv12(id, ONE_WIDTH, ONE_HEIGHT, frame, time_stamp)
            Case OcrImageFormat.IMAVE_NV21 : Return Api.read_plate_nv21(id, ONE_WIDTH, ONE_HEIGHT, frame, time_stamp)
            Case OcrImageFormat.IMAVE_BAYER_RGGB : Return Api.read_plate_bayer_rggb(id, ONE_WIDTH, ONE_HEIGHT, frame, time_stamp)
            Case OcrImageFormat.IMAGE_JPEG : Return Api.read_plate_jpeg(id, Jpeg("one.jpg"), time_stamp)
            Case Else : Return Api.read_plate_BMP24(id, Decode(Jpeg("one.jpg"), OcrImageFormat.IMAGE_BMP24), time_stamp)
        End Select
    End Function

    ''' <summary>
    ''' All ten formats must yield the same plate, text, country, formatting and box, within the
    ''' ranges below. GrammarStrictMatch 1 marks a plate that fits its country's pattern.
    ''' </summary>
    <Theory>
    <InlineData(OcrImageFormat.IMAGE_GRAY8)>
    <InlineData(OcrImageFormat.IMAGE_RGB)>
    <InlineData(OcrImageFormat.IMAGE_BMP24)>
    <InlineData(OcrImageFormat.IMAGE_JPEG)>
    <InlineData(OcrImageFormat.IMAGE_UYVY)>
    <InlineData(OcrImageFormat.IMAGE_YUY2)>
    <InlineData(OcrImageFormat.IMAVE_NV12)>
    <InlineData(OcrImageFormat.IMAVE_I420)>
    <InlineData(OcrImageFormat.IMAVE_BAYER_RGGB)>
    <InlineData(OcrImageFormat.IMAVE_NV21)>
    Public Sub ReadPlate_ReadsTheFrameInEachFormat(ByVal format As OcrImageFormat)
        Dim id As Integer = Init()
        Assert.Equal(1, Read(id, format))

        Dim plate As New ZalvinorPlateInfo, analytics As New ZalvinorAnalytics
        Assert.True(Api.get_plate_info(id, 0, plate, analytics))
        Assert.Equal("4729KPT", plate.PlateNumber)
        Assert.Equal("4729KPT", plate.PlateNumberAscii)
        Assert.Equal("Spain", plate.PlateCountry)
        Assert.Equal("4729 KPT", plate.PlateFormatted)
        Assert.Equal(7, plate.PlateNumChars)
        Assert.InRange(plate.PlateConfidence, 50, 100)
        ' PlateNumChars is 7, so only the first seven per-character confidences are checked.
        Assert.All(plate.PlateCharsConfidence.Take(7), Sub(c) Assert.InRange(c, 30, 100))
        ' The white plate spans (60, 80) to (300, 140); its text lies inside it.
        Dim box As Integer() = plate.PlateBoundingBox
        Assert.InRange(box(0), 60, 90)
        Assert.InRange(box(1), 80, 105)
        Assert.InRange(box(2), 260, 300)
        Assert.InRange(box(3), 115, 140)
        Assert.Equal(1, analytics.GrammarStrictMatch)
    End Sub

    ''' <summary>
    ''' With grammar_strict False, two.jpg gives both plates in the listed order. The second fits no
    ''' country pattern, so its GrammarStrictMatch is 0. Each Plates call fetches the plates again
    ''' through get_plate_info.
    ''' </summary>
    <Fact>
    Public Sub ReadPlate_FindsBothPlatesOfAFrame()
        Dim id As Integer = Init()
        Assert.Equal(2, Api.read_plate_jpeg(id, Jpeg("two.jpg")))
        Assert.Equal(2, Api.get_num_plates_read(id))
        Assert.True(Api.get_ocr_proc_time(id) > 0)
        Assert.Equal({"4729KPT", "7K3M9W"}, Plates(id).Select(Function(p) p.Plate.PlateNumber))
        Assert.Equal(0, Plates(id)(1).Analytics.GrammarStrictMatch)
    End Sub

    ''' <summary>
    ''' The read finds one plate, so indexes 1 and -1 are both out of range. The "kept" markers show
    ''' that a False return writes nothing into the passed objects.
    ''' </summary>
    <Fact>
    Public Sub GetPlateInfo_OutOfRangeLeavesTheObjects()
        Dim id As Integer = Init()
        Read(id, OcrImageFormat.IMAGE_RGB)
        Dim plate As New ZalvinorPlateInfo With {.PlateNumber = "kept"}
        Dim analytics As New ZalvinorAnalytics With {.VehicleColor = "kept"}
        Assert.False(Api.get_plate_info(id, 1, plate, analytics))
        Assert.False(Api.get_plate_info(id, -1, plate, analytics))
        Assert.Equal("kept", plate.PlateNumber)
        Assert.Equal("kept", analytics.VehicleColor)
    End Sub

    ''' <summary>
    ''' The private decoder is reached by reflection. The plate's seven UTF-16 units fill the first
    ''' 14 bytes of the zeroed 256-byte buffer, and the zero bytes after them end the string. All
    ''' seven characters must come back from offset 0.
    ''' </summary>
    <Fact>
    Public Sub PlateText_KeepsEveryUtf16Unit()
        ' U+4E00 has a zero low-order byte, which is no terminator.
        Dim decode As Reflection.MethodInfo = GetType(ZalvinorAlprApi).GetMethod("get_unicode_string_from_bytes_array", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance)
        Dim raw(255) As Byte
        Dim plate As String = ChrW(&H4E00) & "A12345"
        Text.Encoding.Unicode.GetBytes(plate).CopyTo(raw, 0)
        Assert.Equal(plate, CStr(decode.Invoke(Api, {raw, 0})))
    End Sub

    ''' <summary>
    ''' The callback is set before the asynchronous instance starts, and the process has only one.
    ''' read_plate_rgb returns before any result exists, so the test waits up to 60 seconds for the
    ''' callback thread to set the event. That Set also makes the write to received visible here.
    ''' The time stamp 1234 and counter 7 given to the read must come back in the event, together
    ''' with a frame equal to _one.
    ''' </summary>
    <Fact>
    Public Sub Callback_GetsEachPlateOfAnAsynchronousRead()
        Dim received As ZalvinorEventPlateInfo = Nothing
        Dim arrived As New ManualResetEventSlim()
        Api.ocr_set_new_plate_results_callback(Sub(e)
                                                   received = e
                                                   arrived.Set()
                                               End Sub)
        Dim id As Integer = Init(mode:=ZalvinorAlprApi.enumOperMode.MODE_ASYNCHRONOUS)
        Api.read_plate_rgb(id, ONE_WIDTH, ONE_HEIGHT, _one, 1234, 7)

        Assert.True(arrived.Wait(TimeSpan.FromSeconds(60)))
        Assert.Equal(id, received.OcrId)
        Assert.Equal(1234L, received.TimeStamp)
        Assert.Equal(7L, received.TimeCounter)
        Assert.Equal("4729KPT", received.PlateInfo.PlateNumber)
        Assert.Equal(1, received.AnalyticsInfo.GrammarStrictMatch)
        Assert.Equal(ONE_WIDTH, received.ImageInfo.ImageWidth)
        Assert.Equal(ONE_HEIGHT, received.ImageInfo.ImageHeight)
        Assert.Equal(OcrImageFormat.IMAGE_RGB, received.ImageInfo.ImageFormat)
        Assert.Equal(_one, received.ImageInfo.ImageData)
    End Sub

    ''' <summary>
    ''' grammar_strict True drops 7K3M9W and leaves only 4729KPT. min_chars 8 is above the plate's 7
    ''' characters, so nothing is reported. With a delay of 10, the read at 9000 comes 8000 after
    ''' the one reported at 1000 and is dropped. The read at 12000 comes 11000 after it and is
    ''' reported, which shows the gap is measured from the last reported read. With a delay of 0,
    ''' every read reports.
    ''' </summary>
    <Fact>
    Public Sub Initialize_SettingsReachTheReader()
        Dim strict As Integer = Init(grammar_strict:=True)
        Assert.Equal(1, Api.read_plate_jpeg(strict, Jpeg("two.jpg")))
        Assert.Equal("4729KPT", Plates(strict)(0).Plate.PlateNumber)

        Dim too_short As Integer = Init(min_chars:=8)
        Assert.Equal(0, Read(too_short, OcrImageFormat.IMAGE_RGB))

        Dim delayed As Integer = Init(same_plate_delay:=10)
        Assert.Equal(1, Read(delayed, OcrImageFormat.IMAGE_RGB, 1000))
        Assert.Equal(0, Read(delayed, OcrImageFormat.IMAGE_RGB, 9000))
        Assert.Equal(1, Read(delayed, OcrImageFormat.IMAGE_RGB, 12000))

        Dim every As Integer = Init(same_plate_delay:=0)
        Assert.Equal(1, Read(every, OcrImageFormat.IMAGE_RGB, 1000))
        Assert.Equal(1, Read(every, OcrImageFormat.IMAGE_RGB, 2000))
    End Sub

    ''' <summary>
    ''' A second argument of 0 or 4 is refused with 0, and 2 is accepted with 1. After that, the
    ''' first sighting reports nothing and the second reports the plate with MultiplateRate 2.
    ''' </summary>
    <Fact>
    Public Sub MultiplateReader_ReportsAfterTheOccurrences()
        Dim id As Integer = Init()
        Assert.Equal(0, Api.configure_multiplate_reader(id, 0, 3, 10, 1))
        Assert.Equal(0, Api.configure_multiplate_reader(id, 4, 3, 10, 1))
        Assert.Equal(1, Api.configure_multiplate_reader(id, 2, 3, 10, 1))

        Assert.Equal(0, Read(id, OcrImageFormat.IMAGE_RGB))
        Assert.Equal(1, Read(id, OcrImageFormat.IMAGE_RGB))
        Assert.Equal(2, Plates(id)(0).Plate.MultiplateRate)
    End Sub

End Class
