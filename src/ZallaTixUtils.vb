Imports System.Runtime.InteropServices

''' <summary>
''' Shared wrappers around native image and licence calls in pelrarix_ocr.dll. It is MustInherit with
''' a Protected constructor, so it is used through its shared members or a derived class.
''' </summary>
Public MustInherit Class ZallaTixUtils

    Protected Shared ReadOnly _initLock As New Object()

    Protected Sub New()

    End Sub

    Private Sub ZallaTixApi()

    End Sub

    ''' <summary>
    ''' Util to scale or crop and compress an image.
    ''' </summary>
    ''' <param name="src_format">Input image format.</param>
    ''' <param name="input_image">Byte array with input image data</param>
    ''' <param name="image_length">Length of the byte array image data</param>    
    ''' <param name="src_width">Image width.</param>
    ''' <param name="src_height">Image height.</param>    
    ''' <param name="code_rotation">
    ''' Rotation code.
    ''' code could be:
    '''     0: Rotate90
    '''     1: Rotate180
    '''     2: Rotate270
    ''' </param>
    ''' <param name="quality">Output image compression quality. Range: From 0 to 100</param>
    ''' <param name="dest_image">Output image</param>
    ''' <param name="dest_width">Width of the output image. If NULL the original width is used.</param>
    ''' <param name="dest_height">Height of the output image. If NULL the original height is used.</param>
    ''' <returns>
    '''     1 on sucess
    '''     0 on failure
    ''' </returns>    
    <DllImport("pelrarix_ocr.dll", CallingConvention:=CallingConvention.Cdecl)>
    Private Shared Function utilCompressImage(ByVal src_format As Integer, ByVal input_image() As Byte, ByVal image_size As Integer, ByVal width As Integer, ByVal height As Integer, ByVal code_rotation As Integer, ByVal quality As Integer, ByVal dest_image() As Byte, ByRef dest_width As Integer, ByRef dest_height As Integer) As Integer
    End Function
    ''' <summary>
    ''' Passes arguments straight through and returns the native result unchanged. dest_image must
    ''' be allocated by the caller large enough for the output, because the native code writes into
    ''' it and cannot grow it. dest_width and dest_height are passed by reference so the native side
    ''' can report the output size.
    ''' </summary>
    Public Shared Function util_compress_image(ByVal src_format As Integer, ByVal input_image() As Byte, ByVal image_length As Integer _
                                         , ByVal src_width As Integer, ByVal src_height As Integer, ByVal code_rotation As Integer _
                                         , ByVal quality As Integer, ByVal dest_image() As Byte, ByRef dest_width As Integer, ByRef dest_height As Integer) As Integer
        Return utilCompressImage(src_format, input_image, image_length, src_width, src_height, code_rotation, quality, dest_image, dest_width, dest_height)
    End Function

    ''' <summary>
    ''' Util to scale or crop, blur an area and compress an image.
    ''' </summary>
    ''' <param name="src_format">Input image format.</param>
    ''' <param name="input_image">Byte array with input image data</param>
    ''' <param name="image_length">Length of the byte array image data</param>    
    ''' <param name="src_width">Image width.</param>
    ''' <param name="src_height">Image height.</param>    
    ''' <param name="code_rotation">
    ''' Rotation code.
    ''' code could be:
    '''     0: Rotate90
    '''     1: Rotate180
    '''     2: Rotate270
    ''' </param>
    ''' <param name="output_quality">Output image compression quality. Range: From 0 to 100</param>
    ''' <param name="region_rect">Rectangle for the blurred area.</param>
    ''' <param name="blur_level">Level that configured blur effect.</param>
    ''' <param name="dest_image">Output image</param>
    ''' <param name="dest_width">Width of the output image. If NULL the original width is used.</param>
    ''' <param name="dest_height">Height of the output image. If NULL the original height is used.</param>
    ''' <returns>
    '''     1 on sucess
    '''     0 on failure
    ''' </returns>    
    <DllImport("pelrarix_ocr.dll", CallingConvention:=CallingConvention.Cdecl)>
    Private Shared Function utilBlurPlate(ByVal src_format As Integer, ByVal input_image() As Byte, ByVal image_size As Integer, ByVal width As Integer, ByVal height As Integer, ByVal code_rotation As Integer, ByVal ouput_quality As Integer, ByVal region_rect() As Integer, ByVal blur_level As Integer, ByVal dest_image() As Byte, ByRef dest_width As Integer, ByRef dest_height As Integer) As Integer
    End Function
    ''' <summary>
    ''' Same contract as util_compress_image. region_rect is passed as a pointer to its Integer
    ''' elements, so it must hold as many values as the native blur reads.
    ''' </summary>
    Public Shared Function util_blur_image(ByVal src_format As Integer, ByVal input_image() As Byte, ByVal image_length As Integer _
                                           , ByVal src_width As Integer, ByVal src_height As Integer, ByVal code_rotation As Integer _
                                           , ByVal output_quality As Integer, ByVal region_rect() As Integer, ByVal blur_level As Integer _
                                           , ByVal dest_image() As Byte, ByRef dest_width As Integer, ByRef dest_height As Integer) As Integer
        Return utilBlurPlate(src_format, input_image, image_length, src_width, src_height, code_rotation, output_quality, region_rect, blur_level, dest_image, dest_width, dest_height)
    End Function

    ''' <summary>
    ''' Util to scale or crop and overlay watermark on an image and compress image.
    ''' </summary>
    ''' <param name="src_format">Input image format.</param>
    ''' <param name="input_image">Byte array with input image data</param>
    ''' <param name="image_length">Length of the byte array image data</param>    
    ''' <param name="src_width">Image width.</param>
    ''' <param name="src_height">Image height.</param>    
    ''' <param name="code_rotation">
    ''' Rotation code.
    ''' code could be:
    '''     0: Rotate90
    '''     1: Rotate180
    '''     2: Rotate270
    ''' </param>
    ''' <param name="quality">Output image compression quality. Range: From 0 to 100</param>
    ''' <param name="str_text_overlay">Text to be overlaid as watermark on selected position Text length should be less than 32 characters.</param>
    ''' <param name="rgb_text_color">Text color against the background.</param>
    ''' <param name="rgb_background_color">Background color against which text is placed. 
    '''                                 If user wants to keep the background stransparent (no backcolour),
    '''                                 then set both rgb_background_color and lookup_tans_level to zero </param>    
    ''' <param name="text_position">
    ''' 0 = Bottom-Left
    ''' 1 = Bottom-Right
    ''' 2 = Top-Left
    ''' 3 = Top-Right
    ''' </param>
    ''' <param name="font_size">
    ''' font size to be used (range 10 to 32)
    ''' </param>
    ''' <param name="dest_image">Output image</param>
    ''' <param name="dest_width">Width of the output image. If NULL the original width is used.</param>
    ''' <param name="dest_height">Height of the output image. If NULL the original height is used.</param>
    ''' <returns>
    '''     1 on sucess
    '''     0 on failure
    ''' </returns> 
    <DllImport("pelrarix_ocr.dll", CallingConvention:=CallingConvention.Cdecl)>
    Private Shared Function utilCompressImageWithWatermark(ByVal src_format As Integer, ByVal input_image() As Byte, ByVal image_size As Integer, ByVal width As Integer, ByVal height As Integer, ByVal code_rotation As Integer, ByVal quality As Integer, <MarshalAs(UnmanagedType.LPStr)> ByVal str_text_overlay As String, ByVal rgb_text_color As Integer, ByVal rgb_background_color As Integer, ByVal text_position As Integer, ByVal font_size As Integer, ByVal dest_image() As Byte, ByRef dest_width As Integer, ByRef dest_height As Integer) As Integer
    End Function
    ''' <summary>
    ''' str_text_overlay is marshalled as a null-terminated ANSI string, so characters outside the
    ''' system code page do not arrive unchanged.
    ''' </summary>
    Public Shared Function util_compress_image_with_watermark(ByVal src_format As Integer, ByVal input_image() As Byte, ByVal image_length As Integer _
                                         , ByVal src_width As Integer, ByVal src_height As Integer, ByVal code_rotation As Integer, ByVal quality As Integer, ByVal str_text_overlay As String, ByVal rgb_text_color As Integer, ByVal rgb_background_color As Integer, ByVal text_position As Integer, ByVal font_size As Integer _
                                         , ByVal dest_image() As Byte, ByRef dest_width As Integer, ByRef dest_height As Integer) As Integer
        Return utilCompressImageWithWatermark(src_format, input_image, image_length, src_width, src_height, code_rotation, quality, str_text_overlay, rgb_text_color, rgb_background_color, text_position, font_size, dest_image, dest_width, dest_height)
    End Function

    ''' <summary>
    ''' Util to scale or crop an image.
    ''' </summary>
    ''' <param name="src_format">Input image format.</param>
    ''' <param name="src_image">Byte array with input image data</param>
    ''' <param name="src_length">Length of the byte array image data</param>
    ''' <param name="src_width">Width of the input image</param>
    ''' <param name="src_height">Height of the input image</param>
    ''' <param name="dst_format">Output image format. If NULL the FORMAT of the input image is returned.</param>
    ''' <param name="dst_image">Output image</param>
    ''' <param name="dst_width">Width of the output image. If NULL the original width is used.</param>
    ''' <param name="dst_height">Height of the output image. If NULL the original height is used.</param>
    ''' <param name="dst_length">Output size of the image.</param>
    ''' <returns>
    '''     1 on sucess
    '''     0 on failure
    ''' </returns>    
    <DllImport("pelrarix_ocr.dll", CallingConvention:=CallingConvention.Cdecl)>
    Private Shared Function utilResizeImage(ByVal src_format As Integer, ByVal src_image() As Byte, ByVal src_length As Integer, ByVal src_width As Integer, ByVal src_height As Integer, ByRef dst_format As Integer, ByVal dst_image() As Byte, ByVal dst_width As Integer, ByVal dst_height As Integer, ByRef dst_length As Integer) As Integer
    End Function
    ''' <summary>
    ''' dst_format and dst_length are passed by reference, so the native side can rewrite them with
    ''' the output format and byte count.
    ''' </summary>
    Public Shared Function util_resize_image(ByVal src_format As Integer, ByVal src_image() As Byte, ByVal src_length As Integer, ByVal src_width As Integer, ByVal src_height As Integer, ByRef dst_format As Integer, ByVal dst_image() As Byte, ByVal dst_width As Integer, ByVal dst_height As Integer, ByRef dst_length As Integer) As Integer
        Return utilResizeImage(src_format, src_image, src_length, src_width, src_height, dst_format, dst_image, dst_width, dst_height, dst_length)
    End Function

    ''' <summary>
    ''' Util to get a region of the input image.
    ''' </summary>
    ''' <param name="src_image">Input image. The data format of the image data is RGB.</param>        
    ''' <param name="region_rect">Region rectangle [Left-top x, left-top y, Right-Bottom x, Right-Bottom y]</param>
    ''' <param name="region_image">Output RGB image (Bitmap structure).</param>
    ''' <returns>
    '''     1 on sucess
    '''     0 on failure
    ''' </returns>
    <DllImport("pelrarix_ocr.dll", CallingConvention:=CallingConvention.Cdecl)>
    Private Shared Function utilGetImageRegionRGB(ByVal src_image As tImageDataRaw, ByVal region_rect() As Integer, ByVal region_image As IntPtr) As Integer
    End Function
    ''' <summary>
    ''' Requires input_image.ImageData to be set and region_rect to hold at least four values.
    ''' Returns an empty ZalvinorImageInfo when the native call fails, and Nothing when it succeeds
    ''' but reports a zero size.
    ''' </summary>
    Public Shared Function util_get_image_region_rgb(ByVal input_image As ZalvinorImageInfo, ByVal region_rect() As Integer) As ZalvinorImageInfo

        Dim region_image As New ZalvinorImageInfo
        Dim tmp_src_image As New tImageDataRaw
        tmp_src_image._format = input_image.ImageFormat
        tmp_src_image._width = input_image.ImageWidth
        tmp_src_image._height = input_image.ImageHeight
        tmp_src_image._size = input_image.ImageSize
        ' The native struct carries a raw pointer, so the managed bytes are first copied into
        ' unmanaged memory.
        tmp_src_image._image = Marshal.AllocHGlobal(input_image.ImageData.Length)
        Marshal.Copy(input_image.ImageData, 0, tmp_src_image._image, input_image.ImageData.Length)

        ' The rectangle corners are inclusive. Example: (10, 20, 109, 69) gives 100 by 50 pixels
        ' and a buffer of 3 * 100 * 50 = 15000 bytes, three bytes per RGB pixel.
        Dim tmp_width As Integer = region_rect(2) - region_rect(0) + 1
        Dim tmp_height As Integer = region_rect(3) - region_rect(1) + 1
        Dim tmp_image_length As Integer = 3 * tmp_width * tmp_height

        Dim tmp_dst_image As New tImageDataRaw
        tmp_dst_image._image = Marshal.AllocHGlobal(tmp_image_length)

        ' The output struct is placed in unmanaged memory so the native call can fill its fields.
        ' StructureToPtr gets False because the block is freshly allocated and holds nothing to
        ' release.
        Dim dst_image As IntPtr = Marshal.AllocHGlobal(Marshal.SizeOf(GetType(tImageDataRaw)))
        Marshal.StructureToPtr(tmp_dst_image, dst_image, False)
        If utilGetImageRegionRGB(tmp_src_image, region_rect, dst_image) > 0 Then
            ' Read back only on success and before any unmanaged block is freed, because
            ' marshall_image_to_public copies from the buffer pointer held in the struct.
            tmp_dst_image = DirectCast(Marshal.PtrToStructure(dst_image, GetType(tImageDataRaw)), tImageDataRaw)
            marshall_image_to_public(region_image, tmp_dst_image)
        End If

        ' Freed only after the pixels have been copied into managed arrays.
        Marshal.FreeHGlobal(tmp_src_image._image)
        Marshal.FreeHGlobal(tmp_dst_image._image)
        Marshal.FreeHGlobal(dst_image)

        Return region_image
    End Function

    ''' <summary>
    ''' Get the status for the license feature code.
    ''' </summary>
    ''' <param name="code_feature">Feature Code to be queried.</param>    
    ''' <returns>
    '''     A boolean value that specifies if the feature is activated (True) or deactivated (False). 
    ''' </returns>
    <DllImport("pelrarix_ocr.dll", CallingConvention:=CallingConvention.Cdecl)>
    Private Shared Function ocrGetFeatureLicenseStatus(ByVal code_feature As Integer) As Integer
    End Function

    Public Shared Function get_license_feature_status(ByVal code_feature As Integer) As Boolean
        ' Only an exact 1 counts as enabled. Every other native result, including error codes,
        ' reads as False.
        Return ocrGetFeatureLicenseStatus(code_feature) = 1
    End Function


    ''' <summary>
    ''' When the reported size is zero or less, sets the caller's variable to Nothing through ByRef
    ''' and returns Nothing. Otherwise copies exactly _size bytes, so the unmanaged buffer must hold
    ''' at least that many.
    ''' </summary>
    Protected Shared Function marshall_image_to_public(ByRef region_image As ZalvinorImageInfo, ByVal region_raw As tImageDataRaw) As ZalvinorImageInfo

        region_image.ImageFormat = CType(region_raw._format, ZalvinorImageInfo.OcrImageFormat)
        region_image.ImageWidth = region_raw._width
        region_image.ImageHeight = region_raw._height
        region_image.ImageSize = region_raw._size

        If region_image.ImageSize > 0 Then
            Dim image_buffer() As Byte
            ReDim image_buffer(region_raw._size - 1)
            Marshal.Copy(region_raw._image, image_buffer, 0, region_raw._size)
            region_image.ImageData = image_buffer
        Else
            region_image = Nothing
        End If

        Return region_image

    End Function

    ''' <summary>
    ''' Maps True to 1 and False to 0 for native flags that take integers.
    ''' </summary>
    Protected Function bool_to_int(ByVal b_bool As Boolean) As Integer
        If Not b_bool Then
            Return 0
        End If
        Return 1
    End Function


    ''' <summary>
    ''' Field order, types and Pack must match the native struct layout; reordering or adding fields
    ''' changes what every native call reads. As a formatted class it is passed to native code as a
    ''' pointer to its fields.
    ''' </summary>
    <StructLayout(LayoutKind.Sequential, Pack:=8)>
    Protected Class tImageDataRaw
        Public _width As Integer
        Public _height As Integer
        Public _size As Integer
        Public _format As Integer
        Public _image As IntPtr
    End Class

End Class
