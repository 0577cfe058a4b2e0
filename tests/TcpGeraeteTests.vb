Imports System.Net
Imports System.Net.Sockets

Public Class TcpGeraeteTests

    <Fact>
    Public Sub Factories_waehlen_den_Typ_ohne_Gross_Kleinschreibung()
        ' The type field is matched without regard to case. The next two fields are passed on
        ' unchanged.
        Assert.IsType(Of cls_Keysight34461A)(cls_Multimeter.Create({"KeySight34461A", "127.0.0.1", "5025"}))
        Assert.IsType(Of cls_Keithley2000)(cls_Multimeter.Create({"KEITHLEY2000", "0", "16"}))
        Assert.IsType(Of cls_TTI_PL303)(cls_Netzteil.Create({"TtiPl303", "127.0.0.1", "9221"}))
        Assert.IsType(Of cls_Agilent6063B)(cls_Last.Create({"AGILENT6063B", "0", "5"}))
        Assert.IsType(Of cls_martel3001)(cls_kalibrator.Create({"Martel3001", "0", "7"}))
    End Sub

    <Fact>
    Public Sub Factories_werfen_bei_unbekanntem_Typ()
        ' Assert.Throws needs the exact type. Multimeter and Netzteil throw ArgumentException,
        ' while Last and Kalibrator throw a plain Exception that quotes the name.
        Assert.Equal("Unbekannter Multimetertyp - x", Assert.Throws(Of ArgumentException)(Function() cls_Multimeter.Create({"x"})).Message)
        Assert.Equal("Unbekannter Netzteiltyp - x", Assert.Throws(Of ArgumentException)(Function() cls_Netzteil.Create({"x"})).Message)
        Assert.Equal("Der Lasttyp ""x"" ist nicht bekannt.", Assert.Throws(Of Exception)(Function() cls_Last.Create({"x"})).Message)
        Assert.Equal("Der Kalibratortyp ""x"" ist nicht bekannt.", Assert.Throws(Of Exception)(Function() cls_kalibrator.Create({"x"})).Message)
    End Sub

    <Fact>
    Public Sub Keysight34461A_misst_mit_und_ohne_Bereich()
        ' Port 0 lets the system pick a free loopback port. Port hands it over as a string.
        Using geraet As New Instrument()
            ' Replies are filled in before Connect because the serving thread looks each line up
            ' as it arrives.
            geraet.Antworten("*IDN?") = "Keysight Technologies,34461A"
            geraet.Antworten(":MEAS:VOLT:DC?") = "+1.25000000E+00"
            geraet.Antworten(":MEAS:CURR:AC? 0.1") = "-2.5E-03"
            geraet.Antworten(":SYST:ERR?") = "+0,""No error"""
            Dim mm As cls_Multimeter = cls_Multimeter.Create({"keysight34461a", "127.0.0.1", geraet.Port})
            mm.Connect()
            ' The *IDN? at the head of the expected commands comes after Connect. The last test
            ' sees only *RST after a Connect.
            Assert.True(mm.isAktiv())
            ' A range of 0 sends the bare query, while 0.1 is appended after a space.
            ' "+1.25000000E+00" must parse to 1.25 and "-2.5E-03" to -0.0025.
            Assert.Equal(1.25, mm.getSpannungDC(0))
            Assert.Equal(-0.0025, mm.getStromAC(0.1))
            Assert.Equal("+0,""No error""", mm.GetError())
            mm.Disconnect()
            ' Befehle waits up to 3 s for four commands. The whole sequence must match in this
            ' order.
            Assert.Equal({"*IDN?", ":MEAS:VOLT:DC?", ":MEAS:CURR:AC? 0.1", ":SYST:ERR?"}, geraet.Befehle(4))
        End Using
    End Sub

    <Fact>
    Public Sub KeysightN5746A_setzt_und_liest_Spannung_und_Strom()
        Using geraet As New Instrument()
            geraet.Antworten("VOLT?") = "12.5"
            geraet.Antworten("CURR?") = "1.5"
            geraet.Antworten("MEAS:VOLT?") = "12.49"
            geraet.Antworten("MEAS:CURR?") = "1.48"
            Dim nt As cls_Netzteil = cls_Netzteil.Create({"keysightn5746a", "127.0.0.1", geraet.Port})
            nt.Connect()
            nt.setSpannung(12.5)
            nt.setStrom(1.5)
            nt.PowerOn()
            Assert.Equal(12.5, nt.getSpannung())
            Assert.Equal(1.5, nt.getStrom())
            Assert.Equal(12.49, nt.getSpannungGemessen())
            Assert.Equal(1.48, nt.getStromGemessen())
            nt.PowerOff()
            ' Setters and output switching send plain commands with no reply. Each getter sends
            ' one query, in call order.
            Assert.Equal({"VOLT 12.5", "CURR 1.5", "OUTP ON", "VOLT?", "CURR?", "MEAS:VOLT?", "MEAS:CURR?", "OUTP OFF"}, geraet.Befehle(8))
            nt.Disconnect()
        End Using
    End Sub

    <Fact>
    Public Sub TTIPL303_sendet_Kanal_plus_eins()
        Using geraet As New Instrument()
            geraet.Antworten("V2?") = "12.5"
            geraet.Antworten("I2?") = "1.5"
            geraet.Antworten("V2O?") = "12.49"
            ' The reply carries the unit "A", which must still parse to 1.48.
            geraet.Antworten("I2O?") = "1.48A"
            Dim nt As cls_Netzteil = cls_Netzteil.Create({"ttipl303", "127.0.0.1", geraet.Port})
            nt.Connect()
            ' Channel 1 goes out as 2 in every command, for example V2, I2 and OP2.
            nt.setSpannung(12.5, 1)
            nt.setStrom(1.5, 1)
            nt.PowerOn(1)
            Assert.Equal(12.5, nt.getSpannung(1))
            Assert.Equal(1.5, nt.getStrom(1))
            Assert.Equal(12.49, nt.getSpannungGemessen(1))
            Assert.Equal(1.48, nt.getStromGemessen(1))
            nt.PowerOff(1)
            Assert.Equal({"V2 12.5", "I2 1.5", "OP2 1", "V2?", "I2?", "V2O?", "I2O?", "OP2 0"}, geraet.Befehle(8))
            nt.Disconnect()
        End Using
    End Sub

    <Fact>
    Public Sub ScpiTcp_Connect_auf_geschlossenen_Port_wirft_zum_Aufrufer()
        ' Binding port 0 and stopping at once gives a port that is very likely closed when Connect
        ' tries it.
        Dim frei As New TcpListener(IPAddress.Loopback, 0)
        frei.Start()
        Dim port As String = CType(frei.LocalEndpoint, IPEndPoint).Port.ToString()
        frei.Stop()
        Dim mm As cls_Multimeter = cls_Multimeter.Create({"keysight34461a", "127.0.0.1", port})
        ' The refusal itself reaches the caller, not a pool thread.
        Assert.Throws(Of SocketException)(Sub() mm.Connect())
        ' ReuseAddress in Instrument lets the same port be bound again. The same multimeter object
        ' must then connect after its failed attempt.
        Using geraet As New Instrument(CInt(port))
            mm.Connect()
            mm.Reset()
            ' Exactly one command is expected: Connect sends nothing and Reset sends *RST.
            Assert.Equal({"*RST"}, geraet.Befehle(1))
        End Using
    End Sub

End Class
