' Stand-in for the SH-SW switching matrix's library (class Matrix): no device can be had here. It
' keeps the closed crosspoints per device address, so connecting again sees the same relays, and
' refuses a point outside GROESSE x GROESSE. Only the members that SH_Sw_Matrix calls; 0 is success.
Public Class Matrix
    Public Const GROESSE As Integer = 8
    Private Shared relais As New Dictionary(Of String, HashSet(Of Tuple(Of Integer, Integer)))
    Private adresse As String

    Public Function connect(ByVal ip As String) As Integer
        If Not System.Net.IPAddress.TryParse(ip, Nothing) Then Return 1
        adresse = ip
        If Not relais.ContainsKey(ip) Then relais(ip) = New HashSet(Of Tuple(Of Integer, Integer))
        Return 0
    End Function

    Public Function disconnect() As Integer
        adresse = Nothing
        Return 0
    End Function

    Public Function get_idn(ByRef text As String) As Integer
        If adresse Is Nothing Then Return 1
        text = "SH-SW Matrix Stand-in " & GROESSE & "x" & GROESSE & " an " & adresse
        Return 0
    End Function

    Public Function crosspoint_clear() As Integer
        If adresse Is Nothing Then Return 1
        relais(adresse).Clear()
        Return 0
    End Function

    Public Function crosspoint_set(ByVal x As Integer, ByVal y As Integer, ByVal ein As Boolean) As Integer
        If adresse Is Nothing OrElse x < 1 OrElse x > GROESSE OrElse y < 1 OrElse y > GROESSE Then Return 1
        If ein Then relais(adresse).Add(Tuple.Create(x, y)) Else relais(adresse).Remove(Tuple.Create(x, y))
        Return 0
    End Function

    ''' <summary>
    ''' The crosspoints (x, y) held closed for a device address, for a test to read.
    ''' </summary>
    Public Shared Function Geschlossen(ByVal ip As String) As HashSet(Of Tuple(Of Integer, Integer))
        Return relais(ip)
    End Function
End Class
