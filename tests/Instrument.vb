Imports System.Net
Imports System.Net.Sockets
Imports System.Threading

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Plays an instrument on 127.0.0.1: reads line-ended commands, records them and answers those
''' that the test gives a reply for. A GPIB device holds its reply until the read request
''' "++read eoi"; a new command discards a reply that was not read.
''' </summary>
Public Class Instrument
    Implements IDisposable

    Public ReadOnly Antworten As New Dictionary(Of String, String)
    Private ReadOnly empfangen As New List(Of String)
    Private ReadOnly listener As TcpListener
    Private lesenAufAnfrage As Boolean

    Public Sub New(Optional ByVal port As Integer = 0)
        listener = New TcpListener(IPAddress.Loopback, port)
        listener.Server.SetSocketOption(SocketOptionLevel.Socket, SocketOptionName.ReuseAddress, True)
        listener.Start()
        Dim annehmen As New Thread(Sub()
                                       Try
                                           While True
                                               Dim client As TcpClient = listener.AcceptTcpClient()
                                               Dim verbindung As New Thread(Sub() Bedienen(client)) With {.IsBackground = True}
                                               verbindung.Start()
                                           End While
                                       Catch ex As SocketException
                                       End Try
                                   End Sub) With {.IsBackground = True}
        annehmen.Start()
    End Sub

    ''' <summary>
    ''' The instrument that the GPIB stand-ins reach at primary address adresse.
    ''' </summary>
    Public Shared Function Gpib(ByVal adresse As Integer) As Instrument
        Return New Instrument(Integer.Parse(Environment.GetEnvironmentVariable("DEVICELIB_GPIB_PORTBASIS")) + adresse) With {.lesenAufAnfrage = True}
    End Function

    Public ReadOnly Property Port As String
        Get
            Return CType(listener.LocalEndpoint, IPEndPoint).Port.ToString()
        End Get
    End Property

    ''' <summary>
    ''' The commands received so far, once at least anzahl have come (or after 3 s).
    ''' </summary>
    Public Function Befehle(ByVal anzahl As Integer) As String()
        Dim uhr As Stopwatch = Stopwatch.StartNew()
        While empfangen.Count < anzahl AndAlso uhr.ElapsedMilliseconds < 3000
            Thread.Sleep(10)
        End While
        SyncLock empfangen
            Return empfangen.ToArray()
        End SyncLock
    End Function

    Private Sub Bedienen(ByVal client As TcpClient)
        Try
            Dim reader As New IO.StreamReader(client.GetStream())
            Dim zeile As String = reader.ReadLine()
            Dim offen As String = Nothing
            While zeile IsNot Nothing
                Dim antwort As String = Nothing
                If lesenAufAnfrage AndAlso zeile = "++read eoi" Then
                    antwort = offen
                    offen = Nothing
                Else
                    SyncLock empfangen
                        empfangen.Add(zeile)
                    End SyncLock
                    Antworten.TryGetValue(zeile, antwort)
                    If lesenAufAnfrage Then
                        offen = antwort
                        antwort = Nothing
                    End If
                End If
                If antwort IsNot Nothing Then
                    Dim daten As Byte() = Text.Encoding.ASCII.GetBytes(antwort & vbLf)
                    client.GetStream().Write(daten, 0, daten.Length)
                End If
                zeile = reader.ReadLine()
            End While
        Catch ex As Exception
        Finally
            client.Close()
        End Try
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        listener.Stop()
    End Sub
End Class
