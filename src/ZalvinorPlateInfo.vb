''' <summary>
''' Holds one recognized plate's text, confidences and boxes, and copies itself without sharing
''' arrays. Strings and numbers are stored as given, while the three array properties write into
''' fixed arrays made with the object, and their getters hand back those same arrays, so writing
''' through a returned array changes this object. Clone and the copy constructor both go through
''' clone_object, which takes every field and copies the arrays element by element. CompareTo and
''' Equals look only at the plate number. FormatArabicPlateNumber is a shared helper that works on a
''' string alone and touches no instance state.
''' </summary>
Public Class ZalvinorPlateInfo
    Implements ICloneable, IComparable, IEquatable(Of ZalvinorPlateInfo)

    ''' <summary>
    ''' This constant sets the upper bound of both per-character arrays, so changing it changes how
    ''' many values their setters accept before Array.Copy throws.
    ''' </summary>
    Public Const ZALVINOR_STRING_BUFFER As Integer = 128

    Private _plate_number As String
    Private _plate_number_ascii As String
    Private _plate_country As String
    Private _plate_state As String
    Private _plate_category As String
    Private _plate_formatted As String
    Private _extended_info As String
    ''' <summary>
    ''' VB array bounds are upper bounds. These arrays hold ZALVINOR_STRING_BUFFER + 1 = 129
    ''' elements, and the bounding box below holds 5.
    ''' </summary>
    Private _character_read_confidence(ZALVINOR_STRING_BUFFER) As Double
    Private _character_bounding_box(ZALVINOR_STRING_BUFFER) As Integer
    Private _plate_read_confidence As Double
    Private _average_characters_height As Double
    Private _num_characters As Integer
    Private _num_rows As Integer
    Private _roi_id As Integer

    Private _plate_bounding_box(4) As Integer
    Private _multiplate_rate As Integer
    Private _ocr_proc_time As Double
    Private _plate_country_confidence As Double

    Public Sub New()

        _num_characters = 0
        ' A new plate starts with RoiID -1 rather than 0; the copy constructor skips this line and
        ' takes the source's value instead.
        _roi_id = -1

    End Sub

    Public Sub New(ByVal src_object As ZalvinorPlateInfo)
        ' src_object must not be Nothing, since clone_object reads its fields directly.
        clone_object(src_object)
    End Sub

    Public Function Clone() As Object Implements ICloneable.Clone
        Return New ZalvinorPlateInfo(Me)
    End Function

    ''' <summary>
    ''' Orders by plate number using String.CompareTo. This object's plate number must be set, and
    ''' obj must be an ZalvinorPlateInfo.
    ''' </summary>
    Public Function CompareTo(ByVal obj As Object) As Integer Implements IComparable.CompareTo
        ' If obj's plate number is Nothing, this one sorts after it, because String.CompareTo
        ' returns a positive value for a null argument; the comparison is culture-sensitive.
        Return _plate_number.CompareTo(DirectCast(obj, ZalvinorPlateInfo)._plate_number)
    End Function

    Public Overloads Function Equals(ByVal other As ZalvinorPlateInfo) As Boolean Implements IEquatable(Of ZalvinorPlateInfo).Equals
        ' Equality rests on the plate number alone; confidences, country and boxes are ignored.
        ' Nothing is never equal.
        Return other IsNot Nothing AndAlso String.Equals(_plate_number, other._plate_number)
    End Function

    ''' <summary>
    ''' Splits the string at the first character whose code is outside 1632 to 1641 and reorders the
    ''' leading run of in-range characters against the rest; b_switch picks the order. A Nothing
    ''' string throws at Length.
    ''' </summary>
    Public Shared Function FormatArabicPlateNumber(ByVal str_plate_number As String, ByVal b_switch As Boolean) As String

        Dim idx_split As Integer = -1
        Dim char_code As Integer
        Dim str_digits As String = ""
        Dim str_rest As String = ""

        ' Example: two in-range characters followed by "AB" give idx_split 2, so str_digits holds
        ' those two and str_rest is "AB".
        For idx_char As Integer = 0 To str_plate_number.Length - 1
            char_code = AscW(str_plate_number(idx_char))
            ' Or evaluates both tests, which costs nothing here since both only read char_code.
            If char_code < 1632 Or char_code > 1641 Then
                idx_split = idx_char
                Exit For
            End If
        Next

        ' idx_split is 0 when the first character is not such a digit. Then True reverses the whole
        ' string and False returns it as it was.
        If idx_split > -1 Then
            str_digits = str_plate_number.Substring(0, idx_split)
            str_rest = str_plate_number.Substring(idx_split)
            ' True keeps the run in front and reverses only the rest, giving the two characters
            ' then "BA"; False moves the run to the end unreversed, giving "AB" then the two
            ' characters.
            If b_switch Then
                Return str_digits & StrReverse(str_rest)
            Else
                Return str_rest & str_digits
            End If
        End If

        ' Reached when the string is empty or every character lies in the range, so there is no
        ' split point.
        Return str_plate_number

    End Function

    Public Property PlateNumber() As String
        Get
            Return _plate_number
        End Get
        Set(ByVal value As String)
            _plate_number = value
        End Set
    End Property


    Public Property PlateNumberAscii() As String
        Get
            Return _plate_number_ascii
        End Get
        Set(ByVal value As String)
            _plate_number_ascii = value
        End Set
    End Property

    Public Property PlateCountry() As String
        Get
            Return _plate_country
        End Get
        Set(ByVal value As String)
            _plate_country = value
        End Set
    End Property

    Public Property PlateState() As String
        Get
            Return _plate_state
        End Get
        Set(ByVal value As String)
            _plate_state = value
        End Set
    End Property


    Public Property PlateCategory() As String
        Get
            Return _plate_category
        End Get
        Set(ByVal value As String)
            _plate_category = value
        End Set
    End Property

    Public Property PlateFormatted() As String
        Get
            Return _plate_formatted
        End Get
        Set(ByVal value As String)
            _plate_formatted = value
        End Set
    End Property

    ''' <summary>
    ''' Get/Set the Extended_info.
    ''' </summary>
    ''' <value>
    ''' Json-like formated string
    ''' </value>
    Public Property ExtendedInfo() As String
        Get
            Return _extended_info
        End Get
        Set(value As String)
            _extended_info = value
        End Set
    End Property

    ''' <summary>
    ''' The setter copies value.Length items into the 129-slot array: a longer array throws
    ''' ArgumentException, a shorter one leaves the old values in the slots past its end, and
    ''' Nothing is ignored.
    ''' </summary>
    Public Property PlateCharsConfidence() As Double()
        Get
            Return _character_read_confidence
        End Get
        Set(ByVal value As Double())
            If Not (value Is Nothing) Then
                Array.Copy(value, _character_read_confidence, value.Length)
            End If
        End Set
    End Property

    ''' <summary>
    ''' Same copy rules as PlateCharsConfidence: more than 129 values throw, fewer leave earlier
    ''' values behind, and the getter returns the live array.
    ''' </summary>
    Public Property PlateCharsBoundingRect() As Integer()
        Get
            Return _character_bounding_box
        End Get
        Set(ByVal value As Integer())
            If Not (value Is Nothing) Then
                Array.Copy(value, _character_bounding_box, value.Length)
            End If
        End Set
    End Property


    Public Property PlateConfidence() As Double
        Get
            Return _plate_read_confidence
        End Get
        Set(ByVal value As Double)
            _plate_read_confidence = value
        End Set
    End Property


    Public Property CountryConfidence() As Double
        Get
            Return _plate_country_confidence
        End Get
        Set(ByVal value As Double)
            _plate_country_confidence = value
        End Set
    End Property

    Public Property AverageCharsHeight() As Double
        Get
            Return _average_characters_height
        End Get
        Set(ByVal value As Double)
            _average_characters_height = value
        End Set
    End Property


    Public Property PlateNumChars() As Integer
        Get
            Return _num_characters
        End Get
        Set(ByVal value As Integer)
            _num_characters = value
        End Set
    End Property

    Public Property PlateNumRows() As Integer
        Get
            Return _num_rows
        End Get
        Set(ByVal value As Integer)
            _num_rows = value
        End Set
    End Property

    Public Property RoiID() As Integer
        Get
            Return _roi_id
        End Get
        Set(ByVal value As Integer)
            _roi_id = value
        End Set
    End Property

    ''' <summary>
    ''' Only five slots exist, so a setter value longer than five throws ArgumentException; a
    ''' shorter value overwrites just its leading slots.
    ''' </summary>
    Public Property PlateBoundingBox() As Integer()
        Get
            Return _plate_bounding_box
        End Get
        Set(ByVal value As Integer())
            If Not (value Is Nothing) Then
                Array.Copy(value, _plate_bounding_box, value.Length)
            End If
        End Set
    End Property

    Public Property MultiplateRate() As Integer
        Get
            Return _multiplate_rate
        End Get
        Set(ByVal value As Integer)
            _multiplate_rate = value
        End Set
    End Property

    Public Property OcrProcessingTime() As Double
        Get
            Return _ocr_proc_time
        End Get
        Set(ByVal value As Double)
            _ocr_proc_time = value
        End Set
    End Property

    ''' <summary>
    ''' Both objects' arrays have the same fixed lengths, so copying by the destination's length
    ''' never reads past the end of the source.
    ''' </summary>
    Private Sub clone_object(ByVal src_object As ZalvinorPlateInfo)

        ' Strings are immutable in .NET, so sharing these references with the source cannot let
        ' one object change the other.
        _plate_number = src_object._plate_number
        _plate_number_ascii = src_object._plate_number_ascii
        _plate_country = src_object._plate_country
        _plate_state = src_object._plate_state
        _plate_category = src_object._plate_category
        _plate_formatted = src_object._plate_formatted
        _extended_info = src_object._extended_info
        _plate_read_confidence = src_object._plate_read_confidence
        _average_characters_height = src_object._average_characters_height
        _num_characters = src_object._num_characters
        _num_rows = src_object._num_rows
        _roi_id = src_object._roi_id

        _multiplate_rate = src_object._multiplate_rate
        _ocr_proc_time = src_object._ocr_proc_time
        _plate_country_confidence = src_object._plate_country_confidence

        ' Arrays are copied element by element, so the clone does not share them with its source.
        ' Every slot is copied, the last bounding-box value and character entries included.
        Array.Copy(src_object._plate_bounding_box, _plate_bounding_box, _plate_bounding_box.Length)
        Array.Copy(src_object._character_read_confidence, _character_read_confidence, _character_read_confidence.Length)
        Array.Copy(src_object._character_bounding_box, _character_bounding_box, _character_bounding_box.Length)

    End Sub

End Class
