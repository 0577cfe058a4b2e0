''' <summary>
''' Drives a power supply over GPIB through a cls_gpib built from the config elements after the
''' first, mapping the shared interface onto short text commands. Config element 0 is only read by
''' isType, and the constructor turns any cls_gpib setup failure into one configuration error.
''' Callers pass zero-based channels, which are shifted by one into the C, V, MC and MV commands.
''' The output switch EX carries no channel and acts on the device as a whole.
''' </summary>
Public Class Toellner_8842
#Region "FeatureDeklaration"
    Inherits cls_Netzteil
#End Region

#Region "Konstructoren"
    Public Shared Function isType(config() As String) As Boolean
        If config(0).ToLower().Equals("toellner8842") Then Return True
        Return False
    End Function
    Public Sub New(config() As String)

        Try
            gpib = New cls_gpib(config.Skip(1).ToArray())
        Catch ex As Exception
            Throw New Exception("Ungültige Konfiguration für das Gerät ""Töllner 8842"".")
        End Try
    End Sub
#End Region

#Region "Variablen"
    Private gpib As cls_gpib = Nothing
#End Region

#Region "GeräteMethoden"
    Public Overrides Sub Connect()
        gpib.Connect()
    End Sub
    Public Overrides Sub Disconnect()
        ExceptOnNotConnected()
        gpib.Disconnect()
    End Sub
    Public Overrides Function isAktiv() As Boolean
        ExceptOnNotConnected()

        Try
            GetError()
        Catch ex As Exception
            Return False
        End Try
        Return True
    End Function
    ''' <summary>
    ''' Sends a reset, clears status, then resets again, in that order. Each Send throws on a failed
    ''' write, which stops the rest of the sequence.
    ''' </summary>
    Public Overrides Sub Reset()
        ExceptOnNotConnected()
        gpib.Send("*RST")
        gpib.Send("*CLS")
        gpib.Send("*RST")
    End Sub
#End Region

#Region "Überprüfungen"
    Private Sub ExceptOnNotConnected()
        If Not gpib.isConnected() Then
            Throw New Exception((New StackTrace).GetFrame(1).GetMethod().Name & " - Netzteil ist nicht verbunden")
        End If
    End Sub
#End Region

#Region "Netzteil Methoden"
    Public Overrides Function GetError() As String
        ExceptOnNotConnected()
        Return gpib.SendReceive("ERR?")
    End Function
    Public Overrides Function getStrom(Optional Channel As Integer = 0) As Double
        Channel += 1
        ' The & operator formats the shifted channel as an integer, so Channel 0 queries "C1?".
        ' getStromGemessen uses the same pattern with an M prefix.
        Return gpib.SendReceiveDouble("C" & Channel & "?")
    End Function
    Public Overrides Function getStromGemessen(Optional Channel As Integer = 0) As Double
        Channel += 1
        Return gpib.SendReceiveDouble("MC" & Channel & "?")
    End Function
    Public Overrides Function getSpannung(Optional Channel As Integer = 0) As Double
        Channel += 1
        Return gpib.SendReceiveDouble("V" & Channel & "?")
    End Function
    Public Overrides Function getSpannungGemessen(Optional Channel As Integer = 0) As Double
        Channel += 1
        Return gpib.SendReceiveDouble("MV" & Channel & "?")
    End Function
    Public Overrides Function Identifikation() As String
        Return gpib.SendReceive("*IDN?")
    End Function
    Public Overrides Sub PowerOff(Optional Channel As Integer = 0)
        gpib.Send("EX 0")
    End Sub
    Public Overrides Sub PowerOn(Optional Channel As Integer = 0)
        gpib.Send("EX 1")
    End Sub
    Public Overrides Sub setStrom(strom As Double, Optional Channel As Integer = 0)
        ' Convert.ToString follows the current culture, but cls_gpib.Send swaps commas for points,
        ' so 2.5 under a German culture goes out as "C1 2.5".
        gpib.Send("C" + Convert.ToString(Channel + 1) + " " + Convert.ToString(strom))
    End Sub
    Public Overrides Sub setSpannung(volt As Double, Optional Channel As Integer = 0)
        gpib.Send("V" + Convert.ToString(Channel + 1) + " " + Convert.ToString(volt))
    End Sub
#End Region
End Class
