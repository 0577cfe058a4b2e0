' Stand-in for the ADLINK GPIB driver's declarations (DeviceLib.adgpib.GPIB). No board can be had
' here: the device at primary address N is reached over TCP at 127.0.0.1, port
' DEVICELIB_GPIB_PORTBASIS + N. A message is one line ended by a line feed (standing in for EOI).
' As on the bus, a device talks only when addressed to: a read sends the request line "++read eoi",
' the device answers it with the reply to its last command, and a new command discards an unread reply.
Imports System.Net.Sockets

Namespace adgpib

    ''' <summary>
    ''' Only the members that cls_gpib calls. ibsta carries ERR (&amp;H8000) after a failing call.
    ''' </summary>
    Public Class GPIB

        Public Const ERR As Integer = &H8000
        Public Shared ibsta As Integer
        Private Shared geraete As New Dictionary(Of Integer, NetworkStream)
        Private Shared naechstes As Integer = 0

#Region "Aufrufe"
        Public Shared Function ildev(ByVal board As Integer, ByVal pad As Integer, ByVal sad As Integer, ByVal tmo As Integer, ByVal eot As Integer, ByVal eos As Integer) As Integer
            Dim ud As Integer = -1
            Ausfuehren(Sub()
                           Dim sock As New TcpClient()
                           sock.Connect("127.0.0.1", Integer.Parse(Environment.GetEnvironmentVariable("DEVICELIB_GPIB_PORTBASIS")) + pad)
                           Dim strom As NetworkStream = sock.GetStream()
                           strom.ReadTimeout = 3000
                           strom.WriteTimeout = 3000
                           naechstes += 1
                           ud = naechstes
                           geraete(ud) = strom
                       End Sub)
            Return ud
        End Function

        ''' <summary>
        ''' Taking a device offline closes its connection and frees the handle.
        ''' </summary>
        Public Shared Function ilonl(ByVal ud As Integer, ByVal v As Integer) As Integer
            Return Ausfuehren(Sub()
                                  geraete(ud).Close()
                                  geraete.Remove(ud)
                              End Sub)
        End Function

        ''' <summary>
        ''' Device clear: nothing waits on the connection, as a device answers only a read request.
        ''' </summary>
        Public Shared Function ilclr(ByVal ud As Integer) As Integer
            Return Ausfuehren(Sub() geraete(ud).Flush())
        End Function

        Public Shared Function ilwrt(ByVal ud As Integer, ByVal buf As String, ByVal cnt As Integer) As Integer
            Return Ausfuehren(Sub() Schreiben(geraete(ud), Left(buf, cnt)))
        End Function

        ''' <summary>
        ''' Asks the device for its reply and writes it into the caller's buffer, as the driver writes
        ''' into the string it is handed: at most cnt characters, the rest of the buffer stays as it was.
        ''' </summary>
        Public Shared Function ilrd(ByVal ud As Integer, ByRef buf As String, ByVal cnt As Integer) As Integer
            Dim gelesen As String = Nothing
            Ausfuehren(Sub()
                           Schreiben(geraete(ud), "++read eoi")
                           Dim zeile As New System.Text.StringBuilder
                           Dim b As Integer = geraete(ud).ReadByte()
                           While b <> 10
                               If b < 0 Then Throw New Exception("Verbindung geschlossen")
                               zeile.Append(ChrW(b))
                               b = geraete(ud).ReadByte()
                           End While
                           gelesen = Left(zeile.ToString(), cnt)
                       End Sub)
            If gelesen IsNot Nothing Then buf = gelesen & Mid(buf, gelesen.Length + 1)
            Return ibsta
        End Function
#End Region

#Region "Hilfen"
        Private Shared Function Ausfuehren(ByVal aufruf As Action) As Integer
            Try
                aufruf()
                ibsta = 0
            Catch ex As Exception
                ibsta = ERR
            End Try
            Return ibsta
        End Function

        Private Shared Sub Schreiben(ByVal strom As NetworkStream, ByVal zeile As String)
            Dim daten As Byte() = System.Text.Encoding.ASCII.GetBytes(zeile & vbLf)
            strom.Write(daten, 0, daten.Length)
        End Sub
#End Region

    End Class

End Namespace
