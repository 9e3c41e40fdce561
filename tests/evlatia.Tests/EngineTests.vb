Imports Xunit

''' <summary> Engine set-up: instances, the country table and the licence features. </summary>
Public Class EngineTests
    Inherits EngineTest

    ''' <summary>
    ''' Api comes from the base class and the second GetOcrInstance call must return that same
    ''' object, so every instance id goes through one shared engine. Init records the id, so the
    ''' base class's Dispose calls shutdown on it again after this test ends.
    ''' </summary>
    <Fact>
    Public Sub Initialize_GivesAnInstanceThatShutdownEnds()
        Dim codes(63) As Integer
        Assert.True(Api.ocr_GetCodesCountriesAvailable(codes) > 0)
        Assert.Same(Api, ZalvinorAlprApi.GetOcrInstance())

        Dim id As Integer = Init({codes(0)})
        Assert.True(id > 0)
        Assert.True(Api.is_initialized(id))
        Api.shutdown(id)
        Assert.False(Api.is_initialized(id))
    End Sub

    ''' <summary>
    ''' Each refusal comes back as id 0, not as an exception: an empty country list with count 0,
    ''' the unknown code 999, min_chars 2 where Init's default is 4, a mode value outside the enum,
    ''' and a last argument of 0 where Init passes 2.
    ''' </summary>
    <Fact>
    Public Sub Initialize_RefusesBadSettings()
        ' Called directly because Init always passes countries.Length, and here the count must be
        ' 0 with an empty array.
        Assert.Equal(0, Api.initialize(ZalvinorAlprApi.enumOperMode.MODE_SYNCHRONOUS, {}, 0, 0, 2, 10, 80, 50, 300, False, 4, 10, 2))
        Assert.Equal(0, Init({999}))
        Assert.Equal(0, Init(min_chars:=2))
        ' CType turns 3 into an enum value that has no named member.
        Assert.Equal(0, Api.initialize(CType(3, ZalvinorAlprApi.enumOperMode), {SPAIN}, 1, 0, 2, 10, 80, 50, 300, False, 4, 10, 2))
        Assert.Equal(0, Api.initialize(ZalvinorAlprApi.enumOperMode.MODE_SYNCHRONOUS, {SPAIN}, 1, 0, 2, 10, 80, 50, 300, False, 4, 10, 0))
    End Sub

    ''' <summary>
    ''' Every slot reported by get_max_num_instances must give a nonzero id, and one more call must
    ''' give 0. Shutting down the first id frees a slot for a new one. Init records only ids above
    ''' 0, so Dispose shuts down exactly the instances that started.
    ''' </summary>
    <Fact>
    Public Sub Initialize_RefusesPastTheInstanceLimit()
        Dim ids As New List(Of Integer)
        For i As Integer = 1 To Api.get_max_num_instances()
            ids.Add(Init())
        Next
        Assert.DoesNotContain(0, ids)
        Assert.Equal(0, Init())

        Api.shutdown(ids(0))
        Assert.True(Init() > 0)
    End Sub

    ''' <summary>
    ''' Region 1 offers six codes in a fixed order, with Spain first and France second. Name lookup
    ''' ignores letter case, so "uNITED kINGDOM" gives 826, and an unknown name gives 0.
    ''' </summary>
    <Fact>
    Public Sub CountryTable_GivesRegionCodesAndNames()
        Dim codes(63) As Integer
        Assert.Equal(1, Api.ocr_GetRegionId())
        Assert.Equal(6, Api.ocr_GetCodesCountriesAvailable(codes))
        ' Take(6) compares only the filled front of the 64-slot array.
        Assert.Equal({SPAIN, FRANCE, 380, 826, 620, 528}, codes.Take(6))

        Assert.Equal(SPAIN, Api.get_world_country_state_code("Spain"))
        Assert.Equal(826, Api.get_world_country_state_code("uNITED kINGDOM"))
        Assert.Equal(0, Api.get_world_country_state_code("Atlantis"))
    End Sub

    ''' <summary>
    ''' Feature numbers 0 and 1 both report False.
    ''' </summary>
    <Fact>
    Public Sub LicenseFeature_IsRefused()
        Assert.False(ZallaTixUtils.get_license_feature_status(0))
        Assert.False(ZallaTixUtils.get_license_feature_status(1))
    End Sub

End Class

''' <summary> The rules of the public data classes. </summary>
Public Class DataClassTests

    ''' <summary>
    ''' ChrW &amp;H661 to &amp;H663 are the Arabic-Indic digits one to three. The text splits at its
    ''' first non-digit. With True the digits stay first and the rest is reversed, so digits plus
    ''' "ABC" gives digits plus "CBA". With False the two parts swap places. Text with no digits is
    ''' all rest: True reverses it and False leaves it unchanged. All digits or empty text comes
    ''' back as it was.
    ''' </summary>
    <Fact>
    Public Sub FormatArabicPlateNumber_SplitsAtTheFirstNonDigit()
        Dim digits As String = ChrW(&H661) & ChrW(&H662) & ChrW(&H663)
        Assert.Equal(digits & "CBA", ZalvinorPlateInfo.FormatArabicPlateNumber(digits & "ABC", True))
        Assert.Equal("ABC" & digits, ZalvinorPlateInfo.FormatArabicPlateNumber(digits & "ABC", False))
        Assert.Equal("CBA", ZalvinorPlateInfo.FormatArabicPlateNumber("ABC", True))
        Assert.Equal("ABC", ZalvinorPlateInfo.FormatArabicPlateNumber("ABC", False))
        Assert.Equal(digits, ZalvinorPlateInfo.FormatArabicPlateNumber(digits, True))
        Assert.Equal("", ZalvinorPlateInfo.FormatArabicPlateNumber("", False))
    End Sub

    ''' <summary>
    ''' Cloning a plate or an image copies their arrays, so later writes to the original's box,
    ''' confidences or image bytes do not reach the copy. Cloning an event copies only references:
    ''' the copy holds the very same plate, image and analytics objects.
    ''' </summary>
    <Fact>
    Public Sub Clone_CopiesArraysButEventsShareTheirParts()
        Dim plate As New ZalvinorPlateInfo With {.PlateNumber = "4729KPT", .PlateBoundingBox = {1, 2, 3, 4}, .PlateCharsConfidence = {90.5}}
        Dim plate_copy As ZalvinorPlateInfo = CType(plate.Clone(), ZalvinorPlateInfo)
        plate.PlateBoundingBox(0) = 9
        plate.PlateCharsConfidence(0) = 1
        Assert.Equal("4729KPT", plate_copy.PlateNumber)
        ' Only the first four entries of the copied box are compared.
        Assert.Equal({1, 2, 3, 4}, plate_copy.PlateBoundingBox.Take(4))
        Assert.Equal(90.5, plate_copy.PlateCharsConfidence(0))

        Dim image As New ZalvinorImageInfo With {.ImageWidth = 2, .ImageData = {1, 2, 3}}
        Dim image_copy As ZalvinorImageInfo = CType(image.Clone(), ZalvinorImageInfo)
        image.ImageData(0) = 7
        Assert.Equal(New Byte() {1, 2, 3}, image_copy.ImageData)

        Dim plate_event As New ZalvinorEventPlateInfo With {.OcrId = 3, .PlateInfo = plate, .ImageInfo = image, .AnalyticsInfo = New ZalvinorAnalytics}
        Dim event_copy As ZalvinorEventPlateInfo = CType(plate_event.Clone(), ZalvinorEventPlateInfo)
        Assert.Equal(3, event_copy.OcrId)
        Assert.Same(plate, event_copy.PlateInfo)
        Assert.Same(image, event_copy.ImageInfo)
        Assert.Same(plate_event.AnalyticsInfo, event_copy.AnalyticsInfo)
    End Sub

    ''' <summary>
    ''' Plate equality and order go by PlateNumber alone, so confidences of 90 and 10 still compare
    ''' equal and "AB12" sorts before "CD34". A plate with no number is not equal to one that has a
    ''' number. Events compare through their plates and ignore OcrId. Images order by ImageSize
    ''' alone, so 2 x 2 and 4 x 1, both of size 12, compare as 0. Equals also needs matching width
    ''' and height. No object equals Nothing.
    ''' </summary>
    <Fact>
    Public Sub CompareAndEquals_GoByPlateNumberOrImageSize()
        Dim a As New ZalvinorPlateInfo With {.PlateNumber = "AB12", .PlateConfidence = 90}
        Dim same As New ZalvinorPlateInfo With {.PlateNumber = "AB12", .PlateConfidence = 10}
        Dim b As New ZalvinorPlateInfo With {.PlateNumber = "CD34"}
        Assert.True(a.Equals(same))
        Assert.Equal(0, a.CompareTo(same))
        Assert.False(a.Equals(b))
        Assert.True(a.CompareTo(b) < 0)
        Assert.False(a.Equals(Nothing))
        Assert.False(New ZalvinorPlateInfo().Equals(a))

        Dim event_a As New ZalvinorEventPlateInfo With {.OcrId = 1, .PlateInfo = a}
        Dim event_same As New ZalvinorEventPlateInfo With {.OcrId = 2, .PlateInfo = same}
        Assert.True(event_a.Equals(event_same))
        Assert.True(event_a.CompareTo(New ZalvinorEventPlateInfo With {.PlateInfo = b}) < 0)
        Assert.False(event_a.Equals(Nothing))

        Dim small As New ZalvinorImageInfo With {.ImageWidth = 2, .ImageHeight = 2, .ImageSize = 12}
        Dim other_shape As New ZalvinorImageInfo With {.ImageWidth = 4, .ImageHeight = 1, .ImageSize = 12}
        Assert.Equal(0, small.CompareTo(other_shape))
        Assert.False(small.Equals(other_shape))
        Assert.True(small.Equals(New ZalvinorImageInfo With {.ImageWidth = 2, .ImageHeight = 2, .ImageSize = 12}))
        Assert.True(small.CompareTo(New ZalvinorImageInfo With {.ImageSize = 13}) < 0)
        Assert.False(small.Equals(Nothing))
    End Sub

End Class
