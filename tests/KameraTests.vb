Imports System.Drawing
Imports System.IO

''' <summary>
''' The camera stand-in delivers a picture made here: a red, a green and a yellow LED on black.
''' </summary>
Public Class KameraTests
    Implements IDisposable

    ''' <summary>
    ''' xUnit builds a new instance of this class for each test, so every test gets its own folder
    ''' under the temp path with a fresh GUID. Dispose removes the folder again.
    ''' </summary>
    Private ReadOnly ordner As String = Path.Combine(Path.GetTempPath(), "kamera_" & Guid.NewGuid().ToString("N"))
    Private ReadOnly liste As String = Path.Combine(ordner, "punkte.txt")
    ''' <summary>
    ''' Field initializers run before the constructor body, so the camera object is built before the
    ''' folder, the picture and the list exist.
    ''' </summary>
    Private ReadOnly cam As New MatrixVison_CAM(ordner & " " & liste)

    Public Sub New()
        Directory.CreateDirectory(ordner)
        ' Each circle starts at x 5, 25 or 45 and is 10 pixels wide, so its centre lies at
        ' (10,10), (30,10) or (50,10). These are the first three points in the list. Point (40,40)
        ' stays black.
        Using bild As New Bitmap(64, 48)
            Using g As Graphics = Graphics.FromImage(bild)
                g.Clear(Color.Black)
                g.FillEllipse(Brushes.Red, 5, 5, 10, 10)
                g.FillEllipse(Brushes.Lime, 25, 5, 10, 10)
                g.FillEllipse(Brushes.Yellow, 45, 5, 10, 10)
            End Using
            bild.Save(Path.Combine(ordner, "kamera.png"))
        End Using
        ' The variable is process-wide. The assembly attribute in Instrument.vb turns off parallel
        ' tests, so no other test sees this value while the test runs.
        Environment.SetEnvironmentVariable("DEVICELIB_KAMERA_BILD", Path.Combine(ordner, "kamera.png"))
        ' Point lines read x;y;colour;name. The list starts with four point lines and one
        ' Belichtung line.
        File.WriteAllLines(liste, {"10;10;Rot;LED1", "30;10;Grün;LED2", "50;10;Gelb;LED3", "40;40;kein Licht;LED4", "Belichtung;100;400;100"})
    End Sub

    <Fact>
    Public Sub Kamera_nimmt_auf_speichert_und_prueft()
        Assert.True(cam.Connect())
        Assert.True(cam.Capture())
        Assert.Equal({64, 48}, {cam.get_width(), cam.get_height()})
        ' Pixel (10,10) is the centre of the red circle in the first picture taken.
        Assert.Equal(Color.FromArgb(255, 0, 0).ToArgb(), cam.Get_Image_Vorschau(0).GetPixel(10, 10).ToArgb())
        Assert.True(cam.Manuel_Check().Item2)
        ' A second capture gives two pictures, which is why Bild_0.png and Bild_1.png are
        ' expected.
        Assert.True(cam.Capture())
        cam.Save_All_Image()
        Assert.True(File.Exists(Path.Combine(ordner, "Bild_0.png")) AndAlso File.Exists(Path.Combine(ordner, "Bild_1.png")))
        Assert.NotNull(cam.Set_new_point(30, 40))
        Assert.True(cam.Config_List_save(liste, 200, 800, 50.5))
        Dim geladen As Tuple(Of Bitmap, Integer, Integer, Double) = cam.Config_List_Laden(liste)
        Assert.Equal(Tuple.Create(200, 800, 50.5), Tuple.Create(geladen.Item2, geladen.Item3, geladen.Item4))
        ' The list started with four point lines, so five means these steps added exactly one
        ' point.
        Assert.Equal(5, File.ReadAllLines(liste).Count(Function(z) Not z.StartsWith("Belichtung")))
        Assert.True(cam.Disconnect())
    End Sub

    <Fact>
    Public Sub Falsche_Farbe_wird_erkannt_und_benannt()
        ' Index 1 is the second point line, LED2. Its colour is set to red while the picture shows
        ' green there.
        cam.Set_point_name_farbe(liste, 1, "LED2", "Rot")
        Assert.True(cam.Connect())
        Assert.True(cam.Capture())
        Assert.False(cam.Manuel_Check().Item2)
        Dim auto As Tuple(Of Boolean, String) = cam.AutomatischeCheck(liste, True, True, 2)
        Assert.False(auto.Item1)
        Assert.Equal("LED2: Grün statt Rot", auto.Item2)
        ' Putting green back makes the automatic check pass again.
        cam.Set_point_name_farbe(liste, 1, "LED2", "Grün")
        Assert.True(cam.AutomatischeCheck(liste, False, False, 1).Item1)
    End Sub

    <Fact>
    Public Sub Set_point_name_farbe_schreibt_nur_die_Zeile()
        Dim vorher As String() = File.ReadAllLines(liste)
        cam.Set_point_name_farbe(liste, 2, "Neu", "Blau")
        Assert.Equal(vorher, File.ReadAllLines(liste))
        cam.Set_point_name_farbe(liste, 2, "Neu", "nur Licht")
        vorher(2) = "50;10;nur Licht;Neu"
        Assert.Equal(vorher, File.ReadAllLines(liste))
    End Sub

    <Fact>
    Public Sub Verbindungsfehler_werfen()
        ' A camera built with only the folder and no list path is expected to fail on Connect.
        Assert.Throws(Of Exception)(Function() New MatrixVison_CAM(ordner).Connect())
        ' Pointing the variable at a missing picture makes the already built camera fail with the
        ' connect message.
        Environment.SetEnvironmentVariable("DEVICELIB_KAMERA_BILD", Path.Combine(ordner, "fehlt.png"))
        Assert.Equal("Konnte Kamera nicht verbinden", Assert.Throws(Of Exception)(Function() cam.Connect()).Message)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Directory.Delete(ordner, True)
    End Sub
End Class
