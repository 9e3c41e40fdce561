Imports System.IO
Imports Xunit
Imports OcrImageFormat = evlatia.ZalvinorImageInfo.OcrImageFormat

' One engine and one plate callback serve the whole process, so the tests run one at a time.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Test frames: one.jpg (360 x 200) holds the plate 4729 KPT on a red car area; two.jpg (400 x 240)
''' holds 4729 KPT and 7K3M9W, which fits no country pattern.
''' </summary>
Friend Module Frames

    Public Const ONE_WIDTH As Integer = 360
    Public Const ONE_HEIGHT As Integer = 200
    Public Const SPAIN As Integer = 724
    Public Const FRANCE As Integer = 250

    Public Function Jpeg(ByVal name As String) As Byte()
        Return File.ReadAllBytes(Path.Combine(AppContext.BaseDirectory, "data", name))
    End Function

    ''' <summary> A JPEG decoded (and scaled when width and height are given) by util_resize_image. </summary>
    Public Function Decode(ByVal jpeg_bytes As Byte(), ByVal format As OcrImageFormat, Optional ByVal width As Integer = 0, Optional ByVal height As Integer = 0) As Byte()
        Dim out(2000000) As Byte
        Dim dst_format As Integer = format
        Dim length As Integer
        Assert.Equal(1, ZallaTixUtils.util_resize_image(OcrImageFormat.IMAGE_JPEG, jpeg_bytes, jpeg_bytes.Length, 0, 0, dst_format, out, width, height, length))
        ReDim Preserve out(length - 1)
        Return out
    End Function

    ''' <summary> An RGB frame in one of the raw formats (width and height even). </summary>
    Public Function Convert(ByVal rgb As Byte(), ByVal width As Integer, ByVal height As Integer, ByVal format As OcrImageFormat) As Byte()
        Dim n As Integer = width * height
        Dim y_plane(n - 1) As Byte, u_plane(n - 1) As Byte, v_plane(n - 1) As Byte
        For i As Integer = 0 To n - 1
            Dim r As Double = rgb(3 * i), g As Double = rgb(3 * i + 1), b As Double = rgb(3 * i + 2)
            y_plane(i) = CByte(Math.Clamp(0.299 * r + 0.587 * g + 0.114 * b, 0, 255))
            u_plane(i) = CByte(Math.Clamp(128 - 0.169 * r - 0.331 * g + 0.5 * b, 0, 255))
            v_plane(i) = CByte(Math.Clamp(128 + 0.5 * r - 0.419 * g - 0.081 * b, 0, 255))
        Next
        Dim out(n * 2 - 1) As Byte
        Select Case format
            Case OcrImageFormat.IMAGE_GRAY8
                Return y_plane
            Case OcrImageFormat.IMAGE_RGB
                Return rgb
            Case OcrImageFormat.IMAGE_UYVY, OcrImageFormat.IMAGE_YUY2
                For i As Integer = 0 To n - 1 Step 2
                    Dim pair() As Byte = If(format = OcrImageFormat.IMAGE_UYVY,
                        {u_plane(i), y_plane(i), v_plane(i), y_plane(i + 1)},
                        {y_plane(i), u_plane(i), y_plane(i + 1), v_plane(i)})
                    Array.Copy(pair, 0, out, 2 * i, 4)
                Next
            Case OcrImageFormat.IMAVE_BAYER_RGGB
                For i As Integer = 0 To n - 1
                    Dim x As Integer = i Mod width, y As Integer = i \ width
                    out(i) = rgb(3 * i + (x Mod 2) + (y Mod 2))
                Next
            Case Else ' I420, NV12, NV21
                Array.Copy(y_plane, out, n)
                For c As Integer = 0 To n \ 4 - 1
                    Dim src As Integer = (c \ (width \ 2)) * 2 * width + (c Mod (width \ 2)) * 2
                    If format = OcrImageFormat.IMAVE_I420 Then
                        out(n + c) = u_plane(src)
                        out(n + n \ 4 + c) = v_plane(src)
                    Else
                        Dim first As Byte = If(format = OcrImageFormat.IMAVE_NV12, u_plane(src), v_plane(src))
                        out(n + 2 * c) = first
                        out(n + 2 * c + 1) = If(format = OcrImageFormat.IMAVE_NV12, v_plane(src), u_plane(src))
                    End If
                Next
        End Select
        Return out
    End Function

    ''' <summary> The RGB frame moved down by rows, its top row repeated above. </summary>
    Public Function MoveDown(ByVal rgb As Byte(), ByVal width As Integer, ByVal rows As Integer) As Byte()
        Dim out(rgb.Length - 1) As Byte
        For y As Integer = 0 To rgb.Length \ (3 * width) - 1
            Array.Copy(rgb, Math.Max(0, y - rows) * 3 * width, out, y * 3 * width, 3 * width)
        Next
        Return out
    End Function

    ''' <summary> The RGB frame turned a quarter turn counter-clockwise (it becomes height x width). </summary>
    Public Function TurnCounterClockwise(ByVal rgb As Byte(), ByVal width As Integer, ByVal height As Integer) As Byte()
        Dim out(rgb.Length - 1) As Byte
        For y As Integer = 0 To height - 1
            For x As Integer = 0 To width - 1
                Array.Copy(rgb, 3 * (y * width + x), out, 3 * ((width - 1 - x) * height + y), 3)
            Next
        Next
        Return out
    End Function

End Module

''' <summary>
''' Base of the tests that start engine instances: each instance is shut down after the test.
''' </summary>
Public MustInherit Class EngineTest
    Implements IDisposable

    Protected ReadOnly Api As ZalvinorAlprApi = ZalvinorAlprApi.GetOcrInstance()
    Private ReadOnly _ids As New List(Of Integer)

    ''' <summary> initialize with the tests' usual settings; Spain and France unless told. </summary>
    Protected Function Init(Optional ByVal countries As Integer() = Nothing, Optional ByVal mode As ZalvinorAlprApi.enumOperMode = ZalvinorAlprApi.enumOperMode.MODE_SYNCHRONOUS,
                            Optional ByVal same_plate_delay As Integer = 0, Optional ByVal grammar_strict As Boolean = False,
                            Optional ByVal min_chars As Integer = 4) As Integer
        If countries Is Nothing Then countries = {SPAIN, FRANCE}
        Dim id As Integer = Api.initialize(mode, countries, countries.Length, same_plate_delay, 2, 10, 80, 50, 300, grammar_strict, min_chars, 10, 2)
        If id > 0 Then _ids.Add(id)
        Return id
    End Function

    ''' <summary> The plates of the instance's last read. </summary>
    Protected Function Plates(ByVal id As Integer) As List(Of (Plate As ZalvinorPlateInfo, Analytics As ZalvinorAnalytics))
        Dim found As New List(Of (ZalvinorPlateInfo, ZalvinorAnalytics))
        For i As Integer = 0 To Api.get_num_plates_read(id) - 1
            Dim plate As New ZalvinorPlateInfo, analytics As New ZalvinorAnalytics
            Assert.True(Api.get_plate_info(id, i, plate, analytics))
            found.Add((plate, analytics))
        Next
        Return found
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        For Each id As Integer In _ids
            Api.shutdown(id)
        Next
    End Sub

End Class
