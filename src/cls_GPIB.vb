' Wraps one GPIB instrument for the device classes and chooses between two driver call sets by a
' card kind taken from the config. Element 0 is the board, element 1 the address, and an optional
' element 2 the card kind. Kind 0 or absent uses the il* calls on a device handle, and kind 1 uses
' boardselect, IEsend and IEenter addressed by adresse. Connect sets the connected flag, Send and
' SendReceive talk over whichever path matches, and Disconnect clears the flag.
Imports DeviceLib.adgpib

Public Class cls_gpib

#Region "Konstructoren"
    Public Sub New(config() As String)
        ' The strings convert implicitly to Short here, so a missing or non-numeric element
        ' throws; the device constructors catch that.
        karte = config(0)
        adresse = config(1)
        Karten_Art = Nothing
        If config.Length = 3 Then Karten_Art = config(2)

    End Sub
#End Region

#Region "Variablen"
    Private connected As Boolean = Nothing
    Private geraet As Short
    Private karte, adresse As Short
    Private Karten_Art As Short
#End Region

#Region "Verbindung"
    Public Sub Connect()
        If connected Then Throw New Exception((New StackTrace).GetFrame(1).GetMethod().Name & "Das Gerät ist bereits verbunden.")
        ' Karten_Art is a Short, so Nothing compares equal to 0. A config without a third element
        ' and one with "0" both take this path.
        If Karten_Art = Nothing Then
            geraet = GPIB.ildev(karte, adresse, 0, 13, 1, &H0)
            ' After each driver call, the status bit &H8000S in ibsta is tested. When it is set,
            ' ilonl(geraet, 0) is called and the handle is cleared before the exception is thrown.
            If (GPIB.ibsta And &H8000S) Then
                GPIB.ilonl(geraet, 0)
                geraet = Nothing
                Throw New Exception((New StackTrace).GetFrame(1).GetMethod().Name & "Fehler beim Initialisieren des GPIB für Karte """ + karte.ToString() + """ mit Adresse """ + adresse.ToString() + """.")
            End If

            GPIB.ilclr(geraet)
            If (GPIB.ibsta And &H8000S) Then
                GPIB.ilonl(geraet, 0)
                geraet = Nothing
                Throw New Exception((New StackTrace).GetFrame(1).GetMethod().Name & "Fehler beim Zurücksetzen des GPIB")
            End If
            connected = True
        End If
        If Karten_Art = 1 Then
            boardselect(karte)
            If GpibBoardPresent() <> 0 Then
                initialize(karte, &H0)
            Else
                Throw New Exception((New StackTrace).GetFrame(1).GetMethod().Name & "Fehler beim Initialisieren des GPIB für Karte """ + karte.ToString() + """ mit Adresse """ + adresse.ToString() + """.")
            End If
            connected = True
        End If
        connected = True
    End Sub
    Public Sub Disconnect()
        If Not connected Then Throw New Exception((New StackTrace).GetFrame(1).GetMethod().Name & "Das Gerät ist nicht verbunden.")
        ' The flag is cleared before the driver call, so a failed offline call still leaves the
        ' instance marked as disconnected.
        connected = False
        If Karten_Art = Nothing Then
            GPIB.ilonl(geraet, 0)
            geraet = Nothing
            If (GPIB.ibsta And &H8000S) Then Throw New Exception((New StackTrace).GetFrame(1).GetMethod().Name & "Fehler beim Disconnect des Geräts.")
        End If

    End Sub
    Public Function isConnected() As Boolean
        Return connected
    End Function
    Private Sub ExceptOnNotConnected()
        If Not connected Then
            Throw New Exception((New StackTrace).GetFrame(1).GetMethod().Name & " - Gerät ist nicht verbunden")
        End If
    End Sub
#End Region

#Region "Kommunikation"
    Public Sub Send(command As String)
        If Karten_Art = Nothing Then
            ' Replacing a comma with a point keeps the length, so Len(command) still matches the
            ' text written; "V1 1,5" goes out as "V1 1.5" with length 6.
            GPIB.ilwrt(geraet, command.Replace(",", "."), Len(command))

            If (GPIB.ibsta And &H8000S) Then Throw New Exception((New StackTrace).GetFrame(1).GetMethod().Name & "Fehler beim Senden des Befehls - " + command)
        End If
        Dim ret As Integer
        If Karten_Art = 1 Then
            IEsend(adresse, command.Replace(",", "."), Len(command), ret)
            If ret Then Throw New Exception((New StackTrace).GetFrame(1).GetMethod().Name & "Fehler beim Senden des Befehls - " + command)

        End If

    End Sub
    Public Sub Reset()
        ExceptOnNotConnected()
        Send("*RST")
        Send("*CLS")
        Send("*RST")
    End Sub
    Public Function SendReceive(command As String) As String
        Send(command)

        Dim antwort As String = Nothing


        ' The reply is read into a 100-character buffer of spaces, which is returned without
        ' trimming. For a card kind other than 0 or 1, nothing is read and Nothing is returned.
        Dim rd As String = Space(100)
        If Karten_Art = Nothing Then
            GPIB.ilrd(geraet, rd, Len(rd))

            If (GPIB.ibsta And &H8000S) Then Throw New Exception((New StackTrace).GetFrame(1).GetMethod().Name & "Fehler beim Empfangen der Antwort des Befehls - " + command)
            antwort = rd
        Else
            If Karten_Art = 1 Then
                Dim readin As Integer
                Dim status As Integer
                IEenter(rd, 100, readin, adresse, status)

                ' A non-zero status counts as a read failure.
                If status Then Throw New Exception((New StackTrace).GetFrame(1).GetMethod().Name & "Fehler beim Empfangen der Antwort des Befehls - " + command)
                antwort = rd
            End If

        End If
        Return antwort
    End Function
    Public Function SendReceiveDouble(command As String) As String
        Return Convert.ToDouble(SendReceive(command), New Globalization.CultureInfo("en-US"))
    End Function
#End Region

#Region "Multimeter??"
    Public Function GetError() As String
        ExceptOnNotConnected()
        Return SendReceive("ERR?")
    End Function
    Public Function GetVersion() As String
        Return "Version GPIB: V1.4"
    End Function
#End Region

End Class
