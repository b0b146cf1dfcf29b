' Reads the plates of a JPEG or BMP file: dotnet run --project example -- FILE [COUNTRY]
Module Program

    ''' <summary>
    ''' Returns 2 when no file is given, 1 when the engine fails to start, and 0 otherwise,
    ''' including when no plate is found.
    ''' </summary>
    Function Main(args As String()) As Integer
        If args.Length < 1 Then
            Console.WriteLine("usage: evlatia.Example FILE [COUNTRY]")
            Return 2
        End If
        Dim api = ZalvinorAlprApi.GetOcrInstance()
        ' With a country name, only its code is passed to initialize; without one, an empty array
        ' and a count of 0 are passed. An unknown name yields a negative code, which is passed on
        ' unchanged.
        Dim countries = If(args.Length > 1, {api.get_world_country_state_code(args(1))}, New Integer() {})
        Dim id = api.initialize(ZalvinorAlprApi.enumOperMode.MODE_SYNCHRONOUS, countries, countries.Length, {}, 0,
                                0, 0, 10, 80, 50, 0, False, 4, 10, 0, 0, 0, 0, False, False)
        ' initialize returns a positive instance id on success; zero or a negative value means the
        ' engine did not start, and that id is never shut down.
        If id <= 0 Then
            Console.WriteLine("the engine did not start: " & id)
            Return 1
        End If
        Try
            Dim bytes = IO.File.ReadAllBytes(args(0))
            ' The BMP reader is chosen only when the name ends in .bmp, in any case. Every other
            ' file is handed to the JPEG reader.
            Dim found = If(args(0).EndsWith(".bmp", StringComparison.OrdinalIgnoreCase),
                           api.read_plate_BMP24(id, bytes), api.read_plate_jpeg(id, bytes))
            ' The read returns the plate count, so the loop runs once per plate and does not run
            ' at all when the count is 0 or negative.
            If found <= 0 Then Console.WriteLine("no plate found")
            For i = 0 To found - 1
                Dim plate As New ZalvinorPlateInfo(), analytics As New ZalvinorAnalytics()
                If api.get_plate_info(id, i, plate, analytics) Then
                    Console.WriteLine("{0}  country: {1}  confidence: {2:F0}  box: {3}", plate.PlateNumber, plate.PlateCountry,
                                      plate.PlateConfidence, String.Join(",", plate.PlateBoundingBox.Take(4)))
                End If
            Next
        Finally
            ' Placed in Finally so the instance is released even when reading the file or a plate
            ' throws.
            api.shutdown(id)
        End Try
        Return 0
    End Function

End Module
