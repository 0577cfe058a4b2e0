''' <summary>
''' Declares a device contract: connect, disconnect, and report whether active.
''' </summary>
Public Interface cls_Geraet

    Sub Connect()
    Sub Disconnect()
    Function isAktiv() As Boolean

End Interface
