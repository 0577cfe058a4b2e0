' Stand-in for the Pickering LXI interop (Pickering.Picmlx.Interop, Pickering.Piplx.Interop): no
' chassis can be had here. It keeps an in-memory chassis with sessions and one matrix card whose
' subunit 1 has ZEILEN x SPALTEN crosspoints. Only the members that LXI_Matrix calls; 0 is success.
Namespace Global.Pickering.Picmlx.Interop

    Public NotInheritable Class PicmlxModule
        Friend Shared sitzungen As New HashSet(Of Integer)
        Private Shared naechste As Integer = 0

        ''' <summary>
        ''' Unlike the real Connect, this stub reaches no chassis: it only checks that the address
        ''' parses as an IP address, ignores flags, port and timeout, and hands out a new session
        ''' number.
        ''' </summary>
        Public Shared Function Connect(ByVal flags As Integer, ByVal address As String, ByVal port As Integer, ByVal timeout As Integer, ByRef session As Integer) As Integer
            If Not System.Net.IPAddress.TryParse(address, Nothing) Then Return 1
            naechste += 1
            session = naechste
            sitzungen.Add(session)
            Return 0
        End Function

        Public Shared Function Disconnect(ByVal session As Integer) As Integer
            Return If(sitzungen.Remove(session), 0, 1)
        End Function

        Public Shared Function GetVersion() As String
            Return "Picmlx-Stand-in 1.0, Sitzungen: " & sitzungen.Count
        End Function
    End Class

End Namespace

Namespace Global.Pickering.Piplx.Interop

    Public NotInheritable Class PiplxModule
        Public Const ZEILEN As Integer = 8
        Public Const SPALTEN As Integer = 8
        Private Const KARTE As Integer = 1
        ''' <summary>
        ''' Closed relays of subunit 1 as bit numbers; crosspoint (row, column) is bit
        ''' (row - 1) * SPALTEN + column.
        ''' </summary>
        Public Shared ReadOnly Geschlossen As New HashSet(Of Integer)

        ''' <summary>
        ''' Bus and slot are ignored here: any open session gets the one card, whereas the real call
        ''' opens the card at that bus and slot.
        ''' </summary>
        Public Shared Function OpenSpecifiedCard(ByVal session As Integer, ByVal bus As Integer, ByVal slot As Integer, ByRef card As Integer) As Integer
            If Not Pickering.Picmlx.Interop.PicmlxModule.sitzungen.Contains(session) Then Return 1
            card = KARTE
            Return 0
        End Function

        Public Shared Function ClearCard(ByVal session As Integer, ByVal card As Integer) As Integer
            If Not Gueltig(session, card, 1) Then Return 1
            Geschlossen.Clear()
            Return 0
        End Function

        Public Shared Function OpBit(ByVal session As Integer, ByVal card As Integer, ByVal subunit As Integer, ByVal bit As Integer, ByVal action As Integer) As Integer
            If Not Gueltig(session, card, subunit) OrElse bit < 1 OrElse bit > ZEILEN * SPALTEN Then Return 1
            If action <> 0 Then Geschlossen.Add(bit) Else Geschlossen.Remove(bit)
            Return 0
        End Function

        Public Shared Function OpCrosspoint(ByVal session As Integer, ByVal card As Integer, ByVal subunit As Integer, ByVal row As Integer, ByVal column As Integer, ByVal action As Integer) As Integer
            If row < 1 OrElse row > ZEILEN OrElse column < 1 OrElse column > SPALTEN Then Return 1
            Return OpBit(session, card, subunit, (row - 1) * SPALTEN + column, action)
        End Function

        Public Shared Function GetVersion() As Integer
            Return 100
        End Function

        Private Shared Function Gueltig(ByVal session As Integer, ByVal card As Integer, ByVal subunit As Integer) As Boolean
            Return Pickering.Picmlx.Interop.PicmlxModule.sitzungen.Contains(session) AndAlso card = KARTE AndAlso subunit = 1
        End Function
    End Class

End Namespace
