Imports System.Globalization
Imports System.Threading

''' <summary>
''' Each test pairs the address given to Instrument.Gpib with the third element passed to Create,
''' and then compares the commands the instrument received, in order, with the expected list; the
''' number passed to Befehle equals the length of that list in each test.
''' </summary>
Public Class GpibGeraeteTests

    <Fact>
    Public Sub Keithley2000_Karte0_misst_mit_und_ohne_Bereich()
        Using geraet As Instrument = Instrument.Gpib(16)
            ' The replies are registered before Connect, so any query sent at any point after it
            ' finds its answer waiting.
            geraet.Antworten(":SENS:VOLT:DC:RANG:AUTO 1;:MEAS:VOLT:DC?") = "+1.234E+00"
            geraet.Antworten(":SENS:FUNC 'VOLT:DC';:SENS:VOLT:DC:RANG:AUTO 0;:SENS:VOLT:DC:RANG 0.1;:READ?") = "-5.0E-02"
            geraet.Antworten(":SENS:FUNC 'CURR:DC';:SENS:CURR:DC:RANG:AUTO 0;:SENS:CURR:DC:RANG 0.01;:READ?") = "+2.5E-03"
            geraet.Antworten(":SENS:RES:RANG:AUTO 1;:MEAS:RES?") = "+1.0E+03"
            geraet.Antworten(":SENS:FUNC 'RES';:SENS:RES:RANG:AUTO 0;:SENS:RES:RANG 1000;:READ?") = "+9.99E+02"
            geraet.Antworten(":SYST:ERR?") = "0,""No error"""
            ' The elements are the device type, the card ("0") and the GPIB address, which must
            ' match the 16 given to Instrument.Gpib above.
            Dim mm As cls_Multimeter = cls_Multimeter.Create({"keithley2000", "0", "16"})
            mm.Connect()
            ' A range of 0 selects auto-ranging with MEAS, as the first expected command shows; a
            ' nonzero range sends FUNC, RANG:AUTO 0, the range and READ? instead.
            Assert.Equal(1.234, mm.getSpannungDC(0))
            ' A reading with a range selects its function first, as READ? measures the active one.
            Assert.Equal(0.0025, mm.getStromDC(0.01))
            Assert.Equal(-0.05, mm.getSpannungDC(0.1))
            Assert.Equal(1000.0, mm.getWiderstand(0))
            Assert.Equal(999.0, mm.getWiderstand(1000))
            mm.Reset()
            ' TrimEnd drops whatever trails the reply text in the string the read fills.
            Assert.Equal("0,""No error""", mm.GetError().TrimEnd())
            mm.Disconnect()
            ' The expected order is the call order above, with Reset sending *RST between the last
            ' reading and the error query.
            Assert.Equal({":SENS:VOLT:DC:RANG:AUTO 1;:MEAS:VOLT:DC?", ":SENS:FUNC 'CURR:DC';:SENS:CURR:DC:RANG:AUTO 0;:SENS:CURR:DC:RANG 0.01;:READ?",
                          ":SENS:FUNC 'VOLT:DC';:SENS:VOLT:DC:RANG:AUTO 0;:SENS:VOLT:DC:RANG 0.1;:READ?", ":SENS:RES:RANG:AUTO 1;:MEAS:RES?",
                          ":SENS:FUNC 'RES';:SENS:RES:RANG:AUTO 0;:SENS:RES:RANG 1000;:READ?", "*RST", ":SYST:ERR?"}, geraet.Befehle(7))
        End Using
    End Sub

    <Fact>
    Public Sub Keithley2000_Karte1_misst_ueber_IEEE_32M()
        Using geraet As Instrument = Instrument.Gpib(16)
            geraet.Antworten(":SENS:CURR:DC:RANG:AUTO 1;:MEAS:CURR:DC?") = "+2.5E-03"
            ' A fourth element "1" selects card 1; this test only checks that the auto-range
            ' current query is still answered by the device at address 16.
            Dim mm As cls_Multimeter = cls_Multimeter.Create({"keithley2000", "0", "16", "1"})
            mm.Connect()
            Assert.Equal(0.0025, mm.getStromDC(0))
        End Using
    End Sub

    <Fact>
    Public Sub Toellner8842_setzt_mit_Punkt_und_liest()
        Using geraet As Instrument = Instrument.Gpib(12)
            geraet.Antworten("V1?") = "12.500"
            geraet.Antworten("C1?") = "1.500"
            geraet.Antworten("MV1?") = "12.490"
            geraet.Antworten("MC1?") = "1.480"
            geraet.Antworten("*IDN?") = "TOELLNER,8842"
            Dim nt As cls_Netzteil = cls_Netzteil.Create({"toellner8842", "0", "12"})
            nt.Connect()
            ' The culture is switched to one with a decimal comma around both setters to show they
            ' still send "12.5" and "1.5" with a point; Finally restores it so a failure cannot
            ' leak the culture into other tests.
            Dim kultur As CultureInfo = Thread.CurrentThread.CurrentCulture
            Thread.CurrentThread.CurrentCulture = New CultureInfo("de-DE")
            Try
                nt.setSpannung(12.5)
                nt.setStrom(1.5)
            Finally
                Thread.CurrentThread.CurrentCulture = kultur
            End Try
            nt.PowerOn()
            Assert.Equal(12.5, nt.getSpannung())
            Assert.Equal(1.5, nt.getStrom())
            Assert.Equal(12.49, nt.getSpannungGemessen())
            Assert.Equal(1.48, nt.getStromGemessen())
            Assert.Equal("TOELLNER,8842", nt.Identifikation().TrimEnd())
            nt.PowerOff()
            nt.Disconnect()
            ' PowerOn and PowerOff appear as "EX 1" and "EX 0", and each getter sends exactly one
            ' query.
            Assert.Equal({"V1 12.5", "C1 1.5", "EX 1", "V1?", "C1?", "MV1?", "MC1?", "*IDN?", "EX 0"}, geraet.Befehle(9))
        End Using
    End Sub

    <Fact>
    Public Sub KikusuiPLZ164_waehlt_Bereiche_an_den_Grenzen()
        Using geraet As Instrument = Instrument.Gpib(3)
            geraet.Antworten("SOUR:CURR:LEV:IMM:AMPL?") = "3.4"
            geraet.Antworten("MEAS:VOLT?") = "14.9"
            Dim last As cls_Last = cls_Last.Create({"kikusuiplz164", "0", "3"})
            last.Connect()
            ' Each setter sends three commands (mode, range, value). The limits are inclusive:
            ' 0.33 A still gives LOW and 3.3 A still gives MED, while 3.4 A gives HIGH. For
            ' resistance, 0.22 gives MED and 2.2 gives HIGH.
            last.setStrom(0.33)
            last.setStrom(3.3)
            last.setStrom(3.4)
            last.setSpannung(15)
            last.setWiderstand(0.22)
            last.setWiderstand(2.2)
            last.PowerOn()
            last.PowerOff()
            Assert.Equal(3.4, last.GetStrom())
            Assert.Equal(14.9, last.getSpannungGemessen())
            Assert.Equal({"SOUR:FUNC:MODE CC", "CURR:RANG LOW", "CURR 0.33",
                          "SOUR:FUNC:MODE CC", "CURR:RANG MED", "CURR 3.3",
                          "SOUR:FUNC:MODE CC", "CURR:RANG HIGH", "CURR 3.4",
                          "SOUR:FUNC:MODE CV", "VOLT:RANG HIGH", "VOLT 15",
                          "SOUR:FUNC:MODE CR", "RES:RANG MED", "RES 0.22",
                          "SOUR:FUNC:MODE CR", "RES:RANG HIGH", "RES 2.2",
                          "INP ON", "INP:STAT:IMM OFF", "SOUR:CURR:LEV:IMM:AMPL?", "MEAS:VOLT?"}, geraet.Befehle(22))
            last.Disconnect()
        End Using
    End Sub

    <Fact>
    Public Sub Agilent6063B_sendet_Modus_Bereich_Wert()
        Using geraet As Instrument = Instrument.Gpib(5)
            geraet.Antworten("RES?") = "10.0"
            geraet.Antworten("MEAS:CURR?") = "0.98"
            Dim last As cls_Last = cls_Last.Create({"agilent6063b", "0", "5"})
            last.Connect()
            ' A single setWiderstand(10) sends mode, range and value as three separate commands,
            ' with the range equal to the value.
            last.setWiderstand(10)
            last.PowerOn()
            Assert.Equal(10.0, last.GetWiderstand())
            Assert.Equal(0.98, last.getStromGemessen())
            Assert.Equal({"MODE:RES", "RES:RANG 10", "RES 10", "INPUT ON", "RES?", "MEAS:CURR?"}, geraet.Befehle(6))
            last.Disconnect()
        End Using
    End Sub

    <Fact>
    Public Sub Martel3001_gibt_aus_und_liest_ein()
        Using geraet As Instrument = Instrument.Gpib(7)
            geraet.Antworten("ISO_MEAS DCI") = "OK"
            geraet.Antworten("ISO_MEAS DC10V") = "OK"
            geraet.Antworten("VAL?") = "4.998E+00,V"
            Dim kal As cls_kalibrator = cls_kalibrator.Create({"martel3001", "0", "7"})
            kal.Connect()
            kal.setStromAusgang(0.02)
            kal.setSpannungAusgang(5)
            ' 400 ohms is still on the low RTD type and 401 switches to the high one, each
            ' preceded by its RTD_TYPE command.
            kal.setOhmAusgang(400)
            kal.setOhmAusgang(401)
            kal.setOutputEnable()
            kal.setOutputDisable()
            ' Each reading first sends its ISO_MEAS range command, whose "OK" reply is consumed,
            ' then VAL?; only the number before the comma in "4.998E+00,V" is returned.
            Assert.Equal(4.998, kal.getStromEingang(0))
            Assert.Equal(4.998, kal.getSpannungEingang(10))
            ' GetVersion sends nothing to the device, as the expected command list holds no query
            ' for it.
            Assert.Equal("Version GPIB: V1.4", kal.GetVersion())
            kal.Disconnect()
            Assert.Equal({"OUT 0.02 A", "OUT 5 V", "RTD_TYPE OHMS_LOW", "OUT 400 Ohm", "RTD_TYPE OHMS_HIGH", "OUT 401 Ohm",
                          "OPER", "STBY", "ISO_MEAS DCI", "VAL?", "ISO_MEAS DC10V", "VAL?"}, geraet.Befehle(12))
        End Using
    End Sub

    <Fact>
    Public Sub Gpib_Fehler_werfen_die_Meldungen_des_Codes()
        ' No instrument listens at address 20, so Connect fails, and the message names both the
        ' card and the address.
        Dim ohne As cls_Multimeter = cls_Multimeter.Create({"keithley2000", "0", "20"})
        Assert.Contains("Fehler beim Initialisieren des GPIB für Karte ""0"" mit Adresse ""20""", Assert.Throws(Of Exception)(Sub() ohne.Connect()).Message)
        Dim keinBoard As cls_Multimeter = cls_Multimeter.Create({"keithley2000", "1", "20", "1"})
        Assert.Contains("Fehler beim Initialisieren des GPIB für Karte ""1""", Assert.Throws(Of Exception)(Sub() keinBoard.Connect()).Message)
        Using geraet As Instrument = Instrument.Gpib(9)
            Dim kal As cls_kalibrator = cls_kalibrator.Create({"martel3001", "0", "9"})
            ' The calls must come in order: Disconnect before Connect throws, and so does a second
            ' Connect.
            Assert.Contains("Das Gerät ist nicht verbunden.", Assert.Throws(Of Exception)(Sub() kal.Disconnect()).Message)
            kal.Connect()
            Assert.Contains("Das Gerät ist bereits verbunden.", Assert.Throws(Of Exception)(Sub() kal.Connect()).Message)
            ' The 10 V range command is answered, as the 100 V one is, so its reply is read first.
            Assert.Contains("Fehler beim Empfangen der Antwort des Befehls - ISO_MEAS DC10V", Assert.Throws(Of Exception)(Function() kal.getSpannungEingang(5)).Message)
        End Using
    End Sub

End Class
