''' <summary>
''' Drives a multimeter over a cls_ScpiTcp connection with one SCPI measure query per reading, each
''' ending in a line feed. The range argument becomes an optional parameter of that query: 0 leaves
''' it off, and any other value is appended with a decimal point. Connect must run first, because
''' the reading, error and reset methods check the connection and throw an error that names the
''' calling method.
''' </summary>
Public Class cls_Keysight34461A
#Region "FeatureDeklaration"
    Inherits cls_Multimeter
#End Region

#Region "Konstructoren"
    Public Shared Function isType(config() As String) As Boolean
        If config(0).ToLower().Equals("keysight34461a") Then Return True
        Return False
    End Function
    Public Sub New(config() As String)
        con = New cls_ScpiTcp(config.Skip(1).ToArray())
    End Sub
#End Region

#Region "Variablen"
    Private con As cls_ScpiTcp = Nothing
    Private config As String
#End Region

#Region "GeräteMethoden"
    Public Overrides Sub Connect()
        con.Connect()
    End Sub
    Public Overrides Sub Disconnect()
        con.Disconnect()
    End Sub
    Public Overrides Function isAktiv() As Boolean
        Try
            ' Returns False on any exception from the identification exchange and True otherwise;
            ' the reply text is not inspected.
            con.SendReceive("*IDN?" + vbLf)
        Catch ex As Exception
            Return False
        End Try
        Return True
    End Function
    Public Overrides Function GetError() As String
        ExceptOnNotConnected()
        ' Returns the next error queue entry as unparsed text.
        Return con.SendReceive(":SYST:ERR?" + vbLf)
    End Function
    Public Overrides Sub Reset()
        ExceptOnNotConnected()
        con.Send("*RST" + vbLf)
    End Sub
#End Region

#Region "Überprüfung"
    Private Sub ExceptOnNotConnected()
        If Not con.isConnected() Then
            Throw New Exception((New StackTrace).GetFrame(1).GetMethod().Name & " - Multimeter ist nicht verbunden")
        End If
    End Sub
#End Region

#Region "Multimeter Methoden"
    Public Overrides Function getSpannungAC(range As Double) As Double
        ExceptOnNotConnected()
        Dim prefix As String = ":MEAS:VOLT:AC?"
        If Not range = Nothing Then
            ' Range 10 gives ":MEAS:VOLT:AC? 10", and 0.1 gives "... 0.1" under any current
            ' culture. The line feed is added after the optional range, so it always ends the
            ' command.
            prefix += " " & Convert.ToString(range, New Globalization.CultureInfo("en-US"))
        End If
        prefix += vbLf
        Return con.SendReceiveDouble(prefix)
    End Function
    Public Overrides Function getSpannungDC(range As Double) As Double
        ExceptOnNotConnected()
        Dim prefix As String = ":MEAS:VOLT:DC?"
        If Not range = Nothing Then
            prefix += " " & Convert.ToString(range, New Globalization.CultureInfo("en-US"))
        End If
        prefix += vbLf
        Return con.SendReceiveDouble(prefix)
    End Function
    Public Overrides Function getStromAC(range As Double) As Double
        ExceptOnNotConnected()
        Dim prefix As String = ":MEAS:CURR:AC?"
        If Not range = Nothing Then
            prefix += " " & Convert.ToString(range, New Globalization.CultureInfo("en-US"))
        End If
        prefix += vbLf
        Return con.SendReceiveDouble(prefix)
    End Function
    Public Overrides Function getStromDC(range As Double) As Double
        ExceptOnNotConnected()
        Dim prefix As String = ":MEAS:CURR:DC?"
        If Not range = Nothing Then
            prefix += " " & Convert.ToString(range, New Globalization.CultureInfo("en-US"))
        End If
        prefix += vbLf
        Return con.SendReceiveDouble(prefix)
    End Function
    Public Overrides Function getWiderstand(range As Double) As Double
        ExceptOnNotConnected()
        ' Unlike the other readings, no range parameter is appended here, so every range value
        ' produces the same command.
        Return con.SendReceiveDouble(":MEAS:RES?" + vbLf)
    End Function
#End Region
End Class
