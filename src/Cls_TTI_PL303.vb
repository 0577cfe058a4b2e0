''' <summary>
''' Drives a multi-output power supply through a cls_ScpiTcp connection built from the config
''' elements after the first, sending text commands that end in a line feed. Connect must run first,
''' because every other member except Disconnect checks the connection and throws an error that
''' names the calling method. Callers pass zero-based channels, and each is shifted by one before it
''' goes into the command, so Channel 0 becomes "V1?".
''' </summary>
Public Class cls_TTI_PL303
#Region "FeatureDeklaration"
    Inherits cls_Netzteil
#End Region

#Region "Konstructoren"
    ''' <summary>
    ''' Compares config(0) with "ttipl303" without regard to case; cls_Netzteil.Create uses this
    ''' result to choose the class.
    ''' </summary>
    Public Shared Function isType(config() As String) As Boolean
        If config(0).ToLower().Equals("ttipl303") Then Return True
        Return False
    End Function
    Public Sub New(config() As String)
        con = New cls_ScpiTcp(config.Skip(1).ToArray())
    End Sub
#End Region

#Region "Variablen"
    Private con As cls_ScpiTcp = Nothing
#End Region

#Region "GeräteMethoden"
    Public Overrides Sub Connect()
        con.Connect()
    End Sub
    Public Overrides Sub Disconnect()
        con.Disconnect()
    End Sub
    ''' <summary>
    ''' Uses the error query as a probe, and any exception during that exchange returns False. A
    ''' missing connection is thrown by the check before the probe instead of being reported as
    ''' False.
    ''' </summary>
    Public Overrides Function isAktiv() As Boolean
        ExceptOnNotConnected()

        Try
            GetError()
        Catch ex As Exception
            Return False
        End Try
        Return True
    End Function
#End Region

#Region "Überprüfungen"
    Private Sub ExceptOnNotConnected()
        If Not con.isConnected() Then
            Throw New Exception((New StackTrace).GetFrame(1).GetMethod().Name & " - Netzteil ist nicht verbunden.")
        End If
    End Sub
#End Region

#Region "Netzteil Methoden"
    Public Overrides Function getStrom(Optional Channel As Integer = 0) As Double
        Channel += 1
        ExceptOnNotConnected()
        ' The reply is parsed by SendReceiveDouble. getStromGemessen differs only by the O after
        ' the channel, so Channel 1 sends "I2?" here and "I2O?" there.
        Return con.SendReceiveDouble("I" + Channel.ToString() + "?" + vbLf)
    End Function
    Public Overrides Function getStromGemessen(Optional Channel As Integer = 0) As Double
        Channel += 1
        ExceptOnNotConnected()
        Return con.SendReceiveDouble("I" + Channel.ToString() + "O?" + vbLf)
    End Function
    Public Overrides Function GetError() As String
        ExceptOnNotConnected()
        Return con.SendReceive("ERR?" + vbLf)
    End Function
    Public Overrides Function getSpannung(Optional Channel As Integer = 0) As Double
        Channel += 1
        ExceptOnNotConnected()
        Return con.SendReceiveDouble("V" + Channel.ToString() + "?" + vbLf)
    End Function
    Public Overrides Function getSpannungGemessen(Optional Channel As Integer = 0) As Double
        Channel += 1
        ExceptOnNotConnected()
        Return con.SendReceiveDouble("V" + Channel.ToString() + "O?" + vbLf)
    End Function
    Public Overrides Function Identifikation() As String
        ExceptOnNotConnected()
        Return con.SendReceive("*IDN?" + vbLf)
    End Function
    Public Overrides Sub PowerOff(Optional Channel As Integer = 0)
        Channel += 1
        ExceptOnNotConnected()
        ' Output switching writes 0 or 1 after the shifted channel, so PowerOff(1) sends "OP2 0"
        ' with a line feed, and no reply is read.
        con.Send("OP" + Channel.ToString() + " 0" + vbLf)
    End Sub
    Public Overrides Sub PowerOn(Optional Channel As Integer = 0)
        Channel += 1
        ExceptOnNotConnected()
        con.Send("OP" + Channel.ToString() + " 1" + vbLf)
    End Sub
    Public Overrides Sub Reset()
        ExceptOnNotConnected()
        con.Send("*RST" + vbLf)
    End Sub
    Public Overrides Sub setStrom(strom As Double, Optional Channel As Integer = 0)
        Channel += 1
        ExceptOnNotConnected()
        ' ToString follows the current culture, so a decimal comma is swapped for a point: 1.5
        ' under a German culture gives "1,5" and is sent as "I1 1.5".
        con.Send("I" + Channel.ToString() + " " + strom.ToString().Replace(",", ".") + vbLf)
    End Sub
    Public Overrides Sub setSpannung(volt As Double, Optional Channel As Integer = 0)
        Channel += 1
        ExceptOnNotConnected()
        con.Send("V" + Channel.ToString() + " " + volt.ToString().Replace(",", ".") + vbLf)
    End Sub
#End Region
End Class
