''' <summary> Class expressing the analytics information of the read </summary>
Public Class ZalvinorAnalytics
    Implements ICloneable

#Region "Class members"
    ''' <summary> Direction where vehicle is going to </summary>
    Private _vehicle_direction As Integer

    ''' <summary> Speed of the tracked vehicle in mph* </summary>
    Private _vehicle_speed As Double

    ''' <summary> Make of calculate vehicle make* </summary>
    Private _vehicle_make As String

    ''' <summary> Model of calculate vehicle model* </summary>
    Private _vehicle_model As String

    ''' <summary> Color of calculate vehicle color* </summary>
    Private _vehicle_color As String

    ''' <summary> Class of calculate vehicle class* </summary>
    Private _vehicle_class As String

    ''' <summary> Specifies the time in milliseconds that MMC took for this sample </summary>
    Private _mmc_proc_time As Double

    ''' <summary> Confidence level for the whole analytics </summary>
    Private _grammar_strict_match As Integer

    ''' <summary> ID for the detected polygonal ROI. </summary>
    Private _roi_crossing As Integer
#End Region

#Region "Class constructors"
    ''' <summary> Class constructor </summary>
    Public Sub New()
    End Sub

    '''<summary>copy constructor</summary>
    Public Sub New(ByVal src_object As ZalvinorAnalytics)
        ' A Nothing src_object throws NullReferenceException inside clone_object.
        clone_object(src_object)
    End Sub

    '''<summary> clone function </summary>
    Public Function Clone() As Object Implements System.ICloneable.Clone
        ' Every field is a value type or an immutable String, so a field-by-field copy is fully
        ' independent of the source.
        Return New ZalvinorAnalytics(Me)
    End Function
#End Region

#Region "Getters/Setters"
    ''' <summary> Getter/setter of the direction for the vehicle. Available values are:  
    ''' AWAY (getting away from the current camera view)
    ''' APPROACHING (getting closer to the current camera view)
    ''' UNKNOWN_DIRECTION (not enough tracking information to clearly define the movement)  
    ''' </summary>
    Public Property VehicleDirection() As Integer
        Get
            Return _vehicle_direction
        End Get
        Set(ByVal value As Integer)
            ' Any integer is stored. No check against the direction values is made here.
            _vehicle_direction = value
        End Set
    End Property

    ''' <summary> Getter/setter of the speed for the vehicle in Miles-Hour units in the range [6-100] mph  </summary>
    Public Property VehicleSpeed() As Double
        Get
            Return _vehicle_speed
        End Get
        Set(ByVal value As Double)
            ' No range check is made here, so values outside the documented range are stored as
            ' given.
            _vehicle_speed = value
        End Set
    End Property

    ''' <summary> Getter/setter of the Make feature for the analyzed vehicle  </summary>
    Public Property VehicleMake() As String
        Get
            Return _vehicle_make
        End Get
        Set(ByVal value As String)
            _vehicle_make = value
        End Set
    End Property

    ''' <summary> Getter/setter of the Model for the analyzed vehicle  </summary>
    Public Property VehicleModel() As String
        Get
            Return _vehicle_model
        End Get
        Set(ByVal value As String)
            _vehicle_model = value
        End Set
    End Property

    ''' <summary> Getter/setter of the Color for the analyzed vehicle  </summary>
    Public Property VehicleColor() As String
        Get
            Return _vehicle_color
        End Get
        Set(ByVal value As String)
            _vehicle_color = value
        End Set
    End Property

    ''' <summary> Getter/setter of the Class for the analyzed vehicle  </summary>
    Public Property VehicleClass() As String
        Get
            Return _vehicle_class
        End Get
        Set(ByVal value As String)
            _vehicle_class = value
        End Set
    End Property

    ''' <summary> Getter/setter of the Pelrarix MMC processing Time (in milliseconds) </summary>
    Public Property MMCProcessingTime() As Double
        Get
            Return _mmc_proc_time
        End Get
        Set(ByVal value As Double)
            _mmc_proc_time = value
        End Set
    End Property


    ''' <summary> Getter/setter used to increase the strict matching rate for OCR operations reducing therefore the number of detected samples. If a matching identifier is NOT recognised from the database depending on its structure then the sample data is discarded.  </summary>
    Public Property GrammarStrictMatch() As Integer
        Get
            Return _grammar_strict_match
        End Get
        Set(ByVal value As Integer)
            _grammar_strict_match = value
        End Set
    End Property

    ''' <summary> Getter/setter for the direction where the vehicle is going. Available values are:  -1 for leaving the roi, 1 for entering the roi or 0 for not enough tracking information. </summary>
    Public Property RoiCrossing() As Integer
        Get
            Return _roi_crossing
        End Get
        Set(ByVal value As Integer)
            _roi_crossing = value
        End Set
    End Property
#End Region

#Region "Helper functions"

    ''' <summary> Helper object copy function </summary>
    Private Sub clone_object(ByVal src_object As ZalvinorAnalytics)
        ' Every field must be listed here. A field added to the class but not here would be lost
        ' by the copy constructor and by Clone.
        Me._vehicle_direction = src_object._vehicle_direction
        Me._vehicle_speed = src_object._vehicle_speed
        Me._vehicle_make = src_object._vehicle_make
        Me._vehicle_model = src_object._vehicle_model
        Me._vehicle_color = src_object._vehicle_color
        Me._vehicle_class = src_object._vehicle_class
        Me._mmc_proc_time = src_object._mmc_proc_time
        Me._grammar_strict_match = src_object._grammar_strict_match
        Me._roi_crossing = src_object._roi_crossing

    End Sub

#End Region

End Class
