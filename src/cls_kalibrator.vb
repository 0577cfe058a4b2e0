''' <summary>
''' Defines the common contract for calibrators with one GPIB-driven implementation. The same file
''' also holds two electronic-load drivers derived from cls_Last. Instances come from a shared
''' Create factory that dispatches on the first configuration element and hands the remaining
''' elements to cls_gpib. Connect must precede any command. Every device method forwards to cls_gpib
''' through Send, SendReceive or SendReceiveDouble, so the classes differ mainly in the command
''' strings they build and in the ranges they pick from the requested value.
''' </summary>
Public MustInherit Class cls_kalibrator
    Implements cls_Geraet

    Public Enum CalibratorMode
        None
        Strom_Eingang
        Strom_Ausgang
        Spannung_Eingang
        Spannung_Ausgang
        RTD_Ausgang
        RTD_4Leiter_Eingang
        TH_Eingang
        TH_Ausgang
        Widerstand_Eingang
        Widerstand_Ausgang
    End Enum

    Public MustOverride Sub Connect() Implements cls_Geraet.Connect

    Public MustOverride Sub Disconnect() Implements cls_Geraet.Disconnect

    Public MustOverride Function isAktiv() As Boolean Implements cls_Geraet.isAktiv

    Public MustOverride Sub Reset()

    Public MustOverride Sub setStromAusgang(ByVal strom As Double)

    Public MustOverride Sub setSpannungAusgang(ByVal spannung As Double)

    Public MustOverride Sub setOhmAusgang(ByVal wiederstand As Double)

    Public MustOverride Sub setOutputEnable()

    Public MustOverride Sub setOutputDisable()

    Public MustOverride Function getStromEingang(ByVal range As Double) As Double

    Public MustOverride Function getSpannungEingang(ByVal range As Double) As Double

    Public MustOverride Function GetVersion() As String

    ''' <summary>
    ''' Returns a cls_martel3001 when config(0) matches its name, ignoring case. A null array throws
    ''' the "mindestens den Typ" message, and any other first element throws an exception naming it.
    ''' An empty array fails earlier, inside isType, with an index error on config(0).
    ''' </summary>
    Public Shared Function Create(ByVal config() As String) As cls_kalibrator
        If config Is Nothing Then
            Throw New Exception("Die Konfiguration für den Kalibrator muss mindestens den Typ enthalten.")
        ElseIf cls_martel3001.isType(config) Then
            Return New cls_martel3001(config)
        End If
        Throw New Exception("Der Kalibratortyp """ & config(0) & """ ist nicht bekannt.")
    End Function

End Class

Public Class cls_martel3001
    Inherits cls_kalibrator

    Private gpib As cls_gpib
    ''' <summary>
    ''' This is the type key compared against the lower-cased first config element, so "Martel3001"
    ''' in a configuration matches.
    ''' </summary>
    Private Shared str_name As String = "martel3001"

    Shared Function isType(ByVal config() As String) As Boolean
        If config(0).ToLower.Equals(str_name) Then
            Return True
        End If
        Return False
    End Function

    Public Sub New(ByVal config() As String)
        Me.gpib = Nothing
        Try
            ' Drops the type name and passes the remaining elements to cls_gpib. Any failure there
            ' is replaced by a device-specific message, and the inner exception text is not kept.
            Me.gpib = New cls_gpib(config.Skip(1).ToArray)
        Catch ex As Exception
            Throw New Exception("Ungültige Konfiguration für das Gerät Martel3001.")
        End Try
    End Sub

    Public Overrides Sub Connect()
        Me.gpib.Connect()
    End Sub

    Public Overrides Sub Disconnect()
        Me.gpib.Disconnect()
    End Sub
    Public Overrides Sub Reset()
        Me.gpib.Reset()
    End Sub

    Public Overrides Function GetVersion() As String
        Return gpib.GetVersion()
    End Function

    Public Overrides Function isAktiv() As Boolean
        Try
            ' Reachability probe: any exception from the *IDN? exchange yields False. The reply
            ' itself is not examined.
            Me.gpib.SendReceive("*IDN?")
        Catch ex As Exception
            Return False
        End Try
        Return True
    End Function

    Public Overrides Function getStromEingang(range As Double) As Double
        ' The DC current function is selected again on every call before VAL? is queried.
        Me.gpib.SendReceive("ISO_MEAS DCI")
        Dim antwort As String = Me.gpib.SendReceive("VAL?")

        ' Keeps only the text before the first comma; a reply without a comma passes through
        ' whole. Parsing with en-US culture expects a dot as the decimal separator. For example,
        ' "0.0125,..." gives 0.0125 whatever the PC's locale is.
        antwort = antwort.Split(",")(0)

        Dim value As Double = Convert.ToDouble(antwort, New System.Globalization.CultureInfo("en-US"))

        Return value
    End Function

    Public Overrides Function getSpannungEingang(range As Double) As Double
        ' Picks the measurement function from the magnitude of range. A range of 7.5 or -10 gives
        ' DC10V, and a range of 12 or -24 gives DC100V.
        If Math.Abs(range) <= 10 Then
            Me.gpib.SendReceive("ISO_MEAS DC10V")
        Else
            Me.gpib.SendReceive("ISO_MEAS DC100V")
        End If
        Dim antwort As String = Me.gpib.SendReceive("VAL?")

        antwort = antwort.Split(",")(0)

        Dim value As Double = Convert.ToDouble(antwort, New System.Globalization.CultureInfo("en-US"))

        Return value
    End Function

    Public Overrides Sub setStromAusgang(ByVal strom As Double)
        Me.gpib.Send("OUT " & strom.ToString & " A")
    End Sub

    Public Overrides Sub setSpannungAusgang(spannung As Double)
        Me.gpib.Send("OUT " & spannung.ToString & " V")
    End Sub

    Public Overrides Sub setOhmAusgang(wiederstand As Double)
        ' Only values strictly above 400 select OHMS_HIGH, so 400 uses OHMS_LOW and 400.1 uses
        ' OHMS_HIGH. The resistance type is always sent before the OUT value.
        If wiederstand > 400 Then
            Me.gpib.Send("RTD_TYPE OHMS_HIGH")
        Else
            Me.gpib.Send("RTD_TYPE OHMS_LOW")
        End If
        Me.gpib.Send("OUT " & wiederstand.ToString & " Ohm")
    End Sub

    Public Overrides Sub setOutputEnable()
        ' The setters above send only OUT (plus RTD_TYPE) and never OPER or STBY. Switching the
        ' output is left to this method and setOutputDisable.
        Me.gpib.Send("OPER")
    End Sub

    Public Overrides Sub setOutputDisable()
        Me.gpib.Send("STBY")
    End Sub

End Class

Public Class cls_KikusuiPLZ164
    Inherits cls_Last

    Private gpib As cls_gpib
    ''' <summary>
    ''' config(0) is lower-cased before the comparison, so letter case in the configuration does not
    ''' matter.
    ''' </summary>
    Shared Function isType(ByVal config() As String) As Boolean
        If config(0).ToLower.Equals("kikusuiplz164") Then
            Return True
        Else
            Return False
        End If
    End Function

    Sub New(ByVal config() As String)
        Me.gpib = Nothing
        Try
            Me.gpib = New cls_gpib(config.Skip(1).ToArray)
        Catch ex As Exception
            Throw New Exception("Ungültige Konfiguration für das Gerät Kikusui PLZ164.")
        End Try
    End Sub

    Public Overrides Sub Connect()
        Me.gpib.Connect()
    End Sub

    Public Overrides Function isAktiv() As Boolean
        ' Throws, rather than returning False, when gpib is Nothing. Otherwise the load counts as
        ' reachable if SYST:ERR? answers without an exception.
        Me.ExceptOnNotConnected()
        'Ist erreichbar?
        Try
            Me.GetError()
        Catch ex As Exception
            Return False
        End Try
        Return True
    End Function

    Private Sub ExceptOnNotConnected()
        ' Frame 1 is the caller, so the message names the method that was invoked, for example
        ' "GetStrom - Last ist nicht verbunden".
        If Me.gpib Is Nothing Then Throw New Exception(New StackTrace().GetFrame(1).GetMethod().Name & " - Last ist nicht verbunden")
    End Sub

    Public Overrides Sub Disconnect()
        Me.gpib.Disconnect()
    End Sub

    Public Overrides Sub Reset()
        Me.ExceptOnNotConnected()
        ' Sends *RST directly, whereas cls_Agilent6063B delegates its reset to cls_gpib.Reset.
        Me.gpib.Send("*RST")
    End Sub

    Public Overrides Function GetError() As String
        Me.ExceptOnNotConnected()
        Return Me.gpib.SendReceive("SYST:ERR?")
    End Function

    Public Overrides Sub PowerOff(Optional ByVal Channel As Integer = Nothing)
        Me.gpib.Send("INP:STAT:IMM OFF")
    End Sub

    Public Overrides Sub PowerOn(Optional ByVal Channel As Integer = Nothing)
        Me.gpib.Send("INP ON")
    End Sub

    Public Overrides Function GetStrom() As Double
        Me.ExceptOnNotConnected()
        ' These three SOUR queries read back programmed setpoints. getSpannungGemessen and
        ' getStromGemessen ask for measured values with MEAS instead.
        Return Me.gpib.SendReceiveDouble("SOUR:CURR:LEV:IMM:AMPL?")
    End Function

    Public Overrides Function GetSpannung() As Double
        Me.ExceptOnNotConnected()
        Return Me.gpib.SendReceiveDouble("SOUR:VOLT:LEV:IMM:AMPL?")
    End Function

    Public Overrides Function GetWiderstand() As Double
        Me.ExceptOnNotConnected()
        Return Me.gpib.SendReceiveDouble("SOUR:COND:LEV:IMM:AMPL?")
    End Function

    Public Overrides Function getSpannungGemessen() As Double
        Me.ExceptOnNotConnected()
        Return Me.gpib.SendReceiveDouble("MEAS:VOLT?")
    End Function

    Public Overrides Function getStromGemessen() As Double
        Me.ExceptOnNotConnected()
        Return Me.gpib.SendReceiveDouble("MEAS:CURR?")
    End Function

    Public Overrides Sub setStrom(value As Double)
        Me.ExceptOnNotConnected()

        Dim range As String = String.Empty
        ' The thresholds are inclusive: 0.33 gives LOW, 0.5 and 3.3 give MED, and 3.31 gives HIGH.
        ' The order sent is mode CC, then range, then level. The level uses invariant culture, so
        ' 1.5 always becomes "CURR 1.5" with a dot.
        If value <= 0.33 Then
            range = "LOW"
        ElseIf value <= 3.3 Then
            range = "MED"
        Else
            range = "HIGH"
        End If

        Me.gpib.Send("SOUR:FUNC:MODE CC")
        Me.gpib.Send("CURR:RANG " & range)
        Me.gpib.Send("CURR " & value.ToString(Globalization.CultureInfo.InvariantCulture.NumberFormat))
    End Sub

    Public Overrides Sub setSpannung(value As Double)
        Me.ExceptOnNotConnected()

        Dim range As String = String.Empty
        ' The comparison is strict: 14.9 gives LOW, while 15 itself gives HIGH.
        If value < 15 Then
            range = "LOW"
        Else
            range = "HIGH"
        End If

        Me.gpib.Send("SOUR:FUNC:MODE CV")
        Me.gpib.Send("VOLT:RANG " & range)
        Me.gpib.Send("VOLT " & value.ToString(Globalization.CultureInfo.InvariantCulture.NumberFormat))
    End Sub


    Public Overrides Sub setWiderstand(value As Double)
        Me.ExceptOnNotConnected()

        Dim range As String = String.Empty
        ' Both comparisons are strict, unlike setStrom: 0.2 gives LOW, 0.22 gives MED and 2.2
        ' gives HIGH.
        If value < 0.22 Then
            range = "LOW"
        ElseIf value < 2.2 Then
            range = "MED"
        Else
            range = "HIGH"
        End If

        Me.gpib.Send("SOUR:FUNC:MODE CR")
        Me.gpib.Send("RES:RANG " & range)
        Me.gpib.Send("RES " & value.ToString(Globalization.CultureInfo.InvariantCulture.NumberFormat))
    End Sub

End Class

Public Class cls_Agilent6063B
    Inherits cls_Last

    Private karte As Integer
    Private adresse As Integer
    Private gpib As cls_gpib

    Shared Function isType(ByVal config() As String) As Boolean
        If config(0).ToLower.Equals("agilent6063b") Then
            Return True
        Else
            Return False
        End If
    End Function

    Sub New(ByVal config() As String)
        Me.gpib = Nothing
        Try
            Me.gpib = New cls_gpib(config.Skip(1).ToArray)
        Catch ex As Exception
            Throw New Exception("Ungültige Konfiguration für das Gerät Agilent6063B.")
        End Try
    End Sub

    Public Overrides Sub Connect()
        Me.gpib.Connect()
    End Sub

    Public Overrides Sub Disconnect()
        Me.gpib.Disconnect()
    End Sub

    Public Overrides Function isAktiv() As Boolean
        Me.ExceptOnNotConnected()
        'Ist erreichbar?
        Try
            Me.GetError()
        Catch ex As Exception
            Return False
        End Try
        Return True
    End Function

    Private Sub ExceptOnNotConnected()
        If Me.gpib Is Nothing Then Throw New Exception(New StackTrace().GetFrame(1).GetMethod().Name & " - Last ist nicht verbunden")
    End Sub

    Public Overrides Sub Reset()
        Me.ExceptOnNotConnected()
        ' Delegates to cls_gpib.Reset instead of sending a command string itself.
        Me.gpib.Reset()
    End Sub

    Public Overrides Function GetError() As String
        Me.ExceptOnNotConnected()
        Return Me.gpib.SendReceive("SYST:ERR?")
    End Function

    Public Overrides Sub PowerOff(Optional ByVal Channel As Integer = Nothing)
        Me.ExceptOnNotConnected()
        Me.gpib.Send("INPUT OFF")
    End Sub

    Public Overrides Sub PowerOn(Optional Channel As Integer = Nothing)
        Me.ExceptOnNotConnected()
        Me.gpib.Send("INPUT ON")
    End Sub

    Public Overrides Function GetSpannung() As Double
        Me.ExceptOnNotConnected()
        Return Me.gpib.SendReceiveDouble("VOLT?")
    End Function

    Public Overrides Function GetStrom() As Double
        Me.ExceptOnNotConnected()
        Return Me.gpib.SendReceiveDouble("CURR?")
    End Function

    Public Overrides Function GetWiderstand() As Double
        Me.ExceptOnNotConnected()
        Return Me.gpib.SendReceiveDouble("RES?")
    End Function

    Public Overrides Function getSpannungGemessen() As Double
        Me.ExceptOnNotConnected()
        Return Me.gpib.SendReceiveDouble("MEAS:VOLT?")
    End Function

    Public Overrides Function getStromGemessen() As Double
        Me.ExceptOnNotConnected()
        Return Me.gpib.SendReceiveDouble("MEAS:CURR?")
    End Function

    Public Overrides Sub setStrom(value As Double)
        Me.ExceptOnNotConnected()

        Me.gpib.Send("MODE:CURR")
        ' There is no range table here; the requested value itself is sent as the range. For
        ' example, 2.5 sends "CURR:RANG 2.5" followed by "CURR 2.5". setSpannung and setWiderstand
        ' follow the same pattern.
        Me.gpib.Send("CURR:RANG " & value.ToString(Globalization.CultureInfo.InvariantCulture.NumberFormat))
        Me.gpib.Send("CURR " & value.ToString(Globalization.CultureInfo.InvariantCulture.NumberFormat))
    End Sub

    Public Overrides Sub setSpannung(value As Double)
        Me.ExceptOnNotConnected()

        Me.gpib.Send("MODE:VOLT")
        Me.gpib.Send("VOLT:RANG " & value.ToString(Globalization.CultureInfo.InvariantCulture.NumberFormat))
        Me.gpib.Send("VOLT " & value.ToString(Globalization.CultureInfo.InvariantCulture.NumberFormat))
    End Sub

    Public Overrides Sub setWiderstand(value As Double)
        Me.ExceptOnNotConnected()

        Me.gpib.Send("MODE:RES")
        Me.gpib.Send("RES:RANG " & value.ToString(Globalization.CultureInfo.InvariantCulture.NumberFormat))
        Me.gpib.Send("RES " & value.ToString(Globalization.CultureInfo.InvariantCulture.NumberFormat))
    End Sub
End Class
