''' <summary>
''' Base type for the power supply classes. It declares setpoint, read-back and output switching per
''' zero-based channel, connection members shared through cls_Geraet, and a factory that picks the
''' concrete class from the config.
''' </summary>
Public MustInherit Class cls_Netzteil
#Region "Featuredeklaration"
    Implements cls_Geraet

    Public MustOverride Sub Connect() Implements cls_Geraet.Connect
    Public MustOverride Sub Disconnect() Implements cls_Geraet.Disconnect
    Public MustOverride Function isAktiv() As Boolean Implements cls_Geraet.isAktiv
    Public MustOverride Sub Reset()
    Public MustOverride Function Identifikation() As String
    Public MustOverride Function GetError() As String
    Public MustOverride Sub PowerOn(Optional Channel As Integer = 0)
    Public MustOverride Sub PowerOff(Optional Channel As Integer = 0)
    Public MustOverride Sub setStrom(strom As Double, Optional Channel As Integer = 0)
    Public MustOverride Sub setSpannung(spannung As Double, Optional Channel As Integer = 0)
    Public MustOverride Function getStrom(Optional Channel As Integer = 0) As Double
    Public MustOverride Function getSpannung(Optional Channel As Integer = 0) As Double
    Public MustOverride Function getStromGemessen(Optional Channel As Integer = 0) As Double
    Public MustOverride Function getSpannungGemessen(Optional Channel As Integer = 0) As Double
#End Region

#Region "Factory"
    ''' <summary>
    ''' Each isType compares config(0) without regard to case, so "TTIPL303" selects cls_TTI_PL303.
    ''' The whole array is passed on, and each constructor skips element 0 itself. An unknown name
    ''' throws ArgumentException, and an empty array already fails in the first isType.
    ''' </summary>
    Public Shared Function Create(config() As String) As cls_Netzteil
        If Toellner_8842.isType(config) Then Return New Toellner_8842(config)
        If cls_Keysight_N5746A.isType(config) Then Return New cls_Keysight_N5746A(config)
        If cls_TTI_PL303.isType(config) Then Return New cls_TTI_PL303(config)
        Throw New ArgumentException("Unbekannter Netzteiltyp - " & config(0))
    End Function
#End Region

End Class
