Public MustInherit Class cls_matrix
    Implements cls_Geraet


    ''' <summary>
    ''' Stellt die Verbindung zur IO-Karte her
    ''' </summary>
    Public MustOverride Sub Connect() Implements cls_Geraet.Connect
    ''' <summary>
    ''' Trennt die Verbindung zur IO Karte
    ''' </summary>
    Public MustOverride Sub Disconnect() Implements cls_Geraet.Disconnect
    ''' <summary>
    ''' Gibt Zustand der IO-Karte zurück false = Nicht aktiv
    ''' </summary>
    Public MustOverride Function isAktiv() As Boolean Implements cls_Geraet.isAktiv
    ''' <summary>
    ''' Resey
    ''' </summary>
    Public MustOverride Sub Reset()
    ''' <summary>
    ''' The identity text is returned through Info.
    ''' </summary>
    Public MustOverride Sub Identifikation(ByRef Info As String)
    ''' <summary>
    ''' Schreibt ein Bit auns die IO-Karte welches dann als Digitales signal zur verfügung steht
    ''' </summary>
    ''' <param name="bit">Das 1 bit  in der reihenfolge XY Y=1 Kartenstecklatz </param>
    ''' <param name="ein">Der Zustand </param>
    Public MustOverride Sub Set_Bit(ByVal bit As Integer, ByVal ein As Boolean)
    ''' <summary>
    ''' Switches one crosspoint addressed by column x and row y.
    ''' </summary>
    Public MustOverride Sub Set_Corsspoint(ByVal x As Integer, ByVal y As Integer, ByVal ein As Boolean)

    ''' <summary>
    ''' Setup text is split on single spaces: the type name first, then the address, then numeric
    ''' settings, each converted with Convert.ToInt16, so non-numeric or out-of-range words throw.
    ''' LXI_Matrix reads one setting and SH-SW_Matrix three; fewer entries throw the message below.
    ''' </summary>
    Public Shared Function Create(ByVal initializer As String) As cls_matrix
        Dim ini As String() = Split(initializer, " ")
        If ini.Length < 2 OrElse (LXI_Matrix.isType(ini(0)) AndAlso ini.Length < 3) OrElse (SH_Sw_Matrix.isType(ini(0)) AndAlso ini.Length < 5) Then Throw New Exception("Der Initialisierungsstring für IO hat zu wenige Einträge")
        ' LXI_Matrix is tested first, so the first class whose isType accepts the name is created.
        If LXI_Matrix.isType(ini(0)) Then Return New LXI_Matrix(ini(1), System.Convert.ToInt16(ini(2)))
        If SH_Sw_Matrix.isType(ini(0)) Then Return New SH_Sw_Matrix(ini(1), System.Convert.ToInt16(ini(2)), System.Convert.ToInt16(ini(3)), System.Convert.ToInt16(ini(4)))
        ' Any type name neither class accepts ends here.
        Throw New ArgumentException("Unbekannte IO - " & ini(0))
    End Function
End Class
