' Stand-in for the MatrixVision camera: no camera can be had here. Its frames are the picture file
' that the environment setting DEVICELIB_KAMERA_BILD names, delivered as 24-bit pixels (B, G, R a
' pixel, rows packed without padding); it keeps the exposure it is set to.
Imports System.Drawing
Imports System.Drawing.Imaging

Public Class MvKamera
    Public Property Belichtung As Integer
    Private offen As Boolean

    ''' <summary>
    ''' Opens the camera (there is one, whatever the number); False when the picture setting names
    ''' no file.
    ''' </summary>
    Public Function Oeffnen(ByVal nummer As Integer) As Boolean
        offen = System.IO.File.Exists(Environment.GetEnvironmentVariable("DEVICELIB_KAMERA_BILD"))
        Return offen
    End Function

    Public Sub Schliessen()
        offen = False
    End Sub

    ''' <summary>
    ''' One frame; an empty array when the camera is not open.
    ''' </summary>
    Public Function Bild(ByRef breite As Integer, ByRef hoehe As Integer) As Byte()
        If Not offen Then Return New Byte() {}
        Using bmp As New Bitmap(Environment.GetEnvironmentVariable("DEVICELIB_KAMERA_BILD"))
            breite = bmp.Width
            hoehe = bmp.Height
            Dim pixel(breite * hoehe * 3 - 1) As Byte
            Dim daten As BitmapData = bmp.LockBits(New Rectangle(0, 0, breite, hoehe), ImageLockMode.ReadOnly, PixelFormat.Format24bppRgb)
            For y As Integer = 0 To hoehe - 1
                Runtime.InteropServices.Marshal.Copy(daten.Scan0 + y * daten.Stride, pixel, y * breite * 3, breite * 3)
            Next
            bmp.UnlockBits(daten)
            Return pixel
        End Using
    End Function
End Class
