' Wraps a native licence-plate OCR library for .NET. Private DllImport declarations expose its C
' entry points, and public lower-case methods forward to them, converting Booleans to Integers,
' status codes to Booleans, and native result structures into managed ZalvinorPlateInfo and
' ZalvinorAnalytics objects. GetOcrInstance hands out one shared instance under a lock. Results
' can be pulled with get_num_plates_read and get_plate_info, which copies one indexed result into
' managed objects. They can also be pushed: ocr_set_new_plate_results_callback registers
' OnNewPlateInfo with the native side, and OnNewPlateInfo converts each event and passes it to the
' caller's OnNewPlateDelegate. Most calls take an integer OCR id first to choose the native
' instance they act on.
Imports System.Runtime.InteropServices

#Region "ZallaTix API Classes"

Public NotInheritable Class ZalvinorAlprApi
    Inherits ZallaTixApi

#Region "New OCR Events"

    ''' <summary>
    ''' Holds the delegate whose function pointer is given to the native library. Keeping it in a
    ''' field stops the garbage collector from reclaiming it while native code can still call
    ''' through that pointer; a collected delegate would make the next event call into freed memory.
    ''' </summary>
    Dim _objNewPlateCB As OnNewPlateInfoDelegate
    ''' <summary>
    ''' The caller's handler that OnNewPlateInfo invokes with each converted event; it stays Nothing
    ''' until ocr_set_new_plate_results_callback assigns it.
    ''' </summary>
    Dim _objNewPlateEvent As OnNewPlateDelegate

#End Region

#Region "Extern procedures"

    ''' <summary>
    ''' Takes a raw function pointer rather than a delegate, so the managed delegate must be
    ''' converted with Marshal.GetFunctionPointerForDelegate and kept reachable on the managed side.
    ''' </summary>
    <DllImport("vaxtor_ocr.dll", EntryPoint:="ocrSetNewPlateResultsCallback", CallingConvention:=CallingConvention.Cdecl)>
    Private Shared Sub ocrSetNewPlateResultsCallback(on_new_plate_info As IntPtr, user_info As IntPtr)
    End Sub

    ''' <summary>
    ''' Each array reaches native code as a pointer to its first element, so the native side learns
    ''' its length only from the count argument that follows it. Boolean-like options are plain
    ''' Integers at this level.
    ''' </summary>
    <DllImport("vaxtor_ocr.dll", EntryPoint:="ocrInitialize", CallingConvention:=CallingConvention.Cdecl)>
    Private Shared Function ocrInitialize(oper_mode As Integer,
                                          list_countries_codes() As Integer,
                                          num_list_countries_codes As Integer,
                                          list_usa_states_codes() As Integer,
                                          list_num_usa_states As Integer,
                                          same_plate_delay As Integer,
                                          same_plate_max_chars_distance As Integer,
                                          min_char_height As Integer,
                                          max_char_height As Integer,
                                          min_global_confidence As Integer,
                                          min_character_confidence As Integer,
                                          grammar_strict As Integer,
                                          min_num_plate_characters As Integer,
                                          max_num_plate_characters As Integer,
                                          max_slop_angle As Integer,
                                          background_mode As Integer,
                                          ocr_complexity As Integer,
                                          find_plate_dpeth As Integer,
                                          detect_multiline_plate As Integer,
                                          auto_mode As Integer,
                                          reserved As Integer) As Integer
    End Function

    ''' <summary>
    ''' CharSet.Unicode marshals both plate strings as UTF-16, unlike ocrGetWorldCountryStateCode,
    ''' whose argument is forced to an ANSI LPStr.
    ''' </summary>
    <DllImport("vaxtor_ocr.dll", EntryPoint:="ocrAddPlateException", CharSet:=CharSet.Unicode, CallingConvention:=CallingConvention.Cdecl)>
    Private Shared Function ocrAddPlateException(id_ocr As Integer, str_plate_source As String, str_plate_replacement As String, b_enabled As Integer) As Integer
    End Function

    ''' <summary>
    ''' Raw-pixel entry points like this one receive no byte count, only width and height, so the
    ''' array must already hold a full frame in the named pixel format for those dimensions.
    ''' </summary>
    <DllImport("vaxtor_ocr.dll", EntryPoint:="ocrFindPlatesGray8", CallingConvention:=CallingConvention.Cdecl)>
    Private Shared Function ocrFindPlatesGray8(id_ocr As Integer,
                                               src_image() As Byte,
                                               image_width As Integer,
                                               image_height As Integer,
                                               time_stamp_frame As Long,
                                               time_counter As Long) As Integer
    End Function


    <DllImport("vaxtor_ocr.dll", EntryPoint:="ocrFindPlatesRGB", CallingConvention:=CallingConvention.Cdecl)>
    Private Shared Function ocrFindPlatesRGB(id_ocr As Integer,
                                             src_image() As Byte,
                                             image_width As Integer,
                                             image_height As Integer,
                                             time_stamp_frame As Long,
                                             time_counter As Long) As Integer
    End Function

    <DllImport("vaxtor_ocr.dll", EntryPoint:="ocrFindPlatesUYVY", CallingConvention:=CallingConvention.Cdecl)>
    Private Shared Function ocrFindPlatesUYVY(id_ocr As Integer,
                                              src_image() As Byte,
                                              image_width As Integer,
                                              image_height As Integer,
                                              time_stamp_frame As Long,
                                              time_counter As Long) As Integer
    End Function

    <DllImport("vaxtor_ocr.dll", EntryPoint:="ocrFindPlatesYUY2", CallingConvention:=CallingConvention.Cdecl)>
    Private Shared Function ocrFindPlatesYUY2(id_ocr As Integer,
                                              src_image() As Byte,
                                              image_width As Integer,
                                              image_height As Integer,
                                              time_stamp_frame As Long,
                                              time_counter As Long) As Integer
    End Function

    <DllImport("vaxtor_ocr.dll", EntryPoint:="ocrFindPlatesI420", CallingConvention:=CallingConvention.Cdecl)>
    Private Shared Function ocrFindPlatesI420(id_ocr As Integer,
                                              src_image() As Byte,
                                              image_width As Integer,
                                              image_height As Integer,
                                              time_stamp_frame As Long,
                                              time_counter As Long) As Integer
    End Function

    <DllImport("vaxtor_ocr.dll", EntryPoint:="ocrFindPlatesNV12", CallingConvention:=CallingConvention.Cdecl)>
    Private Shared Function ocrFindPlatesNV12(id_ocr As Integer,
                                              src_image() As Byte,
                                              image_width As Integer,
                                              image_height As Integer,
                                              time_stamp_frame As Long,
                                              time_counter As Long) As Integer
    End Function

    <DllImport("vaxtor_ocr.dll", EntryPoint:="ocrFindPlatesBAYER_RGGB", CallingConvention:=CallingConvention.Cdecl)>
    Private Shared Function ocrFindPlatesBAYER_RGGB(id_ocr As Integer,
                                                    src_image() As Byte,
                                                    image_width As Integer,
                                                    image_height As Integer,
                                                    time_stamp_frame As Long,
                                                    time_counter As Long) As Integer
    End Function

    ''' <summary>
    ''' Compressed formats carry their own dimensions inside the data, so this entry point and the
    ''' BMP one take the buffer length instead of width and height.
    ''' </summary>
    <DllImport("vaxtor_ocr.dll", EntryPoint:="ocrFindPlatesJPEG", CallingConvention:=CallingConvention.Cdecl)>
    Private Shared Function ocrFindPlatesJPEG(id_ocr As Integer,
                                               src_image() As Byte,
                                               image_length As Integer,
                                               time_stamp_frame As Long,
                                               time_counter As Long) As Integer
    End Function

    <DllImport("vaxtor_ocr.dll", EntryPoint:="ocrFindPlatesBMP24", CallingConvention:=CallingConvention.Cdecl)>
    Private Shared Function ocrFindPlatesBMP24(id_ocr As Integer,
                                               src_image() As Byte,
                                               image_length As Integer,
                                               time_stamp_frame As Long,
                                               time_counter As Long) As Integer
    End Function

    <DllImport("vaxtor_ocr.dll", EntryPoint:="ocrGetSceneLightIntensity", CallingConvention:=CallingConvention.Cdecl)>
    Private Shared Function ocrGetSceneLightIntensity(id_ocr As Integer) As Integer
    End Function

    <DllImport("vaxtor_ocr.dll", EntryPoint:="ocrConfigureMultiPlateReader", CallingConvention:=CallingConvention.Cdecl)>
    Private Shared Function ocrConfigureMultiPlateReader(id_ocr As Integer,
                                                         min_num_occurrences As Integer,
                                                         max_num_occurrences As Integer,
                                                         mp_recognition_timeout As Integer,
                                                         mp_index_return_plate_sample As Integer) As Integer
    End Function

    <DllImport("vaxtor_ocr.dll", EntryPoint:="ocrInitialized", CallingConvention:=CallingConvention.Cdecl)>
    Private Shared Function ocrInitialized(id_ocr As Integer) As Integer
    End Function

    <DllImport("vaxtor_ocr.dll", EntryPoint:="ocrShutdown", CallingConvention:=CallingConvention.Cdecl)>
    Private Shared Function ocrShutdown(id_ocr As Integer) As Integer
    End Function

    <DllImport("vaxtor_ocr.dll", EntryPoint:="ocrAddPolygonROI", CallingConvention:=CallingConvention.Cdecl)>
    Private Shared Function ocrAddPolygonROI(id_ocr As Integer,
                                             roi_id As Integer, xy_points() As Integer,
                                             num_points As Integer,
                                             roi_type As Integer) As Integer
    End Function

    <DllImport("vaxtor_ocr.dll", EntryPoint:="ocrRemovePolygonROI", CallingConvention:=CallingConvention.Cdecl)>
    Private Shared Function ocrRemovePolygonROI(id_ocr As Integer, roi_id As Integer) As Integer
    End Function

    <DllImport("vaxtor_ocr.dll", EntryPoint:="ocrEnableMotionDetection", CallingConvention:=CallingConvention.Cdecl)>
    Private Shared Function ocrEnableMotionDetection(id_ocr As Integer,
                                                     status As Integer) As Integer
    End Function

    <DllImport("vaxtor_ocr.dll", EntryPoint:="ocrEnableMultipleCountriesBalance", CallingConvention:=CallingConvention.Cdecl)>
    Private Shared Function ocrEnableMultipleCountriesBalance(id_ocr As Integer,
                                                              status As Integer) As Integer
    End Function

    <DllImport("vaxtor_ocr.dll", EntryPoint:="ocrEnableSourceImageReporting", CallingConvention:=CallingConvention.Cdecl)>
    Private Shared Function ocrEnableSourceImageReporting(id_ocr As Integer,
                                                          b_enabled As Integer) As Integer
    End Function

    <DllImport("vaxtor_ocr.dll", EntryPoint:="ocrConfigAnalyticISpeed", CallingConvention:=CallingConvention.Cdecl)>
    Private Shared Function ocrConfigAnalyticISpeed(id_ocr As Integer,
                                                    dP1H As Double,
                                                    dP2H As Double,
                                                    dPOH As Double,
                                                    dH1() As Double,
                                                    dH2() As Double,
                                                    dHO() As Double) As Integer
    End Function

    <DllImport("vaxtor_ocr.dll", EntryPoint:="ocrConfigAnalyticsMMC", CallingConvention:=CallingConvention.Cdecl)>
    Private Shared Function ocrConfigAnalyticsMMC(id_ocr As Integer,
                                                  vehicle_direction As Integer,
                                                  minimum_accuracy As Integer) As Integer
    End Function

    <DllImport("vaxtor_ocr.dll", EntryPoint:="ocrAnalyzeMMCAlone", CallingConvention:=CallingConvention.Cdecl)>
    Private Shared Function ocrAnalyzeMMCAlone(id_ocr As Integer,
                                               src_image As tImageDataRaw,
                                               region_rect() As Integer,
                                               avg_pixels_height As Integer,
                                               ocr_vehicle_direction As Integer,
                                               analytics_info As IntPtr) As Integer
    End Function

    <DllImport("vaxtor_ocr.dll", EntryPoint:="ocrFilterPlateResultByVehicleDirection", CallingConvention:=CallingConvention.Cdecl)>
    Private Shared Function ocrFilterPlateResultByVehicleDirection(id_ocr As Integer,
                                                                   moving_away As Integer,
                                                                   moving_approaching As Integer,
                                                                   moving_unknown As Integer) As Integer
    End Function

    <DllImport("vaxtor_ocr.dll", EntryPoint:="ocrApplyImageRotation", CallingConvention:=CallingConvention.Cdecl)>
    Private Shared Function ocrApplyImageRotation(id_ocr As Integer,
                                                  rotation_code As Integer) As Integer
    End Function

    ''' <summary>
    ''' Returns the read time as a Double; get_ocr_proc_time rounds it to an Integer.
    ''' </summary>
    <DllImport("vaxtor_ocr.dll", EntryPoint:="ocrGetReadTime", CallingConvention:=CallingConvention.Cdecl)>
    Private Shared Function ocrGetReadTime(id_ocr As Integer) As Double
    End Function

    <DllImport("vaxtor_ocr.dll", EntryPoint:="ocrGetNumPlatesRead", CallingConvention:=CallingConvention.Cdecl)>
    Private Shared Function ocrGetNumPlatesRead(id_ocr As Integer) As Integer
    End Function

    ''' <summary>
    ''' plate_info and analytics_info must point to unmanaged buffers laid out like tPlateDataRaw
    ''' and tAnalyticsRaw; get_plate_info allocates and frees them around this call.
    ''' </summary>
    <DllImport("vaxtor_ocr.dll", EntryPoint:="ocrGetPlateInfo", CallingConvention:=CallingConvention.Cdecl)>
    Private Shared Function ocrGetPlateInfo(id_ocr As Integer,
                                            index_plate As Integer,
                                            plate_info As IntPtr,
                                            analytics_info As IntPtr) As Integer
    End Function

    ''' <summary>
    ''' Public, unlike most imports here. LPStr marshals the name as a narrow ANSI string.
    ''' </summary>
    <DllImport("vaxtor_ocr.dll", EntryPoint:="ocrGetWorldCountryStateCode", CallingConvention:=CallingConvention.Cdecl)>
    Public Shared Function ocrGetWorldCountryStateCode(<MarshalAs(UnmanagedType.LPStr)> str_world_name As String) As Integer
    End Function

    <DllImport("vaxtor_ocr.dll", EntryPoint:="ocrGetMaxNumInstances", CallingConvention:=CallingConvention.Cdecl)>
    Public Shared Function ocrGetMaxNumInstances() As Integer
    End Function

#End Region

    ''' <summary>
    ''' Lazily created shared instance returned by GetOcrInstance; being Shared, it is the same
    ''' object for every caller of that method.
    ''' </summary>
    Private Shared _ocrInstance As ZalvinorAlprApi = Nothing

    Public Sub New()
        MyBase.New()
    End Sub

    Private Sub init_instance()
    End Sub

    ''' <summary>
    ''' The Nothing test and the creation both happen inside the SyncLock on _initLock, so two
    ''' threads calling at once cannot each create an instance. The constructor is public, so code
    ''' that calls New directly still gets a separate object outside this sharing.
    ''' </summary>
    Public Shared Function GetOcrInstance() As ZalvinorAlprApi
        SyncLock _initLock
            If _ocrInstance Is Nothing Then
                _ocrInstance = New ZalvinorAlprApi()
            End If
            Return _ocrInstance
        End SyncLock
    End Function

#Region "Callback procedures"

    ''' <summary>
    ''' The marshaller builds event_plate_info as a managed copy of the native data before this
    ''' runs. A new ZalvinorEventPlateInfo is built for every event, so a handler may keep the object
    ''' it receives.
    ''' </summary>
    Private Sub OnNewPlateInfo(event_plate_info As tEventPlateDataRaw, user_info As IntPtr)
        ' Each event gets fresh PlateInfo, AnalyticsInfo and ImageInfo objects because the
        ' marshall_* helpers fill existing objects in place rather than creating them. Reusing one
        ' set would let a later event overwrite data a handler still holds.
        Dim zalvinor_event_plate_info As New ZalvinorEventPlateInfo()
        zalvinor_event_plate_info.PlateInfo = New ZalvinorPlateInfo()
        zalvinor_event_plate_info.AnalyticsInfo = New ZalvinorAnalytics()
        zalvinor_event_plate_info.ImageInfo = New ZalvinorImageInfo()

        zalvinor_event_plate_info.OcrId = event_plate_info.id_ocr
        zalvinor_event_plate_info.TimeStamp = event_plate_info._time_stamp_frame
        zalvinor_event_plate_info.TimeCounter = event_plate_info._time_counter

        ' Copies plate text, confidences, geometry and timing from the raw record. The Unicode
        ' plate number is cut to _num_characters characters inside the helper.
        Me.marshall_plate_to_public(zalvinor_event_plate_info.PlateInfo, event_plate_info._plate_info)
        Me.marshall_analytics_to_public(zalvinor_event_plate_info.AnalyticsInfo, event_plate_info._analytic_info)

        With zalvinor_event_plate_info
            marshall_image_to_public(.ImageInfo, event_plate_info._source_image)
        End With
        ' Invoke runs the handler synchronously, so the native callback does not return until the
        ' handler finishes. _objNewPlateEvent is set before the pointer is registered, so it is
        ' already assigned when the first event arrives.
        _objNewPlateEvent.Invoke(zalvinor_event_plate_info)
    End Sub

#End Region

#Region "Public OCR functions"

    ''' <summary>
    ''' Order matters: the public handler is stored before the native side receives the pointer, so
    ''' an event arriving right after registration finds a handler. Calling this again replaces both
    ''' the stored handler and the registered pointer. Nothing for user_info becomes IntPtr.Zero.
    ''' </summary>
    Public Sub ocr_set_new_plate_results_callback(function_delegate As OnNewPlateDelegate)
        _objNewPlateEvent = function_delegate
        ' AddressOf binds OnNewPlateInfo to this instance, so events report to the object that
        ' registered the callback.
        _objNewPlateCB = AddressOf OnNewPlateInfo
        ocrSetNewPlateResultsCallback(Marshal.GetFunctionPointerForDelegate(_objNewPlateCB), Nothing)
    End Sub

    ''' <summary>
    ''' Forwards every option unchanged except two kinds. The three Booleans go through bool_to_int,
    ''' and the enum widens to its Integer value (1 or 2). The counts are not checked against the
    ''' arrays. Because the native side gets only pointers plus these counts,
    ''' num_list_countries_codes and list_num_usa_states must not exceed the lengths of the arrays
    ''' they describe. reserverd defaults to 0.
    ''' </summary>
    Public Function initialize(oper_mode As enumOperMode,
                               list_countries_codes() As Integer,
                               num_list_countries_codes As Integer,
                               list_usa_states_codes() As Integer,
                               list_num_usa_states As Integer,
                               same_plate_delay As Integer,
                               same_plate_max_chars_distance As Integer,
                               min_char_height As Integer,
                               max_char_height As Integer,
                               min_global_confidence As Integer,
                               min_character_confidence As Integer,
                               grammar_strict As Boolean,
                               min_num_plate_characters As Integer,
                               max_num_plate_characters As Integer,
                               max_slop_angle As Integer,
                               background_mode As Integer,
                               ocr_complexity As Integer,
                               find_plate_dpeth As Integer,
                               double_line_plates As Boolean,
                               auto_mode As Boolean,
                               Optional reserverd As Integer = 0) As Integer

        Return ocrInitialize(oper_mode,
                             list_countries_codes,
                             num_list_countries_codes,
                             list_usa_states_codes,
                             list_num_usa_states,
                             same_plate_delay,
                             same_plate_max_chars_distance,
                             min_char_height,
                             max_char_height,
                             min_global_confidence,
                             min_character_confidence,
                             bool_to_int(grammar_strict),
                             min_num_plate_characters,
                             max_num_plate_characters,
                             max_slop_angle,
                             background_mode,
                             ocr_complexity,
                             find_plate_dpeth,
                             bool_to_int(double_line_plates),
                             bool_to_int(auto_mode),
                             reserverd)
    End Function

    ''' <summary>
    ''' Only b_enabled is converted; the native status comes back unchanged.
    ''' </summary>
    Public Function add_plate_exception(id_ocr As Integer,
                                            str_plate_source As String,
                                            str_plate_replacement As String,
                                            b_enabled As Boolean) As Integer
        Return ocrAddPlateException(id_ocr, str_plate_source, str_plate_replacement, bool_to_int(b_enabled))
    End Function

    Public Function configure_multiplate_reader(id_ocr As Integer, min_num_occurrences As Integer, max_num_occurrences As Integer, mp_recognition_timeout As Integer, mp_index_return_plate_sample As Integer) As Integer
        Return ocrConfigureMultiPlateReader(id_ocr, min_num_occurrences, max_num_occurrences, mp_recognition_timeout, mp_index_return_plate_sample)
    End Function

    Public Function shutdown(id As Integer) As Integer
        Return ocrShutdown(id)
    End Function

    ''' <summary>
    ''' Only a native result of exactly 1 counts as initialized; 0, negative codes and any other
    ''' value all map to False.
    ''' </summary>
    Public Function is_initialized(id As Integer) As Boolean
        If (ocrInitialized(id) = 1) Then
            Return True
        Else
            Return False
        End If
    End Function

    Public Function get_scene_light_intensity(id As Integer) As Integer
        Return ocrGetSceneLightIntensity(id)
    End Function

    ''' <summary>
    ''' The optional time stamp and counter default to 0 and pass through as given; this wrapper
    ''' never derives them from a clock.
    ''' </summary>
    Public Function read_plate_rgb(id As Integer,
                                   img_width As Integer,
                                   img_height As Integer,
                                   img_bytes() As Byte,
                                   Optional time_stamp As Long = 0,
                                   Optional time_counter As Long = 0) As Integer
        Return ocrFindPlatesRGB(id, img_bytes, img_width, img_height,
                                time_stamp, time_counter)
    End Function


    Public Function read_plate_yuy2(id As Integer,
                                    img_width As Integer,
                                    img_height As Integer,
                                    img_bytes() As Byte,
                                    Optional time_stamp As Long = 0,
                                    Optional time_counter As Long = 0) As Integer
        Return ocrFindPlatesYUY2(id, img_bytes, img_width, img_height,
                                 time_stamp, time_counter)
    End Function

    Public Function read_plate_i420(id As Integer,
                                    img_width As Integer,
                                    img_height As Integer,
                                    img_bytes() As Byte,
                                    Optional time_stamp As Long = 0,
                                    Optional time_counter As Long = 0) As Integer
        Return ocrFindPlatesI420(id, img_bytes, img_width, img_height,
                                 time_stamp, time_counter)
    End Function

    Public Function read_plate_nv12(id As Integer,
                                    img_width As Integer,
                                    img_height As Integer,
                                    img_bytes() As Byte,
                                    Optional time_stamp As Long = 0,
                                    Optional time_counter As Long = 0) As Integer
        Return ocrFindPlatesNV12(id, img_bytes, img_width, img_height,
                                 time_stamp, time_counter)
    End Function

    Public Function read_plate_bayer_rggb(id As Integer,
                                           img_width As Integer,
                                           img_height As Integer,
                                           img_bytes() As Byte,
                                           Optional time_stamp As Long = 0,
                                           Optional time_counter As Long = 0) As Integer
        Return ocrFindPlatesBAYER_RGGB(id, img_bytes, img_width, img_height,
                                       time_stamp, time_counter)
    End Function

    Public Function read_plate_uyvy(id As Integer,
                                    img_width As Integer,
                                    img_height As Integer,
                                    img_bytes() As Byte,
                                    Optional time_stamp As Long = 0,
                                    Optional time_counter As Long = 0) As Integer
        Return ocrFindPlatesUYVY(id, img_bytes, img_width, img_height,
                                 time_stamp, time_counter)
    End Function

    Public Function read_plate_gray8(id As Integer,
                                     img_width As Integer,
                                     img_height As Integer,
                                     img_bytes() As Byte,
                                     Optional time_stamp As Long = 0,
                                     Optional time_counter As Long = 0) As Integer
        Return ocrFindPlatesGray8(id, img_bytes, img_width, img_height,
                                  time_stamp, time_counter)
    End Function

    ''' <summary>
    ''' The whole array is treated as the encoded image, with the length taken from
    ''' img_bytes.Length. Any unused bytes at the end of a reused buffer are therefore handed over
    ''' as image data too. Nothing for img_bytes fails on .Length before the native call.
    ''' </summary>
    Public Function read_plate_jpeg(id As Integer,
                                    img_bytes() As Byte,
                                    Optional time_stamp As Long = 0,
                                    Optional time_counter As Long = 0) As Integer
        Return ocrFindPlatesJPEG(id, img_bytes, img_bytes.Length,
                                 time_stamp, time_counter)
    End Function

    Public Function read_plate_BMP24(id As Integer,
                                     img_bytes() As Byte,
                                     Optional time_stamp As Long = 0,
                                     Optional time_counter As Long = 0) As Integer
        Return ocrFindPlatesBMP24(id, img_bytes, img_bytes.Length,
                                  time_stamp, time_counter)
    End Function

    ''' <summary>
    ''' CInt rounds the Double to the nearest integer, with halves going to the even neighbour: 12.5
    ''' becomes 12 and 13.5 becomes 14. A value beyond Integer range raises OverflowException.
    ''' </summary>
    Public Function get_ocr_proc_time(id As Integer) As Integer
        Return CInt(ocrGetReadTime(id))
    End Function

    Public Function get_num_plates_read(id As Integer) As Integer
        Return ocrGetNumPlatesRead(id)
    End Function

    ''' <summary>
    ''' Returns True only when the native status is exactly 1, and only then writes into plate_info
    ''' and analytics_info; on any other status both keep their old contents. Both must already be
    ''' non-Nothing instances, because the marshall_* helpers assign their properties in place
    ''' instead of creating objects.
    ''' </summary>
    Public Function get_plate_info(id As Integer,
                                   index_plate As Integer,
                                   ByRef plate_info As ZalvinorPlateInfo,
                                   ByRef analytics_info As ZalvinorAnalytics) As Boolean
        'Prepare input data
        Dim plateDataRaw As New tPlateDataRaw()
        Dim analyticsRaw As New tAnalyticsRaw()
        Dim status As Integer = 0
        Dim ptr_plate_info As IntPtr
        Dim ptr_analytics_info As IntPtr

        'Needs to convert structure to pointer
        'Referenced variables will be modified inside shared libraries
        ptr_plate_info = Marshal.AllocHGlobal(Marshal.SizeOf(GetType(tPlateDataRaw)))
        Marshal.StructureToPtr(plateDataRaw, ptr_plate_info, False)

        ptr_analytics_info = Marshal.AllocHGlobal(Marshal.SizeOf(GetType(tAnalyticsRaw)))
        Marshal.StructureToPtr(analyticsRaw, ptr_analytics_info, False)

        'Execute function
        status = ocrGetPlateInfo(id,
                                     index_plate,
                                     ptr_plate_info,
                                     ptr_analytics_info)

        ' Both buffers are read back whatever the status and only then freed; PtrToStructure has
        ' to come first, since reading after FreeHGlobal would touch released memory.
        plateDataRaw = CType(Marshal.PtrToStructure(ptr_plate_info, GetType(tPlateDataRaw)),
                             tPlateDataRaw)
        analyticsRaw = CType(Marshal.PtrToStructure(ptr_analytics_info, GetType(tAnalyticsRaw)),
                             tAnalyticsRaw)

        Marshal.FreeHGlobal(ptr_plate_info)
        Marshal.FreeHGlobal(ptr_analytics_info)

        If status = 1 Then
            Me.marshall_plate_to_public(plate_info, plateDataRaw)
            Me.marshall_analytics_to_public(analytics_info, analyticsRaw)
        End If

        ' Equals(1) yields the same test as the If above, so the returned flag and whether the
        ' objects were filled always agree.
        Return status.Equals(1)
    End Function

    ''' <summary>
    ''' xy_points reaches native code as a pointer, and num_points tells it how many points to read.
    ''' num_points is not checked against xy_points.Length here.
    ''' </summary>
    Public Function add_polygon_roi(ocr_id As Integer,
                                    roi_id As Integer,
                                    xy_points() As Integer,
                                    num_points As Integer,
                                    roi_type As Integer) As Integer
        Return ocrAddPolygonROI(ocr_id, roi_id, xy_points, num_points, roi_type)
    End Function

    Public Function remove_polygon_roi(ocr_id As Integer,
                                       roi_id As Integer) As Integer
        Return ocrRemovePolygonROI(ocr_id, roi_id)
    End Function

    Public Function apply_image_rotation(id As Integer, rotation_code As Integer) As Integer
        Return ocrApplyImageRotation(id, rotation_code)
    End Function

    Public Function enable_motion_detection(id As Integer, b_enable As Boolean) As Integer
        Return ocrEnableMotionDetection(id, bool_to_int(b_enable))
    End Function

    Public Function enable_multiple_countries_balance(id As Integer, b_enable As Boolean) As Integer
        Return ocrEnableMultipleCountriesBalance(id, bool_to_int(b_enable))
    End Function

    ''' <summary>
    ''' Each direction flag is converted separately, so any combination of the three can be enabled
    ''' at once.
    ''' </summary>
    Public Function ocr_filter_plate_result_by_vehicle_direction(id As Integer, moving_away As Boolean, moving_approaching As Boolean, moving_unknown As Boolean) As Integer
        Return ocrFilterPlateResultByVehicleDirection(id, bool_to_int(moving_away), bool_to_int(moving_approaching), bool_to_int(moving_unknown))
    End Function

    ''' <summary>
    ''' The scalars and the three Double arrays pass straight through. The arrays arrive as pointers
    ''' with no length, so their sizes must match what the native function reads.
    ''' </summary>
    Public Function ocr_config_ispeed(id_ocr As Integer,
                                      ByVal dP1H As Double,
                                      ByVal dP2H As Double,
                                      ByVal dPOH As Double,
                                      ByVal dH1() As Double,
                                      ByVal dH2() As Double,
                                      ByVal dHO() As Double) As Integer
        Return ocrConfigAnalyticISpeed(id_ocr, dP1H, dP2H, dPOH, dH1, dH2, dHO)
    End Function

    Public Function ocr_config_mmc(id_ocr As Integer,
                                  vehicle_direction As Integer,
                                  minimum_accuracy As Integer) As Integer
        Return ocrConfigAnalyticsMMC(id_ocr, vehicle_direction, minimum_accuracy)
    End Function

    ''' <summary>
    ''' Builds a raw image descriptor from image_info, copying ImageData into unmanaged memory
    ''' because the descriptor carries a pointer rather than a managed array. ImageSize is copied as
    ''' given, not taken from ImageData.Length, so the two must agree. analytics_info is filled only
    ''' when the status is exactly 1, and it must already be a non-Nothing instance.
    ''' </summary>
    Public Function ocr_analyze_mmc_alone(id_ocr As Integer,
                                  image_info As ZalvinorImageInfo,
                                  ByVal rect_plate() As Integer,
                                  ByVal avg_pixels_height As Integer,
                                  ByVal ocr_vehicle_direction As Integer,
                                  ByRef analytics_info As ZalvinorAnalytics) As Boolean

        Dim src_image_raw As New tImageDataRaw
        src_image_raw._format = image_info.ImageFormat
        src_image_raw._width = image_info.ImageWidth
        src_image_raw._height = image_info.ImageHeight
        src_image_raw._size = image_info.ImageSize

        ' AllocHGlobal plus Marshal.Copy makes a separate unmanaged copy of every byte. That
        ' pointer stays valid only until the FreeHGlobal after the native call returns.
        src_image_raw._image = Marshal.AllocHGlobal(image_info.ImageData.Length)
        Marshal.Copy(image_info.ImageData, 0, src_image_raw._image, image_info.ImageData.Length)

        Dim analytics_raw As New tAnalyticsRaw

        Dim ptr_analytics_info As IntPtr

        'Needs to convert structure to pointer
        'Referenced variables will be modified inside shared libraries
        ptr_analytics_info = Marshal.AllocHGlobal(Marshal.SizeOf(GetType(tAnalyticsRaw)))
        Marshal.StructureToPtr(analytics_raw, ptr_analytics_info, False)

        Dim status As Integer = ocrAnalyzeMMCAlone(id_ocr, src_image_raw, rect_plate, avg_pixels_height,
                                                 ocr_vehicle_direction, ptr_analytics_info)

        ' As in get_plate_info, the result is read back before either unmanaged buffer is freed,
        ' and the image copy is released whatever the status.
        analytics_raw = CType(Marshal.PtrToStructure(ptr_analytics_info, GetType(tAnalyticsRaw)),
                             tAnalyticsRaw)

        Marshal.FreeHGlobal(src_image_raw._image)

        Marshal.FreeHGlobal(ptr_analytics_info)

        If status = 1 Then
            Me.marshall_analytics_to_public(analytics_info, analytics_raw)
        End If

        Return status.Equals(1)
    End Function

    ''' <summary>
    ''' The name crosses as an ANSI string through the LPStr marshalling on the import, so
    ''' characters outside the current code page may not arrive intact.
    ''' </summary>
    Public Function get_world_country_state_code(str_country_state_name As String) As Integer
        Return ocrGetWorldCountryStateCode(str_country_state_name)
    End Function

    Public Function get_max_num_instances() As Integer
        Return ocrGetMaxNumInstances()
    End Function

#End Region
#Region "Helper Functions"

    ''' <summary>
    ''' Copies every raw field onto the existing plate_info object and returns that same object. The
    ''' reference itself is never reassigned, and callers in this class ignore the return value.
    ''' </summary>
    Private Function marshall_plate_to_public(ByRef plate_info As ZalvinorPlateInfo,
                                              plate_raw As tPlateDataRaw) As ZalvinorPlateInfo
        With plate_info
            .PlateBoundingBox = plate_raw._plate_bounding_box
            .PlateCharsConfidence = plate_raw._character_read_confidence
            .PlateConfidence = plate_raw._plate_read_confidence
            .PlateCountry = plate_raw._plate_country
            ' The ASCII form is kept as the marshaller produced it, ending at its first null. Only
            ' the Unicode form is trimmed by the character count.
            .PlateNumberAscii = plate_raw._plate_number_ascii
            ' Encoding.Unicode is UTF-16, two bytes per character, so the byte count is 2 *
            ' _num_characters: a 7-character plate decodes bytes 0 to 13. The count stays inside
            ' the 256-byte array only while _num_characters is at most 128. Past that, GetString
            ' raises ArgumentOutOfRangeException.
            .PlateNumber = System.Text.Encoding.Unicode.GetString(plate_raw._plate_number_unicode, 0, 2 * plate_raw._num_characters)
            .PlateNumChars = plate_raw._num_characters
            .PlateNumRows = plate_raw._num_rows
            .RoiID = plate_raw._roi_id
            .PlateState = plate_raw._plate_state
            .PlateCategory = plate_raw._plate_category
            .AverageCharsHeight = plate_raw._average_characters_height
            .MultiplateRate = plate_raw._multiplate_rate
            .OcrProcessingTime = plate_raw._ocr_proc_time
        End With

        Return plate_info
    End Function

    ''' <summary>
    ''' Like marshall_plate_to_public, it writes into the object it is given and hands that same
    ''' object back.
    ''' </summary>
    Private Function marshall_analytics_to_public(ByRef analytics_info As ZalvinorAnalytics,
                                                  ByVal analytics_raw As tAnalyticsRaw) As ZalvinorAnalytics
        With analytics_info
            .VehicleDirection = analytics_raw._vehicle_direction
            .VehicleSpeed = analytics_raw._vehicle_speed
            .VehicleMake = analytics_raw._vehicle_make
            .VehicleModel = analytics_raw._vehicle_model
            .VehicleColor = analytics_raw._vehicle_color
        End With
        Return analytics_info
    End Function

#End Region

#Region "Private classes and structures"

    ''' <summary>
    ''' Sequential layout with 8-byte packing must mirror the native plate record field for field.
    ''' Adding, removing or reordering a field shifts every later offset and corrupts what is read
    ''' back. Because this is a Class, PtrToStructure returns a new instance each time.
    ''' </summary>
    <StructLayout(LayoutKind.Sequential, pack:=8)>
    Private Class tPlateDataRaw

        <MarshalAs(UnmanagedType.ByValTStr, SizeConst:=ZALVINOR_STRING_BUFFER)>
        Public _plate_number_ascii As String

        ''' <summary>
        ''' A fixed 256-byte inline buffer for the UTF-16 plate text, decoded in
        ''' marshall_plate_to_public.
        ''' </summary>
        <MarshalAs(UnmanagedType.ByValArray, SizeConst:=256)>
        Public _plate_number_unicode As Byte()

        <MarshalAs(UnmanagedType.ByValTStr, SizeConst:=ZALVINOR_STRING_BUFFER)>
        Public _plate_country As String

        <MarshalAs(UnmanagedType.ByValTStr, SizeConst:=ZALVINOR_STRING_BUFFER)>
        Public _plate_state As String

        <MarshalAs(UnmanagedType.ByValTStr, SizeConst:=ZALVINOR_STRING_BUFFER)>
        Public _plate_category As String

        ''' <summary>
        ''' One Double confidence per slot, with as many slots as the string buffers have
        ''' characters.
        ''' </summary>
        <MarshalAs(UnmanagedType.ByValArray, SizeConst:=ZALVINOR_STRING_BUFFER)>
        Public _character_read_confidence() As Double

        Public _plate_read_confidence As Double
        Public _average_characters_height As Double
        ''' <summary>
        ''' Decides how many bytes of _plate_number_unicode are decoded into PlateNumber.
        ''' </summary>
        Public _num_characters As Integer
        Public _num_rows As Integer
        Public _roi_id As Integer

        ''' <summary>
        ''' Four integers stored inline, handed to PlateBoundingBox as an array.
        ''' </summary>
        <MarshalAs(UnmanagedType.ByValArray, SizeConst:=4)>
        Public _plate_bounding_box() As Integer

        Public _multiplate_rate As Integer
        Public _ocr_proc_time As Double

        Sub New()
        End Sub
    End Class

    ''' <summary>
    ''' Layout must match the native analytics record. Under pack 8 the Integer direction is
    ''' followed by 4 bytes of padding, so the Double speed starts on an 8-byte boundary.
    ''' </summary>
    <StructLayout(LayoutKind.Sequential, pack:=8)>
    Private Class tAnalyticsRaw
        Public _vehicle_direction As Integer
        Public _vehicle_speed As Double
        <MarshalAs(UnmanagedType.ByValTStr, SizeConst:=ZALVINOR_STRING_BUFFER)>
        Public _vehicle_make As String
        <MarshalAs(UnmanagedType.ByValTStr, SizeConst:=ZALVINOR_STRING_BUFFER)>
        Public _vehicle_model As String
        <MarshalAs(UnmanagedType.ByValTStr, SizeConst:=ZALVINOR_STRING_BUFFER)>
        Public _vehicle_color As String

        Sub New()
        End Sub
    End Class

    ''' <summary>
    ''' The event record received by OnNewPlateInfo. Under pack 8 the 4-byte id_ocr is followed by
    ''' padding so each Long starts on an 8-byte boundary. It nests the plate, analytics and image
    ''' raw records, so a layout change in any of those also changes this record.
    ''' </summary>
    <StructLayout(LayoutKind.Sequential, pack:=8)>
    Private Class tEventPlateDataRaw
        Public id_ocr As Integer
        Public _time_stamp_frame As Long
        Public _time_counter As Long

        Public _plate_info As tPlateDataRaw
        Public _analytic_info As tAnalyticsRaw
        Public _source_image As tImageDataRaw

        Sub New()
        End Sub
    End Class

#End Region

#Region "Callbacks delegates"

    ''' <summary>
    ''' Cdecl matches the calling convention of every import here, so the stack is cleaned up the
    ''' way the native caller expects.
    ''' </summary>
    <UnmanagedFunctionPointer(CallingConvention.Cdecl)>
    Private Delegate Sub OnNewPlateInfoDelegate(ByVal event_plate_info As tEventPlateDataRaw,
                                                ByVal user_info As IntPtr)

#End Region

#Region "OCR Events Public"

    ''' <summary>
    ''' Public handler signature; it receives the fully converted event object built by
    ''' OnNewPlateInfo.
    ''' </summary>
    Public Delegate Sub OnNewPlateDelegate(alpr_plate As ZalvinorEventPlateInfo)

#End Region

#Region "Public Structures"

    ''' <summary>
    ''' These values reach the native library as plain integers through initialize, so they must
    ''' keep these numbers.
    ''' </summary>
    Public Enum enumOperMode
        MODE_SYNCHRONOUS = 1
        MODE_ASYNCHRONOUS = 2
    End Enum

#End Region

End Class

''' <summary>
''' Managed analytics result that callers can keep and copy; Clone builds a new object through the
''' copy constructor.
''' </summary>
Public Class ZalvinorAnalytics
    Implements ICloneable

    Private _vehicle_direction As Integer
    Private _vehicle_speed As Double
    Private _vehicle_make As String
    Private _vehicle_model As String
    Private _vehicle_color As String

    Public Sub New()
    End Sub

    ''' <summary>
    ''' Copy constructor; src_object must not be Nothing, because clone_object reads its fields
    ''' directly.
    ''' </summary>
    Public Sub New(ByVal src_object As ZalvinorAnalytics)
        clone_object(src_object)
    End Sub

    ''' <summary>
    ''' Returns Object as ICloneable requires, so callers cast back to ZalvinorAnalytics. The copy
    ''' is shallow, which still yields an independent object because every field is a value type or
    ''' an immutable String.
    ''' </summary>
    Public Function Clone() As Object Implements ICloneable.Clone
        Return New ZalvinorAnalytics(Me)
    End Function

    Public Property VehicleDirection As Integer
        Get
            Return _vehicle_direction
        End Get
        Set(value As Integer)
            _vehicle_direction = value
        End Set
    End Property

    Public Property VehicleSpeed As Double
        Get
            Return _vehicle_speed
        End Get
        Set(value As Double)
            _vehicle_speed = value
        End Set
    End Property

    Public Property VehicleMake As String
        Get
            Return _vehicle_make
        End Get
        Set(value As String)
            _vehicle_make = value
        End Set
    End Property

    Public Property VehicleModel As String
        Get
            Return _vehicle_model
        End Get
        Set(value As String)
            _vehicle_model = value
        End Set
    End Property

    Public Property VehicleColor As String
        Get
            Return _vehicle_color
        End Get
        Set(value As String)
            _vehicle_color = value
        End Set
    End Property

    ''' <summary>
    ''' Reads another instance's private fields, which is allowed within the same class. Any field
    ''' added to this class must also be copied here, or clones will silently lose it.
    ''' </summary>
    Private Sub clone_object(ByVal src_object As ZalvinorAnalytics)
        _vehicle_direction = src_object._vehicle_direction
        _vehicle_speed = src_object._vehicle_speed
        _vehicle_make = src_object._vehicle_make
        _vehicle_model = src_object._vehicle_model
        _vehicle_color = src_object._vehicle_color
    End Sub

End Class

#End Region
