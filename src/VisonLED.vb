Imports System.Drawing
Imports System.Drawing.Imaging
Imports System.IO

''' <summary>
''' LED check with the MatrixVision camera. Frames are 24-bit pixels (B, G, R a pixel, rows packed).
''' The point list has one point a line, "x;y;farbe;name", a point's number being its zero-based
''' line index; the exposure follows as the last line, "Belichtung;min;max;inc". File names are used
''' as given; configpfad is the folder that the images are saved in.
''' </summary>
Public Class VisonLED

#Region "Variablen"
    Private Shared ReadOnly Farben As String() = {"Rot", "Grün", "Gelb", "kein Licht", "nur Licht"}
    ''' <summary>
    ''' A colour channel counts as lit from this value on.
    ''' </summary>
    Private Const SCHWELLE As Integer = 128
    Private Const KREIS_RADIUS As Integer = 10

    Public height As Integer
    Public width As Integer
    ''' <summary>
    ''' Exposure of the point list: minimum, maximum and increment.
    ''' </summary>
    Public expose As New Tuple(Of Integer, Integer, Double)(0, 0, 0)

    Private configpfad As String
    Private protokoll As Boolean
    Private kamera As MvKamera
    Private kamera_nr As Integer
    Private bilder As New List(Of Byte())
    Private punkte As New List(Of String())
#End Region

#Region "Konstructoren"
    ''' <summary>
    ''' protokoll True writes each step to the console.
    ''' </summary>
    Public Sub New(ByVal configpfad As String, ByVal protokoll As Boolean)
        Me.configpfad = configpfad
        Me.protokoll = protokoll
    End Sub
#End Region

#Region "Kamera"
    ''' <summary>
    ''' Opens camera kamera_nr and, with liste_laden, loads the point list. True means failure.
    ''' </summary>
    Public Function connect_device(ByVal kamera_nr As Integer, ByVal liste As String, ByVal liste_laden As Boolean) As Boolean
        Me.kamera_nr = kamera_nr
        kamera = New MvKamera
        If Not kamera.Oeffnen(kamera_nr) Then Return True
        Try
            If liste_laden Then lade_config_list(liste)
        Catch ex As Exception
            Melde("Punktliste nicht geladen: " & ex.Message)
            Return True
        End Try
        Melde("Kamera " & kamera_nr & " verbunden")
        Return False
    End Function

    Public Sub disconnect()
        kamera.Schliessen()
    End Sub

    ''' <summary>
    ''' Takes one frame, keeps it as the current image and returns its pixel bytes.
    ''' </summary>
    Public Function get_singel_image() As Byte()
        Dim pixel As Byte() = kamera.Bild(width, height)
        If pixel.Length > 0 Then bilder.Add(pixel)
        Melde("Bild " & bild_count & " aufgenommen, Belichtung " & kamera.Belichtung)
        Return pixel
    End Function

    ''' <summary>
    ''' Index of the last image taken, -1 before the first.
    ''' </summary>
    Public ReadOnly Property bild_count As Integer
        Get
            Return bilder.Count - 1
        End Get
    End Property
#End Region

#Region "Bilder"
    ''' <summary>
    ''' Builds image nr and saves it as Bild_nr.png in configpfad.
    ''' </summary>
    Public Function baue_bild(ByVal nr As Integer) As Bitmap
        Dim bmp As Bitmap = Bild(nr)
        Directory.CreateDirectory(configpfad)
        bmp.Save(Path.Combine(configpfad, "Bild_" & nr & ".png"), ImageFormat.Png)
        Return bmp
    End Function

    ''' <summary>
    ''' The current image with a circle at each point, drawn in the point's colour when farbig,
    ''' else white. Nothing before the first image.
    ''' </summary>
    Public Function aktu_bild_kreise(ByVal farbig As Boolean) As Bitmap
        If bild_count < 0 Then Return Nothing
        Dim bmp As Bitmap = Bild(bild_count)
        Dim stifte As Color() = {Color.Red, Color.Lime, Color.Yellow, Color.Gray, Color.White}
        Using g As Graphics = Graphics.FromImage(bmp)
            For Each p As String() In punkte
                Dim farbe As Color = If(farbig, stifte(Math.Max(0, Array.IndexOf(Farben, p(2)))), Color.White)
                g.DrawEllipse(New Pen(farbe, 2), CInt(p(0)) - KREIS_RADIUS, CInt(p(1)) - KREIS_RADIUS, 2 * KREIS_RADIUS, 2 * KREIS_RADIUS)
            Next
        End Using
        Return bmp
    End Function

    Private Function Bild(ByVal nr As Integer) As Bitmap
        Dim bmp As New Bitmap(width, height, PixelFormat.Format24bppRgb)
        Dim daten As BitmapData = bmp.LockBits(New Rectangle(0, 0, width, height), ImageLockMode.WriteOnly, PixelFormat.Format24bppRgb)
        For y As Integer = 0 To height - 1
            Runtime.InteropServices.Marshal.Copy(bilder(nr), y * width * 3, daten.Scan0 + y * daten.Stride, width * 3)
        Next
        bmp.UnlockBits(daten)
        Return bmp
    End Function
#End Region

#Region "Punktliste"
    Public Sub lade_config_list(ByVal datei As String)
        Dim neue As New List(Of String())
        For Each zeile As String In File.ReadAllLines(datei)
            Dim felder As String() = zeile.Split(";"c)
            If felder(0) = "Belichtung" Then
                expose = New Tuple(Of Integer, Integer, Double)(CInt(felder(1)), CInt(felder(2)), Double.Parse(felder(3), Globalization.CultureInfo.InvariantCulture))
                kamera.Belichtung = expose.Item1
            ElseIf zeile <> "" Then
                neue.Add({CInt(felder(0)).ToString(), CInt(felder(1)).ToString(), felder(2), If(felder.Length > 3, felder(3), "")})
            End If
        Next
        punkte = neue
    End Sub

    ''' <summary>
    ''' Writes liste (Nothing: the loaded points) and the exposure. False when the file cannot be
    ''' written.
    ''' </summary>
    Public Function save_config_list(ByVal datei As String, ByVal exp_min As Integer, ByVal exp_max As Integer, ByVal inc As Double, ByVal liste As List(Of String())) As Boolean
        If liste Is Nothing Then liste = punkte
        Dim zeilen As List(Of String) = liste.Select(Function(p) String.Join(";", p)).ToList()
        zeilen.Add("Belichtung;" & exp_min & ";" & exp_max & ";" & inc.ToString(Globalization.CultureInfo.InvariantCulture))
        Try
            File.WriteAllLines(datei, zeilen)
        Catch ex As Exception
            Return False
        End Try
        Return True
    End Function

    ''' <summary>
    ''' A new point expects no light until its colour is set; its name is its number.
    ''' </summary>
    Public Sub new_point(ByVal x As Integer, ByVal y As Integer)
        punkte.Add({x.ToString(), y.ToString(), "kein Licht", punkte.Count.ToString()})
    End Sub
#End Region

#Region "Prüfung"
    ''' <summary>
    ''' R, G, B and colour at each point of the current image against the point's farbe. Item4 is
    ''' True when all match; the rest tell of the first point that does not match, else the last.
    ''' </summary>
    Public Function check_farbe() As Tuple(Of Integer, Integer, Integer, Boolean, String, String)
        Dim ergebnis As New Tuple(Of Integer, Integer, Integer, Boolean, String, String)(0, 0, 0, True, "", "")
        For Each p As String() In punkte
            ergebnis = Pruefe(p)
            If Not ergebnis.Item4 Then Exit For
        Next
        Return ergebnis
    End Function

    ''' <summary>
    ''' Loads the list, then up to versuch times takes an image (refresh: on every try, else only
    ''' when there is none) and checks all points; each further try raises the exposure by inc, up
    ''' to max. allways_connect opens the camera anew before each try. Returns whether all points
    ''' matched and the points that did not, e.g. "LED1: Grün statt Rot".
    ''' </summary>
    Public Function full_auto_farbe(ByVal datei As String, ByVal refresh As Boolean, ByVal allways_connect As Boolean, ByVal versuch As Integer) As Tuple(Of Boolean, String)
        lade_config_list(datei)
        Dim falsch As New List(Of String)
        For nr As Integer = 0 To Math.Max(versuch, 1) - 1
            If allways_connect Then
                kamera.Schliessen()
                kamera.Oeffnen(kamera_nr)
            End If
            kamera.Belichtung = CInt(Math.Min(expose.Item1 + nr * expose.Item3, expose.Item2))
            If refresh OrElse bild_count < 0 Then get_singel_image()
            falsch = (From p In punkte Let e = Pruefe(p) Where Not e.Item4 Select p(3) & ": " & e.Item5 & " statt " & p(2)).ToList()
            If falsch.Count = 0 Then Exit For
        Next
        Return New Tuple(Of Boolean, String)(falsch.Count = 0, String.Join(", ", falsch))
    End Function

    Private Function Pruefe(ByVal p As String()) As Tuple(Of Integer, Integer, Integer, Boolean, String, String)
        Dim pixel As Byte() = bilder(bild_count)
        Dim i As Integer = (CInt(p(1)) * width + CInt(p(0))) * 3
        Dim farbe As String = Farbe_von(pixel(i + 2), pixel(i + 1), pixel(i))
        Melde("Punkt " & p(3) & ": " & farbe & ", erwartet " & p(2))
        Return New Tuple(Of Integer, Integer, Integer, Boolean, String, String)(pixel(i + 2), pixel(i + 1), pixel(i), farbe = p(2), farbe, p(3))
    End Function

    Private Shared Function Farbe_von(ByVal r As Integer, ByVal g As Integer, ByVal b As Integer) As String
        Dim rot As Boolean = r >= SCHWELLE, gruen As Boolean = g >= SCHWELLE, blau As Boolean = b >= SCHWELLE
        If Not (rot Or gruen Or blau) Then Return "kein Licht"
        If blau Then Return "nur Licht"
        If rot And gruen Then Return "Gelb"
        Return If(rot, "Rot", "Grün")
    End Function

    Private Sub Melde(ByVal text As String)
        If protokoll Then Console.WriteLine("VisonLED: " & text)
    End Sub
#End Region

End Class
