' Drives the native container-code OCR engine through ZalvinorContainerApi. Each engine export
' maps to an instance method, and the engine's fixed-layout result record is converted into a
' managed ZalvinorContainer6346Info. A read_container_* call only passes an image and returns a
' code; what the read found is fetched afterwards through get_container_num_codes_read and
' get_container_info, which take no image argument. The wrapper methods store nothing on Me, so
' every instance acts on the same native engine state, and GetOcrInstance hands out one shared
' instance under the base class lock. ZalvinorContainer6346Info is a data holder ordered and
' compared by container code alone.
Imports System
Imports System.Runtime.InteropServices


''' <summary>
''' Inherits the shared utility and licence wrappers, so they are reachable through this class, and
''' uses bool_to_int and _initLock from the base.
''' </summary>
Public NotInheritable Class ZalvinorContainerApi
    Inherits ZallaTixApi

    '' plugin module 
    '' private zalvinor container ocr api
    <DllImport("pelrarix_ocr.dll", EntryPoint:="ocrContainerInitialize", CallingConvention:=CallingConvention.Cdecl)> _
    Private Shared Function ocrContainerInitialize(ByVal containers_code As Integer, ByVal same_code_delay As Integer, ByVal min_digits_height As Integer, ByVal max_digits_height As Integer, ByVal ocr_complexity As Integer, ByVal read_size_type_code As Integer, ByVal read_code_layout As Integer, ByVal reserved As Integer) As Integer
    End Function
    <DllImport("pelrarix_ocr.dll", EntryPoint:="ocrContainerShutdown", CallingConvention:=CallingConvention.Cdecl)> _
    Private Shared Function ocrContainerShutdown() As Integer
    End Function
    ''' <summary>
    ''' The FindCode exports receive the pixel array as a pointer plus width and height, without its
    ''' length, so the array has to be as large as those dimensions require for its format.
    ''' </summary>
    <DllImport("pelrarix_ocr.dll", EntryPoint:="ocrContainerFindCodeGray8", CallingConvention:=CallingConvention.Cdecl)> _
    Private Shared Function ocrContainerFindCodeGray8(ByVal src_image As Byte(), ByVal image_width As Integer, ByVal image_height As Integer) As Integer
    End Function
    <DllImport("pelrarix_ocr.dll", EntryPoint:="ocrContainerFindCodeRGB", CallingConvention:=CallingConvention.Cdecl)> _
    Private Shared Function ocrContainerFindCodeRGB(ByVal src_image As Byte(), ByVal image_width As Integer, ByVal image_height As Integer) As Integer
    End Function
    ''' <summary>
    ''' The JPEG variant takes a byte length instead of dimensions.
    ''' </summary>
    <DllImport("pelrarix_ocr.dll", EntryPoint:="ocrContainerFindCodeJPEG", CallingConvention:=CallingConvention.Cdecl)> _
    Private Shared Function ocrContainerFindCodeJPEG(ByVal src_image As Byte(), ByVal image_length As Integer) As Integer
    End Function
    <DllImport("pelrarix_ocr.dll", EntryPoint:="ocrContainerFindCodeYUY2", CallingConvention:=CallingConvention.Cdecl)> _
    Private Shared Function ocrContainerFindCodeYUY2(ByVal src_image As Byte(), ByVal image_width As Integer, ByVal image_height As Integer) As Integer
    End Function
    <DllImport("pelrarix_ocr.dll", EntryPoint:="ocrContainerFindCodeUYVY", CallingConvention:=CallingConvention.Cdecl)> _
    Private Shared Function ocrContainerFindCodeUYVY(ByVal src_image As Byte(), ByVal image_width As Integer, ByVal image_height As Integer) As Integer
    End Function
    <DllImport("pelrarix_ocr.dll", EntryPoint:="ocrContainerFindCodeNV12", CallingConvention:=CallingConvention.Cdecl)> _
    Private Shared Function ocrContainerFindCodeNV12(ByVal src_image As Byte(), ByVal image_width As Integer, ByVal image_height As Integer) As Integer
    End Function
    ''' <summary>
    ''' Receives a pointer to an unmanaged tContainer6346DataRaw block that get_container_info
    ''' allocates, lets the engine fill, and reads back.
    ''' </summary>
    <DllImport("pelrarix_ocr.dll", EntryPoint:="ocrContainerGetCodeInfo6346", CallingConvention:=CallingConvention.Cdecl)> _
    Private Shared Function ocrContainerGetCodeInfo6346(ByVal container_info As IntPtr) As Integer
    End Function
    ''' <summary>
    ''' Returns an integer status that is_container_initialized turns into a Boolean.
    ''' </summary>
    <DllImport("pelrarix_ocr.dll", EntryPoint:="ocrContainerInitialized", CallingConvention:=CallingConvention.Cdecl)> _
    Private Shared Function ocrContainerInitialized() As Integer
    End Function
    <DllImport("pelrarix_ocr.dll", EntryPoint:="ocrContainerEnableSlantCorrection", CallingConvention:=CallingConvention.Cdecl)> _
    Private Shared Function ocrContainerEnableSlantCorrection(ByVal b_enabled As Integer) As Integer
    End Function
    <DllImport("pelrarix_ocr.dll", EntryPoint:="ocrContainerApplyImageRotation", CallingConvention:=CallingConvention.Cdecl)> _
    Private Shared Function ocrContainerApplyImageRotation(ByVal rotation_code As Integer) As Integer
    End Function
    ''' <summary>
    ''' xy_points goes to native code as a pointer and num_points separately, so the array must hold
    ''' at least what num_points implies.
    ''' </summary>
    <DllImport("pelrarix_ocr.dll", EntryPoint:="ocrContainerSetPolygonROI", CallingConvention:=CallingConvention.Cdecl)> _
    Private Shared Function ocrContainerSetPolygonROI(ByVal xy_points As Integer(), ByVal num_points As Integer, ByVal roi_type As Integer) As Integer
    End Function
    <DllImport("pelrarix_ocr.dll", EntryPoint:="ocrContainerGetNumCodesRead", CallingConvention:=CallingConvention.Cdecl)> _
    Private Shared Function ocrContainerGetNumCodesRead() As Integer
    End Function
    ''' <summary>
    ''' Returns a Double, which get_container_ocr_proc_time rounds to Integer.
    ''' </summary>
    <DllImport("pelrarix_ocr.dll", EntryPoint:="ocrContainerGetReadTime", CallingConvention:=CallingConvention.Cdecl)> _
    Private Shared Function ocrContainerGetReadTime() As Double
    End Function

    '' private marshalling structures
    <StructLayout(LayoutKind.Sequential, Pack:=8)> _
    Private Class tContainer6346DataRaw
        ''' <summary>
        ''' Each ByValTStr string occupies a fixed inline buffer of ZALVINOR_STRING_BUFFER
        ''' characters, using the constant inherited from ZallaTixApi. Field order and sizes must
        ''' therefore match the native record exactly. On read-back, each string ends at its first
        ''' null character.
        ''' </summary>
        <MarshalAs(UnmanagedType.ByValTStr, SizeConst:=ZALVINOR_STRING_BUFFER)> Public _container_code As String
        <MarshalAs(UnmanagedType.ByValTStr, SizeConst:=ZALVINOR_STRING_BUFFER)> Public _owner_code As String
        <MarshalAs(UnmanagedType.ByValTStr, SizeConst:=ZALVINOR_STRING_BUFFER)> Public _serial_code As String
        <MarshalAs(UnmanagedType.ByValTStr, SizeConst:=ZALVINOR_STRING_BUFFER)> Public _size_type_code As String
        <MarshalAs(UnmanagedType.ByValTStr, SizeConst:=ZALVINOR_STRING_BUFFER)> Public _owner_company As String
        <MarshalAs(UnmanagedType.ByValTStr, SizeConst:=ZALVINOR_STRING_BUFFER)> Public _owner_city As String
        <MarshalAs(UnmanagedType.ByValTStr, SizeConst:=ZALVINOR_STRING_BUFFER)> Public _owner_country As String
        Public _read_confidence As Double
        Public _average_digits_height As Double
        Public _control_digit As Integer
        Public _confidence_correct_code As Integer
        Public _num_digits As Integer
        ''' <summary>
        ''' ByValArray with SizeConst 4 embeds four integers inline, and PtrToStructure produces a
        ''' fresh four-element array for them.
        ''' </summary>
        <MarshalAs(UnmanagedType.ByValArray, SizeConst:=4)> Public _codes_bounding_box() As Integer
    End Class

    '' zalvinor ocr engine initialization
    Private Shared _ocrInstance As ZalvinorContainerApi = Nothing

    ''' <summary>
    ''' The shared instance is created lazily inside SyncLock on _initLock, so concurrent first
    ''' calls still create only one. Because the constructor is Public, further instances can also
    ''' exist, and they drive the same native engine.
    ''' </summary>
    Public Shared Function GetOcrInstance() As ZalvinorContainerApi

        SyncLock _initLock
            If _ocrInstance Is Nothing Then

                _ocrInstance = New ZalvinorContainerApi()
            End If

            Return _ocrInstance
        End SyncLock
    End Function

    '' public constructors
    Public Sub New()
        MyBase.New()
    End Sub

    '' public methods
    Public Function initialize_containers(ByVal containers_code As Integer, _
                                         ByVal same_code_delay As Integer, _
                                         ByVal min_digits_height As Integer, _
                                         ByVal max_digits_height As Integer, _
                                         ByVal ocr_complexity As Integer, _
                                         ByVal read_size_type_code As Boolean, _
                                         ByVal read_code_layout As Integer) As Integer

        ' read_size_type_code is sent as 1 or 0 through bool_to_int, and the last native argument
        ' is always 0.
        Return ocrContainerInitialize(containers_code, same_code_delay, min_digits_height, max_digits_height, _
                                      ocr_complexity, Me.bool_to_int(read_size_type_code), read_code_layout, 0)
    End Function

    Public Function shutdown_containers() As Integer
        Return ocrContainerShutdown()
    End Function

    Public Function read_container_gray8(ByVal img_width As Integer, ByVal img_height As Integer, ByVal img_bytes As Byte()) As Integer

        ' The parameter order here puts width and height before the array, while the native call
        ' takes the array first; every other read_* wrapper reorders its arguments the same way.
        Return ocrContainerFindCodeGray8(img_bytes, img_width, img_height)
    End Function

    Public Function read_container_jpeg(ByVal img_bytes As Byte()) As Integer

        ' The whole array, by its Length, is handed over as the encoded data, so img_bytes must
        ' not be Nothing.
        Return ocrContainerFindCodeJPEG(img_bytes, img_bytes.Length)
    End Function

    Public Function read_containers_rgb(ByVal img_width As Integer, ByVal img_height As Integer, ByVal img_bytes As Byte()) As Integer

        Return ocrContainerFindCodeRGB(img_bytes, img_width, img_height)
    End Function

    Public Function read_container_yuy2(ByVal img_width As Integer, ByVal img_height As Integer, ByVal img_bytes As Byte()) As Integer

        Return ocrContainerFindCodeYUY2(img_bytes, img_width, img_height)
    End Function

    Public Function read_container_nv12(ByVal img_width As Integer, ByVal img_height As Integer, ByVal img_bytes As Byte()) As Integer

        Return ocrContainerFindCodeNV12(img_bytes, img_width, img_height)
    End Function

    Public Function read_container_uyvy(ByVal img_width As Integer, ByVal img_height As Integer, ByVal img_bytes As Byte()) As Integer

        Return ocrContainerFindCodeUYVY(img_bytes, img_width, img_height)
    End Function

    Public Function get_container_info() As ZalvinorContainer6346Info

        ' A blank record is marshalled into unmanaged memory so the engine has a correctly sized
        ' block to write into.
        Dim _raw_container_info As New tContainer6346DataRaw
        Dim _container_info As ZalvinorContainer6346Info = Nothing

        ' The block size comes from Marshal.SizeOf on the marshalling class, which includes the
        ' inline string buffers and the bounding-box array.
        Dim _ptr As IntPtr = Marshal.AllocHGlobal(Marshal.SizeOf(GetType(tContainer6346DataRaw)))
        Marshal.StructureToPtr(_raw_container_info, _ptr, False)

        ' Only the result code is kept here; the record itself is taken from the block on the next
        ' line.
        Dim get_info_result As Integer = ocrContainerGetCodeInfo6346(_ptr)
        ' The block is read back and freed before the result code is checked, so no path leaves it
        ' allocated; on failure the read-back contents are discarded.
        _raw_container_info = Marshal.PtrToStructure(_ptr, GetType(tContainer6346DataRaw))
        Marshal.FreeHGlobal(_ptr)

        ' Only a result of exactly 1 yields an object, and any other code returns Nothing.
        If get_info_result = 1 Then

            _container_info = New ZalvinorContainer6346Info

            ' The CodesBoundingBox setter copies the four marshalled integers into the info
            ' object's own array rather than keeping the marshalled array.
            _container_info.CodesBoundingBox = _raw_container_info._codes_bounding_box
            _container_info.AverageDigitsHeight = _raw_container_info._average_digits_height
            _container_info.ReadConfidence = _raw_container_info._read_confidence
            _container_info.ControlDigit = _raw_container_info._control_digit
            _container_info.NumDigits = _raw_container_info._num_digits
            _container_info.ConfidenceCorrectCode = _raw_container_info._confidence_correct_code

            ' These strings come from the fixed inline buffers and are already cut at their first
            ' null character.
            _container_info.ContainerCode = _raw_container_info._container_code
            _container_info.OwnerCode = _raw_container_info._owner_code
            _container_info.SerialCode = _raw_container_info._serial_code
            _container_info.SizeTypeCode = _raw_container_info._size_type_code
            _container_info.OwnerCompany = _raw_container_info._owner_company
            _container_info.OwnerCity = _raw_container_info._owner_city
            _container_info.OwnerCountry = _raw_container_info._owner_country

        End If

        Return _container_info
    End Function

    Public Function is_container_initialized() As Boolean

        ' Only a return of exactly 1 counts as initialised; 0, negative or any other value gives
        ' False.
        If ocrContainerInitialized() = 1 Then
            Return True
        Else
            Return False
        End If
    End Function

    Public Function enable_container_slant_correction(ByVal b_enable As Boolean) As Integer

        ' The Boolean is sent as the integer flag 1 or 0.
        Return ocrContainerEnableSlantCorrection(Me.bool_to_int(b_enable))
    End Function

    Public Function apply_container_image_rotation(ByVal rotation_code As Integer) As Integer

        Return ocrContainerApplyImageRotation(rotation_code)
    End Function

    Public Function set_container_polygon_roi(ByVal xy_points As Integer(), _
                                              ByVal num_points As Integer, _
                                              ByVal roi_type As Integer) As Integer

        Return ocrContainerSetPolygonROI(xy_points, num_points, roi_type)
    End Function

    Public Function get_container_num_codes_read() As Integer

        Return ocrContainerGetNumCodesRead()
    End Function

    Public Function get_container_ocr_proc_time() As Integer

        ' CInt rounds the Double to the nearest integer with ties going to even, so 12.5 becomes
        ' 12 and 13.5 becomes 14. A value outside the Integer range raises OverflowException.
        Return CInt(ocrContainerGetReadTime())
    End Function

End Class

'' ocr container info class
Public Class ZalvinorContainer6346Info
    Implements IComparable, ICloneable, IEquatable(Of ZalvinorContainer6346Info)

    '' consts
    Private ZALVINOR_STRING_BUFFER As Integer = 128

    '' private members
    Private _container_code As String
    Private _owner_code As String
    Private _serial_code As String
    Private _size_type_code As String
    Private _owner_company As String
    Private _owner_city As String
    Private _owner_country As String
    Private _read_confidence As Double
    Private _average_digits_height As Double
    Private _control_digit As Integer
    Private _confidence_correct_code As Integer
    Private _num_digits As Integer
    Private _codes_bounding_box(4) As Integer

    '' constructors
    Public Sub New()
        MyBase.New()

        _num_digits = 0
    End Sub

    Public Sub New(ByVal src_object As ZalvinorContainer6346Info)
        ' Copies every field from src_object, which must not be Nothing, through clone_object.
        clone_object(src_object)
    End Sub

    '' public methods
    Public Function Clone() As Object Implements System.ICloneable.Clone

        Return New ZalvinorContainer6346Info(Me)
    End Function

    ''' <summary>
    ''' Ordering and equality use ContainerCode only, and both need it to be non-Nothing.
    ''' CompareTo also needs obj to be an ZalvinorContainer6346Info.
    ''' </summary>
    Public Function CompareTo(ByVal obj As Object) As Integer Implements System.IComparable.CompareTo

        ' String.CompareTo is culture-sensitive, and a Nothing container code on obj sorts before
        ' this one.
        Return _container_code.CompareTo(CType(obj, ZalvinorContainer6346Info)._container_code)
    End Function

    Public Overloads Function Equals(ByVal other As ZalvinorContainer6346Info) As Boolean Implements System.IEquatable(Of ZalvinorContainer6346Info).Equals

        ' String.Equals is ordinal. Owner, serial and every other field play no part in equality.
        Return (_container_code.Equals(other._container_code))
    End Function

    Private Sub clone_object(ByVal src_object As ZalvinorContainer6346Info)

        ' Strings are immutable, so assigning references is enough; only the bounding-box array
        ' needs its elements copied.
        _container_code = src_object._container_code
        _owner_code = src_object._owner_code
        _serial_code = src_object._serial_code
        _size_type_code = src_object._size_type_code
        _owner_company = src_object._owner_company
        _owner_city = src_object._owner_city
        _owner_country = src_object._owner_country
        _average_digits_height = src_object._average_digits_height
        _read_confidence = src_object._read_confidence
        _control_digit = src_object._control_digit
        _confidence_correct_code = src_object._confidence_correct_code
        _num_digits = src_object._num_digits
        ' The four leading elements go into this object's own array, so the copy and src_object do
        ' not share it.
        Array.Copy(src_object._codes_bounding_box, _codes_bounding_box, 4)
    End Sub

    '' public properties
    Public Property ContainerCode() As String
        Get
            Return _container_code
        End Get

        Set(ByVal value As String)
            _container_code = value
        End Set
    End Property

    Public Property OwnerCode() As String
        Get
            Return _owner_code
        End Get

        Set(ByVal value As String)
            _owner_code = value
        End Set
    End Property

    Public Property SerialCode() As String
        Get
            Return _serial_code
        End Get

        Set(ByVal value As String)
            _serial_code = value
        End Set
    End Property

    Public Property SizeTypeCode() As String
        Get
            Return _size_type_code
        End Get

        Set(ByVal value As String)
            _size_type_code = value
        End Set
    End Property

    Public Property OwnerCompany() As String
        Get
            Return _owner_company
        End Get
        Set(ByVal value As String)
            _owner_company = value
        End Set
    End Property

    Public Property OwnerCity() As String
        Get
            Return _owner_city
        End Get
        Set(ByVal value As String)
            _owner_city = value
        End Set
    End Property

    Public Property OwnerCountry() As String
        Get
            Return _owner_country
        End Get
        Set(ByVal value As String)
            _owner_country = value
        End Set
    End Property

    Public Property AverageDigitsHeight() As Double
        Get
            Return _average_digits_height
        End Get

        Set(ByVal value As Double)
            _average_digits_height = value
        End Set
    End Property

    Public Property ReadConfidence() As Double
        Get
            Return _read_confidence
        End Get

        Set(ByVal value As Double)
            _read_confidence = value
        End Set
    End Property

    Public Property ControlDigit() As Integer
        Get
            Return _control_digit
        End Get

        Set(ByVal value As Integer)
            _control_digit = value
        End Set
    End Property

    '' property _num_digits
    Public Property NumDigits() As Integer
        Get
            Return _num_digits
        End Get

        Set(ByVal value As Integer)
            _num_digits = value
        End Set
    End Property

    '' property _confidence_correct_code
    Public Property ConfidenceCorrectCode() As Integer
        Get
            Return _confidence_correct_code
        End Get

        Set(ByVal value As Integer)
            _confidence_correct_code = value
        End Set
    End Property

    '' property _codes_bounding_box
    Public Property CodesBoundingBox() As Integer()
        Get
            ' Returns the internal array, so writes made through the returned reference change
            ' this record.
            Return _codes_bounding_box
        End Get

        Set(ByVal value As Integer())
            ' Nothing is ignored. Otherwise value's elements are copied over the start of the
            ' existing array, and a value longer than that array makes Array.Copy throw
            ' ArgumentException; get_container_info always passes the four marshalled integers.
            If (Not value Is Nothing) Then
                Array.Copy(value, _codes_bounding_box, value.Length)
            End If
        End Set
    End Property

End Class

'' end namespace evlatia
