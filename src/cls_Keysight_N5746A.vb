''' <summary>
''' Drives a single-output power supply over a cls_ScpiTcp connection with SCPI commands that end in
''' a line feed. No command carries a channel, so every Channel argument addresses the same output.
''' Values are written with the en-US culture, so they always use a decimal point, and replies to
''' queries are parsed by con.SendReceiveDouble.
''' </summary>
Public Class cls_Keysight_N5746A
#Region "FeatureDeklaration"
    Inherits cls_Netzteil
#End Region

#Region "Konstructoren"
    Public Shared Function isType(config() As String) As Boolean
        If config(0).ToLower().Equals("keysightn5746a") Then Return True
        Return False
    End Function
    Public Sub New(config() As String)
        ' Everything after config element 0 is handed unchanged to cls_ScpiTcp.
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
    ''' Treats a successful error-queue query as proof that the device answers. A missing connection
    ''' throws before the probe instead of returning False.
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
    Public Overrides Function GetError() As String
        ExceptOnNotConnected()
        Return con.SendReceive(":SYST:ERR?" + vbLf)
    End Function
    Public Overrides Function getStrom(Optional Channel As Integer = 0) As Double
        ExceptOnNotConnected()
        ' CURR? reads back the programmed current, while getStromGemessen sends MEAS:CURR? to
        ' measure the output. The voltage pair follows the same split.
        Return con.SendReceiveDouble("CURR?" + vbLf)
    End Function
    Public Overrides Function getStromGemessen(Optional Channel As Integer = 0) As Double
        ExceptOnNotConnected()
        Return con.SendReceiveDouble("MEAS:CURR?" + vbLf)
    End Function
    Public Overrides Function getSpannung(Optional Channel As Integer = 0) As Double
        ExceptOnNotConnected()
        Return con.SendReceiveDouble("VOLT?" + vbLf)
    End Function
    Public Overrides Function getSpannungGemessen(Optional Channel As Integer = 0) As Double
        ExceptOnNotConnected()
        Return con.SendReceiveDouble("MEAS:VOLT?" + vbLf)
    End Function
    Public Overrides Function Identifikation() As String
        ExceptOnNotConnected()
        Return con.SendReceive("*IDN?" + vbLf)
    End Function
    Public Overrides Sub PowerOff(Optional Channel As Integer = 0)
        ' OUTP OFF and OUTP ON switch the single output, and no reply is read.
        con.Send("OUTP OFF" + vbLf)
    End Sub
    Public Overrides Sub PowerOn(Optional Channel As Integer = 0)
        con.Send("OUTP ON" + vbLf)
    End Sub
    Public Overrides Sub Reset()
        ExceptOnNotConnected()
        con.Send("*RST" + vbLf)
    End Sub
    Public Overrides Sub setStrom(strom As Double, Optional Channel As Integer = 0)
        ExceptOnNotConnected()
        ' For example, setStrom(1.5) sends "CURR 1.5" plus a line feed under any current culture.
        con.Send("CURR " & Convert.ToString(strom, New Globalization.CultureInfo("en-US")) & vbLf)
    End Sub
    Public Overrides Sub setSpannung(volt As Double, Optional Channel As Integer = 0)
        ExceptOnNotConnected()
        con.Send("VOLT " & Convert.ToString(volt, New Globalization.CultureInfo("en-US")) & vbLf)
    End Sub
#End Region
End Class
