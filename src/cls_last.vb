''' <summary>
''' Abstract electronic load that each load driver implements. It adds power switching, setpoint and
''' measurement calls to the Connect, Disconnect and isAktiv contract of cls_Geraet. The shared
''' Create factory chooses the concrete driver from the first configuration element.
''' </summary>
Public MustInherit Class cls_Last
    Implements cls_Geraet

    Public MustOverride Sub Connect() Implements cls_Geraet.Connect

    Public MustOverride Sub Disconnect() Implements cls_Geraet.Disconnect

    Public MustOverride Function isAktiv() As Boolean Implements cls_Geraet.isAktiv

    Public MustOverride Sub Reset()

    Public MustOverride Function GetError() As String

    Public MustOverride Sub PowerOn(Optional Channel As Integer = Nothing)

    Public MustOverride Sub PowerOff(Optional Channel As Integer = Nothing)

    Public MustOverride Function GetSpannung() As Double

    Public MustOverride Function GetStrom() As Double

    Public MustOverride Function GetWiderstand() As Double

    Public MustOverride Function getSpannungGemessen() As Double

    Public MustOverride Function getStromGemessen() As Double

    Public MustOverride Sub setSpannung(value As Double)
    Public MustOverride Sub setStrom(value As Double)
    Public MustOverride Sub setWiderstand(value As Double)

    ''' <summary>
    ''' Tries cls_Agilent6063B before cls_KikusuiPLZ164. Each isType reads config(0), so an empty
    ''' array throws an index error instead of either message here.
    ''' </summary>
    Public Shared Function Create(ByVal config() As String) As cls_Last
        If config Is Nothing Then
            Throw New Exception("Die Konfiguration für die Last muss mindestens den Typ enthalten.")
        ElseIf cls_Agilent6063B.isType(config) Then
            Return New cls_Agilent6063B(config)
        ElseIf cls_KikusuiPLZ164.isType(config) Then
            Return New cls_KikusuiPLZ164(config)
        End If


        Throw New Exception("Der Lasttyp """ & config(0) & """ ist nicht bekannt.")
    End Function




End Class
