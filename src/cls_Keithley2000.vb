''' <summary>
''' Drives a GPIB multimeter through cls_gpib, sending one chained SCPI line per reading. Each
''' reading method uses its range argument to choose between a fixed range and autorange. A value of
''' 0, which is what Nothing equals for a Double, selects autorange, and any other value is written
''' as the range with autorange switched off. Replies are parsed by cls_gpib.SendReceiveDouble using
''' a decimal point.
''' </summary>
Public Class cls_Keithley2000
#Region "Featuredeklaration"
    Inherits cls_Multimeter
#End Region

#Region "Konstructoren"
    Public Shared Function isType(config() As String) As Boolean
        If config(0).ToLower().Equals("keithley2000") Then Return True
        Return False
    End Function
    Public Sub New(config() As String)

        Try
            ' The elements after the device name (board, address and optional card kind) go to
            ' cls_gpib, and any failure there is reported as one configuration error.
            gpib = New cls_gpib(config.Skip(1).ToArray())
        Catch ex As Exception
            Throw New Exception("Ungültige Konfiguration für das Gerät ""Keithley 2000"".")
        End Try
    End Sub
#End Region

#Region "Variablen"
    Private gpib As cls_gpib = Nothing
#End Region

#Region "GeräteMethoden"
    Public Overrides Sub Connect()
        gpib.Connect()
    End Sub
    Private Sub ExceptOnNotConnected()
        If Not gpib.isConnected() Then
            Throw New Exception((New StackTrace).GetFrame(1).GetMethod().Name & " - Multimeter ist nicht verbunden")
        End If
    End Sub
    Public Overrides Sub Disconnect()
        ExceptOnNotConnected()
        gpib.Disconnect()
    End Sub
    ''' <summary>
    ''' Probes with an identification query and returns False on any exception from the exchange. No
    ''' separate connection check runs first.
    ''' </summary>
    Public Overrides Function isAktiv() As Boolean
        Try
            gpib.SendReceive("*IDN?")
        Catch ex As Exception
            Return False
        End Try
        Return True
    End Function
    Public Overrides Sub Reset()
        ExceptOnNotConnected()
        gpib.Send("*RST")
    End Sub
#End Region

#Region "Multimeter Methoden"
    Public Overrides Function getSpannungDC(range As Double) As Double
        ExceptOnNotConnected()
        ' getSpannungDC(0) takes the autorange branch, while getSpannungDC(10) sets a fixed range
        ' of 10 with autorange off.
        If Not range = Nothing Then
            ' READ? measures the active function, so the function is selected first. Autorange is
            ' switched off before the range is set, and READ? follows on the same line, so the
            ' reading uses the new range. en-US formatting gives a decimal point, e.g. 0.1 becomes
            ' "RANG 0.1".
            Return gpib.SendReceiveDouble(":SENS:FUNC 'VOLT:DC';:SENS:VOLT:DC:RANG:AUTO 0;:SENS:VOLT:DC:RANG " + Convert.ToString(range, New Globalization.CultureInfo("en-US")) + ";:READ?")
        Else
            ' Autorange is enabled first, and the measure query then returns one reading. AC
            ' voltage, both currents and resistance use the same two-step form.
            Return gpib.SendReceiveDouble(":SENS:VOLT:DC:RANG:AUTO 1;:MEAS:VOLT:DC?")
        End If
    End Function
    Public Overrides Function getSpannungAC(range As Double) As Double
        ExceptOnNotConnected()
        If Not range = Nothing Then
            ' Same order as the DC voltage branch: function, autorange off, range, then READ?, all
            ' in one line.
            Return gpib.SendReceiveDouble(":SENS:FUNC 'VOLT:AC';:SENS:VOLT:AC:RANG:AUTO 0;:SENS:VOLT:AC:RANG " + Convert.ToString(range, New Globalization.CultureInfo("en-US")) + ";:READ?")
        Else
            Return gpib.SendReceiveDouble(":SENS:VOLT:AC:RANG:AUTO 1;:MEAS:VOLT:AC?")
        End If
    End Function
    Public Overrides Function getStromDC(range As Double) As Double
        ExceptOnNotConnected()
        If Not range = Nothing Then
            Return gpib.SendReceiveDouble(":SENS:FUNC 'CURR:DC';:SENS:CURR:DC:RANG:AUTO 0;:SENS:CURR:DC:RANG " + Convert.ToString(range, New Globalization.CultureInfo("en-US")) + ";:READ?")
        Else
            Return gpib.SendReceiveDouble(":SENS:CURR:DC:RANG:AUTO 1;:MEAS:CURR:DC?")
        End If
    End Function
    Public Overrides Function getStromAC(range As Double) As Double
        ExceptOnNotConnected()
        If Not range = Nothing Then
            Return gpib.SendReceiveDouble(":SENS:FUNC 'CURR:AC';:SENS:CURR:AC:RANG:AUTO 0;:SENS:CURR:AC:RANG " + Convert.ToString(range, New Globalization.CultureInfo("en-US")) + ";:READ?")
        Else
            Return gpib.SendReceiveDouble(":SENS:CURR:AC:RANG:AUTO 1;:MEAS:CURR:AC?")
        End If
    End Function
    Public Overrides Function getWiderstand(range As Double) As Double
        ExceptOnNotConnected()
        If Not range = Nothing Then
            Return gpib.SendReceiveDouble(":SENS:FUNC 'RES';:SENS:RES:RANG:AUTO 0;:SENS:RES:RANG " + Convert.ToString(range, New Globalization.CultureInfo("en-US")) + ";:READ?")
        Else
            Return gpib.SendReceiveDouble(":SENS:RES:RANG:AUTO 1;:MEAS:RES?")
        End If
    End Function
    Public Overrides Function GetError() As String
        ExceptOnNotConnected()
        ' Returns the next entry of the instrument's SCPI error queue as raw text, including the
        ' buffer padding, without parsing it.
        Return gpib.SendReceive(":SYST:ERR?")
    End Function
#End Region
End Class
