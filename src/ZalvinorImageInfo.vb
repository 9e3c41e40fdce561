Imports System.Runtime.InteropServices

''' <summary>
''' Image produced by OCR processing. ImageData keeps its own copy of the bytes handed to it.
''' </summary>
Public Class ZalvinorImageInfo
    Implements ICloneable, IComparable, IEquatable(Of ZalvinorImageInfo)

    ''' <summary>
    ''' Supported Ocr Image Formats
    ''' </summary>
    Public Enum OcrImageFormat
        ''' <summary>
        ''' Values are numbered from 0 in declaration order and reach the native engine as plain
        ''' integers. Inserting or reordering members changes the codes the engine sees.
        ''' </summary>
        IMAGE_GRAY8 = 0
        IMAGE_RGB
        IMAGE_BMP24
        IMAGE_JPEG
        IMAGE_UYVY
        IMAGE_YUY2
        IMAVE_NV12
        IMAVE_I420
        IMAVE_BAYER_RGGB
        IMAVE_NV21
    End Enum

    Private _width As Integer
    Private _height As Integer
    Private _size As Integer
    Private _format As OcrImageFormat
    Private _image() As Byte

    Public Sub New()
        _image = Nothing
    End Sub

    Public Sub New(ByVal src_object As ZalvinorImageInfo)
        _image = Nothing
        clone_object(src_object)
    End Sub

    ''' <summary>
    ''' Function used to get a new instance of the current
    ''' ZalvinorImageInfo object.
    ''' </summary>
    ''' <returns>ZalvinorImageInfo object</returns>    
    Public Function Clone() As Object Implements ICloneable.Clone
        Return New ZalvinorImageInfo(Me)
    End Function

    ''' <summary>
    ''' Compare to another of the same type
    ''' </summary>
    ''' <param name="obj">object to compare to</param>
    ''' <returns>result of comparing the image sizes</returns>
    ''' <remarks>Compare to another of the same type</remarks>
    Public Function CompareTo(ByVal obj As Object) As Integer Implements IComparable.CompareTo
        ' Orders by ImageSize only. Images with equal byte size compare as 0 whatever their
        ' dimensions or format.
        Return _size.CompareTo(DirectCast(obj, ZalvinorImageInfo)._size)
    End Function

    ''' <summary>
    ''' Compare to another of the same type
    ''' </summary>
    ''' <param name="other">object to compare to</param>
    ''' <returns>true if equal, false otherwise</returns>
    ''' <remarks>Compare to another of the same type</remarks>
    Public Overloads Function Equals(ByVal other As ZalvinorImageInfo) As Boolean Implements IEquatable(Of ZalvinorImageInfo).Equals
        ' Compares only the four metadata fields, not the pixel bytes.
        Return other IsNot Nothing AndAlso (_width.Equals(other._width) And _height.Equals(other._height) And _size.Equals(other._size) And _format.Equals(other._format))
    End Function

    ''' <summary>
    ''' Get/Set the width of the image after the an OCR processing
    ''' </summary>
    ''' <value>Integer with Width in pixels</value>
    ''' <returns>Integer with Width in pixels</returns>
    Public Property ImageWidth() As Integer
        Get
            Return _width
        End Get
        Set(ByVal value As Integer)
            _width = value
        End Set
    End Property

    ''' <summary>
    ''' Get/Set the height of the image after the an OCR processing
    ''' </summary>
    ''' <value>Integer with Height in pixels</value>
    ''' <returns>Integer with Height in pixels</returns>
    Public Property ImageHeight() As Integer
        Get
            Return _height
        End Get
        Set(ByVal value As Integer)
            _height = value
        End Set
    End Property

    ''' <summary>
    ''' Get/Set the size of the image after the an OCR processing
    ''' </summary>
    ''' <value>Integer with Size in bytes</value>
    ''' <returns>Integer with Size in bytes</returns>
    Public Property ImageSize() As Integer
        Get
            Return _size
        End Get
        Set(ByVal value As Integer)
            _size = value
        End Set
    End Property


    ''' <summary>
    ''' Get/Set the format of the image after the an OCR processing
    ''' </summary>
    ''' <value>Enumeration with following values:
    '''         IMAGE_GRAY8   Gray Image format
    '''         IMAGE_RGB     RGB Image format
    '''         IMAGE_BMP24   BMP Image format
    '''         IMAGE_JPEG    JPEG Image format
    ''' </value>
    ''' <returns>Enumeration with following values:
    '''         IMAGE_GRAY8   Gray Image format
    '''         IMAGE_RGB     RGB Image format
    '''         IMAGE_BMP24   BMP Image format
    '''         IMAGE_JPEG    JPEG Image format
    ''' </returns>
    Public Property ImageFormat() As OcrImageFormat
        Get
            Return _format
        End Get
        Set(ByVal value As OcrImageFormat)
            _format = value
        End Set
    End Property

    ''' <summary>
    ''' Get/Set the image after the an OCR processing
    ''' </summary>
    ''' <value>Byte vector with image data with the format specified on _format
    ''' member variable</value>
    ''' <returns>Byte vector with image data with the format specified on _format
    ''' member variable</returns>
    Public Property ImageData() As Byte()
        Get
            ' Returns the internal array, not a copy, so writes to the returned array change this
            ' object.
            Return _image
        End Get
        Set(ByVal value As Byte())
            ' A Nothing value leaves the current buffer as it is; this setter never clears the
            ' image.
            If Not (value Is Nothing) Then
                If _image Is Nothing Then
                    ReDim _image(value.Length - 1)
                Else
                    ' The buffer is reused when the length matches and reallocated otherwise. The
                    ' stored length therefore always equals that of the last non-null value.
                    If _image.Length <> value.Length Then
                        ReDim _image(value.Length - 1)
                    End If
                End If
                Array.Copy(value, _image, value.Length)
            End If
        End Set
    End Property

    ''' <summary>
    ''' Function used to clone an object from src_object to
    ''' the current one.
    ''' </summary>
    ''' <param name="src_object">Original object</param>    
    Private Sub clone_object(ByVal src_object As ZalvinorImageInfo)

        _width = src_object._width
        _height = src_object._height
        _size = src_object._size
        _format = src_object._format
        ' Goes through the ImageData setter so the clone gets its own byte array. A source without
        ' data leaves the clone's buffer Nothing.
        Me.ImageData = src_object.ImageData

    End Sub

End Class
