''' <summary>
''' Drives a switch matrix through a Matrix object, passing connect, identification and crosspoint
''' calls to it and treating any nonzero return as failure. Connect must run before the other
''' members, since it creates the Matrix instance they use. Failures raise exceptions with German
''' messages, while isAktiv turns them into False.
''' </summary>
Public Class SH_Sw_Matrix
    Inherits cls_matrix
    Private Port As Integer
    Private Ip As String
    ''' <summary>
    ''' Number of crosspoints per row; Set_Bit uses it to split a linear bit number into x and y.
    ''' </summary>
    Private anz_x As Integer
    Private anz_y As Integer
    Private matrixDevice As Matrix
    Public Shared Function isType(ByVal type As String) As Boolean
        ' The comparison ignores case, so "sh-sw_matrix" also matches.
        If String.Compare(type, "SH-SW_Matrix", True) = 0 Then Return True
        Return False
    End Function
    Public Sub New(ByVal IP_Adresse As String, ByVal Port As Integer, ByVal anz_x As Integer, ByVal anz_y As Integer)
        Me.Port = Port
        Ip = IP_Adresse
        Me.anz_x = anz_x
        Me.anz_y = anz_y
    End Sub
    Public Overrides Sub Connect()
        matrixDevice = New Matrix
        Dim ret As Integer = matrixDevice.connect(Ip)
        If ret <> 0 Then Throw New Exception("Konnte SH-Sw Matrix nicht verbinden")
    End Sub

    Public Overrides Sub Disconnect()
        matrixDevice.disconnect()
    End Sub

    Public Overrides Function isAktiv() As Boolean
        Try
            Dim Dummy As String = Nothing
            ' The identification text is discarded; only the status code decides the result.
            If matrixDevice.get_idn(Dummy) <> 0 Then Return False
        Catch ex As Exception
            Return False
        End Try
        Return True
    End Function

    Public Overrides Sub Reset()
        Dim ret As Integer
        ret = matrixDevice.crosspoint_clear()
        If ret <> 0 Then Throw New Exception("Konnte SH-Sw Matrix nicht resetten")
    End Sub

    Public Overrides Sub Identifikation(ByRef Info As String)
        Dim Ret As Integer
        Ret = matrixDevice.get_idn(Info)
        If Ret <> 0 Then Throw New Exception("Konnte SH-Sw Matrix nicht Identivizeieren")
    End Sub

    Public Overrides Sub Set_Bit(ByVal bit As Integer, ByVal ein As Boolean)
        Dim ret As Integer
        ' Bits count from 1 along x, row by row: with anz_x = 8, bit 10 gives y = 9 \ 8 + 1 = 2
        ' and x = 10 - 8 = 2.
        Dim y As Integer = (bit - 1) \ anz_x + 1
        Dim x As Integer = bit - anz_x * (y - 1)
        ret = matrixDevice.crosspoint_set(x, y, ein)
        If ret <> 0 Then Throw New Exception("Konnte SH-Sw Matrix Bit nicht setzen: X=" & x & " Y=" & y)

    End Sub

    Public Overrides Sub Set_Corsspoint(ByVal x As Integer, ByVal y As Integer, ByVal ein As Boolean)
        Dim ret As Integer
        ret = matrixDevice.crosspoint_set(x, y, ein)
        If ret <> 0 Then Throw New Exception("Konnte SH-Sw Matrix Bit nicht setzen: X=" & x & " Y=" & y)
    End Sub
End Class
