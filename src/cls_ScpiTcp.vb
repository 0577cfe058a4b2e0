' Exchanges text commands with a remote endpoint over TCP. The constructor parses an IP address
' and port from a string array, Connect opens the socket with a bounded wait, and Send or the
' SendReceive variants exchange text afterwards. The socket, reader and writer are shared state:
' they are Nothing before Connect and after Disconnect, and Send, SendReceive and Disconnect
' dereference them, so each needs a prior successful Connect. Each reply is read as one line.
Imports System.Globalization
Imports System.IO
Imports System.Net
Imports System.Net.Sockets

Public Class cls_ScpiTcp

    Private timeout_connect_ms As Integer
    Private timeout_send_ms As Integer
    Private timeout_receive_ms As Integer
    Private sock As TcpClient
    Private reader As StreamReader
    Private writer As StreamWriter
    Private ip As IPAddress
    Private port As Integer

    Public Sub New(ByVal config As String())

        ' Standard-Timeouts
        Me.timeout_connect_ms = 1000
        Me.timeout_send_ms = 1000
        Me.timeout_receive_ms = 1000

        ' Socket, Reader und Writer initialisieren
        Me.sock = Nothing
        Me.reader = Nothing
        Me.writer = Nothing

        ' IP-Adresse konvertieren
        Try
            ' config(0) must be an address literal, because IPAddress.Parse performs no name
            ' lookup.
            Me.ip = IPAddress.Parse(config(0))
        Catch ex As Exception
            Throw New Exception("Ungültige IP-Adresse: " & config(0))
        End Try

        ' TCP-Port konvertieren
        Me.port = Convert.ToInt32(config(1))
        If Me.port < 0 Or Me.port > 65535 Then
            Throw New Exception("Der TCP-Port muss eine ganze Zahl im Bereich 0 und 0xFFFF sein. Ist: " & config(1))
        End If

    End Sub

    Public Sub Connect()

        If Me.sock IsNot Nothing Then
            Throw New Exception("Das Socket ist bereits verbunden.")
        End If

        ' Verbindung aufbauen
        Me.sock = New TcpClient()
        Me.sock.SendTimeout = Me.timeout_send_ms
        Me.sock.ReceiveTimeout = Me.timeout_receive_ms
        ' BeginConnect combined with WaitOne bounds the wait to timeout_connect_ms, which the
        ' blocking TcpClient.Connect call does not offer.
        Dim conn = Me.sock.BeginConnect(Me.ip, Me.port, Nothing, Nothing)

        ' Auf Verbindungsaufbau warten
        If Not conn.AsyncWaitHandle.WaitOne(Me.timeout_connect_ms, True) Then
            ' Resetting sock makes isConnected report False and lets Connect be called again.
            Me.sock = Nothing
            Throw New Exception("Konnte keine Verbindung aufbauen.")
        End If

        ' Reader und Writer initialisieren
        Try
            ' EndConnect rethrows any connection error, such as a refused connection, which the
            ' Catch turns back into the disconnected state.
            Me.sock.EndConnect(conn)
            Me.reader = New StreamReader(Me.sock.GetStream())
            Me.writer = New StreamWriter(Me.sock.GetStream())
        Catch ex As Exception
            Me.sock = Nothing
            Me.reader = Nothing
            Me.writer = Nothing
            Throw ex
        End Try

    End Sub

    Public Sub Disconnect()

        ' Reader und Writer deinitialisieren
        Me.reader = Nothing
        Me.writer = Nothing

        ' Verbindung trennen
        Me.sock.Close()
        Me.sock = Nothing

    End Sub

    Public Function isConnected() As Boolean

        ' This only checks that a socket object exists; it does not probe the link.
        If Not Me.sock Is Nothing Then
            Return True
        Else
            Return False
        End If

    End Function

    Public Sub Send(ByVal cmd As String)

        ' No line terminator is added, so cmd must carry any terminator the peer expects; Flush
        ' pushes the text out at once.
        Me.writer.Write(cmd)
        Me.writer.Flush()

    End Sub

    Public Function SendReceive(ByVal cmd As String) As String

        Me.Send(cmd)
        ' ReadLine waits for a line ending, and a stalled peer trips the socket's ReceiveTimeout.
        Return Me.reader.ReadLine()

    End Function
    ''' <summary>
    ''' Keeps only the ASCII digits of value, in order, so "-1.5E3" becomes "153" because signs,
    ''' points and exponents are dropped.
    ''' </summary>
    Private Function Finde_value(ByVal value As String) As String
        Dim i As Integer
        Dim help As String
        help = ""
        For i = 0 To value.Length - 1
            If value(i) = "1" Or value(i) = "2" Or value(i) = "3" Or value(i) = "4" Or value(i) = "5" Or value(i) = "6" Or value(i) = "7" Or value(i) = "8" Or value(i) = "9" Or value(i) = "0" Then

                help = help & value(i)
            End If


        Next
        Return help
    End Function

    Public Function SendReceiveDouble(ByVal cmd As String) As Double

        Dim cultureUS As New CultureInfo("en-US")
        Dim wert As String
        wert = Me.SendReceive(cmd).Replace(" ", "").Replace("V1", "").Replace("A", "")

        Return Convert.ToDouble(wert, cultureUS)

    End Function

End Class
