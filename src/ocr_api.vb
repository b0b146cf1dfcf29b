' Wraps a native plate-OCR library: data classes carry plate reads, image buffers and combined
' read events, and a MustInherit base class declares the library's utility and licence entry
' points and exposes them as shared wrappers. Image data reaches native code in one of two ways:
' as a managed byte array passed straight into a call, or, in util_get_image_region_rgb, as
' unmanaged memory described by tImageDataRaw that is allocated, filled, read back and freed
' within that one call. Copy constructors and Clone copy array contents element by element instead
' of sharing them, while the array property getters hand out the internal array itself. The base
' class also holds a protected shared lock that derived engine classes use to guard their shared
' instance.
Imports System
Imports System.Runtime.InteropServices

''' <summary>
''' Holds one plate read result. Ordering and equality use only PlateNumber, so two reads of the
''' same number from different regions or frames compare equal. Both CompareTo and Equals need
''' PlateNumber to be non-Nothing on this instance, and CompareTo also needs obj to be an
''' ZalvinorPlateInfo.
''' </summary>
Public Class ZalvinorPlateInfo
    Implements IComparable, ICloneable, IEquatable(Of ZalvinorPlateInfo)


    '' consts
    Public Const ZALVINOR_STRING_BUFFER As Integer = 128

    '' private members
    Private _plate_number As String
    Private _plate_number_ascii As String
    Private _plate_country As String
    Private _plate_state As String
    Private _plate_category As String
    ''' <summary>
    ''' Declared with upper bound ZALVINOR_STRING_BUFFER and never reassigned: PlateCharsConfidence
    ''' and clone_object only copy into it, so a reference taken from the getter keeps seeing later
    ''' updates.
    ''' </summary>
    Private _character_read_confidence(ZALVINOR_STRING_BUFFER) As Double
    Private _plate_read_confidence As Double
    Private _average_characters_height As Double
    Private _num_characters As Integer
    Private _num_rows As Integer
    Private _roi_id As Integer
    ''' <summary>
    ''' Like the confidence array, this array keeps its identity for the life of the object, because
    ''' the setter and clone_object copy into it instead of replacing it.
    ''' </summary>
    Private _plate_bounding_box(4) As Integer
    Private _multiplate_rate As Integer
    Private _ocr_proc_time As Double

    '' public constructors
    Public Sub New()
        MyBase.New()

        _num_characters = 0
        ' RoiID starts at -1 rather than the Integer default of 0, so a fresh object cannot be
        ' mistaken for one assigned to region 0.
        _roi_id = -1
    End Sub

    ''' <summary>
    ''' All fields are filled through clone_object, so src_object must not be Nothing.
    ''' </summary>
    Public Sub New(ByVal src_object As ZalvinorPlateInfo)
        clone_object(src_object)
    End Sub

    '' public methods
    Public Function Clone() As Object Implements System.ICloneable.Clone

        ' Clone goes through the copy constructor, so the result owns separate confidence and
        ' bounding-box arrays.
        Return New ZalvinorPlateInfo(Me)
    End Function

    Public Function CompareTo(ByVal obj As Object) As Integer Implements System.IComparable.CompareTo

        ' String.CompareTo is culture-sensitive, and if the other plate number is Nothing this
        ' instance sorts after it; an obj of another type makes CType throw InvalidCastException.
        Return _plate_number.CompareTo(CType(obj, ZalvinorPlateInfo)._plate_number)
    End Function

    Public Overloads Function Equals(ByVal other As ZalvinorPlateInfo) As Boolean Implements System.IEquatable(Of ZalvinorPlateInfo).Equals

        ' String.Equals is ordinal and case-sensitive, which differs from the culture-sensitive
        ' CompareTo above.
        Return (_plate_number.Equals(other._plate_number))
    End Function

    '' public properties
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

    ''' <summary>
    ''' The getter returns the internal array itself, so writing into the returned array changes
    ''' this object.
    ''' </summary>
    Public Property PlateCharsConfidence() As Double()
        Get
            Return _character_read_confidence
        End Get

        Set(ByVal value As Double())
            ' Nothing is ignored. Otherwise value's elements are copied over the start of the
            ' existing array, and any elements past value.Length keep their old values. A value
            ' longer than the internal array makes Array.Copy throw ArgumentException.
            If Not value Is Nothing Then
                Array.Copy(value, _character_read_confidence, value.Length)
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
    ''' The getter returns the internal array, so callers that write into it modify this plate
    ''' record.
    ''' </summary>
    Public Property PlateBoundingBox() As Integer()
        Get
            Return _plate_bounding_box
        End Get

        Set(ByVal value As Integer())
            ' Same copy-in rule as PlateCharsConfidence: Nothing is ignored, and a shorter value
            ' overwrites only the leading elements.
            If Not value Is Nothing Then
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

    '' private methods
    Private Sub clone_object(ByVal src_object As ZalvinorPlateInfo)

        ' Strings are assigned by reference, which is enough because .NET strings are immutable;
        ' only the two arrays need their contents copied.
        _plate_number = src_object._plate_number
        _plate_number_ascii = src_object._plate_number_ascii
        _plate_country = src_object._plate_country
        _plate_state = src_object._plate_state
        _plate_category = src_object._plate_category
        _plate_read_confidence = src_object._plate_read_confidence
        _average_characters_height = src_object._average_characters_height
        _num_characters = src_object._num_characters
        _num_rows = src_object._num_rows
        _roi_id = src_object._roi_id
        _multiplate_rate = src_object._multiplate_rate
        _ocr_proc_time = src_object._ocr_proc_time

        ' Both copies go into arrays this object allocated when it was constructed, so source and
        ' copy never share a buffer; the counts 4 and ZALVINOR_STRING_BUFFER set how many leading
        ' elements carry over.
        Array.Copy(src_object._plate_bounding_box, _plate_bounding_box, 4)
        Array.Copy(src_object._character_read_confidence, _character_read_confidence, ZALVINOR_STRING_BUFFER)
    End Sub

    ''' <summary>
    ''' Splits a plate string at the first character outside a digit range and reorders the two
    ''' parts. The leading run of digits is the number part and everything from the first other
    ''' character onward is the letter part. b_switch True keeps the number first and reverses the
    ''' letter part; False puts the letter part, unreversed, before the number.
    ''' </summary>
    Public Shared Function FormatArabicPlateNumber(ByVal str_plate_number As String, ByVal b_switch As Boolean) As String


        ' Stays -1 when no character falls outside the range, which also covers the empty string
        ' because the loop then never runs.
        Dim _start_index As Integer = -1

        ' A str_plate_number of Nothing throws here when .Length is read.
        For i = 0 To str_plate_number.Length - 1
            Dim character As Integer = AscW(str_plate_number.Chars(i))
            ' &H660 to &H669 are the ten Arabic-Indic digits in Unicode; Or evaluates both
            ' comparisons, which does not change the result here.
            If (character < &H660 Or character > &H669) Then
                _start_index = i
                Exit For
            End If
        Next

        ' Worked example with D for a digit in range and L for any other character: for D1 D2 L1
        ' L2 L3, _start_index is 2. b_switch True gives D1 D2 L3 L2 L1, and False gives L1 L2 L3
        ' D1 D2. Digits that appear after the first letter stay in the letter part. A string
        ' starting with a letter has _start_index 0, so it is fully reversed when b_switch is True
        ' and unchanged when it is False.
        If (_start_index > -1) Then
            Dim _str_number As String = str_plate_number.Substring(0, _start_index)
            Dim _str_letters As String = str_plate_number.Substring(_start_index)
            If (b_switch) Then
                Return (_str_number & StrReverse(_str_letters))
            Else
                Return (_str_letters & _str_number)
            End If
        Else
            ' An empty string, or one made only of digits in the range, is returned as given.
            Return str_plate_number
        End If
    End Function

End Class

''' <summary>
''' Holds an image buffer with its header values. Ordering uses ImageSize alone, while equality
''' compares width, height, size and format but never the pixel bytes.
''' </summary>
Public Class ZalvinorImageInfo
    Implements IComparable, ICloneable, IEquatable(Of ZalvinorImageInfo)

    '' private members
    Private _width As Integer
    Private _height As Integer
    Private _size As Integer
    Private _format As OcrImageFormat
    ''' <summary>
    ''' Stays Nothing until ImageData is assigned a non-Nothing array.
    ''' </summary>
    Private _image() As Byte = Nothing

    '' public constructors
    Public Sub New()
        MyBase.New()
    End Sub

    Public Sub New(ByVal src_object As ZalvinorImageInfo)
        ' Copies the header fields and duplicates the pixel bytes through clone_object; src_object
        ' must not be Nothing.
        clone_object(src_object)
    End Sub

    '' public methods
    Public Function Clone() As Object Implements System.ICloneable.Clone

        Return New ZalvinorImageInfo(Me)
    End Function

    Public Function CompareTo(ByVal obj As Object) As Integer Implements System.IComparable.CompareTo

        ' Images of equal ImageSize compare as 0 whatever their dimensions or format; an obj of
        ' another type throws InvalidCastException.
        Return _size.CompareTo(CType(obj, ZalvinorImageInfo)._size)
    End Function

    Public Overloads Function Equals(ByVal other As ZalvinorImageInfo) As Boolean Implements System.IEquatable(Of ZalvinorImageInfo).Equals

        ' And (not AndAlso) evaluates all four comparisons, and other must not be Nothing. Two
        ' images with identical headers but different pixel data are equal.
        Return (_width.Equals(other._width) And _
         _height.Equals(other._height) And _
          _size.Equals(other._size) And _
           _format.Equals(other._format))
    End Function

    '' public properties
    Public Property ImageWidth() As Integer
        Get
            Return _width
        End Get

        Set(ByVal value As Integer)
            _width = value
        End Set
    End Property

    Public Property ImageHeight() As Integer
        Get
            Return _height
        End Get

        Set(ByVal value As Integer)
            _height = value
        End Set
    End Property

    ''' <summary>
    ''' ImageSize is set independently of ImageData, so nothing in this class keeps it equal to the
    ''' buffer's Length.
    ''' </summary>
    Public Property ImageSize() As Integer
        Get
            Return _size
        End Get

        Set(ByVal value As Integer)
            _size = value
        End Set
    End Property

    Public Property ImageFormat() As OcrImageFormat
        Get
            Return _format
        End Get

        Set(ByVal value As OcrImageFormat)
            _format = value
        End Set
    End Property

    Public Property ImageData() As Byte()
        Get
            ' Returns the internal buffer, so callers share it rather than receiving a copy.
            Return _image
        End Get

        Set(ByVal value As Byte())
            ' A Nothing value is ignored, leaving any earlier buffer and its bytes in place.
            If Not value Is Nothing Then
                If Me._image Is Nothing Then
                    ' ReDim takes the upper bound, so bound value.Length - 1 allocates exactly
                    ' value.Length bytes.
                    ReDim Me._image(value.Length - 1)
                ElseIf (Me._image.Length <> value.Length) Then
                    ' A length change reallocates the buffer. ReDim without Preserve discards the
                    ' old contents, which the copy below overwrites in any case.
                    ReDim Me._image(value.Length - 1)
                End If
                ' The bytes are copied instead of storing value, so later writes to the caller's
                ' array do not reach this object.
                Array.Copy(value, Me._image, value.Length)
            End If
        End Set
    End Property

    '' private methods
    Private Sub clone_object(ByVal src_object As ZalvinorImageInfo)

        _width = src_object._width
        _height = src_object._height
        _size = src_object._size
        _format = src_object._format
        ' Assigning through ImageData duplicates the source bytes into this object's own buffer.
        ' When the source has no buffer, the setter ignores Nothing and _image stays Nothing.
        Me.ImageData = src_object.ImageData
    End Sub

    ''' <summary>
    ''' Members take the values 0 through 8 in declaration order. tImageDataRaw stores this value as
    ''' a plain Integer, so reordering or inserting members changes the number that reaches the
    ''' native library.
    ''' </summary>
    Public Enum OcrImageFormat
        IMAGE_GRAY8 = 0
        IMAGE_RGB = IMAGE_GRAY8 + 1
        IMAGE_BMP24 = IMAGE_RGB + 1
        IMAGE_JPEG = IMAGE_BMP24 + 1
        IMAGE_UYVY = IMAGE_JPEG + 1
        IMAGE_YUY2 = IMAGE_UYVY + 1
        IMAVE_NV12 = IMAGE_YUY2 + 1
        IMAVE_I420 = IMAVE_NV12 + 1
        IMAVE_BAYER_RGGB = IMAVE_I420 + 1
    End Enum
End Class

'' plate ocr events (plate number - country - state ...)
Public Class ZalvinorEventPlateInfo
    Implements IComparable, ICloneable, IEquatable(Of ZalvinorEventPlateInfo)

    '' private members
    Private _id_ocr As Integer
    Private _time_stamp_frame As Long
    Private _time_counter As Long

    ''' <summary>
    ''' These start as Nothing. The property setters store the given reference rather than a copy,
    ''' and only the copy constructor clones them.
    ''' </summary>
    Private _plate_info As ZalvinorPlateInfo
    Private _image_info As ZalvinorImageInfo
    Private _analytics_info As ZalvinorAnalytics

    '' public constructors
    Public Sub New()
        MyBase.New()
    End Sub

    Public Sub New(ByVal src_object As ZalvinorEventPlateInfo)
        clone_object(src_object)
    End Sub

    '' public methods
    Public Function Clone() As Object Implements System.ICloneable.Clone

        Return New ZalvinorEventPlateInfo(Me)
    End Function

    Public Function CompareTo(ByVal obj As Object) As Integer Implements System.IComparable.CompareTo

        ' Needs _plate_info to be non-Nothing on both events and PlateNumber to be non-Nothing
        ' here; the order follows the culture-sensitive plate-number comparison.
        Return _plate_info.PlateNumber.CompareTo(CType(obj, ZalvinorEventPlateInfo)._plate_info.PlateNumber)
    End Function

    Public Overloads Function Equals(ByVal other As ZalvinorEventPlateInfo) As Boolean Implements System.IEquatable(Of ZalvinorEventPlateInfo).Equals

        ' Only plate numbers are compared, so events for the same plate from different frames,
        ' times or OCR ids are equal.
        Return _plate_info.PlateNumber.Equals(other._plate_info.PlateNumber)
    End Function

    '' public properties
    Public Property OcrId() As Integer
        Get
            Return _id_ocr
        End Get

        Set(ByVal value As Integer)
            _id_ocr = value
        End Set
    End Property

    Public Property TimeStamp() As Long
        Get
            Return _time_stamp_frame
        End Get

        Set(ByVal value As Long)
            _time_stamp_frame = value
        End Set
    End Property

    Public Property TimeCounter() As Long
        Get
            Return _time_counter
        End Get

        Set(ByVal value As Long)
            _time_counter = value
        End Set
    End Property

    Public Property PlateInfo() As ZalvinorPlateInfo
        Get
            Return _plate_info
        End Get

        Set(ByVal value As ZalvinorPlateInfo)
            ' Stores the reference itself, so later edits made through the caller's
            ' ZalvinorPlateInfo show up in this event.
            _plate_info = value
        End Set
    End Property

    Public Property ImageInfo() As ZalvinorImageInfo
        Get
            Return _image_info
        End Get

        Set(ByVal value As ZalvinorImageInfo)
            _image_info = value
        End Set
    End Property

    Public Property AnalyticsInfo() As ZalvinorAnalytics
        Get
            Return _analytics_info
        End Get

        Set(ByVal value As ZalvinorAnalytics)
            _analytics_info = value
        End Set
    End Property

    '' private methods
    Private Sub clone_object(ByVal src_object As ZalvinorEventPlateInfo)

        _id_ocr = src_object._id_ocr
        _time_stamp_frame = src_object._time_stamp_frame
        _time_counter = src_object._time_counter

        ' The nested objects are cloned too, so the copy shares no array or buffer with the
        ' source. A nested object that is Nothing stays Nothing.
        If src_object._plate_info IsNot Nothing Then _plate_info = New ZalvinorPlateInfo(src_object._plate_info)
        If src_object._image_info IsNot Nothing Then _image_info = New ZalvinorImageInfo(src_object._image_info)
        If src_object._analytics_info IsNot Nothing Then _analytics_info = New ZalvinorAnalytics(src_object._analytics_info)
    End Sub
End Class

''' <summary>
''' One licence record as the engine reports it: four values. The constructor keeps its own
''' copy of the first four, because get_license_status passes the same array for every record.
''' </summary>
Public Class LicenseStatus

    '' private members
    Private _status(3) As Integer

    '' public constructors
    Public Sub New(ByVal arr_status As Integer())
        ' arr_status must hold at least four elements; anything beyond the first four is ignored.
        MyBase.New()

        ' Copying into the fixed _status array means reuse of the caller's array cannot alter this
        ' record afterwards.
        Array.Copy(arr_status, _status, 4)
    End Sub

    '' public properties
    Public ReadOnly Property Status() As Integer()
        Get
            ' Returns the internal array, so a caller's writes change this record.
            Return _status
        End Get
    End Property
End Class

''' <summary>
''' Base for engine-specific API classes. It declares native utility and licence exports from
''' pelrarix_ocr.dll, exposes them as shared wrappers that forward arguments and return the native
''' result code uninterpreted, and supplies marshalling helpers for derived classes.
''' </summary>
Public MustInherit Class ZallaTixApi

    '' const
    Public Const ZALVINOR_STRING_BUFFER As Integer = 128


    '' plugin module 
    <DllImport("pelrarix_ocr.dll", EntryPoint:="utilBlurPlate", CallingConvention:=CallingConvention.Cdecl)> _
    Private Shared Function utilBlurPlate(ByVal src_format As Integer, ByVal input_image As Byte(), ByVal image_size As Integer, ByVal width As Integer, ByVal height As Integer, ByVal code_rotation As Integer, _
     ByVal ouput_quality As Integer, ByVal region_rect As Integer(), ByVal blur_level As Integer, ByVal dest_image As Byte(), _
     ByRef dest_width As Integer, ByRef dest_height As Integer) As Integer
    End Function

    ''' <summary>
    ''' Cdecl must match the exported calling convention. Byte arrays pass directly as pointers to
    ''' their data, so dest_image must be allocated by the caller beforehand, and the output
    ''' dimensions come back through the ByRef integers.
    ''' </summary>
    <DllImport("pelrarix_ocr.dll", EntryPoint:="utilCompressImage", CallingConvention:=CallingConvention.Cdecl)> _
    Private Shared Function utilCompressImage(ByVal src_format As Integer, ByVal input_image As Byte(), ByVal image_size As Integer, ByVal width As Integer, ByVal height As Integer, ByVal code_rotation As Integer, _
              ByVal quality As Integer, ByVal dest_image As Byte(), _
              ByRef dest_width As Integer, ByRef dest_height As Integer) As Integer
    End Function

    ''' <summary>
    ''' str_text_overlay is marshalled as a null-terminated ANSI string (LPStr) for the duration of
    ''' the call.
    ''' </summary>
    <DllImport("pelrarix_ocr.dll", EntryPoint:="utilCompressImageWithWatermark", CallingConvention:=CallingConvention.Cdecl)> _
    Private Shared Function utilCompressImageWithWatermark(ByVal src_format As Integer, ByVal input_image As Byte(), ByVal image_size As Integer, ByVal width As Integer, ByVal height As Integer, ByVal code_rotation As Integer, _
              ByVal quality As Integer, <MarshalAs(UnmanagedType.LPStr)> ByVal str_text_overlay As String, _
              ByVal rgb_text_color As Integer, ByVal rgb_background_color As Integer, ByVal text_position As Integer, ByVal font_size As Integer, ByVal dest_image As Byte(), _
              ByRef dest_width As Integer, ByRef dest_height As Integer) As Integer
    End Function

    ''' <summary>
    ''' src_image is a formatted class, so the marshaller passes it as a pointer to its sequential
    ''' layout. region_image is a raw pointer to a separate tImageDataRaw block that
    ''' util_get_image_region_rgb reads back after the call.
    ''' </summary>
    <DllImport("pelrarix_ocr.dll", EntryPoint:="utilGetImageRegionRGB", CallingConvention:=CallingConvention.Cdecl)> _
    Private Shared Function utilGetImageRegionRGB(ByVal src_image As tImageDataRaw, ByVal region_rect As Integer(), ByVal region_image As IntPtr) As Integer
    End Function

    '' license status
    <DllImport("pelrarix_ocr.dll", EntryPoint:="ocrGetLicenseStatus", CallingConvention:=CallingConvention.Cdecl)> _
    Private Shared Function ocrGetLicenseStatus(ByVal arr_status As Integer()) As Integer
    End Function

    '' zalvinor ocr protected variables
    Protected Shared ReadOnly _initLock As New Object()

    '' protected constructors
    Protected Sub New()
        ' The constructor is Protected, so only derived classes create instances.
        MyBase.New()
    End Sub

    '' util methods
    Public Shared Function util_compress_image(ByVal src_format As Integer, _
                                                 ByVal input_image As Byte(), _
                                                 ByVal image_length As Integer, _
                                                 ByVal src_width As Integer, _
                                                 ByVal src_height As Integer, _
                                                 ByVal code_rotation As Integer, _
                                                 ByVal quality As Integer, _
                                                 ByVal dest_image As Byte(), _
                                                 ByRef dest_width As Integer, _
                                                 ByRef dest_height As Integer) As Integer

        ' All arguments are forwarded unchanged, and the native result is returned without any
        ' check here.
        Return utilCompressImage(src_format, input_image, image_length, src_width, src_height, code_rotation, quality, dest_image, dest_width, dest_height)

    End Function

    Public Shared Function util_blur_image(ByVal src_format As Integer, _
                                           ByVal input_image As Byte(), _
                                           ByVal image_length As Integer, _
                                           ByVal src_width As Integer, _
                                           ByVal src_height As Integer, _
                                           ByVal code_rotation As Integer, _
                                           ByVal output_quality As Integer, _
                                           ByVal region_rect As Integer(), _
                                           ByVal blur_level As Integer, _
                                           ByVal dest_image As Byte(), _
                                           ByRef dest_width As Integer, _
                                           ByRef dest_height As Integer) As Integer

        ' Forwards to the export named utilBlurPlate; region_rect is passed as an Integer array
        ' pointer alongside blur_level.
        Return utilBlurPlate(src_format, input_image, image_length, src_width, src_height, code_rotation, output_quality, region_rect, blur_level, dest_image, dest_width, dest_height)
    End Function

    Public Shared Function util_compress_image_with_watermark(ByVal src_format As Integer, _
                                                 ByVal input_image As Byte(), _
                                                 ByVal image_length As Integer, _
                                                 ByVal src_width As Integer, _
                                                 ByVal src_height As Integer, _
                                                 ByVal code_rotation As Integer, _
                                                 ByVal quality As Integer, _
                                                 ByVal str_text_overlay As String, _
                                                 ByVal rgb_text_color As Integer, _
                                                 ByVal rgb_background_color As Integer, _
                                                 ByVal text_position As Integer, _
                                                 ByVal font_size As Integer, _
                                                 ByVal dest_image As Byte(), _
                                                 ByRef dest_width As Integer, _
                                                 ByRef dest_height As Integer) As Integer

        ' Same forwarding pattern as util_compress_image, with the overlay text and its colour,
        ' position and font-size settings added before dest_image.
        Return utilCompressImageWithWatermark(src_format, input_image, image_length, src_width, src_height, code_rotation, _
                                              quality, str_text_overlay, rgb_text_color, rgb_background_color, text_position, font_size, _
                                              dest_image, dest_width, dest_height)
    End Function

    ''' <summary>
    ''' region_rect holds the inclusive corners x0, y0, x1, y1. If the engine call fails, the
    ''' result is an empty ZalvinorImageInfo with zero dimensions. If the call succeeds but
    ''' reports a size of zero or less, the result is Nothing.
    ''' </summary>
    Public Shared Function util_get_image_region_rgb(ByVal input_image As ZalvinorImageInfo, _
                                                     ByVal region_rect As Integer()) As ZalvinorImageInfo

        ' This object is returned as is when the engine call does not succeed.
        Dim _ret_image As New ZalvinorImageInfo()

        ' The input is described to the engine by a tImageDataRaw, which carries the pixels as an
        ' IntPtr, so the managed bytes must first be copied into unmanaged memory.
        Dim _input_image_data_raw As New tImageDataRaw
        _input_image_data_raw._format = input_image.ImageFormat
        _input_image_data_raw._width = input_image.ImageWidth
        _input_image_data_raw._height = input_image.ImageHeight
        _input_image_data_raw._size = input_image.ImageSize

        ' input_image.ImageData must be non-Nothing. The block holds exactly its Length in bytes
        ' and is freed after the engine call.
        _input_image_data_raw._image = System.Runtime.InteropServices.Marshal.AllocHGlobal(input_image.ImageData.Length)
        Marshal.Copy(input_image.ImageData, 0, _input_image_data_raw._image, input_image.ImageData.Length)

        ' Corners are inclusive, so the size is the difference plus one: for region_rect 10, 20,
        ' 109, 69 the width is 100 and the height is 50.
        Dim _region_image_width As Integer = region_rect(2) - region_rect(0) + 1
        Dim _region_image_height As Integer = region_rect(3) - region_rect(1) + 1

        ' Three bytes are reserved per pixel for the RGB output, so the 100 by 50 example needs
        ' 15000 bytes.
        Dim _expected_region_size As Integer = (3 * _region_image_width * _region_image_height)

        Dim _region_image_data_raw As New tImageDataRaw()
        ' The output descriptor points at this buffer and goes to the engine through its own
        ' unmanaged block, because the export takes it as a raw IntPtr.
        _region_image_data_raw._image = System.Runtime.InteropServices.Marshal.AllocHGlobal(_expected_region_size)
        Dim _ptr As IntPtr = Marshal.AllocHGlobal(Marshal.SizeOf(GetType(tImageDataRaw)))
        ' False tells StructureToPtr not to free old contents, which is correct because the block
        ' was just allocated and holds nothing.
        Marshal.StructureToPtr(_region_image_data_raw, _ptr, False)

        '' call unmanaged ocr engine
        If (utilGetImageRegionRGB(_input_image_data_raw, region_rect, _ptr) > 0) Then

            ' The descriptor is read back to pick up the width, height, size and format the engine
            ' wrote.
            _region_image_data_raw = Marshal.PtrToStructure(_ptr, GetType(tImageDataRaw))

            ' Copies the region bytes into managed memory before the unmanaged buffer is freed
            ' below. _ret_image is passed ByRef, so it becomes Nothing when the reported size is
            ' not positive.
            marshall_image_to_public(_ret_image, _region_image_data_raw)
        End If

        ' All three unmanaged blocks are released on both the success and failure paths, after any
        ' managed copy has been made.
        Marshal.FreeHGlobal(_input_image_data_raw._image)
        Marshal.FreeHGlobal(_region_image_data_raw._image)
        Marshal.FreeHGlobal(_ptr)

        Return _ret_image
    End Function

    Public Shared Function get_license_status() As LicenseStatus()

        Dim _license_status As LicenseStatus()

        ' The upper bound of 256 gives 257 Integer slots. Record i uses indices 4*i through 4*i+3,
        ' so up to 64 whole records fit.
        Const license_id_capacity As Integer = 256

        Dim _arr_license_ids(license_id_capacity) As Integer
        ' The native return value is the record count, and a negative count means failure.
        Dim _num_license_ids As Integer = ocrGetLicenseStatus(_arr_license_ids)
        ' A scratch array reused for every record; LicenseStatus keeps its own copy of the first
        ' four values, so the records do not alias each other.
        Dim _arr_license_status(4) As Integer

        If (_num_license_ids < 0) Then

            Return Nothing
        Else

            ' A count of 0 gives upper bound -1, which is an empty array rather than Nothing.
            ReDim _license_status(_num_license_ids - 1)

            For i = 0 To _num_license_ids - 1
                ' For a count of 3, records are copied from offsets 0, 4 and 8.
                Array.Copy(_arr_license_ids, (4 * i), _arr_license_status, 0, 4)

                _license_status(i) = New LicenseStatus(_arr_license_status)
            Next

        End If


        Return _license_status

    End Function

    '' protected methods
    Protected Shared Function marshall_image_to_public(ByRef region_image As ZalvinorImageInfo, ByVal region_raw As tImageDataRaw) As ZalvinorImageInfo

        ' The header fields are copied first, even when the size check below then discards the
        ' object.
        region_image.ImageFormat = region_raw._format
        region_image.ImageWidth = region_raw._width
        region_image.ImageHeight = region_raw._height
        region_image.ImageSize = region_raw._size

        ' Only a positive size produces pixel data; a size of zero or less turns the result into
        ' Nothing.
        If region_image.ImageSize > 0 Then
            ' Bound _size - 1 allocates _size bytes, all copied from the unmanaged pointer.
            Dim img_buffer(region_raw._size - 1) As Byte

            System.Runtime.InteropServices.Marshal.Copy(region_raw._image, img_buffer, 0, region_raw._size)
            ' The ImageData setter copies again, so the object ends up with a buffer independent
            ' of img_buffer.
            region_image.ImageData = img_buffer

        Else
            ' Because region_image is ByRef, this clears the caller's variable as well as the
            ' return value.
            region_image = Nothing
        End If

        Return region_image
    End Function

    ''' <summary>
    ''' Turns a Boolean into the 1 or 0 integer flag that the native exports take.
    ''' </summary>
    Protected Function bool_to_int(ByVal b_bool As Boolean) As Integer

        If b_bool Then

            Return 1
        Else

            Return 0
        End If
    End Function

    '' marshalling structures
    <StructLayout(LayoutKind.Sequential, Pack:=8)> _
    Protected Class tImageDataRaw

        ''' <summary>
        ''' Sequential layout with Pack 8 maps these fields in declaration order, so their order and
        ''' types must match the native struct. _image is an unmanaged pointer whose memory belongs
        ''' to whoever allocated it, here util_get_image_region_rgb.
        ''' </summary>
        Public _width As Integer
        Public _height As Integer
        Public _size As Integer
        Public _format As Integer
        Public _image As IntPtr

        ''' <summary>
        ''' PtrToStructure with a Type argument needs this parameterless constructor to create the
        ''' managed copy.
        ''' </summary>
        Public Sub New()
            MyBase.New()
        End Sub
    End Class

End Class

'''''   end namespace 
