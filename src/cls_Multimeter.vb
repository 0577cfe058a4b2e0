''' <summary>
''' Base type for the multimeter classes. It declares reading methods that each take a range, plus a
''' factory that maps a config array to a concrete class. Concrete classes also satisfy cls_Geraet
''' through Connect, Disconnect and isAktiv.
''' </summary>
Public MustInherit Class cls_Multimeter
    Implements cls_Geraet

#Region "Featuredeklaration"
    Public MustOverride Sub Reset()
    Public MustOverride Function GetError() As String
    Public MustOverride Sub Connect() Implements cls_Geraet.Connect
    Public MustOverride Sub Disconnect() Implements cls_Geraet.Disconnect
    Public MustOverride Function isAktiv() As Boolean Implements cls_Geraet.isAktiv
    Public MustOverride Function getSpannungDC(range As Double) As Double
    Public MustOverride Function getSpannungAC(range As Double) As Double
    Public MustOverride Function getStromDC(range As Double) As Double
    Public MustOverride Function getStromAC(range As Double) As Double
    Public MustOverride Function getWiderstand(range As Double) As Double
#End Region

#Region "Factory"
    ''' <summary>
    ''' Checks the device names in order and builds the first match from the whole array. An unknown
    ''' name throws ArgumentException quoting config(0).
    ''' </summary>
    Public Shared Function Create(config() As String) As cls_Multimeter
        If cls_Keithley2000.isType(config) Then Return New cls_Keithley2000(config)
        If cls_Keysight34461A.isType(config) Then Return New cls_Keysight34461A(config)
        Throw New ArgumentException("Unbekannter Multimetertyp - " & config(0))
    End Function
#End Region

End Class
