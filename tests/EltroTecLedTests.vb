Imports System.IO
Imports System.IO.Ports
Imports System.Threading

''' <summary>
''' Plays the checker on the far end of a pseudo-terminal pair made by socat: records each command
''' and answers those that the test gives a reply for, every line ended by CR LF.
''' </summary>
Public Class EltroTecLedTests
    Implements IDisposable

    Private ReadOnly ordner As String = Path.Combine(Path.GetTempPath(), "eltrotec_" & Guid.NewGuid().ToString("N"))
    Private ReadOnly socat As Process
    Private ReadOnly pruefer As SerialPort
    Private ReadOnly antworten As New Dictionary(Of String, String)
    Private ReadOnly befehle As New List(Of String)
    Private ReadOnly led As EltroTecLed

    Public Sub New()
        Directory.CreateDirectory(ordner)
        socat = Process.Start("socat", "pty,raw,echo=0,link=" & ordner & "/A pty,raw,echo=0,link=" & ordner & "/B")
        While Not (File.Exists(ordner & "/A") AndAlso File.Exists(ordner & "/B"))
            Thread.Sleep(20)
        End While
        pruefer = New SerialPort(ordner & "/B") With {.NewLine = vbCrLf}
        pruefer.Open()
        Dim bedienung As New Thread(Sub()
                                        Try
                                            While True
                                                Dim zeile As String = pruefer.ReadLine()
                                                SyncLock befehle
                                                    befehle.Add(zeile)
                                                End SyncLock
                                                If antworten.ContainsKey(zeile) Then pruefer.Write(antworten(zeile) & vbCrLf)
                                            End While
                                        Catch ex As Exception
                                        End Try
                                    End Sub) With {.IsBackground = True}
        bedienung.Start()
        led = New EltroTecLed(ordner & "/A")
    End Sub

    <Fact>
    Public Sub Verbindet_erfasst_und_liest_RGB()
        antworten("GETHW") = "EltroTec HW 2.1"
        antworten("CAPTURE") = "OK"
        antworten("GETRGBI03") = "255 128 0 900"
        antworten("RESET") = "OK"
        Assert.True(led.Connect())
        Assert.True(led.Capture())
        Dim rgb As cls_led.RgbParam = led.ReadRgbValues(3)
        Assert.Equal({255, 128, 0, 900}, {CInt(rgb.red), CInt(rgb.green), CInt(rgb.blue), rgb.intensity})
        Assert.True(led.Reset())
        Assert.True(led.Disconnect())
        ' A byte sent while the port is being opened can be lost on the pseudo-terminal; the driver
        ' then sends the command again, so the commands are compared from the answered GETHW on.
        Assert.Equal({"GETHW", "CAPTURE", "GETRGBI03", "RESET"}, befehle.Skip(befehle.LastIndexOf("GETHW")))
    End Sub

    <Fact>
    Public Sub Pruefer_ohne_Antwort_gibt_False()
        Assert.False(led.Connect())
    End Sub

    <Fact>
    Public Sub Falsche_Antworten_werfen()
        antworten("GETHW") = "EltroTec HW 2.1"
        antworten("CAPTURE") = "FAILED"
        antworten("GETRGBI01") = "1 2 3"
        Assert.True(led.Connect())
        Assert.Equal("Leds konnten nicht erfasst werden - CAPTURE Befehl ist fehlgeschlagen", Assert.Throws(Of Exception)(Function() led.Capture()).Message)
        Assert.Equal("RGB Werte können nicht gelesen werden", Assert.Throws(Of Exception)(Function() led.ReadRgbValues(1)).Message)
        led.Disconnect()
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        pruefer.Close()
        If Not socat.HasExited Then socat.Kill()
        Directory.Delete(ordner, True)
    End Sub
End Class
