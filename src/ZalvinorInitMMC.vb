''' <summary>
''' Analytics settings. All four values are plain integers with no range checking here, so validity
''' is left to the engine.
''' </summary>
Public Class ZalvinorInitMMC
    Implements ICloneable

    Private _analytic_type As Integer
    Private _analytics_quality As Integer
    Private _min_global_confidence As Integer
    Private _generate_vehicle_image As Integer

    Public Sub New()

    End Sub

    Public Sub New(ByVal src_object As ZalvinorInitMMC)
        clone_object(src_object)
    End Sub

    Public Function Clone() As Object Implements ICloneable.Clone
        Return New ZalvinorInitMMC(Me)
    End Function

    ''' <summary>
    ''' Get/Set AnalyticTypes code
    ''' </summary>
    ''' <value>Integer with the analytic type code</value>
    ''' <returns>Integer with the analytic type code</returns>
    Public Property AnalyticType() As Integer
        Get
            Return _analytic_type
        End Get
        Set(ByVal value As Integer)
            _analytic_type = value
        End Set
    End Property

    ''' <summary>
    ''' Get/Set Analytics Quality
    ''' </summary>
    ''' <value>Integer with Analytics Quality</value>
    ''' <returns>Integer with Analytics Quality</returns>
    Public Property AnalyticsQuality() As Integer
        Get
            Return _analytics_quality
        End Get
        Set(ByVal value As Integer)
            _analytics_quality = value
        End Set
    End Property

    ''' <summary>
    ''' Get/Set Min Global Confidence
    ''' </summary>
    ''' <value>Integer with Min global confidence required to send the analytics.</value>
    ''' <returns>Integer with Min global confidence required to send the analytics.</returns>
    Public Property MinGlobalConfidence() As Integer
        Get
            Return _min_global_confidence
        End Get
        Set(ByVal value As Integer)
            _min_global_confidence = value
        End Set
    End Property

    ''' <summary>
    ''' Get/Set Generate Vehicle Image variable
    ''' </summary>
    ''' <value>Integer 1 to active 0 to deactive</value>
    ''' <returns>Integer 1 to active 0 to deactive</returns>
    Public Property GenerateVehicleImage() As Integer
        Get
            Return _generate_vehicle_image
        End Get
        Set(ByVal value As Integer)
            ' Stored as given; values other than 0 or 1 are not rejected here.
            _generate_vehicle_image = value
        End Set
    End Property

    ''' <summary>
    ''' All fields are value types, so the clone is fully independent of its source.
    ''' </summary>
    Private Sub clone_object(ByVal src_object As ZalvinorInitMMC)

        _analytic_type = src_object._analytic_type
        _analytics_quality = src_object._analytics_quality
        _min_global_confidence = src_object._min_global_confidence
        _generate_vehicle_image = src_object._generate_vehicle_image

    End Sub

End Class
