' Reads LED states either from a serial LED checker or from a camera, both behind the abstract
' cls_led. EltroTecLed sends ASCII commands over a SerialPort. Its Connect probes each supported
' baud rate with a hardware-version query, closes the port and reopens it at the rate found.
' Capture then runs before ReadRgbValues reads each LED's colour and intensity. MatrixVison_CAM
' forwards to a VisonLED created in its Connect, so its other members need Connect first.
Imports System.IO.Ports
Imports System.Globalization
Imports System.Drawing


Public MustInherit Class cls_led

    Public MustOverride Function Connect() As Boolean

    Public MustOverride Function Disconnect() As Boolean

    Public MustOverride Function Reset() As Boolean

    Public MustOverride Function Capture() As Boolean

    ''' <summary>
    ''' Holds one LED reading: 8-bit red, green and blue plus an integer intensity. ReadRgbValues
    ''' fills it from four space-separated numbers.
    ''' </summary>
    Public Structure RgbParam
        Public red As Byte
        Public green As Byte
        Public blue As Byte
        Public intensity As Integer
    End Structure

    Public MustOverride Function get_height() As Integer

    Public MustOverride Function get_width() As Integer

    Public MustOverride Function Get_Image_Vorschau(ByVal Image_NR As Integer) As Bitmap


    Public MustOverride Function Save_All_Image()

    Public MustOverride Function Config_List_Laden(ByVal Filename As String) As Tuple(Of Bitmap, Integer, Integer, Double)

    Public MustOverride Function Config_List_save(ByVal Filename As String, ByVal exp_min As Integer, ByVal exp_max As Integer, ByVal inc As Double) As Boolean

    Public MustOverride Function Set_new_point(ByVal x As Integer, ByVal y As Integer) As Bitmap

    Public MustOverride Function Manuel_Check() As Tuple(Of Bitmap, Boolean)

    Public MustOverride Function AutomatischeCheck(ByVal Filename As String, ByVal refresh As Boolean, ByVal allways_connect As Boolean, ByVal versuch As Integer) As Tuple(Of Boolean, String)

    Public MustOverride Function Set_point_name_farbe(ByVal Filename As String, ByVal Point_NR As Integer, ByVal Name As String, ByVal farbe As String) As Bitmap



    Public MustOverride Function ReadRgbValues(ByVal led_nr As Integer) As cls_led.RgbParam


End Class

Public Class EltroTecLed
    Inherits cls_led

    Public Enum Baudrate As Integer
        _9600 = 9600
        _19200 = 19200
        _38400 = 38400
        _57600 = 57600
        _115200 = 115200
        _230400 = 230400
        _460800 = 460800
        _921600 = 921600
    End Enum

    ''' <summary>
    ''' Space-separated connection string whose first token is the serial port name. No baud rate is
    ''' taken from it, because FindBaudrate detects the rate.
    ''' </summary>
    Private config As String
    Private ComPort As New System.IO.Ports.SerialPort

    Public Shared Function isType(ByVal type As String) As Boolean
        If String.Compare(type, "EltroTecLED", True) = 0 Then
            Return True
        Else
            Return False
        End If
    End Function

    Public Sub New(ByVal config As String)
        Me.config = config
    End Sub

    Public Overrides Function Connect() As Boolean
        Dim Params() As String
        Params = Split(Me.config, " ")
        If Params.Length < 1 Then
            Throw New Exception("Ungültige Anzahl Verbindungsdaten - " & Me.config)
        End If

        Dim Com As String
        Dim Baud As Integer
        Try
            Com = Params(0)
        Catch ex As Exception
            Throw New Exception("Ungültige Schnittstelle - " & Params(0))
        End Try


        'Schnittstelle setzen
        Me.ComPort.PortName = Com
        Me.ComPort.DataBits = 8
        Me.ComPort.Handshake = Handshake.None
        Me.ComPort.StopBits = StopBits.One
        Me.ComPort.Parity = Parity.None
        ' Fixed 8N1 framing without handshake. PortName must be set before FindBaudrate runs,
        ' because FindBaudrate opens the port.
        Me.ComPort.ReadTimeout = 200

        'Baud finden
        Baud = Me.FindBaudrate
        'Verbinden
        If Baud > 0 Then
            ' FindBaudrate closes the port before returning, so the port is reopened here at the
            ' detected rate. A result of 0 means no rate answered, and Connect returns False with
            ' the port closed.
            Me.ComPort.Open()
            If Me.ComPort.IsOpen Then
                Return True
            Else
                Throw New Exception("Konnte EltroTecLED nicht verbinden")
            End If
        Else
            Return False
        End If
    End Function

    Public Overrides Function Disconnect() As Boolean
        Try
            If Me.ComPort.IsOpen Then Me.ComPort.Close()
            Return True
        Catch ex As Exception
            Throw New Exception("Konnte EltroTecLED nicht disconnecten")
        End Try

    End Function

    Public Overrides Function Reset() As Boolean
        Try
            ' RESET is sent only while the port is open. The port is then closed and reopened, so
            ' it is open after every successful Reset. Any failure, including one from the RESET
            ' exchange, becomes the same generic exception.
            If Me.ComPort.IsOpen Then
                ResetChecker()
                Me.ComPort.Close()
            End If
            Me.ComPort.Open()
            Return True
        Catch ex As Exception
            Throw New Exception("Konnte EltroTecLED nicht resetten")
        End Try

    End Function

    Private Function FindBaudrate() As Integer
        'Versucht eine Verbindung aufzubauen und findet die Baudrate
        'Wenn keine Verbindung gefunden trennen wir alles

        Me.ComPort.Open()

        Dim gefundeneBaudrate As Integer = 0

        ' Enum.GetValues yields the rates in ascending order, so 9600 is tried first. The first
        ' rate at which GETHW returns a nonempty answer wins, and an exception at one rate just
        ' moves on to the next.
        For Each _baudrate As Integer In [Enum].GetValues(GetType(Baudrate))
            Dim hwVersion As String = String.Empty

            Try
                Me.ComPort.BaudRate = _baudrate
                hwVersion = Me.ReadHwVersion

                If Not String.IsNullOrEmpty(hwVersion) Then
                    gefundeneBaudrate = _baudrate
                    Exit For
                End If

            Catch ex As Exception
                'ignore
            End Try
        Next

        Me.ComPort.Close()

        Return gefundeneBaudrate

    End Function

    Private Function ExecuteCommand(ByVal pCommand As String, ByVal pAnswerTimeoutMs As Integer) As String
        Dim answer As String = String.Empty
        Dim counter As Integer = 0

        ' Makes up to three attempts: counter takes the values 0, 1 and 2, and the loop stops once
        ' it exceeds 2. If all attempts fail, the last answer is returned unchanged. That answer
        ' is empty on timeout, or it is the text containing SYNTAX ERROR.
        Do
            Me.WriteCommand(pCommand)
            answer = Me.ReadAnswer(pAnswerTimeoutMs)

            If Me.IsAnswerCorrect(answer) Then
                Exit Do
            End If

            counter += 1
        Loop Until counter > 2

        Return answer
    End Function

    Private Sub WriteCommand(ByVal pCommand As String)
        ' Each command goes out as ASCII text terminated by CR LF.
        Dim data As Byte() = System.Text.Encoding.ASCII.GetBytes(pCommand & vbCrLf)
        Me.ComPort.Write(data, 0, data.Length)
    End Sub

    Private Function ReadAnswer(ByVal pTimeoutMs As Integer) As String
        Dim sw As New Stopwatch

        Dim answer As String = String.Empty

        sw.Start()
        ' Busy-polls the port and appends whatever has arrived until the accumulated text contains
        ' CR LF. The returned string keeps that terminator. If the timeout passes first, any
        ' partial text is discarded and an empty string is returned.
        While sw.ElapsedMilliseconds < pTimeoutMs
            If Me.ComPort.BytesToRead > 0 Then
                answer &= Me.ComPort.ReadExisting
                If answer.Contains(vbCrLf) Then
                    Return answer
                End If
            End If
        End While

        Return String.Empty
    End Function
    Private Function IsAnswerCorrect(ByVal pAnswer As String) As Boolean
        ' An answer counts as correct when it is nonempty and lacks "SYNTAX ERROR". Only this test
        ' decides whether ExecuteCommand retries.
        If Not String.IsNullOrEmpty(pAnswer) AndAlso Not pAnswer.Contains("SYNTAX ERROR") Then
            Return True
        End If

        Return False
    End Function
    Private Function ReadHwVersion() As String
        Dim res As String = String.Empty

        res = Me.ExecuteCommand("GETHW", 200)

        Return res
    End Function


    Private Function ReadFirmwareVersion() As String
        Dim res As String = String.Empty

        res = Me.ExecuteCommand("GETSERIAL", 200)

        Return res
    End Function
    Private Function ResetChecker() As String
        Dim res As String = String.Empty

        res = Me.ExecuteCommand("RESET", 200)

        Return res
    End Function
    Public Overrides Function Capture() As Boolean
        Dim res As String = String.Empty
        ' Each attempt here gets 5000 ms instead of 200 ms. Success requires "OK" anywhere in the
        ' answer. With three attempts, a silent device takes about 15 s before the exception.
        res = Me.ExecuteCommand("CAPTURE", 5000)

        If res.Contains("OK") Then
            Return True
        Else
            Throw New Exception("Leds konnten nicht erfasst werden - CAPTURE Befehl ist fehlgeschlagen")
        End If
    End Function
    Public Overrides Function ReadRgbValues(ByVal led_nr As Integer) As cls_led.RgbParam
        Dim res As String = String.Empty
        ' The LED number is zero-padded to two digits, so led_nr 7 sends "GETRGBI07" and 123 sends
        ' three digits.
        res = Me.ExecuteCommand("GETRGBI" & led_nr.ToString("00"), 200)

        ' A reply such as "255 128 0 40" plus CR LF splits into exactly four parts, and any other
        ' count, including an empty reply, throws. A failed TryParse leaves its field at 0 without
        ' an error. For example, 300 does not fit a Byte, so that channel stays 0.
        Dim colors() As String = res.Split(" ")
        Dim param As New cls_led.RgbParam

        If colors.Length = 4 Then
            Byte.TryParse(colors(0), NumberStyles.Any, CultureInfo.InvariantCulture, param.red)
            Byte.TryParse(colors(1), NumberStyles.Any, CultureInfo.InvariantCulture, param.green)
            Byte.TryParse(colors(2), NumberStyles.Any, CultureInfo.InvariantCulture, param.blue)
            Integer.TryParse(colors(3), NumberStyles.Any, CultureInfo.InvariantCulture, param.intensity)
        Else
            Throw New Exception("RGB Werte können nicht gelesen werden")
        End If


        Return param

    End Function

    Public Overrides Function get_height() As Integer
        ' The serial checker has no image or point-list support. These overrides return Nothing,
        ' which is 0 for the Integer results.
        Return Nothing
    End Function

    Public Overrides Function get_width() As Integer
        Return Nothing
    End Function


    Public Overrides Function Get_Image_Vorschau(ByVal Image_NR As Integer) As Bitmap
        Return Nothing
    End Function

    Public Overrides Function Save_All_Image()
        Return Nothing
    End Function


    Public Overrides Function Set_new_point(ByVal x As Integer, ByVal y As Integer) As Bitmap
        Return Nothing
    End Function

    Public Overrides Function Manuel_Check() As Tuple(Of Bitmap, Boolean)
        Return Nothing
    End Function

    Public Overrides Function Config_List_Laden(ByVal Filename As String) As Tuple(Of Bitmap, Integer, Integer, Double)
        Return Nothing
    End Function

    Public Overrides Function Config_List_save(Filename As String, exp_min As Integer, exp_max As Integer, inc As Double) As Boolean
        Return Nothing
    End Function

    Public Overrides Function AutomatischeCheck(Filename As String, refresh As Boolean, allways_connect As Boolean, versuch As Integer) As Tuple(Of Boolean, String)
        Return Nothing
    End Function

    Public Overrides Function Set_point_name_farbe(Filename As String, Point_NR As Integer, Name As String, farbe As String) As Bitmap
        Return Nothing
    End Function


End Class

Public Class MatrixVison_CAM
    Inherits cls_led

    ''' <summary>
    ''' Space-separated pair: the path passed to VisonLED and the point-list name passed to
    ''' connect_device.
    ''' </summary>
    Private config As String
    Private Cam As VisonLED

    Public Shared Function isType(ByVal type As String) As Boolean
        If String.Compare(type, "MatrixVison_CAM", True) = 0 Then
            Return True
        Else
            Return False
        End If
    End Function

    Public Sub New(ByVal config As String)
        Me.config = config
    End Sub

    Public Overrides Function Connect() As Boolean
        'config: Config-list.xlm 
        Dim Params() As String = Split(Me.config, " ")
        ' At least two tokens are required; any extra tokens are ignored.
        If Params.Length < 2 Then
            Throw New Exception("Ungültige Anzahl Verbindungsdaten - " & Me.config)
        End If
        Dim configpfad, Config_list_name As String
        Dim ret As Boolean

        Try
            configpfad = Params(0)
        Catch ex As Exception
            Throw New Exception("Ungültiger ConfigPfad - " & Params(0))
        End Try
        Try
            Config_list_name = Params(1)
        Catch ex As Exception
            Throw New Exception("Ungültige Configdatei für Bildpunkte - " & Params(0))
        End Try

        Cam = New VisonLED(configpfad, False)
        ret = Cam.connect_device(0, Config_list_name, True)

        If 0 <> ret Then
            Throw New Exception("Konnte Kamera nicht verbinden")
        End If


        Return True
    End Function

    Public Overrides Function Disconnect() As Boolean
        Cam.disconnect()
        Return True
    End Function

    Public Overrides Function Reset() As Boolean
        ' The camera backend has no reset and always reports False.
        Return False
    End Function

    Public Overrides Function Capture() As Boolean
        Dim x() As Byte
        x = Cam.get_singel_image
        ' Capture succeeds when get_singel_image returned at least one byte.
        If x.Count <> 0 Then
            Return True
        Else
            Return False
        End If

    End Function

    Public Overrides Function get_height() As Integer
        Return Cam.height
    End Function

    Public Overrides Function get_width() As Integer
        Return Cam.width
    End Function


    Public Overrides Function Get_Image_Vorschau(ByVal Image_NR As Integer) As Bitmap
        Return Cam.baue_bild(Image_NR)
    End Function
    Public Overrides Function Save_All_Image()
        Dim n As Integer = Cam.bild_count
        For i As Integer = 0 To n
            Cam.baue_bild(i)
        Next


        Return Nothing
    End Function
    Public Overrides Function Config_List_Laden(ByVal Filename As String) As Tuple(Of Bitmap, Integer, Integer, Double)
        Cam.lade_config_list(Filename)
        ' The exposure tuple's Item1 and Item2 are passed on as minimum and maximum, and Item3 as
        ' increment. They follow the bitmap from aktu_bild_kreise(True).
        Dim Expose_min_max_inc As Tuple(Of Integer, Integer, Double) = Cam.expose
        Return New Tuple(Of Bitmap, Integer, Integer, Double)(Cam.aktu_bild_kreise(True), Expose_min_max_inc.Item1, Expose_min_max_inc.Item2, Expose_min_max_inc.Item3)
    End Function
    Public Overrides Function Config_List_save(Filename As String, exp_min As Integer, exp_max As Integer, inc As Double) As Boolean
        ' Nothing is passed as the fifth argument to save_config_list.
        Return Cam.save_config_list(Filename, exp_min, exp_max, inc, Nothing)
    End Function

    Public Overrides Function Set_new_point(ByVal x As Integer, ByVal y As Integer) As Bitmap
        ' Adds the point, then returns the image produced by aktu_bild_kreise(False).
        Cam.new_point(x, y)
        Return Cam.aktu_bild_kreise(False)
    End Function
    Public Overrides Function Manuel_Check() As Tuple(Of Bitmap, Boolean)
        Dim Ergebniss As Tuple(Of Integer, Integer, Integer, Boolean, String, String) = Cam.check_farbe()
        ' Only the fourth item of check_farbe's six-element result reaches the caller, paired with
        ' the bitmap from aktu_bild_kreise(True).
        Return New Tuple(Of Bitmap, Boolean)(Cam.aktu_bild_kreise(True), Ergebniss.Item4)
    End Function

    Public Overrides Function AutomatischeCheck(Filename As String, refresh As Boolean, allways_connect As Boolean, versuch As Integer) As Tuple(Of Boolean, String)
        Dim Ergebniss As Tuple(Of Boolean, String) = Cam.full_auto_farbe(Filename, refresh, allways_connect, versuch)
        Return New Tuple(Of Boolean, String)(Ergebniss.Item1, Ergebniss.Item2)
    End Function

    Public Overrides Function Set_point_name_farbe(Filename As String, Point_NR As Integer, Name As String, farbe As String) As Bitmap
        Dim InhaltTxtdatei() As String = System.IO.File.ReadAllLines(Filename)
        ' Point_NR is a zero-based line index into the text file, and each line begins with x;y.
        ' Empty fields are dropped by the split, so "12;;34" still yields x 12 and y 34.
        Dim string_splitted() As String = InhaltTxtdatei(Point_NR).ToString.Split(New String() {";"}, StringSplitOptions.RemoveEmptyEntries)
        Dim x As Int16 = Convert.ToInt16(string_splitted(0))
        Dim y As Int16 = Convert.ToInt16(string_splitted(1))
        ' Only these five colour words are written; any other farbe leaves the file untouched. For
        ' example, line "120;45;Rot;Start" with farbe "Grün" and Name "Power" becomes
        ' "120;45;Grün;Power". The method returns Nothing in every case.
        If farbe = "Rot" Or farbe = "Grün" Or farbe = "Gelb" Or farbe = "kein Licht" Or farbe = "nur Licht" Then
            InhaltTxtdatei(Point_NR) = x & ";" & y & ";" & farbe & ";" & Name
            System.IO.File.WriteAllLines(Filename, InhaltTxtdatei)
        End If

        Return Nothing
    End Function

    Public Overrides Function ReadRgbValues(ByVal led_nr As Integer) As cls_led.RgbParam
        ' Returns an RgbParam with every field at zero, without querying the camera.
        Dim param As New cls_led.RgbParam
        Return param
    End Function
End Class
