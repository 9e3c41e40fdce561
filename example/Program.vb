Imports System.IO

''' <summary>
''' Reads the plates of a JPEG or BMP frame: dotnet run --project example -- FRAME [COUNTRY]
''' </summary>
Module Program

    ''' <summary>
    ''' Returns 2 when no frame path is given or the file is missing, 3 for an unknown country name,
    ''' 4 when no instance starts, and 0 after any read, even one that finds no plate.
    ''' </summary>
    Function Main(ByVal args As String()) As Integer
        If args.Length < 1 OrElse Not File.Exists(args(0)) Then
            Console.Error.WriteLine("usage: example FRAME [COUNTRY]; FRAME must be an existing JPEG or BMP file")
            Return 2
        End If

        Dim api As ZalvinorAlprApi = ZalvinorAlprApi.GetOcrInstance()
        ' Thirty-two slots; ocr_GetCodesCountriesAvailable fills the front of the array and
        ' returns how many codes it set, and initialize is told to use exactly that many.
        Dim codes(31) As Integer
        Dim num_codes As Integer = api.ocr_GetCodesCountriesAvailable(codes)
        ' A country argument replaces the whole list with one code; get_world_country_state_code
        ' matches the name without regard to case and returns 0 for a name it does not know, hence
        ' the check on 0.
        If args.Length > 1 Then
            codes(0) = api.get_world_country_state_code(args(1))
            num_codes = 1
            If codes(0) = 0 Then
                Console.Error.WriteLine("unknown country: " & args(1))
                Return 3
            End If
        End If

        Dim id As Integer = api.initialize(ZalvinorAlprApi.enumOperMode.MODE_SYNCHRONOUS, codes, num_codes, 0, 2, 10, 96, 50, 300, False, 4, 10, 2)
        If id <= 0 Then
            Console.Error.WriteLine("the engine could not be initialized")
            Return 4
        End If

        Dim frame As Byte() = File.ReadAllBytes(args(0))
        ' Only a leading "BM" selects the BMP reader; any other bytes go to the JPEG reader
        ' unchecked.
        If frame.Length > 1 AndAlso frame(0) = AscW("B"c) AndAlso frame(1) = AscW("M"c) Then
            api.read_plate_BMP24(id, frame)
        Else
            api.read_plate_jpeg(id, frame)
        End If

        Dim num_plates As Integer = api.get_num_plates_read(id)
        If num_plates = 0 Then Console.WriteLine("no plate found")
        ' get_plate_info returns False for an index it has no plate for, so such a plate is
        ' skipped rather than printed from empty objects.
        For i As Integer = 0 To num_plates - 1
            Dim plate As New ZalvinorPlateInfo, analytics As New ZalvinorAnalytics
            If api.get_plate_info(id, i, plate, analytics) Then
                Dim box As Integer() = plate.PlateBoundingBox
                Console.WriteLine("{0}  {1}  confidence {2:0.0}  box ({3}, {4})-({5}, {6})",
                                  plate.PlateFormatted, plate.PlateCountry, plate.PlateConfidence, box(0), box(1), box(2), box(3))
            End If
        Next

        api.shutdown(id)
        Return 0
    End Function

End Module
