Imports evlatia.ZallaTixUtils
Imports System.Runtime.InteropServices
Imports System.Text

''' <summary> Class representing the API for the ALPR Engine. </summary>
Public NotInheritable Class ZalvinorAlprApi
    Inherits ZallaTixUtils

#Region "Interoperability calls to external functions"
#Region "Interoperability delegates"
    ''' <summary>
    ''' Managed callback that clients register. It runs on whatever thread the native library raises
    ''' the event from, so a handler that updates UI or shared state must do its own thread
    ''' hand-off.
    ''' </summary>
    Public Delegate Sub OnNewPlateDelegate(ByVal alpr_plate As ZalvinorEventPlateInfo) 'It is provided by our code
    ''' <summary>
    ''' Must match the calling convention the DLL uses to call back into managed code. A mismatch
    ''' leaves the stack unbalanced after each call.
    ''' </summary>
    <UnmanagedFunctionPointer(CallingConvention.Cdecl)>
    Private Delegate Sub OnNewPlateInfoDelegate(ByVal event_plate_info As tEventPlateDataRaw, ByVal user_info As IntPtr) 'It is provided by zallatix DLL
#End Region
#Region "Raw data structures"
    ''' <summary>
    ''' Field order, types and SizeConst values must mirror the native plate structure exactly,
    ''' because every field is read by offset. Each ByValTStr and ByValArray is a fixed inline
    ''' buffer: 128 ANSI bytes for the strings, 256 bytes for each Unicode byte array, 128 × 8 =
    ''' 1024 bytes for the confidences and 128 × 4 = 512 bytes for the boxes. Changing one size
    ''' moves every field after it.
    ''' </summary>
    <System.Runtime.InteropServices.StructLayoutAttribute(System.Runtime.InteropServices.LayoutKind.Sequential, CharSet:=System.Runtime.InteropServices.CharSet.Ansi, Pack:=8)>
    Private Class tPlateDataRaw
        ''' <summary> Plate number in Ascii format </summary>
        <MarshalAs(UnmanagedType.ByValTStr, SizeConst:=ZalvinorPlateInfo.ZALVINOR_STRING_BUFFER) >
        Public _plate_number_ascii As String
        ''' <summary> Plate's string codification in Unicode format </summary>
        <MarshalAs(UnmanagedType.ByValArray, SizeConst:=256) >
        Public _plate_number_unicode As Byte()

        ''' <summary> Plate country of origin string </summary>
        <MarshalAs(UnmanagedType.ByValTStr, SizeConst:=ZalvinorPlateInfo.ZALVINOR_STRING_BUFFER) >
        Public _plate_country As String

        ''' <summary> Plate state string </summary>
        <MarshalAs(UnmanagedType.ByValArray, SizeConst:=256) >
        Public _plate_state As Byte()

        ''' <summary> Plate category string </summary>
        <MarshalAs(UnmanagedType.ByValArray, SizeConst:=256) >
        Public _plate_category As Byte()

        ''' <summary> Plate formatted string </summary>
        <MarshalAs(UnmanagedType.ByValArray, SizeConst:=256) >
        Public _plate_formatted As Byte()

        ''' <summary> Extended information of the plate </summary>
        <MarshalAs(UnmanagedType.ByValArray, SizeConst:=256) >
        Public _extended_info As Byte()

        ''' <summary> Plate read confidence for each character </summary>
        <MarshalAs(UnmanagedType.ByValArray, SizeConst:=ZalvinorPlateInfo.ZALVINOR_STRING_BUFFER) >
        Public _character_read_confidence As Double()

        ''' <summary> Bounding box for each Character in the array </summary>
        <MarshalAs(UnmanagedType.ByValArray, SizeConst:=ZalvinorPlateInfo.ZALVINOR_STRING_BUFFER) >
        Public _character_bounding_box As Integer()

        ''' <summary> Plate read confidence </summary>
        Public _plate_read_confidence As Double

        ''' <summary> Plate characters average height </summary>
        Public _average_characters_height As Double

        ''' <summary> Plate number of characters </summary>
        Public _num_characters As Integer

        ''' <summary> Number of rows detected in the plate </summary>
        Public _num_rows As Integer

        ''' <summary> Region of interest ID for this plate </summary>
        Public _roi_id As Integer

        ''' <summary> Four points for the plate bounding box (x1, y1, x2, y2) </summary>
        <MarshalAs(UnmanagedType.ByValArray, SizeConst:=4) >
        Public _plate_bounding_box As Integer()

        ''' <summary> Consecutive number of times that this plate has been read within a predetermined time window </summary>
        Public _multiplate_rate As Integer

        ''' <summary> Specifies the OCR processing time for this sample in milliseconds </summary>
        Public _ocr_proc_time As Double
        ''' <summary> Confidence level for the region */ </summary>
        Public _plate_country_confidence As Double
    End Class

    ''' <summary>
    ''' No CharSet is given, so the default Ansi applies and each ByValTStr is a 128-byte ANSI
    ''' buffer. With Pack 8 the Double after the first Integer starts at offset 8, not 4. Every
    ''' field must stay in place, including those the public class does not expose, or all later
    ''' offsets shift.
    ''' </summary>
    <System.Runtime.InteropServices.StructLayoutAttribute(System.Runtime.InteropServices.LayoutKind.Sequential, Pack:=8)>
    Private Class tAnalyticsRaw
        ''' <summary> Direction where vehicle is going to </summary>
        Public _vehicle_direction As Integer

        ''' <summary> Speed of the tracked vehicle in mph* </summary>
        Public _vehicle_speed As Double

        ''' <summary> Make of calculate vehicle make* </summary>
        <MarshalAs(UnmanagedType.ByValTStr, SizeConst:=ZalvinorPlateInfo.ZALVINOR_STRING_BUFFER) >
        Public _vehicle_make As String

        ''' <summary> Model of calculate vehicle model* </summary>
        <MarshalAs(UnmanagedType.ByValTStr, SizeConst:=ZalvinorPlateInfo.ZALVINOR_STRING_BUFFER) >
        Public _vehicle_model As String

        ''' <summary> Color of calculate vehicle color* </summary>
        <MarshalAs(UnmanagedType.ByValTStr, SizeConst:=ZalvinorPlateInfo.ZALVINOR_STRING_BUFFER) >
        Public _vehicle_color As String

        ''' <summary> Class of calculate vehicle class* </summary>
        <MarshalAs(UnmanagedType.ByValTStr, SizeConst:=ZalvinorPlateInfo.ZALVINOR_STRING_BUFFER) >
        Public _vehicle_class As String

        '( Using the same DB) with the information of the present in a specific region
        ''' <summary> Specifies the time in milliseconds that MMC took for this sample in this sample in milliseconds* </summary>
        Public _mmc_proc_time As Double

        ''' <summary> Analytics feature* </summary>
        Public _vehicle_access As Integer

        ''' <summary> Analytics feature* </summary>
        Public _dwell_time As Integer

        ''' <summary> Analytics feature* </summary>
        Public _fore_back_contrast As Integer

        ''' <summary> Confidence level for the whole analytics </summary>
        Public _grammar_strict_match As Integer

        ''' <summary> ID for the detected polygonal ROI. * </summary>
        Public _roi_crossing As Integer

    End Class

    ''' <summary>
    ''' Four Integers with no padding, 16 bytes in all. ocr_config_mmc copies this into unmanaged
    ''' memory and passes a pointer to it.
    ''' </summary>
    <System.Runtime.InteropServices.StructLayoutAttribute(System.Runtime.InteropServices.LayoutKind.Sequential, Pack:=8)>
    Private Class tInitMMCRaw
        ''' <summary> Desired feature to analyze (MMC_ANALYTIC_TYPE from pelrarix MMC)</summary>
        Public _analytic_type As Integer

        ''' <summary> Accuracy level required for OCR operations (MMC_ANALYTIC_QUALITY from pelrarix MMC)</summary>
        Public _analytics_quality As Integer

        ''' <summary> Minimum confidence level required to recognize a sample </summary>
        Public _min_global_confidence As Integer

        ''' <summary> Minimum confidence level required to recognize a sample </summary>
        Public _generate_vehicle_image As Integer
    End Class

    ''' <summary>
    ''' Layout of the record the DLL hands to the new-plate callback. Under Pack 8, id_ocr occupies
    ''' offset 0 and _time_stamp_frame starts at offset 8 after 4 bytes of padding. The nested
    ''' members must keep this order.
    ''' </summary>
    <System.Runtime.InteropServices.StructLayoutAttribute(System.Runtime.InteropServices.LayoutKind.Sequential, Pack:=8)>
    Private Class tEventPlateDataRaw
        ''' <summary> id for this ocr instance </summary>
        Public id_ocr As Integer

        ''' <summary> Time stamp received with the frame </summary>
        Public _time_stamp_frame As Long

        ''' <summary> Time counter </summary>
        Public _time_counter As Long

        ''' <summary> read plate information </summary>
        Public _plate_info As tPlateDataRaw

        ''' <summary> read analytics </summary>
        Public _analytic_info As tAnalyticsRaw

        ''' <summary> source image where plate is located </summary>
        Public _source_image As tImageDataRaw
    End Class

#End Region

    'Prepare the callback function for the new plate event
    Private _objNewPlateCB As OnNewPlateInfoDelegate
    ''' <summary>
    ''' Nothing until ocr_set_new_plate_results_callback runs. That method also does the only native
    ''' registration, so OnNewPlateInfo cannot run before this field is set.
    ''' </summary>
    Private _objNewPlateEvent As OnNewPlateDelegate

    'Specifies the operating mode for OCR  

    Public Enum enumOperMode
        ''' <summary>
        ''' These values reach ocrInitialize as plain integers, so they must match the codes the DLL
        ''' expects.
        ''' </summary>
        MODE_SYNCHRONOUS = 1 'Synchronous detection mode. OCR operations are performed after the OcrFindPlates function is called.
        MODE_ASYNCHRONOUS = 2 'Asynchronous detection mode. OCR operates automatically in background threads.
    End Enum

    ''' <summary>  This function sets up a callback to specify a function to be called when an event of new plate has occurred. 
    ''' This event is only triggered when detecting plates in asynchronous mode (AutoRecognition = TRUE  within OcrConfigExtended). </summary>
    ''' <param name="on_new_plate_info"> void user defined function to be called named according to function OnNewPlateInfo </param>
    ''' <param name="user_info">generic user pointer, allows a generic data type be defined by the user and passed to the OCR 
    ''' that will be transparent to the definition of the type for the OCR. This user pointer is also passed as Argument in the callback function.</param>
    <DllImport("pelrarix_ocr.dll", EntryPoint:="ocrSetNewPlateResultsCallback", CallingConvention:=CallingConvention.Cdecl)>
    Private Shared Sub ocrSetNewPlateResultsCallback(ByVal on_new_plate_info As IntPtr, ByVal user_info As IntPtr)
    End Sub

    ''' <summary> This function gets the region unique identificator for the current installation limitations </summary>
    ''' <returns> returns the unique identificator integer for the region installed (1==WESTERN_12) </returns>
    <DllImport("pelrarix_ocr.dll", EntryPoint:="ocrGetRegionId", CallingConvention:=CallingConvention.Cdecl)>
    Private Shared Function ocrGetRegionId() As Integer
    End Function

    ''' <summary>
    ''' The DLL fills the caller's array without being told its length.
    ''' </summary>
    <DllImport("pelrarix_ocr.dll", EntryPoint:="ocrGetCodesCountriesAvailable", CallingConvention:=CallingConvention.Cdecl)>
    Private Shared Function ocrGetCodesCountriesAvailable(ByVal array_country_codes As Integer()) As Integer
    End Function

    ''' <summary> Initializes the OCR engine. This function requires the country(ies) code(s) and the operation mode to be used.
    ''' </summary>
    ''' <param name="oper_mode"> Specifies the operating mode of the OCR enumOperMode</param>
    ''' <param name="list_countries_codes">List of initializing country codes; see PelrarixOcr_countries_codes.h </param>
    ''' <param name="num_list_countries_codes">Number of specified country codes (minimum=1, maximum=32)</param>
    ''' <param name="list_usa_states_codes">List of initializing USA states codes; see PelrarixOcr_us_state_codes.h </param>
    ''' <param name="list_num_usa_states">Number of specified states codes</param>
    ''' <param name="same_plate_delay"> Get specifically their number.Time gap in seconds needed for considering a new plate not to be the same of the one previously read
    '''                                  This value is used when NOT using the OcrConfigExtended() LOOKS_FOR_SAME_PLATE setting).
    '''                                  Depending on the scene image or expected vehicle speed it should be configured.
    '''                                  Default value is 10 seconds. If value is set to 0, then this property is not used (all readings are reported).
    ''' </param>
    ''' <param name="same_plate_max_chars_distance">  Maximum edit distance allowed between 2 plates so they can be considered the same. (default 3) </param>
    ''' <param name="min_char_height">  Minimum character height in pixels that can be considered a plate character. ( in [0:255] maximum is based on the imagedimensions const range grows proportionally with image dimensions) </param>
    ''' <param name="max_char_height">  Maximum character height in pixels that can be considered a plate character. (default 96) const range grows proportionally with image dimensions) </param>
    ''' <param name="min_global_confidence">Minimum plate confidence that a plate must have to be reported through the user callback. (in [0:64]) </param>
    ''' <param name="min_character_confidence"> Minimum valid character confidence to be counted as a plate valid character (in [0:1000]) </param>
    ''' <param name="grammar_strict"> Feature for the grammar strict match analytic value. ( true to make it restricted to do not return wrong plates) </param>
    ''' <param name="min_num_plate_characters">Minimum number of characters in a string to be recognized. (in [3:16]) </param>
    ''' <param name="max_slop_angle"> maximum skew angle for the multirow plates in degrees. (in [0:30])</param>
    ''' <param name="ocr_complexity"> the amount of filters are used in the recognition of the plates. 2 is the default. (in [1:3]) </param>
    ''' <param name="reserved"> properties pairs for future use  </param>
    ''' <returns>  If OCR engine initialization succeeds, nonzero value is returned. Otherwise 0.  </returns>
    <DllImport("pelrarix_ocr.dll", EntryPoint:="ocrInitialize", CallingConvention:=CallingConvention.Cdecl)>
    Private Shared Function ocrInitialize(ByVal oper_mode As Integer,
                                       ByVal list_countries_codes As Integer(),
                                       ByVal num_list_countries_codes As Integer,
                                       ByVal list_usa_states_codes As Integer(),
                                       ByVal list_num_usa_states As Integer,
                                       ByVal same_plate_delay As Integer,
                                       ByVal same_plate_max_chars_distance As Integer,
                                       ByVal min_char_height As Integer,
                                       ByVal max_char_height As Integer,
                                       ByVal min_global_confidence As Integer,
                                       ByVal min_character_confidence As Integer,
                                       ByVal grammar_strict As Integer,
                                       ByVal min_num_plate_characters As Integer,
                                       ByVal max_num_plate_characters As Integer,
                                       ByVal max_slop_angle As Integer,
                                       ByVal background_mode As Integer,
                                       ByVal ocr_complexity As Integer,
                                       ByVal find_plate_depth As Integer,
                                       ByVal detect_multiline_plate As Integer,
                                       ByVal enable_plates_finder_extra As Integer,
                                       ByVal reserved As Integer) As Integer
    End Function

    ''' <summary>  This function configures the MultiPlate recognition algorithm at the run time of the OcrFindPlates function. </summary>
    ''' <param name="id_ocr">Id of the OCR engine instance returned by OCRInitialize routine.</param>
    ''' <param name="min_num_occurrences">Minimum number of times that the same plate can be detected in all buffered images (1 by default).</param>
    ''' <param name="max_num_occurrences">Maximum number of times that the same plate can be detected in all buffered images (3 by default).</param>
    ''' <param name="mp_recognition_timeout">Timeout for reporting matched plates. Once it has expired, the result is provided independently of
    '''  whether there are still pending matched results that must still be processed (10 ms by default).
    '''  Specifying a value of 0 disables the timeout feature.</param>
    ''' <param name="mp_index_return_plate_sample">  ndex of the plate sample from which the OCR will report all its information.
    '''  Possible values are: MP_FIRST_SAMPLE, MP_MIDDLE_SAMPLE, and MP_LAST_SAMPLE .
    '''  When choosing a representative plate, the others are discarded. 
    '''  Pelrarix OCR always returns the MP_MIDDLE_SAMPLE value; therefore, do not use other possible values as the result is not guaranteed. </param>
    ''' <returns> true if success</returns>
    <DllImport("pelrarix_ocr.dll", EntryPoint:="ocrConfigureMultiPlateReader", CallingConvention:=CallingConvention.Cdecl)>
    Private Shared Function ocrConfigureMultiPlateReader(ByVal id_ocr As Integer,
                                       ByVal min_num_occurrences As Integer,
                                       ByVal max_num_occurrences As Integer,
                                       ByVal mp_recognition_timeout As Integer,
                                       ByVal mp_index_return_plate_sample As Integer) As Integer
    End Function


    ''' <summary>  This function processes the frame in GRAY 8 format searching possible plates. </summary>
    ''' <param name="id_ocr">Id of the OCR engine instance returned by OCRInitialize routine.</param>
    ''' <param name="src_image">  Image buffer allocated and accessible to the OCR Engine.   </param>
    ''' <param name="image_width">  Image buffer width in pixels. </param>
    ''' <param name="image_height">  Image buffer height in pixels. </param>
    ''' <param name="time_stamp_frame"> Time stamp of this frame (0 if not available). It is provided as a parameter. </param>
    ''' <param name="time_counter">  Elapsed time since the engine started its execution.</param>
    <DllImport("pelrarix_ocr.dll", EntryPoint:="ocrFindPlatesGray8", CallingConvention:=CallingConvention.Cdecl)>
    Private Shared Function ocrFindPlatesGray8(ByVal id_ocr As Integer, ByVal src_image As Byte(),
                              ByVal image_width As Integer,
                              ByVal image_height As Integer,
                              ByVal time_stamp_frame As Long,
                              ByVal time_counter As Long) As Integer
    End Function

    ''' <summary>  This function processes the frame in RGB format searching possible plates. </summary>
    ''' <param name="id_ocr">Id of the OCR engine instance returned by OCRInitialize routine.</param>
    ''' <param name="src_image">  Image buffer allocated and accessible to the OCR Engine.   </param>
    ''' <param name="image_width">  Image buffer width in pixels. </param>
    ''' <param name="image_height">  Image buffer height in pixels. </param>
    ''' <param name="time_stamp_frame"> Time stamp of this frame (0 if not available). It is provided as a parameter. </param>
    ''' <param name="time_counter">  Elapsed time since the engine started its execution.</param>
    <DllImport("pelrarix_ocr.dll", EntryPoint:="ocrFindPlatesRGB", CallingConvention:=CallingConvention.Cdecl)>
    Private Shared Function ocrFindPlatesRGB(ByVal id_ocr As Integer, ByVal src_image As Byte(),
                              ByVal image_width As Integer,
                              ByVal image_height As Integer,
                              ByVal time_stamp_frame As Long,
                              ByVal time_counter As Long) As Integer
    End Function

    ''' <summary>  This function processes the frame in UYVY format searching possible plates. </summary>
    ''' <param name="id_ocr">Id of the OCR engine instance returned by OCRInitialize routine.</param>
    ''' <param name="src_image">  Image buffer allocated and accessible to the OCR Engine.   </param>
    ''' <param name="image_width">  Image buffer width in pixels. </param>
    ''' <param name="image_height">  Image buffer height in pixels. </param>
    ''' <param name="time_stamp_frame"> Time stamp of this frame (0 if not available). It is provided as a parameter. </param>
    ''' <param name="time_counter">  Elapsed time since the engine started its execution.</param>
    <DllImport("pelrarix_ocr.dll", EntryPoint:="ocrFindPlatesUYVY", CallingConvention:=CallingConvention.Cdecl)>
    Private Shared Function ocrFindPlatesUYVY(ByVal id_ocr As Integer, ByVal src_image As Byte(),
                              ByVal image_width As Integer,
                              ByVal image_height As Integer,
                              ByVal time_stamp_frame As Long,
                              ByVal time_counter As Long) As Integer
    End Function

    ''' <summary>  This function processes the frame in YUY2 format searching possible plates. </summary>
    ''' <param name="id_ocr">Id of the OCR engine instance returned by OCRInitialize routine.</param>
    ''' <param name="src_image">  Image buffer allocated and accessible to the OCR Engine.   </param>
    ''' <param name="image_width">  Image buffer width in pixels. </param>
    ''' <param name="image_height">  Image buffer height in pixels. </param>
    ''' <param name="time_stamp_frame"> Time stamp of this frame (0 if not available). It is provided as a parameter. </param>
    ''' <param name="time_counter">  Elapsed time since the engine started its execution.</param>
    <DllImport("pelrarix_ocr.dll", EntryPoint:="ocrFindPlatesYUY2", CallingConvention:=CallingConvention.Cdecl)>
    Private Shared Function ocrFindPlatesYUY2(ByVal id_ocr As Integer, ByVal src_image As Byte(),
                              ByVal image_width As Integer,
                              ByVal image_height As Integer,
                              ByVal time_stamp_frame As Long,
                              ByVal time_counter As Long) As Integer
    End Function

    ''' <summary>  This function processes the frame in I420 format searching possible plates. </summary>
    ''' <param name="id_ocr">Id of the OCR engine instance returned by OCRInitialize routine.</param>
    ''' <param name="src_image">  Image buffer allocated and accessible to the OCR Engine.   </param>
    ''' <param name="image_width">  Image buffer width in pixels. </param>
    ''' <param name="image_height">  Image buffer height in pixels. </param>
    ''' <param name="time_stamp_frame"> Time stamp of this frame (0 if not available). It is provided as a parameter. </param>
    ''' <param name="time_counter">  Elapsed time since the engine started its execution.</param>
    <DllImport("pelrarix_ocr.dll", EntryPoint:="ocrFindPlatesI420", CallingConvention:=CallingConvention.Cdecl)>
    Private Shared Function ocrFindPlatesI420(ByVal id_ocr As Integer, ByVal src_image As Byte(),
                              ByVal image_width As Integer,
                              ByVal image_height As Integer,
                              ByVal time_stamp_frame As Long,
                              ByVal time_counter As Long) As Integer
    End Function

    ''' <summary>  This function processes the frame in NV12 format searching possible plates. </summary>
    ''' <param name="id_ocr">Id of the OCR engine instance returned by OCRInitialize routine.</param>
    ''' <param name="src_image">  Image buffer allocated and accessible to the OCR Engine.   </param>
    ''' <param name="image_width">  Image buffer width in pixels. </param>
    ''' <param name="image_height">  Image buffer height in pixels. </param>
    ''' <param name="time_stamp_frame"> Time stamp of this frame (0 if not available). It is provided as a parameter. </param>
    ''' <param name="time_counter">  Elapsed time since the engine started its execution.</param>
    <DllImport("pelrarix_ocr.dll", EntryPoint:="ocrFindPlatesNV12", CallingConvention:=CallingConvention.Cdecl)>
    Private Shared Function ocrFindPlatesNV12(ByVal id_ocr As Integer, ByVal src_image As Byte(),
                              ByVal image_width As Integer,
                              ByVal image_height As Integer,
                              ByVal time_stamp_frame As Long,
                              ByVal time_counter As Long) As Integer
    End Function

    ''' <summary>  This function processes the frame in NV21 format searching possible plates. </summary>
    ''' <param name="id_ocr">Id of the OCR engine instance returned by OCRInitialize routine.</param>
    ''' <param name="src_image">  Image buffer allocated and accessible to the OCR Engine.   </param>
    ''' <param name="image_width">  Image buffer width in pixels. </param>
    ''' <param name="image_height">  Image buffer height in pixels. </param>
    ''' <param name="time_stamp_frame"> Time stamp of this frame (0 if not available). It is provided as a parameter. </param>
    ''' <param name="time_counter">  Elapsed time since the engine started its execution.</param>
    <DllImport("pelrarix_ocr.dll", EntryPoint:="ocrFindPlatesNV21", CallingConvention:=CallingConvention.Cdecl)>
    Private Shared Function ocrFindPlatesNV21(ByVal id_ocr As Integer, ByVal src_image As Byte(),
                              ByVal image_width As Integer,
                              ByVal image_height As Integer,
                              ByVal time_stamp_frame As Long,
                              ByVal time_counter As Long) As Integer
    End Function

    ''' <summary>  This function processes the frame in BAYER_RGGB format searching possible plates. </summary>
    ''' <param name="id_ocr">Id of the OCR engine instance returned by OCRInitialize routine.</param>
    ''' <param name="src_image">  Image buffer allocated and accessible to the OCR Engine.   </param>
    ''' <param name="image_width">  Image buffer width in pixels. </param>
    ''' <param name="image_height">  Image buffer height in pixels. </param>
    ''' <param name="time_stamp_frame"> Time stamp of this frame (0 if not available). It is provided as a parameter. </param>
    ''' <param name="time_counter">  Elapsed time since the engine started its execution.</param>
    <DllImport("pelrarix_ocr.dll", EntryPoint:="ocrFindPlatesBAYER_RGGB", CallingConvention:=CallingConvention.Cdecl)>
    Private Shared Function ocrFindPlatesBAYER_RGGB(ByVal id_ocr As Integer, ByVal src_image As Byte(),
                              ByVal image_width As Integer,
                              ByVal image_height As Integer,
                              ByVal time_stamp_frame As Long,
                              ByVal time_counter As Long) As Integer
    End Function

    ''' <summary>  This function processes the frame in JPEG searching possible plates. </summary>
    ''' <param name="id_ocr">Id of the OCR engine instance returned by OCRInitialize routine.</param>
    ''' <param name="src_image">  Image buffer allocated and accessible to the OCR Engine.   </param>
    ''' <param name="image_length">  Image length in bytes. </param>
    ''' <param name="time_stamp_frame"> Time stamp of this frame (0 if not available). It is provided as a parameter. </param>
    ''' <param name="time_counter">  Elapsed time since the engine started its execution.</param>
    <DllImport("pelrarix_ocr.dll", EntryPoint:="ocrFindPlatesJPEG", CallingConvention:=CallingConvention.Cdecl)>
    Private Shared Function ocrFindPlatesJPEG(ByVal id_ocr As Integer, ByVal src_image As Byte(),
                              ByVal image_length As Integer,
                              ByVal time_stamp_frame As Long,
                              ByVal time_counter As Long) As Integer
    End Function

    ''' <summary>  This function processes the frame in BMP24 searching possible plates. </summary>
    ''' <param name="id_ocr">Id of the OCR engine instance returned by OCRInitialize routine.</param>
    ''' <param name="src_image">  Image buffer allocated and accessible to the OCR Engine.   </param>
    ''' <param name="image_length">  Image length in bytes. </param>
    ''' <param name="time_stamp_frame"> Time stamp of this frame (0 if not available). It is provided as a parameter. </param>
    ''' <param name="time_counter">  Elapsed time since the engine started its execution.</param>
    <DllImport("pelrarix_ocr.dll", EntryPoint:="ocrFindPlatesBMP24", CallingConvention:=CallingConvention.Cdecl)>
    Private Shared Function ocrFindPlatesBMP24(ByVal id_ocr As Integer, ByVal src_image As Byte(),
                              ByVal image_length As Integer,
                              ByVal time_stamp_frame As Long,
                              ByVal time_counter As Long) As Integer
    End Function


    ''' <summary> This function checks whether the OCR engine framework is initialized or not.</summary>
    ''' <param name="id_ocr">Id of the OCR engine instance returned by OCRInitialize routine.</param>
    ''' <returns> 0 if the OCR engine instance cannot be found by it ID, 1 if the OCR engine was already found and initialized.</returns>
    <DllImport("pelrarix_ocr.dll", EntryPoint:="ocrInitialized", CallingConvention:=CallingConvention.Cdecl)>
    Private Shared Function ocrInitialized(ByVal id_ocr As Integer) As Integer
    End Function

    ''' <summary> This function releases all the allocated data to the OCR Instance decreasing the number of instances created.</summary>
    ''' <param name="id_ocr">Id of the OCR engine instance returned by OCRInitialize routine.</param>
    ''' <returns>true if it succeed </returns>
    <DllImport("pelrarix_ocr.dll", EntryPoint:="ocrShutdown", CallingConvention:=CallingConvention.Cdecl)>
    Private Shared Function ocrShutdown(ByVal id_ocr As Integer) As Integer
    End Function


    ''' <summary>  This function binds a ROI to the current initialized instance.  </summary>
    ''' <param name="id_ocr">  Id of the OCR engine instance returned by OCRInitialize routine.</param>
    ''' <param name="roi_id">   Id of the ROI to bind the instance to.</param>
    ''' <param name="xy_points"> x and y polygon points in a single dimension array, first point in index 0 and 1, 2nd o 3, 3rd in 4 and 5 etc.  </param>
    ''' <param name="num_points">  Number of ROI points. The max value allowed is 6.</param>
    ''' <param name="roi_type"> ROI_LICENSE_PLATES or ROI_VEHICLE_OUT.  </param>
    ''' <returns>returns zero if success else a negative number with the error code</returns>
    <DllImport("pelrarix_ocr.dll", EntryPoint:="ocrAddPolygonROI", CallingConvention:=CallingConvention.Cdecl)>
    Private Shared Function ocrAddPolygonROI(ByVal id_ocr As Integer,
                              ByVal roi_id As Integer,
                              ByVal xy_points As Integer(),
                              ByVal num_points As Integer,
                              ByVal roi_type As Integer) As Integer
    End Function

    ''' <summary>  This function removes the ROI from the processing.  </summary>
    ''' <param name="id_ocr">Id of the OCR engine instance returned by OCRInitialize routine.</param>
    ''' <param name="roi_id"> Id of the ROI to remove </param>
    ''' <returns>returns zero if success else a negative number with the error code</returns>
    <DllImport("pelrarix_ocr.dll", EntryPoint:="ocrRemovePolygonROI", CallingConvention:=CallingConvention.Cdecl)>
    Private Shared Function ocrRemovePolygonROI(ByVal id_ocr As Integer,
                              ByVal roi_id As Integer) As Integer
    End Function

    ''' <summary>  This function configures the analytics which has to ran in RealTime. The tInitMMC parameter points to a structure containing all the required data to initialize the derived analytic types. To configure these analytics within the pelrarix MMC, the following parameters have to be provided:
    ''' -- AnalyticType: Desired feature to analyze (MMC_ANALYTIC_TYPE from pelrarix MMC)
    ''' -- Analytics quality: Accuracy level required for OCR operations (MMC_ANALYTIC_QUALITY from pelrarix MMC). If the AnalyticsQuality value set to MMC_LOW _ QUALITY, the height of the PlateImage is forced to a band height equal to 64 pixels. If the value set to MMC_NORMAL_QUALITY, then the height is defined to a height larger than 64 pixels.
    ''' -- MinGlobalConfidence: Minimum confidence level required to recognize a sample 
    ''' -- GenerateVehicleImage: Needs to be set to 1 if the plate image needs to be delivered (the service may decide according to the value specified for the AnalyticType):
    ''' </summary>
    ''' <param name="id_ocr">Id of the OCR engine instance returned by OCRInitialize routine. </param>
    ''' <param name="init_info">Pointer to the structure containing all the data used to initialize the analytics. Information data for MMC to be initialized. </param>
    ''' <param name="path_mmc_data">Path containing the MMC data files (PelrarixMMC.db) </param>
    ''' <returns>returns zero if success else a negative number with the error code</returns>
    <DllImport("pelrarix_ocr.dll", EntryPoint:="ocrConfigAnalyticsMMC", CallingConvention:=CallingConvention.Cdecl)>
    Private Shared Function ocrConfigAnalyticsMMC(ByVal id_ocr As Integer,
                              ByVal init_info As IntPtr,
                              <MarshalAsAttribute(UnmanagedType.LPStr)> ByVal path_mmc_data As String) As Integer
    End Function


    ''' <summary> This function allows to run analytic on a given rectangular portion of an image without processing the specific OCR settings. </summary>
    ''' <param name="id_ocr">Id of the OCR engine instance returned by OCRInitialize routine. </param>
    ''' <param name="src_image">  Image buffer allocated and accessible to the OCR Engine. </param>
    ''' <param name="region_rect"> The rectangular portion (four coordinates in an array of integer) of the full image where the MMC analytics will be run. </param>
    ''' <param name="avg_pixels_height">(optional) average character height in pixels. In auto-detect mode shall be set to 0  </param>
    ''' <param name="analytics_info">Information provided by MMC. </param>
    ''' <returns> 0 if no analytic information available or different from zero if some information is available. </returns>
    <DllImport("pelrarix_ocr.dll", EntryPoint:="ocrAnalyzeMMCAlone", CallingConvention:=CallingConvention.Cdecl)>
    Private Shared Function ocrAnalyzeMMCAlone(ByVal id_ocr As Integer,
                              ByVal src_image As tImageDataRaw,
                              ByVal region_rect As Integer(),
                              ByVal avg_pixels_height As Integer,
                              ByVal analytics_info As IntPtr) As Integer
    End Function


    ''' <summary> This function indicates the direction of movement allowed by the recognized samples. </summary>
    ''' <param name="id_ocr">Id of the OCR engine instance returned by OCRInitialize routine.</param>
    ''' <param name="moving_away">1 for keep vehicles moving away in the results</param>
    ''' <param name="moving_approaching">1 for keep vehicles approaching in the results</param>
    ''' <param name="moving_unknown">1 for keep vehicles not clarified yet in the results</param>
    ''' <returns>0 if success or a negative error code otherwise</returns>
    <DllImport("pelrarix_ocr.dll", EntryPoint:="ocrFilterPlateResultByVehicleDirection", CallingConvention:=CallingConvention.Cdecl)>
    Private Shared Function ocrFilterPlateResultByVehicleDirection(ByVal id_ocr As Integer,
                                                                 ByVal moving_away As Integer,
                                                                 ByVal moving_approaching As Integer,
                                                                 ByVal moving_unknown As Integer) As Integer
    End Function

    ''' <summary> This function configures image rotation while processing the image. Rotation is applied first to the source image before reducing it to the working area of interest. 
    ''' It is expected to detect less than 30 degrees from horizontal </summary>
    ''' <param name="id_ocr">Id of the OCR engine instance returned by OCRInitialize routine.</param>
    ''' <param name="rotation_code">Code for image rotation (0-none (default), 1-clock wise, 2-counter clockwise, 3-bottom-up)</param>
    ''' <returns>0 if success or a negative error code otherwise</returns>
    <DllImport("pelrarix_ocr.dll", EntryPoint:="ocrApplyImageRotation", CallingConvention:=CallingConvention.Cdecl)>
    Private Shared Function ocrApplyImageRotation(ByVal id_ocr As Integer, ByVal rotation_code As Integer) As Integer
    End Function

    ''' <summary>  This function applies a resizing operation to the image to be processed. In case a resolution higher than 640 pixels (for example 800) is reached, the resizing operation is triggered. </summary>
    ''' <param name="id_ocr">  Id of the OCR engine instance returned by OCRInitialize routine.</param>
    ''' <param name="new_width">  Specifies the width in pixels to which the input image will be resized.    </param>
    ''' <param name="new_height">   Specifies the height in pixels to which the input image will be resized. </param>
    ''' <returns>returns zero if success else a negative number with the error code</returns>
    <DllImport("pelrarix_ocr.dll", EntryPoint:="ocrApplyImageResizing", CallingConvention:=CallingConvention.Cdecl)>
    Private Shared Function ocrApplyImageResizing(ByVal id_ocr As Integer, ByVal new_width As Integer, ByVal new_height As Integer) As Integer
    End Function

    ''' <summary>  This function gets the OCR processing time of the last read. </summary>
    ''' <param name="id_ocr">Id of the OCR engine instance returned by OCRInitialize routine.</param>
    ''' <returns>ocr_proc_time the OCR processing time in ms. it should be stored by the caller. Allows to concurrent calls just protecting this var.</returns>
    <DllImport("pelrarix_ocr.dll", EntryPoint:="ocrGetReadTime", CallingConvention:=CallingConvention.Cdecl)>
    Private Shared Function ocrGetReadTime(ByVal id_ocr As Integer) As Double
    End Function

    ''' <summary>  This function allows to retrieve the number of plates found by the pelrarix OCR. </summary>
    ''' <param name="id_ocr">  Id of the OCR engine instance returned by OCRInitialize routine.</param>
    ''' <returns> Number of plates found. </returns>
    <DllImport("pelrarix_ocr.dll", EntryPoint:="ocrGetNumPlatesRead", CallingConvention:=CallingConvention.Cdecl)>
    Private Shared Function ocrGetNumPlatesRead(ByVal id_ocr As Integer) As Integer
    End Function


    ''' <summary> After the pelrarix OCR processing, this function allows to access each plate information.</summary>
    ''' <param name="id_ocr">  Id of the OCR engine instance returned by OCRInitialize routine.</param>
    ''' <param name="index_plate"> Specifies the plate index inside the array of results. Values range from 0 to (GetNumPlatesRead-1). </param>
    ''' <param name="plate_info">  Information data for the plate to be checked. </param>
    ''' <param name="analytics_info"> Information provided by MMC allocated by caller. </param>
    ''' <returns> true if success otherwise false </returns>
    <DllImport("pelrarix_ocr.dll", EntryPoint:="ocrGetPlateInfo", CallingConvention:=CallingConvention.Cdecl)>
    Private Shared Function ocrGetPlateInfo(ByVal id_ocr As Integer,
               ByVal index_plate As Integer, ByVal plate_info As IntPtr, ByVal analytics_info As IntPtr) As Integer
    End Function



    ''' <summary>  This function returns the unique identifier for a given world country state code name. </summary><param name="str_world_name"> The Country state name. </param>
    ''' <returns>A positive number with the universal state name id else 0 if the function cannot find the string specified.</returns>
    <DllImport("pelrarix_ocr.dll", EntryPoint:="ocrGetWorldCountryStateCode", CallingConvention:=CallingConvention.Cdecl)>
    Public Shared Function ocrGetWorldCountryStateCode(<MarshalAsAttribute(UnmanagedType.LPStr)> ByVal str_world_name As String) As Integer
    End Function

    ''' <summary> This function get the max number of instances the OCR SDK is able to manage. </summary>
    ''' <returns>The max number of instances allowed, or zero if it cannot find the DLL</returns>
    <DllImport("pelrarix_ocr.dll", EntryPoint:="ocrGetMaxNumInstances", CallingConvention:=CallingConvention.Cdecl)>
    Public Shared Function ocrGetMaxNumInstances() As Integer
    End Function

    ''' <summary> This function is necessary to assign a debug file along the process. Further executions will dump processing images and extra information along the OCR procedure
    ''' This allows to detect cases where the program is designed to obtain a particular result and it can be analyzed offline.
    ''' </summary>
    ''' <param name="str_file_name_dbg"> The text file for the debug information (if empty no debug information will be save (NULL value just disables the file) </param>
    ''' <returns>A positive number if successful, negative in case of error.</returns>
    <DllImport("pelrarix_ocr.dll", EntryPoint:="ocrDebugFileName", CallingConvention:=CallingConvention.Cdecl)>
    Private Shared Function ocrDebugFileName(ByVal str_file_name_dbg As String) As Integer
    End Function

#End Region

    ''' <summary> The object instance. </summary>
    Private Shared _ocrInstance As ZalvinorAlprApi = Nothing


    ''' <summary> Return a reference to the only instance of ZalvinorAlprApi class </summary>
    ''' <returns> reference to the only instance of ZalvinorAlprApi class </returns>
    Public Shared Function GetOcrInstance() As ZalvinorAlprApi
        ' The check and the creation run under one lock, so two threads calling at once cannot
        ' each create their own instance.
        SyncLock _initLock
            If _ocrInstance Is Nothing Then _ocrInstance = New ZalvinorAlprApi()
            GetOcrInstance = _ocrInstance
        End SyncLock
    End Function

    ''' <summary> Callback for new reads </summary>
    Private Sub OnNewPlateInfo(ByVal event_plate_info As tEventPlateDataRaw, ByVal user_info As IntPtr)
        ' New public objects are built for every event, so a client may keep them after the
        ' callback returns without a later event overwriting them.
        Dim local_event As New ZalvinorEventPlateInfo

        local_event.PlateInfo = New ZalvinorPlateInfo
        local_event.AnalyticsInfo = New ZalvinorAnalytics
        local_event.ImageInfo = New ZalvinorImageInfo

        ' The scalar header fields are copied straight across. The nested plate, analytics and
        ' image parts are converted below.
        local_event.OcrId = event_plate_info.id_ocr
        local_event.TimeStamp = event_plate_info._time_stamp_frame
        local_event.TimeCounter = event_plate_info._time_counter

        marshall_plate_to_public(local_event.PlateInfo, event_plate_info._plate_info)
        marshall_analytics_to_public(local_event.AnalyticsInfo, event_plate_info._analytic_info)
        marshall_image_to_public(local_event.ImageInfo, event_plate_info._source_image)

        'Notifying the new plate
        Me._objNewPlateEvent(local_event)
    End Sub


    ''' <summary>  This function sets up a callback to specify a function to be called when an event of new plate has occurred. 
    ''' This event is only triggered when detecting plates in asynchronous mode (AutoRecognition = TRUE  within OcrConfigExtended). </summary>
    ''' <param name="function_delegate"> Callback of type OnNewPlateDelegate, where the client is notified of reads</param>
    Public Sub ocr_set_new_plate_results_callback(ByVal function_delegate As OnNewPlateDelegate)
        ' The client delegate is stored before the native registration, so a callback that fires
        ' right after registration already finds a target.
        Me._objNewPlateEvent = function_delegate

        'Preparing the callback function to be notified when a new plate is found
        Me._objNewPlateCB = New OnNewPlateInfoDelegate(AddressOf OnNewPlateInfo)

        ' The marshaled delegate is held in a field because the DLL keeps only a raw function
        ' pointer. If the delegate were collected, the next native callback would call into freed
        ' code. user_info is always IntPtr.Zero here, and OnNewPlateInfo does not read it.
        ocrSetNewPlateResultsCallback(Marshal.GetFunctionPointerForDelegate(Me._objNewPlateCB), IntPtr.Zero)
    End Sub

    ''' <summary>
    ''' This function returns a number indicating the current region and OCR version
    ''' </summary>
    ''' <returns>
    ''' Region number
    ''' </returns>
    Public Function ocr_GetRegionId() As Integer

        Return ocrGetRegionId()

    End Function

    ''' <summary>
    ''' The array is pinned and passed as a bare pointer. The caller must allocate it large enough
    ''' for every code the DLL writes. The DLL's return value is passed back unchanged.
    ''' </summary>
    Public Function ocr_GetCodesCountriesAvailable(ByVal array_country_codes As Integer()) As Integer

        Return ocrGetCodesCountriesAvailable(array_country_codes)
    End Function

    ''' <summary>
    ''' Only part of the native settings is exposed. The remaining ocrInitialize arguments are fixed
    ''' in the call below.
    ''' </summary>
    Public Function initialize(ByVal oper_mode As enumOperMode,
                                  ByVal list_countries_codes As Integer(),
                                  ByVal num_list_countries_codes As Integer,
                                  ByVal same_plate_delay As Integer,
                                  ByVal same_plate_max_chars_distance As Integer,
                                  ByVal min_char_height As Integer,
                                  ByVal max_char_height As Integer,
                                  ByVal min_global_confidence As Integer,
                                  ByVal min_character_confidence As Integer,
                                  ByVal grammar_strict As Boolean,
                                  ByVal min_num_plate_characters As Integer,
                                  ByVal max_slop_angle As Integer,
                                  ByVal ocr_complexity As Integer,
                                  Optional reserverd As Integer = 0) As Integer

        ' Arguments are positional and all Integer, so a shifted argument compiles without error.
        ' Order must follow the ocrInitialize declaration exactly. Nothing with a count of 0
        ' passes a null pointer, so no USA state codes are used. A result of 0 means
        ' initialization failed.
        Return ocrInitialize(oper_mode,
                        list_countries_codes,
                        num_list_countries_codes,
                        Nothing,
                        0,
                        same_plate_delay,
                        same_plate_max_chars_distance,
                        min_char_height,
                        max_char_height,
                        min_global_confidence,
                        min_character_confidence,
                        bool_to_int(grammar_strict),
                        min_num_plate_characters,
                        0, 'DEBUG: fixed value
                        max_slop_angle,
                        0, 'DEBUG: fixed value
                        ocr_complexity,
                         0, 'DEBUG: fixed value
                         1, 'DEBUG: fixed value
                         0, 'DEBUG: fixed value
                         reserverd)
    End Function

    ''' <summary>
    ''' Values are passed unchanged with no range checks.
    ''' </summary>
    Public Function configure_multiplate_reader(id_ocr As Integer,
                                   min_num_occurrences As Integer,
                                   max_num_occurrences As Integer,
                                   mp_recognition_timeout As Integer,
                                   mp_index_return_plate_sample As Integer) As Integer

        Return ocrConfigureMultiPlateReader(id_ocr,
                                           min_num_occurrences,
                                           max_num_occurrences,
                                           mp_recognition_timeout,
                                           mp_index_return_plate_sample)
    End Function


    ''' <summary> This function releases all the allocated data to the OCR Instance decreasing the number of instances created.</summary>
    ''' <parameter> id_ocr Id of the OCR engine instance returned by OCRInitialize routine.</parameter>
    ''' <returns>The engine's result: nonzero if the instance was found and released.</returns>
    Public Function shutdown(ByVal id As Integer) As Integer

        Return ocrShutdown(id)
    End Function

    ''' <summary> This function checks whether the OCR engine framework is initialized or not.</summary>
    ''' <param name="id">Id of the OCR engine instance returned by OCRInitialize routine.</param>
    ''' <returns> 0 if the OCR engine instance cannot be found by it ID, 1 if the OCR engine was already found and initialized.</returns>
    Public Function is_initialized(ByVal id As Integer) As Boolean
        ' Only an exact 1 counts as initialized. 0 or any other value gives False.
        If (ocrInitialized(id) = 1) Then
            is_initialized = True
        Else
            is_initialized = False
        End If
    End Function

    ''' <summary> To read a plate: </summary>
    Public Function read_plate_rgb(ByVal id As Integer,
                                        ByVal img_width As Integer,
                                        ByVal img_height As Integer,
                                        ByVal img_bytes As Byte(),
                                        Optional time_stamp As Long = 0,
                                        Optional time_counter As Long = 0) As Integer
        ' The pinned array is passed with no length. The DLL reads width × height pixels in the
        ' named format, so the buffer must hold at least one full frame of that size. time_stamp
        ' and time_counter default to 0.
        Return ocrFindPlatesRGB(id, img_bytes, img_width, img_height, time_stamp, time_counter)
    End Function

    Public Function read_plate_yuy2(ByVal id As Integer,
                                         ByVal img_width As Integer,
                                         ByVal img_height As Integer,
                                         ByVal img_bytes As Byte(),
                                         Optional time_stamp As Long = 0,
                                         Optional time_counter As Long = 0) As Integer


        ' YUY2 uses 2 bytes per pixel: a 640 × 480 frame is 614,400 bytes.
        Return ocrFindPlatesYUY2(id, img_bytes, img_width, img_height, time_stamp, time_counter)
    End Function

    Public Function read_plate_i420(ByVal id As Integer,
                                         ByVal img_width As Integer,
                                         ByVal img_height As Integer,
                                         ByVal img_bytes As Byte(),
                                         Optional time_stamp As Long = 0,
                                         Optional time_counter As Long = 0) As Integer

        ' I420 uses 12 bits per pixel: a 640 × 480 frame is 307,200 luma bytes plus 76,800 each
        ' for U and V, 460,800 in all.
        Return ocrFindPlatesI420(id, img_bytes, img_width, img_height, time_stamp, time_counter)
    End Function

    Public Function read_plate_nv12(ByVal id As Integer,
                                         ByVal img_width As Integer,
                                         ByVal img_height As Integer,
                                         ByVal img_bytes As Byte(),
                                         Optional time_stamp As Long = 0,
                                         Optional time_counter As Long = 0) As Integer

        ' NV12 has the same 460,800 bytes for 640 × 480 as I420, with U and V interleaved in one
        ' plane.
        Return ocrFindPlatesNV12(id, img_bytes, img_width, img_height, time_stamp, time_counter)
    End Function

    Public Function read_plate_nv21(ByVal id As Integer,
                                         ByVal img_width As Integer,
                                         ByVal img_height As Integer,
                                         ByVal img_bytes As Byte(),
                                         Optional time_stamp As Long = 0,
                                         Optional time_counter As Long = 0) As Integer

        ' NV21 has the same size as NV12, with V before U in the interleaved plane.
        Return ocrFindPlatesNV21(id, img_bytes, img_width, img_height, time_stamp, time_counter)
    End Function

    Public Function read_plate_bayer_rggb(ByVal id As Integer,
                                         ByVal img_width As Integer,
                                         ByVal img_height As Integer,
                                         ByVal img_bytes As Byte(),
                                         Optional time_stamp As Long = 0,
                                         Optional time_counter As Long = 0) As Integer

        Return ocrFindPlatesBAYER_RGGB(id, img_bytes, img_width, img_height, time_stamp, time_counter)
    End Function

    Public Function read_plate_uyvy(ByVal id As Integer,
                                         ByVal img_width As Integer,
                                         ByVal img_height As Integer,
                                         ByVal img_bytes As Byte(),
                                         Optional time_stamp As Long = 0,
                                         Optional time_counter As Long = 0) As Integer

        ' UYVY also uses 2 bytes per pixel, only in a different byte order from YUY2.
        Return ocrFindPlatesUYVY(id, img_bytes, img_width, img_height, time_stamp, time_counter)
    End Function

    Public Function read_plate_gray8(ByVal id As Integer,
                                         ByVal img_width As Integer,
                                         ByVal img_height As Integer,
                                         ByVal img_bytes As Byte(),
                                         Optional time_stamp As Long = 0,
                                         Optional time_counter As Long = 0) As Integer

        ' One byte per pixel: a 640 × 480 frame is 307,200 bytes.
        Return ocrFindPlatesGray8(id, img_bytes, img_width, img_height, time_stamp, time_counter)
    End Function

    Public Function read_plate_jpeg(ByVal id As Integer,
                                         ByVal img_bytes As Byte(),
                                         Optional time_stamp As Long = 0,
                                         Optional time_counter As Long = 0) As Integer

        ' The whole array length is sent as the image length, so the array must hold exactly one
        ' encoded file with no trailing bytes. Width and height come from the JPEG header. A
        ' Nothing array throws NullReferenceException here, before the DLL is called.
        Return ocrFindPlatesJPEG(id, img_bytes, img_bytes.Length, time_stamp, time_counter)
    End Function

    Public Function read_plate_BMP24(ByVal id As Integer,
                                         ByVal img_bytes As Byte(),
                                         Optional time_stamp As Long = 0,
                                         Optional time_counter As Long = 0) As Integer

        ' As with JPEG, the entire array is treated as one BMP file and its dimensions come from
        ' the file header. A Nothing array throws before the native call.
        Return ocrFindPlatesBMP24(id, img_bytes, img_bytes.Length, time_stamp, time_counter)
    End Function

    ''' <summary>  This function gets the OCR processing time of the last read. </summary>
    ''' <returns> Time spent to perform the OCR operation in milliseconds. </returns>
    Public Function get_ocr_proc_time(id As Integer) As Integer

        ' CInt rounds half to even, so 12.5 ms becomes 12, 13.5 ms becomes 14 and 12.7 ms becomes
        ' 13. Sub-millisecond precision is lost.
        Return CInt(ocrGetReadTime(id))
    End Function

    ''' <summary>  This function allows to retrieve the number of plates found by the pelrarix OCR. </summary>
    ''' <param name="id">  Id of the OCR engine instance returned by OCRInitialize routine.</param>
    ''' <returns> Number of plates found. </returns>
    Public Function get_num_plates_read(id As Integer) As Integer

        ' Valid indices for get_plate_info run from 0 to this count minus 1.
        Return ocrGetNumPlatesRead(id)

    End Function

    ''' <summary> This function is used to retrieve the information about a given recognized plate from the processing.</summary>
    ''' <param name="id">  Id of the OCR engine instance returned by OCRInitialize routine.</param>
    ''' <param name="index_plate">  plate index inside the array of results. </param>
    ''' <param name="plate_info"> Plate information structure obtained. </param>
    ''' <returns> True if the pls sample exist else false</returns>
    Public Function get_plate_info(ByVal id As Integer,
                                        ByVal index_plate As Integer,
                                        ByRef plate_info As ZalvinorPlateInfo,
                                        ByRef analytics_info As ZalvinorAnalytics) As Boolean

        'Preparing the structure to hold our data
        Dim plateRaw As New tPlateDataRaw
        Dim analyticsRaw As New tAnalyticsRaw

        ' Holds the return code of ocrGetPlateInfo, which the check below treats as success or
        ' failure.
        Dim result_code As Integer = 0

        'Preparing the memory to be exchanged with the DLL
        Dim buff_plate As IntPtr = Marshal.AllocHGlobal(Marshal.SizeOf(GetType(tPlateDataRaw)))
        ' fDeleteOld is False because the freshly allocated block holds no previously marshaled
        ' structure. True would try to release whatever bytes happen to be there.
        Marshal.StructureToPtr(plateRaw, buff_plate, False)

        Dim buff_analytics As IntPtr = Marshal.AllocHGlobal(Marshal.SizeOf(GetType(tAnalyticsRaw)))
        Marshal.StructureToPtr(analyticsRaw, buff_analytics, False)

        ''Calling the getter for the plate
        result_code = ocrGetPlateInfo(id, index_plate, buff_plate, buff_analytics)

        ''Getting the data back from unmanaged to managed
        plateRaw = CType(Marshal.PtrToStructure(buff_plate, GetType(tPlateDataRaw)), tPlateDataRaw)
        ' PtrToStructure copies into a new managed object, so the unmanaged buffers can be freed
        ' right after.
        analyticsRaw = CType(Marshal.PtrToStructure(buff_analytics, GetType(tAnalyticsRaw)), tAnalyticsRaw)

        '' Releasing unmanaged memory
        Marshal.FreeHGlobal(buff_plate)
        ' All fields are inline fixed-size buffers, so freeing the two blocks releases everything.
        ' No nested native allocations remain.
        Marshal.FreeHGlobal(buff_analytics)

        ' Only a return of 1 counts as success. On any other value, plate_info and analytics_info
        ' are left exactly as the caller passed them. The conversion functions set properties on
        ' existing objects rather than creating them.
        If result_code = 1 Then
            ''Converting the data to public structures
            marshall_plate_to_public(plate_info, plateRaw)

            ''Converting the data to public structures
            marshall_analytics_to_public(analytics_info, analyticsRaw)

        End If

        ' Same test as above: True only when ocrGetPlateInfo returned 1.
        Return result_code.Equals(1)

    End Function

    ''' <summary> This function binds a ROI to the current initialized instance.  </summary>
    ''' <param name="ocr_id">  Id of the OCR engine instance returned by OCRInitialize routine.</param>
    ''' <param name="roi_id">   Id of the ROI to bind the instance to.</param>
    ''' <param name="xy_points"> x and y polygon points in a single dimension array </param>
    ''' <param name="num_points">  Number of ROI points. The max value allowed is 6.    </param>
    ''' <param name="roi_type"> ROI_LICENSE_PLATES or ROI_VEHICLE_OUT.  </param>
    ''' <returns>returns zero if success else a negative number with the error code</returns>
    Public Function add_polygon_roi(ByVal ocr_id As Integer,
                                  ByVal roi_id As Integer,
                                  ByVal xy_points As Integer(),
                                  ByVal num_points As Integer,
                                  ByVal roi_type As Integer) As Integer

        ' xy_points holds x and y pairs in sequence, so it needs 2 × num_points entries. The
        ' 6-point maximum needs 12 integers.
        add_polygon_roi = ocrAddPolygonROI(ocr_id, roi_id, xy_points, num_points, roi_type)

    End Function


    ''' <summary>  This function removes the ROI from the processing.  </summary>
    ''' <param name="ocr_id">Id of the OCR engine instance returned by OCRInitialize routine.</param>
    ''' <returns>returns zero if success else a negative number with the error code</returns>
    Public Function remove_polygon_roi(ByVal ocr_id As Integer, ByVal roi_id As Integer) As Integer

        remove_polygon_roi = ocrRemovePolygonROI(ocr_id, roi_id)

    End Function


    ''' <summary> This function configures image rotation while processing the image. Rotation is applied first to the source image before reducing it to the working area of interest. 
    ''' It is expected to detect less than 30 degrees from horizontal </summary>
    ''' <param name="id">Id of the OCR engine instance returned by OCRInitialize routine.</param>
    ''' <param name="rotation_code">Code for image rotation (0-none, 1-clock wise, 2-counter clockwise, 3-bottom-up)</param>
    ''' <returns>0 if success or a negative error code otherwise</returns>
    Public Function apply_image_rotation(ByVal id As Integer, ByVal rotation_code As Integer) As Integer

        ' rotation_code is passed through unchecked. Validation, if any, happens in the DLL.
        apply_image_rotation = ocrApplyImageRotation(id, rotation_code)

    End Function

    ''' <summary> This function applies a resizing operation to the image to be processed. In case a resolution higher than 640 pixels (for example 800) is reached, the resizing operation is triggered. </summary>
    ''' <param name="id">Id of the OCR engine instance returned by OCRInitialize routine.</param>
    ''' <param name="new_width"> sets the max allowed width dimension of the input image before being analyzed. </param>
    ''' <param name="new_height"> sets the max allowed height dimension of the input image before being analyzed.</param>
    ''' <returns>0 if success or a negative error code otherwise</returns>
    Public Function apply_image_resizing(ByVal id As Integer, ByVal new_width As Integer, ByVal new_height As Integer) As Integer

        ' Both dimensions are passed through unchecked.
        apply_image_resizing = ocrApplyImageResizing(id, new_width, new_height)

    End Function

    ''' <summary>  This function indicates the direction of movement allowed by the recognized samples. </summary>
    ''' <param name="id">  Id of the OCR engine instance returned by OCRInitialize routine.</param>
    ''' <param name="moving_away">1 for keep vehicles moving away in the results</param>
    ''' <param name="moving_approaching">1 for keep vehicles approaching in the results</param>
    ''' <param name="moving_unknown">1 for keep vehicles not clarified yet in the results</param>
    ''' <returns>0 if success or a negative error code otherwise</returns>
    Public Function ocr_filter_plate_result_by_vehicle_direction(ByVal id As Integer,
                                                                 ByVal moving_away As Boolean,
                                                                 ByVal moving_approaching As Boolean,
                                                                 ByVal moving_unknown As Boolean) As Integer

        ' The DLL takes integer flags, so each Boolean is converted before the call.
        ocr_filter_plate_result_by_vehicle_direction = ocrFilterPlateResultByVehicleDirection(id, bool_to_int(moving_away), bool_to_int(moving_approaching), bool_to_int(moving_unknown))

    End Function

    ''' <summary>Function enabled for configuring the Multi Media Processing (MMC)</summary>
    ''' <param name="id_ocr">Id of the OCR engine instance returned by OCRInitialize routine. </param>
    ''' <param name="init_info">Data structure containing the information required to configure the ALPR analytics. </param>
    ''' <returns>0 if success or a negative error code otherwise</returns>
    Public Function ocr_config_mmc(ByVal id_ocr As Integer,
                                   ByVal init_info As ZalvinorInitMMC,
                                   ByVal path_mmc_data As String) As Integer


        ' The DLL receives a pointer to this copy, never to init_info itself.
        Dim tInitMMCRawObj As New tInitMMCRaw()

        ''Preparing the structure to hold our data
        tInitMMCRawObj._analytic_type = init_info.AnalyticType
        tInitMMCRawObj._analytics_quality = init_info.AnalyticsQuality
        tInitMMCRawObj._min_global_confidence = init_info.MinGlobalConfidence
        tInitMMCRawObj._generate_vehicle_image = init_info.GenerateVehicleImage

        ''Preparing the memory to be exchanged with the DLL
        Dim buff_init_mmc As IntPtr = Marshal.AllocHGlobal(Marshal.SizeOf(GetType(tInitMMCRaw)))
        ' fDeleteOld is False for the same reason as in get_plate_info. The buffer is freed once
        ' ocrConfigAnalyticsMMC returns, so the pointer is valid only for the duration of that
        ' call. path_mmc_data goes out as an ANSI string, so characters outside the ANSI code page
        ' may not survive.
        Marshal.StructureToPtr(tInitMMCRawObj, buff_init_mmc, False)

        ''Calling the setter 
        ocr_config_mmc = ocrConfigAnalyticsMMC(id_ocr, buff_init_mmc, path_mmc_data)

        ''Releasing unmanaged memory
        Marshal.FreeHGlobal(buff_init_mmc)

        Return ocr_config_mmc

    End Function

    ''' <summary>  This function returns the unique identifier for a given world country state code name. </summary><param name="str_country_state_name"> The Country state name. </param>
    ''' <returns>A positive number with the universal state name id else 0 if the function cannot find the string specified.</returns>
    Public Function get_world_country_state_code(ByVal str_country_state_name As String) As Integer

        ' The name is converted to ANSI before the call. A return of 0 means the name was not
        ' found.
        get_world_country_state_code = ocrGetWorldCountryStateCode(str_country_state_name)

    End Function

    ''' <summary> This function get the max number of instances the OCR SDK is able to manage. </summary>
    ''' <returns>The max number of instances allowed, or zero if it cannot find the DLL</returns>
    Public Function get_max_num_instances() As Integer

        get_max_num_instances = ocrGetMaxNumInstances()

    End Function

    ''' <summary> This function is necessary to assign a debug file along the process. Further executions will dump processing images and extra information along the OCR procedure
    ''' This allows to detect cases where the program is designed to obtain a particular result and it can be analyzed offline.
    ''' </summary>
    ''' <param name="str_file_name_dbg"> The text file for the debug information (if empty no debug information will be save (NULL value just disables the file) </param>
    ''' <returns>true if it is valid the file requested </returns>
    Public Function set_file_name_debug(ByVal str_file_name_dbg As String) As Boolean

        ' Only a positive result maps to True. Zero and negative codes both give False.
        set_file_name_debug = ocrDebugFileName(str_file_name_dbg) > 0

    End Function

    ''' <summary>
    ''' Function for providing an unicode string without including Null Characters
    ''' </summary>
    ''' <param name="arr_bytes">
    ''' Array of bytes source to convert each 2 as an unicode character.
    ''' </param>
    ''' <param name="idx_start">
    ''' Array index where you expect the start of the unicode string.
    ''' </param>
    ''' <returns>
    ''' Unicode string ready for using properly.
    ''' </returns>
    Private Function get_unicode_string_from_bytes_array(ByVal arr_bytes As Byte(), ByVal idx_start As Integer) As String
        ' Decodes a zero-terminated UTF-16 little-endian string held in a raw byte array.
        Dim delimiter As Byte = 0
        Dim idx_end As Integer = 0
        ' 256 bytes is 128 UTF-16 units, the size of the raw arrays. A terminator at byte 254
        ' yields 127 characters. With no terminator in the array, the result is an empty string,
        ' not a truncated one.
        Const MAX_SIZE_UNICODE_ARRAY As Integer = 256

        ' A Nothing array gives an empty string.
        If Not (arr_bytes Is Nothing) Then
            ' The index steps by 2 because each UTF-16 unit is 2 bytes. Only a unit whose two
            ' bytes are both zero is the terminator.
            While (idx_end < MAX_SIZE_UNICODE_ARRAY) AndAlso (arr_bytes(idx_end) <> delimiter Or arr_bytes(idx_end + 1) <> delimiter)
                'Moving in unicode step (2 bytes)
                idx_end += 2
            End While

            If idx_end < MAX_SIZE_UNICODE_ARRAY Then
                ' The third argument is a byte count. For bytes 41 00 42 00 00 00 the scan stops
                ' at 4, and GetString(arr, 0, 4) returns two characters.
                Return Text.Encoding.Unicode.GetString(arr_bytes, idx_start, idx_end)
            End If
        End If

        ' Returned both for a Nothing array and when no terminator appears within the scanned
        ' span.
        Return ""
    End Function

    ''' <summary>
    ''' Fills the object passed in and returns that same object. Callers ignore the return value.
    ''' </summary>
    Private Function marshall_plate_to_public(ByRef plate_info As ZalvinorPlateInfo, plate_raw As tPlateDataRaw) As ZalvinorPlateInfo

        plate_info.PlateBoundingBox = plate_raw._plate_bounding_box

        plate_info.PlateCharsConfidence = plate_raw._character_read_confidence
        plate_info.PlateCharsBoundingRect = plate_raw._character_bounding_box
        plate_info.PlateConfidence = plate_raw._plate_read_confidence
        plate_info.CountryConfidence = plate_raw._plate_country_confidence
        plate_info.PlateCountry = plate_raw._plate_country
        plate_info.PlateNumberAscii = plate_raw._plate_number_ascii

        ' The ANSI fields above arrive as strings from the marshaler. These Unicode fields arrive
        ' as raw bytes and are decoded here. All callers pass 0 as the start index.
        plate_info.PlateNumber = get_unicode_string_from_bytes_array(plate_raw._plate_number_unicode, 0)
        plate_info.PlateState = get_unicode_string_from_bytes_array(plate_raw._plate_state, 0)
        plate_info.PlateCategory = get_unicode_string_from_bytes_array(plate_raw._plate_category, 0)
        plate_info.PlateFormatted = get_unicode_string_from_bytes_array(plate_raw._plate_formatted, 0)
        plate_info.ExtendedInfo = get_unicode_string_from_bytes_array(plate_raw._extended_info, 0)
        plate_info.PlateNumChars = plate_raw._num_characters
        plate_info.PlateNumRows = plate_raw._num_rows
        plate_info.RoiID = plate_raw._roi_id
        plate_info.AverageCharsHeight = plate_raw._average_characters_height
        plate_info.MultiplateRate = plate_raw._multiplate_rate
        plate_info.OcrProcessingTime = plate_raw._ocr_proc_time

        Return plate_info

    End Function

    ''' <summary>
    ''' Fills the object passed in. _vehicle_access, _dwell_time and _fore_back_contrast from the
    ''' raw layout are not copied to the public class.
    ''' </summary>
    Private Function marshall_analytics_to_public(ByRef analytics_info As ZalvinorAnalytics, analytics_raw As tAnalyticsRaw) As ZalvinorAnalytics

        analytics_info.VehicleDirection = analytics_raw._vehicle_direction
        analytics_info.VehicleSpeed = analytics_raw._vehicle_speed
        analytics_info.VehicleMake = analytics_raw._vehicle_make
        analytics_info.VehicleModel = analytics_raw._vehicle_model
        analytics_info.VehicleColor = analytics_raw._vehicle_color
        analytics_info.VehicleClass = analytics_raw._vehicle_class
        analytics_info.MMCProcessingTime = analytics_raw._mmc_proc_time
        analytics_info.GrammarStrictMatch = analytics_raw._grammar_strict_match
        analytics_info.RoiCrossing = analytics_raw._roi_crossing

        Return analytics_info

    End Function

End Class
