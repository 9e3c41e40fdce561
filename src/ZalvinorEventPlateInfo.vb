''' <summary>
''' Holds one recognition result. It keeps the frame identifiers plus references to the plate, image
''' and analytics data.
''' </summary>
Public Class ZalvinorEventPlateInfo
    Implements ICloneable, IComparable, IEquatable(Of ZalvinorEventPlateInfo)
    Private _id_ocr As Integer
    Private _time_stamp_frame As Long
    Private _time_counter As Long
    Private _plate_info As ZalvinorPlateInfo
    Private _image_info As ZalvinorImageInfo
    Private _analytics_info As ZalvinorAnalytics

    Public Sub New()

    End Sub

    Public Sub New(ByVal src_object As ZalvinorEventPlateInfo)
        clone_object(src_object)
    End Sub

    Public Function Clone() As Object Implements ICloneable.Clone
        Return New ZalvinorEventPlateInfo(Me)
    End Function

    ''' <summary>
    ''' Orders events by PlateInfo.PlateNumber using String.CompareTo. Both events need PlateInfo
    ''' set, and obj must be an ZalvinorEventPlateInfo or DirectCast throws.
    ''' </summary>
    Public Function CompareTo(ByVal obj As Object) As Integer Implements IComparable.CompareTo
        Return _plate_info.PlateNumber.CompareTo(DirectCast(obj, ZalvinorEventPlateInfo)._plate_info.PlateNumber)
    End Function

    ''' <summary>
    ''' Equality rests only on the plate number. Two events for the same plate at different times or
    ''' with different OCR ids count as equal.
    ''' </summary>
    Public Overloads Function Equals(ByVal other As ZalvinorEventPlateInfo) As Boolean Implements IEquatable(Of ZalvinorEventPlateInfo).Equals
        Return other IsNot Nothing AndAlso String.Equals(_plate_info.PlateNumber, other._plate_info.PlateNumber)
    End Function

    ''' <summary>
    ''' Get/Set the OCR Identifier for this recognized plate.
    ''' </summary>
    ''' <value>Integer with Id</value>
    ''' <returns>Integer with Id</returns>
    Public Property OcrId() As Integer
        Get
            Return _id_ocr
        End Get
        Set(ByVal value As Integer)
            _id_ocr = value
        End Set
    End Property

    ''' <summary>
    ''' Get/Set the timestamp of the input frame which was processed
    ''' to generate this recognized plate.
    ''' </summary>
    ''' <value>Long with timestamp in milliseconds</value>
    ''' <returns>Long with timestamp in milliseconds</returns>
    Public Property TimeStamp() As Long
        Get
            Return _time_stamp_frame
        End Get
        Set(ByVal value As Long)
            _time_stamp_frame = value
        End Set
    End Property

    ''' <summary>
    ''' Get/Set the sequential correlative for input frames
    ''' </summary>
    ''' <value>Long with correlative</value>
    ''' <returns>Long with correlative</returns>
    Public Property TimeCounter() As Long
        Get
            Return _time_counter
        End Get
        Set(ByVal value As Long)
            _time_counter = value
        End Set
    End Property

    ''' <summary>
    ''' Get/Set the plate information for the recognized plate
    ''' </summary>
    ''' <value>ZalvinorPlateInfo object</value>
    ''' <returns>ZalvinorPlateInfo object</returns>
    Public Property PlateInfo() As ZalvinorPlateInfo
        Get
            Return _plate_info
        End Get
        Set(ByVal value As ZalvinorPlateInfo)
            _plate_info = value
        End Set
    End Property

    ''' <summary>
    ''' Get/Set the image information for the recognized plate
    ''' </summary>
    ''' <value>ZalvinorImageInfo object</value>
    ''' <returns>ZalvinorImageInfo object</returns>
    Public Property ImageInfo() As ZalvinorImageInfo
        Get
            Return _image_info
        End Get
        Set(ByVal value As ZalvinorImageInfo)
            _image_info = value
        End Set
    End Property

    ''' <summary>
    ''' Get/Set the analytics information for the recognized plate
    ''' </summary>
    ''' <value>ZalvinorAnalytics object</value>
    ''' <returns>ZalvinorAnalytics object</returns>
    Public Property AnalyticsInfo() As ZalvinorAnalytics
        Get
            Return _analytics_info
        End Get
        Set(ByVal value As ZalvinorAnalytics)
            _analytics_info = value
        End Set
    End Property

    ''' <summary>
    ''' Copies the references of PlateInfo, ImageInfo and AnalyticsInfo, so a clone shares those
    ''' objects with its source. Changing one event's plate or image data is seen through the other,
    ''' so clone the members too when independent copies are needed.
    ''' </summary>
    Private Sub clone_object(ByVal src_object As ZalvinorEventPlateInfo)

        _id_ocr = src_object._id_ocr
        _time_stamp_frame = src_object._time_stamp_frame
        _time_counter = src_object._time_counter

        _plate_info = src_object._plate_info
        _image_info = src_object._image_info
        _analytics_info = src_object._analytics_info

    End Sub

End Class
